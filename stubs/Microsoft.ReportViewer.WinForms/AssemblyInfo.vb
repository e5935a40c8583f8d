' Stand-in for ReportViewer (Microsoft.Reporting.WinForms): not the real library, only what TORRANOR's files call.
<Assembly: System.Reflection.AssemblyTitle("Stand-in for ReportViewer (Microsoft.Reporting.WinForms)")>
