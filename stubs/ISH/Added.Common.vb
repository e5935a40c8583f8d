' Stand-in for the host program's settings save, progress window, a document's plot file and its
' save that asks or not, an IFC element's position and key, the layer
' settings of a drawing (no viewer here, so nothing to apply), a type converter of lists, its order
' and contract views and its register rights editor (namespace GarlaRen of the host): only the
' members that TORRANOR's files call. The host's order and contract logic is not rebuilt.
Imports System.ComponentModel
Imports System.Windows.Input

Namespace ISH

    Partial Public Class PropertyService
        ''' <summary>The host writes its settings file; the stand-in keeps the settings in memory only.</summary>
        Public Shared Sub Save()
        End Sub
    End Class

    ''' <summary>The host's progress window: a caption and one progress bar.</summary>
    Public Class FProgress
        Inherits System.Windows.Forms.Form

        Public prgMain As New System.Windows.Forms.ProgressBar With {.Dock = System.Windows.Forms.DockStyle.Fill}

        Public Sub New()
            Me.ClientSize = New System.Drawing.Size(320, 30)
            Me.Controls.Add(prgMain)
        End Sub

        Public Property Caption As String
            Get
                Return Me.Text
            End Get
            Set(value As String)
                Me.Text = value
            End Set
        End Property
    End Class

End Namespace

Namespace ISH.XMLStructure

    Public Class LayerSettingsManager
        Public Shared Sub ApplyLayerSettings(redraw As Boolean)
        End Sub

        Public Shared Sub RefreshToolBar()
        End Sub
    End Class

End Namespace

Namespace ISH.XMLStructure.XMLDocument

    Partial Public Class XMLDoc
        ''' <summary>The plot file (DWF) the drawing was loaded from, and its layout.</summary>
        Public Property DWFPath As String
        Public Property LayoutName As String

        ''' <summary>Saves the document; the stand-in asks nothing either way.</summary>
        Public Sub Save(askUser As Boolean)
            Save()
        End Sub
    End Class

End Namespace

Namespace ISH.TypeConverters

    ''' <summary>Shows a list of texts joined by its separator, and splits such a text into the list again.</summary>
    Public Class ExpandableStringToArrayConverter
        Inherits System.ComponentModel.TypeConverter

        Private ReadOnly m_Separator As String

        Public Sub New(Optional separator As String = ";")
            m_Separator = separator
        End Sub

        Public Overrides Function CanConvertFrom(context As System.ComponentModel.ITypeDescriptorContext, sourceType As Type) As Boolean
            Return sourceType Is GetType(String) OrElse MyBase.CanConvertFrom(context, sourceType)
        End Function

        Public Overrides Function ConvertFrom(context As System.ComponentModel.ITypeDescriptorContext, culture As Globalization.CultureInfo, value As Object) As Object
            If TypeOf value Is String Then Return CStr(value).Split({m_Separator}, StringSplitOptions.RemoveEmptyEntries)
            Return MyBase.ConvertFrom(context, culture, value)
        End Function

        Public Overrides Function ConvertTo(context As System.ComponentModel.ITypeDescriptorContext, culture As Globalization.CultureInfo, value As Object, destinationType As Type) As Object
            If destinationType Is GetType(String) AndAlso TypeOf value Is String() Then Return String.Join(m_Separator, CType(value, String()))
            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function
    End Class

End Namespace

Namespace ISH.ISH2DEngine.ISHIfc

    Partial Public Class ISHIfcElement
        ''' <summary>Where the element stands in the drawing's coordinates.</summary>
        Public Property CadPosition As ISH.ISHGeometrics.ISHPoint

        Public Sub SetHid(hid As String)
            Me.HID = hid
        End Sub
    End Class

End Namespace

