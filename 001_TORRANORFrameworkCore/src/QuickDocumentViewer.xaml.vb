Imports ISH.BLL
Imports ISH.BLL.Documents.DocumentHelper
Imports ISH.XMLStructure
Imports ISH.BLL.FMDocuments

Imports Microsoft.Practices.Prism.Regions
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Unity

''' <summary>
''' Interaktionslogik für QuickDocumentViewer.xaml
''' </summary>
Public Class QuickDocumentViewer

    ''' <summary>
    ''' The DBNull.Value default counts as "no Hid" in OnHidChanged, which then clears the list.
    ''' </summary>
    Public Shared HidProperty As DependencyProperty = DependencyProperty.Register("Hid", GetType(Object), GetType(QuickDocumentViewer), New PropertyMetadata(DBNull.Value))
    ''' <summary>
    ''' Holds a semicolon-separated list of tags; while it is DBNull, Nothing or empty, OnHidChanged
    ''' shows no documents at all rather than all of them.
    ''' </summary>
    Public Shared DocumentTagFilterProperty As DependencyProperty = DependencyProperty.Register("DocumentTagFilter", GetType(Object), GetType(QuickDocumentViewer), New PropertyMetadata(DBNull.Value))


    Public Property Hid() As Object
        Get
            Return GetValue(HidProperty)
        End Get
        Set(value As Object)
            SetValue(HidProperty, value)
        End Set
    End Property

    Public Property DocumentTagFilter() As Object
        Get
            Return GetValue(DocumentTagFilterProperty)
        End Get
        Set(value As Object)
            SetValue(DocumentTagFilterProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' One command instance is shared by every listed row; the row's DataRowView arrives as the
    ''' parameter, so OnButtonClick knows which document to open.
    ''' </summary>
    Private _ButtonCommand As DelegateCommand(Of Object) = New DelegateCommand(Of Object)(AddressOf OnButtonClick)

    Public ReadOnly Property ButtonCommand As DelegateCommand(Of Object)
        Get
            Return _ButtonCommand
        End Get
    End Property


    ''' <summary>
    ''' Resolved in the Loaded handler; OnHidChanged and OnButtonClick both query through it, so
    ''' they depend on Loaded having run first.
    ''' </summary>
    Private m_ds As ISHDataSource
    Private m_AppSpace As ApplicationSpace

    Private Sub QuickDocumentViewer_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Try


            Dim regionManager As TORRANORRegionManager = TORRANORRegionManager.FindRegionManager(Me)
            If Not regionManager Is Nothing Then

                m_AppSpace = regionManager.AppSpace

                m_ds = regionManager.AppSpace.UnityContainer.Resolve(Of ISHDataSource)()


                Dim HidChange As ComponentModel.DependencyPropertyDescriptor = ComponentModel.DependencyPropertyDescriptor.FromProperty(QuickDocumentViewer.HidProperty, GetType(QuickDocumentViewer))
                If Not HidChange Is Nothing Then
                    ' Removing before adding keeps the handler attached only once when the control
                    ' is loaded again.
                    HidChange.RemoveValueChanged(Me, AddressOf OnHidChanged)
                    HidChange.AddValueChanged(Me, AddressOf OnHidChanged)
                End If

                'Beim ersten öffnen einen druchlauf hier triggern. 
                OnHidChanged(Me, EventArgs.Empty)

            Else
                ' Thrown into the local Catch, so a missing region manager is reported through
                ' LogHandler.ShowError.
                Throw New InvalidOperationException("Der Bereichsmanager konnte nicht gefunden werden.")
            End If
        Catch ex As Exception

            ISH.LogHandler.ShowError(GetType(QuickDocumentViewer), "QuickDocumentViewer_Loaded", ex)
        End Try

    End Sub

    Private Sub QuickDocumentViewer_Unloaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
        ' Detaches the value-changed handler that Loaded attached, so the descriptor no longer
        ' calls into this control after it is unloaded.
        Dim HidChange As ComponentModel.DependencyPropertyDescriptor = ComponentModel.DependencyPropertyDescriptor.FromProperty(QuickDocumentViewer.HidProperty, GetType(QuickDocumentViewer))
        If Not HidChange Is Nothing Then
            HidChange.RemoveValueChanged(Me, AddressOf OnHidChanged)
        End If
    End Sub

    Public Sub OnHidChanged(sender As Object, e As EventArgs)
        Try
            ' Hid is an Object, so the comparison with String.Empty is resolved at run time.
            If Not IsDBNull(Hid) AndAlso Hid <> String.Empty Then

                Dim rm As IRegionManager = TORRANORRegionManager.FindRegionManager(Me)
                If Not rm Is Nothing AndAlso TypeOf rm Is TORRANORRegionManager Then
                    Dim rootPath As String = CType(rm, TORRANORRegionManager).AppSpace.DocumentRootFolder

                    ' Loads the documents belonging to Hid, with paths resolved against the
                    ' application space's document root folder.
                    Dim dt As DataTable = DataDocuments.SelectDocuments(m_ds, Hid, -1, -1, rootPath, Nothing, String.Empty, String.Empty)

                    If Not IsDBNull(DocumentTagFilter) AndAlso DocumentTagFilter IsNot Nothing AndAlso DocumentTagFilter.ToString <> String.Empty Then

                        ' The filter is lowercased and split on ';' with empty entries dropped,
                        ' e.g. "Plan; Foto;" gives "plan" and " foto"; spaces are trimmed only
                        ' when comparing.
                        Dim filter() As String = DocumentTagFilter.ToString.ToLower.Split(";".ToCharArray, StringSplitOptions.RemoveEmptyEntries)

                        ' Added so the item template can bind each kept row to the shared open
                        ' command.
                        dt.Columns.Add("OpenDocumentCommand", GetType(DelegateCommand(Of Object)))

                        For Each row As DataRow In dt.Rows

                            ' Rows without keywords can never match a tag and are removed.
                            If row("schlagwoerter").ToString <> String.Empty Then

                                Dim treffer As Boolean = False

                                For Each f As String In filter

                                    ' A row matches when any trimmed, lowercased keyword equals
                                    ' any trimmed filter tag, e.g. keywords "Foto;PLAN " match the
                                    ' filter "plan".
                                    If Array.Exists(row("schlagwoerter").ToString.ToLower.Split(";".ToCharArray), Function(k) k.Trim() = f.Trim()) Then
                                        treffer = True

                                        row("OpenDocumentCommand") = ButtonCommand

                                        ' The first matching tag is enough, so the remaining tags
                                        ' are not checked.
                                        Exit For

                                    End If

                                Next

                                If treffer = False Then
                                    row.Delete()
                                End If

                            Else
                                row.Delete()
                            End If

                        Next
                        ' Commits the deletions, so removed rows drop out of the table and of
                        ' DefaultView before binding.
                        dt.AcceptChanges()

                        lstQuickDocuments.ItemsSource = dt.DefaultView

                    Else
                        lstQuickDocuments.ItemsSource = Nothing
                    End If

                End If

            Else
                ' An unset or empty Hid empties the list.
                lstQuickDocuments.ItemsSource = Nothing
            End If
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(QuickDocumentViewer), "Fehler beim laden der Dokumentschnellzugriffsdaten." & vbNewLine & ex.Message, ex)
        End Try

    End Sub

    Private Sub OnButtonClick(param As Object)

        Try

            ' Parameters other than a DataRowView are ignored.
            If TypeOf param Is DataRowView Then
                ' The row's ID column identifies the document to open through the shared data
                ' source.
                ISH.BLL.Documents.DocumentHelper.OpenDocument(CType(param, DataRowView)("ID"), m_ds)
            End If

        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(QuickDocumentViewer), "Fehler beim öffnen des Dokumentes." & vbNewLine & ex.Message, ex)
        End Try
       
    End Sub
End Class
