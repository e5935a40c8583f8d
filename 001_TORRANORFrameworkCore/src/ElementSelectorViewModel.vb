' Backs an element-selection dialog that keeps one tree view model per application space. Setting
' SelectedAppSpace resolves that space's tree view model, or reuses the cached one, passes it to
' any attached ObjectTree and raises change notification for TreeViewModel. SaveCommand ends the
' dialog as either cancel or OK. After OK, callers read the checked nodes of the current space's
' tree through SelectedNodes.
Imports Microsoft.Practices.Prism.Regions
Imports System.ComponentModel
Imports Microsoft.Practices.Unity
Imports Microsoft.Practices.Prism.Commands
Imports System.Windows
Imports TORRANOR.Framework.Core.UI

Public Class ElementSelectorViewModel
    Inherits DialogViewModel


    Private m_SelectedAppSpace As ApplicationSpace
    ''' <summary>
    ''' Filled lazily by LoadTreeViewModel. Switching back to a space returns the same instance, so
    ''' its checked nodes survive the switch.
    ''' </summary>
    Private m_TreeViewModels As New Dictionary(Of ApplicationSpace, ElementSelectorTreeViewModel)
    Private m_Tree As ObjectTree
    Private m_SaveCommand As DelegateCommand(Of Object)
    Private m_IsAppSpaceSelectEnabled As Boolean = True
    Private m_DefaultAppSpaceUID As Object


    Public Property DefaultAppSpaceUID As Object
        Get
            Return m_DefaultAppSpaceUID
        End Get
        Set(value As Object)
            m_DefaultAppSpaceUID = value
            OnPropertyChanged("DefaultAppSpaceUID")
        End Set
    End Property


    Public ReadOnly Property SaveCommand As System.Windows.Input.ICommand
        Get
            Return m_SaveCommand
        End Get
    End Property

    Public ReadOnly Property AppSpaces As ApplicationSpace()
        Get
            ' When a default UID is set, only spaces whose lowercased Id text occurs inside the
            ' lowercased UID text are offered. For example, a UID text "a1;b2" keeps the spaces
            ' with ids "a1" and "b2". Nothing or DBNull offers every space.
            If DefaultAppSpaceUID Is Nothing = False AndAlso Not IsDBNull(DefaultAppSpaceUID) Then
                Return (From AppSpace As ApplicationSpace In Infrastructure.AppSpaces.Values
                        Where DefaultAppSpaceUID.ToString().ToLower().Contains(AppSpace.Id.ToString().ToLower)
                        Select AppSpace).ToArray
            Else
                Return Infrastructure.AppSpaces.Values.ToArray
            End If

        End Get
    End Property

    Public Property SelectedAppSpace() As ApplicationSpace
        Get
            Return m_SelectedAppSpace
        End Get
        Set(ByVal AppSpace As ApplicationSpace)
            ' The field must be set before LoadTreeViewModel runs, because that method reads
            ' SelectedAppSpace to pick the cache entry.
            m_SelectedAppSpace = AppSpace
            LoadTreeViewModel()
            OnPropertyChanged("SelectedAppSpace")
        End Set
    End Property

    Public Property IsAppSpaceSelectEnabled As Boolean
        Get
            Return m_IsAppSpaceSelectEnabled
        End Get
        Set(value As Boolean)
            m_IsAppSpaceSelectEnabled = value
            OnPropertyChanged("IsAppSpaceSelectEnabled")
        End Set
    End Property

    Public ReadOnly Property TreeViewModel() As ElementSelectorTreeViewModel
        Get
            ' A space must be selected first, since only LoadTreeViewModel adds entries. A Nothing
            ' selection makes the dictionary lookup throw.
            Return m_TreeViewModels(SelectedAppSpace)
        End Get
    End Property

    Public ReadOnly Property SelectedNodes() As Dictionary(Of String, PIDXNode)
        Get
            Return m_TreeViewModels(SelectedAppSpace).CheckedNodes
        End Get
    End Property

    Public Property ObjectTree() As ObjectTree
        Get
            Return m_Tree
        End Get
        Set(ByVal value As ObjectTree)
            m_Tree = value
            ' Gives the newly attached tree the current space's view model. Later space changes
            ' reach the tree through LoadTreeViewModel.
            m_Tree.ViewModel = TreeViewModel
        End Set
    End Property


    Public Sub New()

        'INIT UI OPTIONS : Direkt aktiviert
        m_SaveCommand = New DelegateCommand(Of Object)(AddressOf OnSave, AddressOf OnCanSave)
        'INIT UI OPTIONS : Erst aktiveren wenn angenommen
        If Infrastructure.AppSpaces Is Nothing = False AndAlso Infrastructure.AppSpaces.Count > 0 Then SelectedAppSpace = Infrastructure.AppSpaces.Values.ToArray(0)

    End Sub

    Private Sub LoadTreeViewModel()

        Dim loadAppSpace As ApplicationSpace
        Dim viewModel As ElementSelectorTreeViewModel

        loadAppSpace = Me.SelectedAppSpace
        If m_TreeViewModels.ContainsKey(loadAppSpace) = False Then
            ' The view model comes from the selected space's own Unity container, not from a
            ' shared one.
            viewModel = loadAppSpace.UnityContainer.Resolve(Of ElementSelectorTreeViewModel)()
            m_TreeViewModels.Add(loadAppSpace, viewModel)
        Else
            viewModel = m_TreeViewModels(loadAppSpace)
        End If

        ' The tree is updated only if one is already attached. Otherwise the ObjectTree setter
        ' hands over the view model later.
        If viewModel Is Nothing = False AndAlso m_Tree Is Nothing = False Then m_Tree.ViewModel = viewModel
        Me.OnPropertyChanged("TreeViewModel")

    End Sub

    Private Function OnCanSave(ByVal param As Object) As Boolean
        Return True
    End Function

    Private Sub OnSave(ByVal param As Object)

        Try

            ' A parameter of "cancel" in any letter case raises the cancel event without touching
            ' the result flags. Any other value confirms the dialog.
            If param <> String.Empty AndAlso param.ToString().ToLower = "cancel" Then
                RaiseCancelEvent(Me, EventArgs.Empty)
                Exit Sub
            End If

            ' Both flags are set before the OK event is raised, so its handlers already see a
            ' positive result.
            m_CloseOnOK = True
            m_DialogResult = True

            RaiseOKEvent(Me, EventArgs.Empty)

        Catch ex As Exception
            ' Exceptions from the OK handlers are shown to the user in a message box instead of
            ' being propagated.
            MsgBox(String.Concat("Fehler beim speichern der Daten!", vbNewLine, ex.Message), MsgBoxStyle.Critical, "Speichern...")
        End Try

    End Sub

End Class
