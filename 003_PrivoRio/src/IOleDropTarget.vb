' Declares a COM drag-and-drop target for use from .NET. Its four methods receive enter, over,
' leave and drop notifications, each returning a raw HRESULT through PreserveSig. pdwEffect is
' passed ByRef so the effect can be written back.
Imports System.Runtime.InteropServices

''' <summary>
''' InterfaceIsIUnknown makes declaration order the vtable order, so the members must not be
''' reordered.
''' </summary>
<ComImport(), Guid("00000122-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface IOleDropTarget
    <PreserveSig()>
    Function OleDragEnter(
      ByVal pDataObj As IntPtr,
      <MarshalAs(UnmanagedType.U4)>
      ByVal grfKeyState As Integer,
      <MarshalAs(UnmanagedType.U8)>
      ByVal pt As Long,
      ByRef pdwEffect As Integer) As Integer

    <PreserveSig()>
    Function OleDragOver(
      <MarshalAs(UnmanagedType.U4)>
      ByVal grfKeyState As Integer,
      <MarshalAs(UnmanagedType.U8)>
      ByVal pt As Long,
      ByRef pdwEffect As Integer) As Integer

    <PreserveSig()>
    Function OleDragLeave() As Integer

    <PreserveSig()>
    Function OleDrop(
      ByVal pDataObj As IntPtr,
      <MarshalAs(UnmanagedType.U4)>
      ByVal grfKeyState As Integer,
      <MarshalAs(UnmanagedType.U8)>
      ByVal pt As Long,
      ByRef pdwEffect As Integer) As Integer
End Interface
