Imports System.Text
Imports System.Reflection
Imports Newtonsoft.Json
Imports System.Runtime.InteropServices
Imports OM.Packet.Packet
Imports System.Text.RegularExpressions
Imports OM.Common
Imports OM.Client

Partial Public Class BrowserHelper

    ''' <summary>
    ''' Builds the stylesheet for the poll card that GetVotePollHtml emits inside a chat bubble.
    ''' Each option row is position:relative, so the fill bar, the label, the count and the
    ''' checkmark overlay are laid over it in z-index order 0, 1, 1 and 2. Because the transparent
    ''' overlay sits on top, a click anywhere on the row reaches the span that carries the onclick.
    ''' The light-bubble rules come last and use longer selectors, so they win over the base rules
    ''' wherever they match.
    ''' </summary>
    Public Shared Function GetVotePollCSS() As String
        ' The four tick images are each passed to EmbedImageToSourcePath with a fixed file name
        ' before the stylesheet text is built. The file names must stay as they are if any page
        ' markup refers to them by those names.
        HtmlHelper.EmbedImageToSourcePath(My.Resources.poll_tick, "poll_tick.png")
        HtmlHelper.EmbedImageToSourcePath(My.Resources.poll_multi_tick, "poll_multi_tick.png")
        HtmlHelper.EmbedImageToSourcePath(My.Resources.poll_tick_w, "poll_tick_w.png")
        HtmlHelper.EmbedImageToSourcePath(My.Resources.poll_multi_tick_w, "poll_multi_tick_w.png")

        ' Paired declarations give a solid colour first and an rgba one second. An engine that
        ' cannot parse rgba keeps the first. The rules live in an XML literal, so a raw "<" or "&"
        ' in them would not compile.
        Dim css As XElement = <css>
/* Poll card - pill bar style, translucent on bubble color */
.poll-container{
display:block;
width:100%;
padding:2px 0 0 0;
box-sizing:border-box;
}
.poll-question{
font-weight:600;
font-size:14px;
line-height:1.3;
padding:0 0 10px 0;
}
.poll-options{margin:0;padding:0;}
.poll-options ul{list-style:none;margin:0;padding:0;}
.poll-container ul li{
position:relative;
margin:0 0 8px 0;
padding:9px 44px 9px 38px;
background-color:#ffffff;
background-color:rgba(255,255,255,0.10);
border:1px solid #ffffff;
border:1px solid rgba(255,255,255,0.18);
border-radius:8px;
overflow:hidden;
cursor:pointer;
zoom:1;
}
.poll-container ul li:hover{
background-color:#ffffff;
background-color:rgba(255,255,255,0.14);
border-color:#ffffff;
border-color:rgba(255,255,255,0.28);
}
.poll-container ul li.poll-opt-sel{
background-color:#ffffff;
background-color:rgba(255,255,255,0.08);
border-color:#ffffff;
border-color:rgba(255,255,255,0.40);
}

/* fill bar - absolute layer behind the row text */
.poll-progress{
position:absolute;
left:0;
top:0;
bottom:0;
width:100%;
min-width:0;
height:auto;
margin:0;
background:transparent;
border-radius:8px;
overflow:hidden;
display:block;
z-index:0;
}
.poll-progress-fill{
height:100%;
width:0%;
background-color:#ffffff;
background-color:rgba(255,255,255,0.22);
border-radius:8px 0 0 8px;
-webkit-transition:width .6s ease;
-ms-transition:width .6s ease;
transition:width .6s ease;
}
.poll-opt-sel .poll-progress-fill{
background-color:#ffffff;
background-color:rgba(255,255,255,0.32);
}
.poll-ani-sel .poll-progress-fill{
animation: pollframe 1s forwards;
animation-iteration-count: 1;
width:100%\9;
}
.poll-ani-unsel .poll-progress-fill{
animation: pollframe 1s reverse;
}
@keyframes pollframe{
from {width: 0%;}
to {width: 100%;}
}

/* option label sits above the fill */
.poll-opt-txt{
position:relative;
z-index:1;
display:block;
padding:0;
font-size:13px;
line-height:18px;
font-weight:500;
word-wrap:break-word;
white-space:normal;
text-shadow:0 1px 1px rgba(0,0,0,0.18);
}
.poll-opt-sel .poll-opt-txt{
font-weight:600;
}

