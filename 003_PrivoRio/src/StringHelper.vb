' Converts chat message text between three forms: the stored plain form, HTML shown in a browser
' control, and the JSON reply structure sent with messages. The save path (ReplaceMessageForSave,
' FullReplaceMessage) strips pre, reply, emoji and anchor markup and decodes entities. The display
' and send paths re-encode angle brackets. ReplaceToPRE wraps text in a pre element, applies
' WhatsApp-style markers and keeps the unformatted text in a data-md attribute (EncodeDataMd),
' which GetFirstPreTagDataMd reads back through DecodeDataMd. Search-box text with tokens such as
' from:, is:, days: and #room is parsed into AdvancedSearchAttributes. Many methods catch
' exceptions, log them through LogData and return either their input or Nothing.
Imports System.Text.RegularExpressions
Imports mshtml
Imports System.Text
Imports OM.OMDB.DTO
Imports OM.Common
Imports OM.Packet.util
Imports Newtonsoft.Json
Imports System.Globalization

Public Class StringHelper
    ''' <summary>
    ''' Multiline makes ^ match at every line start, so a statement on any line counts. A line may
    ''' start with spaces or '&gt;' quote marks and a label of up to 40 characters ending in a
    ''' colon. For example, "Query: SELECT id FROM t" matches through the select alternative, which
    ''' allows 1 to 300 characters between select and from. The desc/describe alternative must end
    ''' its line after one name. LooksLikeQuery uses this so asterisks and underscores in SQL are
    ''' not turned into markdown.
    ''' </summary>
    Private Shared ReadOnly QueryStartRegex As New Regex("^[\s>]*(?:[^\r\n:]{0,40}:[ \t]*)?(?:select\s[\s\S]{1,300}?\sfrom\s|insert\s+into\s|update\s+\S+\s+set\s|delete\s+from\s|(?:create|alter|drop|truncate)\s+(?:table|view|index|database|schema|procedure|function|trigger)\s|with\s+\S+\s+as\s*\(|(?:exec|execute)\s+\w|show\s+(?:tables|databases|columns|create)\b|(?:desc|describe)\s+[\w.`\[\]]+[ \t;\r]*$|explain\s+(?:select|analyze|extended|plan)\b)", RegexOptions.IgnoreCase Or RegexOptions.Multiline)

    Public Shared Function ReplaceMessage(msg As String) As String
        Try
            msg = msg.Replace(vbNullChar, "").Replace("\u0000", "")
            ' The cap runs before the tab-space expansion, so the output never holds more than 10
            ' consecutive tab-space pairs.
            msg = Regex.Replace(msg, "\t{11,}", New String(vbTab, 10))
            ReplaceMessage = msg.Replace(vbTab, vbTab + " ")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Tabs become spaces and bare LF characters are removed, so a CRLF pair leaves its CR behind.
    ''' Returns Nothing after logging when msg is Nothing.
    ''' </summary>
    Public Shared Function ReplaceVBTab(msg As String) As String
        Try
            ReplaceVBTab = msg.Replace(vbTab, " ").Replace(vbLf, "")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Inserts no br tags: line breaks survive because the cleaned text is placed inside a pre
    ''' element. The text is not HTML-encoded, so any markup in content stays live. Returns Nothing
    ''' on failure.
    ''' </summary>
    Public Shared Function ReplaceNewlineToBR(content As String) As String
        Try
            content = StringHelper.ReplaceMessage(content)
            ReplaceNewlineToBR = String.Format("<pre>{0}</pre>", content)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds the display pre element in four steps: clean the text, decide its direction, apply
    ''' markdown, and record the original text when markdown changed it. A caller passing
    ''' isRTLLanguage True skips detection; otherwise IsRTL decides from the cleaned content. format
    ''' is inserted unescaped as the style attribute value.
    ''' </summary>
    Public Shared Function ReplaceToPRE(content As String, Optional format As String = "", Optional isRTLLanguage As Boolean = False) As String
        content = StringHelper.ReplaceMessage(content)
        If Not isRTLLanguage Then
            isRTLLanguage = IsRTL(content, False)
        End If
        Dim displayContent As String = FormatWhatsAppMarkdown(content)

        Dim mdAttr As String = String.Empty
        ' The attribute is added only when FormatWhatsAppMarkdown changed something, so plain
        ' messages carry no data-md. Its value is the cleaned pre-markdown text, which
        ' GetFirstPreTagDataMd can later recover.
        If displayContent <> content Then
            mdAttr = " data-md=""" & EncodeDataMd(content) & """"
        End If
        ' Placeholders: {0} is the formatted text, {1} the style, {2} the right-to-left attributes
        ' and {3} the data-md attribute. For example, "hi" with an empty format and no RTL gives
        ' "<pre style=''  >hi</pre>".
        Return String.Format("<pre style='{1}' {2}{3}>{0}</pre>", displayContent, format, IIf(isRTLLanguage, "dir='rtl' lang='ar'", ""), mdAttr)
    End Function

    Public Shared Function ReplaceLF(content As String) As String
        Return content.Replace(vbLf, "")
    End Function

    ''' <summary>
    ''' String.Replace makes a single left-to-right pass, so this does not collapse repeatedly. Six
    ''' CRLFs, for example, become two (from the first four) followed by the remaining two, which is
    ''' four in all.
    ''' </summary>
    Public Shared Function ReplaceVBCRVBCRLF(content As String) As String
        content = content.Replace(vbCrLf & vbCr, vbCrLf)
        Return content.Replace(vbCrLf & vbCrLf & vbCrLf & vbCrLf, vbCrLf + vbCrLf)
    End Function

    Public Shared Function ReplaceVBCRLF(content As String) As String
        Return content.Replace(vbCrLf, "")
    End Function

    Public Shared Function ReplaceRegisteredSign(content As String) As String
        ' Any text starting "&reg" is affected, so it shows literally instead of as an entity.
        Return content.Replace("&reg", "&amp;reg")
    End Function

    ''' <summary>
    ''' Turns copied table HTML with upper-case TD/TR tags into tab-separated rows. Source line
    ''' breaks are dropped first, so only row ends produce CRLF. The longer
    ''' "&lt;/TD&gt;&lt;/TR&gt;&lt;/tbody&gt;" sequence is removed before "&lt;/TD&gt;&lt;/TR&gt;"
    ''' is replaced; in the other order the last row would get a trailing CRLF. Cell ends become
    ''' tabs, and each row's last cell ends with CRLF rather than a tab. RegexHelper.RemoveHTMLTag
    ''' then removes the remaining tags. All matching is case-sensitive.
    ''' </summary>
    Public Shared Function ReplaceCopyTableTag(content As String) As String
        content = content.Replace(vbCrLf, "") '' Remove new line
        content = content.Replace("</TD></TR></tbody>", "").Replace("</TD></TR>", vbCrLf).Replace("</TD>", vbTab)
        Return RegexHelper.RemoveHTMLTag(content, True)
    End Function

    ''' <summary>
    ''' Lower-case counterpart of ReplaceCopyTableTag with the same replacement order, except that
    ''' existing line breaks are kept.
    ''' </summary>
    Public Shared Function ReplaceTableTag(content As String) As String
        content = content.Replace("</td></tr></tbody>", "").Replace("</td></tr>", vbCrLf).Replace("</td>", vbTab)
        Return RegexHelper.RemoveHTMLTag(content, True)
    End Function

    ''' <summary>
    ''' Used on the display path: "&amp;curren" is escaped so it shows as typed instead of being
    ''' read as the currency entity.
    ''' </summary>
    Public Shared Function ReplaceCurrencySign(content As String) As String
        Return content.Replace("&curren", "&amp;curren")
    End Function

    ''' <summary>
    ''' Used on the save path. It doubles the ampersand instead of entity-encoding it, so
    ''' "&amp;curren" becomes "&amp;&amp;curren".
    ''' </summary>
    Public Shared Function ReplaceAmpCurrency(content As String) As String
        Return content.Replace("&curren", "&&curren")
    End Function

    ''' <summary>
    ''' Collapses the double-encoded "&amp;amp;amp;", which ReplaceAMP produces, straight to a
    ''' single "&amp;".
    ''' </summary>
    Public Shared Function ReplaceAmpSymbol(content As String) As String
        Return content.Replace("&amp;amp;", "&")
    End Function

    Public Shared Function ReplaceAMP(content As String) As String
        ' Existing entities are encoded again so they display as typed. For example, "&amp;"
        ' becomes "&amp;amp;" and renders as "&amp;".
        Return content.Replace("&amp;", "&amp;amp;").Replace("&nbsp;", "&amp;nbsp;")
    End Function

    ''' <summary>
    ''' Matches only the exact forms "&lt;br&gt;" and "&lt;BR&gt;"; "&lt;br/&gt;" and "&lt;Br&gt;"
    ''' are left alone. A non-breaking space entity becomes an ordinary space.
    ''' </summary>
    Public Shared Function ReplaceBRToNewline(content As String) As String
        Return content.Replace("<br>", vbCrLf).Replace("<BR>", vbCrLf).Replace("&nbsp;", " ")
    End Function

    ''' <summary>
    ''' Same as ReplaceBRToNewline, and then "&amp;amp;" is decoded once, last. For example,
    ''' "&amp;amp;amp;" becomes "&amp;amp;", not "&amp;".
    ''' </summary>
    Public Shared Function ReplaceBRamp(content As String) As String
        Return content.Replace("<br>", vbCrLf).Replace("<BR>", vbCrLf).Replace("&nbsp;", " ").Replace("&amp;", "&")
    End Function

    Public Shared Function ReplaceApostrapheChar(content As String) As String
        ' "&#39;" is decoded before the broken fragments. "&&quot;" becomes two apostrophes.
        Return content.Replace("&#39;", "'").Replace("&&#3", "'").Replace("&&#0", "'").Replace("&'", "'").Replace("&&quot;", "''")
    End Function

    ''' <summary>
    ''' Decodes "&amp;gt;". The save paths call this and ReplaceLTamp only after reply and pre
    ''' markup have been removed.
    ''' </summary>
    Public Shared Function ReplaceGTamp(content As String) As String
        Return content.Replace("&gt;", ">")
    End Function

    Public Shared Function ReplaceLTamp(content As String) As String
        Return content.Replace("&lt;", "<")
    End Function

    ''' <summary>
    ''' Encodes "&gt;" so that typed text cannot form tags. The display, send and JSON paths pair it
    ''' with ReplaceAmpLT.
    ''' </summary>
    Public Shared Function ReplaceAmpGT(content As String) As String
        Return content.Replace(">", "&gt;")
    End Function

    Public Shared Function ReplaceAmpLT(content As String) As String
        Return content.Replace("<", "&lt;")
    End Function

    ''' <summary>
    ''' Removes opening pre tags with any attributes, and closing pre tags, in any letter case; the
    ''' text between them is kept.
    ''' </summary>
    Public Shared Function ReplacePREToEmpty(content As String) As String
        Return Regex.Replace(content, "<pre[^<>]*>|<\/pre>", String.Empty, RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Swaps each img that has a title for ":title:" text and returns the resulting inner HTML.
    ''' Images without a title stay as they are. A Nothing element gives an empty string, and an
    ''' exception gives Nothing after logging.
    ''' </summary>
    Public Shared Function ReplaceEmojiImgToSymbol(htm As HtmlElement) As String
        Try
            If htm Is Nothing Then
                Return ""
            End If
            For Each item As HtmlElement In htm.GetElementsByTagName("img")
                Dim title As String = item.GetAttribute("title")
                If Not String.IsNullOrEmpty(title) Then
                    htm.InnerHtml = htm.OuterHtml.Replace(item.OuterHtml, ":" & title & ":")
                End If
            Next
            Return htm.InnerHtml
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' An IMG tag is converted only when its title attribute comes before a class containing
    ''' icon-emoji; other images are untouched. For example, &lt;img title="smile"
    ''' class="icon-emoji"&gt; becomes ":smile:". Because "." does not cross line breaks, the whole
    ''' tag must be on one line. Nothing input is treated as empty, and the result is always
    ''' trimmed.
    ''' </summary>
    Public Shared Function ReplaceHtmlEmojiToSymbol(msg As String) As String
        Try
            If msg Is Nothing Then
                msg = String.Empty
            End If
            Dim regex As Regex = New Regex("<IMG.*?title=[\'""](?<TITLE>[^\'""]+)[\'""].*?class=""?icon-emoji[^>]*>", RegexOptions.IgnoreCase)
            If regex.Matches(msg).Count > 0 Then
                msg = regex.Replace(msg, ":${TITLE}:")
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return msg.Trim()
    End Function

    ''' <summary>
    ''' Passes the text to the page script function getemojiunicode in frmMain.WBrowser and returns
    ''' what it gives back. The original text is returned when no document is loaded, when the
    ''' script returns null or an empty string, or when the call throws.
    ''' </summary>
    Public Shared Function ReplaceEmojiCodeToUniCode(htm As String) As String
        Dim oHtm As String = htm
        Try
            If frmMain.WBrowser.Document IsNot Nothing Then
                htm = CStr(frmMain.WBrowser.Document.InvokeScript("getemojiunicode", New String() {htm}))
                If String.IsNullOrEmpty(htm) Then
                    htm = oHtm
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return htm
    End Function

    ''' <summary>
    ''' The first alternative removes a div whose class is reply, together with one run of newline
    ''' or tab characters and the rest of the following line up to its last "&lt;/div&gt;". Because
    ''' "." does not cross line breaks, a reply spread over more lines is only partly removed. The
    ''' second alternative removes an empty sep divider div and the line breaks before it. The
    ''' bracketed sets are character classes, so "|" inside them is a literal character.
    ''' </summary>
    Public Shared Function ReplaceReplyMessageToEmpty(content As String) As String
        Return Regex.Replace(content, "<div\s*.*?class=""?reply""?\s*[^>]*>.*[\n|\r|\r\n|\t]*.*</div>|[\n|\r|\r\n|\t]*?<div\s*class=""?sep""?\s*[^>]*></div>", String.Empty, RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Prepares displayed HTML for storage. When a step throws, the error is logged and the text as
    ''' processed up to that step is returned; Nothing input gives Nothing.
    ''' </summary>
    Public Shared Function ReplaceMessageForSave(content As String) As String
        Try
            ' The case-insensitive check only decides whether to run RemoveHighlightSpanTag, which
            ' then removes every lower-case span tag, not only highlight spans.
            If content.ToLower.Contains("id=""highlight_span") = True Then
                content = RemoveHighlightSpanTag(content)
            End If
            ' The LF-to-CRLF normalization must come first, because the next line matches only a
            ' CRLF-prefixed emotion div.
            content = ReplaceVblfToVbcrlf(content)
            ' Drops the CRLF before an emotion div and renames the tag to DsIV, so later steps
            ' that look for DIV do not treat it as one.
            content = content.Replace(vbCrLf & "<DIV class=emotion>", "<DsIV class=emotion>")
            content = ReplaceHtmlEmojiToSymbol(content)
            content = ReplacePREToEmpty(content)
            content = ReplaceReplyMessageToEmpty(content)
            ' Entities are decoded only after the pre and reply markup has been removed. Otherwise
            ' an encoded "&lt;div class=reply&gt;" typed by a user would become real markup and be
            ' removed as a reply block.
            content = ReplaceBRamp(content)
            content = ReplaceGTamp(content)
            content = ReplaceLTamp(content)
            content = ReplaceAmpCurrency(content)
            content = Pathing.RemoveAnchorTag(content)
        Catch ex As Exception
            LogData(ex)
        End Try
        Return content
    End Function

    ''' <summary>
    ''' Angle brackets are encoded before ReplaceAMP. ReplaceAMP touches only "&amp;amp;" and
    ''' "&amp;nbsp;", so the new "&amp;lt;" and "&amp;gt;" are not encoded a second time. Emoji
    ''' images and links are added after all escaping, so the markup these steps insert stays live.
    ''' On an exception, the partly converted text is returned.
    ''' </summary>
    Public Shared Function ReplaceMessageForDisplay(content As String) As String
        Try
            content = ReplaceAmpLT(content)
            content = ReplaceAmpGT(content)
            content = ReplaceAMP(content)
            content = ReplaceCurrencySign(content)
            content = ReplaceRegisteredSign(content)
            content = ReplaceEmojiSymbolToImage(content)
            content = Pathing.ConvertUrlsToLinks(content)
            content = Pathing.ConvertNameToLink(content)
        Catch ex As Exception
            LogData(ex)
        End Try
        Return content
    End Function


    ''' <summary>
    ''' Only angle brackets are encoded for sending. Entities and ampersands are left as typed, and
    ''' paths go through Pathing.ConvertUNCPath only when CONVERT_TO_NETWORK_PATH is set.
    ''' </summary>
    Public Shared Function ReplaceMessageForSend(content As String) As String
        Try
            content = ReplaceAmpLT(content)
            content = ReplaceAmpGT(content)
            If CONVERT_TO_NETWORK_PATH Then
                content = Pathing.ConvertUNCPath(content)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return content
    End Function

    ''' <summary>
    ''' Parses html in a new, off-screen WebBrowser and returns its body element. Setting
    ''' DocumentText loads asynchronously, so the explicit OpenNew and Write calls are what fill the
    ''' document before Body is read. Returns Nothing after logging if any step throws.
    ''' </summary>
    Public Shared Function GetHtmlDocument(html As String) As HtmlElement
        Try
            Dim wbContent = New WebBrowser With {.ScriptErrorsSuppressed = True,
                                                 .DocumentText = html}
            wbContent.Document.OpenNew(True)
            wbContent.Document.Write(html)
            wbContent.Refresh()
            Return wbContent.Document.Body
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Uses the same pattern as the first alternative of ReplaceReplyMessageToEmpty, so it returns
    ''' the block that method would remove. Returns an empty string when there is no reply div.
    ''' </summary>
    Public Shared Function GetReplyMessage(content As String) As String
        Dim regEm As Regex = New Regex("<div\s*.*?class=""?reply""?\s*[^>]*>.*[\n|\r|\r\n|\t]*.*</div>", RegexOptions.IgnoreCase)
        Dim m = regEm.Match(content)
        If m.Success Then
            Return m.Value
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' The repeated group can cross line breaks and is greedy, so the match runs from the first
    ''' reply div to the last sep divider div in content, divider included.
    ''' </summary>
    Public Shared Function GetReplyMessageForBubble(content As String) As String
        Dim regEm As Regex = New Regex("<div[^>]*class=""?reply""?\s*[^>]*>(.|[\n|\r|\r\n|\t])*<div\s*class=""?sep""?\s*[^>]*></div>", RegexOptions.IgnoreCase)
        Dim m = regEm.Match(content)
        If m.Success Then
            Return m.Value
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' "data?" makes the final "a" optional, so classes starting with "message-dat" also match,
    ''' message-data-name among them. The lazy body stops at the first "&lt;/div&gt;", which is the
    ''' end of the first inner div when divs are nested.
    ''' </summary>
    Public Shared Function GetNameHtml(content As String) As String
        Dim regEm As Regex = New Regex("<div.*?class=""?message-data?[^>]*>(.|[\n|\r|\r\n|\t])*?</div>", RegexOptions.IgnoreCase)
        Dim m = regEm.Match(content)
        If m.Success Then
            Return m.Value
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' The quotes around the class value are optional, so class=message-data-name written without
    ''' quotes also counts.
    ''' </summary>
    Public Shared Function IsContainsNameHtml(content As String) As Boolean
        Dim regEm As Regex = New Regex("class=""?message-data-name""?", RegexOptions.IgnoreCase)
        Return regEm.Match(content).Success
    End Function

    Public Shared Function IsValidAtCommand(content As String) As Boolean
        Dim regEm As Regex = New Regex("\B@(?<name>.[^\s]*)$|@$", RegexOptions.IgnoreCase)
        Dim m = regEm.Match(content)
        Return m.Success
    End Function

    ''' <summary>
    ''' msg has no declared type, so EndsWith is bound at run time. A string ending in "@" gives
    ''' True, and Nothing throws.
    ''' </summary>
    Public Shared Function IsValidEndWithAtCommand(msg) As Boolean
        Return msg.EndsWith("@")
    End Function

    ''' <summary>
    ''' The first pattern reads an id of letters, digits and hyphens after "r_". When that gives
    ''' nothing, any text between quotes after "r_" is taken instead. The "dfm_reply" check runs
    ''' last, so its fixed "3" overrides whatever was parsed. GetReplyMessageDetails uses the same
    ''' "3" for that case.
    ''' </summary>
    Public Shared Function GetReplyMessageID(content As String) As String
        Dim id = StringHelper.GetReplyMessageID("""?r_(?<id>[a-zA-Z0-9\-]*)[\""|\s]?", content)
        If String.IsNullOrEmpty(id) Then
            id = StringHelper.GetReplyMessageID("[""|']r_(?<id>.*?)[""|']", content)
        End If
        If content.Contains("dfm_reply") Then
            id = "3"
        End If
        Return id
    End Function

    ''' <summary>
    ''' Returns the named group "id" of the first case-insensitive match, or an empty string when
    ''' nothing matches.
    ''' </summary>
    Public Shared Function GetReplyMessageID(pattern As String, content As String) As String
        Dim regEm As Regex = New Regex(pattern, RegexOptions.IgnoreCase)
        Dim m = regEm.Match(content)
        If m.Success Then
            Return m.Groups("id").Value
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' A group name that is not in the pattern gives an empty string too, because .NET returns an
    ''' unsuccessful group with an empty Value.
    ''' </summary>
    Public Shared Function GetRegexValue(content As String, pattern As String, groupname As String) As String
        Dim regEm As Regex = New Regex(pattern, RegexOptions.IgnoreCase)
        Dim m = regEm.Match(content)
        If m.Success Then
            Return m.Groups(groupname).Value
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Each anchor is replaced by its visible text (the group between the tags), not by its href.
    ''' The [\S\s] classes let a match cross line breaks. On failure the input is returned
    ''' unchanged.
    ''' </summary>
    Public Shared Function ReplaceLinksToUrl(msg As String) As String
        Try
            Dim regEm As Regex = New Regex("<a.*?([\S\s]*?)>(?<URL>([\S\s]*?))<\/a>", RegexOptions.IgnoreCase)

            If regEm.Matches(msg).Count > 0 Then
                msg = regEm.Replace(msg, "${URL}")
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return msg
    End Function

    ''' <summary>
    ''' Removes every img tag, not only emoji ones. A tag must be on one line, because "." does not
    ''' cross line breaks.
    ''' </summary>
    Public Shared Function ReplaceEmojiToEmpty(msg As String) As String
        Try
            Return Regex.Replace(msg, "<IMG.*?>", String.Empty, RegexOptions.IgnoreCase)
        Catch ex As Exception
            LogData(ex)
        End Try
        Return msg
    End Function

    ''' <summary>
    ''' Returns the leading run of letters, digits and hyphens in the first class attribute. For
    ''' example, class="reply forward x" gives "reply". The "|" in the quote set is a literal
    ''' character.
    ''' </summary>
    Public Shared Function GetClassnameFromHTML(content As String) As String
        Dim regEm As Regex = New Regex("class=[""|']?(?<class>[a-zA-Z0-9-]*)[""|']?", RegexOptions.IgnoreCase)
        Dim m = regEm.Match(content)
        If m.Success Then
            Return m.Groups("class").Value
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Reads a quoted-reply block into JsonMessageDetails and returns the reply id and file id
    ''' through ByRef parameters. On an exception, the function returns Nothing after logging, and
    ''' the ByRef values may already be partly set.
    ''' </summary>
    Public Shared Function GetReplyMessageDetails(content As String, Optional ByRef replyID As String = "", Optional ByRef fileID As String = "") As JsonMessageDetails
        Try
            ' One alternation covers every field. Each match fills only the groups of the
            ' alternative that matched. name excludes "<" and "/" characters. msg skips an
            ' optional pre wrapper. An id after "r_" here allows letters and digits only.
            Dim regEm As Regex = New Regex("class=""?reply_name""?[^>]*>(?<name>[^</]*)</span>|dt=""?(?<date>[^""]*)""?|<div[^>]*class=""?(reply_message|forward_message)""?[^>]*>(<pre>)?(?<msg>(.|\n|\s)*?)(</pre>)?</div>|<div\s*class=""?(?<file>reply_file)""?[^>]*>|""?r_(?<id>[a-zA-Z0-9]*)[\""|\s]?|df=[""'](?<drivemsg>.*?)[""']|fhash=[""'](?<filehash>.*?)[""']|fileid=[""'](?<fileid>.*?)[""']|quoteselect=[""'](?<quoteselect>.*?)[""']", RegexOptions.IgnoreCase)
            Dim matches = regEm.Matches(content)

            Dim jsonMsg As New OM.Common.JsonMessageDetails
            Dim isDriveFileReply As Boolean = False
            Dim isDriveFileFromChatReply As Boolean = False
            Dim isForwardReply As Boolean = False
            ' Content flags choose where the message comes from. With dfm_reply or df_reply, the
            ' text is taken from the df attribute; otherwise it is the reply_message or
            ' forward_message div.
            If content.Contains("dfm_reply") Then
                isDriveFileReply = True
            ElseIf content.Contains("df_reply") Then
                isDriveFileFromChatReply = True
            End If
            ' The trailing space makes only a class list such as "reply forward x" count as a
            ' forwarded reply.
            If content.Contains("reply forward ") Then
                isForwardReply = True
            End If
            ' Matches arrive in document order and each non-empty field overwrites the previous
            ' one, so the last occurrence of every field wins.
            For Each m As Match In matches
                If Not String.IsNullOrEmpty(m.Groups("name").Value) Then
                    jsonMsg.Displayname = m.Groups("name").Value
                End If
                If Not String.IsNullOrEmpty(m.Groups("date").Value) Then
                    jsonMsg.Date = m.Groups("date").Value
                End If
                If isDriveFileReply OrElse isDriveFileFromChatReply Then
                    If Not String.IsNullOrEmpty(m.Groups("drivemsg").Value) Then
                        ' The df attribute value goes through Func.Base64String. IsDriveFile is
                        ' set only for the df_reply form.
                        jsonMsg.Message = OM.Common.Func.Base64String(m.Groups("drivemsg").Value)
                        If isDriveFileFromChatReply Then
                            jsonMsg.IsDriveFile = "1"
                        End If
                    End If
                Else
                    If Not String.IsNullOrEmpty(m.Groups("msg").Value) Then
                        jsonMsg.Message = m.Groups("msg").Value
                    End If
                End If
                ' The reply id is fixed to "3" for dfm_reply and "1" for a forwarded reply;
                ' otherwise the captured value is used. It is assigned only when an id match
                ' occurs.
                If Not String.IsNullOrEmpty(m.Groups("id").Value) Then
                    If isDriveFileReply Then
                        replyID = "3"
                    ElseIf isForwardReply Then
                        replyID = "1"
                    Else
                        replyID = m.Groups("id").Value
                    End If
                End If
                If Not String.IsNullOrEmpty(m.Groups("file").Value) Then
                    jsonMsg.IsFile = "1"
                End If
                If Not String.IsNullOrEmpty(m.Groups("filehash").Value) Then
                    jsonMsg.FileHash = m.Groups("filehash").Value
                End If
                If Not String.IsNullOrEmpty(m.Groups("fileid").Value) Then
                    fileID = m.Groups("fileid").Value
                End If
                If Not String.IsNullOrEmpty(m.Groups("quoteselect").Value) Then
                    jsonMsg.IsQuoteSelect = "1"
                End If
            Next
            ' The drive file creator is read separately, because the alternation above has no
            ' group for it.
            jsonMsg.CreatedName = StringHelper.GetDriveFileCreatedName(content)
            Return jsonMsg
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Serializes, through ObjectToJson, a JsonMessage whose single UsersMessages entry describes
    ''' the quoted message. Both the new text and the quoted text have &lt; and &gt; encoded first.
    ''' replyprivatekey is stored as RoomID, and an empty isFile becomes "0". The two flags pass
    ''' through CBit. If serialization throws, the already encoded newMessage is returned instead of
    ''' JSON.
    ''' </summary>
    Public Shared Function GetReplyJsonMessage(newMessage As String, displayName As String, messageDate As String, message As String,
                                               Optional isFile As String = "0", Optional fileID As String = "",
                                               Optional fileHash As String = "", Optional parentKey As String = "",
                                               Optional ishtml As Boolean = False, Optional replyprivatekey As String = "",
                                               Optional childMessage As String = "", Optional isDriveFile As Boolean = False,
                                               Optional isQuoteSelection As Boolean = False, Optional createdName As String = "") As String
        Try
            If Not String.IsNullOrEmpty(newMessage) Then
                newMessage = ReplaceAmpLT(newMessage)
                newMessage = ReplaceAmpGT(newMessage)
            End If
            If Not String.IsNullOrEmpty(message) Then
                message = ReplaceAmpLT(message)
                message = ReplaceAmpGT(message)
            End If
            If String.IsNullOrEmpty(isFile) Then isFile = "0"
            Dim jsonText = ObjectToJson(Of JsonMessage)(New JsonMessage With {.Message = newMessage, .FileID = fileID,
                                                        .RoomID = replyprivatekey, .UsersMessages = New List(Of JsonMessageDetails) From {New JsonMessageDetails With {
                                                            .Displayname = displayName, .Date = messageDate, .Message = message,
                                                            .IsFile = isFile, .FileHash = fileHash, .ParentKey = parentKey, .IsHtml = ishtml,
                                                            .ChildMessage = childMessage, .IsDriveFile = CBit(isDriveFile), .IsQuoteSelect = CBit(isQuoteSelection),
                                                            .CreatedName = createdName}}})
            Return jsonText
        Catch ex As Exception
        End Try
        Return newMessage
    End Function

    ''' <summary>
    ''' Removes every lower-case span tag with its attributes, keeping the inner text. The pattern
    ''' has no IgnoreCase, so "&lt;SPAN" tags stay. The function has no declared return type, so
    ''' callers receive an Object.
    ''' </summary>
    Public Shared Function RemoveHighlightSpanTag(ByVal st As String)
        st = Regex.Replace(st, "<span[^>]*?>", "")
        st = st.Replace("</span>", "")
        Return st
    End Function

    ''' <summary>
    ''' Line breaks are removed first, so a tag split across lines can still match. The regex
    ''' returns the match that starts earliest in the text. Among alternatives that start at the
    ''' same tag, the first listed wins; so an img with both onclick OpenOrDownloadFile and src
    ''' yields the onclick path, and data-src beats src.
    ''' </summary>
    Public Shared Function GetSrcInImgTag(ByVal content As String) As String
        content = content.Replace(vbCrLf, "").Replace(vbCr, "").Replace(vbLf, "")
        Dim regEm As Regex = New Regex("<img\s[^>]*onclick=""window\.external\.OpenOrDownloadFile\('(?<src>[^']+)'|<img\s[^>]*onclick=""window\.external\.OpenReceivedFile\('(?<src>[^']+)'\)[^>]*>|<img\s[^>]*onclick='openreceivedfile\("".*?"",""(?<src>[^""]+)""\)[^>]*>|<img\s[^>]*onclick=""openordownloadfile\('.*?','(?<src>[^']+)'>|<source\s+src=""(?<src>[^""]+)"">|<img[^>]*\sdata-src\s*=\s*""(?<src>[^""]+)""|<img[^>]*\ssrc\s*=\s*""(?<src>[^""]+)""", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Dim m As Match = regEm.Match(content)
        Dim src As String = String.Empty
        If m.Success Then
            src = m.Groups("src").Value
            ' If the matched src is empty, the inner text of a div with class filename is used
            ' instead.
            If String.IsNullOrEmpty(src) Then
                src = m.Groups("fname").Value
                If String.IsNullOrEmpty(src) Then
                    Dim regEm2 As Regex = New Regex("<div\s*class=""filename""\s*[^>]*>(?<fname>.*?)</div>", RegexOptions.IgnoreCase)
                    m = regEm2.Match(content)
                    If m.Success Then
                        src = m.Groups("fname").Value
                    End If
                End If
            End If
        End If
        ' Escaped single quotes are decoded in every case, including the empty result.
        Return DecodeEscapeSingleQuotes(src)
    End Function

    ''' <summary>
    ''' The optional pre wrapper is kept out of the group. At the "&lt;/pre&gt;&lt;/div&gt;"
    ''' position, the optional "&lt;/pre&gt;" matches before "&lt;/div&gt;", so the lazy body ends
    ''' before it. The class attribute must be exactly "file-description" in double quotes. Returns
    ''' the raw match if decoding throws.
    ''' </summary>
    Public Shared Function GetFileDescription(ByVal content As String) As String
        Dim src As String = String.Empty
        Try
            Dim regEm As Regex = New Regex("<div\s*class=""file-description""\s*[^>]*>(<pre>)?(?<fdesc>(.|\n|\s)*?)(</pre>)?</div>", RegexOptions.IgnoreCase)
            Dim m As Match = regEm.Match(content)
            If m.Success Then
                src = m.Groups("fdesc").Value
            End If
            Return DecodeEscapeSingleQuotes(src)
        Catch ex As Exception
            LogData(ex)
        End Try
        Return src
    End Function

    ''' <summary>
    ''' Only a double-quoted df attribute is read, unlike GetReplyMessageDetails, which also accepts
    ''' single quotes. When needDecode is True and a value was found, it passes through
    ''' Func.Base64String after escaped quotes are decoded.
    ''' </summary>
    Public Shared Function GetDriveFileLink(ByVal content As String, Optional needDecode As Boolean = False) As String
        Dim src As String = String.Empty
        Try
            Dim regEm As Regex = New Regex("df=""(?<src>.*?)""", RegexOptions.IgnoreCase)
            Dim m As Match = regEm.Match(content)
            If m.Success Then
                src = m.Groups("src").Value
            End If
            src = DecodeEscapeSingleQuotes(src)
            If needDecode AndAlso Not String.IsNullOrEmpty(src) Then
                src = Func.Base64String(src)
            End If
            Return src
        Catch ex As Exception
            LogData(ex)
        End Try
        Return src
    End Function

    ''' <summary>
    ''' Reads the text of a div whose class is exactly "reply_message" in double quotes. The text
    ''' must be on one line, because "." does not cross line breaks.
    ''' </summary>
    Public Shared Function GetDriveFileParent(ByVal content As String) As String
        Dim src As String = String.Empty
        Try
            Dim regEm As Regex = New Regex("<div\s*class=""reply_message""\s*[^>]*>(?<name>\s*.*?\s*)</div>", RegexOptions.IgnoreCase)
            Dim m As Match = regEm.Match(content)
            If m.Success Then
                src = m.Groups("name").Value
            End If
            Return DecodeEscapeSingleQuotes(src)
        Catch ex As Exception
            LogData(ex)
        End Try
        Return src
    End Function

    ''' <summary>
    ''' Same approach as GetDriveFileParent, applied to the reply_name span.
    ''' </summary>
    Public Shared Function GetDriveFileName(ByVal content As String) As String
        Dim src As String = String.Empty
        Try
            Dim regEm As Regex = New Regex("<span\s*class=""reply_name""\s*[^>]*>(?<name>\s*.*?\s*)</span>", RegexOptions.IgnoreCase)
            Dim m As Match = regEm.Match(content)
            If m.Success Then
                src = m.Groups("name").Value
            End If
            Return DecodeEscapeSingleQuotes(src)
        Catch ex As Exception
            LogData(ex)
        End Try
        Return src
    End Function

    ''' <summary>
    ''' dt must be the first attribute after the class, with only whitespace between them.
    ''' </summary>
    Public Shared Function GetDriveFileDate(ByVal content As String) As String
        Dim src As String = String.Empty
        Try
            Dim regEm As Regex = New Regex("<span\s*class=""msg_time""\s*dt=""(?<date>.*?)""", RegexOptions.IgnoreCase)
            Dim m As Match = regEm.Match(content)
            If m.Success Then
                src = m.Groups("date").Value
            End If
            Return DecodeEscapeSingleQuotes(src)
        Catch ex As Exception
            LogData(ex)
        End Try
        Return src
    End Function

    ''' <summary>
    ''' Reads the drive-cname span. GetReplyMessageDetails uses this for CreatedName.
    ''' </summary>
    Public Shared Function GetDriveFileCreatedName(ByVal content As String) As String
        Dim src As String = String.Empty
        Try
            Dim regEm As Regex = New Regex("<span\s*class=""drive-cname""\s*[^>]*>(?<name>\s*.*?\s*)</span>", RegexOptions.IgnoreCase)
            Dim m As Match = regEm.Match(content)
            If m.Success Then
                src = m.Groups("name").Value
            End If
            Return DecodeEscapeSingleQuotes(src)
        Catch ex As Exception
            LogData(ex)
        End Try
        Return src
    End Function

    ''' <summary>
    ''' Returns the first tm attribute value as raw text, without parsing it; an empty string when
    ''' there is none.
    ''' </summary>
    Public Shared Function GetMessageDate(ByVal content As String) As String
        Dim src As String = String.Empty
        Try
            Dim regEm As Regex = New Regex("tm=""(?<date>.*?)""", RegexOptions.IgnoreCase)
            Dim m As Match = regEm.Match(content)
            If m.Success Then
                src = m.Groups("date").Value
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return src
    End Function

    ''' <summary>
    ''' Removes only the exact upper-case empty paragraph "&lt;P&gt;&amp;nbsp;&lt;/P&gt;".
    ''' </summary>
    Public Shared Function ReplaceParagraphTag(ByVal content As String) As String
        Return content.Replace("<P>&nbsp;</P>", "")
    End Function

    ''' <summary>
    ''' Removes only attribute-free upper-case P tags and keeps their text; lower-case tags and tags
    ''' such as &lt;P class=x&gt; stay.
    ''' </summary>
    Public Shared Function ReplaceParagraphTagOnly(ByVal content As String) As String
        content = content.Replace("<P>", "")
        Return content.Replace("</P>", "")
    End Function

    ''' <summary>
    ''' Unlike ReplaceBRToNewline, this deletes non-breaking spaces entirely instead of turning them
    ''' into spaces. Returns Nothing after logging when content is Nothing.
    ''' </summary>
    Public Shared Function ReplaceParagraphTagInMail(ByVal content As String) As String
        Try
            content = content.Replace("<P>", "")
            content = content.Replace("&nbsp;", "")
            ReplaceParagraphTagInMail = content.Replace("</P>", "")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' These three wrappers delegate to OM.Common.Func, where the escaping rules live; the Get
    ''' methods above decode their results through the third one.
    ''' </summary>
    Public Shared Function EscapeSingleQuotes(content As String) As String
        Return Func.EscapeSingleQuotes(content)
    End Function

    Public Shared Function EscapeSingleQuotesOnly(content As String) As String
        Return Func.EscapeSingleQuotesOnly(content)
    End Function

    Public Shared Function DecodeEscapeSingleQuotes(content As String) As String
        Return Func.DecodeEscapeSingleQuotes(content)
    End Function

    ''' <summary>
    ''' With InvariantCulture, "/" in the format is always written as a slash, whatever the local
    ''' date separator is.
    ''' </summary>
    Public Shared Function FormatDate(dt As Date) As String
        Return dt.ToString("yyyy/MM/dd", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Converts LF to CRLF only when the text has no CR at all and at least one LF. For example,
    ''' "a\nb" becomes "a\r\nb", while mixed text such as "a\r\nb\nc" is left alone, so CR is never
    ''' doubled. There is no declared return type, so the result is an Object.
    ''' </summary>
    Public Shared Function ReplaceVblfToVbcrlf(content As String)
        If content.Split(Chr(13)).Count <= 1 AndAlso content.Split(Chr(10)).Count > 1 Then
            content = content.Replace(vbLf, vbCrLf)
        End If
        Return content
    End Function

    ''' <summary>
    ''' The two overloads go opposite ways through Time.ISO_8601Date: Date to String here, String to
    ''' Date below.
    ''' </summary>
    Public Shared Function UTCFormatDate(dt As Date) As String
        Return OM.Packet.util.Time.ISO_8601Date(dt)
    End Function

    Public Shared Function UTCFormatDate(dt As String) As Date
        Return OM.Packet.util.Time.ISO_8601Date(dt)
    End Function

    ''' <summary>
    ''' "T" and "Z" are literal characters in this custom format, and no conversion is done. The
    ''' caller must pass a UTC value for the trailing Z to be true. UTCFormatDate3 is identical.
    ''' </summary>
    Public Shared Function UTCFormatDate2(dt As Date) As String
        Return dt.ToString("yyyy-MM-ddTHH:mm:ss.fffZ", CultureInfo.InvariantCulture)
    End Function

    Public Shared Function UTCFormatDate3(dt As Date) As String
        Return dt.ToString("yyyy-MM-ddTHH:mm:ss.fffZ", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Convert date to yyyy-MM-dd HH:mm
    ''' </summary>
    ''' <param name="dt"></param>
    ''' <returns></returns>
    Public Shared Function UTCFormatDate5(dt As Date) As String
        ' Formats the value as given, with no conversion to UTC despite the name.
        Return dt.ToString("yyyy-MM-dd HH:mm", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The day difference is counted on the date parts only, so the time of day plays no part. 0
    ''' gives only the time, 1 gives "Yesterday" and the time, and anything else, including a future
    ''' date, gives the abbreviated month, comma and two-digit day, prefixed with the year when it
    ''' is not the current year. Time and month names follow the current culture.
    ''' </summary>
    Public Shared Function GetDateString(dt As Date)
        Dim ret
        Select Case DateDiff(DateInterval.Day, dt.Date, Now.Date)
            Case 0
                ret = dt.ToShortTimeString
            Case 1
                ret = String.Format("Yesterday {0}", dt.ToShortTimeString)
            Case Else
                ret = String.Format("{0} {1}", IIf(dt.Year <> Now.Year, dt.Year & " ", "") & dt.ToString("MMM, dd"), dt.ToShortTimeString)
        End Select
        Return ret
    End Function

    ''' <summary>
    ''' An empty string gives the fixed year-1900 value; otherwise the string is parsed by
    ''' Modcommon.ConvertDateString and then converted to UTC.
    ''' </summary>
    Public Shared Function ConvertUniversalTime(ByVal dt As String) As Date
        If String.IsNullOrEmpty(dt) Then
            Return New Date(1900, 1, 1)
        End If
        Return OM.Common.Modcommon.ConvertDateString(dt).ToUniversalTime()
    End Function

    ''' <summary>
    ''' Trims the clipboard text in place. Whitespace-only text is left as it is, because trimming
    ''' would empty it. Clear also drops every other clipboard format. Clipboard access needs an STA
    ''' thread, and failures are logged.
    ''' </summary>
    Public Shared Sub TrimClipboardText()
        Try
            Dim text As String = Clipboard.GetText(TextDataFormat.UnicodeText)
            If Not String.IsNullOrEmpty(text) Then
                Dim result = text.Trim
                If Not String.IsNullOrEmpty(result) Then
                    Clipboard.Clear()
                    Clipboard.SetText(result, TextDataFormat.UnicodeText)
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Tags are stripped by RegexHelper.RemoveHTMLTag, and then every LF becomes CRLF. On failure,
    ''' including Nothing input, the input is returned.
    ''' </summary>
    Public Shared Function HtmlToPlainText(htmlContent As String) As String
        Try
            Return Replace(RegexHelper.RemoveHTMLTag(htmlContent.Trim, True), vbLf, vbCrLf)
        Catch ex As Exception
        End Try
        Return htmlContent
    End Function

    ''' <summary>
    ''' Any exception, including on Nothing input, returns htmlContent unchanged.
    ''' </summary>
    Public Shared Function ConvertHtmlToText(htmlContent As String) As String
        Try
            ' Read inside-out: links become text, emoji become :title: and then Unicode, and tags
            ' are stripped. Only after that are "&gt;" and "&lt;" decoded, so the decoded brackets
            ' are not stripped as tags.
            Return ReplaceBRamp(ReplaceLTamp(ReplaceGTamp(RegexHelper.RemoveHTMLTag(ReplaceEmojiCodeToUniCode(ReplaceHtmlEmojiToSymbol(ReplaceLinksToUrl(htmlContent.Trim.Replace(vbLf, vbCrLf)))), False))))
        Catch ex As Exception
        End Try
        Return htmlContent
    End Function

    ''' <summary>
    ''' Parses search-box text into filters. One alternation matches every token, and each match
    ''' sets the field of its named group. name, from and to all write DisplayName, so the last one
    ''' in the text wins; from: also sets Type "R" and to: sets Type "S". The name is then resolved
    ''' to a user or chat room key, and Message holds whatever text remains once every token is
    ''' removed.
    ''' </summary>
    Public Shared Function GetAdvancedSearchAttributes(content As String, Optional isCentralLogTabSelected As Boolean = False) As AdvancedSearchAttributes
        Dim item As New AdvancedSearchAttributes
        Try
            Dim mentionUserPattern As String = ""
            ' Balancing groups let a parenthesized name hold nested parentheses. For example,
            ' "@(Ann (HR))" gives the name "Ann (HR)". The lookbehind rejects an @ that follows a
            ' word character, dot, plus or hyphen, so an address such as a@b is not a mention.
            mentionUserPattern &= "((?<![\w.+-])@\s*\((?<name>(?>[^()]+|(?<Open>\()|(?<-Open>\)))+(?(Open)(?!)))\)|"
            ' A bare @ takes everything up to whitespace that comes before another filter keyword,
            ' so names with spaces work. For example, in "@Ann Lee from:Bob" the name "Ann Lee" is
            ' set first, and then from: overwrites DisplayName with "Bob" and sets Type "R".
            mentionUserPattern &= "(?<![\w.+-])@\s*(?<name>(?:(?!\s+(?:from:|to:|is:|date:|days:|#)).)+))|"
            ' from/to and to/from set only the name without a Type, so both directions stay
            ' searchable.
            mentionUserPattern &= "(((from/to)|(to/from)):\s*\((?<name>[^)]+)\))|"
            mentionUserPattern &= "(((from/to)|(to/from)):\s*(?<name>[^\s]+))|"
            mentionUserPattern &= "(to:\s*\((?<to>[^)]+)\))|"
            mentionUserPattern &= "(to:\s*(?<to>[^\s]+))|"
            mentionUserPattern &= "(from:\s*\((?<from>[^)]+)\))|"
            mentionUserPattern &= "(from:\s*(?<from>[^\s]+))|"
            mentionUserPattern &= "(is:\s*(?<wordexcelpdf>wordexcelpdf))|"
            mentionUserPattern &= "(is:\s*(?<others>others))|"
            mentionUserPattern &= "(is:\s*(?<file>file))|"
            mentionUserPattern &= "(is:\s*(?<link>link))|"
            mentionUserPattern &= "(is:\s*(?<audiovideo>audiovideo))|"
            mentionUserPattern &= "(is:\s*(?<allfile>allfile))|"
            mentionUserPattern &= "(is:\s*(?<image>image))|"
            mentionUserPattern &= "(is:\s*(?<starred>starred))|"
            mentionUserPattern &= "(is:\s*(?<poll>poll))|"
            mentionUserPattern &= "(is:\s*(?<groupchat>groupchat))|"
            mentionUserPattern &= "(is:\s*(?<announcement>announcement))|"
            mentionUserPattern &= "(date:\s*\((?<datee>[^)]+)\))|"
            mentionUserPattern &= "(date:\s*(?<datee>[^\s]+))|"
            mentionUserPattern &= "(days:\s*(?<days>[^\s]+))|"
            ' A room may be written as #(name with spaces) or #name, and it goes to GroupChatKey,
            ' not DisplayName.
            mentionUserPattern &= "((?<![\w.+-])\#\((?<room>[^)]+)\))|"
            mentionUserPattern &= "((?<![\w.+-])\#(?<room>[^\s]+))"

            Dim regex As Regex = New Regex(mentionUserPattern, RegexOptions.IgnoreCase)
            Dim matches = regex.Matches(content)
            For Each m As Match In matches
                If Not String.IsNullOrEmpty(m.Groups("name").Value) Then
                    item.DisplayName = m.Groups("name").Value
                End If
                If Not String.IsNullOrEmpty(m.Groups("from").Value) Then
                    item.DisplayName = m.Groups("from").Value
                    item.Type = "R"
                End If
                If Not String.IsNullOrEmpty(m.Groups("to").Value) Then
                    item.DisplayName = m.Groups("to").Value
                    item.Type = "S"
                End If
                If Not String.IsNullOrEmpty(m.Groups("days").Value) Then
                    item.Days = m.Groups("days").Value
                End If
                If Not String.IsNullOrEmpty(m.Groups("groupchat").Value) Then
                    item.IsGroupChat = True
                End If
                If Not String.IsNullOrEmpty(m.Groups("starred").Value) Then
                    item.IsStarredMsg = True
                End If
                If Not String.IsNullOrEmpty(m.Groups("announcement").Value) Then
                    item.IsAnnoucement = True
                End If
                If Not String.IsNullOrEmpty(m.Groups("file").Value) Then
                    item.IsFile = True
                End If
                If Not String.IsNullOrEmpty(m.Groups("room").Value) Then
                    item.GroupChatKey = m.Groups("room").Value
                End If
                If Not String.IsNullOrEmpty(m.Groups("allfile").Value) Then
                    item.IsAllFile = True
                End If
                If Not String.IsNullOrEmpty(m.Groups("image").Value) Then
                    item.IsImage = True
                End If
                If Not String.IsNullOrEmpty(m.Groups("audiovideo").Value) Then
                    item.IsAudioVideo = True
                End If
                If Not String.IsNullOrEmpty(m.Groups("wordexcelpdf").Value) Then
                    item.IsWordexcelpdf = True
                End If
                If Not String.IsNullOrEmpty(m.Groups("others").Value) Then
                    item.IsOthers = True
                End If
                If Not String.IsNullOrEmpty(m.Groups("link").Value) Then
                    item.IsLink = True
                End If
                If Not String.IsNullOrEmpty(m.Groups("poll").Value) Then
                    item.IsPoll = True
                End If
            Next

            ' A known user gives its key. Otherwise the name is looked up as a chat room through
            ' Modcommon.OMDB.GetChatRoomKeyByName.
            If Not String.IsNullOrEmpty(item.DisplayName) Then
                Dim usr = UserCollection.GetUserByName(item.DisplayName)
                If usr IsNot Nothing Then
                    item.UserKey = usr.Key
                    ' this check should only be run on central log tab
                    If isCentralLogTabSelected AndAlso ExClient.Client.Role = "M" AndAlso (Not IS_MANAGER_FOR_ALL) AndAlso ((CUSTOM_DEPARTMENTS.Length = 0 AndAlso usr.Groupname <> ExClient.Client.Groupname) OrElse (CUSTOM_DEPARTMENTS.Length > 0 AndAlso Not CUSTOM_DEPARTMENTS.Contains(usr.Groupname))) Then
                        item.UserKey = String.Empty
                    End If
                Else
                    ' This finds group chat room
                    item.UserKey = Modcommon.OMDB.GetChatRoomKeyByName(item.DisplayName)
                End If
                ' A Nothing key from either lookup becomes an empty string, so callers can test it
                ' with IsNullOrEmpty alone.
                If item.UserKey Is Nothing Then
                    item.UserKey = String.Empty
                End If
            End If

            ' Remove the filter patterns from the message and trim for wildcard search
            item.Message = Regex.Replace(content, mentionUserPattern, String.Empty, RegexOptions.IgnoreCase)
            If Not String.IsNullOrEmpty(item.Message) Then
                item.Message = item.Message.Trim()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return item
    End Function

    ''' <summary>
    ''' A lighter @ parser for quick search. Only mentions are recognized, and an unresolved mention
    ''' can fall back to being searched as plain text.
    ''' </summary>
    Public Shared Function GetAdvancedLightSearchAttributes(content As String) As AdvancedSearchAttributes
        Dim item As New AdvancedSearchAttributes
        Try
            ' Match @user pattern
            Dim mentionUserPattern As String = "(\B@\((?<name>.*?[)]?)\))|(\B@(?<name>.[^\s]*))"
            Dim regex As Regex = New Regex(mentionUserPattern, RegexOptions.IgnoreCase)
            Dim matches = regex.Matches(content)
            Dim mentionText As String
            ' mentionText keeps the last mention that is not a known user name. It is never reset
            ' when a later mention is known.
            For Each m As Match In matches
                If Not String.IsNullOrEmpty(m.Groups("name").Value) Then
                    item.DisplayName = m.Groups("name").Value
                    Dim usr = UserCollection.GetUserByName(item.DisplayName)
                    If usr Is Nothing Then
                        mentionText = String.Format("@{0}", item.DisplayName)
                    End If
                End If
            Next
            If Not String.IsNullOrEmpty(item.DisplayName) Then
                Dim usr = UserCollection.GetUserByName(item.DisplayName)
                If usr IsNot Nothing Then
                    item.UserKey = usr.Key
                Else
                    ' This finds group chat room
                    item.UserKey = Modcommon.OMDB.GetChatRoomKeyByName(item.DisplayName)
                End If
                If item.UserKey Is Nothing Then
                    item.UserKey = String.Empty
                End If
            End If

            ' Replace pattern to empty
            item.Message = Regex.Replace(content, mentionUserPattern, String.Empty, RegexOptions.IgnoreCase)

            ' Match double qoute or parenthesis with no @ and move it to message prop when user is not found
            If content.StartsWith("""") OrElse content.StartsWith("(") Then
                If String.IsNullOrEmpty(item.DisplayName) Then
                    Dim duPattern As String = "(^""(?<name>.*?)"")|(^\((?<name>.*?)\))"
                    Dim regexDU As Regex = New Regex(duPattern, RegexOptions.IgnoreCase)
                    Dim m As Match = regexDU.Match(content)
                    Dim sn As String = String.Empty
                    If m.Success Then
                        sn = m.Groups("name").Value
                        Dim usr = UserCollection.GetUserByName(sn)
                        If usr Is Nothing Then
                            sn = String.Empty
                        End If
                    End If
                    If Not String.IsNullOrEmpty(sn) Then
                        If String.IsNullOrEmpty(Regex.Replace(content, duPattern, String.Empty, RegexOptions.IgnoreCase)) Then
                            item.Message = sn
                        End If
                    End If
                End If
            End If

            ' When nothing resolved and no other text is left, the unresolved "@name" itself
            ' becomes the search text. DisplayName is cleared when that mention was the final one,
            ' so a search for "@foo" with no user foo turns into a plain text search.
            If String.IsNullOrEmpty(item.UserKey) AndAlso Not String.IsNullOrEmpty(mentionText) Then
                If String.IsNullOrEmpty(item.Message) Then
                    item.Message = mentionText
                    If mentionText = String.Format("@{0}", item.DisplayName) Then item.DisplayName = String.Empty
                End If
            End If
            If Not String.IsNullOrEmpty(item.Message) Then
                item.Message = item.Message.Trim()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return item
    End Function

    ''' <summary>
    ''' Unlike the other two parsers, this neither resolves keys nor trims Message; the last mention
    ''' found sets DisplayName.
    ''' </summary>
    Public Shared Function GetAdvancedATSearchAttributes(content As String) As AdvancedSearchAttributes
        Dim item As New AdvancedSearchAttributes
        Try
            ' Match @user pattern
            Dim mentionUserPattern As String = "(\B@\((?<name>.*?[)]?)\))|(\B@(?<name>.[^\s]*))"
            Dim regex As Regex = New Regex(mentionUserPattern, RegexOptions.IgnoreCase)
            Dim matches = regex.Matches(content)
            For Each m As Match In matches
                If Not String.IsNullOrEmpty(m.Groups("name").Value) Then
                    item.DisplayName = m.Groups("name").Value
                End If
            Next

            ' Replace pattern to empty
            item.Message = Regex.Replace(content, mentionUserPattern, String.Empty, RegexOptions.IgnoreCase)
        Catch ex As Exception
            LogData(ex)
        End Try
        Return item
    End Function

    ''' <summary>
    ''' Builds a date regex from the current culture's short date pattern. Each part becomes a run
    ''' of 1 up to its length of letters or digits, with single-letter parts allowed 2 and a
    ''' two-digit year in third place widened to 4. For example, "M/d/yyyy" gives
    ''' [a-zA-Z0-9]{1,2}/[a-zA-Z0-9]{1,2}/[a-zA-Z0-9]{1,4}. The first match sets startDate and the
    ''' second sets endDate.
    ''' </summary>
    Public Shared Sub GetCustomDateRange(content As String, ByRef startDate As Date, ByRef endDate As Date)
        Try
            Dim dateformat As String = CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern
            Dim dateseparator As String = CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator
            Dim sdt As String() = Split(dateformat, dateseparator)
            Dim patternDate As New StringBuilder
            If sdt.Length > 2 AndAlso sdt(2).ToLower = "yy" Then
                sdt(2) = "yyyy"
            End If
            For Each d In sdt
                patternDate.Append("[a-zA-Z0-9]{1," & IIf(d.Length = 1, 2, d.Length) & "}")
                patternDate.Append(dateseparator)
            Next
            ' Removes the separator that was appended after the last part.
            patternDate.Remove(patternDate.Length - 1, 1)
            Dim datePattern As String = String.Format("(?<Date>{0})", patternDate.ToString)
            Dim regex As Regex = New Regex(datePattern, RegexOptions.IgnoreCase)
            Dim matches = regex.Matches(content)
            Dim index As Int16 = 0
            For index = 0 To matches.Count - 1
                Dim m As Match = matches(index)
                Select Case index
                    Case 0
                        ' When parsing fails, TryParse writes Date.MinValue to the ByRef target,
                        ' so a candidate that cannot be parsed clears whatever value the caller
                        ' passed in.
                        Date.TryParse(m.Groups("Date").Value, startDate)
                    Case 1
                        Date.TryParse(m.Groups("Date").Value, endDate)
                End Select
            Next
            ' Only a parsed start (year after 1900) is checked: an end before it, including an end
            ' left at MinValue, is moved up to the start.
            If startDate.Year > 1900 AndAlso endDate < startDate Then
                endDate = startDate
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the text of the first pre with non-empty text, or the whole element's text when
    ''' there is no pre. If every pre is empty, the result is empty. When that text contains a
    ''' mention link or is a local path, the stored message is reloaded from the log database
    ''' instead; for a reply, only its child reply text is taken through
    ''' HtmlHelper.GetChildReplyMessage. Returns Nothing after logging on failure.
    ''' </summary>
    Public Shared Function GetFirstPreTagInnerText(ByVal ele As HtmlElement) As String
        Try
            Dim text As String = ele.InnerText
            Dim preEl As HtmlElementCollection = ele.GetElementsByTagName("pre")
            If preEl.Count > 0 Then
                For Each e As HtmlElement In preEl
                    text = e.InnerText
                    If Not String.IsNullOrEmpty(text) Then
                        If e.InnerHtml.Contains("<a class=""mention-user""") OrElse Pathing.IsLocalPath(text) Then
                            ' Every "c_" in the element id is removed to get the message key for
                            ' the lookup.
                            Dim parentID As String = ele.Id.Replace("c_", "")
                            If Not String.IsNullOrEmpty(parentID) Then
                                Dim parentMsg = OMLOGDB.GetLogMessage(OMLOGDB.GetTableName(), 0, parentID, "", False, False, False, 0)
                                If parentMsg IsNot Nothing AndAlso Not String.IsNullOrEmpty(parentMsg.Message) Then
                                    If Not String.IsNullOrEmpty(parentMsg.ReplyMessageID) Then
                                        Dim textContent As String = parentMsg.Message
                                        text = CStr(HtmlHelper.GetChildReplyMessage(textContent, parentMsg.ReplyMessageID, False, False, False))
                                    Else
                                        text = parentMsg.Message
                                    End If
                                End If
                            End If
                        End If
                        Exit For
                    End If
                Next
            End If
            If text Is Nothing Then
                text = String.Empty
            End If
            Return text.Trim()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Takes the first pre's inner HTML even when it is empty. Without a pre, the element's own
    ''' HTML is used unless it contains "quick-forward", which gives an empty string. Important-flag
    ''' icons are removed before trimming.
    ''' </summary>
    Public Shared Function GetFirstPreTagInnerHtml(ByVal ele As HtmlElement) As String
        Try
            Dim html As String = ele.InnerHtml
            Dim preEl As HtmlElementCollection = ele.GetElementsByTagName("pre")
            If preEl.Count > 0 Then
                For Each e As HtmlElement In preEl
                    html = e.InnerHtml
                    Exit For
                Next
            ElseIf html.IndexOf("quick-forward") > -1 Then
                html = String.Empty
            End If
            If html Is Nothing Then
                html = String.Empty
            End If
            html = RemoveImportantIcon(html)
            Return html.Trim()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Function RemoveImportantIcon(html As String) As String
        ' The cheap ordinal, case-insensitive search skips the regex when no imp-icon text is
        ' present. The regex then removes any img tag that has imp-icon as a separate word
        ' anywhere in it.
        If String.IsNullOrEmpty(html) OrElse html.IndexOf("imp-icon", StringComparison.OrdinalIgnoreCase) < 0 Then Return html
        Return Regex.Replace(html, "<img\b[^>]*\bimp-icon\b[^>]*>", String.Empty, RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Returns the first pre with non-empty inner HTML. If all are empty, the last pre is returned,
    ''' and with no pre the element itself. Returns Nothing after logging on failure.
    ''' </summary>
    Public Shared Function GetFirstPreTag(ByVal ele As HtmlElement) As HtmlElement
        Try
            Dim result As HtmlElement = ele
            Dim preEl As HtmlElementCollection = ele.GetElementsByTagName("pre")
            If preEl.Count > 0 Then
                For Each e As HtmlElement In preEl
                    result = e
                    If Not String.IsNullOrEmpty(result.InnerHtml) Then
                        Exit For
                    End If
                Next
            End If
            Return result
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Function FormatWhatsAppMarkdown(content As String) As String
        Try
            ' Quick exits keep text unchanged when it holds no marker character or looks like SQL,
            ' where "*" and "_" are part of the query.
            If String.IsNullOrEmpty(content) Then Return content
            If content.IndexOfAny(New Char() {"*"c, "_"c, "~"c, "`"c}) < 0 Then Return content
            If LooksLikeQuery(content) Then Return content

            ' The capturing group makes Regex.Split keep the tags as separate parts. Markers are
            ' applied only to the text between tags, so attribute values such as href='x_y_z' are
            ' never altered, and a marker pair cannot span a tag. For example, "*a<br>b*" stays
            ' unformatted.
            Dim parts() As String = Regex.Split(content, "(<[^>]+>)")
            Dim sb As New StringBuilder
            For Each p0 As String In parts
                If p0.Length = 0 Then Continue For
                If p0(0) = "<"c Then
                    sb.Append(p0)
                Else
                    sb.Append(ApplyWhatsAppMarkers(p0))
                End If
            Next
            Return sb.ToString()
        Catch ex As Exception
            LogData(ex)
            Return content
        End Try
    End Function

    ''' <summary>
    ''' Text is first reduced to roughly what is visible. br becomes LF, so each displayed line
    ''' starts a line for the Multiline ^ anchor. Other tags, non-breaking spaces and tabs become
    ''' spaces. For example, "note&lt;br&gt;select a from b" matches on its second line. Errors give
    ''' False.
    ''' </summary>
    Public Shared Function LooksLikeQuery(content As String) As Boolean
        Try
            If String.IsNullOrEmpty(content) Then Return False
            Dim visible As String = Regex.Replace(content, "<br\s*/?>", vbLf, RegexOptions.IgnoreCase)
            visible = Regex.Replace(visible, "<[^>]+>", " ")
            visible = visible.Replace("&nbsp;", " ").Replace(vbTab, " ")
            Return QueryStartRegex.IsMatch(visible)
        Catch ex As Exception
            LogData(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Code spans are cut out first and replaced by placeholders made of Chr(2), the index and
    ''' Chr(3), so the bold, italic and strike patterns cannot touch their content. Triple backticks
    ''' are handled before single ones, so a block is not split into inline spans. Code content is
    ''' inserted without escaping.
    ''' </summary>
    Private Shared Function ApplyWhatsAppMarkers(text As String) As String
        Dim codeChunks As New List(Of String)
        text = Regex.Replace(text, "```([\s\S]+?)```",
                        Function(m As Match) As String
                            codeChunks.Add("<code class='md-code md-block'>" & m.Groups(1).Value & "</code>")
                            Return Chr(2) & CStr(codeChunks.Count - 1) & Chr(3)
                        End Function)
        ' Inline code must stay on one line: the class excludes backticks, CR and LF.
        text = Regex.Replace(text, "`([^`" & vbCrLf & "]+?)`",
                        Function(m As Match) As String
                            codeChunks.Add("<code class='md-code'>" & m.Groups(1).Value & "</code>")
                            Return Chr(2) & CStr(codeChunks.Count - 1) & Chr(3)
                        End Function)

        ' A marker pair counts only when it is not next to a word character or another marker, and
        ' there is no space just inside it. "*bold*" becomes strong, while "2*3*4" and "* a *"
        ' stay as they are. Italic and strike follow the same rule.
        text = Regex.Replace(text, "(?<![\w*])\*(?![\s*])(.+?)(?<![\s*])\*(?![\w*])", "<strong class='md-bold'>$1</strong>")
        text = Regex.Replace(text, "(?<![\w_])_(?![\s_])(.+?)(?<![\s_])_(?![\w_])", "<em class='md-italic'>$1</em>")
        ' A tilde followed by a digit or a currency sign does not open a strike, so approximations
        ' such as "~5 to ~10" or "~$5" are left alone.
        text = Regex.Replace(text, "(?<![\w~])~(?![\s~\d\p{Sc}])(.+?)(?<![\s~])~(?![\w~])", "<s class='md-strike'>$1</s>")

        ' Chr(3) ends each placeholder, so restoring index 1 cannot match inside the placeholder
        ' for index 10.
        For i As Integer = 0 To codeChunks.Count - 1
            text = text.Replace(Chr(2) & CStr(i) & Chr(3), codeChunks(i))
        Next
        Return text
    End Function

    ''' <summary>
    ''' Backslashes are doubled first, so the escapes added afterwards can be told apart from
    ''' literal text. A double quote becomes \q, so the value fits inside the double-quoted data-md
    ''' attribute, and CR and LF become \r and \n. For example, say "hi" becomes say \qhi\q.
    ''' </summary>
    Public Shared Function EncodeDataMd(content As String) As String
        If String.IsNullOrEmpty(content) Then Return String.Empty
        content = content.Replace("\", "\\")
        content = content.Replace(ControlChars.Quote, "\q")
        content = content.Replace(ControlChars.Cr, "\r").Replace(ControlChars.Lf, "\n")
        Return content
    End Function

    ''' <summary>
    ''' A single left-to-right scan reverses EncodeDataMd. Each escape pair is consumed as a unit,
    ''' so the encoded literal backslash-n, "\\n", decodes back to backslash-n and not to a line
    ''' feed.
    ''' </summary>
    Public Shared Function DecodeDataMd(content As String) As String
        If String.IsNullOrEmpty(content) Then Return String.Empty
        Dim sb As New StringBuilder
        Dim i As Int32 = 0
        While i < content.Length
            ' The length test ensures that a following character exists. An unknown escape or a
            ' final lone backslash is copied as it is.
            If content(i) = "\"c AndAlso i < content.Length - 1 Then
                Select Case content(i + 1)
                    Case "\"c
                        sb.Append("\")
                        i += 2
                    Case "q"c
                        sb.Append(ControlChars.Quote)
                        i += 2
                    Case "r"c
                        sb.Append(ControlChars.Cr)
                        i += 2
                    Case "n"c
                        sb.Append(ControlChars.Lf)
                        i += 2
                    Case Else
                        sb.Append(content(i))
                        i += 1
                End Select
            Else
                sb.Append(content(i))
                i += 1
            End If
        End While
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Recovers the unformatted text stored by ReplaceToPRE. GetFirstPreTag falls back to the
    ''' element itself when it has no pre. Empty when the attribute is missing or reading fails.
    ''' </summary>
    Public Shared Function GetFirstPreTagDataMd(ByVal ele As HtmlElement) As String
        Try
            If ele Is Nothing Then Return String.Empty
            Dim preEle As HtmlElement = GetFirstPreTag(ele)
            If preEle Is Nothing Then Return String.Empty
            Dim md As String = GetDataMdAttr(preEle)
            If String.IsNullOrEmpty(md) Then Return String.Empty
            Return DecodeDataMd(md)
        Catch ex As Exception
            LogData(ex)
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' The MSHTML DOM getAttribute is tried first with flags 0. A Nothing or DBNull result means
    ''' the attribute is missing there, and the WinForms HtmlElement.GetAttribute is used instead.
    ''' </summary>
    Public Shared Function GetDataMdAttr(preEle As HtmlElement) As String
        Try
            If preEle Is Nothing Then Return String.Empty
            'Try IHTMLElement.getAttribute first
            Dim ie As mshtml.IHTMLElement = TryCast(preEle.DomElement, mshtml.IHTMLElement)
            If ie IsNot Nothing Then
                Dim v As Object = ie.getAttribute("data-md", 0)
                If v IsNot Nothing AndAlso Not TypeOf v Is DBNull Then Return v.ToString()
            End If
            'Fallback to HtmlElement.GetAttribute
            Dim result As String = preEle.GetAttribute("data-md")
            Return result
        Catch ex As Exception
            LogData(ex)
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' MSHTML exposes the class attribute under the property name className. The class substrings
    ''' checked are those that ApplyWhatsAppMarkers writes, and any error gives False.
    ''' </summary>
    Public Shared Function IsMarkdownMarkerTag(ele As mshtml.IHTMLElement) As Boolean
        Try
            If ele Is Nothing Then Return False
            Dim cls As String = TryCast(ele.getAttribute("className", 0), String)
            If String.IsNullOrEmpty(cls) Then Return False
            cls = cls.ToLower()
            Return cls.Contains("md-bold") OrElse cls.Contains("md-italic") OrElse cls.Contains("md-strike") OrElse cls.Contains("md-code") OrElse cls.Contains("md-block")
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Gives the plain text of an HTML fragment: br becomes CRLF, every other tag is removed, then
    ''' entities are decoded. On an exception, the partly converted text is returned.
    ''' </summary>
    Public Shared Function DataMdToPlainText(content As String) As String
        Try
            If String.IsNullOrEmpty(content) Then Return String.Empty
            content = Regex.Replace(content, "<br\s*/?>", vbCrLf, RegexOptions.IgnoreCase)
            content = Regex.Replace(content, "<[^>]+>", String.Empty)
            ' "&amp;" is decoded last, so "&amp;lt;" becomes "&lt;" and not "<".
            content = content.Replace("&lt;", "<").Replace("&gt;", ">").Replace("&quot;", """").Replace("&nbsp;", " ").Replace("&#39;", "'").Replace("&amp;", "&")
            Return content
        Catch ex As Exception
            LogData(ex)
            Return content
        End Try
    End Function

    ''' <summary>
    ''' Returns the first descendant div whose class contains df_reply, or the element itself when
    ''' there is none. Returns Nothing after logging on failure.
    ''' </summary>
    Public Shared Function GetSharedFileTag(ByVal ele As HtmlElement) As HtmlElement
        Try
            Dim result As HtmlElement = ele
            Dim divEl As HtmlElementCollection = ele.GetElementsByTagName("div")
            If divEl.Count > 0 Then
                For Each e As HtmlElement In divEl
                    If e.GetAttribute("class").Contains("df_reply") Then
                        result = e
                        Exit For
                    End If
                Next
            End If
            Return result
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Turns CRLF-separated lines into rows and tab-separated fields into trimmed cells, skipping
    ''' empty lines. For example, "a\tb\r\nc" gives &lt;table
    ''' class='mtable'&gt;&lt;tr&gt;&lt;td&gt;a&lt;/td&gt;&lt;td&gt;b&lt;/td&gt;&lt;/tr&gt;&lt;tr&gt;&lt;td&gt;c&lt;/td&gt;&lt;/tr&gt;&lt;/table&gt;.
    ''' Lines separated only by LF stay in one row, rows may have different cell counts, and cell
    ''' text is not HTML-encoded. Returns Nothing after logging on failure.
    ''' </summary>
    Public Shared Function ConvertToTable(content As String) As String
        Try
            Dim sb As New StringBuilder
            Dim sa() As String = Split(content, vbCrLf)
            sb.Append("<table class='mtable'>")
            For i As Integer = 0 To sa.Length - 1
                If Not sa(i).Equals("") Then
                    sb.Append("<tr>")
                    Dim tsa() As String = Split(sa(i), vbTab)
                    For j As Integer = 0 To tsa.Length - 1
                        sb.AppendFormat("<td>{0}</td>", tsa(j).Trim())
                    Next
                    sb.AppendFormat("</tr>")
                End If
            Next
            sb.AppendFormat("</table>")
            Return sb.ToString
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Differs from ReplaceMessageForSave in three ways: emoji images are converted before LF
    ''' normalization, highlight spans are kept, and "&amp;curren" is not altered.
    ''' </summary>
    Public Shared Function FullReplaceMessage(content As String) As String
        Try
            content = ReplaceHtmlEmojiToSymbol(content)
            content = ReplaceVblfToVbcrlf(content)
            content = content.Replace(vbCrLf & "<DIV class=emotion>", "<DsIV class=emotion>")
            content = ReplacePREToEmpty(content)
            content = ReplaceReplyMessageToEmpty(content)
            content = ReplaceBRamp(content)
            content = ReplaceGTamp(content)
            content = ReplaceLTamp(content)
            content = Pathing.RemoveAnchorTag(content)
        Catch ex As Exception
            LogData(ex)
        End Try
        Return content
    End Function
    ''' <summary>A department as the pickers show it, "Sales (12)", back to its own name "Sales".</summary>
    Public Shared Function ConvertToGroupName(name As String) As String
        ' The name is cut only when " (" appears after the first character and the name ends with
        ' ")", and the cut is at the last " (". For example, "R&D (West) (4)" gives "R&D (West)".
        If String.IsNullOrEmpty(name) Then Return name
        Dim i As Integer = name.LastIndexOf(" (")
        If i > 0 AndAlso name.EndsWith(")") Then Return name.Substring(0, i)
        Return name
    End Function

    ''' <summary>Text cut to maxLength characters, the cut marked with "...".</summary>
    Public Shared Function ThreeDots(content As String, maxLength As Integer) As String
        ' The result can be up to three characters longer than maxLength. Nothing and empty
        ' strings are returned unchanged, and a negative maxLength makes Substring throw.
        If String.IsNullOrEmpty(content) OrElse content.Length <= maxLength Then Return content
        Return content.Substring(0, maxLength) & "..."
    End Function
End Class
