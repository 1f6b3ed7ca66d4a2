' Relays page requests to the OboChat form it wraps, to the plugin host, to other plugins and to
' the Obo client. The constructor stores one OboChat, and most members forward to it. The others
' build a Message for the Drive or Notes plugin, ask the host to change tab or open the log view,
' or send a request through OBO_CLIENT. ComVisible exposes the public members to COM callers. Each
' public method except the two log writers catches and logs its exceptions.
Imports OM.Common
Imports BELREDOR.Obo.Actions
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Security.Permissions

<ComVisible(True)> _
<PermissionSet(SecurityAction.Demand, Name:="FullTrust")> _
Public NotInheritable Class OboScriptHelper
    ''' <summary>
    ''' The chat form that most members forward to. It is set once by the constructor and is
    ''' null-checked only in OnWebTabScroll.
    ''' </summary>
    Private _oboChat As OboChat

    Public Sub New(ByVal oChat As OboChat)
        _oboChat = oChat
    End Sub

    Public Sub MoveToNextTab()
        Try
            ModCommon.PLUGIN_HOST.MoveToNextTab()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub MoreSearch()
        Try
            ' The form is put into its waiting state before the request goes out: sending is
            ' disabled, the stop button is shown, the more-search flag is set and a loading block
            ' is appended.
            _oboChat.ToggleCanSend(False)
            _oboChat.ToggleStopButton(True)
            _oboChat.IsMoreSearch = True
            _oboChat.AppendLoadHtml()
            ModCommon.OBO_CLIENT.SendMessage(CStr(4), "", "", "", "", "", "")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ViewMessage(Optional ByVal messageID As String = "", Optional ByVal messageDate As String = "")
        Try
            ' The parsed date is shifted to local time before the host opens the log view at the
            ' given message ID.
            Dim dtm As Date = Plugin.Func.ConvertDateString(messageDate).ToLocalTime
            ModCommon.PLUGIN_HOST.OpenViewLog(dtm, New Date(1900, 1, 1), messageID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub OpenDriveFile(ByVal filePath As String)
        Try
            ' The Drive plugin gets the file path in the body, marked by the opendrivefile
            ' attribute set to 1.
            Dim msg As New Packet.protocol.client.Message
            msg.SetAttribute("opendrivefile", 1)
            msg.Body = filePath
            PLUGIN_HOST.SendMessageToMyPlugin("Drive", msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub OpenNote(ByVal messageID As String)
        Try
            ' Unlike OpenDriveFile, the note is identified by the message Id and the body is left
            ' unset.
            Dim msg As New Packet.protocol.client.Message
            msg.Id = messageID
            msg.SetAttribute("opennotes", 1)
            PLUGIN_HOST.SendMessageToMyPlugin("Notes", msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub SuggestionSearch(ByVal val As String)
        Try
            ' Only the search text varies. The type is DriveSearchType.All, and the remaining
            ' arguments are fixed empty strings, -1, 0 and a 1900-01-01 date.
            SendDriveFileRequest("", New Date(1900, 1, 1), -1, "", "", val, DriveSearchType.All, "", "", "", 0L)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub SetSelectedSuggestionFiles(ByVal selItems As String)
        Try

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub OnWebTabScroll(ByVal key As String)
        Try
            ' This guards against a form that is missing or already disposed before previous
            ' messages are loaded.
            If Not _oboChat Is Nothing AndAlso Not _oboChat.IsDisposed Then
                _oboChat.StartPreviousMessageLoad()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ShowMorelog(ByVal monthCnt As String, ByVal firstMessageID As String)
        Try
            ' Neither monthCnt nor firstMessageID is passed on, so the form decides what to load.
            _oboChat.LoadSmoothChatLogs()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub SetAgent(ByVal agentName As String)
        Try
            _oboChat.Agent = agentName
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ShowSettings()
        Try
            Actions.ShowSettings(_oboChat, _oboChat.AIChatID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub UseSample(ByVal val As String)
        Try
            _oboChat.SetMessageInBox(val)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub CloseMe()
        Try
            _oboChat.CloseForm()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Function HasContent() As Boolean
        Try
            ' Returns False when the body HTML is Nothing. If any step of the chain throws, the
            ' exception is logged and the function's default False is returned.
            Return _oboChat.webChat.Document.Body.InnerHtml IsNot Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Sub WriteDebugLog(ByVal msg As String)
        ' Writes only to the console. WriteLog goes through LogData instead. Neither method
        ' catches exceptions.
        Console.WriteLine("*****WriteDebugLog: " & msg)
    End Sub

    Public Sub WriteLog(ByVal msg As String)
        LogData(msg)
    End Sub

End Class
