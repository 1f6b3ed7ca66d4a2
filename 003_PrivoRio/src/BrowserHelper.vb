' Builds the HTML, CSS and script fragments for the chat page, and drives that page's embedded
' browser. The assignee and task-status helpers look up a plug-in's tab info by plug-in name and
' chat key, then return HTML-encoded fragments. The scroll, status and pin helpers pass element
' ids to the page script, always as "cb_" followed by the chat key. GetChatPageJS attaches scroll
' listeners to those same "cb_" bodies and reports the key back through window.external. The other
' helpers keep one colour per group member in xArg.Gcolor, keep the task-bar chat count, and close
' or find chat forms through the shared ChatForms and GroupChatForms collections.
Imports OM.Common
Imports OM.Packet
Imports System.Text.RegularExpressions

Partial Public Class BrowserHelper
    ''' <summary>
    ''' Returns the assignee block for a plug-in tab as a "task-assignee" div holding an avatar and
    ''' a name. The div is still returned, empty, when there is no tab info or no name. Nothing is
    ''' returned only when an exception is logged.
    ''' </summary>
    Public Shared Function GetGroupChatPluginAssignee(ByVal xArg As ExtendsChatArgs) As String
        Try
            Dim xTabInfo As OM.Plugin.PluginTabInfo
            Dim xPluginName As String = String.Empty

            Dim xData As String = String.Empty
            Dim xAssignee As String = String.Empty

            Dim xAssigneeName As String = String.Empty
            Dim xAssigneeImageUrl As String = String.Empty

            Dim xAssigneeID As Long = 0

            xPluginName = xArg.PluginName

            ' Some callers give no plug-in name, so it is worked out from the chat key before the
            ' tab info is looked up.
            If String.IsNullOrEmpty(xPluginName) Then xPluginName = PluginServices.GetPluginNameFromKey(xArg.Key)

            ' The tab info holds the assignee id, the server-side name and the remote server id
            ' used below. Without it, no assignee is rendered.
            xTabInfo = PluginServices.GetPluginTabInfo(xPluginName, xArg.Key, False)

            If xTabInfo IsNot Nothing Then
                xAssigneeName = String.Empty
                xAssigneeImageUrl = String.Empty
                xAssigneeID = xTabInfo.Assignee
                ' A non-Meeting plug-in, or a Meeting tab from a remote server (RemoteServerID >
                ' 0), uses the name the server sent, if there is one. A local Meeting tab, or any
                ' tab with no server name, falls through to a lookup of the local user by id. With
                ' id 0 and no server name, the assignee stays empty.
                If (Not xPluginName = "Meeting" OrElse xTabInfo.RemoteServerID > 0) AndAlso Not String.IsNullOrEmpty(xTabInfo.AssigneeName) Then
                    'name comes from server
                    xAssigneeName = xTabInfo.AssigneeName
                    ' No local user object is passed here, so the picture path is resolved from
                    ' the name alone.
                    xAssigneeImageUrl = HtmlHelper.GetUserImagePathOnly(Nothing, xAssigneeName, False, False)
                ElseIf xAssigneeID > 0 Then
                    ' The Long id is narrowed with CInt to match the collection's lookup.
                    Dim xUser As LUser = UserCollection.GetUser(CInt(xAssigneeID))
                    If xUser IsNot Nothing Then
                        xAssigneeName = xUser.Name
                        xAssigneeImageUrl = HtmlHelper.GetUserImagePathOnly(xUser, "", False, False)
                    Else
                        ' The user is unknown locally, so the tab's stored name is the fallback.
                        ' It may be empty, and then nothing is rendered.
                        xAssigneeName = xTabInfo.AssigneeName
                        xAssigneeImageUrl = HtmlHelper.GetUserImagePathOnly(Nothing, xAssigneeName, False, False)
                    End If
                End If

                If Not String.IsNullOrEmpty(xAssigneeName) Then
                    ' Placeholder {1} is the picture URL and {0} is the name. Both are
                    ' HTML-encoded, so a name such as "A<B" shows as text and does not become
                    ' markup.
                    xAssignee = String.Format("<img src=""{1}"" /> {0}", System.Net.WebUtility.HtmlEncode(xAssigneeName), System.Net.WebUtility.HtmlEncode(xAssigneeImageUrl))
                End If
            End If
            ' The wrapper div is returned even when xAssignee is empty, so the layout keeps its
            ' left-floated slot.
            Return String.Format("<div class='pull-left task-assignee'>{0}</div>", xAssignee)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the task status as a right-floated div coloured by the tab's TaskColor. It returns
    ''' an empty string when there is no status, and Nothing after a logged exception.
    ''' </summary>
    Public Shared Function GetGroupChatPluginTaskStatus(ByVal xArg As ExtendsChatArgs) As String
        Try
            Dim xData As String = String.Empty

            Dim xTabInfo As OM.Plugin.PluginTabInfo
            Dim xPluginName As String = xArg.PluginName
            Dim xTaskStatus As String = ""

            ' Resolves the plug-in name from the key when it is missing, the same as in
            ' GetGroupChatPluginAssignee.
            If String.IsNullOrEmpty(xPluginName) Then xPluginName = PluginServices.GetPluginNameFromKey(xArg.Key)

            xTabInfo = PluginServices.GetPluginTabInfo(xPluginName, xArg.Key, False)
            If xTabInfo IsNot Nothing Then
                If Not String.IsNullOrEmpty(xTabInfo.TaskStatus) Then
                    xTaskStatus = xTabInfo.TaskStatus
                End If
            End If

            ' xTaskStatus is non-empty only when xTabInfo was found, so xTabInfo.TaskColor below
            ' is read from a non-null object.
            If Not String.IsNullOrEmpty(xTaskStatus) Then
                ' The id "gc_st_" plus the key gives the element a lookup handle per chat. The
                ' status text goes through Modcommon.ChangeLanguageForText before it is encoded.
                ' The colour is encoded because it lands inside a style attribute.
                xData = String.Format("<div  id='gc_st_{1}' class='pull-right taskstatus-assignee show' style='color:{2}' >{0}</div>", System.Net.WebUtility.HtmlEncode(Modcommon.ChangeLanguageForText(xTaskStatus)), xArg.Key, System.Net.WebUtility.HtmlEncode(xTabInfo.TaskColor))
            End If
            Return xData
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the stylesheet shared by the chat page as one text block. The filter-tab colours are
    ''' computed from Template.CHAT_NAME_HEADER on each call.
    ''' </summary>
    Public Shared Function GetCommonCSS() As String
        Dim xName As Xml.Linq.XName
        Dim xElement As Xml.Linq.XElement

        ' The CSS is carried as the text content of an element named "css". Only its text is
        ' returned at the end.
        xName = Xml.Linq.XName.Get("css", "")
        xElement = New Xml.Linq.XElement(xName)

        ' Doubled quotes in this VB literal become single quotes in the CSS, for example
        ' content:"" and "Courier New". The two concatenations near the end insert the header
        ' colour, once at 0.7 alpha through Modcommon.ToRGB and once as-is through
        ' Modcommon.FromColor.
        xElement.Add("
.task-assignee {
padding-right:10px;
font-size: 15px;
margin-top: 2px;
}
.task-assignee img{
border-radius: 50%;
width: 18px;
height: 18px;
vertical-align: text-top;
}
.taskstatus-assignee {
padding-top:4px;
font-size: 10px;
}
.au_topicons .ack-list img {
width:auto;
height:auto;
cursor:pointer;
}
.au_topicons{
left:-42px !important;
z-index:10;
}
.au_topicons li{
padding-top:5px !important;
padding-bottom:5px !important;
}
.topmoreicons{
padding:0px !important;
}
.badges{
background-color: #6f6e6e;
color: #fff;
display: inline-block;
padding: 3px;
text-align: center;
font-size:9px;
position:absolute;
right:0px;
top:-5px;
}
.name-panel .name img{
padding-right:5px;
vertical-align: bottom;
}
/*** Task Notification ***/
.notify-banner{
/*font-family:lato;
font-weight:bold;*/
padding:20px 0px 0px 0px;
margin-top:5px;
font-weight:600;
}
.notify-banner.leave-banner {
cursor:pointer;
}
.leave-banner img{
vertical-align:sub;
}
.notify-header{
color:#5B5B5D;
}
.notify-header img{
vertical-align:sub;
padding-right:5px;
}
.notify-detail{
margin-left: 0px;
border-left: solid 3px #2EA64A;
margin-top: 0px;
padding-left: 10px;
/*cursor:pointer;*/
}
.white-space-pre{
white-space:pre;
line-height: 15px;
}
.notify-leave .notify-detail{
cursor:default;
}
.notify-taskname{
line-height:20px;
cursor:pointer;
}
.notify-caption, .notify-project{
color:#5B5B5D;
margin-top:10px;
}
.clear-margin-top{
margin-top:0px;
}
.notify-text{
margin-top:4px;
}
.notify-text-bold{
font-weight:700;
margin-top: 6px;
}
.notify-caption-inline{
display:inline-block;
}
.notify-text-inline{
display:inline-block;
padding-left:10px;
}
.extra-line-height{
line-height:18px;
}
.notify-project {
margin-top:12px;
}
.notify-project img{
width:22px;
height:22px;
border-radius: 50%;
vertical-align:middle;
margin-right: 5px;
}
.notify-modifiedby{
color: #5B5B5D;
font-size:11px;
padding-top:10px;
font-style:italic;
}
.notify-text.notify-assignee{
position:relative;
padding-left:30px;
height:25px;
padding-top:5px;
}
.notify-text .middle{
position:absolute;
left:0px;
top:0px;
width:25px;
height:25px;
border-radius: 50%;
}
.notify-buttons{
margin-top:20px;
}
.custom-theme .notify-task{
background: rgba(255, 255, 255, 0.8);
padding:10px 10px 10px 10px;
/*border-radius:0px 0px 5px 5px;*/
}
.task-wf{
position: relative;
display:inline-block;
top: 1px;
left: 0px;
width: 12px;
height: 12px;
overflow: hidden;
margin-right:5px;
}
.task-wf img{
position: absolute;
}
body.dark-theme .task-wf img{left: -13px;}
.custom-theme .notify_container {
background: rgba(255, 255, 255, 0.8);
padding: 10px;
margin-bottom:1px;
}
.custom-theme .notify-banner{
background: rgba(255, 255, 255, 0.8);
/*border-radius:5px 5px 0px 0px;*/
padding:10px 10px 0px 10px;
}
.custom-theme .msg_time{
color:#5B5B5D;
}
.msg_leftgc.task{
/*padding:15px 0px;*/
}
.msg_leftgc .message-data-time{
/*float:right;*/
padding-top:2px;
padding-left:10px;
font-weight:normal;
display: inline-block;
float:none;
}
.msg_leftgc .message-data-name {
padding-top:1px;
/*float:right;*/
padding-left:10px;
font-size:11px;
color:black;
font-weight:normal;
display: inline-block;
float:none;
}
.notify-banner{
padding-top:5px !important;
margin-top:0px;
clear:both;
width:100%;
}
.notify_container{
float:right;
min-width:200px;
}
.notify_container.notify-context{
/*float:none;*/
float:left;
width:90% !important;
display: inline-block;
position:relative;
}
.notify-context .react-message{
top:6px;
}
.nobg{
background-color:transparent;
margin: 0px;
width:100%;
max-width:100%;
padding: 5px 0px;
}
.notify-header .msg_time, .notify-taskname .msg_time{
float: none;
display: inline;
padding-left: 20px;
padding-top:2px;
}
.message.nobg{
/*padding-top:10px;*/
line-height: 13px;
border:0px !important;
padding: 20px 7px 20px 7px !important;
}
.custom-theme .message.nobg{
padding: 20px 0px !important;
}
/*body.chat-style2 .message.nobg{
padding:10px 7px 7px 7px;
}*/
.message.nobg .uphoto{
top:15px;
}
.custom-theme .nobg .message-data {
background: rgba(255, 255, 255, 0.8);
display:block;
float:left;
padding:5px 0px 5px 10px;
width:100%;
}
.hday-img{  
vertical-align:-1px;
}
.leave-color {
border-radius: 25px;
width: 10px;
height: 10px;
padding-bottom: 0px;
vertical-align: bottom;
margin-right: 5px;
display: inline-block;
background-color: aquamarine;
}
.quick-leave-request .leave-color {
margin-top: 2px;
margin-right: 0px;
vertical-align: baseline;
}
.leave-types{
border:0px;
background-color:#E6E6E6;
cursor:pointer;
opacity:0;
}
.leave-types-combo{
display:inline-block;
position:absolute;
}
.leave-types-combo .letype-absname{
position:absolute;
left: 5px;
top:0px;
}
.letype-absarrow{
position:absolute;
right: 0px;
top:6px;
}
.small{
font-size:11px;
}
.hour-img{
width:12px;
height:12px;
vertical-align:-1px;
margin-right:5px;
}
.leave-notify{
text-align:center;
}
.leave-notify .radius_box{
text-align: left;
padding: 8px 15px !important;
cursor:pointer;
}
.custom-theme .leave-notify {
background-color:transparent;
}
.leave-notify .msg_alertstatus{
text-align:center;
}
.leave-notify .notify-text{
display:inline-block;
}
/*** End Task Notification ***/
/*** Video Conference ***/
.vc_reply{
cursor:default;
border-left-color: #3892FF !important;
background-color:transparent !important;
}
.vc_container{
padding: 8px 10px 10px 10px;
background-color: #E8F1FB;
-webkit-border-radius: 0 6px 6px 0;
border-radius: 0 6px 6px 0;
box-sizing: border-box;
}
.vc_container:after{
content: """";
display: block;
clear: both;
}
.vc_container img{
float:left;
width: 38px;
height: 38px;
margin-top: 2px;
margin-right: 10px;
}
.vc_container .reply_name{
display: block;
font-size: 14px;
font-weight: bold;
color: #2A5C8A !important;
padding-top: 0;
margin-bottom: 4px;
}
.vc-lbox{
float:left;
}
.vc-lbox + .vc-lbox{
display: block;
float: none;
margin-left: 48px;
overflow: hidden;
}
.vc_container .room-id{
float: none;
display: block;
font-size: 13px;
color: #6B7785;
margin-bottom: 8px;
line-height: 20px;
}
.vc_container .room-id-chip{
display: inline-block;
padding: 1px 8px;
margin-left: 4px;
background-color: #E4ECF3;
color: #2A5C8A;
font-family: Consolas, ""Courier New"", monospace;
font-size: 13px;
font-weight: bold;
letter-spacing: 0.5px;
-webkit-border-radius: 10px;
border-radius: 10px;
pointer-events: none;
}
.vc_message{
float: none;
display: block;
}
.vc_message a.vc_link{
display: inline-block;
padding: 5px 14px 5px 11px;
background-color: #28A745;
color: #FFFFFF !important;
font-size: 12px;
font-weight: bold;
text-decoration: none;
cursor: pointer;
-webkit-border-radius: 14px;
border-radius: 14px;
line-height: 16px;
}
.vc_message a.vc_link:hover{
background-color: #1F8A38;
text-decoration: none;
}
.vc_message .vc_link_icon{
display: inline-block;
margin-right: 6px;
font-size: 10px;
line-height: 16px;
vertical-align: top;
pointer-events: none;
}
/*** End Video Conference ***/
.user-notify{
background: #dc3545;
padding: 5px 10px;
border-radius: 15px;
color: #ffffff;
clear: both;
white-space: nowrap;
position: fixed;
left:50%;
bottom:5px;
transform: translate(-50%, 0%);
display:none;
}
/**** Voip Notification ****/
/*#voip-notification{
left: 0px;
right: 0px;
bottom:0px;
width: 100%;
position: fixed;
z-index: 1000;
box-sizing: border-box;
background-color:#007bff;
padding:5px;
display:none;
}
#voip-notification .uphoto img {
border-radius: 50%;
vertical-align: middle;
}
#voip-notification .uname{
padding-left:10px;
padding-top:4px;
color:#ffffff;
}
#voip-notification .name {
font-size: 12px;
font-weight: bold;
}
#voip-notification .call-status{
font-size: 11px;
margin-top:4px;
}
#voip-notification .call-buttons{
padding-top:7px;
padding-right:10px;
}
#voip-notification .call-buttons img{
margin-left:5px;
cursor:pointer;
}*/
/**** End Voip Notification ****/
/*** Groupchat vertical Users ***/
.vertical-user-container{
position:fixed;
background: #F3F3F3;
top:118px;
bottom:0px;
left:0px;
padding-left:10px;
/* room for the thin scrollbar - RIGHT_GAP*2 + the narrow 4px thumb. The panel is
   border-box and a fixed 180px, so this comes off the names, the same way the
   native 17px bar used to, and it has to be padding rather than margin or the
   pointer resting in the gutter would not count as hovering the list. */
padding-right:12px;
padding-top:2px;
padding-bottom:5px !important;
min-width:180px;
max-width:180px;
display:none;
overflow-y:auto;
}
.vertical-user-container.panel-pin{
padding-top:38px;
}
.name-panel.top-left .tab-content-header .group{
background: #F3F3F3;
top:91px;
left:0px;
/*position:fixed;
padding-left:10px;*/
}
.name-panel.top-left {
/*min-height: 40px;*/
}
/*.panel-body-move{
top:117px !important;
}
.panel-pin.panel-body-move{
top:148px !important;
}*/
/*** End Groupchat vertical Users ***/
.dfm_reply{
border-left:solid 0px;
}
.df_reply{
cursor:pointer;
}
.drive-img{
position:relative;
width:18px;
height:18px;
overflow:hidden;
float:left;
margin-right: 5px;
}
.drive-img img{
position:absolute;
left:0px;
top:3px;
}
.admin-msg-alert{
background-color:#F1F1F1;
color:#0075DD;
height: 30px;
display:none;
text-align: center;
padding-top: 7px;
position: fixed;
bottom: 0px;
right: 0px;
left: 0px;
}
.admin-only .admin-msg-alert{
display:block;
-webkit-touch-callout: none;
-webkit-user-select: none;
-khtml-user-select: none;
-moz-user-select: none;
-ms-user-select: none;
user-select: none;
}
.admin-only .panel-body{
bottom:30px;
}
.quick-leave-request{
position:fixed;
bottom:0px;
margin:0px;
margin-left: auto;
margin-right: auto;
width:90%;
left:5%;
padding:10px;
border-top-left-radius:15px;
border-top-right-radius:15px;
z-index:1000;
}
.quick-leave-request .notify-detail{
border:0px;
cursor:default;
}
.quick-leave-request .notify-banner{
font-size:15px;
font-weight:700;
padding-left:10px;
}
.quick-leave-request .notify_container{
padding:10px 0px !important;
margin-bottom:0px;
}
.quick-leave-request, .quick-leave-request .notify-banner, .quick-leave-request .notify_container {
background-color:#E6E6E6;
}
.quick-leave-request .notify-banner, .quick-leave-request .notify_container, .quick-leave-request  .notify-text{
color:black !important;
}
.close-leave-request, .popup-leave-request{
position:absolute;
right:10px;
top:12px;
cursor:pointer;
padding:5px;
}
.popup-leave-request{
top: 11px;
right: 30px;
}
.popup-leave-request img{
width:10px;
height:10px;
}
.comments-box{
display:none;
}
.approver-comments{
margin: 5px 0px;
padding: 6px 12px;
border-radius: 4px;
background-color:#F4F4F4;
border:0px;
min-height: 30px;
cursor:initial;
line-height: 18px;
}
.approver-comments pre, .approver-comments div{
margin: 0px;
padding: 0px;
border: 0px;
border-image: none;
font-size: 100%;
vertical-align: baseline;
}
[contenteditable] {
outline: transparent solid 0px;
}
.comments-arrow{
color:#006AD5;
}
.comments-arrow:hover{
text-decoration:underline;
}
.comments-arrow img{
vertical-align:text-bottom;
}
.quote{
font-size:30px;
display:block;
padding-top:5px;
height:20px;
}
.quote-right{
text-align:right;
padding-top: 0px;
padding-bottom: 5px;
}
.quote_message{
max-height:none !important;
padding:0px 10px;
white-space: normal !important;
}
.quote_message_full{
max-height:100%;
}
.quote-more{
text-align:center;
display:none;
height:14px;
}
#au_seen-users-list .popover-header{
display:none;
}
.group-pane #au_seen-users-list .popover-header{
display:block;
}
#au_seen-users-list .popover-content{
min-width: auto;
}
.group-pane #au_seen-users-list .popover-content{
min-width: 120px;
}
.just-notify{
margin: 0px auto;
padding: 9px 15px;
left: 50%;
bottom: 6px;
position: fixed;
z-index: 1000;
border-radius: 10px;
background-color: #ffffff;
color: #1a1d24;
-ms-transform: translateX(-50%);
-webkit-transform: translateX(-50%);
transform: translateX(-50%);
max-width:80%;
display:none;
-webkit-box-shadow: 0 6px 16px rgba(0,0,0,0.18), 0 1px 2px rgba(0,0,0,0.12);
box-shadow: 0 6px 16px rgba(0,0,0,0.18), 0 1px 2px rgba(0,0,0,0.12);
line-height: 18px;
}
body.dark-theme .just-notify{
background-color: #2a2c31;
color:#f2f2f2;
-webkit-box-shadow: 0 6px 16px rgba(0,0,0,0.55), 0 1px 2px rgba(0,0,0,0.45);
box-shadow: 0 6px 16px rgba(0,0,0,0.55), 0 1px 2px rgba(0,0,0,0.45);
}
/*** multi select checkbox ***/
.ms-msg-panel{
display:none !important;
}
.msc-container{
position:relative;
}
.msc-container .custom-chkbox{
display:none;
position:absolute;
left:-7px;
top:6px;
padding-left:0;
}
/* New pill-style checkbox for multi-select messages (scoped to .msc-container so poll checkboxes are unaffected) */
.msc-container .custom-chkbox .chkbox-container{
padding-left:0;
margin-bottom:0;
width:18px;
height:18px;
}
.msc-container .custom-chkbox .checkmark{
width:16px;
height:16px;
border-radius:50%;
background-color:#ffffff;
border:1.5px solid #b0b0b0;
-webkit-transition: all .15s ease;
transition: all .15s ease;
}
body.dark-theme .msc-container .custom-chkbox .checkmark{
background-color:#222;
border:1.5px solid #555;
}
.msc-container .custom-chkbox .chkbox-container:hover .checkmark{
border-color:#2196F3;
background-color:#e8f2fc;
}
body.dark-theme .msc-container .custom-chkbox .chkbox-container:hover .checkmark{
border-color:#2196F3;
background-color:#1e2a36;
}
.msc-container .custom-chkbox .chkbox-container input:checked ~ .checkmark,
body.dark-theme .msc-container .custom-chkbox .chkbox-container input:checked ~ .checkmark{
background-color:#2196F3;
border:1.5px solid #2196F3;
-webkit-box-shadow: 0 0 0 3px rgba(33,150,243,.22);
box-shadow: 0 0 0 3px rgba(33,150,243,.22);
}
.msc-container .custom-chkbox .chkbox-container .checkmark:after{
left:5px;
top:2px;
width:4px;
height:9px;
border:solid #fff;
border-width:0 2px 2px 0;
-webkit-transform: rotate(45deg);
-ms-transform: rotate(45deg);
transform: rotate(45deg);
}
.chat-pane.mselect-msg .msc-container .custom-chkbox, .chat-pane.mselect-msg .ms-msg-panel{
display:block !important;
}
.ms-msg-panel .name{
margin-top: 10px;
}
.chat-pane.mselect-msg .message{
margin-left:20px;
}
.group-pane.mselect-msg .message{
margin-left:65px;
}
.group-pane.mselect-msg .other-message .uphoto{
left: -68px;
}
.ms-overlap{
position:absolute;
left:0px;
right:-60px;
top:0px;
bottom:0px;
z-index:10;
display:none;
}
.chat-pane.mselect-msg .ms-overlap{
display:block !important;
}
@media all and (min-width:1000px) {
.group-pane.mselect-msg .my-message .uphoto{
left: -68px;
}
}
@media (max-width:1000px) {
.my-message .ms-overlap{
left:-60px;
right:0px;
}
}
.group-pane.mselect-msg .msc-container .custom-chkbox{
left: 38px;
}
/*** end multi select checkbox ***/
/*** Workflow ***/
.workflow{
position:absolute;
right:3px;
top:4px;
width:12px;
height:12px;
overflow:hidden
}
.workflow img{
position:absolute;
}
/*** End Workflow ***/
/*** Obo ***/
.msg-row {
padding:5px 0px;
border-bottom:solid 1px #FFF;
}
.msg-row .msg-time {
color: #979797;
padding-left: 0px;
padding-top: 3px;
font-size: 8pt;
white-space:nowrap;
overflow: hidden;
text-overflow: ellipsis;
width:200px;
}
/*** End Obo ***/
/*** Chat Filter Tab ***/
.filter-tab-containter{
display: inline-block;
}
.filter-tab-containter ul.filter-tab {
list-style: none;
border-bottom: 0px solid #2F7FCF;
margin-left: 30px;
}
.filter-tab-containter ul.filter-tab > li {
display: inline-block;
/*padding: 0px 2px 4px 2px;*/
margin: 0px 8px;
cursor: pointer;
color:" & Modcommon.ToRGB(Template.CHAT_NAME_HEADER, "0.7") & ";
padding: 2px 4px 4px 4px;
margin-top:-2px;
}
.filter-tab-containter ul.filter-tab > li:hover, .filter-tab-containter ul.filter-tab > li.active {
color:" & Modcommon.FromColor(Template.CHAT_NAME_HEADER) & ";
}
.filter-tab-containter ul.filter-tab > li.active {
border-bottom: solid 2px #2F7FCF;
font-weight: 600;
}
ul.filter-tab > li.new-chat{
background-color: #FF6C00;
color: white !important;
font-weight: 600;
}
ul.filter-tab > li.my-new-chat {
background-color: #0FA3B1;
}
.f_chat{
position:relative;
}
.f_chat .tab-badge{
left: -7px;
top:5px;
}
li.f_allfiles img{
vertical-align:middle;
padding: 3px 5px 0px 5px;
}
.popover-expand-content{
padding:4px 0px;
}
.popover-expand-content li{
display:block;
clear:both;
float:none;
padding: 3px 10px;
cursor:pointer;
}
.popover-expand-content li:hover {
background-color: #e6f0fa;
}
.popover-expand-content li.active{
background-color:#428bca;
color:#ffffff;
}
/*** End Chat Filter Tab ***/
/*** Filter Tab at Top ***/
.name-panel .name{
float:left;
width:50% !important;
}
@media all and (max-width:600px) {
  .name-panel .name{
  width:48% !important;
  }
}
@media all and (max-width:500px) {
  .name-panel .name{
  width:43% !important;
  }
}
@media all and (max-width:450px) {
  .name-panel .name{
  width:38% !important;
  }
}
.chat-top-icons{
position:relative !important;
top:auto !important;
right:auto !important;
}
.chat-top-icons, .filter-tab-containter{
float:right;
padding-top:5px;
}
.filter-tab-containter {
padding-right:20px;
}
.filter-tab-containter ul.filter-tab{
margin-left:0px;
}
.name-panel .status{
clear:both;
float:left;
}
.name-holder{
width:100% !important;
}
.name-margin {
margin-left: 45px !important;
}
.pane-gc-photo{
position:absolute;
}
.name-panel-popup .tab-content-header {
clear:both;
}
.panel-body-move .gallery-info {
left: 180px;
}
.gallery-info .dashedline{
margin-top: 0px;
}
/*** End Filter Tab at Top ***/
/*** New Font and Size ***/
.filter-tab-containter ul.filter-tab > li{
padding-bottom:3px;
}
/*** End New Font and Size ***/
.mention-user.disabled {
cursor: default;
pointer-events: none;
text-decoration: none;
}
")

        ' XElement.Value returns the concatenated text content, so the element tag never appears
        ' in the returned CSS.
        Return xElement.Value
    End Function

#Region "Chat page helpers"

    ''' <summary>Group announcements share one tab (the Announcement plug-in, when merged).</summary>
    Public Shared Function IsMergeAnnouncement(xArg As ExtendsChatArgs) As Boolean
        ' True only when all four conditions hold: an argument exists, it is a plug-in tab, the
        ' plug-in is "Announcement", and the IS_GROUP_ANNOUNCEMENTS setting is on.
        Return xArg IsNot Nothing AndAlso xArg.IsPlugin AndAlso xArg.PluginName = "Announcement" AndAlso IS_GROUP_ANNOUNCEMENTS
    End Function

    ''' <summary>
    ''' Name-only overload. It passes no UserInfo, so the full overload looks the user up by name.
    ''' </summary>
    Public Shared Sub AddUserColor(xArg As ExtendsChatArgs, name As String)
        AddUserColor(xArg, Nothing, name)
    End Sub

    ''' <summary>The plug-in screen shown in the chat's tab, found in the plug-ins' form lists by key.</summary>
    Public Shared Function GetPluginDetail(xArg As ExtendsChatArgs) As OM.Plugin.Details
        ' Returns Nothing when the argument or key is missing, when no form list holds the key, or
        ' when an exception is logged.
        Try
            If xArg Is Nothing OrElse String.IsNullOrEmpty(xArg.Key) Then Return Nothing
            ' Announcement forms are checked first, with ContainsKey. A key present there wins
            ' over every other list.
            If AnnouncementForms.ContainsKey(xArg.Key) Then Return AnnouncementForms(xArg.Key)
            ' The lists are searched in this fixed order and the first hit is returned. A
            ' Hashtable returns Nothing for a missing key, and TryCast turns a non-Details value
            ' into Nothing, so both cases move on to the next list.
            For Each forms As Hashtable In {FileForms, PollForms, PropertyForms, MailForms, MeetingForms, NotesForms, ReminderForms, TaskForms, DeskForms, AiChatForms}
                Dim f As OM.Plugin.Details = TryCast(forms(xArg.Key), OM.Plugin.Details)
                If f IsNot Nothing Then Return f
            Next
            ' OboForm is a single form, not a list, so it matches only when its own Key equals the
            ' chat key.
            Dim obo As OM.Plugin.Details = TryCast(OboForm, OM.Plugin.Details)
            If obo IsNot Nothing AndAlso obo.Key = xArg.Key Then Return obo
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>Tab of a plug-in screen: its title and close mark, like a chat's tab.</summary>
    Public Shared Function GetPluginTab(xArg As ExtendsChatArgs, pluginFrm As OM.Plugin.Details) As String
        ' Builds the tab markup. The anchor selects the tab by key, and the close span calls
        ' closechattab with the same key and 1.
        Dim sb As New System.Text.StringBuilder
        sb.AppendFormat("<a class='mnuarrow' onclick='javascript:selectchattab(""{0}"")'>", xArg.Key)
        ' The form's caption is preferred, and the chat's name is used when no form is passed.
        ' Either one is HTML-encoded.
        sb.AppendFormat("<h6 class='user-name'>{0}</h6>", System.Net.WebUtility.HtmlEncode(If(pluginFrm IsNot Nothing, pluginFrm.Text, xArg.Name)))
        ' The badge number div is left empty here.
        sb.Append("<div class='tab-badge'><div class='tab-badge-num'></div></div>")
        sb.Append("</a>")
        sb.AppendFormat("<span class='close' onclick='javascript:closechattab(""{0}"",1)'>&times</span>", xArg.Key)
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Sets the scroll position of the chat body with id "cb_" plus the key, through the page's
    ''' setscrolltop function. It does nothing when there is no form, the browser is disposed, or no
    ''' document is loaded.
    ''' </summary>
    Public Shared Sub SetTabScrollTop(cMaster As ChatMaster, key As String, top As Long)
        Try
            If cMaster Is Nothing OrElse cMaster.IsWebBrowserDisposed(False) OrElse cMaster.webChat.Document Is Nothing Then Exit Sub
            cMaster.webChat.Document.InvokeScript("setscrolltop", New Object() {"cb_" & key, top})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the chat body's scroll offset through the page's getscrolltop function. It returns 0
    ''' when the browser is unavailable, the script returns Nothing, or the call fails, so 0 also
    ''' covers "unknown".
    ''' </summary>
    Public Shared Function GetActiveTabScrollTop(cMaster As ChatMaster, key As String) As Long
        Try
            If cMaster Is Nothing OrElse cMaster.IsWebBrowserDisposed(False) OrElse cMaster.webChat.Document Is Nothing Then Return 0
            Dim top As Object = cMaster.webChat.Document.InvokeScript("getscrolltop", New Object() {"cb_" & key})
            If top Is Nothing Then Return 0
            ' InvokeScript returns an Object. CLng converts the script's number, and a value that
            ' cannot be converted is caught and logged.
            Return CLng(top)
        Catch ex As Exception
            LogData(ex)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Scrolls the chat body "cb_" plus the key to its end through scrolltobottombody, with the
    ''' same guards as SetTabScrollTop.
    ''' </summary>
    Public Shared Sub SetActiveTabScrollBottom(cForm As ChatMaster, xArg As ExtendsChatArgs)
        Try
            If cForm Is Nothing OrElse xArg Is Nothing OrElse cForm.IsWebBrowserDisposed(False) OrElse cForm.webChat.Document Is Nothing Then Exit Sub
            cForm.webChat.Document.InvokeScript("scrolltobottombody", New String() {"cb_" & xArg.Key})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>A colour per group member for the name above his messages.</summary>
    Public Shared Sub AddUserColor(xArg As ExtendsChatArgs, Optional u As OM.User.UserInfo = Nothing, Optional name As String = "")
        ' Only the first colour given to a name is kept. A name already present, or an empty name,
        ' leaves Gcolor unchanged.
        Try
            If xArg Is Nothing OrElse String.IsNullOrEmpty(name) OrElse xArg.Gcolor.ContainsKey(name) Then Exit Sub
            If u Is Nothing Then u = UserCollection.GetUserByName(name)
            ' An unknown user gets id 0, so GetUserColor picks the colour from the name's
            ' characters.
            xArg.Gcolor.Add(name, GetUserColor(If(u Is Nothing, 0L, u.UserId), name))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The palette has five entries, and every member colour is one of them.
    ''' </summary>
    Private Shared ReadOnly _userColors As String() = {"#868687", "#993300", "#3399ff", "#000033", "#996633"}

    ''' <summary>One of the member colours, picked by user id (by name for unknown users).</summary>
    Public Shared Function GetUserColor(userID As Long, name As String) As String
        ' A positive id is used as-is. Otherwise the code adds the character codes of the name,
        ' and an empty name gives 0. For id 7, 7 Mod 5 = 2 gives "#3399ff". For the name "Al" with
        ' no id, 65 + 108 = 173, and 173 Mod 5 = 3 gives "#000033".
        Dim n As Long = If(userID > 0, userID, If(String.IsNullOrEmpty(name), 0, name.Sum(Function(c) AscW(c))))
        Return _userColors(CInt(n Mod _userColors.Length))
    End Function

    ''' <summary>
    ''' Class of the status mark: online, idle or offline (the body's mark has the "-m" variant).
    ''' st = None takes the user's own status.
    ''' </summary>
    Public Shared Function GetUserStatusHtmlClass(u As OM.User.UserInfo, Optional isBody As Boolean = False, Optional st As OM.User.UserStatus = OM.User.UserStatus.None) As String
        ' An explicit status wins. With None and no user, st stays None and falls to "offline".
        If st = OM.User.UserStatus.None AndAlso u IsNot Nothing Then st = u.UserStatus
        Dim kind As String
        Select Case st
            Case OM.User.UserStatus.Online, OM.User.UserStatus.Available, OM.User.UserStatus.Busy, OM.User.UserStatus.DoNotDisturb, OM.User.UserStatus.ND,
                 OM.User.UserStatus.OnThePhone, OM.User.UserStatus.OnPhone, OM.User.UserStatus.InMeeting, OM.User.UserStatus.OnDuty,
                 OM.User.UserStatus.ActiveOnClientBrowser, OM.User.UserStatus.ActiveOnMobileBrowser, OM.User.UserStatus.Mobile, OM.User.UserStatus.MobileOnline,
                 OM.User.UserStatus.Online_Mobile, OM.User.UserStatus.OnlineFromMobile, OM.User.UserStatus.OnMobile
                ' Each of these statuses counts as online, including busy, do-not-disturb, meeting
                ' and mobile states.
                kind = "online"
            Case OM.User.UserStatus.Away, OM.User.UserStatus.Idle, OM.User.UserStatus.AwayFromMobile, OM.User.UserStatus.SteppedOut, OM.User.UserStatus.Lunch, OM.User.UserStatus.Meeting
                ' Idle statuses return at once, so they get "useridle-icon" even for the body
                ' mark. No "-m" variant is produced for them.
                Return "useridle-icon"
            Case Else
                kind = "offline"
        End Select
        ' For example, Online with isBody gives "useronline-m-icon", and an unmatched status
        ' without isBody gives "userofflineicon"... no: it gives "useroffline-icon".
        Return If(isBody, String.Format("user{0}-m-icon", kind), String.Format("user{0}-icon", kind))
    End Function

    ''' <summary>A user's status changed: his tab and pane in the chat page follow.</summary>
    Public Shared Sub ChangeUserStatus(cForm As ChatMaster, u As OM.User.UserInfo, st As OM.User.UserStatus, xArg As ExtendsChatArgs)
        Try
            ' No script is called when the form or user is missing or the browser has no live
            ' document.
            If cForm Is Nothing OrElse u Is Nothing OrElse cForm.IsWebBrowserDisposed(False) OrElse cForm.webChat.Document Is Nothing Then Exit Sub
            If st = OM.User.UserStatus.None Then st = u.UserStatus
            ' An open chat argument supplies the key. Without one, the user's own key is used.
            Dim key As String = If(xArg IsNot Nothing, xArg.Key, u.Key)
            ' userstatuschange receives the key, the status text from Modcommon.GetUserListStatus,
            ' and both mark classes (tab and body), so one call can update both places.
            cForm.webChat.Document.InvokeScript("userstatuschange", New String() {key, Modcommon.GetUserListStatus(Nothing, st), GetUserStatusHtmlClass(u, False, st), GetUserStatusHtmlClass(u, True, st)})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>Task-scheduled form of IChatTabs.ChangeTabTitleAndImage: key, title, image path.</summary>
    Public Shared Sub ChangeTabTitleAndImage(args As String())
        ' The array layout is index 0 the key, 1 the title and 2 the image path. Shorter arrays
        ' are ignored, and extra elements are never read.
        Try
            If args Is Nothing OrElse args.Length < 3 Then Exit Sub
            ICHAT_TABS.ChangeTabTitleAndImage(args(0), args(1), args(2))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>The chat counts in the task-bar title of the main window until it is read.</summary>
    Public Shared Sub AddTitleInTaskBar(key As String)
        ' The key is registered in TitlebarChatCount first, so the title refresh that follows
        ' includes it.
        Try
            TitlebarChatCount.AddUser(key)
            frmMain.ChangeTitleInTaskBar(False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub RemoveTitleInTaskBar(key As String)
        Try
            ' Keys that were never counted are skipped, so the main title is only refreshed when
            ' something was recorded.
            If Not TitlebarChatCount.CheckUserExists(key) Then Exit Sub
            TitlebarChatCount.ReplaceUser(key)
            frmMain.ChangeTitleInTaskBar(False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>Every chat window closes (the view changes between tabs and pop-ups).</summary>
    Public Shared Sub CloseAllChatForms()
        Try
            ' The forms of both collections are copied to a list before any is closed, so the loop
            ' is not disturbed if closing a form changes those collections. Entries that are not
            ' ChatMaster are skipped by OfType.
            For Each f As ChatMaster In ChatForms.Values.OfType(Of ChatMaster)().Concat(GroupChatForms.Values.OfType(Of ChatMaster)()).ToList()
                If Not f.IsDisposed Then f.Close()
            Next
            ' Both collections are emptied after the loop, whether or not closing removed the
            ' forms.
            ChatForms.Clear()
            GroupChatForms.Clear()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>Acknowledgement mark of a message (bullet picture with the given class).</summary>
    Public Shared Function GetAckImg(cssClass As String) As String
        Return String.Format("<span class='ack-bullet'>{0}</span>", HtmlHelper.GetBulletImage("Acknowledgement", cssClass))
    End Function

    ''' <summary>Places the "open file" links over the top left of a shown picture.</summary>
    Public Shared Function GetOpenFileLeftTopStyle(width As Integer, height As Integer) As String
        ' The style places the links at the point from GetOpenFileLeftTop, measured from the
        ' picture's top left.
        Dim p As Point = GetOpenFileLeftTop(width, height)
        Return String.Format("position:absolute;left:{0}px;top:{1}px", p.X, p.Y)
    End Function

    ''' <summary>Where the "open file" links go over a picture of this size: its bottom right corner.</summary>
    Public Shared Function GetOpenFileLeftTop(width As Integer, height As Integer) As Point
        ' The point is 80 pixels left of the right edge and 24 pixels above the bottom, clamped at
        ' 0. A 300x200 picture gives (220, 176). A 50x20 picture gives (0, 0).
        Return New Point(Math.Max(width - 80, 0), Math.Max(height - 24, 0))
    End Function

    ''' <summary>The larger of the two widths, for the width of a file's row.</summary>
    Public Shared Function GetMaxSize(maxWidth As Integer, width As Integer) As Integer
        Return Math.Max(maxWidth, width)
    End Function

    ''' <summary>A reaction emoji as a small picture.</summary>
    Public Shared Function ReplaceEmojiSymbolToImageMini(emoji As String) As String
        ' The mini class is added by replacing the exact text class="emojione". Output without
        ' that exact attribute comes back unchanged.
        Return Modcommon.ReplaceEmojiSymbolToImage(emoji).Replace("class=""emojione""", "class=""emojione emoji-mini""")
    End Function

    ''' <summary>The pinned message's bar: name, text and date, the list carrying the message id.</summary>
    Public Shared Function GetPinMessageInnerHtml(xArg As ExtendsChatArgs, key As String, displayName As String, messageID As String, message As String, messageDate As Date) As String
        Dim sb As New System.Text.StringBuilder
        ' The list's mid attribute carries the message id. A click asks the host to focus the
        ' message element "c_" plus the id in chat key.
        sb.AppendFormat("<ul mid='{0}' onclick=""javascript:window.external.FocusToMessage('c_{0}', '{1}', 6, '', '')"">", messageID, key)
        sb.AppendFormat("<li class='pin-name'>{0}</li>", System.Net.WebUtility.HtmlEncode(displayName))
        ' The message is HTML-encoded before emojis are turned into images and URLs into links.
        ' Doing it in the other order would escape the img and anchor tags those steps create.
        sb.AppendFormat("<li class='pin-desc'>{0}</li>", Pathing.ConvertUrlsToLinks(Modcommon.ReplaceEmojiSymbolToImage(System.Net.WebUtility.HtmlEncode(message))))
        sb.AppendFormat("<li class='pin-Date'>{0}</li>", messageDate.ToShortDateTimeFormat())
        sb.Append("</ul>")
        Return sb.ToString()
    End Function

    ''' <summary>Style of the name line above a bubble.</summary>
    Public Shared Function GetNewBubbleHeaderCSS() As String
        Return ".message-data{margin-bottom:2px;font-size:8pt;}.message-data-name{font-weight:bold;}.message-data-time{color:#a8aab1;padding-left:6px;}"
    End Function

    ''' <summary>
    ''' The chat page's own functions beside the chat tabs' script: a chat body scrolled to its top asks for earlier
    ''' messages (window.external.OnWebTabScroll) unless scrolling is off while messages load; the tab menus and the
    ''' command help box.
    ''' </summary>
    Public Shared Function GetChatPageJS() As String
        ' setScrollListener hooks every "panel-body" whose id starts with "cb_". When one reaches
        ' scrollTop 0 and chatscrolldisabled is false, it passes the id minus its three-character
        ' prefix, which is the chat key, to OnWebTabScroll. togglecontextmenu moves the "au_"
        ' element to the given top and flips it between shown and hidden. closechatcommand removes
        ' the parent of the clicked element.
        Return "function disablechatscroll(key){disable_scroll();}function resetscroll(key){instantenablescroll();}" &
               "function setScrollListener(){var l=document.getElementsByClassName('panel-body');for(var i=0;i<l.length;i++){if(l[i].id.indexOf('cb_')==0){l[i].onscroll=function(){if(!chatscrolldisabled&&this.scrollTop==0){window.external.OnWebTabScroll(this.id.substring(3));}};}}}" &
               "function onscrollwindow(){manualscrollwindow(getactivechattabkey());}" &
               "function togglecontextmenu(key,id,top){var p=document.getElementById('au_'+id);if(!p){return;}p.style.top=top+'px';p.style.display=p.style.display=='block'?'none':'block';}" &
               "function getDirectLiChildren(ul){var l=[];for(var i=0;i<ul.children.length;i++){if(ul.children[i].tagName=='LI'){l.push(ul.children[i]);}}return l;}" &
               "function closechatcommand(e){var c=e.parentNode;c.parentNode.removeChild(c);}"
    End Function

#End Region

    ''' <summary>The chat form of a key (see Modcommon.GetChatForm); Nothing when none is open.</summary>
    Public Shared Function GetChatForm(chatKey As String) As ChatMaster
        ' TryCast also gives Nothing when the form found is not a ChatMaster.
        Return TryCast(Modcommon.GetChatForm(chatKey), ChatMaster)
    End Function

    ''' <summary>A plug-in takes a member out of a group chat (IPluginHost.RemoveUserFromGroupChat).</summary>
    Public Shared Sub RemoveUserFromGroupChat(key As String, name As String)
        Try
            Dim cForm As ChatMaster = GetChatForm(key)
            If cForm Is Nothing Then Exit Sub
            ' The chat's argument is read from the chat tabs of that form, since the form alone
            ' does not identify which tab holds the key.
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(cForm, key)
            ' Only group chats and chat rooms have members to remove. Any other chat, or a missing
            ' argument, is left untouched.
            If xArg Is Nothing OrElse Not (xArg.IsGroupChat OrElse xArg.IsChatRoom) Then Exit Sub
            ExtendsGroupChat.RemoveUser(cForm, xArg, name)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
