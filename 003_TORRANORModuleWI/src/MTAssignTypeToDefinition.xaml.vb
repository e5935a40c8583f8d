Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports TORRANOR.Framework.Core
Imports Microsoft.Practices.Unity

''' <summary>
''' Interaction logic for MTAssignTypeToDefinition.xaml
''' </summary>
Partial Public Class MTAssignTypeToDefinition
    Inherits DialogUIPart

    ''' <summary>
    ''' LanguageProperty metadata on FrameworkElement can be overridden only once. Later instances
    ''' throw inside the empty Catch and keep the culture set first.
    ''' </summary>
    Public Sub New(ByVal container As IUnityContainer)
        InitializeComponent()
        ' Insert code required on object creation below this point.
        Try
            ' Dies Zeile hilft die Datetime.ToString methode in der WPFToolkit richtig zu bedienen
            FrameworkElement.LanguageProperty.OverrideMetadata(GetType(FrameworkElement), New FrameworkPropertyMetadata(System.Windows.Markup.XmlLanguage.GetLanguage(CultureInfo.CurrentCulture.IetfLanguageTag)))
        Catch ex As Exception
        End Try
        Me.DataContext = container.Resolve(Of MTAssignTypeToDefinitionViewModel)()
    End Sub

    Private Sub Close(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Both buttons only close the dialog, and only when the parent is an FDialog.
        If TypeOf Parent Is FDialog Then
            CType(Parent, Window).Close()
        End If
    End Sub
End Class
