' Backs a dialog that creates an object-type group or edits an existing one, with an optional
' parent group. All edits go to the private m_ObjectGroup. SaveCommand writes it through
' DataTypeGroups.SaveGroup and then reloads the application space's groups. Saving is disabled
' while the name is empty.
Imports TORRANOR.Framework.Core
Imports Microsoft.Practices.Unity
Imports Microsoft.Practices.Prism.Commands

Public Class CreateEditGroupViewModel
    Inherits DialogViewModel

    Private m_SaveCommand As DelegateCommand(Of Object)
    Private m_ObjectGroup As TORRANOR.Framework.Core.ObjectTypeGroup

    Public Sub New(<Dependency()> ds As ISH.XMLStructure.ISHDataSource, <Dependency("GroupId")> GroupId As Guid, <Dependency("RefGroupId")> RefGroupId As Guid, appSpace As ApplicationSpace)
        m_ds = ds
        m_AppSpace = appSpace

        m_SaveCommand = New DelegateCommand(Of Object)(AddressOf OnSave, AddressOf OnCanSave)

        ' GroupId Guid.Empty means a new group. A RefGroupId of Guid.Empty gives the new group no
        ' parent. An existing group is edited as a copy, so the space's group changes only on save.
        If GroupId <> Guid.Empty Then
            Dim g = appSpace.Groups(GroupId)
            m_ObjectGroup = New TORRANOR.Framework.Core.ObjectTypeGroup(g.Id, g.Name, g.Description, g.Comment, g.RefGroupId)
        Else
            m_ObjectGroup = New TORRANOR.Framework.Core.ObjectTypeGroup(Guid.Empty, "", "", "", IIf(RefGroupId <> Guid.Empty, RefGroupId, Nothing))
        End If
        ' Both flags start False, and only a successful OnSave sets them to True.
        m_CloseOnOK = False
        m_DialogResult = False
    End Sub


    Public Property GroupName As String
        Get
            Return m_ObjectGroup.Name
        End Get
        Set(value As String)
            m_ObjectGroup.Name = value
            OnPropertyChanged("GroupName")
            ' OnCanSave reads only the name, so only this setter re-queries the command.
            m_SaveCommand.RaiseCanExecuteChanged()
        End Set
    End Property

    Public Property GroupDescription As String
        Get
            Return m_ObjectGroup.Description
        End Get
        Set(value As String)
            m_ObjectGroup.Description = value
            OnPropertyChanged("GroupDescription")
        End Set
    End Property

    Public Property GroupComment As String
        Get
            Return m_ObjectGroup.Comment
        End Get
        Set(value As String)
            m_ObjectGroup.Comment = value
            OnPropertyChanged("GroupComment")
        End Set
    End Property


    Public Property RefGroupId As Guid
        Get
            ' A missing parent and a stored Guid.Empty both come back as Guid.Empty, which is the
            ' Id of the "(keine)" entry in Groups.
            If m_ObjectGroup.RefGroupId.HasValue Then
                If m_ObjectGroup.RefGroupId.Value <> Guid.Empty Then
                    Return m_ObjectGroup.RefGroupId.Value
                End If
            End If

            Return Guid.Empty
        End Get
        Set(value As Guid)
            m_ObjectGroup.RefGroupId = value
            OnPropertyChanged("RefGroupId")
        End Set
    End Property

    Public ReadOnly Property Groups As IEnumerable(Of TORRANOR.Framework.Core.ObjectTypeGroup)
        Get
            ' The list is a copy, so the removal and insert below leave m_AppSpace.Groups
            ' unchanged. The edited group is removed so it cannot become its own parent.
            Dim result = m_AppSpace.Groups.Values.ToList

            For i As Integer = 0 To result.Count - 1
                If result(i).Id = m_ObjectGroup.Id Then
                    result.RemoveAt(i)
                    Exit For
                End If
            Next

            ' This placeholder at index 0 means "no parent", and choosing it stores Guid.Empty
            ' through RefGroupId.
            Dim g As New TORRANOR.Framework.Core.ObjectTypeGroup(Guid.Empty, "(keine)", "", "", Nothing)
            result.Insert(0, g)

            Return result
        End Get
    End Property


    Public ReadOnly Property SaveCommand As System.Windows.Input.ICommand
        Get
            Return m_SaveCommand
        End Get
    End Property

    Private Function OnCanSave(ByVal param As Object) As Boolean
        ' VB string comparison treats Nothing as an empty string, so both disable saving, while a
        ' single space is enough to enable it.
        Return m_ObjectGroup.Name <> String.Empty
    End Function

    Private Sub OnSave(ByVal param As Object)
        Try
            TORRANOR.Framework.Core.DataTypeGroups.SaveGroup(m_ds, m_AppSpace, m_ObjectGroup.Id, m_ObjectGroup.Name, m_ObjectGroup.Description, m_ObjectGroup.Comment, m_ObjectGroup.RefGroupId)
            ' This runs only if SaveGroup did not throw, so the space's group list stays as it was
            ' after a failed save.
            m_AppSpace.UpdateGroups(m_ds)
            m_CloseOnOK = True
            m_DialogResult = True
            RaiseOKEvent(Me, EventArgs.Empty)
        Catch ex As Exception
            ' On failure the flags stay False and RaiseOKEvent is not raised.
            MsgBox("Fehler beim speichern der Daten!" & vbNewLine & ex.Message, MsgBoxStyle.Critical, "Speichern...")
        End Try
    End Sub

End Class