/* vote count, right side, vertically centered */
.poll-cnt{
position:absolute;
right:12px;
top:50%;
margin-top:-9px;
z-index:1;
font-size:12px;
font-weight:600;
min-width:18px;
text-align:right;
text-shadow:0 1px 1px rgba(0,0,0,0.18);
}

/* Selector (circle for single, square+tick for multi).
   The .checkmark span carries the onclick, so we stretch it
   across the whole row to make the entire row clickable.
   The visible circle/box is drawn via :before; the selected
   dot/tick is drawn via :after. Both pseudos are positioned
   in the row's left padding area.
   Scoped to .poll-options so the chat-wide multi-select
   checkbox styled by GetCustomCheckboxCSS is not affected. */
.poll-options .custom-chkbox{
position:absolute;
left:0;
top:0;
right:0;
bottom:0;
width:auto;
height:auto;
padding:0;
margin:0;
z-index:2;
background:transparent;
display:block;
}
.poll-options .custom-chkbox .chkbox-container{
position:absolute;
left:0;
top:0;
right:0;
bottom:0;
width:auto;
height:auto;
margin:0;
padding:0;
display:block;
}
.poll-options .custom-chkbox .chkbox-container input{
position:absolute;
left:0;
top:0;
width:0;
height:0;
margin:0;
opacity:0;
pointer-events:none;
}
.poll-options .custom-chkbox .checkmark{
position:absolute;
left:0;
top:0;
right:0;
bottom:0;
width:auto;
height:auto;
background:transparent !important;
background-color:transparent !important;
border:0 !important;
border-radius:0;
cursor:pointer;
}
/* Chat-wide rules in GetCustomCheckboxCSS / earlier in this file
   paint the .checkmark solid white on hover and solid blue when
   checked. Override those for the stretched poll checkmark so it
   stays a transparent click overlay in every state. */
.poll-options .chkbox-container:hover input ~ .checkmark,
body.dark-theme .poll-options .chkbox-container:hover input ~ .checkmark,
.poll-options .chkbox-container input:checked ~ .checkmark,
body.dark-theme .poll-options .chkbox-container input:checked ~ .checkmark{
background:transparent !important;
background-color:transparent !important;
border:0 !important;
}
/* Visible circle frame, drawn via :before */
.poll-options .custom-chkbox .checkmark:before{
content:"";
position:absolute;
left:12px;
top:50%;
margin-top:-8px;
width:14px;
height:14px;
border:1px solid #ffffff;
border:1px solid rgba(255,255,255,0.7);
border-radius:50%;
background:transparent;
box-sizing:border-box;
}
.poll-options.multi .custom-chkbox .checkmark:before{
border-radius:3px;
}
/* Selected indicator (dot for single, tick for multi), drawn via :after */
.poll-options .custom-chkbox .checkmark:after{
content:"";
position:absolute;
display:none;
border:0;
background:transparent;
}
.poll-options .chkbox-container input:checked ~ .checkmark:before{
background:#ffffff;
border-color:#ffffff;
}
.poll-options .chkbox-container input:checked ~ .checkmark:after{
display:block;
left:15px;
top:50%;
margin-top:-3px;
width:6px;
height:6px;
border:0;
border-radius:50%;
background:#2f7be0;
-webkit-transform:none;
-ms-transform:none;
transform:none;
}
/* Tick centered in the 14px box (box center x=19px, y=50%-1px).
   Position the box-center point, then translate the glyph back by half its
   own size so it is geometrically centered; the slightly larger vertical
   pull (-60%) counters the down-right ink bias of the L-shaped tick. */
.poll-options.multi .chkbox-container input:checked ~ .checkmark:after{
left:19px;
top:50%;
margin-top:0;
width:4px;
height:8px;
background:transparent;
border:solid #2f7be0;
border-width:0 2px 2px 0;
border-radius:0;
-webkit-transform:translate(-50%,-60%) rotate(45deg);
-ms-transform:translate(-50%,-60%) rotate(45deg);
transform:translate(-50%,-60%) rotate(45deg);
}

