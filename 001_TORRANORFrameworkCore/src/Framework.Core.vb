' Provides shared Guid identifiers for the wider program and a helper that aligns WPF's default
' element language with the current culture. FixedGUIDs only holds values, grouped under its
' existing headings plus two nested classes, and nothing shown reads or writes them, so their
' meaning lies with callers. FrameworkElementLanguageProperty.SetToCurrentLanguage stands alone
' and changes process-wide WPF metadata, so it belongs at startup, before any elements format
' values.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Markup

''' <summary>
''' Every field is Shared and is initialised from a literal when the type is first touched. Guid
''' parsing ignores letter case, so the upper- and lower-case literals here behave alike and compare
''' purely by value. In the outer class only WI_UDA_MonthMTGeneration is ReadOnly. The rest are
''' plain Shared fields, so an assignment anywhere changes the value every later caller reads.
''' </summary>
Public Class FixedGUIDs
    Public Shared QuadrigaStandortAssignType As Guid = New Guid("00000000-0000-0000-0004-000000000050")

    'IT-Bestand

    Public Shared IT_AppSpaceUid As Guid = New Guid("8140a7d5-43b5-446d-a843-365e11e707d6")

    ''' <summary>
    ''' These literals differ only in their last digits. A mistyped digit therefore still parses
    ''' into another valid Guid instead of failing at type initialisation, so edits here need
    ''' checking against the stored data.
    ''' </summary>
    Public Shared IT_DoseTypeID As Guid = New Guid("00000000-0000-0000-0004-000000030986")
    Public Shared IT_SchrankTypeID As Guid = New Guid("00000000-0000-0000-0004-000000030988")
    Public Shared IT_SwitchModul48TypeID As Guid = New Guid("00000000-0000-0000-0004-000000030992")
    Public Shared IT_CPRJ45TypeID As Guid = New Guid("00000000-0000-0000-0004-000000030999")
    Public Shared IT_PatchPanelTypeID As Guid = New Guid("00000000-0000-0000-0004-000000031000")
    Public Shared IT_SwitchTypeID As Guid = New Guid("00000000-0000-0000-0004-000000031002")
    Public Shared IT_SwitchModul24TypeID As Guid = New Guid("00000000-0000-0000-0004-000000031003")

    ''' <summary>
    ''' The definition and type identifiers in this block are unrelated values. Code that matches on
    ''' one must use the exact field, since Guid equality compares all sixteen bytes and no shared
    ''' prefix is taken into account.
    ''' </summary>
    Public Shared IT_NetworkInterface_DefID As Guid = New Guid("00000000-0000-0000-0004-000010000000")
    Public Shared Standard_Zuweisung_Interface_DefID As Guid = New Guid("00000000-0000-0000-0004-000000000100")
    Public Shared Standard_Zuweisung_CP_DefID As Guid = New Guid("00000000-0000-0000-0004-000000000101")
    Public Shared Standard_Zuweisung_Medium_DefID As Guid = New Guid("00000000-0000-0000-0004-000000000102")
    Public Shared Standard_Zuweisung_CP_TypeID As Guid = New Guid("00000000-0000-0000-0004-000000002000")

    Public Shared Standard_Zuweisung_Schema As Guid = New Guid("00000000-0000-0000-0004-000100000000")


    ''' <summary>
    ''' Two separate identifiers sit side by side here. Swapping them compiles and runs silently, so
    ''' each use must match the role named in the field.
    ''' </summary>
    Public Shared PidxView_VirtualRoom_TypeUid As Guid = New Guid("90000000-0000-0000-0000-000000000000")
    Public Shared AssignType_ForVirtualRoom As Guid = New Guid("00000000-0000-0000-0200-150000000000")


    Public Shared ITDoc_AssignType_Person As Guid = New Guid("00000000-0000-0000-0300-000000000000")

    Public Shared ITDoc_Geraetebestaetigung_DEF_UID As Guid = New Guid("4b83a61b-0478-4d6c-b5d4-d205bb8ca4a6")

    'Inventar
    Public Shared INV_AppSpaceUid As Guid = New Guid("32796D50-26BC-4308-A3C6-0FCA33DF33D9")

    'Prüfmanagement Geräte
    Public Shared IGP_Internes_Geraet As Guid = New Guid("45078f79-668b-4c42-8c9d-2ea0ee476ef2")
    ''' <summary>
    ''' The DEFUID and ASGUID fields here are independent values. Nothing in code links a definition
    ''' to its matching assignment, so that pairing is kept only by naming.
    ''' </summary>
    Public Shared IGP_Internes_Geraet_Pruefung_DEFUID As Guid = New Guid("014313a9-8967-4d7f-ae76-7d34c099a7b9")
    Public Shared IGP_Internes_Geraet_Pruefung_ASGUID As Guid = New Guid("691829af-be39-48ec-891e-44eae1551751")
    Public Shared IGP_Internes_Geraet_TicketType As Guid = New Guid("ec122d0a-6cf4-493d-af0f-b8340aba2f8c")
    Public Shared IGP_Hausgeraet As Guid = New Guid("A0A08DA3-3072-41C0-BDBC-50DD0FCA8275")
    Public Shared IGP_Hausgeraet_Pruefung_1Jaehrig_DEFUID As Guid = New Guid("698abd68-df81-465a-b97d-8647db9c0982")
    Public Shared IGP_Hausgeraet_Pruefung_3Jaehrig_DEFUID As Guid = New Guid("c8f846b4-c091-451b-ab2a-b3b5d75b2e85")
    Public Shared IGP_Hausgeraet_Pruefung_5Jaehrig_DEFUID As Guid = New Guid("8055aacb-dba9-4c26-aa0d-9370057bfe4f")
    Public Shared IGP_Hausgeraet_Pruefung_1Jaehrig_ASGUID As Guid = New Guid("66bb275b-a580-4e00-bda9-0bef2abca4b3")
    Public Shared IGP_Hausgeraet_Pruefung_3Jaehrig_ASGUID As Guid = New Guid("c6a5ea8b-9824-4b42-b9b7-b4d31259f39d")
    Public Shared IGP_Hausgeraet_Pruefung_5Jaehrig_ASGUID As Guid = New Guid("90cf752c-6c06-4f04-80c7-3c740bc303e7")
    Public Shared IGP_PIDX_ASSIGN_TYPE_Standort As Guid = New Guid("7a76cb2f-e6cc-4dcb-aa76-24c8f21749df")


    'Modul Geräte
    Public Shared MGD_AppSpaceUid As Guid = New Guid("48BE4713-527C-4924-A637-961963C43295")
    ''' <summary>
    ''' The same applies to the MTDefUID and MTDefAssignUID fields below. Each interval-and-group
    ''' combination has its own literal, so adding a variant means adding a new field rather than
    ''' deriving one.
    ''' </summary>
    Public Shared MGD_Geraet_TUV As Guid = New Guid("6ECCF16A-9D24-42CA-BFF1-9711B118DBF2")
    Public Shared MGD_Geraet_EL As Guid = New Guid("c93566ac-130d-48d7-87a9-8155d1f81d00")
    Public Shared MGD_Geraet_MECH As Guid = New Guid("727221AD-ED1A-49A5-A0E1-D3DE02F4ADEF")
    Public Shared MGD_Geraet_Uebersicht As Guid = New Guid("2F8EBE05-6983-4A61-BD5F-9461D9D16791")
    Public Shared MGD_Geraet_TypeGroup As Guid = New Guid("3ECE3F87-AC4E-404E-9FFB-55953EB0A526")
    Public Shared MGD_MTDefUID_WartungMPBV_1_Jaehrig As Guid = New Guid("88AF32FF-645C-4841-98A2-80B5E52176DD")
    Public Shared MGD_MTDefUID_WartungMPBV_2_Jaehrig As Guid = New Guid("0DE33C22-3B84-4B65-A1F6-9E7D9F48712F")
    Public Shared MGD_MTDefUID_WartungMPBV_3_Jaehrig As Guid = New Guid("25C3429F-7421-4FE1-B47F-802EF4480FD2")
    Public Shared MGD_MTDefAssignUID_WartungMPBV_1_Jaehrig_TUV As Guid = New Guid("8DD0268D-A15F-4057-AC6D-9A5285BD7B29")
    Public Shared MGD_MTDefAssignUID_WartungMPBV_2_Jaehrig_TUV As Guid = New Guid("A9CF03F5-919C-469C-B807-60F6C60BDAD0")
    Public Shared MGD_MTDefAssignUID_WartungMPBV_3_Jaehrig_TUV As Guid = New Guid("C915E0D2-29F1-4F7A-A23A-3464B0B128B0")
    Public Shared MGD_MTDefAssignUID_WartungMPBV_1_Jaehrig_EL As Guid = New Guid("79E395B7-F87A-4234-BE32-0A0DA458C72D")
    Public Shared MGD_MTDefAssignUID_WartungMPBV_2_Jaehrig_EL As Guid = New Guid("DAEF03B8-009A-4B16-B89F-F81BB0499432")
    Public Shared MGD_MTDefAssignUID_WartungMPBV_3_Jaehrig_EL As Guid = New Guid("0F9C352B-0B6A-4D78-BF23-D6FF34C33EFA")
    Public Shared MGD_PIDX_ASSIGN_TYPE_Standort As Guid = New Guid("B7C825A2-19CC-4140-98AD-F9706326CD2E")

    'Modul Wartung & Inspektion
    Public Shared ReadOnly WI_UDA_MonthMTGeneration As Guid = New Guid("94C5073E-79C1-4F88-AA15-5F0A5F339F4A")
    Public Shared WI_MA_RANGE_NONE As Guid = New Guid("00000000-0000-0000-0000-000000009999")
    Public Shared WI_MTDefUID_Wartung_EVAL As Guid = New Guid("CF1C8066-7FEA-4457-A181-A6B23D867446")

    'Baumkataster
    Public Shared BKT_Baum As Guid = New Guid("edc1bcf4-1c3d-4cb5-91cc-2d522851fac9")

    'Hochwasserpass
    Public Shared HWP_Pfeiler As Guid = New Guid("F3A37B3E-D055-41C5-83C9-0BC259B08F13")

    'INV-Module
    Public Shared INV_InventarTypeUID As Guid = New Guid("506734CF-2D9B-4F49-BE3D-65DE3ED46521")
    ''' <summary>
    ''' Guid.Parse-style construction accepts both cases. The lower-case literals from here on need
    ''' no normalisation before comparison with the upper-case ones above.
    ''' </summary>
    Public Shared INV_RaumzuweisungAssignUID As Guid = New Guid("ba1843a6-66b5-42fa-b232-005b224181c7")
    'WD-Module
    Public Shared WD_WinterdienstTypeUID As Guid = New Guid("792dac13-c909-4bf7-b9f2-b799b7960699")
    Public Shared WD_WinterdienstflaecheTypeUID As Guid = New Guid("8736f96f-8b1d-4825-8f6b-33b07540c540")
    Public Shared WD_ZustaendigkeitAssignUID As Guid = New Guid("287418aa-64b9-424d-8670-4e6c930c23f1")
    Public Shared WD_WinterdienstDEF_UID As Guid = New Guid("1A64043A-293C-4163-BC50-B27E7237CC23")
    Public Shared WD_WinterdienstASG_UID As Guid = New Guid("48bec50a-a020-40d7-92a4-154dc43240be")

    'Baudokumentation
    Public Shared BAUDOK_JumpPointAssignType As Guid = New Guid("45626102-696F-4033-B132-DFB0B3777CC1")
    Public Shared BAUDOK_AppSpaceUid As Guid = New Guid("8F36517B-1A52-48F6-9FE4-5B77E3F1E057")

    Public Shared SymbolRepresentation As Guid = New Guid("A1A3B4BB-DF87-4656-9641-A6B5D04AD346")


    'RKVI
    Public Shared RKVI_Zuweisung_Mietareal As Guid = New Guid("99e8f20e-cd21-4b9f-8ed8-e22895fc32b6")
    ''' <summary>
    ''' Despite sitting under the RKVI heading, this field lacks the group's prefix. Search by value
    ''' rather than by prefix when tracing its use.
    ''' </summary>
    Public Shared AssignType_Liegenschaftszuweisung As Guid = New Guid("9812EFCA-6F6D-416F-8B3E-CE0CEEE41F6C")
    Public Shared RKVI_TypeID_Root As Guid = New Guid("97BE1AD1-26CD-4AC0-821C-E30E113D7982")
    Public Shared RKVI_TypeID_Version As Guid = New Guid("53BAD4D7-6BB9-422F-9224-EB451F4BA954")
    Public Shared RKVI_TypeID_Gruppe As Guid = New Guid("92A4CC5A-B1B5-426B-B5BD-8D3018DBAE73")
    Public Shared RKVI_TypeID_Item As Guid = New Guid("2E237EE8-2AA0-4A08-8FCF-6F68ACA2FD7A")
    Public Shared RKVI_TypeID_Merkmal As Guid = New Guid("fc42f70c-d695-4cb3-8a41-5fc0e93923fc")


    ''' <summary>
    ''' Nested groups are reached through the outer class, for example
    ''' FixedGUIDs.Begehung.Bewertungen. Its fields are writable Shared fields just like the outer
    ''' ones.
    ''' </summary>
    Public Class Begehung
        Public Shared Bewertungen As Guid = New Guid("b9375613-33e2-45d2-b208-c8423f693c75")
        Public Shared Unterweisungen As Guid = New Guid("4ef6a94d-310b-4f41-87aa-4185bb18c1d4")
    End Class

    ''' <summary>
    ''' AssignTypeUid is a String Const, not a Guid, so callers needing a Guid must parse it
    ''' themselves. Being a Const, its text is compiled into each caller. The two fields that follow
    ''' are ReadOnly Guids, fixed after type initialisation.
    ''' </summary>
    Public Class MatrixTemplateElementOptions
        ' ReSharper disable once InconsistentNaming
        Public Const AssignTypeUid As String = "05584EB4-5CAD-48B1-B357-C6109DAE8355"
        Public Shared ReadOnly ElementPosMandatory As Guid = New Guid("C4D7EE12-EB13-4311-BC7D-303CB80A9403")
        Public Shared ReadOnly ReferenceAsMGDElement As Guid = New Guid("7C1B6A8A-E458-4DCA-ABD7-3282DA3BF322")
    End Class

End Class
''' <summary>
''' WPF formats bindings with FrameworkElement.Language, which defaults to en-US regardless of
''' CultureInfo.CurrentCulture. This class changes that default for every element that does not set
''' Language itself.
''' </summary>
Public Class FrameworkElementLanguageProperty
    'https://stackoverflow.com/questions/1538234/setting-globalization-culture-info-currentculture-does-not-work-in-wpf-dynamic-l
    Public Shared Sub SetToCurrentLanguage()
        ' The metadata is read for FrameworkElement itself, the same type the override targets.
        ' Its DefaultValue is therefore the language currently applied as the baseline.
        Dim oPropMetadata As PropertyMetadata = FrameworkElement.LanguageProperty.GetMetadata(GetType(FrameworkElement))
        ' The override is applied when there is no metadata, no default, or tags that differ
        ' ignoring case. For example, with CurrentCulture de-DE the default "en-US" lowers to
        ' "en-us", which differs from "de-de", so the override runs. A repeat call under the same
        ' culture compares equal and does nothing. That matters because WPF accepts only one
        ' metadata override per type.
        If oPropMetadata Is Nothing OrElse oPropMetadata.DefaultValue Is Nothing OrElse CType(oPropMetadata.DefaultValue, XmlLanguage).IetfLanguageTag.ToLower <> CultureInfo.CurrentCulture.IetfLanguageTag.ToLower Then
            ' GetLanguage builds the XmlLanguage from the culture's IETF tag. The new default
            ' applies only to elements that do not set Language themselves, so call this before
            ' windows are created.
            FrameworkElement.LanguageProperty.OverrideMetadata(
                GetType(FrameworkElement),
                New FrameworkPropertyMetadata(XmlLanguage.GetLanguage(CultureInfo.CurrentCulture.IetfLanguageTag)))
        End If
    End Sub
End Class
