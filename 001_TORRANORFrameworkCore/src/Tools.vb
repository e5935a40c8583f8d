Imports System.Windows
Imports System.Windows.Media
Imports System.Threading

Public Class Tools

    ''' <summary>
    ''' Gibt einen ISH-suchkonformen DB-Columnname zurück.
    ''' -> ISH "ersetzt" bei Queries alle Bindestriche durch einen einfachen Unterstrich "_".
    ''' Um Kollision mit gleichen ISH-GUIDnamen (+1 Bindestrich) zu verhindern, wird der sonst
    ''' zweite durch einen Doppelunterstrich "__" repräsentiert.
    ''' </summary>
    ''' <param name="guid">Der GUID für den der Columnname generiert werden soll.</param>
    ''' <returns>Konformer PK_GUID-String.</returns>
    ''' <remarks>
    ''' ISH-Bug (?) weil bei ID-Queries sowohl "-"->"_" und "_"->"-" wird ersetzt wird,
    ''' bei anderen Queries jedoch nur "-"->"_".
    ''' </remarks>
    Public Shared Function GUIDtoName(ByVal guid As String) As String
        ' Every hyphen becomes one underscore. Example: "a1-b2" gives "PK_a1_b2". A Nothing
        ' argument throws.
        Return "PK_" & guid.Replace("-", "_")
    End Function
    Public Shared Function GUIDtoName(ByVal guid As Guid) As String
        ' Guid.ToString() uses the hyphenated 36-character form, so the result is 39 characters
        ' with four underscores.
        Return "PK_" & guid.ToString().Replace("-", "_")

    End Function

    ''' <summary>
    ''' Tauscht ungünstige "Namespace"-Strings gegen gearbeitete oder neue Versionen aus
    ''' </summary>
    ''' <param name="str"></param>
    ''' <remarks>
    ''' Naja, sehr fein das nicht, aber ich find keine andere Möglichkeit. Der Namespace-String wird generiert
    ''' und deshalb kann man ihn nicht einfach besser runterschreiben.
    ''' </remarks>
    Public Shared Sub FixPrismNamespaces(ByRef str As String)
        ' Rewrites the caller's string in place. Only the exact text including the trailing ";" is
        ' replaced.
        str = str.Replace("clr-namespace:Microsoft.Practices.Composite.Presentation.Regions;", "clr-namespace:Microsoft.Practices.Prism.Regions;")
    End Sub

#Region "DataviewHilfe"
    ''' <summary>
    ''' Gibt aus der übergebenen Row den echten HID-Wert zurück.
    ''' </summary>
    ''' <param name="row">Datarowview-Datensatz</param>
    ''' <returns>HID-Wert als String</returns>
    ''' <remarks>only for testing</remarks>
    Public Shared Function GetRealHidFromRow(ByVal row As DataRowViewWrapper) As String
        Return GetRealHidFromRow(row.Row.Row)
    End Function

    ''' <summary>
    ''' Gibt aus der übergebenen Row den echten HID-Wert zurück.
    ''' </summary>
    ''' <param name="row">Datarowview-Datensatz</param>
    ''' <returns>HID-Wert als String</returns>
    ''' <remarks>only for testing</remarks>
    Public Shared Function GetRealHidFromRow(ByVal row As DataRowView) As String
        Return GetRealHidFromRow(row.Row)
    End Function

    ''' <summary>
    ''' Gibt aus der übergebenen Row den echten HID-Wert zurück.
    ''' </summary>
    ''' <param name="row">Datarow-Datensatz</param>
    ''' <returns>HID-Wert als String</returns>
    ''' <remarks>nun wieder im productivnutzen</remarks>
    Public Shared Function GetRealHidFromRow(ByVal row As DataRow) As String
        Dim tmpString As String = String.Empty
        ' ORIG_HID wins only if the column exists and holds a non-empty value. DBNull converts to
        ' an empty string, so null falls back to HID, and a missing HID column throws.
        If row.Table.Columns.Contains("ORIG_HID") AndAlso row("ORIG_HID").ToString <> String.Empty Then
            tmpString = row("ORIG_HID").ToString()
        Else
            tmpString = row("HID").ToString()
        End If
        Return tmpString
    End Function


#End Region


    Public Shared Function GetDescendantByType(element As Visual, type As Type, ByVal name As String) As Visual
        If element Is Nothing Then Return Nothing
        ' Exact type match only, so subclasses are not found. Only a FrameworkElement with the
        ' given Name can match.
        If (element.GetType() Is type) Then
            Dim f As FrameworkElement = TryCast(element, FrameworkElement)
            If f IsNot Nothing AndAlso f.Name = name Then Return f
        End If
        Dim foundElement As Visual = Nothing
        If TypeOf element Is FrameworkElement Then
            ' Applies the template first so templated children exist in the visual tree before it
            ' is walked.
            CType(element, FrameworkElement).ApplyTemplate()
        End If
        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(element) - 1
            ' Children that are not Visual become Nothing and end at the Nothing check. The search
            ' is depth-first and returns the first match.
            Dim childVisual As Visual = TryCast(VisualTreeHelper.GetChild(element, i), Visual)
            foundElement = GetDescendantByType(childVisual, type, name)
            If foundElement IsNot Nothing Then
                Exit For
            End If
        Next
        Return foundElement
    End Function

    Public Shared Sub FocusHelper(element As System.Windows.UIElement)
        ' Focus is queued at Input priority, so it runs after higher-priority pending work such as
        ' layout. The method returns before focus is set, and element must not be Nothing.
        element.Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Input, New ThreadStart(Sub() element.Focus()))
    End Sub

End Class
