Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Markup

Namespace UI.UIControls

    ''' <summary>
    ''' Translates a resource key through the host's resource manager. An empty key gives Default;
    ''' a key without translation stays as it is.
    ''' </summary>
    Public Class TranslateConverter
        Inherits MarkupExtension
        Implements IValueConverter

        Public Property [Default] As String

        ''' <summary>
        ''' Returning the instance lets XAML use the extension inline as a converter, with Default
        ''' set as an attribute.
        ''' </summary>
        Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
            Return Me
        End Function

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' Nothing and DBNull both become an empty key and so take the Default branch below;
            ' with Default unset the result is an empty string.
            Dim key As String = If(value Is Nothing OrElse IsDBNull(value), String.Empty, value.ToString())
            If key = String.Empty Then Return If([Default], String.Empty)
            Dim text = ISH.BLL.Localization.ISHResourceManager.SR.GetResource(key)
            ' A resource that is missing or empty falls back to the key, so key "Foo" with no
            ' translation shows "Foo".
            Return If(text Is Nothing OrElse text.ToString() = String.Empty, key, text)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            ' The translation is one way; DoNothing leaves the bound source unchanged.
            Return Binding.DoNothing
        End Function

    End Class

End Namespace
