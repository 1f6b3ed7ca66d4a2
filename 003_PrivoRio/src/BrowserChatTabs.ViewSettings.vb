' Provides the view-side operations of the browser-hosted chat tabs. It supplies the page script
' that shows and hides "load previous messages" indicators. It scrolls and measures chat bodies,
' whose element ids are "cb_" plus the chat key, and pushes refreshed room and user photos into
' the page on the chat form's UI thread. It forwards sound, remote desktop and video setting
' changes to the objects held by the active chat's ExtendsChatArgs. When the view switches between
' tabbed and separate windows, it snapshots the open chats from BrowserChatCollection, empties the
' collection, closes the chat forms and reopens each chat according to its kind. Most members
' catch exceptions and hand them to LogData, so callers then get the type's default value or no
' effect.
Imports OM.Common
Imports OM.Packet
Imports OM.Plugin
Imports OM.User
Imports OM.Client
Imports OM.DragDrop
Imports OM.Snip
Imports OM.OMDB.DTO
Imports OM.Common.Const
Imports PrivoRio.ControlHelper

Partial Public Class BrowserChatTabs
    Implements IChatTabs

#Region ""

    ''' <summary>
    ''' Returns the JavaScript that toggles loading indicators around the "previous message"
    ''' elements. Chat functions find the chat overlay by the id "overlay_" plus the key and its top
    ''' image by the class "top_load". Gallery functions use "gallery_" plus the key and the class
    ''' "load". An empty key means a view-log page, where the element is fetched directly by
    ''' lastmessageid. The script calls getelementbyquery, getgalleryelementbyquery and
    ''' getElementsByClassName, which must already exist in the page when these functions run.
    ''' </summary>
    Public Function GetTopLoadImageJS() As String Implements IChatTabs.GetTopLoadImageJS
        ' The XML literal with a CDATA section lets the script be written verbatim, without
        ' escaping characters such as < or &. Within showprevmsgloader and hideprevmsgloader,
        ' forward '1' toggles the 'load' span inside the message element, and any other value
        ' toggles the overlay's top image. hideallprevmsgloader hides only the first visible
        ' 'previous_message' element because of its break. moveearliermsghtml moves the parent of
        ' the 'e_' plus key element so it sits just before the parent of the today date header.
        Dim xScript As XElement = <string><![CDATA[
function getelementfromchatbody(key, eleid){
  var par = getelementbyquery(key, eleid);
  return par;
}
function getelementfromgallerybody(key, eleid){
  var par = getgalleryelementbyquery(key, eleid);
  return par;
}
function clickgalleryprevmsg(key, lastmessageid){
  var par =getelementfromgallerybody(key, lastmessageid);
  if(par){
    var spn = getElementsByClassName(par,'info')[0];
    if (spn.style.display != 'none'){
      spn.click();
    }
  }
}
function clickprevmsg(key, lastmessageid){
  var par =getelementfromchatbody(key, lastmessageid);
  if(par){
    var spn = getElementsByClassName(par,'info')[0];
    if (spn.style.display != 'none'){
      spn.click();
    }
  }
}
function showgalleryprevmsg(key, lastmessageid){
    var par = getelementfromgallerybody(key, lastmessageid);
    //galleryhideloadimage(key);
		getElementsByClassName(par,'load')[0].style.display = 'none';
		getElementsByClassName(par,'info')[0].style.display = '';
}
function showprevmsg(key, lastmessageid){
  var par = getelementfromchatbody(key, lastmessageid);
    //getElementsByClassName(par,'load')[0].style.display = 'none';
  hideloadimage(key);
  getElementsByClassName(par,'info')[0].style.display = '';
}

function showprevmsgloaderonly(key, lastmessageid){
  var par =getelementfromchatbody(key, lastmessageid);
  par.className ="previous_message previous_message_img";
  var spn =  getElementsByClassName(par,'info')[0];                    
  if(spn){                    
    if (spn.style.display != 'none'){
      //getElementsByClassName(par,'load')[0].style.display = 'inline';
      showloadimage(key);
      spn.style.visibility ='hidden';
    }
  }else{
    showloadimage(key);
  }
}
function showgalleryprevmsgloader(key, lastmessageid){
  var par;
  if(key !=''){
    par =getelementfromgallerybody(key, lastmessageid);
    if(!par){
       return;
    }
    par.className ="galleryprevious_message galleryprevious_message_img";
    getElementsByClassName(par,'load')[0].style.display = 'inline';
    //galleryshowloadimage(key);
  }else{ //viewlog
    par = document.getElementById(lastmessageid);
    if(!par){
      return;
    }
    getElementsByClassName(par,'load')[0].style.display = 'inline';
  }
  getElementsByClassName(par,'info')[0].style.display = 'none';
}
function hidegalleryprevmsgloader(key, lastmessageid){
  var par;
  if(key !=''){
    par =getelementfromgallerybody(key, lastmessageid);
    getElementsByClassName(par,'load')[0].style.display = 'none';
    //galleryhideloadimage(key);
  }else{ //viewlog
    par = document.getElementById(lastmessageid);
    getElementsByClassName(par,'load')[0].style.display = 'none';
  }
  getElementsByClassName(par,'info')[0].style.display = 'none';
  par.style.display = 'none';
}
function hideearliermsgloader(key){
  var par = document.getElementById(key);
  if (par) {
    par.remove();
    //getElementsByClassName(par,'info')[0].style.display = 'none';
    //par.style.display = 'none';
  }
}
function moveearliermsghtml(key) {
  var chatbody = document.getElementById('overlay_' + key);
  if (chatbody) {
    var todayheader = getElementsByClassName(chatbody, 'todaydateheader')[0];
    if (todayheader) {
      todayheader = todayheader.parentElement;
      var earliermsg = document.getElementById('e_' + key);
      if (earliermsg) {
        todayheader.parentElement.insertBefore(earliermsg.parentElement, todayheader);
      }
    }
  }
}
function showprevmsgloader(key, lastmessageid, forward){
  var par;
  if(key !=''){
    par = getelementfromchatbody(key, lastmessageid);
    if(forward == '1'){
      if(par){
        getElementsByClassName(par,'load')[0].style.display = 'inline';
      }
    }else{
      showloadimage(key);
      if(par){
        par.className ="previous_message previous_message_img";
      }
    }
    if(!par){
      return;
    }
    //getElementsByClassName(par,'load')[0].style.display = 'inline';
  }else{ //viewlog
    par = document.getElementById(lastmessageid);
    if(!par){
      return;
    }
		getElementsByClassName(par,'load')[0].style.display = 'inline';
  }
	getElementsByClassName(par,'info')[0].style.display = 'none';
}
function hideprevmsgloader(key, lastmessageid, forward){
  var par;
  if(key !=''){
    par =getelementfromchatbody(key, lastmessageid);
    if(forward == '1'){
      getElementsByClassName(par,'load')[0].style.display = 'none';
    }else{
      hideloadimage(key);
    }
  }else{ //viewlog
    par = document.getElementById(lastmessageid);
 		getElementsByClassName(par,'load')[0].style.display = 'none';
		par.style.display='none';
  }
	getElementsByClassName(par,'info')[0].style.display = 'none';
}
function hideallprevmsgloader(){
  var allprevmsgload = getElementsByClassName(document.body, 'previous_message'); //viewlog
  if (allprevmsgload.length > 0) {
    for (var i = 0; i < allprevmsgload.length; i++) {
      if (allprevmsgload[i].style.display != 'none') {
        allprevmsgload[i].style.display = 'none';
        break;
      }
    }
  }
}
function addloadimage(key, path) {
  var img = document.createElement('img');
  img.id = 'topload'
  img.className = 'top_load'
  img.src = path;
  var chatbody = document.getElementById('overlay_' + key);
  chatbody.insertBefore(img, chatbody.firstChild);
}
function showloadimage(key) {
  var chatbody = document.getElementById('overlay_' + key);
  if (chatbody) {
    var img  = getElementsByClassName(chatbody, "top_load")[0];
    if (img) {
      img.style.display = 'inline';
    }
  }
}
function galleryshowloadimage(key) {
  var gallerybody = document.getElementById('gallery_' + key);
  if (gallerybody) {
     //var img  = getElementsByClassName(gallerybody, "top_load")[0];
		 var img  = getElementsByClassName(gallerybody, "load")[0];
    if (img) {
           img.style.display = 'inline';
    }
  }
}
function galleryhideloadimage(key) {
  var gallerybody = document.getElementById('gallery_' + key);
  if (gallerybody) {
    //var img  = getElementsByClassName(gallerybody, "top_load")[0];
		var img  = getElementsByClassName(gallerybody, "load")[0];
    if (img) {
           img.style.display = 'none';
    }
  }
}
function hideloadimage(key) {
  var chatbody = document.getElementById('overlay_' + key);
  if (chatbody) {
    var img  = getElementsByClassName(chatbody, "top_load")[0];
    if (img) {
        img.style.display = 'none';
    }
  }
}
                         ]]></string>
        ' Value returns only the CDATA text, without the surrounding <string> tags, so callers
        ' receive plain script source.
        Return xScript.Value
    End Function

    ''' <summary>
    ''' Does nothing when xArg is Nothing. Otherwise it calls the page function scrolltobottombody
    ''' with the body id; for example, the key "abc" becomes "cb_abc".
    ''' </summary>
    Public Sub ScrollToBottom(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IChatTabs.ScrollToBottom
        Try
            If xArg Is Nothing Then
            Else
                cForm.webChat.Document.InvokeScript("scrolltobottombody", New String() {String.Format("cb_{0}", xArg.Key)})
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike ScrollToBottom, xArg is not checked here. A Nothing argument raises an exception
    ''' inside the Try, which is logged and not propagated.
    ''' </summary>
    Public Sub ScrollToTop(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IChatTabs.ScrollToTop
        Try
            cForm.webChat.Document.InvokeScript("scrolltotop", New String() {String.Format("cb_{0}", xArg.Key)})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns Rectangle.Empty when xArg, the document or the "cb_" plus key element is missing. It
    ''' also returns Rectangle.Empty after a logged exception, because the function value is then
    ''' never assigned.
    ''' </summary>
    Public Function GetBodyScrollRectangle(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) As Rectangle Implements IChatTabs.GetBodyScrollRectangle
        Try
            Dim bElement As HtmlElement, scrollRectangle As Rectangle
            If xArg IsNot Nothing _
                AndAlso cForm.webChat.Document IsNot Nothing Then
                bElement = cForm.webChat.Document.GetElementById(String.Format("cb_{0}", xArg.Key))
                If bElement IsNot Nothing Then
                    scrollRectangle = bElement.ScrollRectangle
                End If
            End If
            GetBodyScrollRectangle = scrollRectangle
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' There is no Try here, so a Nothing xArg or document raises to the caller. A missing element
    ''' gives the default empty Rectangle.
    ''' </summary>
    Public Function GetBodyClientRectangle(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) As Rectangle Implements IChatTabs.GetBodyClientRectangle
        Dim bElement As HtmlElement = cForm.webChat.Document.GetElementById(String.Format("cb_{0}", xArg.Key))
        If bElement IsNot Nothing Then
            GetBodyClientRectangle = bElement.ClientRectangle
        End If
    End Function

    ''' <summary>
    ''' Delegates to the window view, passing False as the fourth argument and forwarding isEscape
    ''' unchanged.
    ''' </summary>
    Public Sub CloseChat(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, Optional ByVal isEscape As Boolean = False) Implements IChatTabs.CloseChat
        Me.IBROWSER_WINDOW_VIEW.CloseChat(cForm, xArg, isEscape, False)
    End Sub

    ''' <summary>
    ''' The body is empty, so calling this through IChatTabs has no effect in the browser view.
    ''' </summary>
    Public Sub AddControlsHandler(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IChatTabs.AddControlsHandler
    End Sub

    ''' <summary>
    ''' Returns False for a Nothing argument. It also returns False, as the default Boolean, when no
    ''' chat form matches the key or an exception is logged. Otherwise the window view decides using
    ''' the form found for xArg.Key.
    ''' </summary>
    Public Function IsActiveChatKey(ByVal xArg As ExtendsChatArgs) As Boolean Implements IChatTabs.IsActiveChatKey
        Try
            Dim cForm As ChatMaster
            If xArg Is Nothing Then
                Return False
            End If
            cForm = GetChatForm(xArg.Key)
            If cForm IsNot Nothing Then
                Return Me.IBROWSER_WINDOW_VIEW.IsActiveChatKey(cForm, xArg.Key)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Same as the ExtendsChatArgs overload, but keyed by string: a null or empty key gives False
    ''' without looking up a form.
    ''' </summary>
    Public Function IsActiveChatKey(ByVal key As String) As Boolean Implements IChatTabs.IsActiveChatKey
        Try
            Dim cForm As ChatMaster
            If String.IsNullOrEmpty(key) Then
                Return False
            End If
            cForm = GetChatForm(key)
            If cForm IsNot Nothing Then
                Return Me.IBROWSER_WINDOW_VIEW.IsActiveChatKey(cForm, key)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' True as soon as BrowserChatCollection reports at least one chat, whatever kind it is.
    ''' </summary>
    Public Function IsTabExists() As Boolean Implements IChatTabs.IsTabExists
        Return BrowserChatCollection.GetChatsCount() > 0
    End Function

    ''' <summary>
    ''' Sets the room photo in the page to the path followed by "?" and a cache timestamp. For
    ''' example, path "r.jpg" with timestamp 5 gives "r.jpg?5". A new timestamp yields a different
    ''' URL, so the browser fetches the image again. The work is queued with BeginInvoke and runs
    ''' later on the form's thread, so exceptions inside the lambda are not caught by this Try.
    ''' </summary>
    Public Sub SetChatRoomPhotoOnChat(ByVal roomkey As String, ByVal img As Image, ByVal path As String) Implements IChatTabs.SetChatRoomPhotoOnChat
        Try
            Dim bchats As BrowserChat() = BrowserChatCollection.GetChats()
            If bchats Is Nothing OrElse bchats.Count = 0 Then
                Exit Sub
            End If
            Dim cf As ChatMaster = GetChatForm()
            If cf Is Nothing Then
                Exit Sub
            End If
            cf.BeginInvoke(New MethodInvoker(
                Sub()
                    ' A timestamp already stored in CacheImageTimeStamp for this path is reused.
                    ' Otherwise BrowserCache.SetCacheImageDetails computes one from the path.
                    Dim timeStamp As Double = 0
                    If CacheImageTimeStamp.ContainsKey(path) Then
                        timeStamp = CacheImageTimeStamp.Item(path)
                    Else
                        timeStamp = BrowserCache.SetCacheImageDetails(path)
                    End If
                    ' The page is only scripted when the form has a send key. This check runs
                    ' inside the queued lambda, so it sees the form's state when the lambda
                    ' executes, not when it was queued.
                    If cf Is Nothing OrElse cf._sendKey Is Nothing Then
                        Exit Sub
                    End If
                    cf.webChat.Document.InvokeScript("setroomphotosrc", New String() {roomkey, String.Concat(path, "?", timeStamp)})
                End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the page key and file name from the user id; for example, id 42 gives "u_42" and
    ''' "Image_42.jpg". The display image path comes from GetUserDisplayImagePath, and the script
    ''' then receives the path with a "?" timestamp suffix. As with room photos, the update runs
    ''' later on the form's thread through BeginInvoke.
    ''' </summary>
    Public Sub SetUserPhotoOnChat(ByVal userID As Int32, ByVal img As Image) Implements IChatTabs.SetUserPhotoOnChat
        Try
            Dim bchats As BrowserChat() = BrowserChatCollection.GetChats()
            If bchats Is Nothing OrElse bchats.Count = 0 Then
                Exit Sub
            End If
            Dim cf As ChatMaster = GetChatForm()
            If cf Is Nothing Then
                Exit Sub
            End If
            cf.BeginInvoke(New MethodInvoker(
                Sub()
                    Dim filePath As String = String.Empty, fi As IO.FileInfo = Nothing, userkey As String = String.Format("u_{0}", userID)
                    filePath = GetUserDisplayImagePath("Image_" & userID.ToString() & ".jpg", userID, False, fi, False)
                    ' GetUserDisplayImagePath fills fi through its ByRef argument. If it stays
                    ' Nothing, no image file was resolved and the page is left unchanged.
                    If fi Is Nothing Then
                        Exit Sub
                    End If

                    Dim timeStamp As Double = 0
                    If CacheImageTimeStamp.ContainsKey(filePath) Then
                        timeStamp = CacheImageTimeStamp.Item(filePath)
                    Else
                        ' This uses the FileInfo form of SetCacheImageDetails, while the
                        ' room-photo path passes a string path.
                        timeStamp = BrowserCache.SetCacheImageDetails(fi)
                    End If
                    If cf Is Nothing OrElse cf._sendKey Is Nothing Then
                        Exit Sub
                    End If
                    cf.webChat.Document.InvokeScript("setuserphotosrc", New String() {userkey, String.Concat(filePath, "?", timeStamp)})
                End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the bare form of the form's send key, or an empty string when there is no chat form.
    ''' After a logged exception, for example when _sendKey is Nothing, the result is Nothing rather
    ''' than empty.
    ''' </summary>
    Public Function GetActiveChatKey() As String Implements IChatTabs.GetActiveChatKey
        Try
            Dim chatKey As String = String.Empty
            Dim cf As ChatMaster = GetChatForm()
            If cf IsNot Nothing Then
                chatKey = cf._sendKey.Bare
            End If
            GetActiveChatKey = chatKey
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Calls the page function shownewmsgalert with the key and 0. If GetChatForm(key) returns
    ''' Nothing, the resulting exception is logged.
    ''' </summary>
    Public Sub ChangeToInActiveTabColor(ByVal key As String) Implements IChatTabs.ChangeToInActiveTabColor
        Try
            GetChatForm(key).webChat.Document.InvokeScript("shownewmsgalert", New String() {key, 0})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Tab colour in this view is shown through the acknowledgement icon, so the call is passed
    ''' straight to ShowAckIcon.
    ''' </summary>
    Public Sub SetTabColor(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IChatTabs.SetTabColor
        ShowAckIcon(cForm, xArg)
    End Sub

    ''' <summary>
    ''' Forwards to the current chat form. A missing form raises inside the Try and is only logged.
    ''' </summary>
    Public Sub ChangeChatToolIcons() Implements IChatTabs.ChangeChatToolIcons
        Try
            GetChatForm().ChangeChatToolIcons()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the toolbar icons for the active chat. It resolves the ExtendsChatArgs from
    ''' GetActiveChatKey, shows the main icons with False as the second argument, and then shows the
    ''' "more" icons.
    ''' </summary>
    Public Sub ResetChatToolIcons() Implements IChatTabs.ResetChatToolIcons
        Try
            Dim cForm As ChatMaster = GetChatForm
            If cForm Is Nothing Then
                Exit Sub
            End If
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(GetActiveChatKey())
            cForm.DisplayChatToolIcons(xArg, False)
            cForm.DisplayChatToolMoreIcons(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the form's RTF/HTML header style, which is how font changes reach the chat view.
    ''' </summary>
    Public Sub ResetFont() Implements IChatTabs.ResetFont
        Try
            GetChatForm().GetRTFHtmlHeaderStyle()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' For each one-to-one chat, replaces ToUser with the current object from UserCollection, found
    ''' through UserID of the chat key. Chat rooms and group chats have no single ToUser and are
    ''' skipped. Chats are updated in place without reopening any form.
    ''' </summary>
    Public Sub ResetUserObject() Implements IChatTabs.ResetUserObject
        Try
            Dim bchats As BrowserChat() = BrowserChatCollection.GetChats()
            If bchats Is Nothing Then
                Exit Sub
            End If
            For Each c In bchats
                If c.ExtendsArgs.IsChatRoom OrElse
                    c.ExtendsArgs.IsGroupChat Then
                Else
                    c.ExtendsArgs.ToUser = UserCollection.GetUser(UserID(c.Key))
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Forwards the spell-check toggle to the chat form and does nothing when no form exists.
    ''' </summary>
    Public Sub DoggleSpellCheck() Implements IChatTabs.DoggleSpellCheck
        Try
            Dim c As ChatMaster = GetChatForm
            If c Is Nothing Then
                Exit Sub
            End If
            c.DoggleSpellCheck()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies one setting change to both the RDVC and RDV objects of the active chat, whichever
    ''' exist. All reloads every sound setting, MasterVolumn and ActivationLevel pass value through,
    ''' and None changes nothing. The chat is found from the form's bare send key.
    ''' </summary>
    Public Sub UpdateSoundSettings(ByVal rdType As UpdateRDType, ByVal value As Short) Implements IChatTabs.UpdateSoundSettings
        Try
            Dim c As ChatMaster = GetChatForm(), x As ExtendsChatArgs
            If c Is Nothing Then
                Exit Sub
            End If
            x = ICHAT_TABS.GetExtendsArg(c._sendKey.Bare)
            If x.RDVC IsNot Nothing Then
                Select Case rdType
                    Case UpdateRDType.None
                    Case UpdateRDType.All
                        x.RDVC.UpdateSoundSettings()
                    Case UpdateRDType.MasterVolumn
                        x.RDVC.UpdateMasterVolumn(value)
                    Case UpdateRDType.ActivationLevel
                        x.RDVC.UpdateActivationLevel(value)
                End Select
            End If
            If x.RDV IsNot Nothing Then
                Select Case rdType
                    Case UpdateRDType.None
                    Case UpdateRDType.All
                        x.RDV.UpdateSoundSettings()
                    Case UpdateRDType.MasterVolumn
                        x.RDV.UpdateMasterVolumn(value)
                    Case UpdateRDType.ActivationLevel
                        x.RDV.UpdateActivationLevel(value)
                End Select
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only UpdateRDType.All triggers a reload on the RD object. Every other rdType leaves the
    ''' remote desktop session unchanged.
    ''' </summary>
    Public Sub UpdateRemoteDesktopSettings(ByVal rdType As UpdateRDType, ByVal value As String) Implements IChatTabs.UpdateRemoteDesktopSettings
        Try
            Dim c As ChatMaster = GetChatForm, x As ExtendsChatArgs
            If c Is Nothing Then
                Exit Sub
            End If
            x = ICHAT_TABS.GetExtendsArg(c._sendKey.Bare)
            If x IsNot Nothing AndAlso x.RD IsNot Nothing Then
                Select Case rdType
                    Case UpdateRDType.All
                        x.RD.UpdateRemoteDesktopSettings()
                End Select
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as UpdateRemoteDesktopSettings, but it targets RDV. It also returns early when
    ''' the form has no send key, before calling Bare.
    ''' </summary>
    Public Sub UpdateVideoSettings(ByVal rdType As UpdateRDType, ByVal value As String) Implements IChatTabs.UpdateVideoSettings
        Try
            Dim c As ChatMaster = GetChatForm, x As ExtendsChatArgs
            If c Is Nothing OrElse c._sendKey Is Nothing Then
                Exit Sub
            End If
            x = ICHAT_TABS.GetExtendsArg(c._sendKey.Bare)
            If x IsNot Nothing AndAlso x.RDV IsNot Nothing Then
                Select Case rdType
                    Case UpdateRDType.All
                        x.RDV.UpdateVideoSettings()
                End Select
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reopens every open chat as a separate window. The chats array is captured before ClearAll,
    ''' so the list survives after the collection is emptied. The chat form, the main "Chat" tab and
    ''' the remaining chat forms are then closed. Each chat is reopened by kind, tested in order:
    ''' room, group, plugin, then one-to-one. Each plugin gets a separate form with an index that
    ''' starts at 1 and increases by one.
    ''' </summary>
    Public Sub ReloadSeparateChildForms() Implements IChatTabs.ReloadSeparateChildForms
        Try
            Dim chats As BrowserChat() = BrowserChatCollection.GetChats()
            Dim chatRoom As OM.OMDB.DTO.ChatRoom
            Dim msfm As ChatMaster = GetChatForm
            Dim detail As Details
            Dim pluginindex As Integer = 1
            If chats IsNot Nothing AndAlso chats.Count > 0 Then
                BrowserChatCollection.ClearAll()
                msfm.Close()
                frmMain.CloseTab("Chat", False)
                BrowserHelper.CloseAllChatForms()
                For Each c In chats
                    If c.ExtendsArgs.IsChatRoom Then
                        ' The room is reloaded from OMDB by its id, so the reopened room reflects
                        ' stored data rather than the old tab's copy.
                        chatRoom = OMDB.GetChatRoom(c.ExtendsArgs.ChatRoomID)
                        OpenChatRoom(chatRoom, Nothing, False, False, "", "", "", False)
                    ElseIf c.ExtendsArgs.IsGroupChat Then
                        OpenGroupChat(c.ExtendsArgs.SendKey, Nothing, True, True, True, False, "", False, "", "", "", "", "", "", False, 0L)
                    ElseIf c.ExtendsArgs.IsPlugin Then
                        detail = BrowserHelper.GetPluginDetail(c.ExtendsArgs)
                        AddPlugin(c.ExtendsArgs.Key, detail)
                        frmMain.ShowSeparateForm(detail, pluginindex, False)
                        pluginindex = pluginindex + 1
                    Else
                        OpenChatWindow(c.ExtendsArgs.ToUser, True, False, "", "", "")
                    End If
                Next
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same rebuild as ReloadSeparateChildForms, with one extra step: it empties the plugin panel
    ''' before closing the chat form.
    ''' </summary>
    Public Sub LoadSeparateChildForms() Implements IChatTabs.LoadSeparateChildForms
        Try
            Dim chats As BrowserChat() = BrowserChatCollection.GetChats()
            Dim chatRoom As OM.OMDB.DTO.ChatRoom
            Dim msfm As ChatMaster = GetChatForm
            Dim detail As Details
            Dim pluginindex As Integer = 1
            If chats IsNot Nothing AndAlso chats.Count > 0 Then
                BrowserChatCollection.ClearAll()
                ' Removing the plugin controls first detaches them from the form. A form that is
                ' closed and disposed also disposes the controls still parented to it.
                If msfm.pnlPluginContainer IsNot Nothing Then
                    msfm.pnlPluginContainer.Controls.Clear()
                End If
                msfm.Close()
                frmMain.CloseTab("Chat", False)
                BrowserHelper.CloseAllChatForms()
                For Each c In chats
                    If c.ExtendsArgs.IsChatRoom Then
                        chatRoom = OMDB.GetChatRoom(c.ExtendsArgs.ChatRoomID)
                        OpenChatRoom(chatRoom, Nothing, False, False, "", "", "", False)
                    ElseIf c.ExtendsArgs.IsGroupChat Then
                        OpenGroupChat(c.ExtendsArgs.SendKey, Nothing, True, True, True, False, "", False, "", "", "", "", "", "", False, 0L)
                    ElseIf c.ExtendsArgs.IsPlugin Then
                        detail = BrowserHelper.GetPluginDetail(c.ExtendsArgs)
                        AddPlugin(c.ExtendsArgs.Key, detail)
                        frmMain.ShowSeparateForm(detail, pluginindex, False)
                        pluginindex = pluginindex + 1
                    Else

                        OpenChatWindow(c.ExtendsArgs.ToUser, True, False, "", "", "")
                    End If
                Next
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the chats as tabs. Here the chat forms are closed before the collection is cleared,
    ''' the reverse of the separate-view path. A plugin with a resolved Details is shown through
    ''' ShowDetailScreen. Without one, OpenPlugin receives Nothing as the detail. A one-to-one chat
    ''' whose ToUser is Nothing is not reopened.
    ''' </summary>
    Public Sub LoadTabbedChildForms() Implements IChatTabs.LoadTabbedChildForms
        Try
            Dim chats As BrowserChat() = BrowserChatCollection.GetChats()
            If chats IsNot Nothing AndAlso chats.Count > 0 Then
                BrowserHelper.CloseAllChatForms()
                BrowserChatCollection.ClearAll()
                For Each c In chats
                    If c.ExtendsArgs.IsChatRoom Then
                        Dim chatRoom As OM.OMDB.DTO.ChatRoom = OMDB.GetChatRoom(c.ExtendsArgs.ChatRoomID)
                        OpenChatRoom(chatRoom, Nothing, False, False, "", "", "", False)

                    ElseIf c.ExtendsArgs.IsGroupChat Then
                        OpenGroupChat(c.ExtendsArgs.SendKey, Nothing, True, True, True, False, "", False, "", "", "", "", "", "", False, 0L)


                    ElseIf c.ExtendsArgs.IsPlugin Then
                        Dim detail As Details = BrowserHelper.GetPluginDetail(c.ExtendsArgs)
                        If detail IsNot Nothing Then
                            frmMain.ShowDetailScreen(detail, "", "", False, False)
                        Else
                            OpenPlugin(c.ExtendsArgs.Key, detail, False)
                        End If
                    Else
                        If c.ExtendsArgs.ToUser IsNot Nothing Then
                            OpenChatWindow(c.ExtendsArgs.ToUser, True, False, "", "", "")
                        End If
                    End If
                    ' Processes pending window messages after each chat is reopened. Other event
                    ' handlers can therefore run in the middle of this loop.
                    Application.DoEvents()
                Next
                ' Queues a later refresh so the active plugin is reactivated after all tabs have
                ' been recreated.
                Me.RefreshActivePluginAfterViewSwitch()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub RefreshActivePluginAfterViewSwitch() Implements IChatTabs.RefreshActivePluginAfterViewSwitch
        Try
            ToDoIntervalTask.Add("RefreshActivePluginViewSwitch", AddressOf DoRefreshActivePluginAfterViewSwitch, 1)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Finds the plugin to reactivate. The first Details control in the plugin panel wins. If there
    ''' is none, the page's getactivechattabkey result is used. Nothing happens when no key is
    ''' found, the key has no ExtendsChatArgs, or the args are not a plugin.
    ''' </summary>
    Private Sub DoRefreshActivePluginAfterViewSwitch()
        Try
            Dim chatForm As ChatMaster = GetChatForm()
            If chatForm Is Nothing OrElse chatForm.IsDisposed Then
                Exit Sub
            End If
            Dim pluginKey As String = Nothing
            For Each ctl As Control In chatForm.pnlPluginContainer.Controls
                Dim c As Details = TryCast(ctl, Details)
                If c IsNot Nothing Then
                    pluginKey = c.Key
                    Exit For
                End If
            Next
            If String.IsNullOrEmpty(pluginKey) Then
                If chatForm.webChat.Document IsNot Nothing Then
                    ' InvokeScript returns an Object, which is assigned to the String here. An
                    ' empty or missing result is then caught by the check that follows.
                    pluginKey = chatForm.webChat.Document.InvokeScript("getactivechattabkey")
                End If
            End If
            If String.IsNullOrEmpty(pluginKey) Then
                Exit Sub
            End If
            Dim xArg As ExtendsChatArgs = GetExtendsArg(pluginKey)
            If xArg Is Nothing OrElse Not xArg.IsPlugin Then
                Exit Sub
            End If
            chatForm.ReactivatePlugin(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Like LoadTabbedChildForms, but every plugin goes through OpenPlugin, even when a Details was
    ''' found. No refresh of the active plugin is queued afterwards.
    ''' </summary>
    Public Sub ReloadTabbedChildForms() Implements IChatTabs.ReloadTabbedChildForms
        Try
            Dim chats As BrowserChat() = BrowserChatCollection.GetChats()
            If chats IsNot Nothing AndAlso chats.Count > 0 Then
                BrowserHelper.CloseAllChatForms()
                BrowserChatCollection.ClearAll()
                For Each c In chats
                    If c.ExtendsArgs.IsChatRoom Then
                        Dim chatRoom As OM.OMDB.DTO.ChatRoom = OMDB.GetChatRoom(c.ExtendsArgs.ChatRoomID)
                        OpenChatRoom(chatRoom, Nothing, False, False, "", "", "", False)

                    ElseIf c.ExtendsArgs.IsGroupChat Then
                        OpenGroupChat(c.ExtendsArgs.SendKey, Nothing, True, True, True, False, "", False, "", "", "", "", "", "", False, 0L)
                    ElseIf c.ExtendsArgs.IsPlugin Then
                        Dim detail As Details = BrowserHelper.GetPluginDetail(c.ExtendsArgs)
                        OpenPlugin(c.ExtendsArgs.Key, detail, False)
                    Else
                        If c.ExtendsArgs.ToUser IsNot Nothing Then
                            OpenChatWindow(c.ExtendsArgs.ToUser, True, False, "", "", "")
                        End If
                    End If
                    Application.DoEvents()
                Next
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


#End Region

End Class
