' Builds and sends message event reports (displayed, acknowledge, acknowledged, delivered) as
' protocol.client.Message objects that carry an XEvent and custom attributes such as mtable, otr
' and chatroom. It also records read state in the local log database, and saves offline read
' records while the client is not authenticated. The string-addressed overloads send through the
' Jid overloads and then update storage, while the message-based overloads first derive the
' recipient, table name and flags from an incoming message. MessageGrabber routes incoming
' elements to delegates registered under their pluginid attribute. MouseWheelRedirector is an
' application-wide message filter that forwards wheel messages to the unfocused control or
' embedded browser under the mouse, which it tracks through enter, leave and move events.
Imports System.Runtime.InteropServices
Imports OM
Imports OM.Common.Func
Imports OM.Packet

Public Class MessageAcknowledgement

    ''' <summary>
    ''' Sends displayed reports for every unread message stored for a key, one report per table and
    ''' OTR flag, then drops the key from the unread collection. Nothing is sent or removed if the
    ''' key is unknown or has no tables.
    ''' </summary>
    Public Shared Sub SendDisplayedReport(key As String, Optional isChatRoom As Boolean = False)
        Try
            Dim uUser As UnreadUser = UnreadMessageCollection.GetUser(key)
            If uUser IsNot Nothing Then
                If uUser.GetTableCount > 0 Then
                    For Each item As UnreadUserTable In uUser.GetTables
                        ' Sorting by IsOTR puts the non-OTR messages first, so each table yields
                        ' at most two batches. For example, A(plain), B(otr), C(plain) sorts to A,
                        ' C, B and sends "A,C" unflagged, then "B" flagged as OTR.
                        Dim ms As List(Of UnreadUserMessage) = (From m In item.MessageList Order By m.IsOTR).ToList
                        If ms.Count > 0 Then
                            Dim otr As Boolean = False
                            Dim mid As System.Text.StringBuilder = New Text.StringBuilder

                            For Each m As UnreadUserMessage In ms
                                ' The flag starts False, so when the first message is OTR the
                                ' empty builder is only reset and nothing is sent yet.
                                If otr <> m.IsOTR Then
                                    If mid.Length > 0 Then
                                        ' Drops the trailing comma left by the Append below, so
                                        ' the id list is "A,C" rather than "A,C,".
                                        mid.Remove(mid.Length - 1, 1)
                                        SendDisplayedReport(key, mid.ToString, item.TableKey, otr, isChatRoom)
                                    End If
                                    mid = New Text.StringBuilder
                                End If
                                mid.Append(m.MessageID).Append(",")
                                otr = m.IsOTR
                            Next

                            ' Flushes the last batch, which the loop never sends because no later
                            ' flag change triggers it.
                            If mid.Length > 0 Then
                                mid.Remove(mid.Length - 1, 1)
                                SendDisplayedReport(key, mid.ToString, item.TableKey, otr, isChatRoom)
                            End If
                        End If
                    Next
                    ' Runs only after all tables are reported, so an exception partway through
                    ' leaves the key for a later attempt.
                    UnreadMessageCollection.Remove(key)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the displayed report, marks the comma-separated ids as read in the given table, and
    ''' queues offline read records when the client is offline.
    ''' </summary>
    Public Shared Sub SendDisplayedReport([to] As String, mid As String, tableName As String, Optional isOTR As Boolean = False, Optional isChatRoom As Boolean = False)
        Dim userID As Long
        Try
            SendDisplayedReport(New Jid([to]), mid, tableName, isOTR, isChatRoom)
            ' Conference addresses have no user id, so userID stays 0 for them and offline records
            ' are skipped.
            If Not [to].Contains("conference.") Then
                userID = Modcommon.UserID([to])
            End If
            Dim midArr As String() = mid.Split(","c)
            OMLOGDB.UpdateUnreadMessages(tableName, userID, midArr)
            ' Offline records are written one per id, and only for a one-to-one contact whose user
            ' id resolved above zero.
            If Not ExClient.Client.Authenticated AndAlso userID > 0 Then
                Dim mids As New List(Of OMDB.DTO.OfflineReadMessageIds)
                For Each item As String In midArr
                    mids.Add(New OMDB.DTO.OfflineReadMessageIds With {
                        .UserID = userID,
                        .MessageID = item,
                        .MessageReadDate = Now,
                        .TableName = tableName
                    })
                Next
                If mids.Count > 0 Then
                    OMLOGDB.AddOfflineReadMessageIds(mids)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The message type comes from the bare address: one containing "conference." is sent as
    ''' groupchat, any other as chat. The table, OTR and chatroom attributes are added only when
    ''' set.
    ''' </summary>
    Public Shared Sub SendDisplayedReport([to] As Jid, mid As String, Optional tableName As String = "", Optional isOTR As Boolean = False, Optional isChatRoom As Boolean = False)
        Try
            Dim msg As New protocol.client.Message
            If Not [to].Bare.Contains("conference.") Then
                msg.Type = protocol.client.MessageType.chat
            Else
                msg.Type = protocol.client.MessageType.groupchat
            End If
            msg.To = [to]
            msg.From = ExClient.Client.MyJid
            If Not String.IsNullOrEmpty(tableName) Then
                msg.SetAttribute("mtable", tableName)
            End If
            If isOTR Then
                msg.SetAttribute("otr", "1")
            End If
            If isChatRoom Then
                msg.SetAttribute("chatroom", "1")
            End If

            msg.XEvent = New protocol.x.Event
            msg.XEvent.Displayed = True
            msg.XEvent.Id = mid
            ExClient.Client.Send(msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ' isChatroom is specified as followings. true case, it is chatroom. false case, it is groupchat or single chat.
    Public Shared Sub SendAcknowledgeReport([to] As Jid, mid As String, Optional tableName As String = "", Optional isOTR As Boolean = False, Optional isGroupChat As Boolean = False, Optional isChatroom As Boolean = False, Optional remoteServerID As Long = 0)
        Try
            Dim msg As New protocol.client.Message
            If isChatroom OrElse isGroupChat Then
                msg.Type = protocol.client.MessageType.groupchat
                If isChatroom Then
                    msg.SetAttribute("chatroom", "1")
                    If remoteServerID > 0 Then
                        msg.SetAttribute("remoteserver", "1")
                        msg.SetAttribute("rsid", remoteServerID)
                    End If
                End If
            Else
                msg.Type = protocol.client.MessageType.chat
            End If

            msg.To = [to]
            msg.From = ExClient.Client.MyJid
            If Not String.IsNullOrEmpty(tableName) Then
                msg.SetAttribute("mtable", tableName)
            End If
            If isOTR Then
                msg.SetAttribute("otr", "1")
            End If
            msg.XEvent = New protocol.x.Event
            msg.XEvent.Acknowledge = True
            msg.XEvent.Id = mid
            ExClient.Client.Send(msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends an acknowledged report, then updates the unread rows. The last argument to the Jid
    ''' overload is False for isManualSend, so the sack attribute is never set from here.
    ''' </summary>
    Public Shared Sub SendAcknowledgedReport([to] As String, mid As String, tableName As String, Optional isOTR As Boolean = False, Optional isChatRoom As Boolean = False, Optional remoteServerID As Long = 0)
        Dim userID As Long
        Try
            Dim groupChatKey As String = String.Empty
            SendAcknowledgedReport(New Jid([to]), mid, tableName, isOTR, False, isChatRoom, remoteServerID)
            If Not [to].Contains("conference.") Then
                userID = Modcommon.UserID([to])
            End If
            ' A zero user id, whether from a conference address or an unresolved contact, means
            ' the raw address is stored as the group chat key instead.
            If userID = 0 Then
                groupChatKey = [to]
            End If
            Dim midArr As String() = mid.Split(","c)
            OMLOGDB.UpdateUnreadMessages(tableName, userID, midArr, False, True, True)
            ' OTR messages are never queued offline. The user id is passed as text, and
            ' SaveOfflineMessageIDs converts it back with CLng.
            If Not isOTR AndAlso Not ExClient.Client.Authenticated Then
                SaveOfflineMessageIDs(CStr(userID), mid, tableName, False, True, groupChatKey, isChatRoom)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stores one offline read record holding the whole messageID string unsplit. Any exception,
    ''' including a failed CLng on a non-numeric userID, is ignored without logging.
    ''' </summary>
    Public Shared Sub SaveOfflineMessageIDs(userID As String, messageID As String, tableName As String, Optional isAcknowledge As Boolean = False, Optional isAcknowledged As Boolean = False, Optional groupChatKey As String = "", Optional isChatRoom As Boolean = False, Optional type As String = "")
        Try
            OMLOGDB.AddOfflineReadMessageIds(New OMDB.DTO.OfflineReadMessageIds With {
                .UserID = CLng(userID),
                .MessageID = messageID,
                .MessageReadDate = Now,
                .TableName = tableName,
                .IsAcknowledge = isAcknowledge,
                .IsAcknowledged = isAcknowledged,
                .GroupChatKey = groupChatKey,
                .IsChatRoom = isChatRoom,
                .Type = type
            })
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Conference addresses are sent as groupchat to the room's bare address plus this client's
    ''' display name as the resource. Other addresses keep the given Jid and are sent as chat.
    ''' </summary>
    Public Shared Sub SendAcknowledgedReport([to] As Jid, mid As String, Optional tableName As String = "", Optional isOTR As Boolean = False, Optional isManualSend As Boolean = False, Optional isChatRoom As Boolean = False, Optional remoteServerID As Long = 0)
        Try
            Dim msg As New protocol.client.Message
            If [to].Server.Contains("conference.") Then
                msg.Type = protocol.client.MessageType.groupchat
                If isChatRoom Then
                    msg.SetAttribute("chatroom", "1")
                    If remoteServerID > 0 Then
                        msg.SetAttribute("remoteserver", "1")
                        msg.SetAttribute("rsid", remoteServerID)
                    End If
                End If
                ' Replaces only the local copy of the parameter, so the caller's Jid is unchanged.
                [to] = New Jid(String.Format("{0}/{1}", [to].Bare, ExClient.Client.Displayname))
            Else
                msg.Type = protocol.client.MessageType.chat
            End If
            msg.To = [to]
            msg.From = ExClient.Client.MyJid
            If Not String.IsNullOrEmpty(tableName) Then
                msg.SetAttribute("mtable", tableName)
            End If
            If isOTR Then
                msg.SetAttribute("otr", "1")
            End If
            ' isManualSend only adds the sack attribute and does not change the recipient or type.
            If isManualSend Then
                msg.SetAttribute("sack", "1")
            End If
            msg.XEvent = New protocol.x.Event
            msg.XEvent.Acknowledged = True
            msg.XEvent.Id = mid
            ExClient.Client.Send(msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Answers an incoming message with a displayed report. Messages without a body are ignored.
    ''' </summary>
    Public Shared Sub SendDisplayedReport(msg As protocol.client.Message)
        Try
            If msg.Body Is Nothing Then Return
            Dim tableName As String = String.Empty

            ' A dt attribute takes precedence over mtable. It is parsed as a UTC date, converted
            ' to local time, and mapped to a table name by CTableName. Without either attribute
            ' the table name stays empty, and no mtable attribute is sent.
            If msg.HasAttribute("dt") Then
                tableName = OMLOGDB.CTableName(StringHelper.UTCFormatDate(msg.GetAttribute("dt")).ToLocalTime)
            ElseIf msg.HasAttribute("mtable") Then
                tableName = msg.GetAttribute("mtable")
            End If

            Dim jid As Jid = msg.From
            ' A sender with no server part is resolved to the stored user's JKey, and the original
            ' address is kept if no user is found.
            If msg.From.Server Is Nothing Then
                Dim user As User = UserCollection.GetUser(CInt(Modcommon.UserID(msg.From)))
                If user IsNot Nothing Then
                    jid = user.JKey
                End If
            End If

            Dim isOtr As Boolean
            ' Only the exact value "1" counts as set, both here and for chatroom below.
            If msg.HasAttribute("otr") AndAlso msg.GetAttribute("otr") = "1" Then isOtr = True

            Dim isChatRoom As Boolean
            If msg.HasAttribute("chatroom") AndAlso msg.GetAttribute("chatroom") = "1" Then isChatRoom = True

            SendDisplayedReport(jid, Actions.GetMessageID(msg), tableName, isOtr, isChatRoom)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub SendDeliveryReport([to] As Jid, mid As String, Optional tableName As String = "")
        Try
            Dim msg As New protocol.client.Message
            msg.Type = protocol.client.MessageType.chat
            msg.To = [to]
            msg.From = ExClient.Client.MyJid

            If Not String.IsNullOrEmpty(tableName) Then
                msg.SetAttribute("mtable", tableName)
            End If

            msg.XEvent = New protocol.x.Event
            msg.XEvent.Delivered = True
            msg.XEvent.Id = mid
            ExClient.Client.Send(msg)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Answers with a delivery report only for chat or headline messages that have a body.
    ''' </summary>
    Public Shared Sub SendDeliveryReport(msg As protocol.client.Message)
        Try
            If (msg.Type <> protocol.client.MessageType.chat AndAlso msg.Type <> protocol.client.MessageType.headline) OrElse msg.Body Is Nothing Then Return
            Dim mid As String
            ' When a replace element is present, the delivery refers to the id on that element
            ' instead of the message's own id.
            If msg.SelectSingleElement("replace") IsNot Nothing Then
                mid = msg.SelectSingleElement("replace").GetAttribute("id")
            Else
                mid = msg.Id
            End If

            Dim tableName As String = String.Empty
            If msg.HasAttribute("dt") Then
                tableName = OMLOGDB.CTableName(StringHelper.UTCFormatDate(msg.GetAttribute("dt")).ToLocalTime)
            ElseIf msg.HasAttribute("mtable") Then
                tableName = msg.GetAttribute("mtable")
            End If

            Dim jid As Jid = msg.From
            If msg.From.Server Is Nothing Then
                Dim user As User = UserCollection.GetUser(CInt(Modcommon.UserID(msg.From)))
                If user IsNot Nothing Then
                    jid = user.JKey
                End If
            End If
            ' The Jid overload always sends with the chat type, whatever the address.
            SendDeliveryReport(jid, mid, tableName)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes one message from the acknowledgement-pending collection and can mark it seen. Only
    ''' when no pending entries remain for the key does it refresh the recent tab row, clear its
    ''' orange highlight and reset the chat tab color. Exceptions are ignored.
    ''' </summary>
    Public Shared Sub UpdateAcknowledgement(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal messageID As String, ByVal tableName As String, Optional ByVal isSetSeenMessage As Boolean = True)
        Try
            AckUnreadMessageCollection.RemoveMessage(xArg.Key, messageID, tableName)
            If isSetSeenMessage Then
                cMaster.SetSeenMessage(xArg, messageID)
            End If

            If Not AckUnreadMessageCollection.CheckUserExists(xArg.Key) Then
                My.Forms.frmUsers.ChangeRecentTabUserGrid(xArg.Key, True, String.Empty, xArg.IsGroupChat, xArg.IsChatRoom, False, False, "", False, "", False, "", False, False, Nothing, "", False, True, False, False, False, False, False)
                My.Forms.frmUsers.ClearRecentTabOrangecolor(xArg.Key, xArg.IsGroupChat, xArg.IsChatRoom)
                cMaster.SetTabColor(xArg)
            End If
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Drops every pending acknowledgement for the key and then clears the recent tab highlight if
    ''' the collection reports the key gone. Exceptions are ignored.
    ''' </summary>
    Public Shared Sub ClearAcknowledgement(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs)
        Try
            AckUnreadMessageCollection.Remove(xArg.Key)
            If Not AckUnreadMessageCollection.CheckUserExists(xArg.Key) Then
                My.Forms.frmUsers.ClearRecentTabOrangecolor(xArg.Key, xArg.IsGroupChat, xArg.IsChatRoom)
            End If
        Catch ex As Exception
        End Try
    End Sub
End Class

''' <summary>
''' Dispatches incoming elements to handlers registered under a plugin id, which is matched against
''' the element's pluginid attribute.
''' </summary>
Friend NotInheritable Class MessageGrabber

    Public Delegate Sub ElementDelegate(msg As protocol.Element)

    ''' <summary>
    ''' Maps a plugin id string to an ElementDelegate. It is also the lock object, and RemoveAll
    ''' sets it to Nothing.
    ''' </summary>
    Friend Shared m_grabbing As Hashtable = New Hashtable

    Public Shared Sub Add(key As String, funDelegate As ElementDelegate)
        SyncLock m_grabbing
            ' A key that is already registered keeps its first delegate, and the new one is
            ' ignored.
            If m_grabbing.ContainsKey(key) Then
                Return
            End If
        End SyncLock
        SyncLock m_grabbing
            m_grabbing.Add(key, funDelegate)
        End SyncLock
    End Sub

    Public Shared Sub Remove(key As String)
        ' After RemoveAll the table is Nothing, so this returns without doing anything.
        If m_grabbing Is Nothing Then Return
        SyncLock m_grabbing
            If m_grabbing.ContainsKey(key) Then
                m_grabbing.Remove(key)
            End If
        End SyncLock
    End Sub

    Public Shared Sub RemoveAll()
        If m_grabbing Is Nothing Then Return
        SyncLock m_grabbing
            m_grabbing.Clear()
            ' Once this runs, OnElement and Remove return early for the rest of the session.
            m_grabbing = Nothing
        End SyncLock
    End Sub

    Public Shared Sub OnElement(msg As protocol.Element)
        Try
            If msg Is Nothing Then Return
            If m_grabbing Is Nothing Then Return
            SyncLock m_grabbing
                If msg.HasAttribute("pluginid") Then
                    ' The Hashtable indexer returns Nothing for an unknown key, so elements with
                    ' unregistered plugin ids are dropped.
                    Dim del As ElementDelegate = CType(m_grabbing(msg.GetAttribute("pluginid")), ElementDelegate)
                    If del IsNot Nothing Then
                        ' The delegate runs while the lock is held, so handlers block Add and
                        ' Remove until they return.
                        del(msg)
                    End If
                End If
            End SyncLock
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class

''' <summary>
''' Adds mousewheel support to controls that don't already have builtin support...
''' </summary>
Public Class MouseWheelRedirector
    Implements IMessageFilter

    ''' <summary>
    ''' Mirrors whether the shared instance is currently installed as an application message filter.
    ''' </summary>
    Private Shared _active As Boolean = False

    Public Shared Property Active As Boolean
        Get
            Return _active
        End Get
        Set(value As Boolean)
            ' Acts only when the value changes. Turning it off removes the filter but keeps the
            ' instance, so re-enabling reinstalls the same object and its existing event handlers
            ' stay valid.
            If _active <> value Then
                _active = value
                If _active Then
                    If instance Is Nothing Then
                        instance = New MouseWheelRedirector
                    End If
                    Application.AddMessageFilter(instance)
                    Return
                End If
                If instance IsNot Nothing Then
                    Application.RemoveMessageFilter(instance)
                End If
            End If
        End Set
    End Property

    Private Shared instance As MouseWheelRedirector = Nothing
    Private Shared _webBrowserHashtable As Hashtable = New Hashtable

    Private Shared _key As String

    ''' <summary>
    ''' Turns the filter on if needed, then tracks the control through its enter, leave and dispose
    ''' events. Attach must activate first, because instance is created only by the Active setter.
    ''' </summary>
    Public Shared Sub Attach(control As Control)
        Try
            'Ensure hook is active
            If Not _active Then
                Active = True
            End If

            'Watch this control
            AddHandler control.MouseEnter, AddressOf instance.ControlMouseEnter
            AddHandler control.MouseLeave, AddressOf instance.ControlMouseLeaveOrDisposed
            AddHandler control.Disposed, AddressOf instance.ControlMouseLeaveOrDisposed
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub Detach(control As Control)
        Try
            If instance Is Nothing Then
                Return
            End If
            RemoveHandler control.MouseEnter, AddressOf instance.ControlMouseEnter
            RemoveHandler control.MouseLeave, AddressOf instance.ControlMouseLeaveOrDisposed
            RemoveHandler control.Disposed, AddressOf instance.ControlMouseLeaveOrDisposed

            ' Clears the tracked target so later wheel messages are not forwarded to a detached
            ' control.
            If instance.currentControl Is control Then
                instance.currentControl = Nothing
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Registers a WebBrowser under a key. The key is written into the document title, and
    ''' PreFilterMessage later reads that title to look up the stored inner window handle.
    ''' </summary>
    Public Shared Sub Attach(key As String, control As System.Windows.Forms.WebBrowser)

        'Ensure hook is active
        If Not _active Then
            Active = True
        End If

        Try

            If control.IsDisposed Then Return

            ' Detaching an existing key first avoids the duplicate-key exception from
            ' Hashtable.Add below.
            If _webBrowserHashtable.Contains(key) Then Detach(key, control)

            Dim wb As HtmlDocument = control.Document
            wb.Title = key
            _key = key
            Dim hWnd As IntPtr = control.Handle
            ' Walks the window chain Shell Embedding, Shell DocObject View, Internet
            ' Explorer_Server to reach the inner window that scrolls the page. Each call searches
            ' the children of the handle the previous call found.
            hWnd = FindWindowEx(hWnd, IntPtr.Zero, "Shell Embedding", Nothing)
            hWnd = FindWindowEx(hWnd, IntPtr.Zero, "Shell DocObject View", Nothing)
            hWnd = FindWindowEx(hWnd, IntPtr.Zero, "Internet Explorer_Server", Nothing)

            'Watch this control

            AddHandler wb.MouseMove, AddressOf instance.webControl_MouseMove
            AddHandler wb.MouseLeave, AddressOf instance.webControl_MouseLeave
            _webBrowserHashtable.Add(key, hWnd)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Forgets the key's window handle and, if the document is still available, unhooks the mouse
    ''' events and stops tracking any document.
    ''' </summary>
    Public Shared Sub Detach(key As String, control As System.Windows.Forms.WebBrowser)
        Try
            If _webBrowserHashtable.ContainsKey(key) Then
                _webBrowserHashtable.Remove(key)
            End If

            If instance Is Nothing OrElse control Is Nothing OrElse control.IsDisposed OrElse control.Document Is Nothing Then
                Return
            End If

            Dim wb As HtmlDocument = control.Document
            RemoveHandler wb.MouseMove, AddressOf instance.webControl_MouseMove
            RemoveHandler wb.MouseLeave, AddressOf instance.webControl_MouseLeave
            instance.currentWebDocument = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Function webControl_MouseMove(sender As Object, e As HtmlElementEventArgs) As Boolean
        Try
            Dim document As HtmlDocument = CType(sender, HtmlDocument)
            ' As with ordinary controls, a focused document already gets wheel input, so it is
            ' tracked only when unfocused.
            If Not document.Focused Then
                currentWebDocument = document
            Else
                currentWebDocument = Nothing
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Private Function webControl_MouseLeave(sender As Object, e As HtmlElementEventArgs) As Boolean
        Try
            ' Clears tracking only when the document being left is the one tracked, so a leave
            ' from another document does not cancel the current target.
            If currentWebDocument Is sender Then
                Dim document As HtmlDocument = CType(sender, HtmlDocument)
                currentWebDocument = Nothing
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    <DllImport("user32.dll")>
    Private Shared Function SendMessage(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll")>
    Public Shared Function FindWindowEx(hwndParent As IntPtr, hwndChildAfter As IntPtr, className As String, windowName As String) As IntPtr
    End Function


    ''' <summary>
    ''' The unfocused control under the mouse, set on enter and cleared on leave, dispose or detach.
    ''' </summary>
    Private currentControl As Control
    ''' <summary>
    ''' The unfocused browser document under the mouse. PreFilterMessage checks it before
    ''' currentControl.
    ''' </summary>
    Private currentWebDocument As HtmlDocument

    ''' <summary>
    ''' Windows message id for a mouse wheel turn, the only message this filter intercepts.
    ''' </summary>
    Private Const WM_MOUSEWHEEL As Integer = &H20A


    ''' <summary>
    ''' Private so that the Active setter is the only place the single shared instance is created.
    ''' </summary>
    Private Sub New()
    End Sub

    Private Sub ControlMouseEnter(sender As Object, e As EventArgs)
        Dim ctrl As Control = CType(sender, Control)
        ' A focused control already receives wheel messages itself, so it is tracked only when
        ' unfocused.
        If Not ctrl.Focused Then
            currentControl = ctrl
        Else
            currentControl = Nothing
        End If
    End Sub

    Private Sub ControlMouseLeaveOrDisposed(sender As Object, e As EventArgs)
        If currentControl Is sender Then
            currentControl = Nothing
        End If
    End Sub

    Public Function PreFilterMessage(ByRef m As System.Windows.Forms.Message) As Boolean Implements IMessageFilter.PreFilterMessage

        Try
            ' With nothing tracked, every message is passed through unchanged.
            If currentControl Is Nothing AndAlso currentWebDocument Is Nothing Then Return False

            If m.Msg = WM_MOUSEWHEEL Then
                'Scrollwheel being turned, send to currentControl
                If currentWebDocument IsNot Nothing Then
                    ' The document title holds the attach key. An unknown title gives a zero
                    ' handle, and the message is still forwarded to it.
                    Dim t As Object = _webBrowserHashtable(currentWebDocument.Title)
                    Dim hWnd As IntPtr = If(t Is Nothing, IntPtr.Zero, CType(t, IntPtr))
                    SendMessage(hWnd, m.Msg, m.WParam, m.LParam)
                Else
                    SendMessage(currentControl.Handle, m.Msg, m.WParam, m.LParam)
                End If
                ' Returning True consumes the original wheel message, so only the forwarded copy
                ' is handled.
                Return True
            End If
            Return False
        Catch ex As Exception
            currentWebDocument = Nothing
            currentControl = Nothing
        End Try


    End Function

End Class
