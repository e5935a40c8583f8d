''' <summary>
''' Extends the framework's region constants with the names of the IT documentation regions and the
''' inventory regions. Each constant's value is its own identifier as a string, so code can refer to
''' a region by a checked constant instead of repeating the literal. The constants fall into two
''' commented groups, one for IT documentation and one for inventory.
''' </summary>
Public Class Regions
	Inherits TORRANOR.Framework.Core.Regions
	'*** ITDoc region(s)
	Public Const ITDoc_Edit_Component As String = "ITDoc_Edit_Component"
	Public Const ITDoc_Edit_AdditionalField As String = "ITDoc_Edit_AdditionalField"
	Public Const ITDoc_Edit_Article As String = "ITDoc_Edit_Article"
	Public Const ITDoc_Edit_Assignment As String = "ITDoc_Edit_Assignment"
	Public Const ITDoc_Edit_LookupField As String = "ITDoc_Edit_LookupField"
	Public Const ITDoc_Edit_Suppliers As String = "ITDoc_Edit_Suppliers"
	Public Const ITDoc_ObjectList As String = "ITDoc_ObjectList"
	Public Const ITDoc_ChangeComponent As String = "ITDoc_ChangeComponent"
	Public Const ITDoc_MultiChangeComponent As String = "ITDoc_MultiChangeComponent"
	Public Const ITDoc_Summary As String = "ITDoc_Summary"
	Public Const ITInf_IPVerwaltung As String = "ITInf_IPVerwaltung"
	Public Const ITDoc_IPCalculator As String = "ITDoc_IPCalculator"
	Public Const ITDoc_DefaultComponents As String = "ITDoc_DefaultComponents"
	Public Const ITDoc_ImportExport As String = "ITDoc_ImportExport"
	Public Const ITDoc_PersonenListe As String = "ITDoc_PersonenListe"
	Public Const ITDoc_RunReport As String = "ITDoc_RunReport"
	'*** Inventar region(s)
	Public Const Inventar_ImportExport As String = "Inventar_ImportExport"
	Public Const Inventar_Edit_Suppliers As String = "Inventar_Edit_Suppliers"
	Public Const Inventar_MainList As String = "Inventar_MainList"
End Class
