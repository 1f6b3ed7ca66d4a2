' Builds the in-chat poll card and what it needs: CSS and JavaScript returned as strings, the
' card's HTML for one message, and the vote tallies that drive it. GetVotedPollCount turns a
' stored vote list of "name||opt,opt" entries joined by ";" into "index||count||percent" entries,
' and also returns the current user's own picks. GetVotePollHtml renders those tallies into rows
' whose checkbox ids have the form chk_{messageID}_{index}. In the page, togglepollcheckbox and
' pollchange use those ids and the fixed row nesting to work out the vote, and updatepollvote
' repaints the same rows from strings in the same tally format. GetViewVotesCSS styles a
' standalone page that lists poll answers.
Imports PrivoRio.Controls
Imports PrivoRio.Common
Imports System.Text
Imports System.IO
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports PrivoRio.CommonTool
Imports PrivoRio.PacketTableAdapters
Imports System.Xml.Linq
Imports OM.Common
Imports OM.Client

Partial Public Class BrowserHelper

    ''' <summary>
    ''' Embeds the four tick images first, then returns the poll card stylesheet. The row rules use
    ''' translucent white by default, and the later selectors switch to dark-on-light for
    ''' .other-message and the scolor19 outgoing bubble.
    ''' </summary>
    Public Shared Function GetVotePollCSS() As String
        HtmlHelper.EmbedImageToSourcePath(My.Resources.poll_tick, "poll_tick.png")
        HtmlHelper.EmbedImageToSourcePath(My.Resources.poll_multi_tick, "poll_multi_tick.png")
        HtmlHelper.EmbedImageToSourcePath(My.Resources.poll_tick_w, "poll_tick_w.png")
        HtmlHelper.EmbedImageToSourcePath(My.Resources.poll_multi_tick_w, "poll_multi_tick_w.png")
        ' The XElement only holds text here: the string added below becomes one text node, and
        ' Value returns that text as it is, without escaping.
        Dim sb As New XElement("css")
        ' Inside this VB literal each doubled quote becomes one quote. So content:"""" reaches the
        ' browser as content:"", the empty string a :before or :after pseudo-element needs before
        ' it will draw. Likewise class*=""bcolor-scolor19"" becomes a normal quoted attribute
        ' selector.
        sb.Add("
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
content:"""";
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
content:"""";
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
.other-message .poll-container ul li, body[class*=""bcolor-scolor19""] .my-message .poll-container ul li{
background-color:#ffffff;
background-color:rgba(255,255,255,0.55);
border:1px solid #000000;
border:1px solid rgba(0,0,0,0.10);
}
.other-message .poll-container ul li:hover, body[class*=""bcolor-scolor19""] .my-message .poll-container ul li:hover{
background-color:#ffffff;
background-color:rgba(255,255,255,0.75);
border-color:#000000;
border-color:rgba(0,0,0,0.18);
}
.other-message .poll-container ul li.poll-opt-sel, body[class*=""bcolor-scolor19""] .my-message .poll-container ul li.poll-opt-sel{
background-color:#ffffff;
background-color:rgba(255,255,255,0.50);
border-color:#000000;
border-color:rgba(0,0,0,0.28);
}

/* Fill - amber accent on light bubbles */
.other-message .poll-progress-fill, body[class*=""bcolor-scolor19""] .my-message .poll-progress-fill{
background-color:#fdba74;
background-color:rgba(251,146,60,0.35);
}
.other-message .poll-opt-sel .poll-progress-fill, body[class*=""bcolor-scolor19""] .my-message .poll-opt-sel .poll-progress-fill{
background-color:#fb923c;
background-color:rgba(249,115,22,0.85);
}

/* Drop text-shadow on light bubbles */
.other-message .poll-opt-txt, body[class*=""bcolor-scolor19""] .my-message .poll-opt-txt, .other-message .poll-cnt, body[class*=""bcolor-scolor19""] .my-message .poll-cnt{
text-shadow:none;
}

/* Checkmark frame: dark border for visibility on white-ish rows.
   Selected state uses white circle with dark dot/tick so it reads on
   the orange selected bar. */
.other-message .poll-options .checkmark:before, body[class*=""bcolor-scolor19""] .my-message .poll-options .checkmark:before{
border:1px solid #000000;
border:1px solid rgba(0,0,0,0.45);
}
.other-message .poll-options .chkbox-container input:checked ~ .checkmark:before, body[class*=""bcolor-scolor19""] .my-message .poll-options .chkbox-container input:checked ~ .checkmark:before{
background:#ffffff;
border-color:rgba(0,0,0,0.55);
}
.other-message .poll-options .chkbox-container input:checked ~ .checkmark:after, body[class*=""bcolor-scolor19""] .my-message .poll-options .chkbox-container input:checked ~ .checkmark:after{
background:#1f2937;
}
.other-message .poll-options.multi .chkbox-container input:checked ~ .checkmark:after, body[class*=""bcolor-scolor19""] .my-message .poll-options.multi .chkbox-container input:checked ~ .checkmark:after{
background:transparent;
border-color:#1f2937;
}

/* Footer divider */
.other-message .poll-view-votes, body[class*=""bcolor-scolor19""] .my-message .poll-view-votes{
border-top:1px solid #000000;
border-top:1px solid rgba(0,0,0,0.14);
}
")
        Return sb.Value
    End Function

    ''' <summary>
    ''' Embeds the two trash icons and returns the client-side poll script. The script relies on the
    ''' markup from GetVotePollHtml: each input sits three levels below its li, and its id ends in
    ''' "_" plus the option index.
    ''' </summary>
    Public Shared Function GetVotePollJS() As String
        HtmlHelper.EmbedImageToSourcePath(My.Resources.trash_14, "trash_14.png")
        HtmlHelper.EmbedImageToSourcePath(My.Resources.trash_14_red, "trash_14_red.png")
        ' Wrapping the script in XCData stores it as one CDATA node, so characters such as < and &
        ' in the JavaScript are kept as written. Value gives back the raw script, with doubled
        ' quotes already collapsed to single ones.
        Dim sb As New XElement("string")
        ' togglepollcheckbox flips the hidden checkbox and stops the click from bubbling up the
        ' page. pollchange then builds the vote. In single mode it clears every row and sends the
        ' clicked index, or an empty string when the click unchecked it. In multi mode it sends
        ' the checked indexes joined by commas, for example "0,2", and trims the trailing comma;
        ' with none checked, substring(0,-1) yields an empty string. The clicked box's state is
        ' restored after the single-mode loop cleared it, and only then is sendpollvote called.
        sb.Add(New XCData("
function togglepollcheckbox(mid, indx, event) {
  event.stopPropagation();
  var chkbox = document.getElementById('chk_' + mid + '_' + indx);
  chkbox.checked = !chkbox.checked;
  pollchange(chkbox);
}
function pollchange(that) {
  var li = that.parentElement.parentElement.parentElement;
  var ul = li.parentElement;
  var lis = ul.getElementsByTagName(""li"");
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
  var ul = par.getElementsByTagName(""ul"")[0];
  var lis = ul.getElementsByTagName(""li"");
  var aallvcnt = vcnt.split("";"");
  var avopt = vopt.split("";"");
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
      avcnt = aallvcnt[i].split(""||"");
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
    "))
        ' The returned updatepollvote first resets every row to count 0, unchecked and 0% width.
        ' It then parses vcnt in GetVotedPollCount's "index||count||percent;..." format and marks
        ' every row that has votes with poll-opt-sel, not only the user's picks. Finally it parses
        ' vopt, a ";" list of indexes, and ticks those rows. An empty vcnt or vopt skips its loop.
        Return sb.Value
    End Function

    ''' <summary>
    ''' Returns a fixed stylesheet for the vote-details page, with no embedded images. The
    ''' .poll-ans.has-votes rule turns an answer's count badge blue.
    ''' </summary>
    Public Shared Function GetViewVotesCSS() As String
        Dim sb As New XElement("css")
        sb.Add("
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
")
        Return sb.Value
    End Function

    ''' <summary>
    ''' Returns the poll card markup for one message, or Nothing if anything throws. votedUsers uses
    ''' GetVotedPollCount's input format. isReadOnly renders disabled checkboxes with no click
    ''' handlers and leaves out the View Votes footer.
    ''' </summary>
    Public Shared Function GetVotePollHtml(messageID As String, msg As String, Optional votedUsers As String = "", Optional isReadOnly As Boolean = False) As String
        Try
            ' msg is the poll's JSON, holding the question, the option texts and the multi-answer
            ' flag.
            Dim pollDet As PollDetails = JsonToObject(Of PollDetails)(msg)
            Dim sb As New System.Text.StringBuilder
            Dim votedUsersList As String()
            Dim curUserOptions As String = Nothing
            ' Besides returning the tallies, this call fills curUserOptions ByRef with the current
            ' user's option indexes joined by ";". When votedUsers is empty, it returns an empty
            ' string and leaves curUserOptions as Nothing.
            Dim votedOptsCnt = GetVotedPollCount(votedUsers, curUserOptions)
            Dim votedOpts As String() = {}
            Dim curUserVotedOpts As String() = {}
            Dim isMulti As Boolean = CBitToBoolean(pollDet.MultiAnswer)
            Dim votedCnt As Short

            ' The arrays are split only when tallies exist. Otherwise both stay empty, so every
            ' row renders unchecked with a count of 0 and no fill.
            If Not String.IsNullOrEmpty(votedOptsCnt) Then
                votedOpts = Split(votedOptsCnt, ";")
                curUserVotedOpts = Split(curUserOptions, ";")
            End If

            ' Defaulting to 0 makes the multi attribute always print a number. The script treats
            ' anything other than '1' as single choice.
            If pollDet.MultiAnswer Is Nothing Then pollDet.MultiAnswer = 0

            With sb
                .Append("<div class='poll-container'>")
                .AppendFormat("<div class='poll-question'>{0}</div>", System.Net.WebUtility.HtmlEncode(pollDet.Question))
                ' The extra "multi" class switches the CSS to a square frame with a tick instead
                ' of a circle with a dot.
                .AppendFormat("<div class='poll-options {1}' multi='{0}'>", pollDet.MultiAnswer, IIf(isMulti, "multi", ""))
                .Append("<ul>")
                Dim isSel As Boolean
                ' The loop counter is the option's position in the JSON list. It goes into the ids
                ' and is matched against the tally indexes.
                For counter As Short = 0 To pollDet.Options.Count - 1
                    ' Empty option texts produce no row, but the index still advances, so ids stay
                    ' aligned with stored indexes. For example, options {"A","","C"} give chk_m_0
                    ' and chk_m_2.
                    If Not String.IsNullOrEmpty(pollDet.Options(counter)) Then

                        ' Marks the row as checked when its index is among the current user's own
                        ' picks.
                        isSel = curUserVotedOpts.Contains(counter)
                        ' Finds the tally entry whose first "||" field equals this index.
                        ' FirstOrDefault gives Nothing when the option has no votes.
                        Dim votedOpt = votedOpts.Where(Function(opt) counter = Split(opt, "||")(0)).Select(Function(opt) opt).FirstOrDefault()

                        votedUsersList = {}
                        votedCnt = 0
                        If Not String.IsNullOrEmpty(votedOpt) Then
                            ' Tally fields are [index, count, percent]. votedCnt takes the percent
                            ' field, which sets the fill width; the count shown is field 1.
                            votedUsersList = Split(votedOpt, "||")
                            votedCnt = CShort(votedUsersList(2))
                        End If

                        .Append("<li>")
                        .Append("<div class='custom-chkbox'>")
                        ' The " disabled" class and the disabled attribute below apply only in
                        ' read-only mode.
                        .AppendFormat("<div class='chkbox-container{0}'>", IIf(isReadOnly, " disabled", ""))

                        ' The name groups all boxes of one poll. The id chk_{messageID}_{index} is
                        ' what togglepollcheckbox and updatepollvote look up.
                        .AppendFormat("<input class='chkpoll' name='poll_{0}' id='chk_{0}_{1}' type='checkbox' {2} {3}>", messageID, counter, IIf(isSel, "checked='checked'", ""), IIf(isReadOnly, "disabled='disabled'", ""))
                        Dim strOnClick As String
                        If isReadOnly Then
                            strOnClick = String.Empty
                        Else
                            ' The handler sits on the span because the CSS stretches .checkmark
                            ' over the whole row, so a click anywhere on the row toggles the
                            ' hidden input. For message "m1", option 2, this gives
                            ' onclick="togglepollcheckbox('m1', 2, event);".
                            strOnClick = String.Format("onclick=""togglepollcheckbox('{0}', {1}, event);""", messageID, counter)
                        End If
                        .AppendFormat("<span class='checkmark' {0}></span>", strOnClick)

                        .Append("</div>")
                        .Append("</div>")

                        ' The option text is HTML-encoded, as the question is, so markup typed
                        ' into a poll shows as text.
                        .AppendFormat("<div class='poll-opt-txt'>{0}</div>", System.Net.WebUtility.HtmlEncode(pollDet.Options(counter)))

                        .Append("<div class='poll-progress'>")
                        ' A width is written only for a positive percent, for example width:33%.
                        ' Otherwise the CSS default of 0% applies.
                        .AppendFormat("<div class='poll-progress-fill' style='{0}'></div>", IIf(votedCnt > 0, $"width:{votedCnt}%", ""))
                        .Append("</div>")
                        .Append("<div class='poll-cnt'>")
                        ' After a successful split the list has three fields, so it shows the vote
                        ' count. An option with no votes shows 0.
                        If votedUsersList.Count > 0 Then
                            .Append(votedUsersList(1))
                        Else
                            .Append("0")
                        End If
                        .Append("</div>")
                        .Append("</li>")
                    End If
                Next
                .Append("</ul>")
                .Append("</div>")
                ' The View Votes footer appears only on interactive cards. Its label goes through
                ' ChangeLanguageForText.
                If isReadOnly = False Then
                    .Append("<div class='poll-view-votes'>")
                    .AppendFormat("<span onclick=""viewvotes(this);"">{0}</span>", ChangeLanguageForText("View Votes"))
                    .Append("</div>")
                End If
                .Append("</div>")
            End With
            Return sb.ToString
        Catch ex As Exception
            ' Errors are logged rather than raised, and the caller gets Nothing instead of markup.
            LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Tallies votes per option. The input is ";"-separated entries of "voterName||opt1,opt2". The
    ''' result has one "index||count||percent" entry per option that has any vote, joined by ";".
    ''' curUserOptions receives the options picked by the entry whose name equals the client's
    ''' display name. A malformed entry with no "||" throws, which is logged, and then Nothing is
    ''' returned.
    ''' </summary>
    Public Shared Function GetVotedPollCount(Optional votedUsers As String = "", Optional ByRef curUserOptions As String = "") As String
        Try
            Dim sb As New System.Text.StringBuilder
            ' For empty input, the result is an empty string and curUserOptions keeps whatever the
            ' caller passed in.
            If Not String.IsNullOrEmpty(votedUsers) Then
                Dim alllVotedOptions As String() = Split(votedUsers, ";")
                Dim aVotedOpt As String()
                Dim allusers As String()
                Dim optionVotes As List(Of ReactedUserDetails)
                Dim optval As String
                ' Drops empty segments, such as the one left by a trailing ";".
                Dim allvotedUserOpts = alllVotedOptions.Where(Function(ru) Not String.IsNullOrEmpty(ru)).ToArray()
                Dim votesByOption As New SafeDictionary(Of String, List(Of ReactedUserDetails))
                ' The current user is recognised by display name, compared exactly with each
                ' entry's voter name.
                Dim curUser = ExClient.Client.Displayname
                Dim sbcur As New StringBuilder
                For Each item In allvotedUserOpts
                    If Not String.IsNullOrEmpty(item) Then
                        aVotedOpt = Split(item, "||")
                        ' Field 0 is the voter, and field 1 is that voter's comma-separated option
                        ' indexes.
                        allusers = Split(aVotedOpt(1), ",")
                        For Each itemUser In allusers
                            optval = itemUser
                            ' Votes are grouped by option index, creating that option's list on
                            ' its first vote.
                            If votesByOption.ContainsKey(optval) Then
                                optionVotes = votesByOption(optval)
                            Else
                                optionVotes = New List(Of ReactedUserDetails)
                                votesByOption.Add(optval, optionVotes)
                            End If
                            ' Emoji carries the option index and Name the voter. The list's length
                            ' is the option's vote count.
                            optionVotes.Add(New ReactedUserDetails With {.Emoji = optval, .Name = aVotedOpt(0)})
                            ' Each option picked by the current user is added with a trailing ";",
                            ' which is trimmed at the end.
                            If aVotedOpt(0) = curUser Then
                                sbcur.AppendFormat("{0};", optval)
                            End If
                        Next
                    End If
                Next
                ' The first pass finds the highest count. Percentages are relative to the leading
                ' option, not to the total number of votes.
                Dim maxCnt As Short
                Dim votedCnt As Short
                Dim votedPercentage As Short
                With sb
                    For Each item In votesByOption.Keys
                        optionVotes = votesByOption(item)
                        votedCnt = optionVotes.Count
                        If votedCnt > maxCnt Then
                            maxCnt = votedCnt
                        End If
                    Next
                    For Each item In votesByOption.Keys
                        optionVotes = votesByOption(item)
                        votedCnt = optionVotes.Count
                        ' maxCnt is positive whenever any key exists, since each list has at least
                        ' one vote. Math.Truncate drops the fraction. For example, counts 3 and 1
                        ' give 100 and trunc(33.33) = 33, so the output is "0||3||100;1||1||33".
                        If maxCnt > 0 Then
                            votedPercentage = Math.Truncate((votedCnt / maxCnt) * 100)
                        End If
                        .AppendFormat("{0}||{1}||{2};", item, votedCnt, votedPercentage)
                    Next
                    ' Removes the final ";" so splitting the result yields no empty trailing
                    ' entry.
                    If sb.Length > 0 Then sb.Remove(sb.Length - 1, 1)
                End With
                votesByOption.Clear()
                votesByOption = Nothing
                If sbcur.Length > 0 Then
                    sbcur.Remove(sbcur.Length - 1, 1)
                End If
                ' The current user's picks are joined by ";", for example "0;2". The result is
                ' empty when the user has not voted.
                curUserOptions = sbcur.ToString()
            End If
            Return sb.ToString
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Rounds to the nearest multiple of 5: 12 becomes 2.4 → 2 → 10, and 13 becomes 2.6 → 3 → 15.
    ''' An integer divided by 5 never ends in .5, so Math.Round's midpoint rule never applies.
    ''' </summary>
    Private Shared Function RoundValue(val As Integer) As Integer
        Return Math.Round(val / 5) * 5
    End Function
End Class
