Imports System.Reflection

<Assembly: AssemblyTitle("Pricing")>
<Assembly: AssemblyProduct("Pricing")>
<Assembly: AssemblyVersion("1.0.0.0")>
