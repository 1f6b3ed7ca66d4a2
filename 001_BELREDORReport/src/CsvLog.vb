Imports System.IO
Imports System.Reflection
Imports LINQtoCSV

''' <summary>
''' Reads a downloaded month log (yyyyMM.csv): one message a line, columns in the CsvColumn order
''' of CsvLogDetails, commas, line breaks and quotes inside a value escaped (StringHelper.NotesReplaceData).
''' </summary>
Public Class CsvLog

    ''' <summary>
    ''' Rows whose date lies from sDate to eDate (whole days), in file order. SortNumber is the
    ''' line's place in the file, SortMonth the file's month. Nothing when the file is missing.
    ''' </summary>
    Public Shared Function ReadLog(ByVal logPath As String, ByVal sDate As DateTime, ByVal eDate As DateTime) As List(Of CsvLogDetails)
        Try
            If Not File.Exists(logPath) Then Return Nothing
            Dim columns As New Dictionary(Of Integer, MemberInfo)
            For Each m As MemberInfo In GetType(CsvLogDetails).GetMembers(BindingFlags.Public Or BindingFlags.Instance)
                Dim col As CsvColumnAttribute = m.GetCustomAttributes(GetType(CsvColumnAttribute), False).Cast(Of CsvColumnAttribute).FirstOrDefault()
                If col IsNot Nothing Then columns(col.FieldIndex) = m
            Next
            Dim sortMonth As String = Path.GetFileNameWithoutExtension(logPath)
            Dim results As New List(Of CsvLogDetails)
            Dim lineNo As Long = 0
            For Each line As String In File.ReadLines(logPath)
                lineNo += 1
                Dim arr() As String = line.Split(","c)
                If Not IsDate(arr(0)) Then Continue For
                Dim created As Date = CDate(arr(0)).Date
                If created < sDate.Date OrElse created > eDate.Date Then Continue For
                Dim details As New CsvLogDetails With {.SortNumber = lineNo, .SortMonth = sortMonth, .CreatedDateOnly = created}
                For i As Integer = 0 To arr.Length - 1
                    Dim m As MemberInfo = Nothing
                    If Not columns.TryGetValue(i + 1, m) Then Continue For
                    Dim value As String = StringHelper.NotesReplaceData(arr(i))
                    If TypeOf m Is PropertyInfo Then
                        DirectCast(m, PropertyInfo).SetValue(details, value, Nothing)
                    Else
                        DirectCast(m, FieldInfo).SetValue(details, value)
                    End If
                Next
                results.Add(details)
            Next
            Return results
        Catch ex As Exception
            OM.Common.Func.LogData("ReadLog", ex)
        End Try
        Return Nothing
    End Function

End Class