/* footer */
.poll-view-votes{
text-align:center;
padding-top:8px;
margin-top:4px;
border-top:1px solid #ffffff;
border-top:1px solid rgba(255,255,255,0.18);
font-weight:600;
font-size:12px;
display:block;
}
.poll-view-votes span{
cursor:pointer;
opacity:0.92;
}
.poll-view-votes span:hover{
opacity:1;
text-decoration:underline;
}

/* ====================================================================
   Light-bubble override: when the chat bubble color is pale, the bubble
   uses dark text on a light background. The default white-on-translucent
   recipe makes the poll card invisible on those bubbles. Switch the
   recipe to dark-on-translucent for those palettes only.

   Scope: body class always contains BOTH sendColor and receiveColor
   space-separated (see ChatMaster.vb ~20643), so we scope by the
   message container class instead of the body class:
     - .other-message: always rcolorN (all 21 are light pastels).
     - .my-message inside body[class*=bcolor-scolor19]: the only light
       outgoing color (lime). Substring match also catches gradient
       suffixes like bcolor-scolor19-gright; safe from scolor1 collision
       because the suffix differs.
   ==================================================================== */

/* Rows */
.other-message .poll-container ul li, body[class*="bcolor-scolor19"] .my-message .poll-container ul li{
background-color:#ffffff;
background-color:rgba(255,255,255,0.55);
border:1px solid #000000;
border:1px solid rgba(0,0,0,0.10);
}
.other-message .poll-container ul li:hover, body[class*="bcolor-scolor19"] .my-message .poll-container ul li:hover{
background-color:#ffffff;
background-color:rgba(255,255,255,0.75);
border-color:#000000;
border-color:rgba(0,0,0,0.18);
}
.other-message .poll-container ul li.poll-opt-sel, body[class*="bcolor-scolor19"] .my-message .poll-container ul li.poll-opt-sel{
background-color:#ffffff;
background-color:rgba(255,255,255,0.50);
border-color:#000000;
border-color:rgba(0,0,0,0.28);
}

/* Fill - amber accent on light bubbles */
.other-message .poll-progress-fill, body[class*="bcolor-scolor19"] .my-message .poll-progress-fill{
background-color:#fdba74;
background-color:rgba(251,146,60,0.35);
}
.other-message .poll-opt-sel .poll-progress-fill, body[class*="bcolor-scolor19"] .my-message .poll-opt-sel .poll-progress-fill{
background-color:#fb923c;
background-color:rgba(249,115,22,0.85);
}

/* Drop text-shadow on light bubbles */
.other-message .poll-opt-txt, body[class*="bcolor-scolor19"] .my-message .poll-opt-txt, .other-message .poll-cnt, body[class*="bcolor-scolor19"] .my-message .poll-cnt{
text-shadow:none;
}

/* Checkmark frame: dark border for visibility on white-ish rows.
   Selected state uses white circle with dark dot/tick so it reads on
   the orange selected bar. */
.other-message .poll-options .checkmark:before, body[class*="bcolor-scolor19"] .my-message .poll-options .checkmark:before{
border:1px solid #000000;
border:1px solid rgba(0,0,0,0.45);
}
.other-message .poll-options .chkbox-container input:checked ~ .checkmark:before, body[class*="bcolor-scolor19"] .my-message .poll-options .chkbox-container input:checked ~ .checkmark:before{
background:#ffffff;
border-color:rgba(0,0,0,0.55);
}
.other-message .poll-options .chkbox-container input:checked ~ .checkmark:after, body[class*="bcolor-scolor19"] .my-message .poll-options .chkbox-container input:checked ~ .checkmark:after{
background:#1f2937;
}
.other-message .poll-options.multi .chkbox-container input:checked ~ .checkmark:after, body[class*="bcolor-scolor19"] .my-message .poll-options.multi .chkbox-container input:checked ~ .checkmark:after{
background:transparent;
border-color:#1f2937;
}

