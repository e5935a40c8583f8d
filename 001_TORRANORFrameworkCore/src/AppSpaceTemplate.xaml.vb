Imports Microsoft.Practices.Unity
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Windows.Media.Animation
Imports System.Windows
Imports System.Windows.Controls

Imports ISH.BLL
Imports ISH
Imports ISH.XMLStructure

''' <summary>
''' Dient als Template für Kind-Appspaces, die auch keine Metaeigenschaften bereitstellen.
''' Dieser Appspace stellt keine Eigenschaft zur Verfügung, sondern instanziert die Entsprechendne UI-Komponenten, aus den AppSpace-Projekten.
''' </summary>
''' <remarks></remarks>
Public Class AppSpaceTemplate
    Implements IAppSpaceView
    Implements IDisposable

    ''' <summary>
    ''' The list is taken from the container as the "UIParts" registration.
    ''' </summary>
    Private m_UIParts As List(Of UserControl)
    Private m_AppSpace As ApplicationSpace
    Private m_ds As ISH.XMLStructure.ISHDataSource
    Private disposedValue As Boolean

    ' Sub New initialisiert die Variablen und die Initialisierungskompenente InitializeComponent()
    Sub New(<Dependency("UIParts")> [UIParts] As List(Of UserControl), AppSpace As ApplicationSpace, ds As ISH.XMLStructure.ISHDataSource, <Dependency("ChildControl")> ChildControl As UserControl)
        InitializeComponent()
        m_UIParts = [UIParts]
        m_AppSpace = AppSpace
        m_ds = ds
        ' This is checked once, while the control is built. If the command later becomes
        ' executable, the toggle does not reappear.
        If Not m_AppSpace.GetCommand("TORRANOR_Object_New").CanExecute(Nothing) Then
            tglCreate.Visibility = Visibility.Collapsed
        End If
        ' The child's merged dictionaries are added to this control's own, so elements of the
        ' template, such as the toolbar and popup, can find the child's resources too. A
        ' missing or empty collection is skipped.
        If ChildControl.Resources IsNot Nothing AndAlso ChildControl.Resources.MergedDictionaries IsNot Nothing AndAlso ChildControl.Resources.MergedDictionaries.Count > 0 Then
            For Each rd As ResourceDictionary In ChildControl.Resources.MergedDictionaries
                Me.Resources.MergedDictionaries.Add(rd)
            Next
        End If
        'hier die MainView e.i. die Kindelemente, hinzufügen.
        ChildControl.Width = Double.NaN
        ChildControl.Height = Double.NaN
        ' Width and Height were reset to NaN (Auto) above. As the last child of a DockPanel
        ' with LastChildFill, the child then stretches over the whole second row.
        panHost.Children.Add(ChildControl)
        ' This check is independent of the command check above. Either one alone collapses the
        ' create toggle, and nothing in this class makes it visible again.
        If Not m_AppSpace.SecurityProvider.IsCommandAviable("TORRANOR_Show_Creation_Panel") Then
            tglCreate.Visibility = Visibility.Collapsed
        End If
    End Sub

    Private Sub AppSpaceTemplate_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
    End Sub
    ''' <summary>
    ''' Liefert den Eigentümer bzw. Parnet eines Logischen oder Visuellen Elementes (Visual, Visual3D).
    ''' </summary>
    ''' <param name="obj">DenendenciyObjekt, dessen Owner gesucht werden soll..</param>
    ''' <returns>Den Owner bzw. Parent des FrameworkElements.</returns>
    ''' <remarks>Type-Safe.</remarks>
    Public Shared Function GetParent([obj] As DependencyObject) As DependencyObject
        ' A Nothing argument returns Nothing.
        If obj Is Nothing Then
            Return Nothing
        End If

        'indien ein content-element, diese methode verwenden
        Dim ce As ContentElement = TryCast(obj, ContentElement)
        ' ContentElements are not Visuals, and VisualTreeHelper.GetParent throws for them, so
        ' they need their own branch.
        If ce IsNot Nothing Then
            Dim parent As DependencyObject = ContentOperations.GetParent(ce)
            If parent IsNot Nothing Then
                Return parent
            End If

            ' If no content parent is set, the logical parent is used. It is Nothing for a
            ' plain ContentElement.
            Dim fce As FrameworkContentElement = TryCast(ce, FrameworkContentElement)
            Return If(fce IsNot Nothing, fce.Parent, Nothing)
        End If

        'ansonsten VisualTreeHelper.GetParent verwenden
        Return System.Windows.Media.VisualTreeHelper.GetParent(obj)
    End Function
    ''' <summary>
    ''' Liefert Eigentümer eines Logischen oder Visuellen Elementes (Visual, Visual3D).
    ''' </summary>
    ''' <typeparam name="T">Der Typ des Eigentümers bzw. Parents.</typeparam>
    ''' <param name="obj">DenendenciyObjekt, dessen Owner gesucht werden soll..</param>
    ''' <returns>Den Owner bzw. Parent des FrameworkElements.</returns>
    ''' <remarks>Type-Safe.</remarks>
    Public Shared Function FindAncestorOrSelf(Of T As DependencyObject)([obj] As DependencyObject) As T
        ' The walk starts with obj itself, so an obj of type T is returned unchanged. It
        ' returns Nothing when the root is reached without a match.
        While obj IsNot Nothing
            Dim result As T = TryCast(obj, T)

            If result IsNot Nothing Then
                Return result
            End If

            obj = GetParent(obj)
        End While

        Return Nothing
    End Function
    ''' <summary>
    ''' Liefert den RootNode eines Logischen oder Visuellen Elementes (Visual, Visual3D).
    ''' </summary>
    ''' <typeparam name="T">Der Typ des RootNodes.</typeparam>
    ''' <param name="obj">DenendenciyObjekt, dessen RootNode gesucht werden soll.</param>
    ''' <returns>Den RootNode des FrameworkElements.</returns>
    ''' <remarks></remarks>
    Public Shared Function FindRootNodeOrSelf(Of T As DependencyObject)([obj] As DependencyObject) As T
        While obj IsNot Nothing
            ' The parents are walked up without conversion. Only the topmost element, the one
            ' without a parent, is converted to T and returned.
            Dim parent As DependencyObject = GetParent(obj)

            If parent Is Nothing Then
                Return DirectCast([obj], T)
            Else
                [obj] = parent
            End If
        End While

        Return Nothing
    End Function
    ''' <summary>
    ''' Liefert den Eigentümer bzw. Parnet eines Logischen oder Visuellen Elementes (Visual, Visual3D).
    ''' </summary>
    ''' <typeparam name="T">Der Typ des Eigentümers bzw. Parents.</typeparam>
    ''' <param name="obj">DenendenciyObjekt, dessen Owner gesucht werden soll..</param>
    ''' <returns>Den Owner bzw. Parent des FrameworkElements.</returns>
    ''' <remarks>Type-Safe.</remarks>
    Public Shared Function FindAppSpace(ByVal [obj] As DependencyObject) As UserControl
        ' The walk starts at the parent, so obj itself is never returned even if it is an
        ' IAppSpaceView. A match must derive from UserControl, or DirectCast throws.
        While obj IsNot Nothing
            Dim parent As DependencyObject = GetParent([obj])
            If TypeOf parent Is IAppSpaceView Then
                Return DirectCast(parent, UserControl)
            End If
            obj = parent
        End While

        Return Nothing
    End Function

    Private Sub cmdReports_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Both id lists come back in a form meant for an SQL IN clause.
        Dim FloorIDs As String = ISH.BLL.Common.ObjectKeyProvider.GetFloorIds_FromROOMs_SQLIn()
        Dim FlaechenIDs As String = ISH.BLL.Common.ObjectKeyProvider.GetRKVIds_FromCurrentSel_SQLIn("NETTOFLAECHE")
        Dim ReportPath As String = ISH.PlugInLib.PlugInManager.ReportsPath
        Dim arrFloorIDs() As String = FloorIDs.Split(",")
        If Not (arrFloorIDs Is Nothing Or arrFloorIDs.Length = 0) Then
            ' The report key is "TORRANOR-APP-" plus the app space id. The report opens as a
            ' preview in a popup window under the current user's name.
            Dim reports As Object = New ISH.BLL.DRARALIO.FReports(ReportPath, "TORRANOR-APP-" & Me.m_AppSpace.Id.ToString(), arrFloorIDs, m_ds.Connection, FlaechenIDs, m_AppSpace.SecurityProvider.RKVSecurityProperty.CurrentUser.Name, ISH.BLL.DRARALIO.ReportWindowStyle.Popup, ISH.BLL.DRARALIO.EnumReportAusgabe.rptAusgabe_Preview)
            ' reports is declared As Object, so ShowDialog is bound late, at run time.
            reports.ShowDialog()
        End If
    End Sub


#Region "IDisposable Support"
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Me.disposedValue = False Then
            If disposing Then
            End If
        End If
        ' The flag is set on every call, so repeated Dispose calls do nothing further. No
        ' resources are released here.
        Me.disposedValue = True
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ändern Sie diesen Code nicht. Fügen Sie Bereinigungscode in Dispose(disposing As Boolean) weiter oben ein.
        Dispose(True)
    End Sub
#End Region


End Class
