Imports ISH.XMLStructure
Imports Microsoft.Practices.Prism.Events
Imports TORRANOR.Framework.Core

''' <summary>
''' View model of the IP calculator button: its command "ShowIPCalcCommand" opens the IP calculator.
''' </summary>
Public Class IPCalcButtonViewModel
    Inherits ViewModelBase

    Public Sub New(container As Unity.IUnityContainer, appSpace As ApplicationSpace, eventaggregator As IEventAggregator, ds As ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)
        RegisterCommand(Of Object)("ShowIPCalcCommand", AddressOf OnShowIPCalc)
    End Sub

    Private Sub OnShowIPCalc(param As Object)
        FDialog.CreateDialog(Of IPCalculator)("IP Calculator", m_Container).Show()
    End Sub

End Class
