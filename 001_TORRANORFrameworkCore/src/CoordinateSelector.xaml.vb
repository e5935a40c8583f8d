' A WPF control that shows an X/Y coordinate pair under configurable labels and lets the user pick
' a point in the current graphics document or reset the pair. Both coordinate properties share
' OnCoordChanged, which copies both values into the text boxes. The pick button toggles. The first
' click saves the button's background in its Tag, highlights the button, starts the point command
' and registers OnCommandCommitAbort under a per-load key. A second click can abort the command.
' When the point command commits, the rounded coordinates go to the binding source through
' SetBoundDependencyPropertyValue.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media
Imports ISH
Imports ISH.ISH2DEngine.ISHDocuments
Imports ISH.ISHGeometrics
Imports ISH.XMLStructure

''' <summary>
''' Interaction logic for CoordinateSelector.xaml
''' </summary>
Partial Public Class CoordinateSelector
    ''' <summary>
    ''' New on each Loaded. The graphics document stores the commit/abort handler under this key,
    ''' and ExistEventHandler uses it so repeated picks register only one handler per key.
    ''' </summary>
    Private m_CommandCommitHandlerKey As String
#Region "Properties"
    ''' <summary>
    ''' Aktueller Wert für die X-Koordinate
    ''' </summary>
    Public Property CoordX() As Object
        Get
            Return GetValue(CoordXProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(CoordXProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Eigenschaft Dependency für <see cref="CoordX"/>
    ''' </summary>
    Public Shared CoordXProperty As DependencyProperty = DependencyProperty.Register("CoordX", GetType(Object), GetType(CoordinateSelector), New PropertyMetadata(DBNull.Value, AddressOf OnCoordChanged))
    ''' <summary>
    ''' Aktueller Wert für die Y-Koordinate
    ''' </summary>
    Public Property CoordY() As Object
        Get
            Return GetValue(CoordYProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(CoordYProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Eigenschaft Dependency für <see cref="CoordY"/>
    ''' </summary>
    Public Shared CoordYProperty As DependencyProperty = DependencyProperty.Register("CoordY",
                                                                                     GetType(Object),
                                                                                     GetType(CoordinateSelector),
                                                                                     New PropertyMetadata(DBNull.Value,
                                                                                          AddressOf OnCoordChanged))

    ''' <summary>
    ''' Feldname für die X-Koordinate (Standard "Rechtswert")
    ''' </summary>
    Public Property TextX() As String
        Get
            Return CStr(GetValue(TextXProperty))
        End Get
        Set(ByVal value As String)
            SetValue(TextXProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Eigenschaft Dependency für <see cref="TextX"/>
    ''' </summary>
    Public Shared TextXProperty As DependencyProperty = DependencyProperty.Register("TextX",
                                                                                     GetType(String),
                                                                                     GetType(CoordinateSelector),
                                                                                     New PropertyMetadata("Rechtswert"))

    ''' <summary>
    ''' Feldname für die Y-Koordinate (Standard "Hochwert")
    ''' </summary>
    Public Property TextY() As String
        Get
            Return CStr(GetValue(TextYProperty))
        End Get
        Set(ByVal value As String)
            SetValue(TextYProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Eigenschaft Dependency für <see cref="TextY"/>
    ''' </summary>
    Public Shared TextYProperty As DependencyProperty = DependencyProperty.Register("TextY",
                                                                                     GetType(String),
                                                                                     GetType(CoordinateSelector),
                                                                                     New PropertyMetadata("Hochwert"))

    ''' <summary>
    ''' Aktualisiert die Anzeigewerte der Koordinaten
    ''' </summary>
    Public Shared Sub OnCoordChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' Both boxes are rewritten whichever coordinate changed, so they always show the current
        ' pair. Exceptions are swallowed here.
        Try
            Dim selector As CoordinateSelector = CType(d, CoordinateSelector)
            selector.txtX.Text = If(selector.CoordX Is Nothing, String.Empty, selector.CoordX.ToString)
            selector.txtY.Text = If(selector.CoordY Is Nothing, String.Empty, selector.CoordY.ToString)
        Catch ex As Exception

        End Try
    End Sub
#End Region

    Private Sub CoordinateSelector_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Try
            ' Created before any pick can start, because the click handler needs it as the
            ' registration key.
            m_CommandCommitHandlerKey = Guid.NewGuid.ToString
            lblX.Text = TextX
            lblY.Text = TextY
        Catch ex As Exception
            LogHandler.LogError(GetType(CoordinateSelector), "CoordinateSelector_Loaded", ex)
        End Try
    End Sub

    Private Sub cmdSelectCoords_Click(sender As Object, e As RoutedEventArgs) Handles cmdSelectCoords.Click
        Try
            ' A Nothing Tag means no pick is running. Otherwise the Tag holds the original
            ' background to restore.
            If cmdSelectCoords.Tag Is Nothing Then
                cmdSelectCoords.Tag = cmdSelectCoords.Background
                cmdSelectCoords.Background = New SolidColorBrush(Colors.LightSeaGreen)
                If XMLDocument.XMLDoc.CurrentXMLDoc IsNot Nothing AndAlso
                   XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc IsNot Nothing Then
                    With XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc
                        ' Starts the point command even if a handler for this key already exists;
                        ' only the registration is skipped.
                        .ExcecuteCmd(ISHGDocument.DrawCommands.PointId)
                        If Not .ExistEventHandler(m_CommandCommitHandlerKey) Then
                            'Wenn für den Schlüssel noch kein Handler existiert, muss er registriert werden
                            Dim Handler As New ISHGDocument.CommandCommitAbort(AddressOf OnCommandCommitAbort)
                            .AddEventHandler(m_CommandCommitHandlerKey, Handler)
                        End If
                    End With
                End If
            Else
                ' Clicking during a running pick asks the user before aborting. If the answer is
                ' No, the highlight and the command stay active.
                If MsgBox("Wollen Sie die Koordinatenabfrage abbrechen?", MsgBoxStyle.YesNo, "Koordinatenabfrage...") = MsgBoxResult.Yes Then
                    If XMLDocument.XMLDoc.CurrentXMLDoc IsNot Nothing AndAlso XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc IsNot Nothing Then XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.ExcecuteCmd(ISHGDocument.DrawCommands.Abort)
                    ' Restores the saved background and clears Tag, which marks that no pick is
                    ' running.
                    cmdSelectCoords.Background = CType(cmdSelectCoords.Tag, Brush)
                    cmdSelectCoords.Tag = Nothing
                End If
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(CoordinateSelector), "Fehler beim auswählen der Firma.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reacts only while this control's pick is running and only to the point command with a point
    ''' object. Every other command event is ignored.
    ''' </summary>
    Private Sub OnCommandCommitAbort(sender As Object, e As CommandCommitAbortEventArgs)
        If cmdSelectCoords.Tag IsNot Nothing AndAlso
           e.CommandText = ISHGDocument.DrawCommands.PointId AndAlso
           TypeOf e.CommandObj Is ISHPoint Then
            ' The button is reset on both commit and abort. Only a commit writes values.
            cmdSelectCoords.Background = CType(cmdSelectCoords.Tag, Brush)
            cmdSelectCoords.Tag = Nothing
            If e.RealCommandText = ISHGDocument.DrawCommands.Commit Then
                Dim Point As ISHPoint = CType(e.CommandObj, ISHPoint)
                ' Rounded to three decimals, so a point at 12.34567 / 8.1 stores 12.346 / 8.1.
                SetBoundDependencyPropertyValue(CoordXProperty, Me, Math.Round(Point.X, 3))
                SetBoundDependencyPropertyValue(CoordYProperty, Me, Math.Round(Point.Y, 3))
            End If
        End If
    End Sub

    Private Sub cmdClearCoords_Click(sender As Object, e As RoutedEventArgs) Handles cmdClearCoords.Click
        Try
            If MsgBox("Wollen Sie die Koordinaten wirklich leeren?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Koordinaten leeren...") = MsgBoxResult.Yes Then
                ' Clearing writes 0 to both coordinates, not an empty value.
                SetBoundDependencyPropertyValue(CoordXProperty, Me, 0)
                SetBoundDependencyPropertyValue(CoordYProperty, Me, 0)
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(CoordinateSelector), "Fehler beim löschen der Koordinaten.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the value straight into the binding source's DataItem, using the binding path as the
    ''' member name. For example, a path "Rechtswert" sets DataItem("Rechtswert"), and the binding
    ''' then carries the new value back into the property. This needs an existing binding on dp;
    ''' without one, bindingExpr or binding is Nothing and the call throws.
    ''' </summary>
    Private Sub SetBoundDependencyPropertyValue(dp As DependencyProperty, d As FrameworkElement, value As Object)
        Dim bindingExpr = d.GetBindingExpression(dp)
        Dim binding = BindingOperations.GetBinding(Me, dp)
        bindingExpr.DataItem(binding.Path.Path) = value
    End Sub

End Class
