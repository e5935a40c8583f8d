' Supplies a list of signs filtered by an optional date range. The list is queried again on
' construction, on the refresh command, on LoadAll and on every date change. QueryElements gives
' three columns readable captions and publishes a new DataView through Elements. The two date
' setters keep the range in order by moving the other bound. TempButton runs a maintenance pass
' over the current drawing: it deletes pillar icons whose HID is no longer found in the pidx
' table, then saves the drawing.
Option Strict Off


Imports System.Collections.ObjectModel
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.Presentation
Imports TORRANOR.Framework.Core.Presentation.Dialogs
Imports TORRANOR.Framework.Core.Presentation.View
Imports TORRANOR.Framework.Core.Presentation.ViewModel
Imports TORRANOR.Framework.Core.Events
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Prism.ViewModel
Imports Microsoft.Practices.Unity
Imports Microsoft.Practices.Prism.Events

Imports ISH.Wpf.Controls


Imports ISH.XMLStructure
Imports ISH.XMLStructure.XMLDocument
Imports Microsoft.Reporting.WinForms.ReportParameter
Imports ISH.ISH2DEngine.ISHDocuments
Imports ISH.ISH2DEngine.ISHGraphObjects

Public Class ucSchilderListeViewModel
	Inherits ViewModelBase

	Private m_CommandRefresh As DelegateCommand(Of Object)


	Private m_Elements As DataView
	Private m_Types As DataView
	Private m_DateFrom As Date?
	Private m_DateTo As Date?
	Private m_GridColumns As New ObservableCollection(Of DataGridColumn)

	' Diverse Membervariable und Zeiger auf Verwaltungsobjekte
	Private m_SourceElements As New ObservableCollection(Of PIDXEntry)

	Public Sub New(container As IUnityContainer, appSpace As ApplicationSpace, ds As ISHDataSource, _
				   eventaggregator As IEventAggregator)
		m_ds = ds
		m_AppSpace = appSpace

		' Commands 
		Me.m_CommandRefresh = New DelegateCommand(Of Object)(AddressOf OnRefresh)


		m_CommandTempButton = New DelegateCommand(Of Object)(AddressOf Me.OnTempButton)


		QueryElements()
	End Sub

	Public ReadOnly Property TempButton As DelegateCommand(Of Object)
		Get
			Return m_CommandTempButton
		End Get
	End Property

	Private m_CommandTempButton As DelegateCommand(Of Object)
	Private Sub OnTempButton(param As Object)

		Try

			Dim doc = XMLDoc.CurrentXMLDoc.GraphDoc

			Dim gpList As New List(Of ISHGBase)

			For Each g As ISHGBase In doc.GraphObjects


				' Only icons attached to a graph node with theme HINWEISPFEILER and a non-empty
				' HID are checked.
				If TypeOf (g) Is ISHGIcon AndAlso g.AttachedObjects IsNot Nothing AndAlso TypeOf (g.AttachedObjects) Is ISHGraphNode Then

					'Knoten!!!				
					If CType(g.AttachedObjects, ISHGraphNode).ThemeStr = "HINWEISPFEILER" AndAlso g.AttachedObjects.ThemeFieldValues("HID") <> String.Empty Then

						'Pfeiler!!!

						Dim HID As String = g.AttachedObjects.ThemeFieldValues("HID")

						' Single quotes in the HID are doubled so the value stays inside the SQL
						' string literal.
						Dim sql = "select * from ish_torranor.pidx where HID = '" & HID.Replace("'", "''") & "'"
						Dim dt = m_ds.RunQuery(sql)
						' An icon is removed only when the query returns a table with zero rows. A
						' Nothing result leaves it in place.
						If dt IsNot Nothing AndAlso dt.Rows.Count = 0 Then
							'Pfeiler muss gelöscht werden ....
							gpList.Add(g)
						End If

					End If

				End If

			Next

			' Removal happens after the scan, so the GraphObjects collection is not changed while
			' it is being enumerated.
			For Each g As ISHGBase In gpList
				XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects.Remove(g.GetKey())
			Next
			XMLDoc.CurrentXMLDoc.Save(False)

			' Worked example: if two of five checked icons have no pidx row, both are removed and
			' the message reports 2.
			MsgBox("Fertig! Es wurde(n) " & gpList.Count & " Pfeiler gelöscht!")


		Catch ex As Exception
			' Any failure, including one during the save, is shown as the full exception text.
			MsgBox(ex.ToString)

		End Try

	End Sub

	Public ReadOnly Property CommandRefresh As DelegateCommand(Of Object)
		Get
			Return m_CommandRefresh
		End Get
	End Property

	Public Sub LoadAll()
		QueryElements()
	End Sub

	Private Sub OnRefresh(param As Object)
		QueryElements()
	End Sub

	Private Sub QueryElements()
		Dim dt As DataTable = DBLayerSchilder.SelectSchilder(m_ds, DateFrom, DateTo)
		dt.TableName = "Elemente"
		'Übersetzen ... (Exeption beim Übersetzen wird geworfen ...)

		For Each dc As DataColumn In dt.Columns

			' Only these three columns get display captions. The others keep their column name as
			' caption.
			If dc.ColumnName = "LZ_VON" Then dc.Caption = "Laufzeit von"
			If dc.ColumnName = "LZ_BIS" Then dc.Caption = "Laufzeit bis"
			If dc.ColumnName = "HID" Then dc.Caption = "Pfeiler"

		Next

		' Marks every row Unchanged, so the fresh table starts with no pending edits.
		dt.AcceptChanges()
		Dim dv As New DataView(dt)
		Elements = dv
	End Sub

	Public Property Elements() As DataView
		Get
			Return m_Elements
		End Get
		Set(ByVal value As DataView)
			m_Elements = value
			OnPropertyChanged("Elements")
		End Set
	End Property

	Public Property Types() As DataView
		Get
			Return m_Types
		End Get
		Set(ByVal value As DataView)
			m_Types = value
			OnPropertyChanged("Types")
		End Set
	End Property

	Public Property DateFrom() As Date?
		Get
			Return m_DateFrom
		End Get
		Set(ByVal value As Date?)
			m_DateFrom = value
			OnPropertyChanged("DateFrom")
			' Worked example: with DateTo on the 5th, setting DateFrom to the 10th moves DateTo to
			' the 11th. That setter queries once and this one queries again. Its own check does
			' not fire, because the 11th is not before the 10th.
			If m_DateFrom.HasValue And DateTo.HasValue AndAlso m_DateFrom > DateTo Then DateTo = CType(m_DateFrom.Value.AddDays(1.0), Date?)
			QueryElements()
		End Set
	End Property

	Public Property DateTo() As Date?
		Get
			Return m_DateTo
		End Get
		Set(ByVal value As Date?)
			m_DateTo = value
			OnPropertyChanged("DateTo")
			' Mirror rule: a DateTo before DateFrom pulls DateFrom back to one day before it.
			' Equal dates are left as they are.
			If DateFrom.HasValue And m_DateTo.HasValue AndAlso m_DateTo < DateFrom Then DateFrom = CType(m_DateTo.Value.AddDays(-1.0), Date?)
			QueryElements()
		End Set
	End Property


	Public Property GridColumns() As ObservableCollection(Of DataGridColumn)
		Get
			Return m_GridColumns
		End Get
		Set(ByVal value As ObservableCollection(Of DataGridColumn))
			m_GridColumns = value
			OnPropertyChanged("GridColumns")
		End Set
	End Property


  End Class
