' Changes every TextBox, once this type is first used, so that its Text binds two-way and updates
' the source on each change.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Markup

Public Class MetaDataOverride
    Inherits DependencyObject

    Shared Sub New()
        Dim oldTextBoxText = TextBox.TextProperty.GetMetadata(GetType(TextBox))
        ' The previous callbacks are carried over so TextBox keeps its own change and coercion
        ' handling.
        TextBox.TextProperty.OverrideMetadata(GetType(TextBox),
            New FrameworkPropertyMetadata(String.Empty, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault Or FrameworkPropertyMetadataOptions.Journal,
                                          oldTextBoxText.PropertyChangedCallback,
                                          oldTextBoxText.CoerceValueCallback, True, UpdateSourceTrigger.PropertyChanged))
    End Sub
End Class
