Imports System.Windows
Imports ADEIntegration.My
Imports ADEIntegration.Tools
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.Helper
Imports TORRANOR.Framework.Report
Imports TORRANOR.Module.WI.Library.Exceptions
Imports TORRANOR.Module.WI.Library.WDExports
Imports TORRANOR.Notes.ViewModel
Imports ISH.BLL
Imports ISH.Wpf.BLL
Imports ISHDelivered.Utilities.BackgroundTask

Partial Public Class MTTreeViewModel
     Inherits ViewModelBase

#Region "taskControl"
#End Region

#Region "Export Report Methodes"
#End Region
End Class
