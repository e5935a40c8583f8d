' Stand-in for the host's person selection: the dialog ISH.BLL.FPersauswahl (persons of
' T_FMS_PERSON to tick, at most a given number), its wrapper ISH.BLL.Persons.PersonSelector and
' the WPF field ISH.BLL.PersonSelector that opens it. PNRs are given back as "PNR;PNR;", names
' as "Name Vorname; Name Vorname".
Imports System.Windows.Forms
Imports ISH.XMLStructure

Namespace ISH.BLL

    Public Class FPersauswahl
        Inherits Form

        Public Enum ExternalActions
            None
            Close
        End Enum

        Private ReadOnly m_ds As ISHDataSource
        Private ReadOnly m_MaxCount As Integer
        Private ReadOnly m_StartPnrs As String
        Private ReadOnly lstPersons As New CheckedListBox() With {.Dock = DockStyle.Fill, .CheckOnClick = True}
        Private ReadOnly m_Persons As New List(Of KeyValuePair(Of String, String))

        Public Sub New(ds As ISHDataSource, pnrs As String, maxCount As Integer, externalAction As ExternalActions)
            m_ds = ds
            m_StartPnrs = If(pnrs, String.Empty)
            m_MaxCount = maxCount
            Text = "Personenauswahl"
            Dim cmdOK As New Button() With {.Text = "OK", .Dock = DockStyle.Bottom}
            Dim cmdCancel As New Button() With {.Text = "Abbrechen", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.Cancel}
            Controls.Add(lstPersons)
            Controls.Add(cmdOK)
            Controls.Add(cmdCancel)
            CancelButton = cmdCancel
            AddHandler cmdOK.Click, AddressOf OnOK
            AddHandler Load, Sub() LoadPersons()
        End Sub

        Public Property ShowVirtuellePersonen As Boolean
        Public Property PNRs As String = String.Empty
        Public Property Names As String = String.Empty

        Private Sub LoadPersons()
            Dim selected = m_StartPnrs.Split(";"c).Select(Function(p) p.Trim()).Where(Function(p) p <> String.Empty).ToList()
            lstPersons.Items.Clear()
            m_Persons.Clear()
            For Each row As DataRow In m_ds.RunQuery("SELECT PNR, FNAM, VNAM FROM T_FMS_PERSON ORDER BY FNAM, VNAM").Rows
                Dim pnr = row("PNR").ToString()
                Dim name = (row("FNAM").ToString() & " " & row("VNAM").ToString()).Trim()
                m_Persons.Add(New KeyValuePair(Of String, String)(pnr, name))
                lstPersons.Items.Add(name & " (" & pnr & ")", selected.Contains(pnr))
            Next
        End Sub

        Private Sub OnOK(sender As Object, e As EventArgs)
            Dim chosen = lstPersons.CheckedIndices.Cast(Of Integer)().Select(Function(i) m_Persons(i)).ToList()
            If m_MaxCount > 0 AndAlso chosen.Count > m_MaxCount Then
                MessageBox.Show("Es können höchstens " & m_MaxCount & " Personen gewählt werden.", Text)
                Return
            End If
            PNRs = String.Concat(chosen.Select(Function(p) p.Key & ";"))
            Names = String.Join("; ", chosen.Select(Function(p) p.Value))
            DialogResult = DialogResult.OK
        End Sub
    End Class

    ''' <summary>
    ''' A field for persons: a text box with the chosen names and a button that opens the person
    ''' selection on the active project's data source. PNRProperty holds the chosen PNRs.
    ''' </summary>
    Public Class PersonSelector
        Inherits System.Windows.Controls.UserControl

        Public Shared ReadOnly PNRPropertyProperty As DependencyProperty =
            DependencyProperty.Register("PNRProperty", GetType(String), GetType(PersonSelector),
                                        New FrameworkPropertyMetadata(String.Empty, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

        Private ReadOnly txtNames As New System.Windows.Controls.TextBox() With {.IsReadOnly = True}

        Public Sub New()
            Dim cmdSelect As New System.Windows.Controls.Button() With {.Content = "..."}
            Dim panel As New System.Windows.Controls.DockPanel()
            System.Windows.Controls.DockPanel.SetDock(cmdSelect, System.Windows.Controls.Dock.Right)
            panel.Children.Add(cmdSelect)
            panel.Children.Add(txtNames)
            Content = panel
            AddHandler cmdSelect.Click, Sub() SelectPersons()
        End Sub

        Public Property PNRProperty As String
            Get
                Return CStr(GetValue(PNRPropertyProperty))
            End Get
            Set(value As String)
                SetValue(PNRPropertyProperty, value)
            End Set
        End Property

        Private Sub SelectPersons()
            Dim dlg As New FPersauswahl(XMLProject.ActiveProject.DefaultDataSource, PNRProperty, 1, FPersauswahl.ExternalActions.None)
            If dlg.ShowDialog() = DialogResult.OK Then
                PNRProperty = dlg.PNRs
                txtNames.Text = dlg.Names
            End If
        End Sub
    End Class

End Namespace

Namespace ISH.BLL.Persons

    Public Class PersonSelector

        Public Enum FormContent
            All
            Autors
            EigenerListenContent
            MT
            Ressource
        End Enum

        Public Enum FormInitialState
            None
            Normal
            Autors
            Search
            WithPnr
        End Enum

        Public Enum ExternalActions
            None
            Close
        End Enum

        Private ReadOnly m_ds As ISHDataSource
        Private ReadOnly m_Pnrs As String
        Private ReadOnly m_MaxCount As Integer

        Public Sub New(pnrs As String, maxCount As Integer, ds As ISHDataSource, content As FormContent,
                       initialState As FormInitialState, externalAction As ExternalActions, owner As Object)
            m_Pnrs = pnrs
            m_MaxCount = maxCount
            m_ds = ds
        End Sub

        Public Property ShowVirtuellePersonen As Boolean
        Public Property PNRs As String = String.Empty
        Public Property Names As String = String.Empty

        Public Function ShowSelector(owner As IWin32Window) As DialogResult
            Using dlg As New FPersauswahl(m_ds, m_Pnrs, m_MaxCount, FPersauswahl.ExternalActions.None) With {.ShowVirtuellePersonen = ShowVirtuellePersonen}
                Dim result = dlg.ShowDialog(owner)
                If result = DialogResult.OK Then
                    PNRs = dlg.PNRs
                    Names = dlg.Names
                End If
                Return result
            End Using
        End Function
    End Class

End Namespace
