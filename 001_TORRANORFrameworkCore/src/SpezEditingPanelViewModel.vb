Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Unity
Imports ISH.XMLStructure
Imports TORRANOR.Framework.Core.Events
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.IO

''' <summary>
''' Viewmodel der dafür Sorgt, dass auf bestimmte Objeckttypen 
''' ein spezialisiertes Bearbeitungsinterface dargestellt wird.
''' </summary>
''' <remarks></remarks>
Public Class SpezEditingPanelViewModel
    Inherits ViewModelBase

    Private m_HostPanel As Panel
    Private m_DataContext As Object
    Private m_TypeId As Guid?


    ''' <summary>
    ''' Wird als Datacontext an das pkxcontrol übergeben.
    ''' Wenn festgestellt wird, dass eine Spezialmaske für den darzustellenden Typen existiert
    ''' wird diese dynamisch geladen und an den HostPanel weitergereicht.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DataContext() As Object
        Get
            Return m_DataContext
        End Get
        Set(ByVal value As Object)
            m_DataContext = value
            ' No type id is known yet, so the command history is replayed; a command run before
            ' this panel existed can set m_TypeId this way. The value is stored above first, so a
            ' load started by the replay binds the new data context. The check below may then load
            ' the mask a second time.
            If m_TypeId Is Nothing Then
                CheckCommandHistory(m_AppSpace)
            End If

            If Not m_TypeId Is Nothing Then
                LoadEdit(m_TypeId.Value)
            End If

        End Set
    End Property

    ''' <summary>
    '''  Panel in dem die Editoberfläche dargestellt wird.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property HostPanel() As Panel
        Get
            Return m_HostPanel
        End Get
        Set(ByVal value As Panel)
            m_HostPanel = value
            ' HostPanel and DataContext can arrive in either order. Both setters reload once a
            ' type id is known, and LoadEdit returns early while no panel is set.
            If Not m_TypeId Is Nothing Then
                LoadEdit(m_TypeId.Value)
            End If
        End Set
    End Property


#Region "Command Execution"


    Public Sub New(eventaggregator As IEventAggregator, appSpace As ApplicationSpace, container As IUnityContainer, ds As ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)
    End Sub

    ''' <summary>
    ''' Takes the first history entry with one of the four keys and stops at a null parameter. The
    ''' replay always uses TORRANOR_Object_View, so in a template region it only records m_TypeId.
    ''' Nothing is loaded then until DataContext or HostPanel is set.
    ''' </summary>
    Protected Overrides Sub CheckCommandHistory(appSpace As ApplicationSpace)
        For i = 0 To appSpace.CommandHistory.Count - 1

            If appSpace.CommandHistory(i).Key = "TORRANOR_Object_View" OrElse appSpace.CommandHistory(i).Key = "TORRANOR_Object_Edit" OrElse _
               appSpace.CommandHistory(i).Key = "TORRANOR_ShowTemplates" OrElse appSpace.CommandHistory(i).Key = "TORRANOR_EditTemplates" Then
                Dim p As SingleEntryCommandParameter = appSpace.CommandHistory(i).Value
                If p Is Nothing Then Exit For
                OnCommandExecuted(New Events.CommandExecutedEventArgs(p, appSpace.GetCommand("TORRANOR_Object_View")))
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' The base implementation is not called, so commands never update ElementSelection in this
    ''' panel.
    ''' </summary>
    Protected Overrides Sub OnCommandExecuted(e As CommandExecutedEventArgs)

        Try

            If TypeOf (e.Param) Is SingleEntryCommandParameter Then

                Dim p As SingleEntryCommandParameter = e.Param

                'Reaktion darauf nur, wenn der gewählte Objekttyp angezeigt wird
                m_TypeId = p.PIDXEntry.TypeId

                ' m_TypeId is already updated for every single-entry command, including names not
                ' handled below. The setters later load the mask for it.
                Select Case e.Command.Name

                    Case "TORRANOR_Object_View", "TORRANOR_Object_Edit"
                        If (IsTemplateRegion) Then Return
                        LoadEdit(m_TypeId.Value)

                    Case "TORRANOR_EditTemplates"
                        If (IsTemplateRegion) Then LoadEdit(m_TypeId.Value)

                End Select

            End If

        Catch ex As Exception
            m_TypeId = Nothing
            ISH.LogHandler.ShowError(GetType(SpezEditingPanelViewModel),
                        "Fehler beim laden der Subbearbeitungsmaske." & vbCrLf & ex.Message, ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Wurden keine Editortemplates zu diesem Typen gefunden, so wird auch nichts angezeigt.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub LoadEdit(typeUid As Guid)
        Try
            If Me.HostPanel Is Nothing Then Return
            ' The panel is cleared before the lookup, so a type without a mask, or a failed load,
            ' leaves it empty.
            Me.HostPanel.Children.Clear()
            Dim xaml As String = DataTypes.GetSpezEditXAMLForType(m_ds, typeUid)
            Dim view As FrameworkElement = Nothing
            If xaml <> String.Empty Then
                view = CreateControl(xaml)
                Me.HostPanel.Children.Add(view)
                view.DataContext = Me.DataContext
            End If
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(SpezEditingPanelViewModel),
                        "Fehler beim laden der Subbearbeitungsmaske." & vbCrLf & ex.Message, ex)
        End Try

    End Sub


    ''' <summary>
    ''' Erstellt ein UserControl aus einem XAML String
    ''' </summary>
    ''' <param name="XAML">Xaml Oberflächenbeschreibung</param>
    ''' <returns>UserControl</returns>
    Private Function CreateControl(ByVal XAML As String) As UserControl
        Dim reader As New XamlReader
        Tools.FixPrismNamespaces(XAML)

        Dim MemStr As New MemoryStream(System.Text.Encoding.UTF8.GetBytes(XAML))
        ' Load returns Object. A root element that is not a UserControl throws
        ' InvalidCastException, which LoadEdit reports.
        Dim uc As UserControl = System.Windows.Markup.XamlReader.Load(MemStr)
        MemStr.Close()
        MemStr.Dispose()

        Return uc
    End Function


End Class
