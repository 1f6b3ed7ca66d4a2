' Contract for building the chat display: implementations supply stylesheet text, per-sender CSS,
' copy-ready message text, and HTML fragments for ordinary messages and match logs shown in an
' OboChat form.
Imports OM.Plugin
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports mshtml
Imports System.Windows.Forms

Public Interface IChatView
    Function GetStyles() As String
    Function FormatCopyMessage(htmlMsg As String, txtMsg As String) As String
    Function GetMessageCSS(displayName As String) As String
    ''' <summary>
    ''' Declared without a return type, so it returns Object; every argument after message is
    ''' optional, letting callers build plain, temporary or markdown messages from one call.
    ''' </summary>
    Function GetMessageHTML(chatForm As OboChat, message As String, Optional isMyHtml As Boolean = True, Optional chatName As String = "", Optional css As String = "", Optional isTemp As Boolean = False, Optional dataMsg As OboDataMessageMaster = Nothing, Optional messageID As String = "", Optional messageDate As Date = #1/1/1900#, Optional isMarkdown As Boolean = False)
    Function GetMatchLogHTML(chatForm As OboChat, matchLogs As OboMatchLogDetails, Optional chatName As String = "", Optional css As String = "", Optional messageID As String = "", Optional messageDate As Date = #1/1/1900#)
End Interface
