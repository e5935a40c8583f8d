' Turns a value carrying HID and PersType into a comma-separated list of the roles that person
' holds, for display through WPF binding. All assignments are loaded on first use into a shared
' table that every instance reuses until ClearCache disposes it.
Imports TORRANOR.Framework.Core
Public Class HID2PersonTypeConverter
  Implements System.Windows.Data.IValueConverter
  Private Shared Zuweisungen As DataTable

  Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
    If Zuweisungen Is Nothing Then Zuweisungen = DBLayer.SelectAllZuweisungen(BestattungModule.m_ds, Nothing)
    Dim HID As String = value("HID")
    Dim pt As New Guid(value("PersType").ToString())
    Dim S As String = ""

    ' A role is listed when PersType equals it or an assignment row links the HID to it; doubling
    ' quotes keeps HID from breaking the filter expression.
    If pt = AssignTypes.Kunde OrElse Zuweisungen.Select("ID1='" & Replace(HID, "'", "''") & "' AND XID='" & AssignTypes.Kunde.ToString & "'").Length > 0 Then S &= "Kunde, "
    If pt = AssignTypes.Interessent OrElse Zuweisungen.Select("ID1='" & Replace(HID, "'", "''") & "' AND XID='" & AssignTypes.Interessent.ToString & "'").Length > 0 Then S &= "Interessent, "
    If pt = AssignTypes.Bestatteter OrElse Zuweisungen.Select("ID1='" & Replace(HID, "'", "''") & "' AND XID='" & AssignTypes.Bestatteter.ToString & "'").Length > 0 Then S &= "Bestatteter"
    ' Removes trailing commas and spaces, so "Kunde, Interessent, " becomes "Kunde, Interessent".
    S = S.TrimEnd(", ".ToCharArray())
    Return S
  End Function

  Public Shared Sub ClearCache()
    If Not Zuweisungen Is Nothing Then Zuweisungen.Dispose()
    Zuweisungen = Nothing
  End Sub

  Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
    Throw New NotSupportedException()
  End Function
End Class
