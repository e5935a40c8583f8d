Imports System.Globalization
Imports System.Windows.Data
Imports System.Data.Common
Imports ISH
Imports ISH.IO

''' <summary>
''' Konvertiert einen Datenbankwert in einen Wert oder ein Text für die Anzeige.
''' </summary>
''' <remarks></remarks>
Public Class DBFunctionToValueConverter
    Implements IMultiValueConverter
    ''' <summary>
    ''' Konvertiert die Paramter in einen Wert.
    ''' </summary>
    ''' <param name="values">Referenz-Werte aus der Datenbank, die als Paramter an die DBFunction übergeben werden.</param>
    ''' <param name="targetType"></param>
    ''' <param name="parameter">Beibhaltet den Namen der Funktion und der Namen der Referenzwerte, z.B.  GetTextNode|ClassId, Para2</param>
    ''' <param name="culture"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
        Try
            ' The format is "Function|Name1,Name2". Example: "GetTextNode|ClassId, Para2" gives
            ' the function "GetTextNode" and the names "ClassId" and " Para2", with the leading
            ' space kept. A missing or empty parameter returns Nothing without a query.
            If parameter <> String.Empty Then
                Dim p() As String = parameter.ToString().Split("|")
                Dim strFunctionName = p(0)
                Dim colParas As New List(Of DbParameter)

                Dim ds = XMLStructure.XMLProject.ActiveProject.DefaultDataSource
                If p.Length > 1 Then
                    Dim arrPar = p(1).Split(",")
                    ' Parameters are added only when the counts match. Otherwise the function runs
                    ' without any parameters.
                    If values.Length = arrPar.Length Then
                        For ii As Integer = 0 To arrPar.Length - 1
                            ' Nothing and WPF placeholder objects of type NamedObject are passed
                            ' as an empty string.
                            Dim val = If(values(ii) Is Nothing OrElse values(ii).GetType.Name = "NamedObject", "", values(ii))
                            colParas.Add(ds.GetNewParameter(arrPar(ii), val))
                        Next
                    End If
                End If
                Dim result = Nothing
                If colParas.Count > 0 Then
                    ' The function text is appended directly after "select", for example "select
                    ' GetTextNode".
                    result = ds.GetValue("select " & strFunctionName, colParas.ToArray())
                Else
                    result = ds.GetValue("select " & strFunctionName)
                End If
                Return result
            End If
        Catch ex As Exception
            ' Failures are logged and then give Nothing.
            ISH.LogHandler.LogError(GetType(DBFunctionToValueConverter), "Fehler beim Konvertieren des Datenbankwertes.", ex)
        End Try
        Return Nothing
    End Function


    Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
