' Lets the user give each tree in a set, keyed by RKVID, a quality class and save the result. The
' constructor fills the fixed quality list, then loads stored qualities for the given keys and
' adds rows for keys that have none. These rows sit in a DataView sorted by RKVID. Choosing a
' quality overwrites it on every row at once. Saving writes the whole table through DBLayer and
' then publishes the tree IDs with the current XML document.
Imports System.ComponentModel
Imports ISH.XMLStructure
Imports Microsoft.Practices.Prism.Commands

Public Class BaumEditViewModel
    Implements INotifyPropertyChanged

    Private m_ds As ISHDataSource
    Private m_CommandSave As DelegateCommand(Of Object)
    Public ReadOnly Property CommandSave As DelegateCommand(Of Object)
        Get
            Return m_CommandSave
        End Get
    End Property

    Private m_Baeume As Dictionary(Of String, String)
    Public Property Baeume As Dictionary(Of String, String)
        Get
            Return m_Baeume
        End Get
        Set(ByVal value As Dictionary(Of String, String))
            m_Baeume = value
            Me.OnPropertyChanged("Baeume")
        End Set
    End Property

    Private m_Qualitaeten As List(Of String)
    Public Property Qualitaeten As List(Of String)
        Get
            Return m_Qualitaeten
        End Get
        Set(ByVal value As List(Of String))
            m_Qualitaeten = value
            Me.OnPropertyChanged("Qualitaeten")
        End Set
    End Property

    Private m_SelectedQualitaet As String
    Public Property SelectedQualitaet As String
        Get
            Return m_SelectedQualitaet
        End Get
        Set(value As String)
            m_SelectedQualitaet = value

            ' The chosen quality is applied to every row in the view, not to a single tree.
            If m_BaumList IsNot Nothing Then
                For Each dvr As DataRowView In m_BaumList
                    dvr.Item("QUALITAET") = m_SelectedQualitaet
                Next
            End If

            CommandSave.RaiseCanExecuteChanged()
            Me.OnPropertyChanged("SelectedQualitaet")
        End Set
    End Property

    Private m_BaumList As DataView
    Public Property BaumList As DataView
        Get
            Return m_BaumList
        End Get
        Set(value As DataView)
            m_BaumList = value
            Me.OnPropertyChanged("BaumList")
        End Set
    End Property

    Public Sub New(ds As ISHDataSource, Baeume As Dictionary(Of String, String))
        Me.m_ds = ds
        Me.Baeume = Baeume

        ' Baeume is assigned before LoadBaumQualitaeten runs, because that method reads its keys.
        Me.m_CommandSave = New DelegateCommand(Of Object)(AddressOf Me.OnSave, AddressOf Me.OnCanSave)
        Call LoadQualitaeten()
        Call LoadBaumQualitaeten()
    End Sub

    Private Sub LoadQualitaeten()
        Dim tmp As New List(Of String)
        tmp.Add("Gemeinschaftsbaum")
        tmp.Add("Einzelbaum Kategorie A")
        tmp.Add("Einzelbaum Kategorie B")
        Me.Qualitaeten = tmp
    End Sub

    Private Sub LoadBaumQualitaeten()
        Dim dt As DataTable = DBLayer.SelectBaumQualitaeten(m_ds, Me.Baeume.Keys.ToArray)

        For i = 0 To Me.Baeume.Count - 1
            ' Rows are added only for keys the query did not return. For keys A and B where only A
            ' is stored, B gets a new row with the default quality.
            If dt.Select("RKVID='" & Me.Baeume.Keys(i) & "'").Count = 0 Then
                ' The values go in by column position: RKVID, quality, then an empty third column.
                ' This relies on the column order of the table DBLayer returns.
                dt.Rows.Add(Me.Baeume.Keys(i), "Gemeinschaftsbaum", "")
            End If
        Next

        ' Accepting changes turns the default rows into unchanged rows, just like the rows that
        ' were loaded.
        dt.AcceptChanges()

        ' There is no filter, so the view holds all current rows in RKVID order.
        Me.BaumList = New DataView(dt, "", "RKVID", DataViewRowState.CurrentRows)
    End Sub

    Private Sub OnSave(ByVal param As Object)
        ' ToTable copies every row in the view, edited or not, so the update gets the full set.
        Call DBLayer.UpdateBaumQualitaeten(m_ds, m_BaumList.ToTable)

        Dim lRestIDs As New List(Of String)
        ' The IDs are collected in the view's RKVID sort order.
        For Each dvr As DataRowView In m_BaumList
            lRestIDs.Add(CStr(dvr.Item("RKVID")))
        Next
        BestattungModule.m_DataProvider.PublishTrees(lRestIDs, XMLDocument.XMLDoc.CurrentXMLDoc)
    End Sub

    Private Function OnCanSave(ByVal param As Object) As Boolean
        Return True
    End Function


    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Private Sub OnPropertyChanged(ByVal Name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
    End Sub
End Class
