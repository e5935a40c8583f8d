' Shows the selected element's fields as a column of text-box controls inside a host panel and
' writes edits back to the database. LoadInputControls looks up the element's object type and
' loads its full data row. It exposes that row as a DataRowView for the panel's DataContext. It
' then adds one control per field definition, each bound by field name. Edit and View commands set
' the editing flag and rebuild the controls. Save writes the row only while editing is allowed and
' a row is loaded. Setting ParentControl also rebuilds, since controls can only be added once a
' panel exists.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Imports ISH.ObjectLibrary
Imports ISH.XMLStructure

Imports Microsoft.Practices.Unity
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Prism.Commands

Imports TORRANOR.Framework.Core.Commands
Imports TORRANOR.Framework.Core.Events
Imports TORRANOR.Framework.Core.GenericControls


Public Class DataEditingPanelViewModel
    Inherits ViewModelBase


#Region "Constructor"

    Public Sub New(ByVal eventaggregator As IEventAggregator, ByVal appSpace As ApplicationSpace, ByVal container As IUnityContainer, ByVal ds As ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)
        LoadInputControls()
    End Sub

#End Region

#Region "Notifcation"

    Protected Overrides Sub OnCommandExecuted(e As CommandExecutedEventArgs)
        MyBase.OnCommandExecuted(e)

        ' Both commands rebuild the controls, so switching mode also reloads the element's row
        ' from the database.
        If e.Command.Name = "TORRANOR_Object_Edit" OrElse e.Command.Name = "TORRANOR_Object_View" Then
            m_IsEditingAllowed = (e.Command.Name = "TORRANOR_Object_Edit")
            OnPropertyChanged("IsEditingAllowed")
            LoadInputControls()
        ElseIf e.Command.Name = "TORRANOR_Save" AndAlso m_IsEditingAllowed AndAlso m_Data IsNot Nothing Then
            SaveData()
        End If
    End Sub

    ''' <summary>
    ''' Writes the fields typed into the element's row to the database, as the data sheet does.
    ''' </summary>
    Private Sub SaveData()
        Try
            ' EndEdit commits pending edits on the row view into its DataRow before the table is
            ' handed on to be written.
            m_Data.EndEdit()
            DataElements.UpdateDataElements(m_ds, m_AppSpace.InfrastructureContainer, m_Data.Row.Table, False, m_AppSpace.SecurityProvider.UID)
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(DataEditingPanelViewModel), "Fehler beim Speichern der Daten!" & vbNewLine & ex.Message, ex)
        End Try
    End Sub

#End Region

    Private m_IsEditingAllowed As Boolean
    Private m_Data As DataRowView
    ''' <summary>
    ''' True while the element is shown for editing (TORRANOR_Object_Edit), False while only viewed.
    ''' </summary>
    Public ReadOnly Property IsEditingAllowed As Boolean
        Get
            Return m_IsEditingAllowed
        End Get
    End Property

    Private m_ParentControl As Panel
    ''' <summary>
    ''' Assigning a panel rebuilds its contents at once; assigning Nothing leaves the old controls
    ''' in the old panel.
    ''' </summary>
    Public Property ParentControl As Panel
        Get
            Return m_ParentControl
        End Get
        Set(value As Panel)
            m_ParentControl = value
            LoadInputControls()
        End Set
    End Property

    Private Sub LoadInputControls()
        ' Without a panel there is nowhere to place controls, so nothing happens until
        ' ParentControl is set.
        If ParentControl IsNot Nothing Then
            If m_SelectedElement IsNot Nothing Then
                Dim oType As ObjectType = m_AppSpace.ObjectTypes(m_SelectedElement.TypeId)

                ParentControl.Children.Clear()
                ' The fields bind to the element's data row by their names.
                Dim row As DataRow = DataElements.SelectFullElement(m_ds, m_AppSpace, m_SelectedElement)
                ' The DataRowView is taken from DefaultView at the row's position in Rows. That
                ' picks the matching row only while the default view keeps table order, with no
                ' sort or filter. A missing row gives a Nothing data context.
                m_Data = If(row Is Nothing, Nothing, row.Table.DefaultView(row.Table.Rows.IndexOf(row)))
                ParentControl.DataContext = m_Data

                For Each fdef As ObjectTypeFieldDefinition In oType.Fields.Values
                    Dim cntrl As New TORRANOR.Framework.Core.GenericControls.GenericControl

                    cntrl.ContentType = GenericControls.GenericControlContentType.TextBox
                    cntrl.Header = fdef.DisplayName
                    cntrl.HeaderOrientation = Orientation.Horizontal
                    cntrl.Margin = New Thickness(5)

                    ' The binding path is the field name and resolves against the DataRowView
                    ' inherited from ParentControl's DataContext. For example, a field named Title
                    ' binds to the row's Title column.
                    Dim oBinding As New Binding(fdef.Name)
                    BindingOperations.SetBinding(cntrl, GenericControls.GenericControl.BindingProperty, oBinding)

                    cntrl.IsReadOnly = fdef.IsReadOnly

                    ParentControl.Children.Add(cntrl)
                Next
            Else
                ' With no selected element the panel is emptied and m_Data cleared, so a later
                ' Save does nothing.
                ParentControl.Children.Clear()
                m_Data = Nothing
            End If
        End If
    End Sub

End Class
