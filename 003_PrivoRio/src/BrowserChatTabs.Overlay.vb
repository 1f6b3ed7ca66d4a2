' Builds the HTML and CSS strings that a browser-hosted chat tab strip renders. GetOverlayCSS
' produces one stylesheet for the gallery panel, the splitter, the scroll shadows, the image
' viewer modal and the grouped-image bubbles, with theme colours and embedded images filled in.
' The two GetChatTab overloads return the markup for one tab: one takes a single user, the other
' takes an extended chat such as a room or a group. Every tab wires its script handlers and
' element ids to the chat key, so the page's scripts can find and act on a tab by key alone. Each
' method catches exceptions, logs them with LogData and then returns Nothing, so callers must
' handle a missing result.
Imports System.IO
Imports System.Text

Imports OM.Common

Partial Public Class BrowserChatTabs
    Implements IChatTabs


    ''' <summary>
    ''' Builds the stylesheet as a VB XML literal: each &lt;%= %&gt; expression is evaluated when
    ''' the literal is built, and .Value gives back the plain text with XML escaping undone, so the
    ''' CSS must stay valid XML text inside the literal.
    ''' </summary>
    Public Function GetOverlayCSS() As String Implements IChatTabs.GetOverlayCSS

        Try


            ' The result is written into the background url of .checkgallery, which draws the tick
            ' image with a 5px 7px offset next to a selected dropdown entry.
            Dim checkTheme = HtmlHelper.EmbedImageToSourcePath(My.Resources.tick_grey, "tickgallery.png")
            Dim darkcolor = FromColor(Template.TEMPLATE_COLORS(CInt(Template.TEMPLATE_COLOR_INDEX), 2))
            Dim arrowTheme = HtmlHelper.EmbedImageToSourcePath(My.Resources.arrow_g_new_down, "darrow.png")
            Dim scroll_panephone_msg_bg_color = "#252526"
            ' The background colour is used as the end stop of the .shadowCoverBottom gradient, so
            ' the bottom edge fades from transparent into the panel's own background.
            Dim border_color = FromColor(Template.BACKGROUND_COLOR)
            Dim line_sep_color As String = FromColor(Template.LINE_SEP_COLOR)

            ' Theme-specific rules such as .dark-theme .img-modal have higher selector specificity
            ' than the plain rules, so they win whatever their order in the sheet. The gallery
            ' panel and the shadow container are pinned at 120px and 117px from the top, and are
            ' moved up to 58px and 59px inside .chat-pane-popup and .panel-body-move. For grouped
            ' images, wa-3 makes the first box 98% wide and the next two 48%, giving one wide
            ' image over a row of two. The +N overlay uses a line-height of 140px, equal to the
            ' box height, so its count text is centred vertically.
            Dim css = <css>
.overlay {
position: relative;
width: auto;
height: auto;
}
.overlay-inner{
padding-bottom: 45px;
padding-top: 10px;
}
.gallery-info{
/*height: 100%;
width: 0%;
margin-top: 120px;
background-color: white;
border-left: 1px solid #ddd;
padding-left:0px;
*/
position: fixed;
top: 120px;
bottom: 0px;
left:0px;
right: 0px;
z-index:9;
/*padding-bottom: 20px;
padding-top: 5px;*/
padding: 5px 15px 20px 15px;
overflow-x: hidden;
overflow-y: auto;
}
.chat-pane-popup .gallery-info{
top: 58px;
}
/*
.dark-theme .gallery-info,.custom-theme .gallery-info{
background:<%= scroll_panephone_msg_bg_color %>;
border-left: 1px solid <%= line_sep_color %>;
}*/
.dark-theme .gallery-info .header-name,.custom-theme .gallery-info .header-name{
color:#D4D4D4;
}
.gallery-info .closee{
color:grey;
}
/*** Splitter Panel  ***/
.splitter{
height:5px;
min-height: 2px;
width:100%;
cursor: row-resize;
display:none;
}
.splitter.column {
width: 5px;
height: 100%;
cursor: col-resize;
min-width: 2px;
float:left;
margin-left:-5px;
}
/*** End Splitter Panel  ***/
.gallery-info .header-name {
font-weight: 600;
font-size: 16px;
height: 30px;
cursor: pointer;
}
.gallery-info .mdropdown {
display: none;
  position: relative;
  display: inline-block;
}
.gallery-info .mdropdown-content {
 display: none;
  position: absolute;
  background-color: #ffffff;
margin-top:20px;
border: 1px solid #ddd;
z-index: 1100;
border-radius: 5px;
box-shadow: 0px 5px 10px rgba(0,0,0,0.2);
  }

.gallery-info .mdropdown-content a {
height:25px;
width:100px;
  color: black;
font-size: 12px;
  padding-top:6px;
padding-left:20px;
  text-decoration: none;
  display: block;
 cursor:pointer;
border-radius: 5px;
}

.gallery-info .arrowgallery {
cursor:pointer;
vertical-align: middle;
padding-left:4px;
}
.checkgallery {
display: inline;
background: url('<%= checkTheme %>');
background-repeat: no-repeat;
background-position: 5px 7px; 
}
.gallery-info .small_file img{
width: 100%;
object-fit: contain;
cursor:pointer;            
}
.gallery-info .mdropdown-content a:hover {
 background-color: #f1f1f1;
}
/*.gallery-list{
height: calc(100% - 140px);
overflow-x: hidden;
overflow-y:auto; 
padding: 10px 10px 0px 10px;
}*/
ul.galleary-menu{
list-style-type: none;
padding: 0;
margin: 0;
}
ul.galleary-menu li{
margin-top: -1px; /* Prevent double borders */
padding: 12px;
text-decoration: none;
font-size: 18px;
color: black;
display: block;
position: relative;
/* border-bottom: 1px solid #ddd;*/
}
.closee {
color: <%= FromColor(Template.CHAT_TAB_FORE_COLOR) %>;
cursor: pointer;
position: absolute;
top: 50%;
right: 0%;
padding: 12px 16px;
transform: translate(0%, -50%);
}
.shadowContainer {
position: fixed;
top:117px;
left: 0;
width: 100%;
/*height: 100%;*/
pointer-events: none;
}
.shadow {
position: absolute;
z-index: 1;
}
.radialShadowTop {
top: 0;
left: 0;
Background: radial-gradient(farthest-side at 50% 0%, rgba(0, 0, 0, .3), rgba(0, 0, 0, 0)) 100% 0;
background-repeat: no-repeat;
background-size: 100% 3px;
width: inherit;
height: 5px;
}
.radialShadowBottom {
bottom: 0;
left: 0;
Background: radial-gradient(farthest-side at 50% 100%, rgba(0, 0, 0, .3), rgba(0, 0, 0, 0)) 0 100%;
background-repeat: no-repeat;
background-size: 100% 3px;
width: inherit;
height: 5px;
display:none;
}
.shadowCoverTop {
float: top;
height: 5px;
width: 100%;
/*background: linear-gradient(<%= border_color %> 30%, rgba(255, 255, 255, 0)) 100% 0;*/
background-size: 100% 12px;
background-repeat: no-repeat;
position: relative;
z-index: 2;
}
.shadowCoverBottom {
float: bottom;
height: 5px;
width: 100%;
background: linear-gradient(rgba(255, 255, 255, 0), <%= border_color %> 70%) 0 100%;
background-size: 100% 12px;
background-repeat: no-repeat;
position: relative;
z-index: 2;
display:none;
}
.panel-body-move .shadowContainer {
top: 59px;
}

.dark-theme .img-modal {
    position: fixed;
    top: 0;
    left: 0;
    width: 100vw;
    height: 100vh;
    background: rgba(0,0,0,0.85);
    display: flex;
    justify-content: center;
    align-items: center;
    z-index: 9999;
}
.img-modal {
    position: fixed;
    top: 0;
    left: 0;
    width: 100vw;
    height: 100vh;
    background: rgba(255,255,255,0.95); /* WHITE overlay */
    display: flex;
    justify-content: center;
    align-items: center;
    z-index: 9999;
}
.img-modal img {
    max-width: 95vw;
    max-height: 95vh;
    width: auto;
    height: auto;
    object-fit: contain;
    box-shadow: 0 4px 20px rgba(0,0,0,0.25); /* subtle shadow */
}


.img-modal img {
    max-width: 95vw;
    max-height: 95vh;
		width: auto;
    height: auto;
    object-fit: contain; 
}
.img-center {
    display: table;
    width: 100%;
    height: 100%;
}

.img-cell {
    display: table-cell;
    vertical-align: middle;
    text-align: center;
}
/* Thumbnail strip container */
.dark-theme .thumb-strip {
    position: absolute;
    bottom: 15px;
    left: 50%;
    transform: translateX(-50%);
    white-space: nowrap;
    max-width: 90%;
    overflow-x: auto;
    padding: 5px;
    background: rgba(0,0,0,0.4);
    border-radius: 6px;
}
.thumb-strip {
    position: absolute;
    bottom: 15px;
    left: 50%;
    transform: translateX(-50%);
    white-space: nowrap;
    max-width: 90%;
    overflow-x: auto;
    padding: 6px;
    background: rgba(255,255,255,0.9);
    border-radius: 6px;
    box-shadow: 0 2px 8px rgba(0,0,0,0.2);
}
/* Individual thumbnail */
.dark-theme .thumb-strip img {
    width: 60px;
    height: 60px;
    margin: 0 4px;
    cursor: pointer;
    opacity: 0.6;
    border: 2px solid transparent;
}
.thumb-strip img {
    width: 60px;
    height: 60px;
    margin: 0 4px;
    cursor: pointer;
    opacity: 0.6;
    border: 2px solid transparent;
    background: #fff;
}
/* Active thumbnail */
.dark-theme .thumb-strip img.active {
    opacity: 1;
    border-color: #fff;
}
.thumb-strip img.active {
    opacity: 1;
    border-color: #0078d7; /* blue highlight */
}
.modal-bg {
    position: absolute;
    top: 0; left: 0; right: 0; bottom: 0;
    background: transparent;
}

.dark-theme .img-modal .close-btn {
    position: absolute;
    top: 10px;
    right: 15px;
    font-size: 30px;
    cursor: pointer;
}
.img-modal .close-btn {
    position: absolute;
    top: 10px;
    right: 15px;
    font-size: 30px;
    cursor: pointer;
    color: #9aa0a6;
}
.dark-theme .img-modal .nav {
    position: absolute;
    top: 50%;
    font-size: 40px;
    cursor: pointer;
}
.img-modal .nav {
    position: absolute;
    top: 50%;
    font-size: 40px;
    cursor: pointer;
    color: #333;
    user-select: none;
}
.img-modal .nav.left {
    left: 10px;
}

.img-modal .nav.right {
    right: 10px;
}

/* ===== OUTER CONTAINER ===== */
.filegroup-container {
    width: 320px;
    margin: 20px;
    padding: 5px;
    background: inherit;   /* chat bubble color */
    border-radius: 8px;
    position: relative;
}

/* IMPORTANT: clearfix instead of overflow */
.filegroup-container .image-group::after {
    content: "";
    display: table;
    clear: both;
}

.filegroup-container .image-group {
    position: relative;
    zoom: 1; /* IE hasLayout */
}

/* image box */
.filegroup-container .img-box {
    float: left;
    margin: 2px;
    position: relative;
}

/* images */
.filegroup-container .img-box img {
    width: 100%;
    height: 100%;
    display: block;
}

/* 2 images */
.filegroup-container .image-group.wa-2 .img-box {
    width: 48%;
    height: 140px;
}

/* 3 images */
.filegroup-container .image-group.wa-3 .img-box:first-child {
    width: 98%;
    height: 140px;
}
.filegroup-container .image-group.wa-3 .img-box {
    width: 48%;
    height: 140px;
}

/* 4+ images */
.filegroup-container .image-group.wa-4 .img-box {
    width: 48%;
    height: 140px;
}

/* +N OVERLAY */
.filegroup-container .more-count {
    position: absolute;
    top: 0;
    left: 0;
    right: 0;
    bottom: 0;
    background: rgba(0,0,0,0.6);
    color: #fff;
    font-size: 26px;
    text-align: center;
    line-height: 140px;
    cursor: pointer;
    z-index: 5;
}




             </css>

            ' The font rules go after a line break so they start on their own line and cannot run
            ' into the last overlay rule.
            Return css.Value & vbCrLf & GetFontCSS()

        Catch ex As Exception
            ' Nothing is returned after logging, so a caller that joins this into a page gets no
            ' overlay styles at all.
            LogData(ex)
        End Try
    End Function


    ''' <summary>
    ''' Builds the tab for a single user: a clickable anchor that holds the photo, the status icon,
    ''' the name and the unread badge, followed by a separate close control.
    ''' </summary>
    Public Function GetChatTab(u As LUser) As Object Implements IChatTabs.GetChatTab

        Try
            Dim sb As New StringBuilder
            ' The same status class goes on both the status icon and the name heading, so one
            ' class value drives the styling of both elements.
            Dim usrStatus As String = GetUserStatusHtmlClass(u)
            ' The doubled quotes come out as " in the markup, so the key sits inside a
            ' double-quoted script string within a single-quoted attribute. The key is inserted
            ' unencoded, so it must be a value that fits inside such a string. Select and all four
            ' drag events all pass the same key.
            sb.AppendFormat("<a class='mnuarrow' onclick='javascript:selectchattab(""{0}"")' ondragenter='javascript:dragenterchattab(""{0}"",event)' ondragleave='javascript:dragleavechattab(""{0}"",event)' ondragover='javascript:dragchattab(""{0}"",event)' ondrop='javascript:dropchattab(""{0}"",event)'>", u.Key)
            sb.Append("<div class='tab-user-photo' attr:=draggable='false'>")
            sb.Append("<div class='pull-left2'>")
            ' The profile_ prefix plus the key gives the photo span an id that scripts can look up
            ' for this tab.
            sb.AppendFormat("<span id='profile_{0}' class='imgShade' attr:=draggable='false'>", u.Key)
            sb.Append(GetUserImage(u, "pull-left my-user-photo", "draggable='false'", "", True))
            sb.Append("</span>")
            sb.AppendFormat("<span class='user-status pull-right header-status-icon {0}'></span>", usrStatus)
            sb.Append("</div>")
            sb.Append("</div>")
            ' The display name is HTML-encoded because it is free text, unlike the key.
            sb.AppendFormat("<h6 class='user-name {1}'>{0}</h6>", System.Net.WebUtility.HtmlEncode(u.Name), usrStatus)
            ' The badge is emitted empty; this method never fills in its number.
            sb.Append("<div class='tab-badge'><div class='tab-badge-num'></div></div>")
            sb.Append("</a>")
            ' The close span is a sibling of the anchor, not a child, so a click on it does not
            ' bubble into the anchor's selectchattab handler.
            sb.AppendFormat("<span class='close' onclick='javascript:closechattab(""{0}"",1)'>&times</span>", u.Key)
            Return sb.ToString
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds the tab for an extended chat, with the same shape as the user tab but with no status
    ''' classes, and with a picture chosen by the kind of chat. The checks run in order: chat room,
    ''' then plugin group chat, then the IsRSSingleChat flag, then a generic group icon, so the
    ''' first matching flag decides the picture.
    ''' </summary>
    Public Function GetChatTab(xArg As ExtendsChatArgs) As Object Implements IChatTabs.GetChatTab
        Try
            Dim sb As New StringBuilder
            ' TabStyle is never assigned after this, so the photo div always gets an empty style
            ' attribute.
            Dim TabStyle = String.Empty
            With sb
                .AppendFormat("<a class='mnuarrow' onclick='javascript:selectchattab(""{0}"")' ondragenter='javascript:dragenterchattab(""{0}"",event)' ondragleave='javascript:dragleavechattab(""{0}"",event)' ondragover='javascript:dragchattab(""{0}"",event)' ondrop='javascript:dropchattab(""{0}"",event)'>", xArg.Key)
                .AppendFormat("<div class='tab-user-photo' style='{0}'>", TabStyle)
                .Append("<div class='pull-left2'>")
                .AppendFormat("<span id='profile_{0}' class='grpimgShade imgShade'>", xArg.Key)
                If xArg.IsChatRoom Then
                    ' The room's photo name is read from the database by key. It is used as a
                    ' small photo path only when a profile exists for it; otherwise the built-in
                    ' hash icon is embedded.
                    Dim roomName As String = Modcommon.OMDB.GetChatRoomPhoto(xArg.Key)
                    If RoomProfileHelper.ProfileExists(roomName) = True Then
                        .Append(GetChatRoomImage(Path.Combine(CHATROOM_PHOTO_SMALL_PATH, roomName), "pull-left my-user-photo", "draggable='false'", ""))
                    Else
                        .Append(EmbedImageToHtmlImage(My.Resources.c_hash, "c_hash.png", , "pull-left my-user-photo", "draggable='false'", True))
                    End If
                ElseIf xArg.IsPluginGroupChat Then
                    ' If PluginName is empty, tmpPath stays empty, and File.Exists returns False
                    ' for an empty path, so the generic group icon is used.
                    Dim tmpPath As String = String.Empty
                    If Not String.IsNullOrEmpty(xArg.PluginName) Then
                        ' For example, a PluginName of abc gives abc.png inside TEMP_PATH.
                        tmpPath = System.IO.Path.Combine(TEMP_PATH, String.Format("{0}.png", xArg.PluginName))
                    End If
                    If File.Exists(tmpPath) Then
                        .Append(EmbedImageToHtmlImage(tmpPath, , "pull-left my-user-photo", "draggable='false'"))
                    Else
                        .Append(EmbedImageToHtmlImage(My.Resources.c_gc, "c_gc.png", , "pull-left my-user-photo", "draggable='false'", True))
                    End If
                ElseIf xArg.IsRSSingleChat Then
                    ' Passes no user object, only the chat name, and False as the last flag, where
                    ' the user tab passes the user and True.
                    .Append(GetUserImage(Nothing, "pull-left my-user-photo", "draggable='false'", xArg.Name, False))
                Else
                    .Append(EmbedImageToHtmlImage(My.Resources.c_gc, "c_gc.png", , "pull-left my-user-photo", "draggable='false'", True))
                End If
                .Append("</span>")
                .Append("</div>")
                .Append("</div>")
                ' Only the name class is set here, because extended chats carry no presence
                ' status.
                .AppendFormat("<h6 class='user-name'>{0}</h6>", System.Net.WebUtility.HtmlEncode(xArg.Name))
                .Append("<div class='tab-badge'><div class='tab-badge-num'></div></div>")
                .Append("</a>")
                ' The close call passes the same key and 1 as the user tab, so closing works the
                ' same for both kinds of tab.
                .AppendFormat("<span class='close' onclick='javascript:closechattab(""{0}"", 1)'>&times</span>", xArg.Key)
            End With
            Return sb.ToString
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Wraps the top icons from GetChatTopInnerHTML in a div whose id is cti_ plus the key, so that
    ''' container can be found again by key. Like the other builders, it returns Nothing if an
    ''' exception is logged.
    ''' </summary>
    Private Function GetChatTopIcons(xArg As ExtendsChatArgs) As String
        Try
            Dim sb As New StringBuilder
            With sb
                .AppendFormat("<div id='cti_{0}' class='chat-top-icons'>", xArg.Key)
                .Append(GetChatTopInnerHTML(xArg))
                .Append("</div>")
            End With

            Return sb.ToString()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
End Class
