' Shows an object type for the row in its DataContext: the type name, its description, the element
' name, its group hierarchy and the full name of its template. When DataContext changes, the
' handler reads the TYPE_UID, REF_TEMPLATE_UID and NAME columns from a DataRowView or a
' DataRowViewWrapper. It looks up the type in the application space and builds an
' ObjectTypeLabelViewModel. It then sets that model as LayoutRoot's DataContext, which the XAML
' bindings read.
Imports System.Windows.Markup
Imports System.Windows
Imports TORRANOR.Framework.Core
Imports System.Data
Imports ISH.XMLStructure
Public Partial Class ObjectTypeLabel
    Private m_AppSpace As ApplicationSpace
    Private m_ds As ISHDataSource
    Public Sub New(appSpace As ApplicationSpace, ds As ISHDataSource)
        MyBase.new()
        InitializeComponent()

        m_AppSpace = appSpace
        m_ds = ds

    End Sub

    ''' <summary>
    ''' Any other DataContext type, or a null TYPE_UID, leaves templateId empty, so LayoutRoot keeps
    ''' whatever DataContext it had before.
    ''' </summary>
    Private Sub ObjectTypeLabel_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        Dim templateId As Guid?
        Dim templateHID As Object = Nothing
        Dim ElementName As String = String.Empty
        If TypeOf (DataContext) Is DataRowView Then
            ' DBNull columns are skipped, so a missing TYPE_UID leaves templateId as Nothing and a
            ' missing NAME leaves ElementName empty.
            If Not IsDBNull(CType(DataContext, DataRowView)("TYPE_UID")) Then templateId = CType(CType(DataContext, DataRowView)("TYPE_UID"), Guid?)
            templateHID = CType(DataContext, DataRowView)("REF_TEMPLATE_UID")
            If Not IsDBNull(CType(DataContext, DataRowView)("NAME")) Then ElementName = CType(CType(DataContext, DataRowView)("NAME"), String)
        ElseIf TypeOf (DataContext) Is DataRowViewWrapper Then
            ' Same column reads as the DataRowView branch, through the wrapper's indexer.
            If Not IsDBNull(DirectCast(DataContext, DataRowViewWrapper)("TYPE_UID")) Then templateId = CType(DirectCast(DataContext, DataRowViewWrapper)("TYPE_UID"), Guid?)
            templateHID = DirectCast(DataContext, DataRowViewWrapper)("REF_TEMPLATE_UID")
            If Not IsDBNull(DirectCast(DataContext, DataRowViewWrapper)("NAME")) Then ElementName = CType(DirectCast(DataContext, DataRowViewWrapper)("NAME"), String)

        End If

        If templateId IsNot Nothing Then
            Dim objectType = m_AppSpace.ObjectTypes(templateId)
            Dim linkInfo As New ObjectTypeLabelViewModel
            linkInfo.TypeId = objectType.TypeId.ToString
            linkInfo.TypeName = objectType.Name
            linkInfo.ElementName = ElementName
            'Typbeschreibung anzeigen, falls vorhanden
            linkInfo.TypeDesc = objectType.Description
            Dim parentText As String
            If objectType.GroupId IsNot Nothing Then
                parentText = ""
                Dim curGroup = objectType.GroupId
                Dim groupPath As New List(Of String)
                ' Walks up through RefGroupId and inserts each name at the front, so the root
                ' group comes first. The walk stops at a null id or at an id that Groups does not
                ' contain.
                Do While ((curGroup IsNot Nothing) AndAlso (m_AppSpace.Groups.ContainsKey(curGroup)))
                    groupPath.Insert(0, m_AppSpace.Groups(curGroup).Name)
                    curGroup = m_AppSpace.Groups(curGroup).RefGroupId
                Loop
                groupPath.Add(objectType.Name)

                ' Indents two spaces per level: type Pump in group B under root A gives "A", "  B"
                ' and "    Pump", one per line.
                For j = 0 To groupPath.Count - 1
                    parentText &= (New String(" "c, j * 2)) & groupPath(j) & vbCrLf
                Next

                ' Removes the CRLF left after the last line.
                linkInfo.ParentGroupInfoText = parentText.TrimEnd(vbLf).TrimEnd(vbCr)

            Else
                linkInfo.ParentGroupInfoText = objectType.Name
            End If
            ' With no template reference, TemplateName stays unset; a reference that cannot be
            ' resolved shows the not-found text instead.
            If templateHID IsNot Nothing AndAlso Not IsDBNull(templateHID) Then

                Dim ParentTemplate = DataElements.SelectElement(m_ds, templateHID.ToString, "")

                If ParentTemplate IsNot Nothing Then
                    ' The full name is built with "|" between levels and is then split and
                    ' indented the same way as the group path.
                    Dim FullName As String = DataElements.SelectFullElementName(m_ds, ParentTemplate.HID, "|", 0)

                    'Löse den TemplateFullName in ein Array auf
                    Dim TmpStr() As String = FullName.Split("|")

                    ' der FullName wird komplett neu erstellt
                    FullName = ""
                    ' jetzt werden alle Teile durchlaufen
                    For l As Integer = 0 To TmpStr.Length - 1

                        FullName &= New String(" "c, l * 2) & TmpStr(l) & vbCrLf
                    Next

                    linkInfo.TemplateName = FullName.TrimEnd(vbLf).TrimEnd(vbCr)
                Else
                    linkInfo.TemplateName = "Vorlage nicht gefunden"
                End If
            End If
            LayoutRoot.DataContext = linkInfo
        End If
    End Sub
End Class
