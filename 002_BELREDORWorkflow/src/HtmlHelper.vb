' Builds the CSS that the list and add pages embed, returned as plain strings. Each page bundle
' joins the Bootstrap and rome sheets, read from embedded resources, with the common styles and
' the page's own XML-literal sheet. The parts go in a fixed order so that later rules override
' earlier ones. Dark-theme sheets are built separately from colours held in Template and are
' scoped under body.dark-theme. Nothing is cached: every call rebuilds its string and re-reads any
' resource it needs.
Imports OM.Common

Partial Public Class HtmlHelper

    ''' <summary>
    ''' Assembles the list page's stylesheet. The order of the parts is the cascade order: for rules
    ''' of equal specificity the later sheet wins, so the page's own sheet, added last, overrides
    ''' Bootstrap and the toggle styles. The dark-theme sheet is not in this bundle and comes from
    ''' GetListThemeCSS.
    ''' </summary>
    Public Shared Function GetListStyles() As String
        Dim style As New List(Of String)
        style.Add(HtmlHelper.GetBootstrapCSS())
        style.Add(HtmlHelper.GetRomeCss())
        style.Add(HtmlHelper.GetCommonCSS())
        style.Add(HtmlHelper.GetToggleCheckboxCSS())
        ' This part must stay after GetToggleCheckboxCSS, because its small-size block redefines
        ' the same toggle selectors and, at equal specificity, only the later definition takes
        ' effect.
        style.Add(HtmlHelper.GetListMainCSS())
        ' CRLF between the parts keeps the last rule of one sheet from running into the first rule
        ' of the next; ToArray feeds the String() overload of Join.
        Return String.Join(vbCrLf, style.ToArray)
    End Function
    ''' <summary>
    ''' The list page's own rules. Several visibility rules depend on classes set on body or the
    ''' table: .td-user cells appear only when #workflow-table has class all, the tabs only under
    ''' body.manager, the department dropdown only under body.all, and the body.ie9 rules replace
    ''' flex layout with floats.
    ''' </summary>
    Private Shared Function GetListMainCSS() As String
        ' The sheet is an XML literal so it can span many lines, and .Value returns its text with
        ' the line breaks kept. The text must stay well-formed XML, so a bare < or & inside a CSS
        ' rule would stop the file compiling.
        Dim fn = <string>
