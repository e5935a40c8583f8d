' Lets the user assign a parent template to each material from an import table whose number is not
' yet used as a template material by any component, and writes those choices back. The constructor
' loads the material rows and then the candidate parent templates from the data source passed in.
' Both are exposed as list properties that raise PropertyChanged when replaced, so bound controls
' refresh. Saving sends one update per material number; a separate button closes the window
' without saving.
Imports System.ComponentModel
Imports System.Windows

Public Class ImportDataTemplateEdit
    Inherits Window
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Data source given to the constructor; every query and update in this window runs against it.
    ''' </summary>
    Private ds As ISH.XMLStructure.ISHDataSource
    ''' <summary>
    ''' Only replacing the whole list raises PropertyChanged; adding or removing items does not
    ''' notify bindings.
    ''' </summary>
    Public Property ITTemplateParents As List(Of DeviceTemplateParent)
        Get
            Return _ITTemplateParents
        End Get
        Set(value As List(Of DeviceTemplateParent))
            _ITTemplateParents = value
            OnPropertyChanged("ITTemplateParents")
        End Set
    End Property
    Private _ITTemplateParents As List(Of DeviceTemplateParent)

    Public Class DeviceTemplateParent
        Property HID As String
        Property Name As String
    End Class

    Public Property APIDevices As List(Of APIDevice)
        Get
            Return _APIDevices
        End Get
        Set(value As List(Of APIDevice))
            _APIDevices = value
            OnPropertyChanged("APIDevices")
        End Set
    End Property
    Private _APIDevices As List(Of APIDevice)

    ''' <summary>
    ''' One material row: Name and Materialnummer are fixed at construction, and only TemplateParent
    ''' raises PropertyChanged when it changes.
    ''' </summary>
    Public Class APIDevice
        Implements INotifyPropertyChanged


        ''' <summary>
        ''' Argument order is name, material number, parent; LoadAPIDevices passes maktx first and
        ''' matnr second.
        ''' </summary>
        Sub New(name As String, materialnummer As String, templateparent As String)
            Me.Name = name
            Me.Materialnummer = materialnummer
            Me.TemplateParent = templateparent
        End Sub

        Property Name As String
        Property Materialnummer As String
        Property TemplateParent As String
            Get
                Return _TemplateParent
            End Get
            Set(value As String)
                _TemplateParent = value
                OnPropertyChanged("TemplateParent")
            End Set
        End Property
        Private _TemplateParent As String

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Private Sub OnPropertyChanged(Name As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
        End Sub
    End Class
    Public Sub New(ds As ISH.XMLStructure.ISHDataSource)
        InitializeComponent()
        Me.ds = ds

        ' Both queries run synchronously here, so a failing query throws out of the constructor
        ' before the window is shown.
        LoadAPIDevices()
        LoadTemplateParents()
    End Sub

    Private Sub LoadAPIDevices()


        ' Grouping by MATNR and maktx gives one row per material and text, and max() keeps the
        ' highest API_ParentTemplate when several import rows differ. Materials already listed as
        ' SAPMATNRTemplate are excluded.
        Dim t As DataTable = ds.RunQuery($"SELECT  MATNR
									,maktx
									,max(API_ParentTemplate) API_ParentTemplate
								FROM di.API_JALVOTIA_ITDoc
									where matnr NOT IN (
										SELECT sapmatnrtemplate
										FROM ish_torranor.ot_it_komponente
										where SAPMATNRTemplate is not null
										)
                                        group by MATNR
									,maktx

								")

        ' ToString turns a database null parent into an empty string.
        APIDevices = (From row In t Select New APIDevice(row.Item("maktx"), row.Item("matnr"), row.Item("API_ParentTemplate").ToString)).ToList
    End Sub

    Private Sub LoadTemplateParents()

        ' Only rows of the given TYPE_UID with state 10 whose hid starts with the 17-character
        ' prefix "@Standardgeraete-" are returned, sorted by name.
        Dim t As DataTable = ds.RunQuery($"SELECT hid
									,name
								FROM ISH_TORRANOR.pidx
								WHERE TYPE_UID = 'ecabf95d-2b4d-496c-a1af-c4bae86eb453'
									AND left(hid, 17) = '@Standardgeraete-'
								and state = 10
								ORDER BY name
								")
        ITTemplateParents = (From row In t Select New DeviceTemplateParent() With {.HID = row.Item("hid").ToString, .Name = row.Item("name").ToString}).ToList
    End Sub

    ''' <summary>
    ''' Every row is written, changed or not. The filter matches on matnr only, so all import rows
    ''' for one material get the same parent.
    ''' </summary>
    Private Sub SaveTemplateAssigns()

        For Each APIDevice In APIDevices
            Dim iu As New ISH.BLL.InsertUpateManager(ds, "di.API_JALVOTIA_ITDoc")
            iu.AddDataParameter("API_ParentTemplate", APIDevice.TemplateParent)
            iu.AddWhereParameter("matnr", APIDevice.Materialnummer)

            iu.PerformUpdate()
        Next


    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

    ''' <summary>
    ''' If any update throws, the loop stops and the success message is not shown.
    ''' </summary>
    Private Sub Button_Click_1(sender As Object, e As RoutedEventArgs)
        SaveTemplateAssigns()
        System.Windows.Forms.MessageBox.Show("Die Daten wurden erfolgreich gespeichert.", "Speichern erfolgreich", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub OnPropertyChanged(Name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
    End Sub


End Class
