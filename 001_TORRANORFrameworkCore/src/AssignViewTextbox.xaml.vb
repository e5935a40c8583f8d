' Shows, in a read-only text box, the location of the element assigned to the element identified
' by HID under the assignment type AssignType. Loaded subscribes to HID changes, looks up the
' region manager and refreshes once, and Unloaded drops the subscription again. Each refresh
' clears the box and reads the assignment type's row, whose RIGHT_KEY picks the side. It then
' fetches the assigned elements and builds four labelled lines from growing prefixes of the first
' assigned ID. Any failure leaves the box empty.
Imports ISH.XMLStructure
Imports ISH.Constants
Imports ISH.BLL
Imports System.Windows
Imports System.ComponentModel
Imports Microsoft.Practices.Unity

Partial Public Class AssignViewTextbox
    Inherits System.Windows.Controls.UserControl


    ''' <summary>
    ''' Only changes of HID trigger a refresh, because Loaded hooks only this property; a later
    ''' change of AssignType alone is not picked up.
    ''' </summary>
    Public Shared HIDProperty As DependencyProperty = DependencyProperty.Register(
                "HID", GetType(String), GetType(AssignViewTextbox))
    Public Shared AssignTypeProperty As DependencyProperty = DependencyProperty.Register(
                "AssignType", GetType(String), GetType(AssignViewTextbox))

    ''' <summary>
    ''' Set only by FindRegionManager; while it is Nothing every refresh just clears the box.
    ''' </summary>
    Private m_RegionManager As TORRANORRegionManager

    Public Property HID As String
        Get
            Return GetValue(HIDProperty)
        End Get
        Set(ByVal value As String)
            SetValue(HIDProperty, value)
        End Set
    End Property
    Public Property AssignType As String
        Get
            Return GetValue(AssignTypeProperty)
        End Get
        Set(ByVal value As String)
            SetValue(AssignTypeProperty, value)
        End Set
    End Property
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The handler is removed before it is added, so loading the control again does not attach it
    ''' twice. Any exception here is swallowed.
    ''' </summary>
    Private Sub AssignViewTextbox_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Try
            If Not DesignerProperties.GetIsInDesignMode(Me) Then
                Dim d As DependencyPropertyDescriptor = System.ComponentModel.DependencyPropertyDescriptor.FromProperty(AssignViewTextbox.HIDProperty, GetType(AssignViewTextbox))
                If (d IsNot Nothing) Then
                    d.RemoveValueChanged(Me, New EventHandler(AddressOf OnHIDChanged))
                    d.AddValueChanged(Me, New EventHandler(AddressOf OnHIDChanged))
                End If
                FindRegionManager()
                ' Refreshes once right away, since HID may already hold its value before the
                ' listener existed.
                OnHIDChanged(Me, System.EventArgs.Empty)
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' The property descriptor keeps a reference to the handler, so without this removal the
    ''' unloaded control would still be notified.
    ''' </summary>
    Private Sub AssignViewTextbox_Unloaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Unloaded
        Dim d As DependencyPropertyDescriptor = System.ComponentModel.DependencyPropertyDescriptor.FromProperty(AssignViewTextbox.HIDProperty, GetType(AssignViewTextbox))
        If (d IsNot Nothing) Then
            d.RemoveValueChanged(Me, New EventHandler(AddressOf OnHIDChanged))
        End If
    End Sub
    Private Sub FindRegionManager()
        Dim rm As Microsoft.Practices.Prism.Regions.IRegionManager = TORRANORRegionManager.FindRegionManager(Me)
        ' Only a TORRANORRegionManager is kept, because its AppSpace supplies the data source.
        ' With any other manager the box stays empty.
        If TypeOf (rm) Is TORRANORRegionManager Then
            m_RegionManager = rm
        End If
    End Sub
    Public Sub OnHIDChanged(sender As Object, e As System.EventArgs)
        Try
            Me.txtAssign.Text = ""
            ' In Visual Basic a string that is Nothing compares equal to String.Empty, so an unset
            ' HID or AssignType also skips the lookup.
            If Me.HID <> String.Empty AndAlso Me.AssignType <> String.Empty AndAlso m_RegionManager IsNot Nothing Then
                Dim ds As ISHDataSource = m_RegionManager.AppSpace.UnityContainer.Resolve(Of ISHDataSource)()
                Dim dtTypes As DataTable = DataElements.SelectAssignTypes(ds, Nothing)
                ' Doubling single quotes escapes the value inside the DataTable filter literal, so
                ' an ID like a'b becomes 'a''b'.
                Dim drTypes As DataRow() = dtTypes.Select("ID='" & Me.AssignType.Replace("'", "''") & "'")
                If drTypes IsNot Nothing AndAlso drTypes.Count > 0 Then
                    Dim side As DataElements.Side = DataElements.Side.Left
                    ' Only a RIGHT_KEY equal to RKV switches to the right side; any other key
                    ' keeps the left side.
                    If drTypes(0).Item("RIGHT_KEY") = Global.TORRANOR.Framework.Core.AssignType.AssignSideKeyTypes.RKV Then
                        side = DataElements.Side.Right
                    End If
                    ' AssignType must parse as a Guid; if it does not, the exception is logged and
                    ' the box stays empty.
                    Dim dtAssign As DataTable = DataElements.SelectAssignedElements(ds, m_RegionManager.AppSpace, New Guid(Me.AssignType), {Me.HID}, side, True)
                    If dtAssign IsNot Nothing AndAlso dtAssign.Rows.Count > 0 Then
                        Dim ID As String
                        Dim text As String
                        ' A left-side lookup reads ID1 and a right-side lookup reads ID2. Only the
                        ' first returned row is shown.
                        ID = CStr(dtAssign.Rows(0)(If(side = DataElements.Side.Left, "ID1", "ID2")))
                        text = ""
                        ' The same ID is cut into prefixes of 6, 10 and 14 characters for
                        ' property, object and floor, and used whole for the room. An ID shorter
                        ' than 14 characters makes Substring throw, so nothing is displayed.
                        text = "Liegenschaft: " & ISH.BLL.FMLiegenschaftsLayer.GetLiegDaten(ds, ID.Substring(0, 6), True, True) & vbCrLf
                        text = text & "Objekt: " & ISH.BLL.FMObjektLayer.GetObjektDaten(ds, ID.Substring(0, 10), False) & vbCrLf
                        text = text & "Geschoß: " & ISH.BLL.FMRKVLayer.GetGeschossName(ds, ID.Substring(0, 14)) & vbCrLf
                        text = text & "Raum: " & ISH.BLL.FMRKVLayer.GetRoomName(ds, ID, True, "keine Rauminformation gefunden.")

                        Me.txtAssign.Text = text
                    End If
                End If
            End If
        Catch ex As Exception
            ISH.LogHandler.LogError(GetType(AssignViewTextbox), "Fehler bei HID Changed", ex)
        End Try

    End Sub
End Class
