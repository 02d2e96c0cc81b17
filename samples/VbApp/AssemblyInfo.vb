Imports System.Reflection

<Assembly: AssemblyTitle("VbApp")>
<Assembly: AssemblyVersion("1.0.*")>
