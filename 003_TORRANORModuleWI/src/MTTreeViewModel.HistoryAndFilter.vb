' Adds documents to a history row and filters the maintenance list. OnAddDocumentToHistory reads
' the view's region parameters and opens an add-document dialog seeded with
' HistoryDocumentFileName. It keys the resulting document to the row's PIDX_HID and INS_ID, stores
' it and refreshes the document viewer. UpdateDataViewFilter joins the enabled text filters into
' one RowFilter expression, escaping each value through EscapeLikeValue. It then rebuilds
' RootMaintainNode from the filtered view.
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.IconBuilder
Imports TORRANOR.Module.WI.Models
Imports TORRANOR.Module.WI.ViewModels
Imports ISH
Imports ISH.BLL
Imports ISH.BLL.Documents
Imports ISH.Front.Menu
Imports ISH.PlugInLib
Imports ISH.Wpf.Controls
Imports ISH.WProgress
Imports ISH_Localization

Imports System.Data
Imports System.Data.Common
Imports System.Windows
Imports System.Windows.Interactivity

Imports Microsoft.Win32
Imports TORRANOR.Framework.Core.NavigationService
Imports ISH.Wpf.Controls.TreeGrid



Partial Public Class MTTreeViewModel
    Inherits ViewModelBase


#Region "Member & Properties"

    ''' <summary>
    ''' The file that a drop on the history grid hands to OnAddDocumentToHistory.
    ''' </summary>
    Public Property HistoryDocumentFileName As String = ""

#End Region


#Region "Add Document To History"

    ''' <summary>
    ''' The Add new document to history
    ''' </summary>
    ''' <param name="param"></param>
    Private Sub OnAddDocumentToHistory(ByVal param As DataRowView)

        Try

            ' A null row does nothing, so no dialog opens without a target to key the document to.
            If (Not param Is Nothing) Then


                Dim cats As String = ""
                Dim words As String = ""
                Dim iDefaultCat As Integer = 0
                ' Without a view or a region name, categories and words stay empty and the default
                ' category stays zero. The lookups take the region id and the application space
                ' id.
                If (Not Me.View Is Nothing) Then
                    Dim sName As String = TORRANORRegionManager.FindRegionName(Me.View)
                    If (Not sName Is Nothing) Then
                        Dim sRegionID As String = TORRANORRegionHandler.GetRegionId(sName)
                        cats = TORRANOR.Framework.Core.DataRegions.SelectRegionParameter(Me.m_ds, sRegionID, "DOC_CATEGORIES", m_AppSpace.Id)
                        words = TORRANOR.Framework.Core.DataRegions.SelectRegionParameter(Me.m_ds, sRegionID, "DOC_WORDS", m_AppSpace.Id)
                        ' TryParse leaves iDefaultCat at zero when the parameter is missing or not
                        ' numeric, so the dialog's own selection is kept unless a positive
                        ' category is configured.
                        Integer.TryParse(TORRANOR.Framework.Core.DataRegions.SelectRegionParameter(Me.m_ds, sRegionID, "DOC_DEFAULTCATEGORY", m_AppSpace.Id), iDefaultCat)
                    End If
                End If

                Dim a = New ISH.BLL.Documents.FDocAdd(Me.m_ds, ISH.PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser, cats, words, HistoryDocumentFileName)
                If iDefaultCat > 0 Then
                    a.SelectedCategory = iDefaultCat
                End If
                ' Only an OK result stores anything. Cancelling leaves the database and the viewer
                ' untouched.
                If (a.ShowDialog() = System.Windows.Forms.DialogResult.OK) Then

                    Dim doc As Document = a.Document

                    doc.KeyType = DocumentHelper.DocumentKeyType.PI
                    doc.Key = param("PIDX_HID")
                    doc.Sub_Key_Type = "TORRANOR_WI_MT_INS_ID"
                    doc.Sub_Key_Value = param("INS_ID")

                    ' The dashes in PIDX_HID become folder levels. For example, "A-B-C" becomes
                    ' A\B\C under DocumentRootFolder on Windows.
                    doc.RootFolder =
                        System.IO.Path.Combine(m_AppSpace.DocumentRootFolder, param("PIDX_HID").Replace("-", System.IO.Path.DirectorySeparatorChar))
                    DocumentHelper.AddDocument(doc, Me.m_ds, ISH.PlugInLib.PlugInManager.Instance, m_AppSpace.SecurityProvider.UID)

                    ' Reloads the viewer so the new document shows without another selection
                    ' change.
                    DocumentViewerViewModelInstances.FillDocuments()
                End If
            End If

        Catch ex As Exception
            ' Any failure in the lookups, the dialog or the storing is shown and logged here
            ' instead of reaching the command caller.
            LogHandler.ShowError(GetType(TORRANOR.Framework.Core.DocumentViewerViewModel), "Fehler beim hinzufügen eines Dokuments." &
                                 vbNewLine &
                                 ex.Message, ex)
        End Try
    End Sub


    ''' <summary>
    ''' The method to evaluate if the command can be called
    ''' </summary>
    ''' <param name="param"></param>
    ''' <returns></returns>
    ''' <remarks>This is a command validation.</remarks>
    Private Function OnCanAddDocumentToHistory(ByVal param As DataRowView) As Boolean

        ' The command is always enabled. OnAddDocumentToHistory does the null check itself.
        Return (True)
    End Function
#End Region
#Region "Filter Funtions"


    Public Sub UpdateDataViewFilter()

        ' When no filter is active, the empty string is assigned as RowFilter, which shows all
        ' rows.
        Dim tFilter As String = ""


        ' Every enabled filter with a value is applied, joined with AND. The
        ' order is Aufgabentraeger, Verantwortungstraeger, Funktionstraeger, Durchfuehrender, then
        ' FIRMA_NAME.
        If Me.FilterAufgabentager AndAlso
            Not String.IsNullOrEmpty(Me.FilterAufgabentagerValue) Then

            Dim tFilterValue As String = EscapeLikeValue(Me.FilterAufgabentagerValue)
            tFilter &= String.Format("Aufgabentraeger LIKE '%{0}%'", tFilterValue)


        End If
        If _
           Me.FilterVerantwortungstrager AndAlso
            Not String.IsNullOrEmpty(Me.FilterVerantwortungstragerValue) Then

            Dim tFilterValue As String = EscapeLikeValue(Me.FilterVerantwortungstragerValue)
            ' The connector is added only after an earlier clause, so the first clause has none.
            ' For example, Verantwortungstraeger "Mü" with Firma "AG" gives "Verantwortungstraeger
            ' LIKE '%Mü%' AND FIRMA_NAME LIKE '%AG%'".
            If Not String.IsNullOrEmpty(tFilter) Then tFilter &= " AND "

            tFilter &= String.Format("Verantwortungstraeger LIKE '%{0}%'", tFilterValue)

        End If
        If _
            Me.FilterFunktionstrager AndAlso
            Not String.IsNullOrEmpty(Me.FilterFunktionstragerValue) Then

            Dim tFilterValue As String = EscapeLikeValue(Me.FilterFunktionstragerValue)
            If Not String.IsNullOrEmpty(tFilter) Then tFilter &= " AND "

            tFilter &= String.Format("Funktionstraeger LIKE '%{0}%'", tFilterValue)

        End If
        If _
            Me.FilterDurchfuehrender AndAlso
            Not String.IsNullOrEmpty(Me.FilterDurchfuehrenderValue) Then

            Dim tFilterValue As String = EscapeLikeValue(Me.FilterDurchfuehrenderValue)
            If Not String.IsNullOrEmpty(tFilter) Then tFilter &= " AND "

            tFilter &= String.Format("Durchfuehrender LIKE '%{0}%'", tFilterValue)

        End If
        If _
            Me.FilterFirma AndAlso
            Not String.IsNullOrEmpty(Me.FilterFirmaValue) Then

            Dim tFilterValue As String = EscapeLikeValue(Me.FilterFirmaValue)
            If Not String.IsNullOrEmpty(tFilter) Then tFilter &= " AND "

            tFilter &= String.Format("FIRMA_NAME LIKE '%{0}%'", tFilterValue)


        End If

        ' Before the list exists, the filter is not applied and the tree keeps its current root.
        If Not Me.m_MaintainList Is Nothing Then
            Me.m_MaintainList.RowFilter = tFilter
            ' The list shows the filtered rows as the nodes that the selection hands on.
            RootMaintainNode = New ISH.Wpf.Controls.TreeGrid.HierachicalDataViewTreeNode(Me.m_MaintainList, "NODE_ID", "PIDX_HID", "NAME", String.Empty, Nothing)
        End If


    End Sub

    ''' <summary>
    ''' Escapes a value for use inside a LIKE pattern of a row filter
    ''' </summary>
    Private Shared Function EscapeLikeValue(ByVal value As String) As String
        ' Callers pass only non-empty values, since each filter is checked with IsNullOrEmpty
        ' first.
        Dim sb As New System.Text.StringBuilder()
        For Each c As Char In value
            Select Case c
                ' Wildcards and brackets are wrapped in brackets so that they match literally
                ' inside the LIKE pattern.
                Case "["c, "]"c, "*"c, "%"c
                    sb.Append("[").Append(c).Append("]")
                Case "'"c
                    ' A quote is doubled so it cannot end the string literal. For example, "50%'s"
                    ' becomes "50[%]''s".
                    sb.Append("''")
                Case Else
                    sb.Append(c)
            End Select
        Next
        Return sb.ToString()
    End Function
#End Region
End Class
