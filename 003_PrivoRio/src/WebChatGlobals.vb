' Exposes COM-visible methods that take a chat key string and drive chat-window work. They load a
' chat's full log and file history, load the history log, and show or hide group-chat members.
' Each method resolves the key against the shared form and argument collections, either ObjChats
' and XChats or ObjGroupChats and XGroupChats.
Imports System.Runtime.InteropServices

<ComVisible(True)>
Public Class WebChatGlobals

    ''' <summary>
    ''' For Full ChatLog Load in Chatbox
    ''' </summary>
    Public Sub LoadFullLog(ByVal chatKey As String)
        Dim chatForm As ChatMaster
        Dim xArg As ExtendsChatArgs
        ' A key containing Constants.GROUPCHAR goes to the group collections and any other key to
        ' the one-to-one ones, so the form and args always come from the same pair.
        If chatKey.Contains(Constants.GROUPCHAR) Then
            chatForm = ObjGroupChats(chatKey)
            xArg = XGroupChats.Item(chatKey)
        Else
            chatForm = ObjChats(chatKey)
            xArg = XChats.Item(chatKey)
        End If

        ChatLog.DisplayChatLog(chatForm, xArg)
        ChatLog.DisplayFileHistory(chatForm, xArg, ChatTabHelper.GetChatTabsTabPage(chatKey))
    End Sub

    ''' <summary>
    ''' For History Chat Log Load
    ''' </summary>
    Public Sub LoadHistoryLog(ByVal chatKey As String)
        Dim chatForm As ChatMaster

        If chatKey.Contains(Constants.GROUPCHAR) Then
            chatForm = ObjGroupChats(chatKey)
        Else
            chatForm = ObjChats(chatKey)
        End If

        ChatLog.DisplayHisoryChatLog()
    End Sub

    Public Sub LoadGroupChatParticipants(ByVal chatKey As String)

        Dim chatForm As ChatMaster
        Dim xArg As ExtendsChatArgs
        ' Unlike LoadFullLog, this method always uses the group collections, with no GROUPCHAR
        ' check.
        chatForm = ObjGroupChats(chatKey)
        xArg = XGroupChats(chatKey)

        BaseChatForm.ShowHideGroupChatMembers(chatForm, xArg)
    End Sub

    ''' <summary>
    ''' Debug.Print is compiled only when DEBUG is defined, so in a release build this method does
    ''' nothing.
    ''' </summary>
    Public Sub ssss(ByVal c As String)
        Debug.Print(c)
    End Sub

    Public Sub LoadPrevFile(ByVal fileID As String)

    End Sub

    Public Sub LogMessage(ByVal chatKey As String)

    End Sub

End Class
