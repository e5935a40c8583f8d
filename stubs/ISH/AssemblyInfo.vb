' Stand-in for the host program's library, namespaces used from code only (ISH.XMLStructure, ISH.PlugInLib, ISH.LogHandler, ISH.ISH2DEngine ...): not the real library, only what TORRANOR's files call.
<Assembly: System.Reflection.AssemblyTitle("Stand-in for the host program's library, namespaces used from code only (ISH.XMLStructure, ISH.PlugInLib, ISH.LogHandler, ISH.ISH2DEngine ...)")>
