' Builds the stylesheet for the browser chat tab view and returns it as one string. GetChatTabsCSS
' first turns bundled image resources into strings with HtmlHelper.EmbedImageToSourcePath. It then
' assembles a css XElement from a run of CDATA literals, adding each image string between a
' literal that stops just after an opening url( and the next literal, which starts with the
' closing quote and parenthesis. The element's Value joins all of that text in Add order. Four
' further stylesheets from other helpers are then appended, separated by CR LF pairs. The order of
' the Add calls is the order of the text in the result, and every split point depends on the
' literal on each side of it.
Imports OM.Common

Partial Public Class BrowserChatTabs
    Implements IChatTabs
    ''' <summary>
    ''' Nothing is kept between calls. Each call reads every image resource again and rebuilds the
    ''' whole text, then calls the four helper stylesheets named in the return statement.
    ''' </summary>
    Public Function GetChatTabsCSS() As String Implements IChatTabs.GetChatTabsCSS
        ' The returned string is placed as is inside url("...") in the .new-message rule, which
        ' draws the new-message marker on a tab. A double quote inside it would end the CSS string
        ' early and break every rule after it.
        Dim notificationImg As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.message_notification, "message_notification.gif")
        Dim g_bg_col = Modcommon.FromColor(Template.BACKGROUND_COLOR)
        Dim g_tdbox_col = Modcommon.FromColor(Template.DATE_HEADER_COLOR)
        Dim g_rusername_col = Modcommon.FromColor(Template.TEMPLATE_COLORS(Template.TEMPLATE_COLOR_INDEX, 0))
        Dim rclog_col = Modcommon.FromColor(Template.TEMPLATE_COLORS(Template.TEMPLATE_COLOR_INDEX, 2))
        Dim rclettter_col = Modcommon.FromColor(Template.RIGHT_HEADER_COLOR)

        ' These mobile online and offline images become the backgrounds of span.useronline-m-icon
        ' and span.useroffline-m-icon. Both are wrapped in single-quoted url('...'), so neither
        ' returned string may contain a single quote without breaking that rule and the rest of
        ' the sheet.
        Dim mobileImg As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.mobile2, "mobile2.png")
        Dim mobileOfflineImg As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.mobile_offline2, "mobile_offline2.png")

        ' There are seventeen icons, one for each class from .network-1 to .network-17, added
        ' below in the same numbered order. .network-0 gets no image, only display:none, so an
        ' element with class network-0 shows nothing.
        Dim NetworkStrength1Img As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.network1_16, "network1_16.png")
        Dim NetworkStrength2Img As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.network2_16, "network2_16_2.png")
        Dim NetworkStrength3Img As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.network3_16, "network3_16.png")
        Dim NetworkStrength4Img As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.network4_16, "network4_16.png")
        Dim NetworkStrength5Img As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.network5_16, "network5_16.png")
        Dim NetworkStrength6Img As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.network6_16, "network6_16.png")
        Dim NetworkStrength7Img As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.network7_16, "network7_16.png")
        Dim NetworkStrength8Img As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.network8_16, "network8_16.png")
        Dim NetworkStrength9Img As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.network9_16, "network9_16.png")
        Dim NetworkStrength10Img As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.network10_16, "network10_16.png")
        Dim NetworkStrength11Img As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.network11_16, "network11_16.png")
        Dim NetworkStrength12Img As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.network12_16, "network12_16.png")
        Dim NetworkStrength13Img As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.network13_16, "network13_16.png")
        Dim NetworkStrength14Img As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.network14_16, "network14_16.png")
        Dim NetworkStrength15Img As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.network15_16, "network15_16.png")
        Dim NetworkStrength16Img As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.network16_16, "network16_16.png")
        Dim NetworkStrength17Img As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.network17_16, "network17_16.png")

        ' These two images are added further down into .leave-today and then .leave-tomorrow, in
        ' that order.
        Dim leaveTodayImg = HtmlHelper.EmbedImageToSourcePath(My.Resources.leave_today_16, "leave_today_16.png")
        Dim leaveTomorrowImg = HtmlHelper.EmbedImageToSourcePath(My.Resources.leave_tomorrow3_16, "leave_tomorrow3_16.png")

        ' This image is used as the .terminal-client background, but that rule also sets
        ' display:none. The icon therefore shows only where a later or more specific rule sets
        ' display again.
        Dim terminalClientImage = HtmlHelper.EmbedImageToSourcePath(My.Resources.terminal_client_16_n, "terminal_client_16_n.png")

        ' The vertical offsets in this literal stack fixed layers. .nav-tabs is fixed at the top
        ' with tabs 59px tall, .name-panel is fixed at top:60px with min-height 58px, and
        ' .panel-body starts at top:117px. Inside .chat-pane-popup the name panel moves to 0 and
        ' the body to 58px. Changing the tab height means moving these values together. Values
        ' ending in \9 or \0, and properties prefixed with *, are read only by older Internet
        ' Explorer and ignored by other engines.
        Dim cssElement As XElement = <css><![CDATA[
.chat-pane .fixed{
top: 120px;
right:14px;
}
.pull-left{
float:left;
}
.pull-right{
float:right;
}
.clearfix{clear:both;display:block;}
.nav {
display: -ms-flexbox;
display: flex;
-ms-flex-wrap: wrap;
flex-wrap: wrap;
padding-left: 0;
margin-bottom: 0;
list-style: none;
}
.nav-tabs {
border-bottom: 1px solid #ddd;
position:fixed;
background-color:white;
width:100%;
z-index:1000;
padding-right: 51px;
left:0px;
right:0px;
padding-left:10px;
box-sizing: border-box;
}
.nav-tabs > li.tab{
position:relative;
float:left;
}
li.tab{
margin-right: 5px;
}
.nav-tabs-bg{
display:none;
}
.page-chat-bar .nav-tabs {
position: relative;
padding-left: 5px;
padding-right: 80px;
}
.nav-tabs li.dropdown {
position: absolute;
right: 0;
}
.nav-tabs li > a {
color: #333333;
/*margin-right: 5px;*/
padding: 0px 5px;
cursor:pointer;
}
.close:hover,
.close:focus {
color: black;
text-decoration: none;
cursor: pointer;
}
.dropdown-menu > li > .close {
top: 7px;
display: none;
}
.page-chat-bar .dropdown-menu > li span.badge {
display: inline-block;
background: #FF8E00;
}
.nav-tabs li.active > a, .nav-tabs li.active > a:hover, .nav-tabs li.active > a:focus {
color: #333;
}
.nav-tabs  li.msg-alert > .close {
color: #000;
}
.nav-tabs  li.msg-alert > a .badge {
background-color: #fff;
color: #333;
}
.nav-tabs {
margin-top: 0px;
}
.panel-body {
margin: 0;
padding: 0px 15px;
/*position:relative;
margin-top:100px;*/
/*position:fixed;*/
position: absolute; 
left:0px;
right:0px;
top:117px;
bottom: 0px\0;
width:100%\9;
width:auto;
overflow-y:auto;
overflow-x:hidden;
}
.nav.nav-tabs  li.hidden-tab {
display: none !important;
}
/* end page chat bar */
/* tab GUI */
.nav-tabs  li.active > a, .nav-tabs  li.active > a:hover, .nav-tabs  li.active > a:focus {
border-color: #fff;
display: inline-block;
text-align: center;
}
.nav-tabs li > .close, .pane-photo .close{
font-size: 16px;
position: absolute;
right: 0px;
top: 0;
cursor:pointer;
/*opacity: 0;
filter: alpha(opactity=0);*/
display:none;
padding:0px 0px 3px 3px;
}
.pane-photo .close{
right: 8px;
top: -4px;
}
.nav-tabs  li > .close:hover, .pane-photo .close:hover{
color:red;
}
.nav-tabs li.tab {
margin-bottom: 0px;
display: flex;
/*text-align: center;*/
height: 59px !important;
position:relative;
/*float:left;*/
*float:left; /* IE7 */
}
.nav-tabs li.tab:hover .close, .pane-photo:hover .close{
opacity: .5;
filter: alpha(opactity=50);
display: inline;
}
.nav-tabs li.tab.active .tab-user-photo {
opacity: 1;
}
.nav-tabs li.tab.active {
margin-bottom: 0px;
background: #fff;
}
.nav-tabs li.tab.active > a, .nav-tabs  li.tab.active > a:hover, .nav-tabs  li.tab.active > a:focus {
border-bottom: 3px solid #318ce7;
}
.nav-tabs li.tab > a:hover {
//border-color: #fff;
//border-bottom: 3px solid #ccc;
margin-bottom: 0px;
}
.nav-tabs li.tab > a {
display: inline-block;
padding-bottom: 5px;
margin-bottom: 0px;
width:60px;
height:59px;
}
.nav-tabs li.tab.active .active-username {
color: #318ce7;
font-size: 11px;
}
.tab-user-photo span.header-status-icon {
height:11px;
width: 11px;
position: absolute;
top: 7px;
right: 1px;
border: 1px solid #fff;
margin-top: 20px;
margin-left: -5px;
}
.tab-user-photo > div {
position: relative;
margin-top: -4px;
}
.tab-user-photo {
width: 50px;
margin: 0 auto;
text-align: center;
/*opacity: 0.5;*/
padding:0px 7px;
}
.pane-user-photo > div > span > img {
width: 36px;
height: 36px;
border-radius: 50%;
margin-left: 0px !important;
}
.pane-user-photo {
margin-left: 0px;
width: 25px;
padding:0px 0px;
float:left\9;
}
.pane-user-photo > div {
 padding-top:4px;
position: fixed;
}
.pane-gc-photo {
padding: 0px 0px;
width: 50px;
margin-top: -3px;
}
.pane-user-photo span.header-status-icon {
height:9px;
width: 9px;
position: absolute;
bottom: 0px;
right: 1px;
border: 1px solid #fff;
margin-top: 20px;
margin-left: -5px;
}
.active-username {
font-size: 11px;
width: 100%;
overflow: hidden;
text-overflow: ellipsis;
white-space: nowrap;
}
span.useridle-icon {
background: #744E12;
border-radius: 50%;
}
span.useronline-icon {
background: #80C251;
border-radius: 50%;
}
span.useroffline-icon {
background: darkgrey;
border-radius: 50%;
}
.tab-content > .chat-pane.group-chat .logs { /*position: relative;top:0px !important;width: 80%;*/
float: left;
}
.tab-content > .chat-pane .logs {
top: 50px !important;
}
.tab-content > .chat-pane .logs > ul {
background: #fff;
}
li.tab span.badge {
font-size: 10px;
position: absolute;
top: 5px;
right: 5px;
color: #FF8E00 !important;
background: transparent !important;
}
.chat-pane{
display:none;
}
.chat-pane.active{
display:block; 
}
.chat-pane-popup .name-panel{
top:0px;
}
.chat-pane-popup .panel-body{
top:58px;
}
.name-panel {
background: #F3F3F3;
padding: 6px 10px 6px 15px;
position: fixed;
z-index: 100;
display: inline-block;
/*width: 100%;*/
min-height: 58px;
top:60px;
left:0px;
right:0px;
text-overflow: ellipsis;
}
.name-holder{
/*width: calc(100% - 200px);*/ /* hide for filter tab */
width:80%;
float:left;
width:70%\9;
}
.nameellipsis{
overflow: hidden;
white-space: nowrap;
text-overflow: ellipsis;
height: 60px;
}
.name-panel .status > span.header-status-icon {
height: 7px;
width: 7px;
margin-top: 6px;
margin-right: -1px;
}
.name-panel .name {
color:#434651;
font-size: 17px;
overflow: hidden;
white-space: nowrap;
text-overflow: ellipsis;
height: 25px;
/*line-height:20px;*/
font-weight:bold;
}
.name-margin {
margin-left:41px\0;
}
.cname-margin {
margin-top:7px;
margin-left:50px;
}
.name-panel .status {
font-size: 9px;
display: inline-block;
height:13px;
margin-top: -2px;
padding-left: 1px;
}
.name-panel.top .left-side {
width: 100%;
}
.name-panel.top .sep {
border-right: 1px solid #A5A2A5;
width: 6px;
height: 35px;
margin-top: 4px;
}
.name-panel.top .right-side {
/*width: calc(100% - 100px);
width: 50%;*/
margin-bottom: 0px;
padding-top: 3px;
}
.rssinglechat .name-panel.top .right-side{
display:none !important;
}
.name-panel.top .right-side li{
float:left;
}
.name-panel.left {
width: 165px;
position:fixed;
bottom:0px;
overflow-x:hidden;
overflow-y:auto;
}
.name-panel.left .left-side {
width: 100%;
}
.name-panel.left .tab-content-header > ul > li {
position: relative;
top: -17px;
overflow: hidden;
white-space: nowrap;
text-overflow: ellipsis;
}
.name-panel.left.croom .tab-content-header > ul > li {
position: relative;
top: 0px;
}
/* End tab GUI*/
.tab-user-photo > div > span > img {
width: 36px;
height: 36px;

border-radius: 50%;
margin-left: 0px !important;
}
.arc {
font-size: 8px;
margin: 2px 0px;
white-space: nowrap;
text-overflow: ellipsis;
visibility: hidden;
margin-top: -11px;
display:none;
}
.user-name {
vertical-align:middle;
font-size: 10px;
text-align: center;
padding-top: 1px;
width: 50px;
display: block;
white-space: nowrap;
overflow: hidden;
}
li.tab.active .user-name{
color:#3D93E8;
}
li.tab .user-name.useridle-icon, li.tab.active .user-name.useridle-icon {
color:#744E12;
}
li.tab.active .user-name.useronline-icon,li.tab.active .user-name.useronline-m-icon {
color:green;                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                 
}
li.tab .user-name.useroffline-icon, li.tab.active .user-name.useroffline-icon,li.tab .user-name.useroffline-m-icon, li.tab.active .user-name.useroffline-m-icon {
color:grey;
}
li.tab.active .mnuarrow {
position: relative;
}
/*li.tab.active .mnuarrow:after, li.tab.active .mnuarrow:before {
top: 100%;
left: 50%;
border: solid transparent;
content: " ";
height: 0;
width: 0;
position: absolute;
pointer-events: none;
}
li.tab.active .mnuarrow:after {
border-color: rgba(136, 183, 213, 0);
border-bottom-color: #88b7d5;
border-width: 6px;
margin-left: -6px;
}
li.tab.active .mnuarrow:before {
border-color: rgba(194, 225, 245, 0);
border-bottom-color: #c2e1f5;
order-width: 13px;
margin-left: -13px;
}*/
.imgShade,.grpimgShade {
display: inline-block;
padding: 1px;
}
.grpimgShade {
padding: 0px;
margin:1px;
}
.imgShade img, .grpimgShade img {
opacity: 0.5;
}
.chat-pane-popup .imgShade img, .chat-pane-popup .grpimgShade img {
opacity: 1;
}
li.tab > a:hover .tab-user-photo .imgShade, li.tab > a:hover .tab-user-photo .grpimgShade, li.tab.active a:hover .tab-user-photo .imgShade, li.tab.active .tab-user-photo .imgShade {
border-radius: 50%;
box-shadow: 0px 0px 6px darkblue;
box-sizing: border-box;
}
li.tab > a:hover .tab-user-photo .imgShade, li.tab > a:hover .tab-user-photo .grpimgShade {
background: linear-gradient(to right, rgb(49, 140, 231) 0%, rgb(49, 140, 231) 0%, rgb(49, 140, 231) 0%) 0px 0px rgba(0, 0, 0, 0);
}
li.tab.active a:hover .tab-user-photo .imgShade, li.tab.active .tab-user-photo .imgShade {
background: linear-gradient(to right, rgb(49, 140, 231) 0%, rgb(49, 140, 231) 0%, rgb(49, 140, 231) 0%) 0px 0px rgba(0, 0, 0, 0);
}
li.tab.active .tab-user-photo .imgShade {
/*box-shadow: 0px 0px 7px 5px #318CE7 !important;*/
box-shadow: 0px 0px 0px 2px #318CE7 !important;
}
li.tab.active .grpimgShade img, li.tab.active a:hover .grpimgShade img, li.tab.active a:hover .tab-user-photo .imgShade img, li.tab.active .tab-user-photo .imgShade img {
opacity: 1;
}
.nav > li > a > img {
height: 27px;
width: 27px;
}
/* status-bar */
.status-bar:after {
clear: both;
display: table;
content: '';
}
.status-bar .status {
float: left;
}
.status-bar .buttons {
float: right;
}
.status-bar .buttons .secure-btn {
color: #bfbfbf;
float: left;
margin-right: 5px;
}
.status-bar .buttons .secure-btn.start {
color: Orange;
}
.status-bar .buttons .secure-btn.hideotr {
display: none;
}
.status-bar .buttons .secure-btn.showotr {
display: block;
}
.status-bar .buttons .emotion-btn {
float: left;
}
.status-bar .buttons .dropdown-menu {
margin: 0 !important;
width: 285px;
}
.status-bar .buttons a.dropdown-toogle {
color: #656565;
float: left;
padding: 5px;
}
.status-bar .buttons a .fa {
font-size: 18px;
}
.status-bar .buttons ul li {
float: left;
}
.status-bar .buttons .dropdown-menu > li > a {
padding: 3px;
}
.status-bar .buttons .dropdown-menu > li > a:hover {
background-color: #fff;
}
.status-bar .buttons .dropdown-menu .divider {
height: 0px;
background-color: #fff;
}
/* End Status Bar*/
.send-message {
position: fixed;
bottom: 0;
left: 0;
right: 0;
height: 100px;
}
.chat-pane .send-message .form-control, .chat-pane .send-message .form-control:focus {
border-bottom: 0;
}
.send-message .input-group {
display: block;
}
.form-control {
font-family: "Open Sans" ,Segoe UI,Calibri,Candara,Arial,sans-serif;
font-size: 13px;
font-weight: 400;
color: #333;
border-radius: 0;
-webkit-box-shadow: none;
box-shadow: none;
-webkit-transition: border-color ease-in-out .15s, box-shadow ease-in-out .15s;
transition: border-color ease-in-out .15s, box-shadow ease-in-out .15s;
}
.form-control:focus {
border-color: #66afe9;
outline: 0;
-webkit-box-shadow: none;
box-shadow: none;
}
.form-control::-moz-placeholder {
color: #999;
opacity: 1;
}
.form-control:-ms-input-placeholder {
color: #999;
}
.form-control::-webkit-input-placeholder {
color: #999;
}
.form-control[disabled], .form-control[readonly], fieldset[disabled] .form-control {
cursor: not-allowed;
background-color: #e6e6e6;
opacity: 1;
}
textarea.form-control {
height: auto;
width:100%;
}
.send-message .form-control, .send-message .form-control:focus {
border:1px solid #66afe9;
border-left: 0;
border-right: 0;
border-bottom: 0;
border-radius: 0;
box-shadow: 0;
}
.fa-smile-o:before{
content:"\f118"
}
.margin-top-5 {
margin-top: 5px !important;
}
.margin-left-5 {
margin-left: 5px !important;
}
.margin-right-5 {
margin-right: 5px !important;
}
.margin-bottom-5 {
margin-bottom: 5px !important;
}
.margin-top-35 {
margin-top: 35px !important;
}
.margin-left-10 {
margin-left: 10px !important;
}
.margin-top-10 {
margin-top: 10px !important;
}
.margin-right-10 {
margin-right: 10px !important;
}
/* group */
.group, .group ul, .group li {
list-style: none;
margin: 0;
padding: 0;
}
.group li {
width: 100%;
 }
.group > .group-title {
display: inline;
font-size: 14px;
padding: 0px;
}
.group.offline > .group-title {
color: #333;
}
.group > li > .user-list > li > a {
color: #000000;
display: block;
height: 50px;
padding: 5px 20px 0 60px;
position: relative;
}
.group > li > .user-list.in {
display: block;
   
}
.group > li > .user-list {
display: none;
}
.user-list li.list{clear:both;line-height:17px; position:relative;}
.group.offline > li > .user-list > li > a, .group.search-group > li > .user-list > li > a.offline, .group.search-group li.offline > a {
opacity: 0.5;
filter: alpha(opacity=50);
}
.group.offline > li > .user-list > li > a .user-status, .group.search-group > li > .user-list > li > a.offline .user-status, .group.search-group li.offline > a .user-status {
color: #989898;
}
.group > li > .group-title .fa.arrow {
float: right;
}
/* End Group */
.tab-content-header .fa.pull-left {
margin-right: 0px;
}
.tab-content-header .group > .group-title .fa.arrow:before {
width: 15px;
}
.tab-content-header .title-bar {
color: #666; /*position: relative;top: 2px;position: absolute;*/
line-height: 14px;
}
.tab-content-header .group > .group-title {
display: block;
font-size: 12px;
padding: 0px;
}
.tab-content-header .group > .group-title .group-name {
color: #333333;
display: inline-block;
margin-top: 3px;
font-size: 11px;
cursor:pointer;
user-select: none;
-ms-user-select: none;
}
.tab-content-header.left .group > .group-title .box-usercnt {
background: #EFE7E7;
padding: 5px;
margin-right: 0px !important;
width: 100%;
}
.tab-content > .chat-pane.group-chat .logs { /*position: relative;top:0px !important;width: 80%;*/
float: left;
}
.tab-content > .chat-pane .logs {
top: 50px !important;
}
.tab-content > .chat-pane .logs > ul {
background: #fff;
}
.group > .group-title .fa.arrow:before {
content: "\f0da";
display: block;
font-size: 20px;
width: 20px;
}
.group > li.open > .group-title .fa.arrow:before {
content: "\f0d7";
display: block;
font-size: 20px;
width: 20px;
}
.group-arrow {
vertical-align: middle;
cursor: pointer;
margin: -2px 2px 0px 2px;
}
.hide{display:none !important;}
.show{display:block !important;}
#ruser{
display:none;
position: absolute;
border:1px solid #B2B2B2;
width:100px;  
background:#F9F9F9;
box-shadow: 3px 3px 2px #E9E9E9;
// border-radius:4px;
}
#ruser li:hover{
background:#eaf3fd;
}
.user-list li.list .dname{
width: 88%;
white-space: nowrap;
overflow: hidden;
text-overflow: ellipsis;
}
.user-list li.list.admin .dname{
font-weight:bold;
}
.right-side .dname{
font-size:11px;
}
.right-side img{
float:left;
margin: 4px 2px 0px 8px;
}
.right-side span{
float:left;
}
.user-list li.list span{
float:left;
}
.user-list li.list img{
float:left;
margin:5px 5px 0px 0px;
width: 7px;
height: 7px;
}
 .user-list li.list img.mobile {
	 width: 8px; 
	height: 9px; 
}
img.tab-hash{
border-radius: 0% !important;
/*height:25px !important;
width:25px !important;*/
margin-top:5px;
margin-left:-1px;
}
img.tab-hash.middle{
border-radius: 50% !important;
width: 36px !important;
height: 36px !important;
}
.panel-body-move{
left:180px;
/*top:60px;*/
}
.right-side .user-list{
list-style:none;
margin:0px;
padding:0px;
}
.tab-content-header{
padding-top:0px;
margin-top:-1px;
}
.name-panel.top .right-side{
padding-top:4px;
}
.group .user-list{
padding-top:5px !important;
padding-left:2px;
}
.chat-top-icons {
position: absolute;
right: 6px;
top: 11px;
cursor: pointer;
}
.chat-pane-popup .chat-top-icons{
top: 10px;
}
.chat-top-icons li{
float:left;
padding:0px 5px;
position: relative;
}
.chat-top-icons li img{
vertical-align:middle !important;
}
.notify-label {
color: #838383;
font-family: "Open Sans" ,Segoe UI,Calibri,Candara,Arial,sans-serif;
padding: 5px 10px;
background: #F3F3F3;
border-radius: 15px;
clear: both;
position:absolute;
top:50px;
right:-5px;
cursor:default;
display:none;
white-space:nowrap;
}
.load-latest-message{
width:100%;
text-align:center;
position:fixed;
bottom:0px;
}
.view-latest-message{
position:static;
}
.latest-msg{
/*bottom:43px;*/
}
.log-label{
color: #838383;
padding: 5px 10px;
background: #f1f1f1;
border-radius: 15px;
clear: both;
cursor:pointer;
display: inline-block;
margin:10px 0px;
}
.more-tab{
position:absolute;
right:0px;
top:9px;
display:none;
}
.more-tab a{
padding:10px 7px;
}
.caret {
display: inline-block;
width: 0;
height: 0;
margin-left: 2px;
vertical-align: middle;
border-top: 4px solid;
border-right: 4px solid transparent;
border-left: 4px solid transparent;
}
.more-tab img{
width:auto !important;
height:auto !important;
vertical-align:middle;
}
.hidden-more-tab{
right:12px;
top:36px;
left:auto;
}
.hidden-more-tab-users{
list-style:none;
padding:0px;
margin:0px;
display: inline-table;
width:100%;
padding:5px 0px;
}
.hidden-more-tab-users li {
padding:5px 30px 5px 10px;
cursor:pointer;
position: relative;
}
.hidden-more-tab-users li:hover {
background-color:#f0f0f0;
}
.more-tab .popover-content{
padding:0px;
max-height:200px;
min-width:100px;
}
.new-message {
height: 22px;
width: 22px;
position: absolute;
right: 4px;
top:6px;
/*border: 1px solid #FF8E00;
background: #FF8E00;*/
border-radius: 50%;
display:none;
background-image: url("]]></css>
        ' A CDATA section is copied as literal text, so a <%= %> expression written inside it
        ' would not be evaluated. The image string is therefore added as its own text between the
        ' literal that stops at url(" and the one that resumes with ");. Value later joins these
        ' text pieces in the order they were added.
        cssElement.Add(notificationImg)
        ' .Value turns each literal into a plain string before it is added, so the element holds
        ' only text. This part repeats some earlier selectors, such as .name-panel, .panel-body
        ' and .nav-tabs backgrounds. With equal specificity the later declaration wins, so
        ' .name-panel ends up with #F1F1F1 rather than the earlier #F3F3F3, and .nav-tabs with
        ' #FAFAFA rather than white. The badge rules use the pulse and sonar keyframes defined
        ' below, each running once over 1.5s. Renaming a keyframe means changing both the
        ' animation property and the @keyframes name.
        cssElement.Add(<css><![CDATA[");
background-position: center;
background-repeat: no-repeat;
}
 li.tab .tab-user-photo .imgShade.newmessageshade{
box-shadow: 0  0  4px  orange;
border:solid 1px orange;
border-radius: 50%;
padding: 0px;
}   
.chat-ack{
display:none;
}
.h-more-user-count{
padding-left:5px;
font-size:11px;
}
.chat-top-icons ul{
list-style:none;
}
.user-status, .user-status-label{
display:inline;
vertical-align:middle;
}
.user-status-label{
line-height: 12px;
font-size:11px;
padding-top:3px;
}
.hidden-more-tab-users .name{
padding-right:15px; 
}
.hidden-more-tab-users .new-message{
top:3px;
right:18px;
}
.nav-tabs  li > a.alert {
background-color:orange;
}
.croom-header{
width:36px;
height:36px;
display:inline-block;
}
.right-side .user-list .dname {
font-size: 11px;
}
.name-panel-popup .name, .name-panel-popup .name.name-icon{
margin-left:45px;
margin-top:4px;
/*width: calc(100% - 180px) !important;*/
text-overflow: ellipsis;
}
.rssinglechat .name-panel-popup .name, .rssinglechat .name-panel-popup .status{
margin-left:41px;
}
.name-panel-popup.left .name{
width: calc(100% - 90px);
}
.name-panel-popup .croom-header{
height:30px;
}
img.croom-headerphoto{
border-radius: 50%;
/*height:25px !important;
width:25px !important;*/
margin-top:5px;
margin-left:-1px;
}
.name-panel-popup .tab-content-header{
padding-top:1px;
padding-left: 45px;
}
.gc-remove-user{
left: 35px;
top: 16px;
cursor: pointer;
}
.dname.selected{
background-color:#E5F1FE;
}
.name.name-icon{
margin-right:24px;
/*width: calc(100% - 35px) !important;*/
}
.name-panel-popup.left .name.name-icon{
margin-right: 0px;
/*width: calc(100% - 70px) !important;*/
}
/*** Badge Start ***/
.tab-badge{
position: absolute;
left: 12px;
top: 21px;
display:none;
}
.hidden-more-tab-users .tab-badge {
left:unset;
right:9px;
}
.tab-badge-num {
box-sizing:border-box;
font-family: 'Trebuchet MS', sans-serif;
background-color: #FF6C00;
cursor:default;
border-radius: 50%;
color: #fff;
font-weight:bold;
font-size: 1rem;
letter-spacing:-.1rem;
line-height:1.55;
margin-top:-1rem;
margin-left:.1rem;
border:1px solid #fff;
text-align: center;
display:inline-block;
width: 15px;
height: 15px;
box-shadow: 1px 1px 5px rgba(0,0,0, .2);
animation: pulse 1.5s 1;
}
.tab-badge-num:after {
content: '';
position: absolute;
top:0px;
left:0px;
border:2px solid #FF6C00;
opacity:0;
border-radius: 50%;
width:100%;
height:100%;
animation: sonar 1.5s 1;
}
.tab-badge.tab-badge-me .tab-badge-num{
/*background-color: #f72585;*/
background-color: #0fa3b1;
}
.tab-badge.tab-badge-me .tab-badge-num:after{
border:2px solid #0fa3b1;
}
.tab-badge-small .tab-badge-num{
width: 10px;
height: 10px;
}
@keyframes sonar { 
0% {transform: scale(.9); opacity:1;}
100% {transform: scale(2);opacity: 0;}
}
@keyframes pulse {
0% {transform: scale(1);}
20% {transform: scale(1.4);} 
50% {transform: scale(.9);} 
80% {transform: scale(1.2);} 
100% {transform: scale(1);}
}
/*** Badge End ***/
body{
background:#ffffff;
}
.panel-body{
background:#ffffff;
}
.nav-tabs,.nav-tabs li.tab.active,.nav-tabs  li.tab > a:hover{
background:#FAFAFA;
}
.name-panel .name{
background: transparent;
}
.name-panel{
background:#F1F1F1;
}
.datebox,.todaydatebox,.yesterdaydatebox{
background:#d8d8d8;
}
.dashedline{
border-bottom-color:#d8d8d8;
}


.grpimgShade{
background:none !important;
}
li.tab.active .grpimgShade {
box-shadow: 0px 0px 6px rgb(49, 140, 231) !important;
}
.drag-drop-notification{
position:fixed;
top:132px;
z-index: 10;
left: 50%;
margin-left: -170px\0;
width: 380px\0;
text-align:center;
}
.chat-pane-popup .drag-drop-notification{
top:72px;
}
.drag-drop-notification .radius_box{
color:#939393;
border: 2px solid #D4D4D4;
}
span.useronline-m-icon, span.useroffline-m-icon {
width:10px !important;
height:10px !important;
margin-top:4px !important;
}
span.useronline-m-icon {
background: url(']]></css>.Value)
        ' The rule just above sets width, height and margin-top with !important for both mobile
        ' icon classes. The mobile icons therefore stay 10px square even where other rules without
        ' !important match the same element.
        cssElement.Add(mobileImg)
        ' This closes the url(' of the online icon and opens the one for span.useroffline-m-icon,
        ' which the next Add fills.
        cssElement.Add(<css><![CDATA[');
}
span.useroffline-m-icon {
background: url(']]></css>.Value)
        ' The offline mobile image completes span.useroffline-m-icon in the same way as the online
        ' one.
        cssElement.Add(mobileOfflineImg)
        ' Before the network levels, .network-icon, .leave-icon and .terminal-client share a 16px
        ' box, set with !important so that other non-important sizes cannot change it. Every rule
        ' from .network-1 on follows the same three steps: a literal ending in url(', the image
        ' string, then a literal starting with ');.
        cssElement.Add(<css><![CDATA[');
}
/***  Network Icons ***/
.network-icon, .leave-icon, .terminal-client{
vertical-align: middle;
display: inline;
width: 16px !important;
height: 16px !important;
margin-top: 0px !important;
margin-right:4px;
}
.network-0{
display:none;
}
.network-1 {
background: url(']]></css>.Value)
        ' Each level pairs class network-N with NetworkStrengthNImg for the same N. For example,
        ' an element with class network-3 gets the image read from network3_16. These rules set
        ' only the background, so the 16px size and inline display come from .network-icon.
        cssElement.Add(NetworkStrength1Img)
        cssElement.Add(<css><![CDATA[');
}
.network-2 {
background: url(']]></css>.Value)
        cssElement.Add(NetworkStrength2Img)
        cssElement.Add(<css><![CDATA[');
}
.network-3 {
background: url(']]></css>.Value)
        cssElement.Add(NetworkStrength3Img)
        cssElement.Add(<css><![CDATA[');
}
.network-4 {
background: url(']]></css>.Value)
        cssElement.Add(NetworkStrength4Img)
        cssElement.Add(<css><![CDATA[');
}
.network-5 {
background: url(']]></css>.Value)
        cssElement.Add(NetworkStrength5Img)
        cssElement.Add(<css><![CDATA[');
}
.network-6 {
background: url(']]></css>.Value)
        cssElement.Add(NetworkStrength6Img)
        cssElement.Add(<css><![CDATA[');
}
.network-7 {
background: url(']]></css>.Value)
        cssElement.Add(NetworkStrength7Img)
        cssElement.Add(<css><![CDATA[');
}
.network-8 {
background: url(']]></css>.Value)
        cssElement.Add(NetworkStrength8Img)
        cssElement.Add(<css><![CDATA[');
}
.network-9 {
background: url(']]></css>.Value)
        cssElement.Add(NetworkStrength9Img)
        cssElement.Add(<css><![CDATA[');
}
.network-10 {
background: url(']]></css>.Value)
        cssElement.Add(NetworkStrength10Img)
        cssElement.Add(<css><![CDATA[');
}
.network-11 {
background: url(']]></css>.Value)
        cssElement.Add(NetworkStrength11Img)
        cssElement.Add(<css><![CDATA[');
}
.network-12 {
background: url(']]></css>.Value)
        cssElement.Add(NetworkStrength12Img)
        cssElement.Add(<css><![CDATA[');
}
.network-13 {
background: url(']]></css>.Value)
        cssElement.Add(NetworkStrength13Img)
        cssElement.Add(<css><![CDATA[');
}
.network-14 {
background: url(']]></css>.Value)
        cssElement.Add(NetworkStrength14Img)
        cssElement.Add(<css><![CDATA[');
}
.network-15 {
background: url(']]></css>.Value)
        cssElement.Add(NetworkStrength15Img)
        cssElement.Add(<css><![CDATA[');
}
.network-16 {
background: url(']]></css>.Value)
        cssElement.Add(NetworkStrength16Img)
        cssElement.Add(<css><![CDATA[');
}
.network-17 {
background: url(']]></css>.Value)
        ' Seventeen is the highest level with a rule. A class such as network-18 has no rule in
        ' this sheet, so an element carrying it gets no background image from here.
        cssElement.Add(NetworkStrength17Img)
        ' This closes .network-17 and opens .terminal-client, whose url the next Add fills.
        cssElement.Add(<css><![CDATA[');
}
.terminal-client {
background: url(']]></css>.Value)
        ' The terminal client string is added the same way. The rule's display:none follows right
        ' after it in the next literal, so the url is set even though the element stays hidden.
        cssElement.Add(terminalClientImage)
        ' The dark theme rules here apply only inside an element with class dark-theme. With two
        ' classes in each selector they outrank the one-class .datebox, .dashedline and .log-label
        ' rules, whatever their position. The literal also hides leave icons by default through
        ' .leave-icon and then stops inside .leave-today.
        cssElement.Add(<css><![CDATA[');
display:none;
}
/***  End Network Icons ***/
/*** Dark Theme ***/
.dark-theme .dashedline{
border-bottom-color: #474747;
}
.dark-theme .datebox, .dark-theme .todaydatebox, .dark-theme .yesterdaydatebox{
background: #474747;
}
.dark-theme .datefont, .dark-theme .monthfont, .dark-theme .todaydatefont{
color:#858585;
}
.dark-theme .popover{
color:#1E1E1E;
}
.dark-theme .log-label {
background: #333333;
color:#868686;
}
/*** End Dark Theme ***/
.leave-icon{
display:none;
margin-right:5px;
}
.leave-today {
background: url(']]></css>.Value)
        ' The leave-today image fills the url opened at the end of the previous literal.
        cssElement.Add(leaveTodayImg)
        ' .leave-icon (display:none) and .leave-today (display:block) each have one class, so the
        ' later rule decides. An element with class="leave-icon leave-today" is shown, while one
        ' with leave-icon alone stays hidden. The same holds for .leave-tomorrow in the next
        ' literal.
        cssElement.Add(<css><![CDATA[');
display:block;
}
.leave-tomorrow {
background: url(']]></css>.Value)
        cssElement.Add(leaveTomorrowImg)
        ' In body.single-view the tab bar is hidden, the name panel moves to top:0 and the body to
        ' top:57px. That is the earlier 117px minus the 60px the tab bar would take. Panels marked
        ' panel-pin sit at 88px instead. The later block sizes tab photos at 30px but active tabs
        ' at 36px. It beats the earlier 36px rule because the selector is the same and comes
        ' later, while the .tab.active version has higher specificity.
        cssElement.Add(<css><![CDATA[');
display:block;
}
body.single-view .nav-tabs{
display:none;
}
body.single-view .nav-tabs-bg{
display:none;
}
/*.nav-arrow{
position:absolute;
top: 13px;
left: 5px;
display:none;
z-index:1000;
}
body.single-view .nav-arrow{
display:block;
}*/
.pane-photo {
padding: 0px 0px;
width: 50px;
margin-top: -3px;
position:absolute;
display:none;
}
body.single-view .pane-photo{
display:block;
}
.photo-header{
width:36px;
height:36px;
display:inline-block;
}
img.iphoto{
border-radius: 50%;
height:36px;
width:36px;
margin-top:5px;
margin-left:-1px;
}
body.single-view .name-panel .name, body.single-view .tab-content-header, body.single-view .name-panel .status{
padding-left:45px;
}
body.single-view .name-panel{
padding-left:40px;
top: 0px;
}
body.single-view .panel-body{
top:57px !important;
}
body.single-view .shadowContainer{
top:57px !important;
}
body.single-view .pin-message{
top:58px !important;
}
body.single-view .vertical-user-container{
top:58px !important;
}
body.single-view .chat-pane .fixed{
top:60px !important;
}
body.single-view .panel-body.panel-pin, body.single-view .chat-pane .panel-pin .fixed{
top:88px !important;
}
body.single-view .vertical-user-container, body.single-view .vertical-user-container.panel-pin{
padding-top: 10px;
}
body.single-view .vertical-user-container.panel-pin{
top: 88px !important;
}
body.single-view .gallery-info{
/*margin-top: 58px;*/
top: 58px;
}
/*** New Gui V2.0.60 ***/
.tab-user-photo > div > span > img{
width: 30px;
height: 30px;
}
.tab.active  .tab-user-photo > div > span > img{
width: 36px;
height: 36px;
}
.tab .tab-user-photo{
padding-left:10px;
padding-top:6px;
}
.tab.active  .tab-user-photo{
padding-left:7px;
padding-top:0px;
}
.tab-user-photo span.header-status-icon{
top:1px;
width:9px;
height:9px;
}
.tab.active .tab-user-photo span.header-status-icon{
top:7px;
width:11px;
height:11px;
}
/*** End New Gui V2.0.60 ***/
/*** New Font and Size ***/
.name-panel .name{
FONT-FAMILY: ]]></css>.Value)
        ' This is inserted as bare text, so the rule reads FONT-FAMILY: Calibri; with no quotes,
        ' which CSS accepts for a one-word family name. A multi-word name or a fallback list would
        ' need its own quotes and commas in this string.
        cssElement.Add("Calibri")
        ' This last literal restates sizes set earlier. Since the selectors match and come later,
        ' they win: .name-panel .name ends at 19px rather than 17px, and .user-name at 11px rather
        ' than 10px. Its closing text ends this part of the stylesheet.
        cssElement.Add(<css><![CDATA[;
}
.name-panel .name{
font-size: 19px;
}
.user-status-label{
font-size:13px;
}
.user-name {
font-size: 11px;
}
.user-list li.list .dname{
font-size:14px;
}
.tab-content-header .group > .group-title .group-name, .right-side .user-list .dname{
font-size:12px;
}
/*** End New Font and Size ***/
]]></css>.Value)
        ' Value joins every text piece added above, in order. The four helper stylesheets follow
        ' in a fixed order, each on a new line. Later rules of equal specificity override earlier
        ' ones, so any selector they share with this sheet takes their values, and reordering the
        ' concatenation can change the result. An exception from any helper propagates out of this
        ' method, and no partial text is returned.
        Return cssElement.Value & vbCrLf & IBROWSER_WINDOW_VIEW.GetHorizontalScrollTabsCSS() & vbCrLf & GetOverlayCSS() & vbCrLf & BrowserHelper.GetTooltipCSS() & vbCrLf & Func.GetMoveTabCSS()
    End Function

End Class
