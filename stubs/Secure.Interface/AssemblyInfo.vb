' Stand-in for Secure.Interface (security provider interfaces): not the real library, only what TORRANOR's files call.
<Assembly: System.Reflection.AssemblyTitle("Stand-in for Secure.Interface (security provider interfaces)")>
