' Stand-in for the host's business layer ISH.BLL (selectors, reports windows): not the real library, only what TORRANOR's files call.
<Assembly: System.Reflection.AssemblyTitle("Stand-in for the host's business layer ISH.BLL (selectors, reports windows)")>
