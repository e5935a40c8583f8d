' Read-only list of the rows that an assignment's reference filters match for one HID. The query
' runs lazily inside the RefFilterItems getter. It runs only once both AssignId and HID are set,
' and each of their setters raises a change for RefFilterItems so the bound view fetches the list
' again.
Imports TORRANOR.Framework.Core.ModuleLayers.WI
Imports TORRANOR.Framework.Core

Public Class MTRefFilterResultListViewModel
    Inherits DialogViewModel

    Private m_HID As String
    Private m_AssignId As Guid

    Public ReadOnly Property RefFilterItems As DataView
        Get
            ' Returns Nothing until both keys are set; an unset HID also compares equal to
            ' String.Empty.
            If Not m_HID = String.Empty AndAlso Not m_AssignId = Guid.Empty Then
                Dim dv As DataView = DBLayerWI.SelectMaintainRefFilterResult(m_ds, m_AssignId, m_HID).DefaultView

                ' The status shows the row count; for example, 12 matching rows give "(12)" after
                ' the fixed text.
                StatusText = "Ergebnis des Elementfilters (" & CStr(dv.Count) & ")"

                Return dv
            Else
                Return Nothing
            End If

        End Get
    End Property

    Public Property AssignId As Guid
        Get
            Return m_AssignId
        End Get
        Set(ByVal value As Guid)
            m_AssignId = value
            OnPropertyChanged("RefFilterItems")
        End Set
    End Property

    Public Property HID As String
        Get
            Return m_HID
        End Get
        Set(ByVal value As String)
            m_HID = value
            OnPropertyChanged("RefFilterItems")
        End Set
    End Property

    Private m_StatusText As String
    Public Property StatusText As String
        Get
            Return m_StatusText
        End Get
        Set(ByVal value As String)
            m_StatusText = value
            OnPropertyChanged("StatusText")
        End Set
    End Property

    ''' <summary>
    ''' Starts with empty keys, so the list stays empty until the caller sets AssignId and HID.
    ''' </summary>
    Sub New(ByVal ds As ISH.XMLStructure.ISHDataSource)
        m_ds = ds
        m_AssignId = Guid.Empty
        m_HID = String.Empty
        StatusText = "Ergebnis des Elementfilters"
    End Sub

End Class
