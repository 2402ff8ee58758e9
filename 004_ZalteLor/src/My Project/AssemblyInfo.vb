Imports System.Reflection

<Assembly: AssemblyTitle("ZalteLor")>
<Assembly: AssemblyProduct("ZalteLor")>
<Assembly: AssemblyVersion("1.0.0.0")>
