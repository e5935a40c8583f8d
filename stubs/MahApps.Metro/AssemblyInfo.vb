' Stand-in for MahApps.Metro: not the real library, only what TORRANOR's files call.
<Assembly: System.Reflection.AssemblyTitle("Stand-in for MahApps.Metro")>
