' Updates the status bullets and acknowledgement markers of messages in the embedded chat browser,
' and injects the CSS and JavaScript that the chat documents use. The delivered, server-delivered
' and seen setters all pass through ChangeBulletStatus. It reads the bullet's current image class
' and decides whether the requested class may replace it, rewriting that class for edited, sealed
' or locked bullets. Most setters then refresh the recent-users list through frmUsers when
' RECENT_TAB_SELECTED is set, and some also save the state to the database. The style methods add
' style sheets in order, so sheets appended later override the first one.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Security.Permissions
Imports System.Text.RegularExpressions
Imports System.Threading
Imports NHunspellExtender
Imports OM.Client
Imports OM.Common
Imports OM.DragDrop
Imports OM.ChatCommands
Imports OM.File
Imports OM.OMDB
Imports OM.Packet
Imports OM.Plugin
Imports OM.RD
Imports OM.Snip
Imports OM.User
Imports PrivoRio.Gallery
Imports PrivoRio.Plugin
Imports PrivoRio.RDPro
Imports mshtml
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json
Imports System.Security.Cryptography
Imports NAudio.Wave

Partial Public Class ChatMaster
    Inherits Details

#Region "Chat Bullet Status"

    ''' <summary>
    ''' Finds the container "b_" plus id and reads the lowercased class of its first img. The
    ''' current class decides whether the requested className is dropped, rewritten or applied.
    ''' Error and deleted bullets are final. Non-error requests also stop at exactly read, lock or
    ''' edit, and in group chats or rooms they stop at the design's default group status. If the
    ''' container has no img, the indexing throws and the catch logs it.
    ''' </summary>
    Private Sub ChangeBulletStatus(xArg As ExtendsChatArgs, id As String, className As String)
        Try
            ' Does nothing once the browser is disposed.
            If IsWebBrowserDisposed(True) Then Exit Sub
            Dim objWebChat = webChat.Document.GetElementById(String.Format("b_" & id))
            If objWebChat Is Nothing Then Exit Sub

            Dim isError As Boolean = className.Equals("error")
            Dim currentBulletStatus As String = objWebChat.GetElementsByTagName("img")(0).GetAttribute("className").ToLower()
            If currentBulletStatus.Contains("error") Then Exit Sub
            If currentBulletStatus.Contains("delete") Then Exit Sub
            ' Error requests skip these downgrade checks, so an error can replace any bullet that
            ' is not already error or deleted.
            If Not isError Then
                If currentBulletStatus = "read" OrElse currentBulletStatus = "lock" OrElse currentBulletStatus = "edit" Then Exit Sub
                If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                    If currentBulletStatus = Modcommon.ICHAT_DESIGN.GetGroupChatDefaultMessageStatus Then Exit Sub
                End If
            End If

            ' Exactly "edit" already returned for non-error requests, so this branch sees combined
            ' classes such as "edit-server-delivered", or error requests. For example, current
            ' "edit-server-delivered" with request "delivered" becomes "edit-delivered", and an
            ' error request becomes "edit".
            If currentBulletStatus.Contains("edit") Then
                Select Case className
                    Case "delivered"
                        className = "edit-delivered"
                    Case "server-delivered"
                        className = "edit-server-delivered"
                    Case Else
                        className = "edit"
                End Select
            End If

            ' For sealed chats, a current plain non-delivered, server-delivered or delivered
            ' bullet maps lock-* requests back to the plain form, and anything else to read. For
            ' example, current "delivered" with request "lock-delivered" gives "delivered".
            If xArg.IsSeal Then
                Dim canchange As Boolean
                Select Case currentBulletStatus
                    Case "non-delivered", "server-delivered", "delivered"
                        canchange = True
                End Select

                If canchange Then
                    Select Case className
                        Case "lock-delivered"
                            className = "delivered"
                        Case "lock-server-delivered"
                            className = "server-delivered"
                        Case Else
                            className = "read"
                    End Select
                End If
            Else
                ' For other chats, a current lock-* bullet keeps the lock prefix. For example,
                ' current "lock-server-delivered" with request "delivered" gives "lock-delivered",
                ' and a request of "read" gives "lock".
                Dim canchange As Boolean
                Select Case currentBulletStatus
                    Case "lock-non-delivered", "lock-server-delivered", "lock-delivered"
                        canchange = True
                End Select

                If canchange Then
                    Select Case className
                        Case "delivered"
                            className = "lock-delivered"
                        Case "server-delivered"
                            className = "lock-server-delivered"
                        Case Else
                            className = "lock"
                    End Select
                End If
            End If

            ' An error left unmapped by the steps above also appends error_bullet to the
            ' container's existing class.
            If className = "error" Then
                objWebChat.SetAttribute("classname", $"{objWebChat.GetAttribute("classname")} error_bullet")
            End If
            ' Replaces the whole bullet content with a fresh image carrying the final class.
            objWebChat.InnerHtml = HtmlHelper.GetBulletImage("", className)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Set Delivered message status for the specific user.
    ''' </summary>
    ''' <param name="xArg"></param>
    ''' <param name="id">Message id.</param>
    ''' <param name="isSameUser">Default is false.</param>
    Public Sub SetDeliveredMessage(xArg As ExtendsChatArgs, id As String, Optional tableName As String = "", Optional isSameUser As Boolean = False, Optional saveToDb As Boolean = True)
        ' Sealed chats only change the bullet and refresh the recent list, and they never write to
        ' the database. Otherwise, isSameUser skips the bullet change and the recent-list refresh,
        ' but the database save still runs when saveToDb is true.
        Try
            If xArg.IsSeal Then
                If Not isSameUser Then ChangeBulletStatus(xArg, id, "lock-delivered")
                If RECENT_TAB_SELECTED Then frmUsers.UpdateMessageDeliveryStatus(xArg.Key, True, True, False, False)
                Exit Sub
            End If

            If Not isSameUser Then ChangeBulletStatus(xArg, id, "delivered")
            If saveToDb Then
                UpdateDeliveredMessage(xArg.ToUser.UserId, id, tableName)
            End If

            If isSameUser Then Exit Sub
            If RECENT_TAB_SELECTED Then frmUsers.UpdateMessageDeliveryStatus(xArg.Key, True, True, False, False)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Set Delivered message status for the specific group.
    ''' </summary>
    ''' <param name="ids">Message ids.</param>
    ''' <param name="isSameUser">Default is false.</param>
    Public Sub SetDeliveredMessage(xArg As ExtendsChatArgs, ids() As String, Optional tableName As String = "", Optional isSameUser As Boolean = False, Optional saveToDb As Boolean = True)
        ' Each id goes through the single-id overload, which catches and logs its own errors, so
        ' one failing id does not stop the rest. Passing Nothing for ids throws on enumeration and
        ' is logged here.
        Try
            For Each id In ids
                SetDeliveredMessage(xArg, id, tableName, isSameUser, saveToDb)
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub SetServerDeliveredMessage(xArg As ExtendsChatArgs, id As String, tableName As String, Optional isError As Boolean = False, Optional saveToDb As Boolean = True)
        ' Sealed chats set either error or lock-server-delivered on the bullet and skip the
        ' database. Other chats turn a null tableName into an empty string before saving, and they
        ' save only when ToUser is set.
        Try
            If xArg.IsSeal Then
                ChangeBulletStatus(xArg, id, IIf(isError, "error", "lock-server-delivered"))
                If RECENT_TAB_SELECTED Then frmUsers.UpdateMessageDeliveryStatus(xArg.Key, True, False, True, False)
                Exit Sub
            End If

            If tableName Is Nothing Then tableName = String.Empty
            ' The Boolean third argument resolves to the overload that takes isError, and that
            ' overload only changes the bullet.
            Call SetServerDeliveredMessage(xArg, id, isError)
            If xArg.ToUser IsNot Nothing Then
                If saveToDb Then UpdateServerDeliveredMessage(xArg.ToUser.UserId, id, tableName)
            End If

            If RECENT_TAB_SELECTED Then frmUsers.UpdateMessageDeliveryStatus(xArg.Key, True, False, True, False)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Set ServerDelivered message status for the specific user.
    ''' </summary>
    ''' <param name="xArg"></param>
    ''' <param name="id">Message id.</param>
    ''' <param name="isError">Default is false</param>
    Public Sub SetServerDeliveredMessage(xArg As ExtendsChatArgs, id As String, Optional isError As Boolean = False)
        Try
            ChangeBulletStatus(xArg, id, IIf(isError, "error", "server-delivered"))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Set acknowledged message status for the specific user.
    ''' </summary>
    ''' <param name="xArg"></param>
    ''' <param name="messageID"></param>
    ''' <param name="displayName"></param>
    ''' <param name="tableName">Message tablename.</param>
    Public Sub SetAcknowledgementMessage(xArg As ExtendsChatArgs, messageID As String, Optional tableName As String = "", Optional isOTR As Boolean = False, Optional displayName As String = "", Optional isDisplayOnly As Boolean = False, Optional saveToDb As Boolean = True)
        ' If the ack marker "a_" plus id already exists, a page script updates it and the method
        ' stops, without saving or unread tracking. Otherwise the marker is built. When
        ' displayName equals the client's own display name, the sender classes are used and no ack
        ' button is shown. isDisplayOnly stops after drawing, and OTR messages or saveToDb False
        ' skip the database.
        Try

            If webChat.Document.GetElementById($"a_{messageID}") IsNot Nothing Then
                webChat.Document.InvokeScript("updateacknowledgement", New String() {messageID, "r-active", "r-inactive"})
                Exit Sub
            End If

            Dim buttonCode As String = Modcommon.ICHAT_DESIGN.GetAckButton(xArg, messageID, tableName)
            Dim ackClass As String = "r-inactive"
            Dim ackStatusClass As String = String.Empty
            If displayName = Client().Displayname Then
                ackClass = "s-inactive"
                ackStatusClass = "ack-s-status"
                buttonCode = String.Empty
            End If
            InsertAckStatus(xArg, ackClass, messageID, tableName, ackStatusClass, buttonCode, displayName)
            If isDisplayOnly Then Exit Sub

            If Not isOTR AndAlso saveToDb Then
                ' Group chats and rooms save under the chat key, while one-to-one chats save under
                ' the recipient's user id.
                If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                    UpdateGroupChatAcknowledgementMessage(xArg.Key, messageID, tableName, True, False, True, True, False)
                Else
                    UpdateAcknowledgementMessage(xArg.ToUser.UserId, messageID, tableName, True, False, True, True)
                End If
            End If

            ' Non-room chats always take this branch. Rooms take it only when this window is not
            ' active. The message is queued as an unread acknowledgement, and the tab and recent
            ' row are highlighted.
            If Not frmMain.CheckWindowActive(CStr(Handle)) OrElse Not xArg.IsChatRoom Then
                AckUnreadMessageCollection.Add(xArg.Key, messageID, tableName, isOTR)
                SetTabColor(xArg)
                'Set recent tab user row to orange color if its not selected
                frmUsers.SetRecentTabToOrangecolor(xArg.Key)

                If xArg.IsChatRoom Then
                    xArg.NewMessageExists = True
                End If
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A message still waiting in AckUnreadMessageCollection keeps its bullet. Otherwise sealed
    ''' chats show lock and others show read, and errors are discarded without logging.
    ''' </summary>
    Public Sub SetSeenMessage(xArg As ExtendsChatArgs, id As String)
        Try
            If Not AckUnreadMessageCollection.CheckMessageExists(xArg.Key, id) Then ChangeBulletStatus(xArg, id, IIf(xArg.IsSeal, "lock", "read"))
        Catch ex As Exception
        End Try
    End Sub

    Public Sub SetSeenMessage(xArg As ExtendsChatArgs, ids() As String, Optional tableName As String = "", Optional isAcknowledged As Boolean = False, Optional displayName As String = "")
        Try
            ' Each id is marked seen and removed from the unread list, and then all ids are
            ' removed from the orange collection in one call.
            For Each id In ids
                SetSeenMessage(xArg, id)

                RemoveUnReadMessageID(xArg, id)
            Next
            OrangeMessageCollection.Remove(xArg.Key, ids)

            If xArg.IsSeal Then
                If RECENT_TAB_SELECTED Then frmUsers.UpdateMessageDeliveryStatus(xArg.Key, False, False, False, False)
                Exit Sub
            End If

            If RECENT_TAB_SELECTED Then frmUsers.UpdateMessageDeliveryStatus(xArg.Key, False, False, False, False)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Style Sheet"


    ''' <summary>
    ''' Raises SetStyleSheet so handlers can style the browser, then resets the current chat's
    ''' previous-sender and previous-date markers.
    ''' </summary>
    Public Sub LoadStyleSheet(wBrowser As WebBrowser)
        Try
            RaiseEvent SetStyleSheet(wBrowser)

            ClearPrevData(GetExtendsArg())
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub AppendStyleSheet()
        Try
            ' Default black-like font colors are replaced with the theme foreground color. The
            ' check is case-insensitive only for the word black.
            If CHAT_FONT_COLOR = "#000000" _
                OrElse CHAT_FONT_COLOR = "#D4D4D4" _
                OrElse CHAT_FONT_COLOR.ToLower = "black" Then
                CHAT_FONT_COLOR = FromColor(FORE_COLOR)
            End If

            Dim headTag As IHTMLDocument2 = webChat.Document.DomDocument
            ' Inserting at styleSheets.length appends the sheet last, so its rules override
            ' earlier sheets of equal specificity. The compact-view sheet is appended after it and
            ' overrides both.
            Dim styleSheet As IHTMLStyleSheet2 = (headTag.createStyleSheet("", headTag.styleSheets.length))
            styleSheet.cssText =
                GetThemeCSS() & vbNewLine &
                Modcommon.ICHAT_DESIGN.GetThemeCSS &
                Modcommon.ICHAT_TABS.GetOverlayCSS &
                vbNewLine &
                Modcommon.ICHAT_TABS.GetSlimScrollBarCSS

            If COMPACT_CHAT_VIEW Then
                styleSheet = (headTag.createStyleSheet("", headTag.styleSheets.length))
                styleSheet.cssText = GetFontCSSCompactView()
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The font CSS is appended as the last sheet, and the same font is then applied to the send
    ''' box.
    ''' </summary>
    Private Sub AppendFontStyle()
        Try
            Dim headTag As IHTMLDocument2 = webChat.Document.DomDocument
            Dim styleSheet As IHTMLStyleSheet2 = (headTag.createStyleSheet("", headTag.styleSheets.length))
            styleSheet.cssText = GetFontCSS()

            SetFontStyleToSendBox()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub SetFontStyleToSendBox()
        Try
            ' Runs only when both the family and the size are set. The size is parsed with the
            ' current culture and read as pixels, and a non-numeric size throws and is logged.
            If Not String.IsNullOrEmpty(CHAT_BUBBLE_FONTFAMILY) AndAlso
                Not String.IsNullOrEmpty(CHAT_BUBBLE_FONTSIZE) Then
                txtSend.Font = New System.Drawing.Font(CHAT_BUBBLE_FONTFAMILY, Convert.ToSingle(CHAT_BUBBLE_FONTSIZE), Drawing.GraphicsUnit.Pixel)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub AssignStyleSheet(wBrowser As WebBrowser)
        Try
            Dim name As String = wBrowser.Name

            Dim headTag As IHTMLDocument2 = wBrowser.Document.DomDocument
            ' This base sheet is inserted at index 0, so sheets appended later by AppendStyleSheet
            ' or AppendFontStyle override it.
            Dim styleSheet As IHTMLStyleSheet = headTag.createStyleSheet("", 0)

            ' Only the browser named webchat, matched case-insensitively, gets the full theme,
            ' emoji and tab CSS. Other browsers get only the base styles.
            If name.ToLower.Equals("webchat") Then
                'create embedded stylesheet       
                styleSheet.cssText = HtmlHelper.GetStyles & vbNewLine &
                    Emojicss.GetEmojiMenuCSS & vbNewLine &
                    Modcommon.ICHAT_TABS.GetChatTabsCSS & vbNewLine &
                    Modcommon.ICHAT_DESIGN.GetWebTabCSS & GetThemeCSS & vbNewLine &
                    Modcommon.ICHAT_DESIGN.GetThemeCSS & vbNewLine &
                    GetButtonStyles()
            Else
                'create embedded stylesheet       
                styleSheet.cssText = HtmlHelper.GetStyles
            End If

            ' Compact view resets the font color to the theme foreground and appends its font
            ' sheet after the base sheet.
            If COMPACT_CHAT_VIEW Then
                'set default font color
                CHAT_FONT_COLOR = FromColor(FORE_COLOR)
                styleSheet = headTag.createStyleSheet("", headTag.styleSheets.length)
                styleSheet.cssText = GetFontCSSCompactView()
            End If

            'Add to head
            Dim headElement As HtmlElement = wBrowser.Document.GetElementsByTagName("head")(0)
            Dim scriptEl As HtmlElement = wBrowser.Document.CreateElement("script")
            Dim element As IHTMLScriptElement = scriptEl.DomElement
            ' Only webchat receives the full script bundle, covering tabs, split panel, top image
            ' loading, design, polls and the chat page. It is injected as one script element
            ' appended to the first head element.
            If name.ToLower.Equals("webchat") Then
                'Add javascript
                element.text = HtmlHelper.GetJavascript & vbNewLine & Modcommon.ICHAT_TABS.GetChatTabsJS() & vbNewLine & Modcommon.ICHAT_TABS.GetSplitPanelJS() & vbNewLine & Modcommon.ICHAT_TABS.GetTopLoadImageJS() & vbNewLine & Modcommon.ICHAT_DESIGN.GetJS() & vbNewLine & BrowserHelper.GetVotePollJS() & vbNewLine & BrowserHelper.GetChatPageJS()
            Else
                'Add javascript
                element.text = HtmlHelper.GetJavascript()
            End If

            headElement.AppendChild(scriptEl)

            'set font style to send box
            SetFontStyleToSendBox()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' The previous-message markers are cleared here and again inside the browser overload, so they
    ''' are reset both before and after the SetStyleSheet event.
    ''' </summary>
    Public Sub LoadStyleSheet()
        Try
            ClearPrevData(GetExtendsArg())

            LoadStyleSheet(webChat)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the remembered sender name and sets an early sentinel date. Nothing Is passed for
    ''' xArg is ignored.
    ''' </summary>
    Public Sub ClearPrevData(xArg As ExtendsChatArgs)
        Try
            If xArg Is Nothing Then Exit Sub
            xArg.PrevName = String.Empty
            xArg.PrevDate = #1/1/1900#
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same reset as ClearPrevData, but for the gallery's own sender and date markers.
    ''' </summary>
    Public Sub ClearGalleryPrevData(xArg As ExtendsChatArgs)
        Try
            If xArg Is Nothing Then Exit Sub
            xArg.GalleryPrevName = String.Empty
            xArg.GalleryPrevDate = #1/1/1900#
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Only in DEFAULTVIEW: if the main form is hidden, it is shown minimized without taking focus.
    ''' The chat key is then made active when notifications are allowed, or when the message
    ''' mentions the user.
    ''' </summary>
    Private Sub ChatwindowStateForMinimizedState(xArg As ExtendsChatArgs, Message As String)
        Try
            If DEFAULTVIEW Then
                If Not frmMain.Visible Then
                    WinMod.ExShowWindow(CLng(frmMain.Handle), AppWinStyle.MinimizedNoFocus)
                    frmMain.Visible = True
                End If

                If xArg IsNot Nothing Then
                    ' AndAlso binds tighter than OrElse, so this reads as (notification and not
                    ' snoozed and not paused) or the message contains the user's display name,
                    ' ignoring case. For example, a snoozed chat is still activated when its
                    ' message contains that name.
                    If xArg.IsNotification AndAlso Not xArg.IsSnooze AndAlso Not IS_PAUSE_NOTIFY OrElse Modcommon.Contains(Message, Client().Displayname, StringComparison.OrdinalIgnoreCase) Then
                        ActiveChatHelper.SetActiveKey(xArg.Key, True)
                    End If
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

End Class
