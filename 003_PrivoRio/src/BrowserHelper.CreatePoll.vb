' Returns the CSS and JavaScript text for an HTML poll-creation form and a poll view. Each shared
' function returns a plain string and keeps no state. GetCreatePollCSS holds the base light
' styles. GetPollThemeCss adds overrides filled with colors from Template and scoped to
' body.dark-theme, so they take effect only once the body carries that class. Both scripts define
' setbodyclassname, which switches that class. The create script manages the options table in the
' browser, marks duplicate options, asks window.external to validate the question and option
' count, and then passes the poll to it as JSON.
Imports System.Web
Imports OM.Common
Imports OM.Plugin.FileManagerService
Imports OM.Poll
Partial Public Class BrowserHelper

    ''' <summary>
    ''' The toggle switch is drawn purely in CSS. The real checkbox inside .chkbox-container is
    ''' hidden, and the sibling .checkmark is styled instead. Its :before knob moves from left 3px
    ''' to 19px when the input is checked: a 36px track minus a 14px knob minus a 3px margin gives
    ''' 19px.
    ''' </summary>
    Public Shared Function GetCreatePollCSS() As String

        ' The XML literal serves as a multi-line string. This works because the CSS contains no
        ' '<', no '&' and no <%= %> holes, so the text stays exactly as written.
        Dim cssele = <css>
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
.poll-container {
position: relative;
display: block;
padding: 22px 22px 18px;
box-sizing: border-box;
width: 100%;
}
.poll-box{
position: relative;
display: block;
width: 100%;
box-sizing: border-box;
margin: 0px 0px 18px 0px;
}
.poll-box.noborder {
margin-bottom: 6px;
}
.poll-header {
display: block;
font-size: 11px;
font-weight: 700;
letter-spacing: .7px;
text-transform: uppercase;
color: #8a93a2;
margin: 0px 0px 9px 0px;
}
.poll-question .poll-header {
min-height: 28px;
line-height: 28px;
}
.form-control {
display: block;
width: 100%;
box-sizing: border-box;
color: #1d2430;
background-color: #f4f6f9;
background-image: none;
border: 1px solid #e3e8ef;
border-radius: 9px;
margin: 0px;
padding: 11px 14px;
}
.text-input {
box-shadow: none !important;
}
.text-area {
line-height: 18px;
overflow: auto;
}
.text-area-name {
-ms-word-wrap: break-word;
min-height: 20px;
max-height: 96px;
white-space: pre-line !important;
}
[contenteditable] {
outline: transparent solid 0px;
}
#txtquestion {
font-size: 14px;
-webkit-transition: border-color .15s ease, background .15s ease, box-shadow .15s ease;
transition: border-color .15s ease, background .15s ease, box-shadow .15s ease;
}
#txtquestion:focus {
background-color: #ffffff;
border-color: #2f7be0;
-webkit-box-shadow: 0 0 0 3px rgba(47,123,224,.14);
box-shadow: 0 0 0 3px rgba(47,123,224,.14);
}
.padding-top {
padding-top: 14px;
}
.padding-top-20 {
padding-top: 20px;
}
.padding-top-30 {
padding-top: 18px;
}
#options-table {
width: 100%;
font-family: Segoe UI;
font-size: 13px;
border-collapse: separate;
border-spacing: 0px 9px;
margin: -9px 0px;
}
#options-table td{
padding: 0px;
vertical-align: middle;
}
#options-table td.opt-del{
width: 34px;
text-align: center;
}
.opt-cell{
position: relative;
}
.opt-cell .opt-dot{
position: absolute;
left: 13px;
top: 50%;
margin-top: -3px;
width: 6px;
height: 6px;
border-radius: 50%;
background-color: #c2cad6;
}
#options-table tr.active .opt-dot{
background-color: #2f7be0;
}
#options-table tr.danger .opt-dot{
background-color: #e5534b;
}
.txt-option {
display: block;
width: 100%;
box-sizing: border-box;
padding: 10px 12px 10px 30px;
font-size: 13px;
color: #1d2430;
background-color: #f4f6f9;
border: 1px solid #e3e8ef;
border-radius: 9px;
-webkit-transition: border-color .15s ease, background .15s ease, box-shadow .15s ease;
transition: border-color .15s ease, background .15s ease, box-shadow .15s ease;
}
.txt-option:focus {
background-color: #ffffff;
border-color: #2f7be0;
-webkit-box-shadow: 0 0 0 3px rgba(47,123,224,.14);
box-shadow: 0 0 0 3px rgba(47,123,224,.14);
}
#options-table tr.danger .txt-option{
border-color: #e5534b;
background-color: #fff5f4;
}
.txt-option::-ms-clear {
display: none;
}
.opt-del img, .opt-del .cursor-p {
width: 12px;
height: 12px;
vertical-align: middle;
cursor: pointer;
}
.opt-hint {
margin: 2px 0px 0px 2px;
font-size: 11px;
color: #aab2bf;
}
.project-header {
position: absolute;
top: 20px;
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
.btn {
display: inline-block;
border: 0px;
border-radius: 7px;
padding: 7px 18px;
font-size: 12px;
font-weight: 600;
font-family: 'Segoe UI';
cursor: pointer;
-webkit-transition: background .12s ease;
transition: background .12s ease;
}
.btn-success {
color: #ffffff;
background-color: #22a06b;
}
.btn-success:hover {
background-color: #1c8b5b;
}
.btn-secondary {
color: #48515f;
background-color: #e7ebf1;
}
.btn-secondary:hover {
background-color: #dde2ea;
}
.btn-xs {
padding: 7px 18px !important;
}
.buttons-box{
position: relative;
text-align: right;
padding: 14px 0px 2px 0px;
border-top: 1px solid #eef1f5;
}
.margin-left-5 {
margin-left: 8px;
}
.add-load {
padding: 0px 8px 0px 0px;
display: none;
vertical-align: middle;
}
.poll-row{
position: relative;
display: block;
width: 100%;
box-sizing: border-box;
margin: 4px 0px 0px 0px;
padding: 14px 0px;
border-top: 1px solid #eef1f5;
font-size: 13px;
font-weight: 600;
color: #3a4250;
line-height: 26px;
}
/* Toggle switch (built on the existing custom-chkbox markup) */
.custom-chkbox {
position: absolute;
right: 0px;
top: 15px;
padding: 0px;
margin: 0px;
display: inline-block;
}
.chkbox-container {
display: inline-block;
position: relative;
width: 36px;
height: 20px;
margin: 0px;
padding: 0px;
cursor: pointer;
-webkit-user-select: none;
-moz-user-select: none;
-ms-user-select: none;
user-select: none;
}
.chkbox-container input {
position: absolute;
opacity: 0;
cursor: pointer;
height: 0px;
width: 0px;
left: 0px;
}
.checkmark {
position: absolute;
left: 0px;
top: 0px;
right: 0px;
bottom: 0px;
width: auto;
height: auto;
background-color: #cdd4de;
border: 0px;
border-radius: 24px;
-webkit-transition: background .18s ease;
transition: background .18s ease;
}
.checkmark:before {
content: "";
position: absolute;
left: 3px;
top: 3px;
width: 14px;
height: 14px;
background-color: #ffffff;
border-radius: 50%;
-webkit-box-shadow: 0 1px 2px rgba(0,0,0,.3);
box-shadow: 0 1px 2px rgba(0,0,0,.3);
-webkit-transition: left .18s ease;
transition: left .18s ease;
}
.chkbox-container input:checked ~ .checkmark {
background-color: #2f7be0;
}
.chkbox-container input:checked ~ .checkmark:before {
left: 19px;
}
.checkmark:after {
display: none !important;
}
/* End Toggle switch */
#status {
position: absolute;
left: 0px;
top: 50%;
margin-top: -8px;
color: #e5534b;
font-size: 12px;
}
</css>

        ' Value joins the element's text content, so the caller gets the raw rules without the
        ' surrounding css tag.
        Return cssele.Value

    End Function
    ''' <summary>
    ''' Every rule here is prefixed with body.dark-theme, so nothing changes until the body's class
    ''' includes dark-theme; otherwise the styles from GetCreatePollCSS apply alone. It also styles
    ''' classes that do not appear in the create form's CSS, such as .poll-ans and .poll-vcnt.
    ''' </summary>
    Public Shared Function GetPollThemeCss() As String

        Dim leftcolor = FromColor(Template.LEFT_MENU_COLOR)
        ' The body color comes from column 0 of the TEMPLATE_COLORS row at the current
        ' TEMPLATE_COLOR_INDEX. It is read again on each call, so it follows whichever entry is
        ' current at that moment.
        Dim bodycolor = FromColor(Template.TEMPLATE_COLORS(Template.TEMPLATE_COLOR_INDEX, 0))
        Dim forecolor = FromColor(Template.HEADER_FORE_COLOR)

        ' Each <%= %> hole inserts the converted color as text, so the body, inputs and answer
        ' cards share one foreground and background. The fixed rgba values with low alpha layer
        ' translucent panels on top of that background.
        Dim cssele = <style>
   
body.dark-theme  {
background-color:<%= bodycolor %>;
color:<%= forecolor %>;
}
body.dark-theme .poll-header{
color:#8b93a2;
}
body.dark-theme .form-control,
body.dark-theme #txtquestion,
body.dark-theme .txt-option {
background-color:rgba(255,255,255,.05);
border-color:rgba(255,255,255,.14);
color:<%= forecolor %>;
}
body.dark-theme #txtquestion:focus,
body.dark-theme .txt-option:focus {
background-color:rgba(255,255,255,.08);
border-color:#2f7be0;
}
body.dark-theme #options-table tr.danger .txt-option{
background-color:rgba(229,83,75,.16);
border-color:#e5534b;
color:<%= forecolor %>;
}
body.dark-theme .opt-cell .opt-dot{
background-color:rgba(255,255,255,.28);
}
body.dark-theme .opt-hint{
color:rgba(255,255,255,.4);
}
body.dark-theme .poll-row{
border-top-color:rgba(255,255,255,.1);
color:#cdd2da;
}
body.dark-theme .checkmark{
background-color:rgba(255,255,255,.18);
}
body.dark-theme .buttons-box{
border-top-color:rgba(255,255,255,.1);
}
body.dark-theme .btn-secondary{
background-color:rgba(255,255,255,.12);
color:#e6e9ee;
}
body.dark-theme .btn-secondary:hover{
background-color:rgba(255,255,255,.18);
}
body.dark-theme .content-container{
background-color:<%= bodycolor %>;
color:<%= forecolor %>;
}
body.dark-theme .content-header{
color:<%= forecolor %>;
}
body.dark-theme .poll-ques-details .poll-question{
background-color:rgba(255,255,255,.05);
color:<%= forecolor %>;
}
body.dark-theme .poll-ans{
background-color:rgba(255,255,255,.04);
border:1px solid rgba(255,255,255,.08);
color:<%= forecolor %>;
}
body.dark-theme .poll-ans-txt{
color:<%= forecolor %>;
}
body.dark-theme .poll-ans ul {
border-top:1px solid rgba(255,255,255,.1);
}
body.dark-theme .poll-ans ul li{
color:<%= forecolor %>;
}
body.dark-theme .poll-time{
color:#8b93a2;
}
body.dark-theme .poll-vcnt{
color:#cdd2da;
background-color:rgba(255,255,255,.12);
}
body.dark-theme .poll-ans.has-votes .poll-vcnt{
color:#ffffff;
background-color:#2f7be0;
}
 </style>

        ' Value returns the text with the color holes already filled in.
        Return cssele.Value

    End Function

    ''' <summary>
    ''' The view script needs only the class switch. setbodyclassname replaces the whole body class,
    ''' so passing dark-theme turns the theme rules on and passing an empty string turns them off.
    ''' </summary>
    Public Shared Function GetViewPollJS() As String

        ' CDATA keeps the JavaScript verbatim, so characters such as < and & are not parsed as
        ' XML.
        Dim scriptele = <string><![CDATA[
  function setbodyclassname(classname){
  document.body.className =classname;
}
 ]]></string>

        Return scriptele.Value
    End Function
    ''' <summary>
    ''' The script is built from several chunks because the localized placeholder and the trash icon
    ''' source must be spliced into the middle of the string literal used by addoptionrow. Add
    ''' appends each piece as text and Value concatenates them in order, so the chunk order must
    ''' keep the quotes correctly nested.
    ''' </summary>
    Public Shared Function GetCreatePollJS() As String

        ' changetrashicon toggles the icon by replacing the file name text trash_14.png with
        ' trash_14_red.png in src, and back again. The swap therefore only takes effect when the
        ' returned path contains those names.
        Dim strtrashsource = HtmlHelper.EmbedImageToSourcePath(My.Resources.trash_14, "trash_14.png")
        Dim strtrashredsource = HtmlHelper.EmbedImageToSourcePath(My.Resources.trash_14_red, "trash_14_red.png")

        ' The focus handlers walk from input to td to tr and add or strip 'active' on the row,
        ' which the CSS uses to turn the row's dot blue. onoptionkeyupevent compares the row's
        ' rowIndex with the tbody row count minus one. With three rows, a keyup in row 2 appends a
        ' fourth row, while keyups in rows 0 and 1 do nothing. Tab from the question jumps to the
        ' first option, and Shift+Tab jumps to cancelpoll. This chunk ends inside the placeholder
        ' attribute.
        Dim scriptele = <string><![CDATA[
function setbodyclassname(classname){
  document.body.className =classname;
}
function focustocontrol(id) {
  var ele = document.getElementById(id);
  if (ele) {
     ele.focus();
  }
}
function onfocusctrl(that) {
  var par = that.parentElement.parentElement;
  if (par) {
    if (par.className.indexOf('active') == -1) {
      par.className = par.className + ' active';
    }
  }
}
function onblurctrl(that) {
  var par = that.parentElement.parentElement;
  if (par) {
    par.className = par.className.replace(/active/g, '');
  }
}
function dblclickfocus(that) {
  var par = that.parentElement.parentElement;
  par.className = par.className + ' active';
  setTimeout(function () {
    that.focus();
  }, 2);
}
function onoptionkeyupevent(that) {
  var par = document.getElementById('options-table');
  var rowscount = par.tBodies[0].rows.length;
  var tr = that.parentNode.parentNode;
  if (rowscount - 1 == tr.rowIndex) {
    addoptionrow();
  }
}
function scrolltobottom() {
  window.scrollTo(0, document.body.scrollHeight);
}
function addoptionrow() {
  var ftable = document.getElementById('options-table').getElementsByTagName('tbody')[0];
  var newRow = ftable.insertRow(ftable.rows.length);

  var cell1 = newRow.insertCell(-1);
  cell1.className = 'opt-cell';
  cell1.innerHTML = '<span class="opt-dot"></span><input class="txt-option" onkeyup="onoptionkeyupevent(this);" type="text" placeholder="]]></string>
        ' The localized label lands inside both the placeholder attribute and the single-quoted JS
        ' string. The following chunk appends '...', so a returned Enter Option is shown as Enter
        ' Option...
        scriptele.Add(ChangeLanguageForText("Enter Option"))
        ' Each new input gets keyup for auto-adding rows and focus/blur for the highlight. Blur
        ' also runs isvalidtxtoption, which calls checkvalidoption to rescan the whole table. For
        ' example, values A, ' A ' and B trim to A, A, B, so only the second row gets danger and
        ' false is returned. removeoptionrow also rescans after deleting, so a mark clears once
        ' its duplicate is gone.
        scriptele.Add(<![CDATA[..." onfocus="javascript: onfocusctrl(this);" onblur="javascript: onblurctrl(this);isvalidtxtoption(this);">';

  var cell2 = newRow.insertCell(-1);
  cell2.className = 'opt-del';
  cell2.setAttribute("width", 30);
  cell2.innerHTML = '<img class="cursor-p" onmouseover="changetrashicon(this)" onmouseout="changetrashicon(this)" onclick="removeoptionrow(this);" src="]]>)
        ' The embedded icon path becomes the img src, and the next chunk closes both the attribute
        ' quote and the JS string. The same img swaps its icon on hover through changetrashicon
        ' and deletes its row through removeoptionrow.
        scriptele.Add(strtrashsource)
        ' Typing in the last row adds a new row, so the table keeps an empty trailing row. In
        ' checkvalidoption, empty or blank options are skipped and values are compared after trimming
        ' leading and trailing spaces; the comparison is case-sensitive. Only the later copy of a duplicate gets
        ' the danger class; the first occurrence stays unmarked.
        scriptele.Add(<![CDATA[">';
}
function removeoptionrow(that) {
  var par = document.getElementById('options-table');
  var tr = that.parentNode.parentNode;
  par.deleteRow(tr.rowIndex);
  checkvalidoption();
}
function changetrashicon(that) {
  if (that.src.indexOf('trash_14_red.png') > -1) {
    that.src = that.src.replace('trash_14_red.png', 'trash_14.png');
  } else {
    that.src = that.src.replace('trash_14.png', 'trash_14_red.png');
  }
}
function checkvalidoption() {
  var par = document.getElementById('options-table');
  var lis = par.tBodies[0].rows;
  var rowscount = par.tBodies[0].rows.length;
  var txt, txt2;
  var isvalid = true;

  cleardangerrows();
  for (var i = 0 ; i < rowscount; i++) {
    txt = getElementsByClassName(lis[i], 'txt-option')[0];
    if (txt.value.trim() == '') continue;
    for (var j = i+1 ; j < rowscount; j++) {
      txt2 = getElementsByClassName(lis[j], 'txt-option')[0];
      if (txt.value.trim() == txt2.value.trim()) {
        lis[j].className += ' danger';
        isvalid = false;
      }
    }
  }
  return isvalid;
}
function cleardangerrows() {
  var par = document.getElementById('options-table');
  var lis = par.tBodies[0].rows;
  var rowscount = par.tBodies[0].rows.length;
  var row;

  for (var i = 0 ; i < rowscount; i++) {
    row = lis[i];
    row.className = row.className.replace(/danger/gi, '');
  }
}
function isvalidtxtoption(txt) {
  checkvalidoption();
  return;
  var par = document.getElementById('options-table');
  var lis = par.tBodies[0].rows;
  var rowscount = par.tBodies[0].rows.length;
  var txt2;
  var txtrow = txt.parentElement.parentElement;
  var rowindex = txtrow.rowIndex;

  txtrow.className = txtrow.className.replace(/danger/gi, '');
  if (txt.value == '') return true;
  for (var i = 0 ; i < rowscount; i++) {
    if (lis[i].rowIndex == rowindex) continue;
    txt2 = getElementsByClassName(lis[i], 'txt-option')[0];
    if (txt2.value == '') continue;
    if (txt.value == txt2.value) {
      txtrow.className += ' danger';
      return false;
    }
  }
  return true;
}
function setprojectheader(projectname, imgpath) {
  var par = document.getElementById('project-header');
  if(!par) return;
  var img = getElementsByClassName(par, 'project-img')[0];
  var span = getElementsByClassName(par, 'project-name')[0];
  if(projectname == ''){
    par.style.display = 'none';
  }else{
    par.style.display = 'block';
  }
  img.src = imgpath;
  span.innerHTML = projectname;
}
function questionfocus(){
  var question = document.getElementById("txtquestion");
	question.focus();
}
function containscontent() {
  var question = document.getElementById('txtquestion').innerText.trim().replace(/(\r\n|\n|\r){2,}/gm, '\n\n');
  if (question != ""){
    return 1;
  }
  return 0;
}
function oncotenteditabledivkeydown(that, eve) {
  var keypressed = eve.keyCode || eve.which;
  switch (keypressed) {
    case 9: //tab
      var ele;
      switch (that.id) {
        case "txtquestion":
          if (eve.shiftKey) {
            ele = document.getElementById('cancelpoll');
          } else {
            var par = document.getElementById('options-table');
            var lis = par.tBodies[0].rows;
            ele = getElementsByClassName(lis[0], 'txt-option')[0];
          }
          break;
      }
      if (ele) {
        eve.preventDefault();
        ele.focus();
      }
      break;
  }
}
function createpoll(that) {
  if (checkvalidoption() == false) return;
  var question = document.getElementById('txtquestion').innerText.trim().replace(/(\r\n|\n|\r){2,}/gm, '\n\n');
  var multianswer = 0;
  var options = [];
  
  var par = document.getElementById('options-table');
  var lis = par.tBodies[0].rows;
  var rowscount = par.tBodies[0].rows.length;
  var txtoption;

  if(document.getElementById('chkmultianswer').checked){
    multianswer = 1;
  }
  for (var i = 0 ; i < rowscount; i++) {
    txtoption = getElementsByClassName(lis[i], 'txt-option')[0];
    if (txtoption.value.trim() != '') {
      options[options.length] = txtoption.value.trim();
    }
  }
  var errmsg = window.external.ValidateCreatePoll(question, options.length);
  var status = document.getElementById('status');
  status.innerHTML = '';
  if(errmsg!=''){
    status.innerHTML = errmsg;
    if(question==''){
      document.getElementById('txtquestion').focus();
    }else{
      for (var i = 0 ; i < rowscount; i++) {
        txtoption = getElementsByClassName(lis[i], 'txt-option')[0];
        if (txtoption.value == '') {
          txtoption.focus();
          break;
        }
      }
    }
    return;
  }
  var poll = JSON.stringify({
    'Question': question,
    'Options': options,
    'MultiAnswer': multianswer
  });
  window.external.CreatePoll(poll);
}
    ]]>)
        ' In createpoll, duplicates stop the submission before anything is sent. The question is
        ' trimmed, and any run of two or more line breaks collapses to one blank line, so
        ' a\r\n\r\n\r\nb becomes a, two newlines, b. Only trimmed non-empty options are counted
        ' for ValidateCreatePoll. A non-empty reply is shown in #status, and focus goes to the
        ' question if it is empty, otherwise to the first option whose raw value is empty. On
        ' success, CreatePoll receives JSON with Question, Options and MultiAnswer, which is 1
        ' when chkmultianswer is checked and 0 otherwise.
        Return scriptele.Value
    End Function

End Class
