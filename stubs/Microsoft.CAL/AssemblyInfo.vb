' Stand-in for Microsoft.CAL (IP calculator): not the real library, only what TORRANOR's files call.
<Assembly: System.Reflection.AssemblyTitle("Stand-in for Microsoft.CAL (IP calculator)")>
