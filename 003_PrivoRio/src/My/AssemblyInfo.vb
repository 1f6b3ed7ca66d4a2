Imports System.Runtime.CompilerServices

' The client's tests (tests/PrivoRio.Tests) reach its Friend helpers such as ConfigHelper.
<Assembly: InternalsVisibleTo("PrivoRio.Tests")>
