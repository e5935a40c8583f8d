' Collects fixed values for this module layer: three GUIDs for choice kinds, two sets of
' field-name strings, short creator codes with ready-made quoted lists, and the display values for
' protection classes and applied-part classes. None of it holds state beyond these shared values.
' The only methods are the array and list helpers, which read or repeat the values. Most values
' are Shared fields or properties rather than Const, so they can be reassigned at run time, and
' every later reader sees the change.
Imports System.Windows

Namespace ModuleLayers.WI

    Public Class ChoiceTypes
        ''' <summary>
        ''' Each GUID is built from its literal once, when the class is first used; the public
        ''' setters let any code replace it for the whole process.
        ''' </summary>
        Public Shared Property Choice As Guid = New Guid("2B38D2C4-333B-4F56-A728-EDDB4CEA6FF1")
        Public Shared Property Charge As Guid = New Guid("65B9A76C-3180-41A7-B1E0-5677420F518D")
        Public Shared Property Manual As Guid = New Guid("7CB72D91-FDDF-4FA2-BF3A-121F702EE8C1")
    End Class

#Region "Prüfergebnis Typen"
    ''' <summary>
    ''' Field-name strings whose values equal their own member names; i is the instance member a VB
    ''' Structure must declare and carries no data.
    ''' </summary>
    Public Structure GeEPruefFields
        Private i As Integer
        Public Shared ID As String = "ID"
        Public Shared HID As String = "HID"
        Public Shared PRUEF_DAT As String = "PRUEF_DAT"
        Public Shared COMMENT As String = "COMMENT"
        Public Shared PRUEFER As String = "PRUEFER"
        Public Shared PRUEFER_DVERNR As String = "PRUEFER_DVERNR"
        Public Shared PRUEFER_TEXT As String = "PRUEFER_TEXT"
        Public Shared PRUEF_GERAET As String = "PRUEF_GERAET"
        Public Shared PRUEF_ART As String = "PRUEF_ART"
        Public Shared PRUEF_GRUND As String = "PRUEF_GRUND"
        Public Shared CHECK_GEHAEUSE As String = "CHECK_GEHAEUSE"
        Public Shared CHECK_KABELLEITUNGEN As String = "CHECK_KABELLEITUNGEN"
        Public Shared CHECK_STECKER As String = "CHECK_STECKER"
        Public Shared CHECK_DREHKNOPF As String = "CHECK_DREHKNOPF"
        Public Shared CHECK_SCHALTER As String = "CHECK_SCHALTER"
        Public Shared CHECK_SICHERUNGSWERTE_OK As String = "CHECK_SICHERUNGSWERTE_OK"
        Public Shared CHECK_ZUBEHOERTEILE As String = "CHECK_ZUBEHOERTEILE"
        Public Shared CHECK_BEDIENUNGSANLEITUNG As String = "CHECK_BEDIENUNGSANLEITUNG"
        Public Shared CHECK_TECHUNTERLAGEN As String = "CHECK_TECHUNTERLAGEN"
        Public Shared CHECK_FUNKTION As String = "CHECK_FUNKTION"
        Public Shared CHECK_AUFSCHRIFT As String = "CHECK_AUFSCHRIFT"
        Public Shared CHECK_KONFORM_ERKL As String = "CHECK_KONFORM_ERKL"
        Public Shared CHECK_CE_ZEICHEN As String = "CHECK_CE_ZEICHEN"
        Public Shared CHECK_PRUEFBERICHT As String = "CHECK_PRUEFBERICHT"
        Public Shared CHECK_SONST As String = "CHECK_SONST"
        Public Shared CHECK_SONST_TEXT As String = "CHECK_SONST_TEXT"

        Public Shared ZUSTAND_IN_ORDNUNG As String = "ZUSTAND_IN_ORDNUNG"
        Public Shared TEXT_MAENGEL As String = "TEXT_MAENGEL"
        Public Shared TEXT_TAETIGKEIT As String = "TEXT_TAETIGKEIT"

        Public Shared CHECK_RPE As String = "CHECK_RPE"
        Public Shared CHECK_RISO As String = "CHECK_RISO"
        Public Shared CHECK_IGE As String = "CHECK_IGE"
        Public Shared CHECK_IAE As String = "CHECK_IAE"
        Public Shared VAL_RPE As String = "VAL_RPE"
        Public Shared VAL_RISO As String = "VAL_RISO"
        Public Shared VAL_IGE As String = "VAL_IGE"
        Public Shared VAL_IAE As String = "VAL_IAE"
        Public Shared CHECK_KONTROLLLEUCHTEN As String = "CHECK_KONTROLLLEUCHTEN"
    End Structure

    ''' <summary>
    ''' Same pattern for a second field set: each value is its member name.
    ''' </summary>
    Public Structure GeEldatFields
        Private i As Integer
        Public Shared PIDX_UID As String = "PIDX_UID"
        Public Shared EL_HERSTELLER As String = "EL_HERSTELLER"
        Public Shared EL_LIEFERANT As String = "EL_LIEFERANT"
        Public Shared EL_TYPE As String = "EL_TYPE"
        Public Shared EL_FABNR As String = "EL_FABNR"
        Public Shared EL_INVNR As String = "EL_INVNR"
        Public Shared KZ_CE As String = "KZ_CE"
        Public Shared KZ_CE_NUMMER As String = "KZ_CE_NUMMER"
        Public Shared KZ_TUV As String = "KZ_TUV"
        Public Shared KZ_OVE As String = "KZ_OVE"
        Public Shared KZ_VDE As String = "KZ_VDE"
        Public Shared KZ_GS As String = "KZ_GS"
        Public Shared KZ_KON_RL93_42_EWG As String = "KZ_KON_RL93_42_EWG"
        Public Shared KZ_SONST As String = "KZ_SONST"
        Public Shared KZ_SONST_TEXT As String = "KZ_SONST_TEXT"
        Public Shared SK_WERT As String = "SK_WERT"
        Public Shared SK_SCHUTZART As String = "SK_SCHUTZART"
        Public Shared SK_ANWENDUNGSTEIL As String = "SK_ANWENDUNGSTEIL"
        Public Shared EL_SPG As String = "EL_SPG"
        Public Shared EL_STROM As String = "EL_STROM"
        Public Shared EL_FREQUENZ As String = "EL_FREQUENZ"
        Public Shared EL_LEISTUNG_W As String = "EL_LEISTUNG_W"
        Public Shared EL_LEISTUNG_VA As String = "EL_LEISTUNG_VA"


        Public Shared EX_SCHUTZ As String = "EX_SCHUTZ"
        Public Shared EX_GRUPPE As String = "EX_GRUPPE"
        Public Shared EX_KATEGORIE As String = "EX_KATEGORIE"
        Public Shared EX_ZUENDSCHUTZ As String = "EX_ZUENDSCHUTZ"
        Public Shared EX_TEMPKLASSE As String = "EX_TEMPKLASSE"
    End Structure
#End Region

#Region "MTN"
    Public Structure MTInstanceCreatorTypes
        ''' <summary>
        ''' Unlike the other structures, these codes are Const, so they are fixed at compile time
        ''' and cannot be reassigned.
        ''' </summary>
        Public Const Manual As String = "MAN"
        Public Const Grouped As String = "GRP"
        Public Const Reference As String = "REF"
        Public Const UserDefinedAction As String = "MTUDA"

        ''' <summary>
        ''' Returns the three non-grouped codes in single quotes and comma-separated; for example,
        ''' "IN (" &amp; SingleIn() &amp; ")" gives IN ('MAN','REF','MTUDA'). The text is a literal,
        ''' so it does not follow edits to the Consts above.
        ''' </summary>
        Public Shared Function SingleIn() As String
            Return "'MAN','REF','MTUDA'"
        End Function

        ''' <summary>
        ''' The grouped counterpart: a one-item quoted list holding 'GRP'.
        ''' </summary>
        Public Shared Function GroupedIn() As String
            Return "'GRP'"
        End Function

    End Structure
#End Region


#Region "EK Konstanten"
    Public Structure Schutzklassen
        Private i As Integer
        Public Shared SKI As String = "SK I"
        Public Shared SKII As String = "SK II"
        Public Shared SKIII As String = "SK III"
        Public Shared InterneStromversorgung As String = "Interne Stromversorgung"

        ''' <summary>
        ''' Builds a new array on each call from the current field values, in the fixed order SK I,
        ''' SK II, SK III, internal supply.
        ''' </summary>
        Public Shared Function ToArray() As String()
            Return {SKI, SKII, SKIII, InterneStromversorgung}
        End Function

        ''' <summary>
        ''' The same four values after an empty string, so every index shifts by one: SK II sits at
        ''' 2 here but at 1 in ToArray.
        ''' </summary>
        Public Shared Function ToArrayFirstEmpty() As String()
            Return {"", SKI, SKII, SKIII, InterneStromversorgung}
        End Function
    End Structure

    Public Structure SchutzklassenAnwendungsteil
        Private i As Integer
        Public Shared B As String = "B"
        Public Shared BF As String = "BF"
        Public Shared CF As String = "CF"
        Public Shared B_BF As String = "B/BF"
        Public Shared B_CF As String = "B/CF"
        Public Shared BF_CF As String = "BF/CF"

        ''' <summary>
        ''' Six values: the three single classes, then the three slash-joined pairs, each pair in B,
        ''' BF, CF order.
        ''' </summary>
        Public Shared Function ToArray() As String()
            Return {B, BF, CF, B_BF, B_CF, BF_CF}
        End Function

        ''' <summary>
        ''' An empty string first, then the same six values, giving seven entries, so indexes are
        ''' one higher than in ToArray.
        ''' </summary>
        Public Shared Function ToArrayFirstEmpty() As String()
            Return {"", B, BF, CF, B_BF, B_CF, BF_CF}
        End Function
    End Structure
#End Region

End Namespace
