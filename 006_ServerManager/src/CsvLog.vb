Imports LINQtoCSV
Imports OM.FileReader

Public Class CsvLog
    Private Shared ReadOnly _lock As New Object
    ''' <summary>
    ''' Gathers log entries whose date falls between sDate and eDate inclusive, compared by day
    ''' only. It reads one file per calendar month and appends the results month by month. It
    ''' returns Nothing only if something outside the per-month reads throws.
    ''' </summary>
    Public Shared Function ReadLog(ByVal logPath As String, ByVal sDate As DateTime, ByVal eDate As DateTime) As List(Of CsvLogDetails)
        Try
            Dim fResult As New List(Of CsvLogDetails)
            Dim tmp As DateTime = sDate
            ' DateDiff counts month boundaries, so the loop runs once per calendar month from
            ' sDate's month through eDate's month. For example, eDate two months after sDate gives
            ' three passes. If eDate is earlier than sDate, the count is negative and an empty
            ' list is returned.
            Do While DateDiff(DateInterval.Month, tmp, eDate) >= 0
                ' .Date strips the time, so an entry at any hour on eDate's day still matches.
                Dim tmpResult As List(Of CsvLogDetails) = ReadLog(logPath, tmp.ToString("yyyyMM"), sDate.Date, eDate.Date)
                ' A month with no file yields Nothing and is skipped.
                If tmpResult IsNot Nothing Then fResult.AddRange(tmpResult)
                tmp = tmp.AddMonths(1)
            Loop
            Return fResult
        Catch ex As Exception
            Func.AppendFile("ReadLog", ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads one month file named like 202401.csv in the order ReverseLineReader yields its lines.
    ''' It keeps each line whose first field is a date within the range and maps its fields by
    ''' position into a CsvLogDetails.
    ''' </summary>
    Private Shared Function ReadLog(ByVal logPath As String, ByVal monthYear As String, ByVal sDate As DateTime, ByVal eDate As DateTime) As List(Of CsvLogDetails)
        Dim results As New List(Of CsvLogDetails)
        Try
            Dim DecryptUntil As DateTime = Now.ToUniversalTime

            logPath = IO.Path.Combine(logPath, String.Format("{0}.csv", monthYear))

            If Not IO.File.Exists(logPath) Then
                ' Nothing here, rather than an empty list, tells the caller the file is absent.
                Return Nothing
            End If
            Dim entries As Generic.IEnumerator(Of String) = (New ReverseLineReader(logPath)).GetEnumerator
            Dim arr() As String
            Dim arrCount As Int16
            Do While entries.MoveNext
                Try
                    ' A plain split with no quote handling. Commas inside text are stored as the
                    ' >C> token, so they do not break the columns; ReadReplaceData restores them.
                    arr = entries.Current.Split(",")

                    ' Lines whose first field is not a date, such as blank or damaged lines, are
                    ' skipped. The bounds come in with the time already removed, so only the day
                    ' is compared.
                    If IsDate(arr(0)) AndAlso CType(arr(0), Date).Date >= sDate AndAlso CType(arr(0), Date).Date <= eDate Then
                        ' The field count decides how many optional columns are filled, so older
                        ' lines with fewer columns still load and the missing properties keep
                        ' their defaults. Indexes 0 to 5 are read without a check: a line with
                        ' fewer than six fields throws, is logged in the inner Catch, and is
                        ' skipped.
                        arrCount = CType(arr.Length, Int16)
                        Dim details As New CsvLogDetails
                        With details
                            .CreatedTime = arr(0)
                            .UserID = arr(1)
                            .Type = arr(2)
                            ' Free-text columns go through ReadReplaceData to undo the escape
                            ' tokens; IDs and flags are copied raw.
                            .DisplayName = ReadReplaceData(arr(3))
                            .MessageID = arr(4)
                            .Message = ReadReplaceData(arr(5))

                            ' Each nested check guards the next index. With 10 fields, for
                            ' example, filling stops after IsFile, which is arr(9).
                            If arrCount > 6 Then
                                .IsUnread = arr(6)

                                If arrCount > 7 Then
                                    .GroupChatKey = arr(7)

                                    If arrCount > 8 Then
                                        .IsGroupChat = arr(8)
                                        If arrCount > 9 Then
                                            .IsFile = arr(9)

                                            If arrCount > 10 Then
                                                .IsCustomMessage = arr(10)

                                                If arrCount > 11 Then
                                                    .MailType = arr(11)

                                                    If arrCount > 12 Then
                                                        .MailSubject = ReadReplaceData(arr(12))

                                                        If arrCount > 13 Then
                                                            .FilesAttached = ReadReplaceData(arr(13))

                                                            If arrCount > 14 Then
                                                                .PluginID = ReadReplaceData(arr(14))

                                                                If arrCount > 15 Then
                                                                    .FromServerKey = arr(15)

                                                                    If arrCount > 16 Then
                                                                        .IsEdit = arr(16)

                                                                        If arrCount > 17 Then
                                                                            .IsDelete = arr(17)

                                                                            If arrCount > 18 Then
                                                                                .IsSecure = arr(18)

                                                                                ' Index 19 is never read: the check jumps from more
                                                                                ' than 18 to more than 20. A line with exactly 20
                                                                                ' fields therefore stops after IsSecure. This
                                                                                ' matches the FieldIndex attributes, which skip 22.
                                                                                If arrCount > 20 Then
                                                                                    .IsApiNotify = ReadReplaceData(arr(20))

                                                                                    If arrCount > 21 Then
                                                                                        .ApiColor = ReadReplaceData(arr(21))

                                                                                        If arrCount > 22 Then
                                                                                            .IsApiAlert = ReadReplaceData(arr(22))

                                                                                            If arrCount > 23 Then
                                                                                                .IsDelivered = ReadReplaceData(arr(23))

                                                                                                If arrCount > 24 Then
                                                                                                    .IsGroupChatSubject = ReadReplaceData(arr(24))

                                                                                                    If arrCount > 25 Then
                                                                                                        .MailToUsers = ReadReplaceData(arr(25))

                                                                                                        If arrCount > 26 Then
                                                                                                            .MailCCUsers = ReadReplaceData(arr(26))

                                                                                                            If arrCount > 27 Then
                                                                                                                .IsRightsideNotify = ReadReplaceData(arr(27))

                                                                                                                If arrCount > 28 Then
                                                                                                                    .IsVoiceCall = ReadReplaceData(arr(28))

                                                                                                                    If arrCount > 29 Then
                                                                                                                        .IsPluginFile = ReadReplaceData(arr(29))

                                                                                                                        If arrCount > 30 Then
                                                                                                                            .ReplyMessageID = ReadReplaceData(arr(30))
                                                                                                                        End If
                                                                                                                    End If
                                                                                                                End If
                                                                                                            End If
                                                                                                        End If
                                                                                                    End If
                                                                                                End If
                                                                                            End If
                                                                                        End If
                                                                                    End If
                                                                                End If
                                                                            End If
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End With
                        ' Only lines inside the date range are collected.
                        results.Add(details)
                    End If
                Catch ex1 As Exception
                    ' A bad line is logged and the loop continues, so one malformed line does not
                    ' lose the rest of the month.
                    Func.AppendFile("ReadLog2-While", ex1)
                End Try
            Loop

            ' Reversing restores the opposite of the reader's order. Lists of zero or one item
            ' need no change.
            If results.Count > 1 Then results.Reverse()

        Catch ex As Exception
            ' On an outer failure, the lines parsed so far are still returned.
            Func.AppendFile("ReadLog2", ex)
        End Try
        Return results
    End Function

    Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
        target = value
        Return value
    End Function

    Private Shared Function GetInputFileDescription() As Object
        Return New CsvFileDescription With {.SeparatorChar = ",", .EnforceCsvColumnAttribute = True, .QuoteAllFields = True, .FirstLineHasColumnNames = False}
    End Function

    ''' <summary>
    ''' Undoes the writer's escapes: &gt;C&gt; becomes a comma, &gt;CRLF&gt; becomes a line break,
    ''' raw double quotes are removed, and &gt;DOQS&gt; becomes a literal quote. Quotes must be
    ''' stripped before &gt;DOQS&gt; is restored, or the restored quotes would be stripped too. For
    ''' example, "a&gt;C&gt;b&gt;DOQS&gt;x&gt;DOQS&gt;" becomes a,b"x". Nothing yields an empty
    ''' string.
    ''' </summary>
    Private Shared Function ReadReplaceData(ByVal msg As String) As String
        If msg Is Nothing Then
            Return ""
        Else
            Return msg.Replace(">C>", ",").Replace(">CRLF>", vbCrLf).Replace("""", "").Replace(">DOQS>", """")
        End If
    End Function
End Class

''' <summary>
''' One log line with every value kept as a string. FieldIndex is 1-based, one above the array index
''' ReadLog uses; Message, for example, is arr(5) with FieldIndex 6. ReadLog fills the members by
''' hand and does not consult these attributes.
''' </summary>
Public Class CsvLogDetails
    <CsvColumnAttribute(FieldIndex:=1, CanBeNull:=True)>
    Public Property CreatedTime As String = String.Empty

    <CsvColumnAttribute(FieldIndex:=2, CanBeNull:=True)>
    Public Property UserID As String = String.Empty

    <CsvColumnAttribute(FieldIndex:=3, CanBeNull:=True)>
    Public Property Type As String = String.Empty

    <CsvColumnAttribute(FieldIndex:=4, CanBeNull:=True)>
    Public Property DisplayName As String = String.Empty

    <CsvColumnAttribute(FieldIndex:=5, CanBeNull:=True)>
    Public Property MessageID As String = String.Empty

    <CsvColumnAttribute(FieldIndex:=6, CanBeNull:=True)>
    Public Property Message As String = String.Empty

    <CsvColumnAttribute(FieldIndex:=7, CanBeNull:=True)>
    Public Property IsUnread As String = String.Empty

    <CsvColumnAttribute(FieldIndex:=8, CanBeNull:=True)>
    Public Property GroupChatKey As String = String.Empty

    <CsvColumnAttribute(FieldIndex:=9, CanBeNull:=True)>
    Public Property IsGroupChat As String = String.Empty

    <CsvColumnAttribute(FieldIndex:=10, CanBeNull:=True)>
    Public Property IsFile As String = String.Empty

    <CsvColumnAttribute(FieldIndex:=11, CanBeNull:=True)>
    Public Property IsCustomMessage As String = String.Empty

    <CsvColumnAttribute(FieldIndex:=12, CanBeNull:=True)>
    Public Property MailType As String = String.Empty

    <CsvColumnAttribute(FieldIndex:=13, CanBeNull:=True)>
    Public Property MailSubject As String = String.Empty

    ''' <summary>
    ''' This has no initializer, unlike its neighbours, so it stays Nothing when a line has fewer
    ''' than 14 fields; PluginID below behaves the same way.
    ''' </summary>
    <CsvColumnAttribute(FieldIndex:=14, CanBeNull:=True)>
    Public Property FilesAttached As String

    <CsvColumnAttribute(FieldIndex:=15, CanBeNull:=True)>
    Public Property PluginID As String

    <CsvColumnAttribute(FieldIndex:=16, CanBeNull:=True)>
    Public FromServerKey As String = String.Empty

    <CsvColumnAttribute(FieldIndex:=17, CanBeNull:=True)>
    Public Property IsEdit As String = String.Empty

    <CsvColumnAttribute(FieldIndex:=18, CanBeNull:=True)>
    Public Property IsDelete As String = String.Empty

    <CsvColumnAttribute(FieldIndex:=19, CanBeNull:=True)>
    Public Property IsSecure As String = String.Empty

    <CsvColumnAttribute(FieldIndex:=20, CanBeNull:=True)>
    Public Property IsApiNotify As String = String.Empty

    <CsvColumnAttribute(FieldIndex:=21, CanBeNull:=True)>
    Public Property ApiColor As String = String.Empty

    ''' <summary>
    ''' The jump from 21 to 23 leaves column 22 unmapped, matching the arr(19) that ReadLog skips.
    ''' </summary>
    <CsvColumnAttribute(FieldIndex:=23, CanBeNull:=True)>
    Public Property IsApiAlert As String = String.Empty

    <CsvColumnAttribute(FieldIndex:=24, CanBeNull:=True)>
    Public Property IsDelivered As String = String.Empty

    <CsvColumnAttribute(FieldIndex:=25, CanBeNull:=True)>
    Public Property IsGroupChatSubject As String = String.Empty

    <CsvColumnAttribute(FieldIndex:=26, CanBeNull:=True)>
    Public Property MailToUsers As String = String.Empty

    <CsvColumnAttribute(FieldIndex:=27, CanBeNull:=True)>
    Public Property MailCCUsers As String = String.Empty

    <CsvColumnAttribute(FieldIndex:=28, CanBeNull:=True)>
    Public IsRightsideNotify As String = String.Empty

    <CsvColumnAttribute(FieldIndex:=29, CanBeNull:=True)>
    Public IsVoiceCall As String = String.Empty

    <CsvColumnAttribute(FieldIndex:=30, CanBeNull:=True)>
    Public IsPluginFile As String = String.Empty

    <CsvColumnAttribute(FieldIndex:=31, CanBeNull:=True)>
    Public ReplyMessageID As String = String.Empty
End Class

''' <summary>
''' Short string codes. Const values are compiled into the code that uses them, so changing one
''' means rebuilding those callers.
''' </summary>
Public Class CsvLogMessageType
    Public Const Send As String = "S"
    Public Const Receive As String = "R"
    Public Const Announcement As String = "A"
End Class
