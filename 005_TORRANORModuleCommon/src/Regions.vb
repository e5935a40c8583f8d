''' <summary>
''' Region names used to address UI regions by string. Each value equals its constant's name except
''' for VerrechnungsListe, InventarListe and InventurListe, whose values are spelled with a
''' lower-case "liste". Code that matches region names should therefore use these constants rather
''' than names typed by hand. Some constants, such as AssignedElementInfoBox and AssignHistory,
''' share a name with a class in this module, but they are plain string values, not references to
''' those types.
''' </summary>
Public Class Regions
    Public Const HIDEditor As String = "HIDEditor"
    Public Const DrawingRef As String = "DrawingRef"
    Public Const CreationPanel As String = "CreationPanel"
    Public Const Documents As String = "Documents"
    Public Const ImagePresenter As String = "ImagePresenter"
    Public Const ObjectTypeLabel As String = "ObjectTypeLabel"
    Public Const ObjectList As String = "ObjectList"
	Public Const SchilderListe As String = "SchilderListe"
    Public Const TypeSelectorPanel As String = "TypeSelectorPanel"
    Public Const WI_ATListTab = "WI_ATListTab"
    Public Const WI_ATListTab_NonStatic = "WI_ATListTab_NonStatic"
    Public Const WI_PMDocTab = "WI_PMDocTab"
    Public Const AT_PosSummary = "AT_PosSummary"
    Public Const SpezEditPanel = "SpezEditPanel"
    Public Const AssignedElementInfoBox = "AssignedElementInfoBox"
    Public Const UWM_RegEdit = "UWM_RegEdit"
    Public Const UWM_RegItemsSelector = "UWM_RegItemsSelector"
    Public Const StandortSelector = "StandortSelector"
    Public Const ITDoc_StandortSelector = "ITDoc_StandortSelector"
    Public Const AssignHistory = "AssignHistory"
    Public Const DataHistory = "DataHistory"
    Public Const SelectInTree = "SelectInTree"
    Public Const QRPresenter As String = "QRPresenter"
    Public Const Hinweisschilder_Uebernahme As String = "Hinweisschilder_Uebernahme"
	Public Const Hinweisschilder As String = "Hinweisschilder"
    Public Const VerrechnungsListe = "Verrechnungsliste"
    Public Const MatrixAssign As String = "MatrixAssign"
    Public Const ALA_AlarmTextView As String = "ALA_AlarmTextView"
    Public Const PictureCarousel As String = "PictureCarousel"
    Public Const ManageTorranorImages As String = "ManageTorranorImages"
    Public Const ElementHistory As String = "ElementHistory"
    Public Const InventarListe As String = "Inventarliste"
    Public Const InventurListe As String = "Inventurliste"
End Class
