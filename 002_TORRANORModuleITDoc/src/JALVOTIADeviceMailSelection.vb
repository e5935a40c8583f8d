Imports ISH.XMLStructure

''' <summary>
''' Reads the selection from a newly built SendITDeviceMail window without showing it.
''' </summary>
Public Class JALVOTIADeviceMailSelection

    Private _Abteilungen As String
    ''' <summary>
    ''' Stays Nothing when the window's PNR is empty or Nothing, because the constructor only
    ''' assigns PNRs inside the non-empty check below.
    ''' </summary>
    Private _PNRs As String
    Private _Personen As String

    Public ds As ISHDataSource

    Public Property Abteilungen As String
            Get
                Return _Abteilungen
            End Get
            Set(value As String)
                _Abteilungen = value
            End Set
        End Property
    Public Property PNRs As String
        Get
            Return _PNRs
        End Get
        Set(value As String)
            _PNRs = value
        End Set
    End Property
    Public Property Personen As String
        Get
            Return _Personen
        End Get
        Set(value As String)
            _Personen = value
        End Set
    End Property
    Public Sub New(ds As ISHDataSource)
        Me.ds = ds
        ' Every value read below is taken once, from whatever state the window's constructor
        ' builds from ds.
        Dim Window = New SendITDeviceMail(ds)

        Dim PNR = Window.PNR
        ' In Visual Basic this comparison treats Nothing as equal to "", so a missing PNR also
        ' skips the formatting.
        If PNR <> "" Then
            ' Example: "1;2" becomes "1, 2".
            PNR = PNR.Replace(";", ", ")
            ' A trailing separator, if any, is dropped.
            PNR = PNR.TrimEnd(","c, " "c)
            PNRs = PNR
        End If

        ' Personen and Abteilungen are copied as the window holds them, without the separator
        ' reformatting applied to PNRs.
        Me.Personen = Window.Personen

        Abteilungen = Window.Abteilungen_String

    End Sub

End Class
