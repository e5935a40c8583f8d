' Shows a grid list whose data context is a view model resolved from the Unity container. The
' constructor also reads two area settings for the application space and applies each one that
' parses as an integer to a list control in the detail part. A label click toggles its row's
' details, and a grid double-click runs a named view-model command.
Imports TORRANOR.Framework.Core
Imports Microsoft.Practices.Unity

Class MGDList
    'WICHTIG: Aufgrund des PROBLEMS DATA Binding (RELATIVER PFAD) innerhalb von DataGridcontroll need diese View von der
    ' - >behandelt werden !!
    Inherits UserControl

    Private m_ViewModel As ViewModelBase

    Sub New(ByVal container As Unity.IUnityContainer, ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal appSpace As ApplicationSpace)
        Me.InitializeComponent()

        Me.m_ViewModel = container.Resolve(Of MGDListViewModel)()
        Me.DataContext = m_ViewModel

        ' Round-tripping through Integer.TryParse and CStr normalises the text, so "05" is applied
        ' as "5"; an empty or non-numeric setting leaves the control's value untouched.
        Dim sBereich As String = DataSettings.SelectSetting(ds, "WI_MGD", "ATV_Bereich_Maengel", appSpace.Id)
        Dim iBereich As Integer = 0
        If sBereich <> String.Empty AndAlso Integer.TryParse(sBereich, iBereich) Then
            AttachedProperties.SetBereich(mgdDetail.conATListMaengel, CStr(iBereich))
        End If
        sBereich = DataSettings.SelectSetting(ds, "WI_MGD", "ATV_Bereich_Unterweisungen", appSpace.Id)
        If sBereich <> String.Empty AndAlso Integer.TryParse(sBereich, iBereich) Then
            AttachedProperties.SetBereich(mgdDetail.conATListUnterweisungen, CStr(iBereich))
        End If
    End Sub

    Private Sub cmdDetails_MouseUp(sender As Object, e As MouseButtonEventArgs)
        Dim row As DataGridRow = DataGridRow.GetRowContainingElement(DirectCast(sender, FrameworkElement))
        Dim label As Label = DirectCast(sender, Label)

        If row IsNot Nothing Then
            ' The label mirrors the state, showing "-" while details are visible and "+" while
            ' collapsed.
            If row.DetailsVisibility = Visibility.Visible Then
                row.DetailsVisibility = Visibility.Collapsed
                label.Content = "+"

            Else
                row.DetailsVisibility = Visibility.Visible
                label.Content = "-"

            End If
        End If
    End Sub

    Private Sub dgMaintains_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        ' The type check guards the cast, because the field is typed only as ViewModelBase.
        If Me.m_ViewModel IsNot Nothing AndAlso TypeOf Me.m_ViewModel Is MGDListViewModel Then
            DirectCast(Me.m_ViewModel, MGDListViewModel).CMD("CommandSelectMGDElementDblClick").Execute(Nothing)
        End If
    End Sub

End Class
