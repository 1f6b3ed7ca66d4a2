' Updates the delivery-status bullets and acknowledgement markers of messages in the embedded HTML
' chat view, and injects that view's style sheets and script. The delivered, server-delivered and
' seen methods all pass through ChangeBulletStatus, which reads the bullet image's current class,
' decides whether and to what it may change, and rewrites the bullet. Besides the page, several
' methods store the new state through Actions and refresh the recent-users list when
' RECENT_TAB_SELECTED is set. Acknowledgements are tracked in AckUnreadMessageCollection, and
' SetSeenMessage reads that collection. The style methods add sheets to the browser's DOM
' document.
Imports System.Runtime.InteropServices
Imports Newtonsoft
Imports OM.ChatCommands
Imports OM.Common
Imports OM.User
Imports mshtml

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

    ''' <summary>
    ''' Looks up the bullet container "b_" plus id and reads the class of its first img, so a
    ''' container without an image throws and the exception is only logged. Any class containing
    ''' "error" or "delete" is final. For a non-error target, the exact classes read, lock and edit,
    ''' and the group chat default status in rooms and group chats, are also left alone.
    ''' </summary>
    Private Sub ChangeBulletStatus(ByVal xArg As ExtendsChatArgs, ByVal id As String, ByVal className As String)
        Try
            If IsWebBrowserDisposed(True) Then Return
            Dim ele = webChat.Document.GetElementById(String.Format("b_" & id))
            If ele Is Nothing Then Return
            Dim isError = (className.Equals("error"))
            Dim classStatus As String = ele.GetElementsByTagName("img")(0).GetAttribute("className").ToLower
            If classStatus.Contains("error") Then Return
            If classStatus.Contains("delete") Then Return
            Dim allow_changing_status = False
            If Not isError Then
                ' These are exact matches, so "edit-delivered" or "lock-delivered" still pass on
                ' to the mappings below.
                If classStatus = "read" OrElse classStatus = "lock" OrElse classStatus = "edit" Then Return
                If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                    If classStatus = ICHAT_DESIGN.GetGroupChatDefaultMessageStatus Then Return
                End If
            End If
            ' Keeps an edited bullet in the edit family: with current "edit-delivered", the target
            ' "server-delivered" becomes "edit-server-delivered", and any other target such as
            ' "read" becomes "edit".
            If classStatus.Contains("edit") Then
                Select Case className
                    Case "delivered" : className = "edit-delivered"
                    Case "server-delivered" : className = "edit-server-delivered"
                    Case Else : className = "edit"
                End Select
            End If
            ' In a seal chat a bullet changes only from one of the three plain statuses; the
            ' lock-prefixed target is then stripped, for example current "delivered" with target
            ' "lock-server-delivered" gives "server-delivered", and any other target gives "read".
            ' Any other current class leaves the target as passed.
            If xArg.IsSeal Then
                Select Case classStatus
                    Case "non-delivered" : allow_changing_status = True
                    Case "server-delivered" : allow_changing_status = True
                    Case "delivered" : allow_changing_status = True
                End Select
                If allow_changing_status Then
                    Select Case className
                        Case "lock-delivered" : className = "delivered"
                        Case "lock-server-delivered" : className = "server-delivered"
                        Case Else : className = "read"
                    End Select
                End If
            Else
                ' Outside seal chats a lock-prefixed current class keeps the lock prefix: current
                ' "lock-delivered" with target "server-delivered" gives "lock-server-delivered",
                ' and a target of "read" gives "lock".
                Select Case classStatus
                    Case "lock-non-delivered" : allow_changing_status = True
                    Case "lock-server-delivered" : allow_changing_status = True
                    Case "lock-delivered" : allow_changing_status = True
                End Select
                If allow_changing_status Then
                    Select Case className
                        Case "delivered" : className = "lock-delivered"
                        Case "server-delivered" : className = "lock-server-delivered"
                        Case Else : className = "lock"
                    End Select
                End If
            End If
            ' An error also appends error_bullet to the container's existing class list, leaving
            ' the other classes in place.
            If className = "error" Then
                ele.SetAttribute("classname", String.Format("{0} error_bullet", ele.GetAttribute("classname")))
            End If
            ele.InnerHtml = HtmlHelper.GetBulletImage("", className)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Seal chats only redraw the bullet and refresh the recent list, with no store write. Other
    ''' chats write through Actions when saveToDb is set. When isSameUser is set, the bullet and the
    ''' recent list are skipped but the store write still happens.
    ''' </summary>
    Public Sub SetDeliveredMessage(ByVal xArg As ExtendsChatArgs, ByVal id As String, Optional ByVal tableName As String = "", Optional ByVal isSameUser As Boolean = False, Optional ByVal saveToDb As Boolean = True)
        Try
            If xArg.IsSeal Then
                If Not isSameUser Then ChangeBulletStatus(xArg, id, "lock-delivered")
                If RECENT_TAB_SELECTED Then
                    frmUsers.UpdateMessageDeliveryStatus(xArg.Key, True, True, False, False)
                End If
                Return
            End If
            If Not isSameUser Then
                ChangeBulletStatus(xArg, id, "delivered")
            End If
            If saveToDb Then
                Actions.UpdateDeliveredMessage(xArg.ToUser.UserId, id, tableName)
            End If
            If isSameUser Then
                Return
            End If
            If RECENT_TAB_SELECTED Then
                frmUsers.UpdateMessageDeliveryStatus(xArg.Key, True, True, False, False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each id goes through the single-id overload, which catches and logs its own failures, so one
    ''' bad id does not stop the loop; an empty array does nothing.
    ''' </summary>
    Public Sub SetDeliveredMessage(ByVal xArg As ExtendsChatArgs, ByVal ids As String(), Optional ByVal tableName As String = "", Optional ByVal isSameUser As Boolean = False, Optional ByVal saveToDb As Boolean = True)
        Try
            For Each id As String In ids
                SetDeliveredMessage(xArg, id, tableName, isSameUser, saveToDb)
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Seal chats only draw either "error" or "lock-server-delivered" and refresh the recent list.
    ''' Otherwise the bullet is drawn by the three-argument overload, and the store write needs both
    ''' a non-null ToUser and saveToDb. A null tableName is turned into an empty string first.
    ''' </summary>
    Public Sub SetServerDeliveredMessage(ByVal xArg As ExtendsChatArgs, ByVal id As String, ByVal tableName As String, Optional ByVal isError As Boolean = False, Optional ByVal saveToDb As Boolean = True)
        Try
            If xArg.IsSeal Then
                ChangeBulletStatus(xArg, id, IIf(isError, "error", "lock-server-delivered"))
                If RECENT_TAB_SELECTED Then
                    frmUsers.UpdateMessageDeliveryStatus(xArg.Key, True, False, True, False)
                End If
                Return
            End If
            If tableName Is Nothing Then tableName = String.Empty
            SetServerDeliveredMessage(xArg, id, isError)
            If xArg.ToUser IsNot Nothing Then
                If saveToDb Then
                    Actions.UpdateServerDeliveredMessage(xArg.ToUser.UserId, id, tableName)
                End If
            End If
            If RECENT_TAB_SELECTED Then
                frmUsers.UpdateMessageDeliveryStatus(xArg.Key, True, False, True, False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub SetServerDeliveredMessage(ByVal xArg As ExtendsChatArgs, ByVal id As String, Optional ByVal isError As Boolean = False)
        Try
            ChangeBulletStatus(xArg, id, IIf(isError, "error", "server-delivered"))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' If the page already has an "a_" element for this message, a page script swaps its r-active
    ''' and r-inactive classes and nothing else happens. Otherwise the marker is inserted, styled
    ''' "s-inactive" with no button when displayName is the client's own display name. isDisplayOnly
    ''' stops after drawing, and OTR messages are never written to the store.
    ''' </summary>
    Public Sub SetAcknowledgementMessage(ByVal xArg As ExtendsChatArgs, ByVal messageID As String, Optional tableName As String = "", Optional ByVal isOTR As Boolean = False, Optional ByVal displayName As String = "", Optional ByVal isDisplayOnly As Boolean = False, Optional ByVal saveToDb As Boolean = True)
        Try
            If webChat.Document.GetElementById(String.Format("a_{0}", messageID)) IsNot Nothing Then
                webChat.Document.InvokeScript("updateacknowledgement", New String() {messageID, "r-active", "r-inactive"})
                Return
            End If
            Dim ack_btn As String = ICHAT_DESIGN.GetAckButton(xArg, messageID, tableName)
            Dim ack_class = "r-inactive"
            Dim div_id = String.Empty
            If displayName = Client().Displayname Then
                ack_class = "s-inactive"
                div_id = "ack-s-status"
                ack_btn = String.Empty
            End If
            InsertAckStatus(xArg, ack_class, messageID, tableName, div_id, ack_btn, displayName)
            If isDisplayOnly Then Return
            If Not isOTR Then
                If saveToDb Then
                    ' Group chats and rooms are stored by chat key; one-to-one chats are stored by
                    ' the recipient's user id.
                    If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                        Actions.UpdateGroupChatAcknowledgementMessage(xArg.Key, messageID, tableName, True, False, True, True, False)
                    Else
                        Actions.UpdateAcknowledgementMessage(xArg.ToUser.UserId, messageID, tableName, True, False, True, True)
                    End If
                End If
            End If
            ' One-to-one and group chats always record the acknowledgement as unread and recolour
            ' their tabs. Chat rooms do so only when this window is not active, and they also set
            ' NewMessageExists.
            If Not frmMain.CheckWindowActive(CStr(CInt(Me.Handle))) OrElse Not xArg.IsChatRoom Then
                AckUnreadMessageCollection.Add(xArg.Key, messageID, tableName, isOTR)
                SetTabColor(xArg)
                frmUsers.SetRecentTabToOrangecolor(xArg.Key)
                If xArg.IsChatRoom Then xArg.NewMessageExists = True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A message still waiting in AckUnreadMessageCollection keeps its bullet, so it cannot turn
    ''' "read" or "lock" before it is acknowledged. Failures here are swallowed without logging.
    ''' </summary>
    Public Sub SetSeenMessage(ByVal xArg As ExtendsChatArgs, ByVal id As String)
        Try
            Dim isMessageExists = AckUnreadMessageCollection.CheckMessageExists(xArg.Key, id)
            If isMessageExists Then Return
            ChangeBulletStatus(xArg, id, IIf(xArg.IsSeal, "lock", "read"))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Each id is marked seen and removed from the unread ids, and then all ids are removed from
    ''' OrangeMessageCollection in one call. Both branches refresh the recent list in the same way.
    ''' </summary>
    Public Sub SetSeenMessage(ByVal xArg As ExtendsChatArgs, ByVal ids As String(), Optional ByVal tableName As String = "", Optional ByVal isAcknowledged As Boolean = False, Optional ByVal displayName As String = "")
        Try
            For Each id As String In ids
                SetSeenMessage(xArg, id)
                RemoveUnReadMessageID(xArg, id)
            Next

            OrangeMessageCollection.Remove(xArg.Key, ids)
            If xArg.IsSeal Then
                If RECENT_TAB_SELECTED Then
                    frmUsers.UpdateMessageDeliveryStatus(xArg.Key, False, False, False, False)
                End If
                Return
            End If
            If RECENT_TAB_SELECTED Then
                frmUsers.UpdateMessageDeliveryStatus(xArg.Key, False, False, False, False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Raises SetStyleSheet for the given browser, then resets the previous name and date for the
    ''' current chat argument.
    ''' </summary>
    Public Sub LoadStyleSheet(ByVal wBrowser As WebBrowser)
        Try
            RaiseEvent SetStyleSheet(wBrowser)
            Dim xArg = GetExtendsArg()
            ClearPrevData(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A font colour of "#000000", "#D4D4D4" or "black" is replaced by the template's foreground
    ''' colour. Each sheet is created at index styleSheets.length, so it comes after existing
    ''' sheets, and the compact-view sheet comes after the theme sheet.
    ''' </summary>
    Private Sub AppendStyleSheet()
        Try
            If CHAT_FONT_COLOR = "#000000" OrElse CHAT_FONT_COLOR = "#D4D4D4" OrElse CHAT_FONT_COLOR.ToLower = "black" Then
                CHAT_FONT_COLOR = FromColor(Template.FORE_COLOR)
            End If
            Dim doc As IHTMLDocument2 = webChat.Document.DomDocument
            Dim style As Object = CType(doc.createStyleSheet("", doc.styleSheets.length), IHTMLStyleSheet2)
            style.cssText = BrowserHelper.GetThemeCSS & vbCrLf & ICHAT_DESIGN.GetThemeCSS & ICHAT_TABS.GetOverlayCSS
            If COMPACT_CHAT_VIEW Then
                Dim styleCompac As Object = CType(doc.createStyleSheet("", doc.styleSheets.length), IHTMLStyleSheet2)
                styleCompac.cssText = HtmlHelper.GetFontCSSCompactView()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the font CSS as the last sheet, then applies the matching font to the send box.
    ''' </summary>
    Private Sub AppendFontStyle()
        Try
            Dim doc As IHTMLDocument2 = webChat.Document.DomDocument
            Dim style As Object = CType(doc.createStyleSheet("", doc.styleSheets.length), IHTMLStyleSheet2)
            style.cssText = HtmlHelper.GetFontCSS
            SetFontStyleToSendBox()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Both values must be non-empty. The size string is parsed with Convert.ToSingle and read as
    ''' pixels, so "13" gives a 13-pixel font; a value that does not parse is logged and the box
    ''' font stays as it was.
    ''' </summary>
    Private Sub SetFontStyleToSendBox()
        Try
            If Not String.IsNullOrEmpty(CHAT_BUBBLE_FONTFAMILY) AndAlso Not String.IsNullOrEmpty(CHAT_BUBBLE_FONTSIZE) Then
                txtSend.Font = New Font(CHAT_BUBBLE_FONTFAMILY, Convert.ToSingle(CHAT_BUBBLE_FONTSIZE), GraphicsUnit.Pixel)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The base sheet is inserted at index 0, before any other sheet, so sheets appended later win
    ''' ties. Only a browser named "webchat", in any letter case, gets the emoji, tab, theme and
    ''' button CSS and the tab and split-panel scripts; other browsers get the base styles and
    ''' script only.
    ''' </summary>
    Public Sub AssignStyleSheet(ByVal wBrowser As WebBrowser)
        Try
            Dim browserName As String = wBrowser.Name
            Dim doc As IHTMLDocument2 = wBrowser.Document.DomDocument
            Dim style As IHTMLStyleSheet = doc.createStyleSheet("", 0)
            If browserName.ToLower.Equals("webchat") Then
                style.cssText = HtmlHelper.GetStyles & vbCrLf & Emojicss.GetEmojiMenuCSS() & vbCrLf & ICHAT_TABS.GetChatTabsCSS() & vbCrLf & ICHAT_DESIGN.GetWebTabCSS() & BrowserHelper.GetThemeCSS() & vbCrLf & ICHAT_DESIGN.GetThemeCSS() & vbCrLf & HtmlHelper.GetButtonStyles
            Else
                style.cssText = HtmlHelper.GetStyles
            End If
            ' Compact view also resets CHAT_FONT_COLOR to the template foreground and adds the
            ' compact font sheet as the last sheet.
            If COMPACT_CHAT_VIEW Then
                CHAT_FONT_COLOR = FromColor(Template.FORE_COLOR)
                style = doc.createStyleSheet("", doc.styleSheets.length)
                style.cssText = HtmlHelper.GetFontCSSCompactView()
            End If
            ' Expects the document to already contain a head element to hold the injected script.
            Dim head = wBrowser.Document.GetElementsByTagName("head")(0)
            Dim s = wBrowser.Document.CreateElement("script")
            Dim element = DirectCast(s.DomElement, IHTMLScriptElement)
            If browserName.ToLower.Equals("webchat") Then
                element.text = HtmlHelper.GetJavascript & vbCrLf & ICHAT_TABS.GetChatTabsJS() & vbCrLf & ICHAT_TABS.GetSplitPanelJS()
            Else
                element.text = HtmlHelper.GetJavascript
            End If
            head.AppendChild(s)
            SetFontStyleToSendBox()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the previous data, then calls the browser overload, which clears it again after
    ''' raising SetStyleSheet.
    ''' </summary>
    Public Sub LoadStyleSheet()
        Try
            Dim xArg = GetExtendsArg()
            ClearPrevData(xArg)
            LoadStyleSheet(webChat)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resets the stored previous name to empty and the previous date to 1 January 1900; a null
    ''' argument is ignored.
    ''' </summary>
    Public Sub ClearPrevData(ByVal xArg As ExtendsChatArgs)
        Try
            If xArg Is Nothing Then Return
            xArg.PrevName = String.Empty
            xArg.PrevDate = #1/1/1900#
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Gallery counterpart of ClearPrevData, resetting the gallery name and date fields in the same
    ''' way.
    ''' </summary>
    Public Sub ClearGalleryPrevData(ByVal xArg As ExtendsChatArgs)
        Try
            If xArg Is Nothing Then Return
            xArg.GalleryPrevName = String.Empty
            xArg.GalleryPrevDate = #1/1/1900#
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Acts only when DEFAULTVIEW is set. A hidden main window is shown minimized without taking
    ''' focus. The chat becomes the active key when it is a notification that is neither snoozed nor
    ''' paused, or when the message contains the client's display name in any letter case.
    ''' </summary>
    Private Sub ChatwindowStateForMinimizedState(ByVal xArg As ExtendsChatArgs, ByVal Message As String)
        Try
            If DEFAULTVIEW Then
                If Not frmMain.Visible Then
                    ExShowWindow(CLng(frmMain.Handle), AppWinStyle.MinimizedNoFocus)
                    frmMain.Visible = True
                End If
                If xArg IsNot Nothing Then
                    If (xArg.IsNotification AndAlso Not xArg.IsSnooze AndAlso Not IS_PAUSE_NOTIFY) OrElse (Modcommon.Contains(Message, Client().Displayname, StringComparison.OrdinalIgnoreCase)) Then
                        ActiveChatHelper.SetActiveKey(xArg.Key, True)
                    End If
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
