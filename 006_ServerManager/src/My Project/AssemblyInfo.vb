Imports System.Reflection
Imports System.Runtime.InteropServices

<Assembly: AssemblyTitle("PrivoRio - Server Manager")>
<Assembly: AssemblyProduct("PrivoRio Server Manager")>
<Assembly: AssemblyCompany("PrivoRio")>
<Assembly: ComVisible(False)>
<Assembly: AssemblyVersion("1.0.0.0")>
<Assembly: AssemblyFileVersion("1.0.0.0")>
' The tests (tests/ServerManager.Tests) fill in the dialogs' Friend controls.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("ServerManager.Tests")>
