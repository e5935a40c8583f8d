' Stand-in for Prism 4 (Microsoft.Practices.Prism): events, commands, regions, modularity and the Unity bootstrapper: not the real library, only what TORRANOR's files call.
<Assembly: System.Reflection.AssemblyTitle("Stand-in for Prism 4 (Microsoft.Practices.Prism): events, commands, regions, modularity and the Unity bootstrapper")>
' Views name the regions namespace through Prism's XML namespace.
<Assembly: System.Windows.Markup.XmlnsDefinition("http://www.codeplex.com/CompositeWPF", "Microsoft.Practices.Prism.Regions")>
