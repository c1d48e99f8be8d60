Imports System.Reflection

<Assembly: AssemblyTitle("TestApp")>
<Assembly: AssemblyVersion("1.0.0.0")>
