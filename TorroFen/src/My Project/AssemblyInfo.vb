<Assembly: System.Reflection.AssemblyTitle("TorroFen")>
<Assembly: System.Reflection.AssemblyProduct("TorroFen")>
<Assembly: System.Reflection.AssemblyVersion("1.0.0.0")>
'MyHub is a module (Friend); the VB tests reach it.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Suite.Tests.VB")>
