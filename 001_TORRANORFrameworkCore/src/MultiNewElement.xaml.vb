Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Practices.Prism.Regions
Imports Microsoft.Practices.Unity
Imports ISH.XMLStructure


''' <summary>
''' Dialog for creating several elements. The content tab shows an editing panel when the object
''' type has a new-edit mask, or an info label otherwise.
''' </summary>
Public Class MultiNewElement : Inherits DialogUIPart

	''' <summary>
	''' Shared, so the position outlives this instance and the next dialog opens where the last one
	''' closed.
	''' </summary>
	Private Shared m_DialogPosition As Point
    Private m_Container As IUnityContainer
    Private m_AppSpace As ApplicationSpace
    Private m_RegionManager As IRegionManager
    Private m_Registry As IRegionViewRegistry
    Private m_ds As ISHDataSource

    Public Property OEP As UI.ObjectEditingPanel

    ''' <summary>
    ''' Data source, app space, region manager and registry are kept for the editing panel built on
    ''' Loaded.
    ''' </summary>
    Public Sub New(container As IUnityContainer, ds As ISHDataSource, registry As IRegionViewRegistry, regionmanager As IRegionManager, appSpace As ApplicationSpace)

        InitializeComponent()
        m_ds = ds
        m_Container = container
        m_AppSpace = appSpace
        m_RegionManager = regionmanager
        m_Registry = registry

    End Sub


    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        RaiseDialogCloseEvent(sender, EventArgs.Empty)
    End Sub

	Private Sub MultiNewElement_CloseDialog(sender As Object, e As System.EventArgs) Handles Me.CloseDialog

		'STORE POSITION OF WINDOW
		If TypeOf (Parent) Is FDialog Then
			Dim dialog As FDialog = CType(Parent, FDialog)
			m_DialogPosition = New Point(dialog.Left, dialog.Top)
		End If

	End Sub

	''' <summary>
	''' Needs a MultiNewElementViewModel as DataContext whose TypeUid exists in the app space's
	''' ObjectTypes. An X of 0 counts as no stored position.
	''' </summary>
	Private Sub MultiNewElement_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

		'START OF DIALOG SHIFT TO IT'S REMEMBERD POSITION
		If m_DialogPosition.X <> 0.0 Then
			If TypeOf (Parent) Is FDialog Then
				Dim dialog As FDialog = CType(Parent, FDialog)
				dialog.Left = m_DialogPosition.X
				dialog.Top = m_DialogPosition.Y
			End If
		End If

        'Falls eine Bearbeitungsmaske angegeben ist, die verwenden...
        If m_AppSpace.ObjectTypes(CType(Me.DataContext, MultiNewElementViewModel).TypeUid).NewEditId.HasValue = True AndAlso
          m_AppSpace.ObjectTypes(CType(Me.DataContext, MultiNewElementViewModel).TypeUid).NewEditId.HasValue = True AndAlso
          m_AppSpace.ObjectTypes(CType(Me.DataContext, MultiNewElementViewModel).TypeUid).NewEditId <> Guid.Empty Then

            'Zwischenmaske zum editieren der Eigenschaften
            OEP = New TORRANOR.Framework.Core.UI.ObjectEditingPanel(m_ds, m_AppSpace, m_RegionManager, m_Registry)
            OEP.NewElement = True
            'Wichtig: Keine ViewOptions verfügbar --> Es existiert ja noch kein Element um diese aufzurufen
            OEP.Width = Double.NaN 'beachten, wichtig für die Dynamik
            ' NaN means Auto in WPF, so the panel sizes with dkEditing instead of a fixed size.
            OEP.Height = Double.NaN
            OEP.RegisterUICommands = False 'wichtig, sonst gibt es keine SteuerElement mehr! (schon geladen)

            'Als PIDXEntry hier eintragen, weil Var wichtig für OEP und entsprechend benötigt wird
            'Wichtig : PIDX-Entry erzeugen und nicht wieder komplett auffüllen wie bereit in der LoadData-Funktion!!!
            Dim Id As Guid = Guid.NewGuid()
            ' Placeholder entry with a fresh Guid and the dialog's type, so the panel has an
            ' element to edit.
            Dim entry As New PIDXEntry(Id.ToString(), String.Empty, 1, CType(Me.DataContext, MultiNewElementViewModel).TypeUid, String.Empty, String.Empty, 0, PIDXEntryState.None, 0, Nothing)
            ' Assigned after the flags above, because setting Entry starts the panel's loading.
            OEP.Entry = entry
            dkEditing.Children.Add(OEP)

            'Im Hintergrund das Benötigte laden und aufbereiten!
            '--> Passiert im OEP.Entry muß nirgendwo erneut passieren

        Else

            'Ein Infolabel anzeigen, damit es nicht wie ein Fehler aussieht!
            Dim lab As New Label
            lab.Content = "keine Bearbeitungsmaske verfügbar."
            lab.VerticalAlignment = Windows.VerticalAlignment.Center
            lab.HorizontalAlignment = Windows.HorizontalAlignment.Center
            dkEditing.Children.Add(lab)

        End If

    End Sub
End Class