/* Footer divider */
.other-message .poll-view-votes, body[class*="bcolor-scolor19"] .my-message .poll-view-votes{
border-top:1px solid #000000;
border-top:1px solid rgba(0,0,0,0.14);
}
</css>
        ' Value returns only the text inside the literal, without the css element tags.
        Return css.Value
    End Function

    Public Shared Function GetVotePollJS() As String
        ' The two trash icons are registered under fixed file names before the script is returned.
        ' The script text does not use them itself.
        HtmlHelper.EmbedImageToSourcePath(My.Resources.trash_14, "trash_14.png")
        HtmlHelper.EmbedImageToSourcePath(My.Resources.trash_14_red, "trash_14_red.png")

        ' CDATA keeps the "<" and "&&" in the script from being parsed as XML.
        Dim js As XElement = <string><![CDATA[
function togglepollcheckbox(mid, indx, event) {
  event.stopPropagation();
  var chkbox = document.getElementById('chk_' + mid + '_' + indx);
  chkbox.checked = !chkbox.checked;
  pollchange(chkbox);
}
function pollchange(that) {
  var li = that.parentElement.parentElement.parentElement;
  var ul = li.parentElement;
  var lis = ul.getElementsByTagName("li");
  var cbox;
  var curval = that.checked;
  var optindx = -1;
  var par = closest(that, 'poll-container', 'chat-pane');
  var dvpolloptions = getElementsByClassName(par, 'poll-options')[0];
  var ismulti =false;
  var msg='';
  
  if(dvpolloptions && dvpolloptions.getAttribute('multi')=='1'){
    ismulti= true;
  }
  if(ismulti == false){
    for (var i = 0; i < lis.length; i++) {
      cbox = getElementsByClassName(lis[i], 'chkpoll')[0];
      cbox.checked = false;
      cbox.removeAttribute('checked');
      lis[i].className = replacepollselclassname(lis[i].className);
      if (lis[i] == li) optindx = parseInt(cbox.id.substring(cbox.id.lastIndexOf('_') + 1));
    }
    if(curval) msg = optindx;
  } else {
    li.className = replacepollselclassname(li.className);
    for (var i = 0; i < lis.length; i++) {
      cbox = getElementsByClassName(lis[i], 'chkpoll')[0];
      if(cbox.checked){
        msg += cbox.id.substring(cbox.id.lastIndexOf('_') + 1) +','
      }
      if (lis[i] == li) optindx = i;
    }
    msg = msg.substring(0, msg.length-1);
  }
  that.checked = curval;
  if (curval) {
    that.setAttribute('checked', 'checked');
    //li.className += ' poll-opt-sel poll-ani-sel';
    //msg =Array.from(lis).indexOf(li);
    //msg = optindx;
  } else {
    //li.className += ' poll-opt-unsel poll-ani-unsel';
    that.removeAttribute('checked');
  }
  //setTimeout(function () {
    //li.className = li.className.replace(/poll-ani-sel/gi,'').replace(/poll-ani-unsel/gi,'');
  //}, 1000);
  sendpollvote(li, msg)
}
function updatepollvote(mid, vcnt, vopt) {
  var par = document.getElementById('c_' + mid);
  var ul = par.getElementsByTagName("ul")[0];
  var lis = ul.getElementsByTagName("li");
  var aallvcnt = vcnt.split(";");
  var avopt = vopt.split(";");
  var spancnt, chkpoll, pfill;
  var avcnt;
  var li;

  for (var i = 0; i < lis.length; i++) {
    spancnt = getElementsByClassName(lis[i], 'poll-cnt')[0];
    chkpoll = getElementsByClassName(lis[i], 'chkpoll')[0];
    pfill = getElementsByClassName(lis[i], 'poll-progress-fill')[0];
    spancnt.innerHTML = 0;
    chkpoll.checked = false;
    pfill.style.width = '0%';
    //pfill.className = pfill.className.replace(/ p\d*/g,'');
    chkpoll.removeAttribute('checked');
    lis[i].className = replacepollselclassname(lis[i].className);
  }
  if(vcnt != ''){
    for (var i = 0; i < aallvcnt.length; i++) {
      avcnt = aallvcnt[i].split("||");
      li = document.getElementById('chk_' + mid + '_' + parseInt(avcnt[0])).parentElement.parentElement.parentElement;
      li.className += ' poll-opt-sel';
      spancnt = getElementsByClassName(li, 'poll-cnt')[0];
      spancnt.innerHTML = avcnt[1];
      pfill = getElementsByClassName(li, 'poll-progress-fill')[0];
      pfill.style.width = avcnt[2] + '%';
      //pfill.className += ' p' + avcnt[2];
    }
  }
  if(vopt != ''){
    for (var i = 0; i < avopt.length; i++) {
      li = document.getElementById('chk_' + mid + '_' + parseInt(avopt[i])).parentElement.parentElement.parentElement;
      chkpoll = getElementsByClassName(li, 'chkpoll')[0];
      chkpoll.checked = true;
      chkpoll.setAttribute('checked', 'checked');
      //li.className += ' poll-opt-sel';
    }
  }
}
function replacepollselclassname(classname){
  return classname.replace(/poll-opt-sel/gi,'').replace(/poll-opt-unsel/gi,''); //.replace(/poll-ani-sel/gi, '').replace(/poll-ani-unsel/gi, '');
}
    ]]></string>
        ' Value returns the script text inside the CDATA, without the surrounding tags.
        Return js.Value
    End Function

    ''' <summary>
    ''' Stylesheet for the separate vote-details view. .has-votes on a .poll-ans turns its count
    ''' badge blue.
    ''' </summary>
    Public Shared Function GetViewVotesCSS() As String
        ' The vote-details view lays out each answer as a .poll-ans card. The .poll-vcnt badge is
        ' absolutely positioned at the top right, and .poll-ans-txt keeps 74px of right padding so
        ' long answer text does not run under the badge. Each voter li keeps 40px of left padding
        ' for the absolutely placed 28px .uphoto avatar.
        Dim css As XElement = <css>
