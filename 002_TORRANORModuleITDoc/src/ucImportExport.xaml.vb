' Code-behind for an import/export control that passes Art through to an ImportExportViewModel
' held in DataContext.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Effects
Imports System.ComponentModel
Imports TORRANOR.Framework.Core.ModuleLayers.ITDoc.DBLayerITDoc

Public Class ucImportExport


    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' With any other DataContext, setting is ignored and reading returns ImportType's default
    ''' value, because the getter falls through without Return.
    ''' </summary>
    Public Property Art As ImportType
        Set(value As ImportType)
            If TypeOf Me.DataContext Is ImportExportViewModel Then
                CType(Me.DataContext, ImportExportViewModel).Art = value
            End If
        End Set
        Get
            If TypeOf Me.DataContext Is ImportExportViewModel Then
                Return CType(Me.DataContext, ImportExportViewModel).Art
            End If
        End Get
    End Property

End Class
