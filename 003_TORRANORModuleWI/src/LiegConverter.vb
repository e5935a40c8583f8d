Imports System.Globalization
Imports System.Windows.Data
Imports ISH.BLL
Imports ISH.XMLStructure

''' <summary>
''' Turns a Liegenschaft RKV id (its first 6 characters) into the Liegenschaft's text from the host.
''' </summary>
Public Class LiegConverter
    Implements IValueConverter

    ''' <summary>
    ''' This and Lookup are Overridable, so a subclass can change how many characters form the id
    ''' and where the text comes from.
    ''' </summary>
    Protected Overridable ReadOnly Property IdLength As Integer = 6

    Protected Overridable Function Lookup(ByVal ds As ISHDataSource, ByVal rkvId As String) As String
        Return FMLiegenschaftsLayer.GetLiegDaten(ds, rkvId, False, False)
    End Function

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Nothing, DBNull and values shorter than IdLength give an empty string without any
        ' lookup. For example, "12345" gives "".
        If value Is Nothing OrElse IsDBNull(value) OrElse value.ToString.Length < IdLength Then Return String.Empty
        ' The lookup uses the active project's default data source, not a source passed in. Only
        ' the first IdLength characters are used, so "123456789" looks up "123456".
        Return Lookup(XMLProject.ActiveProject.DefaultDataSource, value.ToString.Substring(0, IdLength))
    End Function

    ''' <summary>
    ''' The conversion is one-way: any value converted back gives Nothing.
    ''' </summary>
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
