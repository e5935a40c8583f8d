Imports TORRANOR.Framework.Core

''' <summary>
''' Parameter of the commands WI offers to other parts (WI_Request_Start_MT, WI_Request_Close_MT,
''' WI_Request_Abort_MT, WI_Get_LastDateProcessed): the element, the maintenance definition and the
''' dates to use instead of the calculated ones. WI_Get_LastDateProcessed answers in DateProcessed.
''' </summary>
Public Class MTCommandParameter

    Public Sub New(ByVal id As Integer, ByVal entry As PIDXEntry, ByVal definitionUID As Guid, ByVal dateLast As Date?, ByVal dateProcessed As Date?, ByVal dateRemind As Date?, ByVal dateMT As Date?, ByVal stopMT As Boolean)
        Me.Id = id
        Me.Entry = entry
        Me.DefinitionUID = definitionUID
        Me.DateLast = dateLast
        Me.DateProcessed = dateProcessed
        Me.DateRemind = dateRemind
        Me.DateMT = dateMT
        Me.StopMT = stopMT
    End Sub

    Public Property Id As Integer
    Public Property Entry As PIDXEntry
    Public Property DefinitionUID As Guid
    Public Property DateLast As Date?
    Public Property DateProcessed As Date?
    Public Property DateRemind As Date?
    Public Property DateMT As Date?
    ''' <summary>
    ''' Close without a follow-up instance: the maintenance cycle of the element ends.
    ''' </summary>
    Public Property StopMT As Boolean

End Class
