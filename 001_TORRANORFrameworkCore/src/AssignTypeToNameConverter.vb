' One-way converter that looks up an assignment type by its Guid in the active project's default
' data source and returns its display name for the binding. Any other input, or a Guid with no
' matching row, yields Nothing, and ConvertBack throws.
Imports System.Data
Imports ISH
Imports ISH.BLL
Imports System.Data.Common
Imports System.Windows.Data

''' <summary>
''' Konvertiert die ID des Zuordungstyps in den Namen des Zuordnungstyps.
''' </summary>
''' <remarks></remarks>   
Public Class AssignTypeToNameConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' Only a Guid value starts the query; strings and other types fall through to Nothing.
        If TypeOf value Is Guid Then
            Dim dt As DataTable = DataElements.SelectAssignType(XMLStructure.XMLProject.ActiveProject.DefaultDataSource, CType(value, Guid))
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                ' The DISPLAY_NAME of the first row is used; further rows are ignored.
                Return dt.Rows(0).Item("DISPLAY_NAME")
            End If
        End If
        Return Nothing
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function

End Class
