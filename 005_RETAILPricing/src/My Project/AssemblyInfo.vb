Imports System.Reflection

<Assembly: AssemblyTitle("RETAILPricing")>
<Assembly: AssemblyProduct("RETAILPricing")>
<Assembly: AssemblyVersion("1.0.0.0")>
