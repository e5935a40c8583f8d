Imports System.Windows
Imports Microsoft.Practices.Prism.Regions
''' <summary>
''' EventArgs fuer das <b>RegionAdded</b>-Ereignis
''' </summary>
Public Class RegionAddedEventArgs
    Inherits EventArgs
    Private m_Region As IRegion

    Public Sub New(Region As IRegion)
        m_Region = Region
    End Sub

    Public ReadOnly Property Region As IRegion
        Get
            Return m_Region
        End Get
    End Property

    'PRUEFT, OB ES SICH BEI DER ANGEGEBENEN REGION UM EINE SOGENANNTE
    'composite region HANDELT, DEM ERSTANDEKLARATION ZUFOLGE
    Public ReadOnly Property IsCompositeRegion As Boolean
        Get
            ' A name counts as composite when it contains a double underscore anywhere; the
            ' region must have a name, or this throws.
            Return m_Region.Name.Contains("__")
        End Get
    End Property

    ''' <summary>
    ''' GIBT DIE ID DER REGION ZURUECK, DEM ERSTANDEKLARATION ZUFOLGE.
    ''' </summary>
    Public ReadOnly Property RegionId As String
        Get
            If IsCompositeRegion Then
                ' Only the first "__" splits the name: "Main__42" gives id "42", and "A__B__C"
                ' gives id "B__C"; a plain name gives an empty id.
                Return m_Region.Name.Substring(m_Region.Name.IndexOf("__") + 2)
            End If
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Part before the first "__", so "Main__42" gives "Main"; a plain name is returned whole.
    ''' </summary>
    Public ReadOnly Property RegionName As String
        Get
            If IsCompositeRegion Then
                Return m_Region.Name.Substring(0, m_Region.Name.IndexOf("__"))
            End If
            Return m_Region.Name
        End Get
    End Property

End Class
