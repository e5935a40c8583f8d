''' <summary>
''' Collects string constants, grouped by area, that name regions, so every place using a region
''' name agrees on one spelling. Most values equal their constant names, but MTList,
''' WI_GEPRUEF_List, WI_GEPRUEF_List_Static and GeraeteListe hold different strings, so search by
''' value when tracing where a region is used.
''' </summary>
Public Class Regions
    Public Const MTList = "WI_MTList"
    Public Const WI_MTListListViewContainer = "WI_MTListListViewContainer"
    Public Const WI_MGDMain = "WI_MGDMain"
    Public Const WI_MGDList = "WI_MGDList"
    Public Const WI_MGDJump = "WI_MGDJump"

    Public Const WI_GEPRUEF_List = "WI_GePruefList"
    Public Const WI_GEPRUEF_List_Static = "WI_GePruefList_Static"
    Public Const WI_GEPRUEF_Data_Static = "WI_GEPRUEF_Data_Static"

    Public Const RKVI_Main = "RKVI_Main"
    Public Const RKVI_Version = "RKVI_Version"
    Public Const RKVI_Merkmal = "RKVI_Merkmal"
    Public Const RKVI_Item = "RKVI_Item"
    Public Const RKVI_Gruppe = "RKVI_Gruppe"

    Public Const GeraeteListe = "Geraeteliste"

    Public Const IGP_GeraetePruefung = "IGP_GeraetePruefung"
    Public Const IGP_GeraetAusscheiden = "IGP_GeraetAusscheiden"
    Public Const IGP_GeraeteFreigabe = "IGP_GeraeteFreigabe"
End Class
