' Stand-in for the host's WPF control library ISH.Wpf.Controls: not the real library, only what TORRANOR's files call.
<Assembly: System.Reflection.AssemblyTitle("Stand-in for the host's WPF control library ISH.Wpf.Controls")>
