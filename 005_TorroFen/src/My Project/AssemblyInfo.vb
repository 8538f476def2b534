Imports System.Reflection
Imports System.Runtime.CompilerServices

<Assembly: AssemblyTitle("TorroFen")>
<Assembly: AssemblyProduct("TorroFen")>
<Assembly: AssemblyVersion("1.0.0.0")>
'MyHub is a module (Friend); the VB tests reach it.
<Assembly: InternalsVisibleTo("Suite.Tests.VB")>
