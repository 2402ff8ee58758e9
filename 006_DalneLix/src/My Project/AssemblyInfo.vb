Imports System.Reflection

<Assembly: AssemblyTitle("DalneLix")>
<Assembly: AssemblyProduct("DalneLix")>
<Assembly: AssemblyVersion("1.0.0.0")>
