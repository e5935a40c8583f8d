' Stand-in for the host program's library, namespaces used from code only (ISH.XMLStructure, ISH.PlugInLib, ISH.LogHandler, ISH.ISH2DEngine ...): not the real library, only what TORRANOR's files call.
<Assembly: System.Reflection.AssemblyTitle("Stand-in for the host program's library, namespaces used from code only (ISH.XMLStructure, ISH.PlugInLib, ISH.LogHandler, ISH.ISH2DEngine ...)")>
' The host's business layer shares the X14 date rule with the database's functions (DatabaseObjects).
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("ISH.BLL")>