* {
font-family: 'Segoe UI' !important;
}
*:focus {
outline: none;
}
body {
FONT-FAMILY: Segoe UI;
font-size: 10pt;
margin: 0px;
padding: 0px;
overflow-y: auto;
overflow-x: hidden;
position: relative;
width: 100%;
height: 100%;
background: #ffffff;
color: #000000;
}
pre {
margin: 0px;
padding: 0px;
white-space: pre-wrap;
word-wrap: break-word;
display: inline;
}
ul {
list-style: none;
margin: 0px;
padding: 0px;
}
.sep {
clear: both;
}
.project-header {
position: absolute;
top: 18px;
right: 20px;
display: none;
z-index: 1000;
}
.project-header img {
border-radius: 50%;
width: 26px;
height: 26px;
vertical-align: middle;
float: left;
}
.project-name {
color: #8a93a2;
line-height: 26px;
padding-left: 8px;
font-size: 13px;
float: left;
}
.content-container {
position: relative;
display: block;
box-sizing: border-box;
width: 100%;
}
.content-header {
display: block;
padding: 20px 22px 6px;
font-size: 18px;
font-weight: 700;
color: #1d2430;
}
.poll-ques-details{
padding: 6px 22px 0px;
}
.poll-question{
display: block;
padding: 12px 14px;
font-size: 14px;
font-weight: 600;
color: #1d2430;
background-color: #f4f6f9;
border-left: 3px solid #2f7be0;
border-radius: 7px;
}
.poll-part-cnt,.poll-time{
padding-top: 5px;
color: #9aa4b2;
font-size: 11px;
}
.poll-ans-details{
padding: 14px 22px 20px;
}
.poll-ans{
position: relative;
padding: 13px 15px;
margin: 0px 0px 10px 0px;
background-color: #f7f9fc;
border: 1px solid #eceff4;
border-radius: 10px;
}
.poll-ans ul{
border-top: 1px solid #e6eaf0;
padding-top: 11px;
margin-top: 11px;
}
.poll-ans ul li {
position: relative;
padding: 0px 0px 13px 40px;
min-height: 28px;
font-size: 13px;
color: #2a313d;
}
.poll-vcnt{
position: absolute;
top: 12px;
right: 13px;
background-color: #e7ebf1;
color: #5b6470;
padding: 3px 9px;
border-radius: 20px;
font-size: 11px;
font-weight: 600;
}
.poll-ans.has-votes .poll-vcnt{
color: #ffffff;
background-color: #2f7be0;
}
.poll-ans-txt{
padding-right: 74px;
font-weight: 600;
font-size: 13px;
color: #1d2430;
}
.uphoto {
top: 0px;
left: 0px;
position: absolute;
}
.uphoto img{
border-radius: 50%;
vertical-align: middle;
width: 28px;
height: 28px;
}
.btn-xs {
padding: 5px 25px;
}
.buttons-box {
text-align: right;
padding: 10px 20px;
}
.margin-left-5 {
margin-left: 5px;
}
</css>
        Return css.Value
    End Function

    ''' <summary>
    ''' msg is the poll as PollDetails JSON, and votedUsers is "name||options" entries joined by
    ''' ";". Returns Nothing if anything throws, such as malformed JSON.
    ''' </summary>
    Public Shared Function GetVotePollHtml(messageID As String, msg As String, Optional votedUsers As String = "", Optional isReadOnly As Boolean = False) As String
        Try
            Dim pollDetls As PollDetails = Nothing
            ' The poll JSON is turned into PollDetails, and its Question, Options and MultiAnswer
            ' drive all of the markup below. A parse failure lands in the Catch.
            pollDetls = JsonToObject(Of PollDetails)(msg)
            Dim builder As New StringBuilder
            Dim curUserOptions As String = Nothing
            ' curUserOptions is filled ByRef from the tally. If votedUsers is empty, it stays
            ' Nothing and the returned count is "", so the Split on it below is never reached.
            Dim votePollCnt As String = GetVotedPollCount(votedUsers, curUserOptions)
            ' Starting both arrays empty lets Contains and Where run safely for a poll with no
            ' votes.
            Dim optDetls() As String = {}
            Dim myOptions() As String = {}
            ' isMulti is read from MultiAnswer as it arrived, before the default of 0 below is
            ' applied.
            Dim isMulti As Boolean = CBitToBoolean(pollDetls.MultiAnswer)

            ' When nobody has voted, or the tally returned Nothing after an error, both arrays
            ' stay empty and every option shows 0 and unchecked.
            If Not String.IsNullOrEmpty(votePollCnt) Then
                ' For example, "0||3||100;2||1||33" gives optDetls {"0||3||100", "2||1||33"}, and
                ' a curUserOptions of "2" gives myOptions {"2"}.
                optDetls = Split(votePollCnt, ";")
                myOptions = Split(curUserOptions, ";")
            End If
            ' Writes the multi attribute as 0 when the poll leaves MultiAnswer unset.
            If pollDetls.MultiAnswer Is Nothing Then
                ' This default only affects the multi attribute written below. isMulti has already
                ' been decided.
                pollDetls.MultiAnswer = 0
            End If
            With builder
                .Append("<div class='poll-container'>")
                'question
                .AppendFormat("<div class='poll-question'>{0}</div>", System.Net.WebUtility.HtmlEncode(pollDetls.Question))
                ' The multi attribute carries the raw MultiAnswer value, and the script treats
                ' only '1' as multi-answer. The "multi" class switches the selector to a square
                ' with a tick.
                .AppendFormat("<div class='poll-options {1}' multi='{0}'>", pollDetls.MultiAnswer, IIf(isMulti, "multi", ""))
                .Append("<ul>")
                ' i is the position in Options. Empty options are skipped without renumbering, so
                ' ids and vote lookups keep that position.
                For i As Int16 = 0 To pollDetls.Options.Count - 1
                    If Not String.IsNullOrEmpty(pollDetls.Options(i)) Then
                        'option
                        Dim isChecked As Boolean = myOptions.Contains(CStr(i))
                        ' Vote items are "index||count||percent". The first field is matched
                        ' against this option's position.
                        Dim optVote As String = optDetls.Where(Function(opt) Split(opt, "||")(0) = CStr(i)).Select(Function(opt) opt).FirstOrDefault()
                        Dim aryVote() As String = {}
                        Dim votePer As Int16 = 0
                        If Not String.IsNullOrEmpty(optVote) Then
                            aryVote = Split(optVote, "||")
                            ' The percent runs from 0 to 100, as produced by GetVotedPollCount.
                            votePer = CShort(aryVote(2))
                        End If
                        Dim onClick As String
                        .Append("<li>")
                        .Append("<div class='custom-chkbox'>")
                        ' The " disabled" class is added next to the disabled input so that
                        ' read-only rows can also be styled differently.
                        .AppendFormat("<div class='chkbox-container{0}'>", IIf(isReadOnly, " disabled", ""))
                        ' togglepollcheckbox finds the input through the "chk_{messageID}_{i}" id,
                        ' so both must keep the same pattern.
                        .AppendFormat("<input class='chkpoll' name='poll_{0}' id='chk_{0}_{1}' type='checkbox' {2} {3}>", messageID, i, IIf(isChecked, "checked='checked'", ""), IIf(isReadOnly, "disabled='disabled'", ""))
                        If isReadOnly Then
                            onClick = String.Empty
                        Else
                            ' The handler sits on the checkmark span, which the CSS stretches over
                            ' the whole row, so the whole row is the click target. Read-only rows
                            ' get no handler and a disabled input.
                            onClick = String.Format("onclick=""togglepollcheckbox('{0}', {1}, event);""", messageID, i)
                        End If
                        ' onClick is either empty or the full onclick attribute, so the span is
                        ' written either way.
                        .AppendFormat("<span class='checkmark' {0}></span>", onClick)
                        .Append("</div>")
                        .Append("</div>")
                        ' The option text is HTML-encoded, like the question, before it goes into
                        ' the label.
                        .AppendFormat("<div class='poll-opt-txt'>{0}</div>", System.Net.WebUtility.HtmlEncode(pollDetls.Options(i)))
                        'progress bar
                        .Append("<div class='poll-progress'>")
                        ' With no votes the style is left empty, and the CSS default width of 0%
                        ' applies.
                        .AppendFormat("<div class='poll-progress-fill' style='{0}'></div>", IIf(votePer > 0, String.Format("width:{0}%", votePer), ""))
                        .Append("</div>")
                        'cnt
                        .Append("<div class='poll-cnt'>")
                        ' An option nobody chose has no vote item and shows 0.
                        If aryVote.Count > 0 Then
                            ' The count is copied as text from the vote item, as GetVotedPollCount
                            ' formatted it.
                            .Append(aryVote(1))
                        Else
                            .Append("0")
                        End If
                        .Append("</div>")
                        .Append("</li>")
                    End If
                Next
                .Append("</ul>")
                .Append("</div>")
                ' Read-only cards get no View Votes footer.
                If Not isReadOnly Then
                    .Append("<div class='poll-view-votes'>")
                    ' The link text is passed through ChangeLanguageForText. A click calls
                    ' viewvotes with the span itself.
                    .AppendFormat("<span onclick=""viewvotes(this);"">{0}</span>", ChangeLanguageForText("View Votes"))
                    .Append("</div>")
                End If
                .Append("</div>")
            End With

            ' The card is returned as a single string. It contains the container div, the options
            ' list and, unless the card is read-only, the footer.
            Return builder.ToString()
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns "index||count||percent" items joined by ";", e.g. "0||3||100;2||1||33", and fills
    ''' curUserOptions with the current user's options joined by ";". With an empty votedUsers it
    ''' returns "" and leaves curUserOptions as passed in. Any exception returns Nothing.
    ''' </summary>
    Public Shared Function GetVotedPollCount(Optional votedUsers As String = "", Optional ByRef curUserOptions As String = "") As String
        Try
            Dim builder As New System.Text.StringBuilder()
            If Not String.IsNullOrEmpty(votedUsers) Then
                ' For example, "a||0;b||0,2;c||0" splits into three user entries.
                Dim aryRUsers() As String = Split(votedUsers, ";")
                ' Drops the empty entries left by leading, trailing or doubled ";".
                Dim arrUserDetls As String() = aryRUsers.Where(Function(ru) (Not String.IsNullOrEmpty(ru))).ToArray
                Dim activeUserDetls As List(Of ReactedUserDetails)
                ' Maps each option key to the list of users who chose it. A list's Count is that
                ' option's vote count.
                Dim dctReactions As New SafeDictionary(Of String, List(Of ReactedUserDetails))
                ' The current user's display name, used below to pick out their own selections.
                Dim cUserName As String = ExClient.Client.Displayname
                Dim myEmojis As New StringBuilder()
                For Each uDtls As String In arrUserDetls
                    If Not String.IsNullOrEmpty(uDtls) Then
                        ' aryOptions(0) is the user name and aryOptions(1) is that user's option
                        ' list.
                        Dim aryOptions() As String = Split(uDtls, "||")
                        ' Each entry is "name||options", with options comma-separated, e.g.
                        ' "user||0,2". An entry without "||" throws here, so the whole call ends
                        ' in the Catch and returns Nothing.
                        Dim aryUDtls() As String = Split(aryOptions(1), ",")
                        For Each uOpt As String In aryUDtls
                            ' Keys are the raw option text, so "2" and " 2" are tallied as
                            ' different options. A user listing the same option twice is counted
                            ' twice.
                            If dctReactions.ContainsKey(uOpt) Then
                                activeUserDetls = dctReactions.Item(uOpt)
                            Else
                                activeUserDetls = New List(Of ReactedUserDetails)
                                dctReactions.Add(uOpt, activeUserDetls)
                            End If
                            ' Emoji holds the option key and Name holds the voter. Only the list's
                            ' length matters for the tally.
                            activeUserDetls.Add(New ReactedUserDetails With {.Emoji = uOpt, .Name = aryOptions(0)})
                            ' The current user's choices are found by display name. Every entry
                            ' whose name equals Displayname adds to curUserOptions.
                            If aryOptions(0) = cUserName Then
                                ' Each match is written with a trailing ";", which is trimmed
                                ' after the loop.
                                myEmojis.AppendFormat("{0};", uOpt)
                            End If
                        Next
                    End If
                Next

                With builder
                    ' This first pass finds the highest count, which every percentage below is
                    ' scaled against.
                    Dim maxCount As Int16 = 0
                    For Each key As String In dctReactions.Keys
                        activeUserDetls = dctReactions.Item(key)
                        Dim cnt As Int16 = activeUserDetls.Count
                        If cnt > maxCount Then
                            maxCount = cnt
                        End If
                    Next

                    ' With the example input, "0" has 3 voters and "2" has 1, and maxCount is 3.
                    ' This pass writes "0||3||100;" and "2||1||33;". Consumers look items up by
                    ' index rather than by position, so the order of the keys does not matter to
                    ' them.
                    For Each key As String In dctReactions.Keys
                        activeUserDetls = dctReactions.Item(key)
                        Dim cnt As Int16 = activeUserDetls.Count
                        Dim per As Int16 = 0
                        If maxCount > 0 Then
                            ' Percent is relative to the most-voted option, not to the total.
                            ' Counts 3, 2 and 1 give 100, 66 and 33, truncated rather than
                            ' rounded. The "/" is floating-point division, so 1 of 3 does not
                            ' collapse to 0.
                            per = CInt(Math.Truncate(cnt / maxCount * 100))
                        End If
                        ' Every item carries exactly three fields, which both GetVotePollHtml and
                        ' updatepollvote read by position.
                        .AppendFormat("{0}||{1}||{2};", key, cnt, per)
                    Next
                    ' Strips the trailing ";" left by the loop. This is skipped when nothing was
                    ' tallied.
                    If builder.Length > 0 Then
                        builder.Remove(builder.Length - 1, 1)
                    End If
                End With

                ' The dictionary is emptied once the string is built, because only the text result
                ' is returned.
                dctReactions.Clear()
                dctReactions = Nothing

                If myEmojis.Length > 0 Then
                    ' Removes the trailing ";" so that, for user b in the example, curUserOptions
                    ' becomes "0;2".
                    myEmojis.Remove(myEmojis.Length - 1, 1)
                End If
                ' curUserOptions is only assigned inside this branch. With no voters it keeps
                ' whatever the caller passed in.
                curUserOptions = myEmojis.ToString()
            End If
            Return builder.ToString()
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Rounds to the nearest multiple of 5: 37 gives 35 and 38 gives 40. For an integer, val / 5
    ''' never lands on .5, so the midpoint rule of Math.Round never applies.
    ''' </summary>
    Private Shared Function RoundValue(val As Integer) As Integer
        ' val / 5 is floating-point division, and Math.Round returns a Double. The product with 5
        ' is converted back to Integer on return, and 37 / 5 = 7.4 rounds to 7, giving 35.
        Return Math.Round(val / 5) * 5
    End Function

End Class
