' Stand-in for Expression drawing (Microsoft.Expression.Drawing): not the real library, only what TORRANOR's files call.
<Assembly: System.Reflection.AssemblyTitle("Stand-in for Expression drawing (Microsoft.Expression.Drawing)")>
<Assembly: System.Windows.Markup.XmlnsDefinition("http://schemas.microsoft.com/expression/2010/drawing", "Microsoft.Expression.Shapes")>
