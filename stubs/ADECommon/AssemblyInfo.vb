' Stand-in for ADECommon: not the real library, only what TORRANOR's files call.
<Assembly: System.Reflection.AssemblyTitle("Stand-in for ADECommon")>
