' String keys for PIDX, definition, assignment, interval-type, instance, qualification and
' external-party data, grouped by prefix (PIDX, DEF, ASSIGN, ITYPE, INS, QUAL, EXT). Code refers
' to the constant names, but the string values are what is compared, and names and values differ
' in several places. The structure holds no data apart from one private dummy field.
Namespace ModuleLayers.WI
	Public Structure MTFields
		''' <summary>
		''' The name HID maps to the value PIDX_HID; the other PIDX keys carry the prefix in both
		''' name and value.
		''' </summary>
		Public Const HID = "PIDX_HID"
		Public Const PIDX_UID = "PIDX_UID"
		Public Const PIDX_Name = "PIDX_NAME"
		Public Const PIDX_TypeId = "PIDX_TYPEID"
		Public Const DEF_UID = "DEF_UID"
		''' <summary>
		''' ASSIGN_Id maps to ASSIGN_UID, not ASSIGN_ID.
		''' </summary>
		Public Const ASSIGN_Id = "ASSIGN_UID"
		Public Const ASSIGN_Type = "ASSIGN_TYPE"
		Public Const ASSIGN_TypeText = "ASSIGN_TYPETEXT"
		Public Const MTType_Id = "MTTYPE_ID"
		Public Const MTType_TypeName = "MTTYPE_TYPENAME"
		Public Const MTGRUNDLAGE_ID = "MTGRUNDLAGE_ID"
		Public Const MTGRUNDLAGE_Name = "MTGRUNDLAGE_Name"
		''' <summary>
		''' DEF values are not uniformly prefixed: DEF_Name is NAME, DEF_ChoiceType is CHOICE_TYPE
		''' and DEF_CONTINUE_ON_EXCEEDED is CONTINUE_ON_EXCEEDED, while DEF_UID and DEF_ZEIT keep
		''' the prefix.
		''' </summary>
		Public Const DEF_Name = "NAME"
		Public Const DEF_Description = "DESCRIPTION"
		Public Const DEF_Comment = "COMMENT"
		Public Const DEF_Number = "NUMBER"
		Public Const DEF_ChoiceType = "CHOICE_TYPE"
		Public Const DEF_ChoiceTypeDesc = "CHOICE_TYPE_DESC"
		Public Const DEF_Inactive = "DEF_INACTIVE"
		Public Const DEF_ZEIT = "DEF_ZEIT"
        Public Const DEF_ENDZEIT = "DEF_ENDZEIT"
        ''' <summary>
        ''' Formatted variants are separate keys beside the raw ones, e.g. DEF_ZEIT and
        ''' DEF_ZEIT_FORMATTED.
        ''' </summary>
        Public Const DEF_ZEIT_FORMATTED = "DEF_ZEIT_FORMATTED"
        Public Const DEF_ENDZEIT_FORMATTED = "DEF_ENDZEIT_FORMATTED"
		Public Const DEF_CONTINUE_ON_EXCEEDED = "CONTINUE_ON_EXCEEDED"
        ''' <summary>
        ''' The ASSIGN interval and validity keys drop the prefix in their values, e.g.
        ''' ASSIGN_Guelt_Von is GUELT_VON.
        ''' </summary>
        Public Const ASSIGN_Intervall = "INTERVALL"
		Public Const ASSIGN_Guelt_Von = "GUELT_VON"
		Public Const ASSIGN_Guelt_Bis = "GUELT_BIS"
		Public Const ASSIGN_Guelt_Bem = "GUELT_BEM"
		Public Const ITYPE_Id = "ITYPE_ID"
		Public Const ITYPE_IntervallName = "ITYPE_INTERVALLNAME"
		Public Const ITYPE_Config = "ITYPE_CONFIG"

		Public Const INS_Id = "INS_ID"
		Public Const INS_HID = "INS_HID"
		Public Const INS_DateStart = "INS_DATESTART"
		Public Const INS_DateLast = "INS_DATELAST"
		Public Const INS_DateMT = "INS_DATEMT"
		Public Const INS_DateRemind = "INS_DATEREMIND"
		Public Const INS_DateProcessed = "INS_DATEPROCESSED"
		Public Const INS_DateLastProcessed = "INS_DATEPLASTROCESSED"
        Public Const INS_DateStart_Formatted = "INS_DATESTARTFORMATTED"
        Public Const INS_DateLast_Formatted = "INS_DATELASTFORMATTED"
        Public Const INS_DateMT_Formatted = "INS_DATEMTFORMATTED"
        Public Const INS_DateRemind_Formatted = "INS_DATEREMINDFORMATTED"
        Public Const INS_DateProcessed_Formatted = "INS_DATEPROCESSEDFORMATTED"
		Public Const INS_DateLastProcessed_Formatted = "INS_DATEPLASTROCESSEDFORMATTED"
		Public Const INS_DateLastProcessed_FormattedDate = "INS_DATELASTPROCESSEDFORMATTED_DATE"
		Public Const INS_State = "INS_STATE"
		Public Const INS_State_Eff = "INS_STATE_EFF"
        Public Const INS_State_Text = "INS_STATUSTEXT"
        Public Const INS_State_Color = "INS_STATUSCOLOR"
        Public Const INS_RemindPNR = "INS_REMINDPNR"
		Public Const INS_RemindMail = "INS_REMINDMAIL"
        Public Const INS_Comment = "INS_COMMENT"
        Public Const INS_CRType = "INS_CRTYPE"
        Public Const INS_CRTypeId = "INS_CRTYPEID"
        Public Const INS_CRTypeText = "INS_CRTYPETEXT"
        Public Const INS_CRTypeIdText = "INS_CRTYPEIDTEXT"
        Public Const INS_CONTINUING = "INS_CONTINUING"
        Public Const INS_CONTINUEDMAINTAINID = "INS_CONTINUEDMAINTAINID"
		Public Const INS_TREESCOPE = "INS_TREESCOPE"
		Public Const INS_CRUID = "INS_CRUID"
		Public Const INS_CRDAT = "INS_CRDAT"
		Public Const INS_CHUID = "INS_CHUID"
		Public Const INS_CHDAT = "INS_CHDAT"

        Public Const QUAL_NUMBER_EB0 = "QUAL_NUMBER_EB0"
        Public Const QUAL_NAME = "QUAL_NAME"
        Public Const QUAL_DESCRIPTION = "QUAL_DESCRIPTION"
        Public Const QUAL_LEGAL_BASE = "QUAL_LEGAL_BASE"
        Public Const QUAL_LEGAL_DESCRIPTION = "QUAL_LEGAL_DESCRIPTION"
        Public Const QUAL_AUVA_DESCRIPTION = "QUAL_AUVA_DESCRIPTION"
        Public Const QUAL_MAIN_QUALIFICATION = "QUAL_MAIN_QUALIFICATION"
        Public Const QUAL_ADDITIONAL_QUALIFICATION = "QUAL_ADDITIONAL_QUALIFICATION"
        Public Const QUAL_SORT = "QUAL_SORT"
		''' <summary>
		''' ADD_HISTORY maps to MAINTAIN_HISTORY.
		''' </summary>
		Public Const ADD_HISTORY = "MAINTAIN_HISTORY"
        Public Const USERDEFINED_ACTION = "USERDEFINED_ACTION"
        ''' <summary>
        ''' External keys mix casing: EXT_AUFTRAGGEBER_ID is AuftraggeberID and EXT_FIRMA_ID is
        ''' FirmenId, while the name keys are upper case, so a case-sensitive lookup must use them
        ''' exactly.
        ''' </summary>
        Public Const EXT_AUFTRAGGEBER_ID = "AuftraggeberID"
		Public Const EXT_AUFTRAGGEBER_NAME = "AUFTRAGGEBER_NAME"
		Public Const EXT_FIRMA_ID = "FirmenId"
		Public Const EXT_FIRMA_NAME = "FIRMA_NAME"
		Public Const EXT_FIRMA_ANSPRECH_ID = "FirmaAnsprId"
		Public Const EXT_FIRMA_POST_ID = "FirmaPostId"
		Public Const OPTIONAL_COMPLETED_MAX_PROCESSED = "OPTIONAL_COMPLETED_MAX_PROCESSED"
		''' <summary>
		''' Visual Basic requires a structure to declare at least one instance variable or event,
		''' and constants do not count, so this field lets the structure compile.
		''' </summary>
		Private m_Dummy As Integer
	End Structure
End Namespace
