' Stand-in for the host's ISHObjectLibrary: not the real library, only what TORRANOR's files call.
<Assembly: System.Reflection.AssemblyTitle("Stand-in for the host's ISHObjectLibrary")>
