Imports System.Runtime.InteropServices

<StructLayout(LayoutKind.Sequential)>
Friend Structure RECT
    Public left As Integer
    Public top As Integer
    Public right As Integer
    Public bottom As Integer
End Structure
