Imports System.Windows
Imports System.Windows.Media
Imports Microsoft.Practices.Prism.Regions
Imports Microsoft.Practices.Prism.Regions.Behaviors
Imports Microsoft.Practices.Unity
''' <summary>
''' Creates regions late, but passes creation on to the behavior of another application space
''' when the region manager found belongs to that space.
''' </summary>
Public Class TORRANORDelayedRegionCreationBehavior
    Inherits DelayedRegionCreationBehavior
    'VON PRISM-DelayedRegionCreationBehavior GEERBT, UM DIE PROBLEMATIK DES RegionManagerAccessor.UpdatingRegions
    'UEBERSCHREIBEN ZU KOENNEN.
    '-----------------------------------------------------------------------------------
    'DAS Prism-ORIGINAL VERWENDET EIN HashSet IM EreignisRaiser, WELCHES ZUFOLGE DEM
    'VERFASSER DER VON INSTANCE ZU INSTANCE ANDERE ELEMENT-REIHENFOLGE HAT
    '-----------------------------------------------------------------------------------

    Private m_AppSpace As ApplicationSpace
    Public Property AppSpace As ApplicationSpace
        Get
            Return m_AppSpace
        End Get
        Set(value As ApplicationSpace)
            m_AppSpace = value
        End Set
    End Property

    Public Sub New(mappings As RegionAdapterMappings, appSpace As ApplicationSpace)
        MyBase.New(mappings)
        m_AppSpace = appSpace
    End Sub

    Protected Overrides Function CreateRegion(targetElement As System.Windows.DependencyObject, regionName As String) As IRegion
        Dim regionmanager As IRegionManager = FindRegionManager(targetElement)
        ' A repeated name gets "_" and a new GUID appended so the manager accepts a second
        ' region; with a composite name such as "Main__1", the suffix ends up in the id part.
        If Not regionmanager Is Nothing AndAlso regionmanager.Regions.ContainsRegionWithName(regionName) Then regionName = regionName + "_" + Guid.NewGuid.ToString()

        ' A manager from another application space: that space's container resolves its own
        ' behavior, which creates the region, and this call returns Nothing.
        If TypeOf regionmanager Is TORRANORRegionManager Then
            'WENN DIE REGION VON templateRegionManager entnommen IST, NIX MACHEN.
            If Not m_AppSpace.Id = CType(regionmanager, TORRANORRegionManager).AppSpace.Id Then
                'DIE WEITERGEREICHT FNCTION STEHT NUR EINMAL ZUR VERFUEGUNG
                CType(regionmanager, TORRANORRegionManager).AppSpace.UnityContainer.Resolve(Of TORRANORDelayedRegionCreationBehavior)().CreateRegion(targetElement, regionName)
                Return Nothing
            End If
        ElseIf Not regionmanager Is Nothing Then
            'DER REGIONMANAGER HAT DIE TEMPLATE-REGIONEN BEREITS RASIERT !!!!!
            'KANN PASSIEREN WENN DIE TW ACKED IST AM ZEITPUNKT START TEMPLATE
            Return Nothing
        End If

        ' Reached only when no manager was found or the manager belongs to this application
        ' space.
        Return MyBase.CreateRegion(targetElement, regionName)
    End Function

    Private Function FindRegionManager(hostcontrol As DependencyObject) As IRegionManager
        Dim targetElement As DependencyObject = hostcontrol
        Dim regionmanager As IRegionManager

        Do
            ' The base accessor decides what counts as a manager; the loop stops at the first
            ' one found or at the root.
            regionmanager = MyBase.RegionManagerAccessor.GetRegionManager(targetElement)
            Dim parent As DependencyObject = LogicalTreeHelper.GetParent(targetElement)
            If parent Is Nothing Then parent = (VisualTreeHelper.GetParent(targetElement))
            targetElement = parent
        Loop While regionmanager Is Nothing AndAlso Not targetElement Is Nothing

        Return regionmanager
    End Function
End Class
