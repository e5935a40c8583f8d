' Stand-in for the WPF Toolkit (WPFToolkit, Microsoft.Windows.Controls): not the real library, only what TORRANOR's files call.
<Assembly: System.Reflection.AssemblyTitle("Stand-in for the WPF Toolkit (WPFToolkit, Microsoft.Windows.Controls)")>
<Assembly: System.Windows.Markup.XmlnsDefinition("http://schemas.microsoft.com/wpf/2008/toolkit", "Microsoft.Windows.Controls")>
