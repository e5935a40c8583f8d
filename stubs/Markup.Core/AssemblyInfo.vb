' Stand-in for Markup.Core: not the real library, only what TORRANOR's files call.
<Assembly: System.Reflection.AssemblyTitle("Stand-in for Markup.Core")>