body{
FONT-FAMILY: Segoe UI;
}
.add{
padding-right:25px;
}
.add img {
cursor:pointer;
}
.table thead th{
text-align:left;
}
th.td-user, td.td-user{
display:none;
}
#workflow-table.all th.td-user, #workflow-table.all td.td-user{
display:block;
}
td img{
cursor:pointer;
}
.wf-list{
top: 125px;
position: fixed;
bottom: 10px;
overflow-y: auto;
}
body.manager .wf-list{
top: 165px;
}
.wf-tabs{
display:none;
}
body.manager .wf-tabs{
display:flex;
}
body.manager.ie9 .wf-tabs{
width:100%;
}
body.manager.ie9 .wf-tabs, body.manager.ie9 .wf-tabs li{
display:inline;
float:left;
}
#cbodepartments{
display:none;
}
body.all #cbodepartments{
display:inline;
}
.table-head-sticky{
position:sticky;
top:0px;
background-color:#ffffff;
}
.td-wfactive{
padding:9px 7px 0px 7px !important;
text-align:center;
}
.ui.toggle.checkbox .box:before,.ui.toggle.checkbox label:before{background:rgba(0,0,0,.18);}
.ui.toggle.checkbox .box:hover::before,.ui.toggle.checkbox input:focus~.box:before,.ui.toggle.checkbox input:focus~label:before,.ui.toggle.checkbox label:hover::before{background-color:rgba(0,0,0,.20);}
.previous_message{
text-align:center;
padding:5px 0px;
padding:0px;
margin:0px;
height:20px;
}
.previous_message .info{
cursor:pointer;
display:none;
}
.previous_message .load{
display:none;
}
#sync-status{
position: fixed;
bottom: 2px;
left: 10px;
padding: 7px;
background:#D9E4FF;
border-radius: 10px;
display:none;
z-index:2;
}
body.ie9 .row{
clear:both;
float:left;
width:100%;
}
body.ie9 .form-inline, body.ie9 .form-inline .form-group, body.manager.ie9 #cbodepartments{
float:left;
display:inline;
}
body.ie9 .float-right{
float:right !important;
display:inline;
}
body.ie9 .ie-w-80{
width:80%;
}
body.ie9 .ie-w-10{
width:10%;
}
.nav-tabs{
border-color:#007ACC;
border-bottom-width: 2px;
}
.nav-tabs .nav-link{
color:#000000;
}
.nav-tabs .nav-link.active{
color:#ffffff;
background-color:#007ACC;
border-color:#007ACC
}
.nav-tabs .nav-link:focus, .nav-tabs .nav-link:hover{border-color:#007ACC}
.nav-tabs .nav-item{
margin-right: 2px;
}

/*** Small Size ***/
body{
font-size:11pt;
}
.wf-list {
top: 108px;
}
body.manager .wf-list {
top: 147px;
}
.table-sm th, .table-sm td {
padding: 0.5rem;
font-size:11pt;
}
.ui.toggle.checkbox label::before, .ui.toggle.checkbox label:before{
width: 2rem;
height: 1.0rem;
}
.ui.toggle.checkbox label::after, .ui.toggle.checkbox label:after{
width: 1.0rem;
height: 1.0rem;
}
.ui.toggle.checkbox label:before, .ui.toggle.checkbox input ~ label:after{
left: 1.0rem; 
}
.ui.toggle.checkbox input:checked ~ label:after{
left: 2.0rem; 
}
.ui.toggle.checkbox label:before, .ui.toggle.checkbox label:after{
top:1px;
}
.nav-sm .nav-link{
padding: 5px 13px;
}
/*** End Small Size ***/
</string>
        ' The small-size block near the end repeats earlier selectors, and being later its values
        ' win. For example, .wf-list top becomes 108px instead of 125px, and 147px instead of
        ' 165px under body.manager, where the larger offset leaves room for the tabs.
        Return fn.Value
    End Function
    ''' <summary>
    ''' Styles a checkbox drawn from a label's pseudo-elements. The real input is fully transparent
    ''' and stacked on top at z-index 3 so clicks still reach it, label:before at z-index 1 draws
    ''' the box or toggle track, and label:after at z-index 2 draws the check or knob. State
    ''' selectors use input ~ label, so the input must come before its label in the same parent.
    ''' </summary>
    Public Shared Function GetToggleCheckboxCSS() As String
        ' In the toggle variant the knob starts at left -0.05rem and slides to 1.8rem when
        ' checked, inside a 3rem track. The list sheet's small-size block later shrinks this to a
        ' 2rem track starting at 1rem, with a 1rem knob moving from 1rem to 2rem, so a checked
        ' knob ends flush with the track's right edge at 3rem.
        Dim fn = <css>
.ui.checkbox {
position: relative;
display: inline-block;
-webkit-backface-visibility: hidden;
backface-visibility: hidden;
outline: none;
vertical-align: baseline;
font-style: normal;
min-height: 17px;
line-height: 17px;
min-width: 17px;
}
.ui.checkbox input[type="checkbox"],
.ui.checkbox input[type="radio"] {
cursor: pointer;
position: absolute;
top: 0px;
left: 0px;
opacity: 0 !important;
outline: none;
z-index: 3;
width: 17px;
height: 17px;
}
.ui.checkbox .box,
.ui.checkbox label {
cursor: auto;
position: relative;
display: block;
padding-left: 1.85714em;
outline: none;
}
.ui.checkbox .box:before,
.ui.checkbox label:before {
position: absolute;
top: 0px;
left: 0px;
width: 17px;
height: 17px;
content: '';
background: #FFFFFF;
border-radius: 0.21428571rem;
transition: border 0.1s ease, opacity 0.1s ease, transform 0.1s ease, box-shadow 0.1s ease;
border: 1px solid #D4D4D5;
}
.ui.checkbox .box:after,
.ui.checkbox label:after {
position: absolute;
font-size: 14px;
top: 0px;
left: 0px;
width: 17px;
height: 17px;
text-align: center;
opacity: 0;
color: rgba(0, 0, 0, 0.87);
transition: border 0.1s ease, opacity 0.1s ease, transform 0.1s ease, box-shadow 0.1s ease;
}
.ui.checkbox label,
.ui.checkbox + label {
color: rgba(0, 0, 0, 0.87);
transition: color 0.1s ease;
}
.ui.checkbox + label {
vertical-align: middle;
}
.ui.checkbox .box:hover::before,
.ui.checkbox label:hover::before {
background: #FFFFFF;
border-color: rgba(34, 36, 38, 0.35);
}
.ui.checkbox label:hover,
.ui.checkbox + label:hover {
color: rgba(0, 0, 0, 0.8);
}
.ui.checkbox .box:active::before,
.ui.checkbox label:active::before {
background: #F9FAFB;
border-color: rgba(34, 36, 38, 0.35);
}
.ui.checkbox .box:active::after,
.ui.checkbox label:active::after {
color: rgba(0, 0, 0, 0.95);
}
.ui.checkbox input:active ~ label {
color: rgba(0, 0, 0, 0.95);
}
.ui.checkbox input:focus ~ .box:before,
.ui.checkbox input:focus ~ label:before {
background: #FFFFFF;
border-color: #96C8DA;
}
.ui.checkbox input:focus ~ .box:after,
.ui.checkbox input:focus ~ label:after {
color: rgba(0, 0, 0, 0.95);
}
.ui.checkbox input:focus ~ label {
color: rgba(0, 0, 0, 0.95);
}
.ui.checkbox input:checked ~ .box:before,
.ui.checkbox input:checked ~ label:before {
background: #FFFFFF;
border-color: rgba(34, 36, 38, 0.35);
}
.ui.checkbox input:checked ~ .box:after,
.ui.checkbox input:checked ~ label:after {
opacity: 1;
color: rgba(0, 0, 0, 0.95);
}
.ui.checkbox input:not([type=radio]):indeterminate ~ .box:before,
.ui.checkbox input:not([type=radio]):indeterminate ~ label:before {
background: #FFFFFF;
border-color: rgba(34, 36, 38, 0.35);
}
.ui.checkbox input:not([type=radio]):indeterminate ~ .box:after,
.ui.checkbox input:not([type=radio]):indeterminate ~ label:after {
opacity: 1;
color: rgba(0, 0, 0, 0.95);
}
.ui.checkbox input:not([type=radio]):indeterminate:focus ~ .box:before,
.ui.checkbox input:not([type=radio]):indeterminate:focus ~ label:before,
.ui.checkbox input:checked:focus ~ .box:before,
.ui.checkbox input:checked:focus ~ label:before {
background: #FFFFFF;
border-color: #96C8DA;
}
.ui.checkbox input:not([type=radio]):indeterminate:focus ~ .box:after,
.ui.checkbox input:not([type=radio]):indeterminate:focus ~ label:after,
.ui.checkbox input:checked:focus ~ .box:after,
.ui.checkbox input:checked:focus ~ label:after {
color: rgba(0, 0, 0, 0.95);
}
.ui.read-only.checkbox,
.ui.read-only.checkbox label {
cursor: default;
}
.ui.checkbox input[disabled],
.ui.disabled.checkbox .box:after,
.ui.disabled.checkbox label,
.ui.checkbox input[disabled] ~ .box:after,
.ui.checkbox input[disabled] ~ label {
cursor: default !important;
/*opacity: 0.5;*/
color: #000000;
}
.ui.checkbox input.hidden {
z-index: -1;
}
.ui.checkbox input.hidden + label {
cursor: pointer;
-webkit-user-select: none;
-moz-user-select: none;
-ms-user-select: none;
user-select: none;
}
.ui.toggle.checkbox {
min-height: 1.3rem;
}
.ui.toggle.checkbox input {
width: 3.3rem;
height: 1.3rem;
}
.ui.toggle.checkbox .box,
.ui.toggle.checkbox label {
min-height: 1.3rem;
padding-left: 4rem;
color: rgba(0, 0, 0, 0.87);
}
.ui.toggle.checkbox label {
padding-top: 0.15em;
}
.ui.toggle.checkbox .box:before,
.ui.toggle.checkbox label:before {
display: block;
position: absolute;
content: '';
z-index: 1;
transform: none;
border: none;
top: 0rem;
background: rgba(0, 0, 0, 0.05);
box-shadow: none;
width: 3rem;
height: 1.3rem;
border-radius: 500rem;
}
.ui.toggle.checkbox .box:after,
.ui.toggle.checkbox label:after {
background-color: #FFFFFF;
position: absolute;
content: '' !important;
opacity: 1;
z-index: 2;
border: none;
box-shadow: 0px 1px 2px 0 rgba(34, 36, 38, 0.15), 0px 0px 0px 1px rgba(34, 36, 38, 0.15) inset;
width: 1.3rem;
height: 1.3rem;
top: 0rem;
left: 0em;
border-radius: 500rem;
transition: background 0.3s ease, left 0.3s ease;
}
.ui.toggle.checkbox input ~ .box:after,
.ui.toggle.checkbox input ~ label:after {
left: -0.05rem;
box-shadow: 0px 1px 2px 0 rgba(34, 36, 38, 0.15), 0px 0px 0px 1px rgba(34, 36, 38, 0.15) inset;
}
.ui.toggle.checkbox input:focus ~ .box:before,
.ui.toggle.checkbox input:focus ~ label:before {
background-color: rgba(0, 0, 0, 0.15);
border: none;
}
.calendar-detail-view .ui.toggle.checkbox .box:hover::before,
.calendar-detail-view .ui.toggle.checkbox label:hover::before {
background-color: rgba(0, 0, 0, 0.15);
border: none;
}
.ui.toggle.checkbox input:checked ~ .box,
.ui.toggle.checkbox input:checked ~ label {
color: rgba(0, 0, 0, 0.95) !important;
}
.ui.toggle.checkbox input:checked ~ .box:before,
.ui.toggle.checkbox input:checked ~ label:before {
background-color: #2185D0 !important;
}
.ui.toggle.checkbox input:checked ~ .box:after,
.ui.toggle.checkbox input:checked ~ label:after {
left: 1.8rem;
box-shadow: 0px 1px 2px 0 rgba(34, 36, 38, 0.15), 0px 0px 0px 1px rgba(34, 36, 38, 0.15) inset;
}
/*.ui.toggle.checkbox input:focus:checked ~ .box,
.ui.toggle.checkbox input:focus:checked ~ label {
color: rgba(0, 0, 0, 0.95) !important;
}
.ui.toggle.checkbox input:focus:checked ~ .box:before,
.ui.toggle.checkbox input:focus:checked ~ label:before {
background-color: #0d71bb !important;
}*/
           </css>
        Return fn.Value()
    End Function
    ''' <summary>
    ''' Dark-theme overrides for the list page. Every rule is scoped to body.dark-theme, so the
    ''' sheet does nothing until that class is set. Colours are read from Template at call time, so
    ''' a changed template is picked up on the next call.
    ''' </summary>
    Public Shared Function GetListThemeCSS() As String

        ' Column 0 of the row chosen by TEMPLATE_COLOR_INDEX is used as the page background, and
        ' FromColor turns each colour into the text written into the CSS.
        Dim themeColor As String = OM.Common.Modcommon.FromColor(Template.TEMPLATE_COLORS(Template.TEMPLATE_COLOR_INDEX, 0))
        Dim headerForeColor As String = OM.Common.Modcommon.FromColor(Template.HEADER_FORE_COLOR)
        Dim leftMenuColor As String = OM.Common.Modcommon.FromColor(Template.LEFT_MENU_COLOR)
        ' The <%= %> holes insert the three strings as text content, and .Value gives them back
        ' verbatim, so the CSS holds each colour exactly as FromColor produced it.
        Dim fn = <style>
body.dark-theme{
background:<%= themeColor %>;
color: <%= headerForeColor %>;
}
body.dark-theme .table td, body.dark-theme .table th{
border-top: 1px solid #303030;
}
body.dark-theme .table thead th {
border-bottom: 1px solid #303030;
}
body.dark-theme .table-hover tbody tr:hover{background-color:rgba(0,0,0,0.3)}
body.dark-theme .ui.toggle.checkbox .box:before,body.dark-theme .ui.toggle.checkbox label:before{
background:rgba(221, 221, 221, 0.18);
}
body.dark-theme .table-head-sticky{
background-color:<%= leftMenuColor %>;
}
body.dark-theme .form-control{
color:<%= headerForeColor %>;
background-color:<%= leftMenuColor %>;
border:1px solid #303030;}
body.dark-theme .form-control:focus{box-shadow:0 0 0 .1rem rgba(0,123,255,.8)}
body.dark-theme .nav-tabs .nav-link{
color:<%= headerForeColor %>;
}
/*body.dark-theme .nav-tabs{
border-color:#007ACC
}
body.dark-theme .nav-tabs .nav-link{
color:#007ACC;
}
body.dark-theme .nav-tabs .nav-link.active{
color:#ffffff;
background-color:#007ACC;
border-color:#007ACC
}
body.dark-theme .nav-tabs .nav-link:focus, body.dark-theme .nav-tabs .nav-link:hover{border-color:#007ACC}*/
body.dark-theme #sync-status{
background:#0037BD;
}
</style>
        Return fn.Value
    End Function
    ''' <summary>
    ''' Assembles the add page's stylesheet in the same cascade order as GetListStyles. It uses the
    ''' user-search sheet instead of the toggle-checkbox one and adds the add page's own sheet last,
    ''' so that sheet overrides the rest.
    ''' </summary>
    Public Shared Function GetAddStyles() As String
        Dim style As New List(Of String)
        style.Add(HtmlHelper.GetBootstrapCSS())
        style.Add(HtmlHelper.GetRomeCss())
        style.Add(HtmlHelper.GetCommonCSS())
        ' This part is placed before GetAddMainCSS so that the add page's own rules can override
        ' the picker's rules.
        style.Add(HtmlHelper.GetSearchUserCSS())
        style.Add(HtmlHelper.GetAddMainCSS())
        Return String.Join(vbCrLf, style.ToArray)
    End Function
    Private Shared Function GetAddMainCSS() As String
        ' As in the list sheet, the small-size block at the end overrides earlier values: the ring
        ' shrinks from 20px to 15px and moves from left -13px to -11px, and card padding drops to
        ' 0.8rem.
        Dim fn = <string>
body{
FONT-FAMILY: Segoe UI;
}
select:active, select:hover, select option:focus, select option:active{
outline: none
}
.hand-cursor-ul li{
cursor:pointer;
}
.timeline:before {
content: ' ';
background: #d4d9df;
display: inline-block;
position: fixed;
top:0px;
left: 29px;
width: 2px;
height: 100%;
z-index: 400;
}
.timeline-step:before {
content: ' ';
background: white;
display: inline-block;
position: absolute;
border-radius: 50%;
border: 3px solid orange;
/*left: 20px;*/
left:-13px;
top:5px;
width: 20px;
height: 20px;
z-index: 400;
}
.timeline-step-finish:before, .wh-finish .timeline-step:before{
border-color:#22c0e8;
}
.timeline-step-wswf:before{
left:-23px;
}
.timeline-step-mvl:before{
left:20px;
}
img{
vertical-align:text-top;
}
.add-load{
vertical-align:middle;
display: none;
}
#status{
font-size:14px;
}
.card-body .circle-photo{
width:30px;
height:30px;
}
.inline-user{
float:left;
padding:0px 20px 10px 0px;
}
.card-body{
display:inline-block \9;
width:100% \9;
}
.hand-cursor{
cursor:pointer;
}
#loading {
left: 45%;
top: 40%;
display: none;
position: absolute;
}
/*** Small Size ***/
body{
font-size:10pt;
}
.card-body{
padding: 0.8rem;
}
.timeline-step:before{
left:-11px;
width: 15px;
height: 15px;
}
/*** End Small Size ***/
</string>
        Return fn.Value
    End Function
    ''' <summary>
    ''' Styles the user picker. Chosen users appear as inline items of ul.search-user with round
    ''' photos. The matches dropdown, .follower-search-list, is hidden by default and sits at
    ''' z-index 1001, above .more-menu and .close-followers at 1000. A remove icon shows only while
    ''' its .followers item is hovered. Several selectors are defined twice; where both set a
    ''' property, the later declaration wins unless the earlier one is !important.
    ''' </summary>
    Public Shared Function GetSearchUserCSS() As String
        ' The grey .search-suggestion text is absolutely placed at the top left at z-index 0,
        ' under the .search-input raised to z-index 10, so the two overlap in the same box. User
        ' names inside ul.search-user are cut at 138px by nowrap with hidden overflow.
        Dim fn = <css>
/*** Search User ***/
ul.search-user {
display: inline-block;
}
ul.search-user li {
margin: 2px 2px 2px 0px;
vertical-align: middle;
display: inline-block;
position: relative;
}
ul.search-user li .add-tag-input {
color: black;
}
ul.search-user li.noborder {
padding: 0px;
border: 0px;
border-image: none;
display: inline-block;
position: relative;
background-color: rgb(255, 255, 255);
}
ul.search-user > li > img {
padding-right: 5px;
cursor: pointer;
}
ul.search-user li.approver-margin-right {
margin-right: 5px;
}
img.circle-photo {
border-radius: 50%;
width: 20px;
height: 20px;
vertical-align: middle;
}
.no-radius {
border-radius: 0% !important;
}
#ui-approver{
display:inline-block;
clear:left;
}
/*#ui-approver img.circle-photo{
width: 25px;
height: 25px;
}*/
ul.search-user img.circle-photo{
width: 22px;
height: 22px;
}
img.border-radius-0{
border-radius: 0px;
}
#approver-details .input-row{
width:100%;
}
#approver-details .caption{
padding-top:5px;
width:110px;
}
ul.search-user{
clear:left;
display:inline-block;
border: solid 1px #ced4da;
padding: 10px !important;
}
.more-menu{
position:absolute;
top:20px;
right:20px;
cursor:pointer;
z-index: 1000;
}
#holidays-display-table{
font-size:10pt;
clear:both;
}
#holidays-display-table td{
border-bottom:solid 1px #ddd;
}
/*#approver-search-list{
border: 1px solid rgb(195, 225, 255);
background-color: #FFFFFF;
cursor: text;
height: auto;
max-height: 100px;
overflow-y: auto;
margin: 0;
position: absolute;
z-index: 1000;
border-radius: 0px;
width: 45%;
left:10px;
display:none;
}*/
.follower-search-list{
border: 1px solid rgb(195, 225, 255);
background-color: #FFFFFF;
cursor: text;
height: auto;
max-height: 200px;
overflow-y: auto;
margin: 0;
position: absolute;
z-index: 1001;
border-radius: 0px;
width:100%;
/*left:10px;*/
display:none;
}
.user-list{
cursor:default;
padding:4px 5px;
/*height:26px;*/
}
.user-list:hover, .user-list.active {
background-color: #0078D7;
color: #ffffff;
}
.user-name{
/*position: absolute;*/
vertical-align: middle;
/*padding-top:2px;*/
padding-left:10px;
}
ul.search-user .user-name{
width: 138px;
word-break: break-word;
white-space: nowrap;
overflow: hidden;
display:inline-block;
padding-left:5px;
}
.approver-name{
vertical-align:middle;
padding-left:5px;
}
.approver-close{
vertical-align:text-bottom;
padding-left:5px;
cursor:pointer;
}
.close-followers{
position:absolute;
z-index: 1000;
right: -3px;
top: 7px;
/*opacity: 0.5;*/
display:none;
cursor:pointer;
}
.followers li{
padding-right:8px;
}
.followers li:hover .close-followers{
display:inline;
}
.clear{
clear:both;
}
ul.search-user{
/*padding:5px;*/
padding-top: 5px;
display:inline-block;
}
ul.search-user li {
/*border-color: rgb(33, 133, 208);
border-radius: 10px;
padding: 5px 10px;
background-color: #E5F1FE;*/

margin: 2px 2px 2px 0px;
position: relative;
display:inline-block;
vertical-align:middle;
}
ul.search-user li .add-tag-input{
color:black;
}
ul.search-user  li.noborder {
border: 0px;
border-image: none;
padding-right: 0px;
position: relative;
background-color: rgb(255, 255, 255);
display:inline-block;
padding:0px;
}
ul.search-user > li > img {
cursor: pointer;
padding-right:5px;
}
ul.search-user li.approver-margin-right{
margin-right:5px;
}
.search-input {
/*background: none !important;
border: 1px solid rgb(204, 204, 204);
border-image: none;
color: rgb(0, 0, 0);*/
position: relative;
z-index: 10;
}
/*.search-input {
background: none;
padding: 5px 10px;
border: currentColor !important;
border-image: none !important;
width: 90%;
margin-right: 25px;
}*/
.search-suggestion {
background: none;
padding: 5px 10px;
border: currentColor !important;
border-image: none !important;
width: 90%;
margin-right: 25px;
}
.search-suggestion {
left: 0px;
top: 0px;
color: rgb(204, 204, 204) !important;
position: absolute;
z-index: 0;
}
/*** End Search User ***/
					 </css>
        Return fn.Value()
    End Function
    ''' <summary>
    ''' Dark-theme overrides for the add page, built like GetListThemeCSS from the same three
    ''' Template colours. Like that sheet, it has no effect unless body has class dark-theme.
    ''' </summary>
    Public Shared Function GetAddThemeCSS() As String
        Dim themeColor As String = OM.Common.Modcommon.FromColor(Template.TEMPLATE_COLORS(Template.TEMPLATE_COLOR_INDEX, 0))
        Dim headerForeColor As String = OM.Common.Modcommon.FromColor(Template.HEADER_FORE_COLOR)
        Dim leftMenuColor As String = OM.Common.Modcommon.FromColor(Template.LEFT_MENU_COLOR)
        ' Timeline rings, table cells and list items are filled with the page background colour.
        ' The rings therefore keep an opaque fill, as the white fill gives them in the light
        ' sheet, rather than showing the line behind them.
        Dim fn = <style>
body.dark-theme{
background:<%= themeColor %>;
color: <%= headerForeColor %>;
}
body.dark-theme a:hover{
color: #2b91ff;
}
body.dark-theme .card{background-color:#1E1E1E;border:1px solid #3F3F46;}
body.dark-theme .card-footer{ 
background-color:rgba(0,0,0,.3);
border-top:1px solid rgba(0,0,0,.5);
}
body.dark-theme .form-control{
color:#D4D4D4;
background-color:<%= leftMenuColor %>;
border:1px solid #303030;
}
body.dark-theme .form-control:focus{box-shadow:0 0 0 .1rem rgba(0,123,255,.8)}
body.dark-theme .timeline:before {
background: #6B6B6B;
}
body.dark-theme .timeline-step:before, body.dark-theme .table td, body.dark-theme .table th, body.dark-theme ul.search-user li.noborder,body.dark-theme .list-group-item{
background: <%= themeColor %>;
}
body.dark-theme .table td, body.dark-theme .table th{
border-top: 1px solid #303030;
}
body.dark-theme .table thead th {
border-bottom: 1px solid #303030;
}
body.dark-theme .table-borderless td{
border:0px;
}
body.dark-theme .table-hover tbody tr:hover, body.dark-theme .table-hover .table-light:hover > td, body.dark-theme .table-hover .table-light:hover > th{background-color:rgba(0,0,0,0.3)}
body.dark-theme ul.search-user{
border: solid 1px #3F3F46;
}
body.dark-theme .list-group-item{
border: solid 1px #3F3F46;
}
body.dark-theme .list-group-item-action{
color: <%= headerForeColor %>;
}
body.dark-theme .list-group-item-action:hover{
background-color:rgba(0,0,0,0.3)
}
body.dark-theme .follower-search-list{
background:#222;
color:<%= headerForeColor %>;
border-color:#3c3c3c;
}
</style>
        Return fn.Value()
    End Function

    ''' <summary>Bootstrap 4 (the page's class names: form-inline, ml-2, float-right...), shipped in Scripts.</summary>
    Public Shared Function GetBootstrapCSS() As String
        Return ReadScript("bootstrap.min.css")
    End Function

    ''' <summary>The rome date and time picker's own styles, shipped in Scripts.</summary>
    Public Shared Function GetRomeCss() As String
        Return ReadScript("rome.min.css")
    End Function

    ''' <summary>The pickers' colours in the dark theme; added with the page's theme sheet.</summary>
    Public Shared Function GetRomeDarkThemeCss() As String
        ' Returns an empty string outside the dark theme, so callers can append the result without
        ' checking the theme first.
        If Not Template.IS_DARK_THEME Then Return String.Empty
        ' Braces are doubled because String.Format treats single braces as placeholders, so {{
        ' becomes a literal {. Placeholder 0 is the container background and 1 the text colour.
        ' Placeholder 2 is both the container border and the fill of selected or hovered days and
        ' times. Placeholder 3 colours days outside the month and disabled days. For example,
        ' .rd-container{{background-color:{0}; becomes .rd-container{background-color: followed by
        ' the background colour text.
        Return String.Format(".rd-container{{background-color:{0};color:{1};border-color:{2};}}" & vbCrLf &
                             ".rd-time-selected,.rd-day-selected,.rd-time-option:hover,.rd-day-body:hover{{background-color:{2};color:{1};}}" & vbCrLf &
                             ".rd-day-prev-month,.rd-day-next-month,.rd-day-disabled{{color:{3};}}",
                             OM.Common.Modcommon.FromColor(Template.BACKGROUND_COLOR), OM.Common.Modcommon.FromColor(Template.FORE_COLOR),
                             OM.Common.Modcommon.FromColor(Template.ACTIVE_BORDER_COLOR), OM.Common.Modcommon.FromColor(Template.EDIT_BORDER_COLOR))
    End Function

    ''' <summary>A file of Scripts, embedded in the plug-in under its own name.</summary>
    Private Shared Function ReadScript(fileName As String) As String
        ' GetManifestResourceStream returns Nothing when no resource has exactly this name, and
        ' the StreamReader constructor then throws ArgumentNullException, so a missing resource
        ' fails on the first call. The resource is opened and read in full on every call, and
        ' Using disposes the reader and stream even though Return leaves the block.
        Using stream = GetType(HtmlHelper).Assembly.GetManifestResourceStream(fileName), reader As New IO.StreamReader(stream)
            Return reader.ReadToEnd()
        End Using
    End Function

End Class
