' Stand-in for the host's location selector ISH.BLL.ucStandortSelector: a field for the RKV id of
' a location (room, floor, building). Typing an id and leaving the field, SetStandort or the
' delete button choose a location and raise StandortChanged with the new and the old id; RKVID
' set from code changes the field only. The plan and the location tree of the host are not
' rebuilt: ShowFromPlan and ShowOpenDialog only keep their visibility.
Imports System.ComponentModel

Namespace ISH.BLL

    Public Class ucStandortSelector
        Inherits UserControl
        Implements INotifyPropertyChanged

        Public Shared ReadOnly RKVIDProperty As DependencyProperty =
            DependencyProperty.Register("RKVID", GetType(String), GetType(ucStandortSelector),
                                        New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                                                                      AddressOf OnRKVIDChanged))
        Public Shared ReadOnly SelectorButtonVisibilityProperty As DependencyProperty =
            DependencyProperty.Register("SelectorButtonVisibility", GetType(Visibility), GetType(ucStandortSelector), New PropertyMetadata(Visibility.Visible))
        Public Shared ReadOnly ShowFromPlanProperty As DependencyProperty =
            DependencyProperty.Register("ShowFromPlan", GetType(Visibility), GetType(ucStandortSelector), New PropertyMetadata(Visibility.Visible))
        Public Shared ReadOnly ShowOpenDialogProperty As DependencyProperty =
            DependencyProperty.Register("ShowOpenDialog", GetType(Visibility), GetType(ucStandortSelector), New PropertyMetadata(Visibility.Visible))
        Public Shared ReadOnly ShowDeleteProperty As DependencyProperty =
            DependencyProperty.Register("ShowDelete", GetType(Visibility), GetType(ucStandortSelector), New PropertyMetadata(Visibility.Visible))

        Public Delegate Sub StandortChangedEventHandler(rkvId As String, oldRkvId As String)

        Public Event StandortChanged As StandortChangedEventHandler
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Private ReadOnly txtRkvId As New TextBox()
        Private m_Binding As BindingBase

        Public Sub New()
            Dim cmdDelete As New Button() With {.Content = "X"}
            BindingOperations.SetBinding(cmdDelete, VisibilityProperty, New Binding("ShowDelete") With {.Source = Me})
            BindingOperations.SetBinding(txtRkvId, IsEnabledProperty,
                                         New Binding("SelectorButtonVisibility") With {.Source = Me, .Converter = New VisibleToTrueConverter()})
            Dim panel As New DockPanel()
            DockPanel.SetDock(cmdDelete, Dock.Right)
            panel.Children.Add(cmdDelete)
            panel.Children.Add(txtRkvId)
            Content = panel
            AddHandler cmdDelete.Click, Sub() SetStandort(String.Empty)
            AddHandler txtRkvId.LostFocus, Sub() If txtRkvId.Text <> If(RKVID, String.Empty) Then SetStandort(txtRkvId.Text)
        End Sub

        Public Property RKVID As String
            Get
                Return CStr(GetValue(RKVIDProperty))
            End Get
            Set(value As String)
                SetValue(RKVIDProperty, value)
            End Set
        End Property

        Public Property SelectorButtonVisibility As Visibility
            Get
                Return CType(GetValue(SelectorButtonVisibilityProperty), Visibility)
            End Get
            Set(value As Visibility)
                SetValue(SelectorButtonVisibilityProperty, value)
            End Set
        End Property

        Public Property ShowFromPlan As Visibility
            Get
                Return CType(GetValue(ShowFromPlanProperty), Visibility)
            End Get
            Set(value As Visibility)
                SetValue(ShowFromPlanProperty, value)
            End Set
        End Property

        Public Property ShowOpenDialog As Visibility
            Get
                Return CType(GetValue(ShowOpenDialogProperty), Visibility)
            End Get
            Set(value As Visibility)
                SetValue(ShowOpenDialogProperty, value)
            End Set
        End Property

        Public Property ShowDelete As Visibility
            Get
                Return CType(GetValue(ShowDeleteProperty), Visibility)
            End Get
            Set(value As Visibility)
                SetValue(ShowDeleteProperty, value)
            End Set
        End Property

        ''' <summary>Binds RKVID to the data context (for example a column of the element's row).</summary>
        Public Property Binding As BindingBase
            Get
                Return m_Binding
            End Get
            Set(value As BindingBase)
                m_Binding = value
                If value Is Nothing Then
                    BindingOperations.ClearBinding(Me, RKVIDProperty)
                Else
                    SetBinding(RKVIDProperty, value)
                End If
            End Set
        End Property

        ''' <summary>Chooses a location as the user does: RKVID changes and StandortChanged is raised.</summary>
        Public Sub SetStandort(rkvId As String)
            Dim oldRkvId = RKVID
            RKVID = rkvId
            RaiseEvent StandortChanged(rkvId, oldRkvId)
        End Sub

        Private Shared Sub OnRKVIDChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            CType(d, ucStandortSelector).OnRKVIDChanged(CStr(e.NewValue))
        End Sub

        Private Sub OnRKVIDChanged(rkvId As String)
            txtRkvId.Text = rkvId
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("RKVID"))
        End Sub

        Private Class VisibleToTrueConverter
            Implements IValueConverter

            Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
                Return CType(value, Visibility) = Visibility.Visible
            End Function

            Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
                Return If(CBool(value), Visibility.Visible, Visibility.Collapsed)
            End Function
        End Class
    End Class

End Namespace
