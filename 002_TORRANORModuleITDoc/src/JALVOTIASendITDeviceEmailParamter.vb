''' <summary>
''' Holds the criteria for one GeraeteBestaetigung mail run as string properties over private
''' fields, so the window in SendITDeviceMail.xaml.vb can build one and pass it to
''' PMClient.CreateEventAbortExsisting. The full constructor fills every field except Geraeteliste,
''' which stays Nothing until it is set through its property. The parameterless constructor leaves
''' all fields Nothing. Yes/no choices are kept as text: Alle and NurEMail default to "False", and
''' callers pass either "True" or CStr of a Boolean, which yields "True" or "False". The window
''' sends either the user's filters with Alle "False", or empty filters with Alle "True".
''' </summary>
Public Class JALVOTIASendITDeviceEmailParamter
    Public Property Personen As String
        Get
            Return _Personen
        End Get
        Set(value As String)
            _Personen = value
        End Set
    End Property
    Public Property PNR As String
        Get
            Return _PNR
        End Get
        Set(value As String)
            _PNR = value
        End Set
    End Property
    Public Property Abteilungen As String
        Get
            Return _Abteilungen
        End Get
        Set(value As String)
            _Abteilungen = value
        End Set
    End Property
    Public Property Personalbereich As String
        Get
            Return _Personalbereich
        End Get
        Set(value As String)
            _Personalbereich = value
        End Set
    End Property
    Public Property Personalteilbereich As String
        Get
            Return _Personalteilbereich
        End Get
        Set(value As String)
            _Personalteilbereich = value
        End Set
    End Property
    Public Property Email As String
        Get
            Return _Email
        End Get
        Set(value As String)
            _Email = value
        End Set
    End Property
    Public Property NurEMail As String
        Get
            Return _NurEMail
        End Get
        Set(value As String)
            _NurEMail = value
        End Set
    End Property
    Public Property Geraeteliste As String
        Get
            Return _Geraeteliste
        End Get
        Set(value As String)
            _Geraeteliste = value
        End Set
    End Property

    Public Property Alle As String
        Get
            Return _Alle
        End Get
        Set(value As String)
            _Alle = value
        End Set
    End Property
    Public Sub New(Personen As String, PNR As String, Abteilungen As String, Personalbereich As String, Personalteilbereich As String, Email As String, Optional Alle As String = "False", Optional NurEMail As String = "False")

        Me.Personen = Personen
        Me.PNR = PNR
        Me.Abteilungen = Abteilungen
        Me.Personalbereich = Personalbereich
        Me.Personalteilbereich = Personalteilbereich
        Me.Email = Email
        Me.Alle = Alle
        Me.NurEMail = NurEMail
    End Sub
    Public Sub New()
        'for serialization

    End Sub

    Private _Personen As String
    Private _PNR As String
    Private _Abteilungen As String
    Private _Personalbereich As String
    Private _Personalteilbereich As String
    Private _Email As String
    Private _NurEMail As String
    Private _Geraeteliste As String
    Private _Alle As String
End Class
