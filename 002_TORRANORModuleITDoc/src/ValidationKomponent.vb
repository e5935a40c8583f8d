' Validation rules that reject a barcode, inventory number, component number or serial number
' already used in the data. Each rule passes an empty value at once. Otherwise it finds the bound
' element's region manager, resolves the ISHDataSource from that region's Unity container, and
' takes the DataRow behind the element's DataRowViewWrapper. It then asks DBLayerITDoc whether the
' value is unique for that row. A failure returns an invalid result and stores the message as a
' column error on the row; a pass clears that column error, and a missing piece of context accepts
' the value.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.ValidationRules
Imports TORRANOR.Framework.Core.ModuleLayers.ITDoc
Imports Microsoft.Practices.Unity

''' <summary>
''' One class serves both barcode and inventory number: the runtime type of the instance picks the
''' column, the message and the uniqueness check.
''' </summary>
Public Class BarcodeValidationRule
    Inherits ExtendedValidationRule

    Public Overrides Function Validate(value As Object, cultureInfo As CultureInfo) As ValidationResult
        ' Empty input is accepted without a database lookup.
        If value = String.Empty Then
            Return New ValidationResult(True, Nothing)
        End If
        If TypeOf (ExtendedBindingP.Target) Is FrameworkElement Then
            Dim element As FrameworkElement = CType(ExtendedBindingP.Target, FrameworkElement)
            Dim veLocalRegionManager As TORRANORRegionManager = TORRANORRegionManager.FindRegionManager(element)
            ' Without a region manager the data source stays Nothing and the rule falls through to
            ' a valid result.
            Dim ds As ISH.XMLStructure.ISHDataSource = If(veLocalRegionManager Is Nothing, Nothing, veLocalRegionManager.AppSpace.UnityContainer.Resolve(Of ISH.XMLStructure.ISHDataSource)())
            If Not ds Is Nothing AndAlso Not element.DataContext Is Nothing AndAlso TypeOf (element.DataContext) Is DataRowViewWrapper Then
                Dim rowb As System.Data.DataRow = CType(element.DataContext, DataRowViewWrapper).Row.Row
                ' Column, message and uniqueness check must all follow the same runtime-type test,
                ' or an error could be stored under the wrong column.
                Dim strColumn As String = If(TypeOf (Me) Is InventarnummerValidationRule, "Inventarnummer", "Barcode")
                Dim strMessage As String = If(TypeOf (Me) Is InventarnummerValidationRule, "Die angegebene Inventarnummer ist nicht eindeutig.", "Der angegebene Barcode ist nicht eindeutig.")
                If Not If(TypeOf (Me) Is InventarnummerValidationRule, DBLayerITDoc.IsInventarnummerUnique(ds, rowb, value), DBLayerITDoc.IsBarcodeUnique(ds, rowb, value)) Then
                    ' The error is recorded on the DataRow itself as well as in the
                    ' ValidationResult that WPF attaches to the binding.
                    rowb.SetColumnError(strColumn, strMessage)
                    Return New ValidationResult(False, strMessage)
                End If
                ' A pass clears any column error left by an earlier failed value.
                rowb.SetColumnError(strColumn, Nothing)
                Return New ValidationResult(True, Nothing)

            End If
        End If
        ' Reached when the target is not a FrameworkElement or the data source or row is
        ' unavailable; the value is then accepted.
        Return New ValidationResult(True, Nothing)
    End Function
End Class

''' <summary>
''' Adds no code of its own; the inherited check tests the inventory number for this type.
''' </summary>
Public Class InventarnummerValidationRule
    Inherits BarcodeValidationRule

End Class
''' <summary>
''' Same steps as the barcode rule, with the component number checked through
''' IsKomponentennummerUnique and errors kept under the kom_komponente column.
''' </summary>
Public Class KomponentennummerValidationRule
    Inherits ExtendedValidationRule
    Public Overrides Function Validate(value As Object, cultureInfo As CultureInfo) As ValidationResult
        If value = String.Empty Then
            Return New ValidationResult(True, Nothing)
        End If
        If TypeOf (ExtendedBindingP.Target) Is FrameworkElement Then
            Dim element As FrameworkElement = CType(ExtendedBindingP.Target, FrameworkElement)
            Dim veLocalRegionManager As TORRANORRegionManager = TORRANORRegionManager.FindRegionManager(element)
            Dim ds As ISH.XMLStructure.ISHDataSource = If(veLocalRegionManager Is Nothing, Nothing, veLocalRegionManager.AppSpace.UnityContainer.Resolve(Of ISH.XMLStructure.ISHDataSource)())
            If Not ds Is Nothing AndAlso Not element.DataContext Is Nothing AndAlso TypeOf (element.DataContext) Is DataRowViewWrapper Then
                Dim rowb As System.Data.DataRow = CType(element.DataContext, DataRowViewWrapper).Row.Row
                If Not DBLayerITDoc.IsKomponentennummerUnique(ds, rowb, value) Then
                    ' The row error and the returned message carry the same text, so both places
                    ' show the same reason.
                    rowb.SetColumnError("kom_komponente", "Die angegebene Nummer ist nicht eindeutig.")
                    Return New ValidationResult(False, "Die angegebene Nummer ist nicht eindeutig.")
                End If
                ' Clearing on success removes a stale error from a previous duplicate entry.
                rowb.SetColumnError("kom_komponente", Nothing)
                Return New ValidationResult(True, Nothing)

            End If
        End If
        Return New ValidationResult(True, Nothing)
    End Function
End Class
''' <summary>
''' Same steps again for serial numbers, checked through IsSeriennummerUnique, with errors stored
''' under the SERIALNR column.
''' </summary>
Public Class SeriennrValidationRule
    Inherits ExtendedValidationRule

    Public Overrides Function Validate(value As Object, cultureInfo As CultureInfo) As ValidationResult
        If value = String.Empty Then
            Return New ValidationResult(True, Nothing)
        End If
        If TypeOf (ExtendedBindingP.Target) Is FrameworkElement Then
            Dim element As FrameworkElement = CType(ExtendedBindingP.Target, FrameworkElement)
            Dim veLocalRegionManager As TORRANORRegionManager = TORRANORRegionManager.FindRegionManager(element)
            Dim ds As ISH.XMLStructure.ISHDataSource = If(veLocalRegionManager Is Nothing, Nothing, veLocalRegionManager.AppSpace.UnityContainer.Resolve(Of ISH.XMLStructure.ISHDataSource)())
            If Not ds Is Nothing AndAlso Not element.DataContext Is Nothing AndAlso TypeOf (element.DataContext) Is DataRowViewWrapper Then
                Dim rowb As System.Data.DataRow = CType(element.DataContext, DataRowViewWrapper).Row.Row
                ' The current row is passed along with the value, so the uniqueness test is made
                ' in the context of that row.
                If Not DBLayerITDoc.IsSeriennummerUnique(ds, rowb, value) Then
                    rowb.SetColumnError("SERIALNR", "Die angegebene Seriennummer ist nicht eindeutig.")
                    Return New ValidationResult(False, "Die angegebene Seriennummer ist nicht eindeutig.")
                End If
                ' Clearing the SERIALNR error here keeps the row error in step with the latest
                ' validation result.
                rowb.SetColumnError("SERIALNR", Nothing)
                Return New ValidationResult(True, Nothing)

            End If
        End If
        Return New ValidationResult(True, Nothing)
    End Function
End Class
