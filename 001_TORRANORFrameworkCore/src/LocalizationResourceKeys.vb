''' <summary>
''' Holds the translation keys for the WI screens as string constants. Each value has the form
''' "TORRANOR.Modules.WI.&lt;Category&gt;$&lt;Key&gt;". The constant name is the same text with "."
''' replaced by "_" and "$" replaced by "__". For example,
''' "TORRANOR.Modules.WI.ControlText$START_MT" becomes TORRANOR_Modules_WI_ControlText__START_MT.
''' The category before "$" is one of ColumnHeaderText, ControlText, DialogHeader, HeaderText,
''' LabelText or MessageText. The part after "$" keeps its original case, as in MTDesc or
''' EXT_Aufgabentraeger, and the name copies that case unchanged. A new key should follow the same
''' rule so that its name can be derived from its value. VB Const values are compiled into every
''' assembly that uses them. Changing a value therefore takes effect in another assembly only after
''' that assembly is rebuilt. Renaming a constant breaks callers at compile time, while changing
''' only its value changes which translation entry they ask for, with no compile error.
''' </summary>
Public Class LocalizationResourceKeys

	'TORRANOR.Modules.WI.ColumnHeaderText$ASSIGN_TYPETEXT
	Public Const TORRANOR_Modules_WI_ColumnHeaderText__ASSIGN_TYPETEXT As String = "TORRANOR.Modules.WI.ColumnHeaderText$ASSIGN_TYPETEXT"
	'TORRANOR.Modules.WI.ColumnHeaderText$ATV_AUFTRAGSNUMMER
	Public Const TORRANOR_Modules_WI_ColumnHeaderText__ATV_AUFTRAGSNUMMER As String = "TORRANOR.Modules.WI.ColumnHeaderText$ATV_AUFTRAGSNUMMER"
	'TORRANOR.Modules.WI.ColumnHeaderText$ATV_STATUSBEM
	Public Const TORRANOR_Modules_WI_ColumnHeaderText__ATV_STATUSBEM As String = "TORRANOR.Modules.WI.ColumnHeaderText$ATV_STATUSBEM"
	'TORRANOR.Modules.WI.ColumnHeaderText$ATV_STATUSTEXT
	Public Const TORRANOR_Modules_WI_ColumnHeaderText__ATV_STATUSTEXT As String = "TORRANOR.Modules.WI.ColumnHeaderText$ATV_STATUSTEXT"
	'TORRANOR.Modules.WI.ColumnHeaderText$AUFTRAGGEBER
	Public Const TORRANOR_Modules_WI_ColumnHeaderText__AUFTRAGGEBER As String = "TORRANOR.Modules.WI.ColumnHeaderText$AUFTRAGGEBER"
	'TORRANOR.Modules.WI.ColumnHeaderText$BEGINTIME
	Public Const TORRANOR_Modules_WI_ColumnHeaderText__BEGINTIME As String = "TORRANOR.Modules.WI.ColumnHeaderText$BEGINTIME"
	'TORRANOR.Modules.WI.ColumnHeaderText$CHDAT
	Public Const TORRANOR_Modules_WI_ColumnHeaderText__CHDAT As String = "TORRANOR.Modules.WI.ColumnHeaderText$CHDAT"
	'TORRANOR.Modules.WI.ColumnHeaderText$CHUID_TEXT
	Public Const TORRANOR_Modules_WI_ColumnHeaderText__CHUID_TEXT As String = "TORRANOR.Modules.WI.ColumnHeaderText$CHUID_TEXT"
	'TORRANOR.Modules.WI.ColumnHeaderText$COMMENT
	Public Const TORRANOR_Modules_WI_ColumnHeaderText__COMMENT As String = "TORRANOR.Modules.WI.ColumnHeaderText$COMMENT"
	'TORRANOR.Modules.WI.ColumnHeaderText$CRDAT
	Public Const TORRANOR_Modules_WI_ColumnHeaderText__CRDAT As String = "TORRANOR.Modules.WI.ColumnHeaderText$CRDAT"
	'TORRANOR.Modules.WI.ColumnHeaderText$CRUID_TEXT
	Public Const TORRANOR_Modules_WI_ColumnHeaderText__CRUID_TEXT As String = "TORRANOR.Modules.WI.ColumnHeaderText$CRUID_TEXT"
	'TORRANOR.Modules.WI.ColumnHeaderText$ENDTIME
	Public Const TORRANOR_Modules_WI_ColumnHeaderText__ENDTIME As String = "TORRANOR.Modules.WI.ColumnHeaderText$ENDTIME"
	'TORRANOR.Modules.WI.ColumnHeaderText$EXTID
	Public Const TORRANOR_Modules_WI_ColumnHeaderText__EXTID As String = "TORRANOR.Modules.WI.ColumnHeaderText$EXTID"
	'TORRANOR.Modules.WI.ColumnHeaderText$FIRMA
	Public Const TORRANOR_Modules_WI_ColumnHeaderText__FIRMA As String = "TORRANOR.Modules.WI.ColumnHeaderText$FIRMA"
	'TORRANOR.Modules.WI.ColumnHeaderText$GEWERK
	Public Const TORRANOR_Modules_WI_ColumnHeaderText__GEWERK As String = "TORRANOR.Modules.WI.ColumnHeaderText$GEWERK"
	'TORRANOR.Modules.WI.ColumnHeaderText$GUELT_BEM
	Public Const TORRANOR_Modules_WI_ColumnHeaderText__GUELT_BEM As String = "TORRANOR.Modules.WI.ColumnHeaderText$GUELT_BEM"
	'TORRANOR.Modules.WI.ColumnHeaderText$GUELT_BIS
	Public Const TORRANOR_Modules_WI_ColumnHeaderText__GUELT_BIS As String = "TORRANOR.Modules.WI.ColumnHeaderText$GUELT_BIS"
	'TORRANOR.Modules.WI.ColumnHeaderText$GUELT_VON
	Public Const TORRANOR_Modules_WI_ColumnHeaderText__GUELT_VON As String = "TORRANOR.Modules.WI.ColumnHeaderText$GUELT_VON"
	'TORRANOR.Modules.WI.ColumnHeaderText$HID
	Public Const TORRANOR_Modules_WI_ColumnHeaderText__HID As String = "TORRANOR.Modules.WI.ColumnHeaderText$HID"
	'TORRANOR.Modules.WI.ColumnHeaderText$INACTIVE
	Public Const TORRANOR_Modules_WI_ColumnHeaderText__INACTIVE As String = "TORRANOR.Modules.WI.ColumnHeaderText$INACTIVE"
	'TORRANOR.Modules.WI.ColumnHeaderText$INS_COMMENT
	Public Const TORRANOR_Modules_WI_ColumnHeaderText__INS_COMMENT As String = "TORRANOR.Modules.WI.ColumnHeaderText$INS_COMMENT"
	'TORRANOR.Modules.WI.ColumnHeaderText$INS_CRTYPEIDTEXT
	Public Const TORRANOR_Modules_WI_ColumnHeaderText__INS_CRTYPEIDTEXT As String = "TORRANOR.Modules.WI.ColumnHeaderText$INS_CRTYPEIDTEXT"
	'TORRANOR.Modules.WI.ColumnHeaderText$INS_CRTYPETEXT
	Public Const TORRANOR_Modules_WI_ColumnHeaderText__INS_CRTYPETEXT As String = "TORRANOR.Modules.WI.ColumnHeaderText$INS_CRTYPETEXT"
	'TORRANOR.Modules.WI.ColumnHeaderText$INS_DATELAST
	Public Const TORRANOR_Modules_WI_ColumnHeaderText__INS_DATELAST As String = "TORRANOR.Modules.WI.ColumnHeaderText$INS_DATELAST"
	'TORRANOR.Modules.WI.ColumnHeaderText$INS_DATELASTPROCESSED
	Public Const TORRANOR_Modules_WI_ColumnHeaderText__INS_DATELASTPROCESSED As String = "TORRANOR.Modules.WI.ColumnHeaderText$INS_DATELASTPROCESSED"
	'TORRANOR.Modules.WI.ColumnHeaderText$INS_DATELASTPROCESSEDDATE
	Public Const TORRANOR_Modules_WI_ColumnHeaderText__INS_DATELASTPROCESSEDDATE As String = "TORRANOR.Modules.WI.ColumnHeaderText$INS_DATELASTPROCESSEDDATE"
	'TORRANOR.Modules.WI.ColumnHeaderText$INS_DATEMT
	Public Const TORRANOR_Modules_WI_ColumnHeaderText__INS_DATEMT As String = "TORRANOR.Modules.WI.ColumnHeaderText$INS_DATEMT"
	'TORRANOR.Modules.WI.ColumnHeaderText$INS_DATEPROCESSED
	Public Const TORRANOR_Modules_WI_ColumnHeaderText__INS_DATEPROCESSED As String = "TORRANOR.Modules.WI.ColumnHeaderText$INS_DATEPROCESSED"
	'TORRANOR.Modules.WI.ColumnHeaderText$INS_DATEREMIND
	Public Const TORRANOR_Modules_WI_ColumnHeaderText__INS_DATEREMIND As String = "TORRANOR.Modules.WI.ColumnHeaderText$INS_DATEREMIND"
	'TORRANOR.Modules.WI.ColumnHeaderText$INS_DATESTART
	Public Const TORRANOR_Modules_WI_ColumnHeaderText__INS_DATESTART As String = "TORRANOR.Modules.WI.ColumnHeaderText$INS_DATESTART"
	'TORRANOR.Modules.WI.ColumnHeaderText$INS_REMINDMAIL
	Public Const TORRANOR_Modules_WI_ColumnHeaderText__INS_REMINDMAIL As String = "TORRANOR.Modules.WI.ColumnHeaderText$INS_REMINDMAIL"
	'TORRANOR.Modules.WI.ColumnHeaderText$INS_REMINDPNR
	Public Const TORRANOR_Modules_WI_ColumnHeaderText__INS_REMINDPNR As String = "TORRANOR.Modules.WI.ColumnHeaderText$INS_REMINDPNR"
	'TORRANOR.Modules.WI.ColumnHeaderText$INS_STATUSTEXT
	Public Const TORRANOR_Modules_WI_ColumnHeaderText__INS_STATUSTEXT As String = "TORRANOR.Modules.WI.ColumnHeaderText$INS_STATUSTEXT"
	'TORRANOR.Modules.WI.ColumnHeaderText$INTERVALL
	Public Const TORRANOR_Modules_WI_ColumnHeaderText__INTERVALL As String = "TORRANOR.Modules.WI.ColumnHeaderText$INTERVALL"
	'TORRANOR.Modules.WI.ColumnHeaderText$INTERVALLNAME
	Public Const TORRANOR_Modules_WI_ColumnHeaderText__INTERVALLNAME As String = "TORRANOR.Modules.WI.ColumnHeaderText$INTERVALLNAME"
	'TORRANOR.Modules.WI.ColumnHeaderText$MTDesc
	Public Const TORRANOR_Modules_WI_ColumnHeaderText__MTDesc As String = "TORRANOR.Modules.WI.ColumnHeaderText$MTDesc"
	'TORRANOR.Modules.WI.ColumnHeaderText$MTGrundlage
	Public Const TORRANOR_Modules_WI_ColumnHeaderText__MTGrundlage As String = "TORRANOR.Modules.WI.ColumnHeaderText$MTGrundlage"
	'TORRANOR.Modules.WI.ColumnHeaderText$MTID
	Public Const TORRANOR_Modules_WI_ColumnHeaderText__MTID As String = "TORRANOR.Modules.WI.ColumnHeaderText$MTID"
	'TORRANOR.Modules.WI.ColumnHeaderText$MTName
	Public Const TORRANOR_Modules_WI_ColumnHeaderText__MTName As String = "TORRANOR.Modules.WI.ColumnHeaderText$MTName"
	'TORRANOR.Modules.WI.ColumnHeaderText$MTTypeName
	Public Const TORRANOR_Modules_WI_ColumnHeaderText__MTTypeName As String = "TORRANOR.Modules.WI.ColumnHeaderText$MTTypeName"
	'TORRANOR.Modules.WI.ColumnHeaderText$NAME
	Public Const TORRANOR_Modules_WI_ColumnHeaderText__NAME As String = "TORRANOR.Modules.WI.ColumnHeaderText$NAME"
	'TORRANOR.Modules.WI.ColumnHeaderText$NUMBER
	Public Const TORRANOR_Modules_WI_ColumnHeaderText__NUMBER As String = "TORRANOR.Modules.WI.ColumnHeaderText$NUMBER"
	'TORRANOR.Modules.WI.ColumnHeaderText$QUAL
	Public Const TORRANOR_Modules_WI_ColumnHeaderText__QUAL As String = "TORRANOR.Modules.WI.ColumnHeaderText$QUAL"
	'TORRANOR.Modules.WI.ColumnHeaderText$RANGES
	Public Const TORRANOR_Modules_WI_ColumnHeaderText__RANGES As String = "TORRANOR.Modules.WI.ColumnHeaderText$RANGES"
	'TORRANOR.Modules.WI.ControlText$ABORT_MT
	Public Const TORRANOR_Modules_WI_ControlText__ABORT_MT As String = "TORRANOR.Modules.WI.ControlText$ABORT_MT"
	'TORRANOR.Modules.WI.ControlText$ATV_CREATE
	Public Const TORRANOR_Modules_WI_ControlText__ATV_CREATE As String = "TORRANOR.Modules.WI.ControlText$ATV_CREATE"
	'TORRANOR.Modules.WI.ControlText$CLOSE_MT
	Public Const TORRANOR_Modules_WI_ControlText__CLOSE_MT As String = "TORRANOR.Modules.WI.ControlText$CLOSE_MT"
	'TORRANOR.Modules.WI.ControlText$CLOSEALL_OVER_MT
	Public Const TORRANOR_Modules_WI_ControlText__CLOSEALL_OVER_MT As String = "TORRANOR.Modules.WI.ControlText$CLOSEALL_OVER_MT"
	'TORRANOR.Modules.WI.ControlText$CLOSEALL_TODAY_MT
	Public Const TORRANOR_Modules_WI_ControlText__CLOSEALL_TODAY_MT As String = "TORRANOR.Modules.WI.ControlText$CLOSEALL_TODAY_MT"
	'TORRANOR.Modules.WI.ControlText$CREATE_MT
	Public Const TORRANOR_Modules_WI_ControlText__CREATE_MT As String = "TORRANOR.Modules.WI.ControlText$CREATE_MT"
	'TORRANOR.Modules.WI.ControlText$DEACTIVATE_MT
	Public Const TORRANOR_Modules_WI_ControlText__DEACTIVATE_MT As String = "TORRANOR.Modules.WI.ControlText$DEACTIVATE_MT"
	'TORRANOR.Modules.WI.ControlText$DELETE_MT
	Public Const TORRANOR_Modules_WI_ControlText__DELETE_MT As String = "TORRANOR.Modules.WI.ControlText$DELETE_MT"
	'TORRANOR.Modules.WI.ControlText$EDIT_COMMENT
	Public Const TORRANOR_Modules_WI_ControlText__EDIT_COMMENT As String = "TORRANOR.Modules.WI.ControlText$EDIT_COMMENT"
	'TORRANOR.Modules.WI.ControlText$EDIT_DATEREMIND
	Public Const TORRANOR_Modules_WI_ControlText__EDIT_DATEREMIND As String = "TORRANOR.Modules.WI.ControlText$EDIT_DATEREMIND"
	'TORRANOR.Modules.WI.ControlText$EDIT_MT
	Public Const TORRANOR_Modules_WI_ControlText__EDIT_MT As String = "TORRANOR.Modules.WI.ControlText$EDIT_MT"
	'TORRANOR.Modules.WI.ControlText$EXPANDER_MTDETAIL
	Public Const TORRANOR_Modules_WI_ControlText__EXPANDER_MTDETAIL As String = "TORRANOR.Modules.WI.ControlText$EXPANDER_MTDETAIL"
	'TORRANOR.Modules.WI.ControlText$EXT_ASSIGN
	Public Const TORRANOR_Modules_WI_ControlText__EXT_ASSIGN As String = "TORRANOR.Modules.WI.ControlText$EXT_ASSIGN"
	'TORRANOR.Modules.WI.ControlText$FILTER_RESPONSIBLES
	Public Const TORRANOR_Modules_WI_ControlText__FILTER_RESPONSIBLES As String = "TORRANOR.Modules.WI.ControlText$FILTER_RESPONSIBLES"
	'TORRANOR.Modules.WI.ControlText$FILTER_SHOW_DEACTIVATED
	Public Const TORRANOR_Modules_WI_ControlText__FILTER_SHOW_DEACTIVATED As String = "TORRANOR.Modules.WI.ControlText$FILTER_SHOW_DEACTIVATED"
	'TORRANOR.Modules.WI.ControlText$FILTER_SHOW_EXPIRED
	Public Const TORRANOR_Modules_WI_ControlText__FILTER_SHOW_EXPIRED As String = "TORRANOR.Modules.WI.ControlText$FILTER_SHOW_EXPIRED"
	'TORRANOR.Modules.WI.ControlText$FILTER_SHOW_INTERVALL
	Public Const TORRANOR_Modules_WI_ControlText__FILTER_SHOW_INTERVALL As String = "TORRANOR.Modules.WI.ControlText$FILTER_SHOW_INTERVALL"
	'TORRANOR.Modules.WI.ControlText$FILTER_SHOW_SINGLE_RECURSIVE
	Public Const TORRANOR_Modules_WI_ControlText__FILTER_SHOW_SINGLE_RECURSIVE As String = "TORRANOR.Modules.WI.ControlText$FILTER_SHOW_SINGLE_RECURSIVE"
	'TORRANOR.Modules.WI.ControlText$JUMP_TO_ELEMENT
	Public Const TORRANOR_Modules_WI_ControlText__JUMP_TO_ELEMENT As String = "TORRANOR.Modules.WI.ControlText$JUMP_TO_ELEMENT"
	'TORRANOR.Modules.WI.ControlText$MT_FROM_DOCUMENT
	Public Const TORRANOR_Modules_WI_ControlText__MT_FROM_DOCUMENT As String = "TORRANOR.Modules.WI.ControlText$MT_FROM_DOCUMENT"
	'TORRANOR.Modules.WI.ControlText$MT_HISTORY
	Public Const TORRANOR_Modules_WI_ControlText__MT_HISTORY As String = "TORRANOR.Modules.WI.ControlText$MT_HISTORY"
	'TORRANOR.Modules.WI.ControlText$NEXT_MT
	Public Const TORRANOR_Modules_WI_ControlText__NEXT_MT As String = "TORRANOR.Modules.WI.ControlText$NEXT_MT"
	'TORRANOR.Modules.WI.ControlText$PERFORM_MT
	Public Const TORRANOR_Modules_WI_ControlText__PERFORM_MT As String = "TORRANOR.Modules.WI.ControlText$PERFORM_MT"
	'TORRANOR.Modules.WI.ControlText$PERFORM_MT_COMMENT
	Public Const TORRANOR_Modules_WI_ControlText__PERFORM_MT_COMMENT As String = "TORRANOR.Modules.WI.ControlText$PERFORM_MT_COMMENT"
	'TORRANOR.Modules.WI.ControlText$REACTIVATE_MT
	Public Const TORRANOR_Modules_WI_ControlText__REACTIVATE_MT As String = "TORRANOR.Modules.WI.ControlText$REACTIVATE_MT"
	'TORRANOR.Modules.WI.ControlText$REPORT_EXCEL_CHOOSETEMPLATE
	Public Const TORRANOR_Modules_WI_ControlText__REPORT_EXCEL_CHOOSETEMPLATE As String = "TORRANOR.Modules.WI.ControlText$REPORT_EXCEL_CHOOSETEMPLATE"
	'TORRANOR.Modules.WI.ControlText$REPORT_EXCEL_CONTINUEMT
	Public Const TORRANOR_Modules_WI_ControlText__REPORT_EXCEL_CONTINUEMT As String = "TORRANOR.Modules.WI.ControlText$REPORT_EXCEL_CONTINUEMT"
	'TORRANOR.Modules.WI.ControlText$REPORT_EXCEL_FILTERDATE
	Public Const TORRANOR_Modules_WI_ControlText__REPORT_EXCEL_FILTERDATE As String = "TORRANOR.Modules.WI.ControlText$REPORT_EXCEL_FILTERDATE"
	'TORRANOR.Modules.WI.ControlText$REPORT_EXCEL_INCLUDECLOSED
	Public Const TORRANOR_Modules_WI_ControlText__REPORT_EXCEL_INCLUDECLOSED As String = "TORRANOR.Modules.WI.ControlText$REPORT_EXCEL_INCLUDECLOSED"
	'TORRANOR.Modules.WI.ControlText$REPORT_EXCEL_EXCLUDECLOSED
	Public Const TORRANOR_Modules_WI_ControlText__REPORT_EXCEL_EXCLUDECLOSED As String = "TORRANOR.Modules.WI.ControlText$REPORT_EXCEL_EXCLUDECLOSED"
	'TORRANOR.Modules.WI.ControlText$REPORT_EXCEL_INCLUDECLOSED_ALL
	Public Const TORRANOR_Modules_WI_ControlText__REPORT_EXCEL_INCLUDECLOSED_ALL As String = "TORRANOR.Modules.WI.ControlText$REPORT_EXCEL_INCLUDECLOSED_ALL"
	'TORRANOR.Modules.WI.ControlText$REPORT_EXCEL_INCLUDECLOSED_FROM_DATE
	Public Const TORRANOR_Modules_WI_ControlText__REPORT_EXCEL_INCLUDECLOSED_FROM_DATE As String = "TORRANOR.Modules.WI.ControlText$REPORT_EXCEL_INCLUDECLOSED_FROM_DATE"
	'TORRANOR.Modules.WI.ControlText$REPORT_EXCEL_INCLUDEOTDATA
	Public Const TORRANOR_Modules_WI_ControlText__REPORT_EXCEL_INCLUDEOTDATA As String = "TORRANOR.Modules.WI.ControlText$REPORT_EXCEL_INCLUDEOTDATA"
	'TORRANOR.Modules.WI.ControlText$REPORT_EXCEL_ONLYACTIVE
	Public Const TORRANOR_Modules_WI_ControlText__REPORT_EXCEL_ONLYACTIVE As String = "TORRANOR.Modules.WI.ControlText$REPORT_EXCEL_ONLYACTIVE"
	'TORRANOR.Modules.WI.ControlText$REPORT_EXCEL_ONLYSTARTED
	Public Const TORRANOR_Modules_WI_ControlText__REPORT_EXCEL_ONLYSTARTED As String = "TORRANOR.Modules.WI.ControlText$REPORT_EXCEL_ONLYSTARTED"
	'TORRANOR.Modules.WI.ControlText$START_MT
	Public Const TORRANOR_Modules_WI_ControlText__START_MT As String = "TORRANOR.Modules.WI.ControlText$START_MT"
	'TORRANOR.Modules.WI.DialogHeader$ABORT_MT
	Public Const TORRANOR_Modules_WI_DialogHeader__ABORT_MT As String = "TORRANOR.Modules.WI.DialogHeader$ABORT_MT"
	'TORRANOR.Modules.WI.DialogHeader$CLOSE_MT
	Public Const TORRANOR_Modules_WI_DialogHeader__CLOSE_MT As String = "TORRANOR.Modules.WI.DialogHeader$CLOSE_MT"
	'TORRANOR.Modules.WI.DialogHeader$CREATE_MT
	Public Const TORRANOR_Modules_WI_DialogHeader__CREATE_MT As String = "TORRANOR.Modules.WI.DialogHeader$CREATE_MT"
	'TORRANOR.Modules.WI.DialogHeader$DEACTIVATE_MT
	Public Const TORRANOR_Modules_WI_DialogHeader__DEACTIVATE_MT As String = "TORRANOR.Modules.WI.DialogHeader$DEACTIVATE_MT"
	'TORRANOR.Modules.WI.DialogHeader$DELETE_MT
	Public Const TORRANOR_Modules_WI_DialogHeader__DELETE_MT As String = "TORRANOR.Modules.WI.DialogHeader$DELETE_MT"
	'TORRANOR.Modules.WI.DialogHeader$EDIT_INSTANCE_MT
	Public Const TORRANOR_Modules_WI_DialogHeader__EDIT_INSTANCE_MT As String = "TORRANOR.Modules.WI.DialogHeader$EDIT_INSTANCE_MT"
	'TORRANOR.Modules.WI.DialogHeader$EDIT_MT
	Public Const TORRANOR_Modules_WI_DialogHeader__EDIT_MT As String = "TORRANOR.Modules.WI.DialogHeader$EDIT_MT"
	'TORRANOR.Modules.WI.DialogHeader$EDIT_MT_INSTANCE
	Public Const TORRANOR_Modules_WI_DialogHeader__EDIT_MT_INSTANCE As String = "TORRANOR.Modules.WI.DialogHeader$EDIT_MT_INSTANCE"
	'TORRANOR.Modules.WI.DialogHeader$END_MT
	Public Const TORRANOR_Modules_WI_DialogHeader__END_MT As String = "TORRANOR.Modules.WI.DialogHeader$END_MT"
	'TORRANOR.Modules.WI.DialogHeader$EXPORT_MT_LIST_PROGRESS
	Public Const TORRANOR_Modules_WI_DialogHeader__EXPORT_MT_LIST_PROGRESS As String = "TORRANOR.Modules.WI.DialogHeader$EXPORT_MT_LIST_PROGRESS"
	'TORRANOR.Modules.WI.DialogHeader$EXPORT_REPORT_MT
	Public Const TORRANOR_Modules_WI_DialogHeader__EXPORT_REPORT_MT As String = "TORRANOR.Modules.WI.DialogHeader$EXPORT_REPORT_MT"
	'TORRANOR.Modules.WI.DialogHeader$FINALIZE_MT
	Public Const TORRANOR_Modules_WI_DialogHeader__FINALIZE_MT As String = "TORRANOR.Modules.WI.DialogHeader$FINALIZE_MT"
	'TORRANOR.Modules.WI.DialogHeader$GEN_MT
	Public Const TORRANOR_Modules_WI_DialogHeader__GEN_MT As String = "TORRANOR.Modules.WI.DialogHeader$GEN_MT"
	'TORRANOR.Modules.WI.DialogHeader$REACTIVATE_MT
	Public Const TORRANOR_Modules_WI_DialogHeader__REACTIVATE_MT As String = "TORRANOR.Modules.WI.DialogHeader$REACTIVATE_MT"
	'TORRANOR.Modules.WI.DialogHeader$REPORTS
	Public Const TORRANOR_Modules_WI_DialogHeader__REPORTS As String = "TORRANOR.Modules.WI.DialogHeader$REPORTS"
	'TORRANOR.Modules.WI.DialogHeader$START_MT
	Public Const TORRANOR_Modules_WI_DialogHeader__START_MT As String = "TORRANOR.Modules.WI.DialogHeader$START_MT"
	'TORRANOR.Modules.WI.HeaderText$DATA_END_MT
	Public Const TORRANOR_Modules_WI_HeaderText__DATA_END_MT As String = "TORRANOR.Modules.WI.HeaderText$DATA_END_MT"
	'TORRANOR.Modules.WI.HeaderText$DATA_NEW_MT
	Public Const TORRANOR_Modules_WI_HeaderText__DATA_NEW_MT As String = "TORRANOR.Modules.WI.HeaderText$DATA_NEW_MT"
	'TORRANOR.Modules.WI.LabelText$CREATE_EDIT_MT
	Public Const TORRANOR_Modules_WI_LabelText__CREATE_EDIT_MT As String = "TORRANOR.Modules.WI.LabelText$CREATE_EDIT_MT"
	'TORRANOR.Modules.WI.LabelText$END_MT
	Public Const TORRANOR_Modules_WI_LabelText__END_MT As String = "TORRANOR.Modules.WI.LabelText$END_MT"
	'TORRANOR.Modules.WI.LabelText$INVALID_MT
	Public Const TORRANOR_Modules_WI_LabelText__INVALID_MT As String = "TORRANOR.Modules.WI.LabelText$INVALID_MT"
	'TORRANOR.Modules.WI.MessageText$ERROR_CLOSE_MT
	Public Const TORRANOR_Modules_WI_MessageText__ERROR_CLOSE_MT As String = "TORRANOR.Modules.WI.MessageText$ERROR_CLOSE_MT"
	'TORRANOR.Modules.WI.MessageText$ERROR_CREATE_MT
	Public Const TORRANOR_Modules_WI_MessageText__ERROR_CREATE_MT As String = "TORRANOR.Modules.WI.MessageText$ERROR_CREATE_MT"
	'TORRANOR.Modules.WI.MessageText$ERROR_DEACTIVATE_MT
	Public Const TORRANOR_Modules_WI_MessageText__ERROR_DEACTIVATE_MT As String = "TORRANOR.Modules.WI.MessageText$ERROR_DEACTIVATE_MT"
	'TORRANOR.Modules.WI.MessageText$ERROR_DELETE_MT_DEFUSED
	Public Const TORRANOR_Modules_WI_MessageText__ERROR_DELETE_MT_DEFUSED As String = "TORRANOR.Modules.WI.MessageText$ERROR_DELETE_MT_DEFUSED"
	'TORRANOR.Modules.WI.MessageText$ERROR_DELETE_MT_OPENED
	Public Const TORRANOR_Modules_WI_MessageText__ERROR_DELETE_MT_OPENED As String = "TORRANOR.Modules.WI.MessageText$ERROR_DELETE_MT_OPENED"
	'TORRANOR.Modules.WI.MessageText$ERROR_EDIT_MT
	Public Const TORRANOR_Modules_WI_MessageText__ERROR_EDIT_MT As String = "TORRANOR.Modules.WI.MessageText$ERROR_EDIT_MT"
	'TORRANOR.Modules.WI.MessageText$ERROR_EDIT_MT_INSTANCE
	Public Const TORRANOR_Modules_WI_MessageText__ERROR_EDIT_MT_INSTANCE As String = "TORRANOR.Modules.WI.MessageText$ERROR_EDIT_MT_INSTANCE"
	'TORRANOR.Modules.WI.MessageText$ERROR_MULTICLOSE_MT
	Public Const TORRANOR_Modules_WI_MessageText__ERROR_MULTICLOSE_MT As String = "TORRANOR.Modules.WI.MessageText$ERROR_MULTICLOSE_MT"
	'TORRANOR.Modules.WI.MessageText$ERROR_PERFORM_MT
	Public Const TORRANOR_Modules_WI_MessageText__ERROR_PERFORM_MT As String = "TORRANOR.Modules.WI.MessageText$ERROR_PERFORM_MT"
	'TORRANOR.Modules.WI.MessageText$ERROR_START_DATES_INCORRECT
	Public Const TORRANOR_Modules_WI_MessageText__ERROR_START_DATES_INCORRECT As String = "TORRANOR.Modules.WI.MessageText$ERROR_START_DATES_INCORRECT"
	'TORRANOR.Modules.WI.MessageText$ERROR_START_MT
	Public Const TORRANOR_Modules_WI_MessageText__ERROR_START_MT As String = "TORRANOR.Modules.WI.MessageText$ERROR_START_MT"
	'TORRANOR.Modules.WI.MessageText$EXPORT_REPORT_MT
	Public Const TORRANOR_Modules_WI_MessageText__EXPORT_REPORT_MT As String = "TORRANOR.Modules.WI.MessageText$EXPORT_REPORT_MT"
	'TORRANOR.Modules.WI.MessageText$QUESTION_ABORT_MT
	Public Const TORRANOR_Modules_WI_MessageText__QUESTION_ABORT_MT As String = "TORRANOR.Modules.WI.MessageText$QUESTION_ABORT_MT"
	'TORRANOR.Modules.WI.MessageText$QUESTION_CLOSE_ALL_MT
	Public Const TORRANOR_Modules_WI_MessageText__QUESTION_CLOSE_ALL_MT As String = "TORRANOR.Modules.WI.MessageText$QUESTION_CLOSE_ALL_MT"
	'TORRANOR.Modules.WI.MessageText$QUESTION_DEACTIVATE_MT
	Public Const TORRANOR_Modules_WI_MessageText__QUESTION_DEACTIVATE_MT As String = "TORRANOR.Modules.WI.MessageText$QUESTION_DEACTIVATE_MT"
	'TORRANOR.Modules.WI.MessageText$QUESTION_DELETE_MT
	Public Const TORRANOR_Modules_WI_MessageText__QUESTION_DELETE_MT As String = "TORRANOR.Modules.WI.MessageText$QUESTION_DELETE_MT"
	'TORRANOR.Modules.WI.MessageText$QUESTION_PROCDT_NEWER
	Public Const TORRANOR_Modules_WI_MessageText__QUESTION_PROCDT_NEWER As String = "TORRANOR.Modules.WI.MessageText$QUESTION_PROCDT_NEWER"
	'TORRANOR.Modules.WI.MessageText$QUESTION_REACTIVATE_MT
	Public Const TORRANOR_Modules_WI_MessageText__QUESTION_REACTIVATE_MT As String = "TORRANOR.Modules.WI.MessageText$QUESTION_REACTIVATE_MT"
	'TORRANOR.Modules.WI.MessageText$QUESTION_REMINDDT_NEWER
	Public Const TORRANOR_Modules_WI_MessageText__QUESTION_REMINDDT_NEWER As String = "TORRANOR.Modules.WI.MessageText$QUESTION_REMINDDT_NEWER"


	''' <summary>
	''' These four ColumnHeaderText keys follow the same naming rule as the rest. Their key parts
	''' are in mixed case, so the constant names carry that mixed case too, for example
	''' EXT_Aufgabentraeger in both the name and the value.
	''' </summary>
	Public Const TORRANOR_Modules_WI_ColumnHeaderText__EXT_Aufgabentraeger As String = "TORRANOR.Modules.WI.ColumnHeaderText$EXT_Aufgabentraeger"
	''' <summary>
	''' The name comes from the value by the class rule. In
	''' "TORRANOR.Modules.WI.ColumnHeaderText$EXT_Verantwortungstraeger", each "." becomes "_" and
	''' the "$" becomes "__", which gives
	''' TORRANOR_Modules_WI_ColumnHeaderText__EXT_Verantwortungstraeger. The mixed-case tail is
	''' copied letter for letter into both the name and the value.
	''' </summary>
	Public Const TORRANOR_Modules_WI_ColumnHeaderText__EXT_Verantwortungstraeger As String = "TORRANOR.Modules.WI.ColumnHeaderText$EXT_Verantwortungstraeger"
	''' <summary>
	''' The constant holds only the spelling "EXT_Funktionstraeger", with this exact mixed case. A
	''' caller that asks for the same key written in upper case, as most keys above are, uses a
	''' different string from this one.
	''' </summary>
	Public Const TORRANOR_Modules_WI_ColumnHeaderText__EXT_Funktionstraeger As String = "TORRANOR.Modules.WI.ColumnHeaderText$EXT_Funktionstraeger"
	''' <summary>
	''' Each Const stands on its own, so placing these four after the alphabetical block changes
	''' none of their values. A new mixed-case key can be added here or among the others, as long as
	''' its name is derived from its value by the same rule.
	''' </summary>
	Public Const TORRANOR_Modules_WI_ColumnHeaderText__EXT_Durchfuehrender As String = "TORRANOR.Modules.WI.ColumnHeaderText$EXT_Durchfuehrender"


End Class
