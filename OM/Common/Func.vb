Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Common

    ''' <summary>
    ''' Shared helpers of the library (the one Func module: the plug-in and client helpers live here too).
    ''' LogData writes the log file that the Information screen's "View Log" reads:
    ''' %AppData%\PRODUCT_FOLDER_NAME\ProductName.log.
    ''' </summary>
    Public Module Func

        Private ReadOnly _logLock As New Object()

#Region "Log"

        <Extension()>
        Public Sub LogData(ex As Exception)
            LogData("", ex)
        End Sub

        Public Sub LogData(message As String, Optional ex As Exception = Nothing)
            Try
                Dim text As String = Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & message
                If ex IsNot Nothing Then text = (text & " " & ex.ToString()).Trim()
                Dim file As String = GetLogFilePath()
                SyncLock _logLock
                    Directory.CreateDirectory(Path.GetDirectoryName(file))
                    IO.File.AppendAllText(file, text & Environment.NewLine)
                End SyncLock
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' The log of this program: %AppData%\PRODUCT_FOLDER_NAME\(product name).log, the product name read as
        ''' My.Application.Info.ProductName reads it (the program's AssemblyProduct, else empty), as Information opens it.
        ''' </summary>
        Public Function GetLogFilePath() As String
            Dim productName As String = ""
            Dim asm As Reflection.Assembly = Reflection.Assembly.GetEntryAssembly()
            If asm IsNot Nothing Then
                Dim attrs As Object() = asm.GetCustomAttributes(GetType(Reflection.AssemblyProductAttribute), False)
                If attrs.Length > 0 Then productName = CType(attrs(0), Reflection.AssemblyProductAttribute).Product
            End If
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
                                Modcommon.PRODUCT_FOLDER_NAME, productName & ".log")
        End Function

        Public Sub AppendFile(ex As Exception)
            LogData(ex)
        End Sub

#End Region

#Region "Text"

        <Extension()>
        Public Function HttpHtmlEncode(text As String) As String
            If text Is Nothing Then Return String.Empty
            Return WebUtility.HtmlEncode(text)
        End Function

        Public Function HttpHtmlDecode(text As String) As String
            If text Is Nothing Then Return String.Empty
            Return WebUtility.HtmlDecode(text)
        End Function

        ''' <summary>A new 32-character id of letters and digits (a GUID without dashes).</summary>
        Public Function GetUniqueAlphaNumericID() As String
            Return Guid.NewGuid().ToString("N")
        End Function

        ''' <summary>Escapes quotes and backslashes so the text can stand in a JavaScript string.</summary>
        Public Function EscapeSingleQuotes(text As String) As String
            If text Is Nothing Then Return String.Empty
            Return text.Replace("\", "\\").Replace("'", "\'").Replace("""", "\""")
        End Function

        Public Function EscapeSingleQuotesOnly(text As String) As String
            If text Is Nothing Then Return String.Empty
            Return text.Replace("'", "\'")
        End Function

        Public Function DecodeEscapeSingleQuotes(text As String) As String
            If text Is Nothing Then Return String.Empty
            Return text.Replace("\'", "'")
        End Function

        ''' <summary>Writes an apostrophe as %27 so a file URI can stand inside a quoted attribute.</summary>
        Public Function ConvertApostrophe(text As String) As String
            If text Is Nothing Then Return String.Empty
            Return text.Replace("'", "%27")
        End Function

        ''' <summary>Escapes the characters of a path or URL that break an HTML attribute or a link.</summary>
        Public Function ConvertCharacterToHTML(text As String) As String
            If text Is Nothing Then Return String.Empty
            Return text.Replace("%", "%25").Replace("#", "%23").Replace("'", "%27").Replace("""", "%22").Replace(" ", "%20")
        End Function

        ''' <summary>Turns a file:/// URI (as the chat HTML holds it) back into a local or UNC path.</summary>
        Public Function ConvertFileUriToLocalPath(fileUri As String) As String
            Try
                If String.IsNullOrEmpty(fileUri) Then Return String.Empty
                Dim value As String = fileUri.Trim()
                If value.StartsWith("file:", StringComparison.OrdinalIgnoreCase) Then
                    Return New Uri(value).LocalPath
                End If
                Return Uri.UnescapeDataString(value)
            Catch ex As Exception
                LogData(ex)
                Return fileUri
            End Try
        End Function

        Public Function Base64String(value As String) As String
            Return OMCommon.Func.Base64String(value)
        End Function

        Public Function StringToBytes(text As String) As Byte()
            Return OMCommon.Func.StringToBytes(text)
        End Function

        Public Function BytesToString(bytes As Byte()) As String
            Return OMCommon.Func.BytesToString(bytes)
        End Function

        ''' <summary>Turns the markdown of an AI reply into HTML: code blocks, inline code, bold, italic, headings, lists, links.</summary>
        Public Function FormatMarkdown(text As String) As String
            If String.IsNullOrEmpty(text) Then Return String.Empty
            Dim html As String = WebUtility.HtmlEncode(text.Replace(vbCrLf, vbLf))
            html = Regex.Replace(html, "```[a-zA-Z0-9]*\n([\s\S]*?)```", "<pre><code>$1</code></pre>")
            html = Regex.Replace(html, "`([^`\n]+)`", "<code>$1</code>")
            html = Regex.Replace(html, "^###\s+(.+)$", "<h3>$1</h3>", RegexOptions.Multiline)
            html = Regex.Replace(html, "^##\s+(.+)$", "<h2>$1</h2>", RegexOptions.Multiline)
            html = Regex.Replace(html, "^#\s+(.+)$", "<h1>$1</h1>", RegexOptions.Multiline)
            html = Regex.Replace(html, "\*\*(.+?)\*\*", "<b>$1</b>")
            html = Regex.Replace(html, "(?<![\*\w])\*(?!\s)(.+?)(?<!\s)\*(?![\*\w])", "<i>$1</i>")
            html = Regex.Replace(html, "^\s*[-\*]\s+(.+)$", "<li>$1</li>", RegexOptions.Multiline)
            html = Regex.Replace(html, "\[([^\]]+)\]\((https?://[^\)\s]+)\)", "<a href='$2'>$1</a>")
            ' Line breaks outside <pre> blocks.
            Dim parts As String() = Regex.Split(html, "(<pre>[\s\S]*?</pre>)")
            For i As Integer = 0 To parts.Length - 1
                If Not parts(i).StartsWith("<pre>") Then parts(i) = parts(i).Replace(vbLf, "<br>")
            Next
            Return String.Join("", parts)
        End Function

#End Region

#Region "Chat page pieces"

        ''' <summary>
        ''' An AI reply made ready for the send box: surrounding quotes and code fences taken off, the bold and heading
        ''' marks of markdown removed, blank ends trimmed.
        ''' </summary>
        Public Function GetAIResponseReplace(text As String) As String
            If String.IsNullOrEmpty(text) Then Return String.Empty
            Dim s As String = text.Trim()
            s = Regex.Replace(s, "^```[a-zA-Z0-9]*\s*|\s*```$", "")
            If s.Length >= 2 AndAlso s.StartsWith("""") AndAlso s.EndsWith("""") Then s = s.Substring(1, s.Length - 2)
            s = Regex.Replace(s, "\*\*(.+?)\*\*", "$1")
            s = Regex.Replace(s, "^#{1,6}\s+", "", RegexOptions.Multiline)
            Return s.Trim()
        End Function

        ''' <summary>The style of the "switch tab" button (GetMoveTabHtml).</summary>
        Public Function GetMoveTabCSS() As String
            Return ".move-tab{display:inline-block;width:22px;height:22px;cursor:pointer;border-radius:3px;vertical-align:middle;background-repeat:no-repeat;background-position:center;}.move-tab:hover{background-color:rgba(128,128,128,0.2);}"
        End Function

        ''' <summary>The mark between the two dates of a "days:(from-to)" search: "-", or " ~ " where dates are written with "-".</summary>
        Public Function GetDateSeparator() As String
            Return If(Globalization.CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator = "-", " ~ ", "-")
        End Function

#End Region

#Region "Conversions"

        Public Function CStrToBoolean(value As Object) As Boolean
            If value Is Nothing OrElse IsDBNull(value) Then Return False
            Dim s As String = CStr(value).Trim().ToLower()
            Return s = "1" OrElse s = "true" OrElse s = "yes" OrElse s = "y"
        End Function

        ''' <summary>"1" for True, "0" for False: the bit the chat pages and settings store.</summary>
        Public Function CBit(value As Object) As String
            Return If(CBoolean(value), "1", "0")
        End Function

        Public Function CBitToBoolean(value As Object) As Boolean
            Return CStrToBoolean(value)
        End Function

        Public Function CBoolean(value As Object) As Boolean
            If value Is Nothing OrElse IsDBNull(value) Then Return False
            If TypeOf value Is Boolean Then Return CBool(value)
            If TypeOf value Is String Then Return CStrToBoolean(value)
            Try
                Return CBool(value)
            Catch
                Return False
            End Try
        End Function

        ''' <summary>A size in bytes as people read it: 512 bytes, 1.5 KB, 2.25 MB, 1 GB.</summary>
        Public Function HRSize(size As Double) As String
            Dim units As String() = {"bytes", "KB", "MB", "GB", "TB"}
            Dim i As Integer = 0
            While size >= 1024 AndAlso i < units.Length - 1
                size /= 1024
                i += 1
            End While
            Return String.Format("{0} {1}", Math.Round(size, 2), units(i))
        End Function

        ''' <summary>The local offset from UTC in minutes, sent in the "tz" attribute.</summary>
        Public Function GetCurrentOffset() As String
            Return CStr(CInt(TimeZone.CurrentTimeZone.GetUtcOffset(Now).TotalMinutes))
        End Function

#End Region

#Region "Files"

        Public Sub DeleteFile(path As String)
            Try
                If Not String.IsNullOrEmpty(path) AndAlso IO.File.Exists(path) Then IO.File.Delete(path)
            Catch ex As Exception
                LogData(path, ex)
            End Try
        End Sub

        Public Sub CreateDir(path As String)
            Try
                If Not String.IsNullOrEmpty(path) AndAlso Not Directory.Exists(path) Then Directory.CreateDirectory(path)
            Catch ex As Exception
                LogData(path, ex)
            End Try
        End Sub

        Public Sub DeleteDir(path As String)
            Try
                If Not String.IsNullOrEmpty(path) AndAlso Directory.Exists(path) Then Directory.Delete(path, True)
            Catch ex As Exception
                LogData(path, ex)
            End Try
        End Sub

        ''' <summary>
        ''' The name of a received file without the "(n)" a copy got, so "a (2).txt" and "a.txt" compare equal;
        ''' with index, the name that copy number index gets.
        ''' </summary>
        Public Function GetTrimFileName(fileName As String, Optional index As Integer = 0) As String
            If String.IsNullOrEmpty(fileName) Then Return String.Empty
            Dim name As String = Path.GetFileNameWithoutExtension(fileName)
            Dim ext As String = Path.GetExtension(fileName)
            name = Regex.Replace(name, "\s*\(\d+\)$", "")
            If index > 0 Then Return String.Format("{0} ({1}){2}", name, index, ext)
            Return name & ext
        End Function

        ''' <summary>The "(n)" copy mark at the end of a file name, or an empty string.</summary>
        Public Function GetPostAppendOfTrimFileName(fileName As String) As String
            If String.IsNullOrEmpty(fileName) Then Return String.Empty
            Dim m As Match = Regex.Match(Path.GetFileNameWithoutExtension(fileName), "\s*\(\d+\)$")
            Return If(m.Success, m.Value, String.Empty)
        End Function

        Public Function IsDirectoryWritable(dirPath As String, Optional throwIfFails As Boolean = False) As Boolean
            Try
                Dim probe As String = Path.Combine(dirPath, Path.GetRandomFileName())
                Using fs As FileStream = IO.File.Create(probe, 1, FileOptions.DeleteOnClose)
                End Using
                Return True
            Catch
                If throwIfFails Then Throw
                Return False
            End Try
        End Function

        ''' <summary>A path as a file:/// URI the chat pages can load.</summary>
        Public Function ToAbsolutePath(filePath As String) As String
            If String.IsNullOrEmpty(filePath) Then Return String.Empty
            Try
                Return New Uri(filePath).AbsoluteUri
            Catch
                Return filePath
            End Try
        End Function

        ''' <summary>The "switch tab" button of a chat page; the page's window.external.MoveToNextTab handles the click.</summary>
        Public Function GetMoveTabHtml(bgImage As String, title As String) As String
            Return String.Format("<div class='move-tab' title='{0}' style=""background-image:url('{1}');"" onclick='window.external.MoveToNextTab();'></div>",
                                 HttpHtmlEncode(title), bgImage)
        End Function

#End Region

#Region "Crypto"

        ''' <summary>TripleDES (key = MD5 of the pass phrase, ECB) and Base64: the form saved passwords and plug-in ids take.</summary>
        Public Function Encrypt(text As String, key As String) As String
            Try
                Using des As New TripleDESCryptoServiceProvider()
                    des.Key = GetKey(key)
                    des.Mode = CipherMode.ECB
                    Dim data As Byte() = Encoding.UTF8.GetBytes(If(text, ""))
                    Return Convert.ToBase64String(des.CreateEncryptor().TransformFinalBlock(data, 0, data.Length))
                End Using
            Catch ex As Exception
                LogData(ex)
                Return String.Empty
            End Try
        End Function

        Public Function Decrypt(text As String, key As String) As String
            Try
                Using des As New TripleDESCryptoServiceProvider()
                    des.Key = GetKey(key)
                    des.Mode = CipherMode.ECB
                    Dim data As Byte() = Convert.FromBase64String(text)
                    Return Encoding.UTF8.GetString(des.CreateDecryptor().TransformFinalBlock(data, 0, data.Length))
                End Using
            Catch ex As Exception
                LogData(ex)
                Return String.Empty
            End Try
        End Function

        Private Function GetKey(key As String) As Byte()
            Using md5 As New MD5CryptoServiceProvider()
                Dim hash As Byte() = md5.ComputeHash(Encoding.UTF8.GetBytes(If(key, "")))
                Dim result(23) As Byte
                Array.Copy(hash, 0, result, 0, 16)
                Array.Copy(hash, 0, result, 16, 8)
                Return result
            End Using
        End Function

        ''' <summary>The SHA-1 of the three parts, hex: the key a file transfer is known by.</summary>
        Public Function BuildHash(ParamArray parts As Object()) As String
            Using sha As New SHA1CryptoServiceProvider()
                Dim joined As String = String.Join("", parts.Select(Function(p) If(p Is Nothing, "", p.ToString())))
                Return BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(joined))).Replace("-", "").ToLower()
            End Using
        End Function

#End Region

#Region "Plug-in chats"

        ''' <summary>The group-chat key of a plug-in's chat: the plug-in name in lower case, plus "_id" for one item.</summary>
        Public Function GetPluginGroupChatKey(pluginName As String, Optional id As String = "") As String
            Dim key As String = pluginName.ToLower()
            If Not String.IsNullOrEmpty(id) Then key &= "_" & id
            Return key
        End Function

        Public Function GetKeyFromPluginGroupChatKey(pluginName As String, key As String) As String
            Dim prefix As String = GetPluginGroupChatKey(pluginName) & "_"
            If key IsNot Nothing AndAlso key.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then Return key.Substring(prefix.Length)
            Return String.Empty
        End Function

        Public Function IsOboChat(key As String) As Boolean
            If String.IsNullOrEmpty(key) Then Return False
            ' Only Obo's own chat: an AI assistant's chat ("obo_<id>") is not it.
            Return key.Equals(GetPluginGroupChatKey("Obo"), StringComparison.OrdinalIgnoreCase)
        End Function

        Public Sub FlushMemory()
            Try
                GC.Collect()
                GC.WaitForPendingFinalizers()
            Catch ex As Exception
                LogData(ex)
            End Try
        End Sub

        Public Function HaveMultiScreen() As Boolean
            Return Screen.AllScreens.Length > 1
        End Function

#End Region

#Region "Plug-in pages"

        ''' <summary>A leave / schedule day in words: Today, Tomorrow, Yesterday, else "Mon, Mar 4, 2024" ("Mar 4" when light and this year).</summary>
        Public Function ConvertExpandDisplayLeaveDate(dt As Date, Optional isLightDisplay As Boolean = False) As String
            Select Case DateDiff(DateInterval.Day, Now.Date, dt.Date)
                Case 0 : Return "Today"
                Case 1 : Return "Tomorrow"
                Case -1 : Return "Yesterday"
            End Select
            If isLightDisplay AndAlso dt.Year = Now.Year Then Return dt.ToString("MMM d")
            Return dt.ToString("ddd, MMM d, yyyy")
        End Function

        ''' <summary>The custom scroll bar theme of the plug-in pages: a dark bar on light pages, a light one on dark pages.</summary>
        Public Function GetCustomScrollbarTheme() As String
            Return If(Template.IS_DARK_THEME, "minimal", "minimal-dark")
        End Function

        ''' <summary>The custom scroll bar's styles.</summary>
        Public Function GetCustomScrollbarMinCSS() As String
            Return ReadScript("jquery.mCustomScrollbar.css")
        End Function

        ''' <summary>The custom scroll bar plug-in, with jQuery in front when the page has none.</summary>
        Public Function GetCustomScrollbarJS(Optional includeJQuery As Boolean = False) As String
            Dim js As String = ReadScript("jquery.mCustomScrollbar.concat.min.js")
            If includeJQuery Then js = ReadScript("jquery.min.js") & vbCrLf & js
            Return js
        End Function

        Private Function ReadScript(fileName As String) As String
            Using stream = GetType(Func).Assembly.GetManifestResourceStream(fileName), reader As New StreamReader(stream)
                Return reader.ReadToEnd()
            End Using
        End Function

#End Region

        ''' <summary>True when the text (with firstLetterOnly: its first letter) is Arabic or Hebrew.</summary>
        Public Function IsRTL(content As String, Optional firstLetterOnly As Boolean = False) As Boolean
            If String.IsNullOrEmpty(content) Then Return False
            Return OMCommon.Func.IsRTL(If(firstLetterOnly, content.Substring(0, 1), content))
        End Function

    End Module

End Namespace
