' Stand-in for the host's small dialogs of ISH.BLL: the date range FDate, the list selection
' FAuswahl with its column list dtSpalten (WinForms), the filter window FilterWindow, the order
' category selector AuftragKategorieSelector and the company selector CompanySelector (WPF).
Imports System.Windows.Forms

Namespace ISH.BLL

    ''' <summary>A date range, with a check box that switches the range filter on.</summary>
    Public Class FDate
        Inherits Form

        Public ReadOnly datVon As New DateTimePicker() With {.Dock = DockStyle.Top}
        Public ReadOnly datTo As New DateTimePicker() With {.Dock = DockStyle.Top}
        Public ReadOnly chkEnable As New CheckBox() With {.Dock = DockStyle.Top, .Text = "Datumsfilter", .Visible = False}

        Public Sub New()
            Text = "Datum"
            AddOkCancel(Me)
            Controls.Add(datTo)
            Controls.Add(datVon)
            Controls.Add(chkEnable)
        End Sub

        Friend Shared Sub AddOkCancel(form As Form)
            Dim cmdOK As New Button() With {.Text = "OK", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}
            Dim cmdCancel As New Button() With {.Text = "Abbrechen", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.Cancel}
            form.Controls.Add(cmdOK)
            form.Controls.Add(cmdCancel)
            form.AcceptButton = cmdOK
            form.CancelButton = cmdCancel
        End Sub
    End Class

    ''' <summary>The columns that FAuswahl shows.</summary>
    Public Class dtSpalten
        Inherits List(Of DataGridViewTextBoxColumn)

        Public Sub AddNeueSpalte(name As String, headerText As String, dataPropertyName As String, width As Integer, autoSizeMode As DataGridViewAutoSizeColumnMode)
            Add(New DataGridViewTextBoxColumn() With {.Name = name, .HeaderText = headerText, .DataPropertyName = dataPropertyName,
                                                       .Width = width, .AutoSizeMode = autoSizeMode})
        End Sub
    End Class

    Public Enum EnumRueckgabeNumericOrString
        Numeric
        StringOnly
    End Enum

    ''' <summary>
    ''' Rows of a table to choose from. AuswahlID is the key of the chosen row; AuswahlString
    ''' lists the keys of the chosen rows, comma separated (quoted for StringOnly).
    ''' </summary>
    Public Class FAuswahl
        Inherits Form

        Private ReadOnly m_KeyColumn As String
        Private ReadOnly grdRows As New DataGridView() With {.Dock = DockStyle.Fill, .AutoGenerateColumns = False, .ReadOnly = True,
                                                             .AllowUserToAddRows = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect}
        Private ReadOnly cmdRemoveAssignment As New Button() With {.Text = "Zuweisung entfernen", .Dock = DockStyle.Bottom, .Visible = False}

        Public Sub New(ds As ISH.XMLStructure.ISHDataSource, title As String, owner As Object, caption As String,
                       table As DataTable, columns As dtSpalten, keyColumn As String)
            Text = title
            m_KeyColumn = keyColumn
            grdRows.Columns.AddRange(columns.ToArray())
            grdRows.DataSource = table
            Controls.Add(grdRows)
            Controls.Add(New Label() With {.Text = caption, .Dock = DockStyle.Top})
            Controls.Add(cmdRemoveAssignment)
            FDate.AddOkCancel(Me)
            AddHandler cmdRemoveAssignment.Click, Sub()
                                                      grdRows.ClearSelection()
                                                      DialogResult = DialogResult.OK
                                                  End Sub
            AddHandler FormClosing, Sub() If DialogResult <> DialogResult.OK Then grdRows.ClearSelection()
        End Sub

        Public Property Mehrfachauswahl As Boolean
            Get
                Return grdRows.MultiSelect
            End Get
            Set(value As Boolean)
                grdRows.MultiSelect = value
            End Set
        End Property

        Public Property RueckgabeNumericOrString As EnumRueckgabeNumericOrString = EnumRueckgabeNumericOrString.Numeric

        Public Property ShowButtonZuweisungEntfernen As Boolean
            Get
                Return cmdRemoveAssignment.Visible
            End Get
            Set(value As Boolean)
                cmdRemoveAssignment.Visible = value
            End Set
        End Property

        Private ReadOnly Property SelectedKeys As IEnumerable(Of Object)
            Get
                Return grdRows.SelectedRows.Cast(Of DataGridViewRow)().Select(Function(r) CType(r.DataBoundItem, DataRowView)(m_KeyColumn))
            End Get
        End Property

        ''' <summary>The key of the chosen row, Nothing when none is chosen.</summary>
        Public ReadOnly Property AuswahlID As Object
            Get
                Return SelectedKeys.FirstOrDefault()
            End Get
        End Property

        Public ReadOnly Property AuswahlString As String
            Get
                Dim quote = If(RueckgabeNumericOrString = EnumRueckgabeNumericOrString.StringOnly, "'", "")
                Return String.Join(",", SelectedKeys.Select(Function(k) quote & Convert.ToString(k).Replace("'", "''") & quote))
            End Get
        End Property
    End Class

    ''' <summary>A window over a list: the typed text filters it; the chosen item becomes the combo box's selection.</summary>
    Public Class FilterWindow
        Inherits System.Windows.Window

        Public Sub New(view As DataView, combo As System.Windows.Controls.ComboBox, filterText As String)
            Title = "Auswahl"
            Width = 300
            Height = 400
            Dim txtFilter As New System.Windows.Controls.TextBox() With {.Text = filterText}
            Dim lstItems As New System.Windows.Controls.ListBox() With {.ItemsSource = view, .DisplayMemberPath = view.Table.Columns(0).ColumnName}
            Dim panel As New System.Windows.Controls.DockPanel()
            System.Windows.Controls.DockPanel.SetDock(txtFilter, System.Windows.Controls.Dock.Top)
            panel.Children.Add(txtFilter)
            panel.Children.Add(lstItems)
            Content = panel
            AddHandler txtFilter.TextChanged,
                Sub() view.RowFilter = If(txtFilter.Text = String.Empty, String.Empty,
                                          "CONVERT([" & view.Table.Columns(0).ColumnName & "], 'System.String') LIKE '%" & txtFilter.Text.Replace("'", "''").Replace("[", "[[]").Replace("*", "[*]").Replace("%", "[%]") & "%'")
            AddHandler lstItems.MouseDoubleClick, Sub()
                                                      combo.SelectedItem = lstItems.SelectedItem
                                                      DialogResult = True
                                                  End Sub
        End Sub
    End Class

    ''' <summary>A WPF dialog of labelled input fields with OK and Cancel.</summary>
    Public MustInherit Class FieldsDialog
        Inherits System.Windows.Window

        Private ReadOnly m_Fields As New System.Windows.Controls.StackPanel()

        Protected Sub New(title As String)
            Me.Title = title
            SizeToContent = System.Windows.SizeToContent.WidthAndHeight
            Dim cmdOK As New System.Windows.Controls.Button() With {.Content = "OK", .IsDefault = True}
            Dim cmdCancel As New System.Windows.Controls.Button() With {.Content = "Abbrechen", .IsCancel = True}
            AddHandler cmdOK.Click, Sub() DialogResult = True
            Dim panel As New System.Windows.Controls.StackPanel()
            panel.Children.Add(m_Fields)
            panel.Children.Add(cmdOK)
            panel.Children.Add(cmdCancel)
            Content = panel
        End Sub

        Protected Function AddField(label As String, value As Object) As System.Windows.Controls.TextBox
            Dim txt As New System.Windows.Controls.TextBox() With {.Text = Convert.ToString(value)}
            AddControl(label, txt)
            Return txt
        End Function

        Protected Sub AddControl(label As String, control As System.Windows.UIElement)
            m_Fields.Children.Add(New System.Windows.Controls.Label() With {.Content = label})
            m_Fields.Children.Add(control)
        End Sub

        Protected Shared Function ToId(txt As System.Windows.Controls.TextBox) As Integer?
            Dim id As Integer
            Return If(Integer.TryParse(txt.Text, id), id, CType(Nothing, Integer?))
        End Function
    End Class

    ''' <summary>An order category: area, main and sub category by their ids.</summary>
    Public Class AuftragKategorieSelector
        Inherits FieldsDialog

        Private ReadOnly txtBereich As System.Windows.Controls.TextBox
        Private ReadOnly txtOberkategorie As System.Windows.Controls.TextBox
        Private ReadOnly txtUnterkategorie As System.Windows.Controls.TextBox

        Public Sub New(bereichId As Integer?, oberkategorieId As Integer?, unterkategorieId As Integer?)
            MyBase.New("Kategorie")
            txtBereich = AddField("Bereich", bereichId)
            txtOberkategorie = AddField("Oberkategorie", oberkategorieId)
            txtUnterkategorie = AddField("Unterkategorie", unterkategorieId)
        End Sub

        Public ReadOnly Property BereichID As Integer?
            Get
                Return ToId(txtBereich)
            End Get
        End Property

        Public ReadOnly Property OberkategorieID As Integer?
            Get
                Return ToId(txtOberkategorie)
            End Get
        End Property

        Public ReadOnly Property UnterkategorieID As Integer?
            Get
                Return ToId(txtUnterkategorie)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A company of the company register (T_FIRMENVERWALTUNG, only the trade gewerkFilter when
    ''' given) with one of its contacts, and a mailbox id.
    ''' </summary>
    Public Class CompanySelector
        Inherits FieldsDialog

        Private ReadOnly cmbFirma As New System.Windows.Controls.ComboBox() With {.DisplayMemberPath = "FIRMA", .SelectedValuePath = "AUTOID"}
        Private ReadOnly cmbAnsprechpartner As New System.Windows.Controls.ComboBox() With {.DisplayMemberPath = "ANSPRECHPERSON", .SelectedValuePath = "AUTOID"}
        Private ReadOnly txtPostfach As System.Windows.Controls.TextBox

        Public Sub New(firmaId As Object, ansprechpartnerId As Integer?, postfachId As Integer?, gewerkFilter As String, usePnr As Boolean)
            MyBase.New("Firma")
            Dim ds = ISH.XMLStructure.XMLProject.ActiveProject.DefaultDataSource
            AddControl("Firma", cmbFirma)
            AddControl("Ansprechpartner", cmbAnsprechpartner)
            txtPostfach = AddField("Postfach", postfachId)
            cmbFirma.ItemsSource = If(String.IsNullOrEmpty(gewerkFilter),
                ds.RunQuery("SELECT AUTOID, FIRMA FROM dbo.T_FIRMENVERWALTUNG ORDER BY FIRMA"),
                ds.RunQuery("SELECT AUTOID, FIRMA FROM dbo.T_FIRMENVERWALTUNG WHERE GEWERK = @gewerk ORDER BY FIRMA", ds.GetNewParameter("gewerk", gewerkFilter))).DefaultView
            AddHandler cmbFirma.SelectionChanged,
                Sub() cmbAnsprechpartner.ItemsSource = ds.RunQuery("SELECT AUTOID, ANSPRECHPERSON FROM dbo.T_FIRMENVERWALTUNG_ANSPRECHPARTNER WHERE FIRMENID = @id ORDER BY ANSPRECHPERSON",
                                                                   ds.GetNewParameter("id", If(cmbFirma.SelectedValue, DBNull.Value))).DefaultView
            cmbFirma.SelectedItem = cmbFirma.Items.Cast(Of DataRowView)().FirstOrDefault(Function(r) r("AUTOID").ToString() = Convert.ToString(firmaId))
            cmbAnsprechpartner.SelectedItem = cmbAnsprechpartner.Items.Cast(Of DataRowView)().FirstOrDefault(Function(r) r("AUTOID").ToString() = Convert.ToString(ansprechpartnerId))
        End Sub

        Public ReadOnly Property FirmaId As Object
            Get
                Return cmbFirma.SelectedValue
            End Get
        End Property

        Public ReadOnly Property AnsprechpartnerId As Object
            Get
                Return cmbAnsprechpartner.SelectedValue
            End Get
        End Property

        Public ReadOnly Property PostfachId As Integer?
            Get
                Return ToId(txtPostfach)
            End Get
        End Property
    End Class

End Namespace
