Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports ComTypes = System.Runtime.InteropServices.ComTypes

Namespace DragDrop

    ''' <summary>
    ''' Reads files dragged or pasted from a mail program, which come as a file-group descriptor
    ''' (the names) plus one "FileContents" stream per file. GetData("FileGroupDescriptor") or
    ''' "FileGroupDescriptorW" gives the names, GetData("FileContents") the contents, index by
    ''' index; other formats pass through.
    ''' </summary>
    Public Class OutlookDataObject

        Private ReadOnly _data As IDataObject

        Public Sub New(data As IDataObject)
            _data = data
        End Sub

        Public Function GetData(format As String) As Object
            Select Case format
                Case "FileGroupDescriptor"
                    Return ReadDescriptor(TryCast(_data.GetData("FileGroupDescriptor"), Stream), False)
                Case "FileGroupDescriptorW"
                    Return ReadDescriptor(TryCast(_data.GetData("FileGroupDescriptorW"), Stream), True)
                Case "FileContents"
                    Dim names = TryCast(GetData(If(_data.GetDataPresent("FileGroupDescriptorW"), "FileGroupDescriptorW", "FileGroupDescriptor")), String())
                    Dim count = If(names Is Nothing, 0, names.Length)
                    Dim contents(count - 1) As MemoryStream
                    For i As Integer = 0 To count - 1
                        contents(i) = GetFileContents(i)
                    Next
                    Return contents
            End Select
            Return _data.GetData(format)
        End Function

        ''' <summary>FILEGROUPDESCRIPTOR: a count, then one FILEDESCRIPTOR (72 bytes, then the 260-character name) per file.</summary>
        Private Shared Function ReadDescriptor(stream As Stream, isUnicode As Boolean) As String()
            If stream Is Nothing Then Return New String() {}
            Dim reader As New BinaryReader(stream)
            Dim count = reader.ReadInt32()
            Dim charSize = If(isUnicode, 2, 1)
            Dim names(count - 1) As String
            For i As Integer = 0 To count - 1
                reader.ReadBytes(72)
                Dim raw = reader.ReadBytes(260 * charSize)
                Dim name = If(isUnicode, Encoding.Unicode.GetString(raw), Encoding.Default.GetString(raw))
                Dim nul = name.IndexOf(ChrW(0))
                names(i) = If(nul >= 0, name.Substring(0, nul), name)
            Next
            Return names
        End Function

        ''' <summary>The contents of file index: asked for through the OLE data object with that index.</summary>
        Private Function GetFileContents(index As Integer) As MemoryStream
            Dim comData = TryCast(If(TypeOf _data Is DataObject, GetInnerComObject(DirectCast(_data, DataObject)), _data), ComTypes.IDataObject)
            If comData Is Nothing Then
                ' Without OLE only the first file's contents are offered.
                Return If(index = 0, TryCast(_data.GetData("FileContents"), MemoryStream), Nothing)
            End If
            Dim fmt As New ComTypes.FORMATETC With {
                .cfFormat = CShort(DataFormats.GetFormat("FileContents").Id),
                .dwAspect = ComTypes.DVASPECT.DVASPECT_CONTENT,
                .lindex = index,
                .tymed = ComTypes.TYMED.TYMED_ISTREAM Or ComTypes.TYMED.TYMED_HGLOBAL}
            Dim medium As ComTypes.STGMEDIUM
            comData.GetData(fmt, medium)
            Try
                Select Case medium.tymed
                    Case ComTypes.TYMED.TYMED_ISTREAM
                        Dim iStream = DirectCast(Marshal.GetObjectForIUnknown(medium.unionmember), ComTypes.IStream)
                        Dim stat As ComTypes.STATSTG
                        iStream.Stat(stat, 0)
                        Dim buffer(CInt(stat.cbSize) - 1) As Byte
                        iStream.Read(buffer, buffer.Length, IntPtr.Zero)
                        Return New MemoryStream(buffer)
                    Case ComTypes.TYMED.TYMED_HGLOBAL
                        Dim size = CInt(GlobalSize(medium.unionmember))
                        Dim buffer(size - 1) As Byte
                        Marshal.Copy(GlobalLock(medium.unionmember), buffer, 0, size)
                        GlobalUnlock(medium.unionmember)
                        Return New MemoryStream(buffer)
                End Select
            Finally
                ReleaseStgMedium(medium)
            End Try
            Return Nothing
        End Function

        Private Shared Function GetInnerComObject(data As DataObject) As Object
            Dim field = GetType(DataObject).GetField("innerData", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            Dim inner = field?.GetValue(data)
            Dim comField = inner?.GetType().GetField("innerData", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            Return If(comField?.GetValue(inner), inner)
        End Function

        <DllImport("kernel32.dll")>
        Private Shared Function GlobalLock(hMem As IntPtr) As IntPtr
        End Function

        <DllImport("kernel32.dll")>
        Private Shared Function GlobalUnlock(hMem As IntPtr) As Boolean
        End Function

        <DllImport("kernel32.dll")>
        Private Shared Function GlobalSize(hMem As IntPtr) As IntPtr
        End Function

        <DllImport("ole32.dll")>
        Private Shared Sub ReleaseStgMedium(ByRef pmedium As ComTypes.STGMEDIUM)
        End Sub

    End Class

End Namespace