Namespace GarlaRen

    ''' <summary>The host's order module: its data source and security policy.</summary>
    Public Class ATVMain
        Public Shared Property DataSource As ISH.XMLStructure.ISHDataSource

        Public Shared Sub InitializeSecPolicy()
        End Sub
    End Class

    ''' <summary>The orders of an assigned element.</summary>
    Public Class AuftraegeViewModel
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Public Event ListChanged As ListChangedEventHandler

        Public Property AssignID As String
        Public Property AssignIDType As String
        Public Property ShowAllElements As Boolean
        Public Property Filters As New List(Of String)
        Public Property Bereiche As DataView
        Public Property SelectedBereich As DataRowView
        Public Property BereichEnable As Boolean

        Public Sub LoadAuftraege()
            RaiseEvent ListChanged(Me, New ListChangedEventArgs(ListChangedType.Reset, -1))
        End Sub
    End Class

    ''' <summary>The order being edited.</summary>
    Public Class AuftragEditViewModel
        Public Property Auftrag2Edit As Object
        Public Property IsDirty As Boolean
        Public Property CommandSave As ICommand
        Public Property CommandCancel As ICommand
    End Class

    ''' <summary>The order view's main view model; it asks its host for paths through its events.</summary>
    Public Class MainViewModel
        Public Event GetATVDocPath(ByRef DocPath As String)
        Public Event GetAnlage(ByRef Anlage As String)
        Public Event GetStandort(ByRef Standort As String)

        Public Property AuftraegeContext As New AuftraegeViewModel
        Public Property AuftragEditVM As AuftragEditViewModel
        Public Property AuftragMain As Object
        Public Property CurrentView As Object
        Public Property ChangeViewVisibility As System.Windows.Visibility
        Public Property ShowButtonText As Boolean
    End Class

    ''' <summary>The host's editor of the rights of a register item; here it shows nothing.</summary>
    Public Class ucCatalogRightsEditWPF
        Inherits System.Windows.Controls.UserControl

        Public Sub New(ds As ISH.XMLStructure.ISHDataSource, catalogId As Integer, itemId As Integer, isReadOnly As Boolean, validUntil As String, assignedItems As List(Of Integer))
        End Sub
    End Class

    ''' <summary>The host's contract list (WinForms) for an assigned HID.</summary>
    Public Class VertragMain
        Inherits System.Windows.Forms.UserControl

        Public Sub New(selectMode As Boolean, showAssigned As Boolean)
        End Sub

        Public Property AssignHID As String
        Public Property HideDetails As Boolean
        Public Property FromWI As Boolean
        Public Property PlugInManager As ISH.PlugInLib.PlugInManager
        Public Property DataGridContextMenu As System.Windows.Forms.ContextMenuStrip
        Public Property SelectedRow As DataRow
        Public Property SelectedDocuments As New List(Of DataRowView)

        Public Sub HideHeader()
        End Sub

        Public Sub ReloadDatenMitComboReload()
        End Sub

        Public Sub ReloadDatenWithoutRowChangeSupress()
        End Sub
    End Class

End Namespace

' Stand-in for the host's WPF helpers (ISH.Wpf.Common): an image scaled into a size.
Namespace ISH.Wpf.Common

    Public Module ImageFunctions
        ''' <summary>The image scaled to size; keepAspectRatio fits it into size without distortion.</summary>
        Public Function ResizeImage(image As System.Drawing.Image, size As System.Drawing.Size, keepAspectRatio As Boolean) As System.Drawing.Bitmap
            Dim width = size.Width, height = size.Height
            If keepAspectRatio Then
                Dim scale = Math.Min(size.Width / image.Width, size.Height / image.Height)
                width = Math.Max(1, CInt(image.Width * scale))
                height = Math.Max(1, CInt(image.Height * scale))
            End If
            Return New System.Drawing.Bitmap(image, width, height)
        End Function
    End Module

End Namespace

' Stand-in for the host's drawing engine as the script-icon handlers of 005 call it: distances between two
' screen points, and a placed block (group instance) with its scale, rotation, colours and
' attributes. The host's renderer is not rebuilt: a block has no geometry here, so it draws
' nothing, and its text renderer draws no text.
Namespace ISH.ISH2DEngine.ISHGraphObjects

    Partial Public Class ISHGGroupInstance
        Public Property ScaleX As Double = 1
        Public Property ScaleY As Double = 1
        Public Property Rotation As Double
        Public Property UseAcadInstColor As Boolean
        Public Property AcadElementColorInt As Integer
        Public Property AcadLayer As String
        Public Property Attributes As New List(Of ISHGAttribute)

        Public Sub Draw(g As System.Drawing.Graphics)
        End Sub

        Public Sub DrawSelectionBorder(g As System.Drawing.Graphics)
        End Sub

        Public Sub DrawTextParts(renderer As NativeTextRenderer)
        End Sub
    End Class

    ''' <summary>An attribute (a named text) of a placed block.</summary>
    Public Class ISHGAttribute
        Public Property Name As String
        Public Property Value As String

        Public Function Copy() As ISHGAttribute
            Return CType(MemberwiseClone(), ISHGAttribute)
        End Function
    End Class

    ''' <summary>The host's text renderer on a graphics surface.</summary>
    Public Class NativeTextRenderer
        Implements IDisposable

        Public Sub New(g As System.Drawing.Graphics, isPrinting As Boolean)
            Graphics = g
            Me.IsPrinting = isPrinting
        End Sub

        Public ReadOnly Property Graphics As System.Drawing.Graphics
        Public ReadOnly Property IsPrinting As Boolean

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace

Namespace ISH.ISH2DEngine.ISHDocuments

    Partial Public Class ISHGDocument
        ''' <summary>The distance from one screen point to another as a model vector.</summary>
        Public Function TransformDist2d(fromPoint As System.Drawing.Point, toPoint As System.Drawing.Point) As System.Drawing.PointF
            Return New System.Drawing.PointF(CSng(TransformDist2d(toPoint.X - fromPoint.X)), CSng(TransformDist2d(toPoint.Y - fromPoint.Y)))
        End Function
    End Class

End Namespace

Namespace ISH.XMLStructure

    Partial Public Class ISHTypeDescriptor
        Public Sub New()
        End Sub

        ''' <summary>A descriptor over the given field values: what it sets, they hold.</summary>
        Public Sub New(values As Dictionary(Of String, Object))
            Me.Values = values
        End Sub

        Public Shared Widening Operator CType(values As Dictionary(Of String, Object)) As ISHTypeDescriptor
            Return New ISHTypeDescriptor(values)
        End Operator
    End Class

End Namespace
