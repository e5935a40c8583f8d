' Stand-in for the Extended WPF Toolkit (WPFToolkit.Extended, Microsoft.Windows.Controls): not the real library, only what TORRANOR's files call.
<Assembly: System.Reflection.AssemblyTitle("Stand-in for the Extended WPF Toolkit (WPFToolkit.Extended, Microsoft.Windows.Controls)")>
