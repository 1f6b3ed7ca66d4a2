' Builds the client-side JavaScript for a workflow editor page and hands it back as one string for
' a host that exposes itself to the page as window.external. The script takes the user through
' four sections in turn: details, condition, when (schedule) and action. Each section has an edit
' view and a display view, switched through style.display, and updatefinishwf adds or strips the
' wh-finish class to mark a section done. Shared globals hold the page state: ISNEW, WHENTYPE,
' ACTIONTYPE, the rome pickers and the OMUSERSEARCH instances, so ondocumentready must run before
' anything that calls getfollowers or setValue. Data leaves through host calls such as
' SaveWorkflow, LoadWebApi and TestAPIWorkflow, and comes back through assignworkflowvalues,
' updatestatus and updatetestapiwfresult, with condition and action details carried as JSON
' strings.
Imports Newtonsoft.Json

Partial Public Class HtmlHelper
  ''' <summary>
  ''' Builds a new copy of the script text on every call. In the script, the display views double as
  ''' the last accepted state. The cancel paths rebuild the edit fields from them:
  ''' resetdisplaywfdetails reads the text, restdisplayconditionwf reads the 'condition' attribute
  ''' set by assigndisplayconditionwf, and resetwhenvalues reads the .tag values set by
  ''' assigndisplaywhenschedulewf. So an assign step must run before its matching cancel can restore
  ''' anything; if it has not run, the restore brings back empty or undefined values. In the same
  ''' way, assignworkflowvalues fills the fields before it calls the assign and display steps, and
  ''' last marks all four sections finished.
  ''' </summary>
  Private Shared Function GetAddMainJS() As String
    ' The VB XML literal gives an element named string whose only child will be a CDATA section.
    ' This lets the long multi-line script sit in the source unchanged, except that each double
    ' quote inside the VB string literal is written twice. For example, ""wfname"" reaches the
    ' browser as "wfname", and NONE: """" becomes NONE: "". That empty string is the value
    ' cbocondition holds when no condition is chosen, so switches over ConditionTypes treat it as
    ' the default case.
    Dim xstring = <string></string>
    ' A few rules inside the script matter for changes. The required-field messages join the
    ' missing names with ', ' and choose ' are ' when the message holds a comma, or ' is '
    ' otherwise: with date and time both empty, checkvalidwhenwf shows Date, Time are required.
    ' When the result type is STRING, getconditionmessage blanks resultcondition and resultvalue.
    ' getactionmessage keeps only the text before the first || in the assignee.
    ' collectwebapidetails drops rows whose key is empty. assignworkflowvalues sets autoclosehour
    ' to 1 when it is missing or 0.
    xstring.Add(New XCData(
                "
var STARTDATEPICKER, STARTTIMETPICKER, MCSTARTTIMETPICKER, MCENDTIMETPICKER, LEAVESTARTDATEPICKER, LEAVEENDDATEPICKER, WHENTYPE, ACTIONTYPE, ISNEW=true, SEARCHUSERINSTANCE, TASKASSIGNEEINSTANCE, TASKFOLLOWERINSTANCE, MSGCONTAINSUSERINSTANCE, OFFLINEUSERSINSTANCE, LEAVEREPORTINSTANCE;
var ConditionTypes = {
  NONE: """",
  API: ""API"",
  MSGCONTAINS: ""MSGCONTAINS"",
  OFFLINEUSERS: ""OFFLINEUSERS"",
  LEAVEREPORT: ""LEAVEREPORT""
}
function setisnewworkflow(wfid){
  if (parseInt(wfid) > 0) {
    ISNEW = false;
  }
}
function ondocumentready() {
  STARTDATEPICKER = rome(txtstartdate, { time: false, weekStart: 1 });
  STARTTIMETPICKER = rome(txtstartdatetime, { date: false });
  MCSTARTTIMETPICKER = rome(txtchkmsgstarttime, { date: false });
  MCENDTIMETPICKER = rome(txtchkmsgendtime, { date: false });
  LEAVESTARTDATEPICKER = rome(txtleavestartdate, { time: false, weekStart: 1 });
  LEAVEENDDATEPICKER = rome(txtleaveenddate, { time: false, weekStart: 1 });
  SEARCHUSERINSTANCE = new OMUSERSEARCH({
    input: document.getElementById('fsearch'),
    suffix: '',
    filtertype: 'U,C'
  });
  TASKASSIGNEEINSTANCE = new OMUSERSEARCH({
    input: document.getElementById('fsearch-atask'),
    suffix: '-atask',
    issingleuser: true,
    filtertype: 'U'
  });
  TASKFOLLOWERINSTANCE = new OMUSERSEARCH({
    input: document.getElementById('fsearch-ftask'),
    suffix: '-ftask',
    filtertype: 'U,D'
  });
  MSGCONTAINSUSERINSTANCE = new OMUSERSEARCH({
    input: document.getElementById('fsearch-msgcontains'),
    suffix: '-msgcontains',
    filtertype: 'U,C'
  });
  OFFLINEUSERSINSTANCE = new OMUSERSEARCH({
    input: document.getElementById('fsearch-offlineuser'),
    suffix: '-offlineuser',
    filtertype: 'MD'
  });
  LEAVEREPORTINSTANCE = new OMUSERSEARCH({
    input: document.getElementById('fsearch-leavereport'),
    suffix: '-leavereport',
    filtertype: 'MD'
  });
}
function showeditwfdetailsonly() {
  document.getElementById('editwfdetails').style.display = 'block';
  document.getElementById('displaywfdetails').style.display = 'none';
}
function showeditwfdetails() {
  showeditwfdetailsonly();
  if(ISNEW==false) {
    showbuttonsrow();
  }
  if(document.getElementById('whenschedulewf').style.display == 'block' || document.getElementById('wfwhenlist').style.display == 'block'){
    document.getElementById('btnwfdetailscancel').style.display = 'inline-block';
  }
  focuswfname();
  updatefinishwf('startworkflow', false);
}
function canceleditwfdetails() {
  document.getElementById('editwfdetails').style.display = 'none';
  document.getElementById('displaywfdetails').style.display = 'block';
  resetdisplaywfdetails();
  updatefinishwf('startworkflow', true);
  hidealertwf('wfdetailsalert');
}
function showdisplaywfdetailsonly() {
  document.getElementById('editwfdetails').style.display = 'none';
  document.getElementById('displaywfdetails').style.display = 'block';
}
function showdisplaywfdetails() {
  if (checkvalidwfdetails() == false) return false;
  showdisplaywfdetailsonly();
  /*if(document.getElementById('whenschedulewf').style.display != 'block'){
    document.getElementById('wfwhenlist').style.display = 'block';
  }*/
  if (ISNEW) showeditconditionwf();
  assigndisplaywfdetails();
  updatefinishwf('startworkflow', true);
}
function settextwf(el, text) {
  while (el.firstChild) el.removeChild(el.firstChild);
  el.appendChild(document.createTextNode(text));
}
function gettextwf(el) {
  return el.textContent !== undefined ? el.textContent : el.innerText;
}
function assigndisplaywfdetails() {
  settextwf(document.getElementById(""wfname""), document.getElementById(""txtwfname"").value);
  settextwf(document.getElementById(""wfdesc""), document.getElementById(""txtwfdescription"").value);
}
function resetdisplaywfdetails() {
  document.getElementById(""txtwfname"").value = gettextwf(document.getElementById(""wfname""));
  document.getElementById(""txtwfdescription"").value = gettextwf(document.getElementById(""wfdesc""));
}
function showeditconditionwfonly() {
  document.getElementById('editconditionwf').style.display = 'block';
  document.getElementById('displayconditionwf').style.display = 'none';
  document.getElementById('displayconditionapiwf').style.display = 'none';
  document.getElementById('displayconditionmcwf').style.display = 'none';
  document.getElementById('displayconditionouwf').style.display = 'none';
  document.getElementById('displayconditionleavewf').style.display = 'none';
}
function showeditconditionwf() {
  document.getElementById('conditionwf').style.display = 'block';
  showeditconditionwfonly();
  var cbocondition = document.getElementById('cbocondition');
  onconditionchange(cbocondition);
  if (document.getElementById('whenschedulewf').style.display == 'block' || document.getElementById('wfwhenlist').style.display == 'block') {
    document.getElementById('btnwfconditioncancel').style.display = 'inline-block';
  }
  if(ISNEW==false) showbuttonsrow();
  updatefinishwf('conditionwf', false);
}
function canceleditconditionwf() {
  //document.getElementById('editconditionwf').style.display = 'none';
  //document.getElementById('displayconditionwf').style.display = 'block';
  restdisplayconditionwf();
  showdisplayconditionwfonly();
  updatefinishwf('conditionwf', true);
  hideconditionalertwf();
  hidealertwf('wfconditionalert');
}
function showdisplayconditionwfonly() {
  document.getElementById('conditionwf').style.display = 'block';
  document.getElementById('editconditionwf').style.display = 'none';
  document.getElementById('editmsgcontainswf').style.display = 'none';
  document.getElementById('editofflineuserswf').style.display = 'none';
  document.getElementById('editleavereportwf').style.display = 'none';

  var displayconditionwf = document.getElementById('displayconditionwf');
  var displayconditionapiwf = document.getElementById('displayconditionapiwf');
  var displayconditionmcwf = document.getElementById('displayconditionmcwf');
  var displayconditionouwf = document.getElementById('displayconditionouwf');
  var displayconditionleavewf = document.getElementById('displayconditionleavewf');
  var cbocondition = document.getElementById('cbocondition');

  displayconditionwf.style.display = 'none';
  displayconditionapiwf.style.display = 'none';
  displayconditionmcwf.style.display = 'none';
  displayconditionouwf.style.display = 'none';
  switch (cbocondition.value) {
    case ConditionTypes.API:
      displayconditionapiwf.style.display = 'block';
      break;
    case ConditionTypes.MSGCONTAINS:
      displayconditionmcwf.style.display = 'block';
      break;
    case ConditionTypes.OFFLINEUSERS:
      displayconditionouwf.style.display = 'block';
      break;
    case ConditionTypes.LEAVEREPORT:
      displayconditionleavewf.style.display = 'block';
      break;
    default:
      displayconditionwf.style.display = 'block';
      break;
  }
}
function checkandshowdisplayconditionwf() {
  if (checkvalidconditionwf() == false) return false;
  showdisplayconditionwf();
}
function showdisplayconditionwf() {
  showdisplayconditionwfonly();
  document.getElementById('whenwf').style.display = 'block';
  if (ISNEW && document.getElementById('whenschedulewf').style.display != 'block') {
    document.getElementById('wfwhenlist').style.display = 'block';
  }
  updatefinishwf('conditionwf', true);
  assigndisplayconditionwf();
  hideconditionalertwf();
}
function assignconditionwf(ctype, details) {
  var cbocondition = document.getElementById('cbocondition');
  cbocondition.value = ctype;
  onconditionchange(cbocondition);
  switch (cbocondition.value) {
    case ConditionTypes.API:
      var jsondetails = JSON.parse(details);
      document.getElementById(""txturl"").value = jsondetails.url;
      var txtapiresultkey = document.getElementById(""txtapiresultkey"");
      txtapiresultkey.value = jsondetails.resultkey;
      var cboapiresultcondition = document.getElementById(""cboapiresultcondition"");
      if(jsondetails.resultcondition) cboapiresultcondition.value = jsondetails.resultcondition;
      document.getElementById(""txtapiresultvalue"").value = jsondetails.resultvalue;

      var apidetails = JSON.stringify(jsondetails.args);
      deleteconditionrows();
      window.external.LoadWebApi(apidetails);
      var cboapiresulttype = document.getElementById(""cboapiresulttype"");
      if(jsondetails.resulttype) {
        cboapiresulttype.value = jsondetails.resulttype;
      }
      onchangeresulttype();
      break;
    case ConditionTypes.MSGCONTAINS:
      var jsondetails = JSON.parse(details);
      document.getElementById(""cbomsgcontains"").value = jsondetails.type;
      document.getElementById(""txtmsgcontains"").value = jsondetails.message;
      var stime = window.external.UniversalTimeToTime(jsondetails.starttime);
      var etime = window.external.UniversalTimeToTime(jsondetails.endtime);
      document.getElementById(""txtchkmsgstarttime"").value = stime;
      document.getElementById(""txtchkmsgendtime"").value = etime;
      if (MCSTARTTIMETPICKER) MCSTARTTIMETPICKER.setValue(stime);
      if (MCENDTIMETPICKER) MCENDTIMETPICKER.setValue(etime);
      window.external.AddConditionMsgContainsUsers(jsondetails.users);
      break;
    case ConditionTypes.OFFLINEUSERS:
      var jsondetails = JSON.parse(details);
      window.external.AddConditionOfflineUsers(jsondetails.users);
      break;
    case ConditionTypes.LEAVEREPORT:
      var jsondetails = JSON.parse(details);
      var sdate = window.external.UniversalTimeToDate(jsondetails.startdate);
      var edate = window.external.UniversalTimeToDate(jsondetails.enddate);
      document.getElementById(""txtleavestartdate"").value = sdate;
      document.getElementById(""txtleaveenddate"").value = edate;
      if(jsondetails.reporttype){
        document.getElementById(""cboleavereporttype"").value = jsondetails.reporttype;
      }
      if (LEAVESTARTDATEPICKER) LEAVESTARTDATEPICKER.setValue(sdate);
      if (LEAVEENDDATEPICKER) LEAVEENDDATEPICKER.setValue(edate);
      window.external.AddConditionLeaveUsers(jsondetails.users);
      break;
  }
  showdisplayconditionwf();
}
function assigndisplayconditionwf() {
  var cbocondition = document.getElementById('cbocondition');
  cbocondition.setAttribute('condition', cbocondition.value);

  switch (cbocondition.value) {
    case ConditionTypes.API:
      var wfconditionname = document.getElementById(""wfconditionname"");
      settextwf(wfconditionname, document.getElementById(""txturl"").value);
      var webapidisptable = document.getElementById('webapi-disp-table');
      var wfapiresultkey = document.getElementById(""wfapiresultkey"");
      var wfapiresultcondition = document.getElementById(""wfapiresultcondition"");
      var wfapiresultvalue = document.getElementById(""wfapiresultvalue"");
      var cboapiresulttype = document.getElementById(""cboapiresulttype"");

      wfapiresultcondition.innerHTML = """";
      wfapiresultvalue.innerHTML = """";
      //if (cbocondition.value == '') {
        //wfconditionname.innerHTML = 'None';
        //webapidisptable.style.display = 'none';
        //wfapiresultkey.innerHTML = """";
      //} else {
        var whdetails = collectwebapidetails();
        webapidisptable.style.display = 'block';
        assigndisplaywebapidetails(whdetails);
        settextwf(wfapiresultkey, document.getElementById(""txtapiresultkey"").value);
        wfapiresultkey.setAttribute('resulttype', cboapiresulttype.value);
        if(cboapiresulttype.value == 'JSON'){
          settextwf(wfapiresultcondition, document.getElementById(""cboapiresultcondition"").value);
          settextwf(wfapiresultvalue, document.getElementById(""txtapiresultvalue"").value);
        }
      //}
      break;
    case ConditionTypes.MSGCONTAINS:
      var cbomsgcontains = document.getElementById(""cbomsgcontains"");
      var wfmsgcontainstype = document.getElementById(""wfmsgcontainstype"");
      wfmsgcontainstype.innerHTML = cbomsgcontains.options[cbomsgcontains.selectedIndex].text.toLowerCase();
      wfmsgcontainstype.setAttribute(""containstype"", cbomsgcontains.value);
      settextwf(document.getElementById(""wfmsgcontains""), document.getElementById(""txtmsgcontains"").value);
      settextwf(document.getElementById(""spnchkmsgstarttime""), document.getElementById(""txtchkmsgstarttime"").value);
      settextwf(document.getElementById(""spnchkmsgendtime""), document.getElementById(""txtchkmsgendtime"").value);
      var users = MSGCONTAINSUSERINSTANCE.getfollowers();
      document.getElementById(""wfmsgcontainsusers"").innerHTML = window.external.GetConditionMsgContainsUsersHtml(users);
      break;
    case ConditionTypes.OFFLINEUSERS:
      var users = OFFLINEUSERSINSTANCE.getfollowers();
      document.getElementById(""wfofflineusers"").innerHTML = window.external.GetConditionOfflineUsersHtml(users);
      break;
    case ConditionTypes.LEAVEREPORT:
      settextwf(document.getElementById(""spnleavestartdate""), document.getElementById(""txtleavestartdate"").value);
      settextwf(document.getElementById(""spnleaveenddate""), document.getElementById(""txtleaveenddate"").value);
      var cboleavereporttype = document.getElementById(""cboleavereporttype"");
      var spnleavereporttype = document.getElementById(""spnleavereporttype"");
      spnleavereporttype.innerHTML = cboleavereporttype.options[cboleavereporttype.selectedIndex].text;
      spnleavereporttype.setAttribute(""reporttype"", cboleavereporttype.value);
      var users = LEAVEREPORTINSTANCE.getfollowers();
      document.getElementById(""wfleavereportusers"").innerHTML = window.external.GetConditionLeaveUsersHtml(users);
      break;
  }
}
function getconditionmessage(){
  var cbocondition = document.getElementById('cbocondition');
  var details='';
  switch (cbocondition.value) {
    case ConditionTypes.API:
      var apidetails = collectwebapidetails();
      var jsonapidetails = JSON.parse(apidetails);
      var apiurl = document.getElementById(""txturl"").value;
      var resultkey = document.getElementById(""txtapiresultkey"").value;
      var resultcondition = document.getElementById(""cboapiresultcondition"").value;
      var resultvalue = document.getElementById(""txtapiresultvalue"").value;
      var resulttype = document.getElementById(""cboapiresulttype"").value;
      if(resulttype == 'STRING'){
        resultcondition = '';
        resultvalue = '';
      }
      details = JSON.stringify({url: apiurl, args: jsonapidetails, resulttype: resulttype, resultkey: resultkey, resultcondition: resultcondition, resultvalue: resultvalue});
      break;
    case ConditionTypes.MSGCONTAINS:
      var type = document.getElementById(""cbomsgcontains"").value;
      var message = document.getElementById('txtmsgcontains').value;
      var starttime = window.external.TimeToUniversalTime(document.getElementById('txtchkmsgstarttime').value);
      var endtime = window.external.TimeToUniversalTime(document.getElementById('txtchkmsgendtime').value);
      var users = MSGCONTAINSUSERINSTANCE.getfollowers();
      details = JSON.stringify({ type: type, message: message, starttime: starttime, endtime: endtime, users: users });
      break;
    case ConditionTypes.OFFLINEUSERS:
      var users = OFFLINEUSERSINSTANCE.getfollowers();
      details = JSON.stringify({ users: users });
      break;
    case ConditionTypes.LEAVEREPORT:
      var startdate = window.external.DateToUniversalDate(document.getElementById('txtleavestartdate').value);
      var enddate = window.external.DateToUniversalDate(document.getElementById('txtleaveenddate').value);
      var reporttype = document.getElementById('cboleavereporttype').value;
      var users = LEAVEREPORTINSTANCE.getfollowers();
      var clientTimeZone = window.external.GetClientTimeZone();
      details = JSON.stringify({ startdate: startdate, enddate: enddate, users: users, timezone: clientTimeZone, reporttype: reporttype });
      break;
  }
  return details;
}
function restdisplayconditionwf() {
  var cbocondition = document.getElementById('cbocondition');
  cbocondition.value = cbocondition.getAttribute('condition');
  onconditionchange(cbocondition);

  switch (cbocondition.value) {
    case ConditionTypes.API:
      var wfconditionname = document.getElementById(""wfconditionname"");
      var webapidisptable = document.getElementById('webapi-disp-table');
      var txtapiresultkey= document.getElementById(""txtapiresultkey"");
      var cboapiresultcondition =  document.getElementById(""cboapiresultcondition"");
      var txtapiresultvalue = document.getElementById(""txtapiresultvalue"");

      txtapiresultkey.value = '';
      cboapiresultcondition.value = '';
      txtapiresultvalue.value = '';
      if (cbocondition.value != '') {
        document.getElementById(""txturl"").value = gettextwf(wfconditionname);
        var wfapiresultkey = document.getElementById(""wfapiresultkey"");
        var cboapiresulttype = document.getElementById(""cboapiresulttype"");
        txtapiresultkey.value = gettextwf(wfapiresultkey);
        cboapiresulttype.value = wfapiresultkey.getAttribute('resulttype');
        if(cboapiresulttype.value == 'JSON'){
          cboapiresultcondition.value = gettextwf(document.getElementById(""wfapiresultcondition""));
          txtapiresultvalue.value = gettextwf(document.getElementById(""wfapiresultvalue""));
        }
        var whdetails = collectwebapidisplaydetails();
        deleteconditionrows();
        window.external.LoadWebApi(whdetails);
        onchangeresulttype();
      }
      break;
    case ConditionTypes.MSGCONTAINS:
      document.getElementById(""cbomsgcontains"").value = document.getElementById(""wfmsgcontainstype"").getAttribute(""containstype"");
      document.getElementById(""txtmsgcontains"").value = gettextwf(document.getElementById(""wfmsgcontains""));
      document.getElementById(""txtchkmsgstarttime"").value = gettextwf(document.getElementById(""spnchkmsgstarttime""));
      document.getElementById(""txtchkmsgendtime"").value = gettextwf(document.getElementById(""spnchkmsgendtime""));
      clearfollowers('-msgcontains');
      window.external.ResetConditionMsgContainsUsersHtml();
      break;
    case ConditionTypes.OFFLINEUSERS:
      clearfollowers('-offlineuser');
      window.external.ResetConditionOfflineUsersHtml();
      break;
    case ConditionTypes.LEAVEREPORT:
      var txtleavestartdate = document.getElementById(""txtleavestartdate"");
      var txtleaveenddate = document.getElementById(""txtleaveenddate"");
      txtleavestartdate.value = gettextwf(document.getElementById(""spnleavestartdate""));
      txtleaveenddate.value = gettextwf(document.getElementById(""spnleaveenddate""));
      if (LEAVESTARTDATEPICKER) LEAVESTARTDATEPICKER.setValue(txtleavestartdate.value);
      if (LEAVEENDDATEPICKER) LEAVEENDDATEPICKER.setValue(txtleaveenddate.value);

      document.getElementById(""cboleavereporttype"").value = document.getElementById(""spnleavereporttype"").getAttribute(""reporttype"");
      clearfollowers('-leavereport');
      window.external.ResetConditionLeaveUsersHtml();
      break;
  }
}
function showwhenscheduleworkflow() {
  document.getElementById('wfwhenlist').style.display = 'none';
  document.getElementById('whenschedulewf').style.display = 'block';
  setwhentype('SCHEDULE');
  var cbocondition = document.getElementById('cbocondition');
  switch (cbocondition.value) {
    case ConditionTypes.MSGCONTAINS:
      var txtstartdatetime = document.getElementById(""txtstartdatetime"");
      if (txtstartdatetime.value == '') {
        txtstartdatetime.value = document.getElementById(""txtchkmsgendtime"").value; //set default time
      }
      break;
  }
}
function cancelwhenscheduleworkflow() {
  if (ISNEW && document.getElementById('actionschedulewf').style.display != 'block') {
    document.getElementById('wfwhenlist').style.display = 'block';
    document.getElementById('whenschedulewf').style.display = 'none';
    updatefinishwf('whenwf', false);
  } else {
    document.getElementById('displaywhenschedulewf').style.display = 'block';
    document.getElementById('editwhenschedulewf').style.display = 'none';
    resetwhenvalues();
    updatefinishwf('whenwf', true);
  }
  hidealertwf('wfwhensalert');
}
function assigndisplaywhenschedulewf() {
  var txtstartdate = document.getElementById(""txtstartdate"");
  txtstartdate.tag = txtstartdate.value;
  var txtstartdatetime = document.getElementById(""txtstartdatetime"");
  txtstartdatetime.tag = txtstartdatetime.value;
  var cborepeat = document.getElementById(""cborepeat"");
  cborepeat.tag = cborepeat.value;
  document.getElementById(""wfdispschedule"").innerHTML = window.external.ConvertSceduleToDisplayFormat(txtstartdate.value, txtstartdatetime.value, cborepeat.value);
}
function showwhenschedulewfonly(){
  document.getElementById('editwhenschedulewf').style.display = 'none';
  document.getElementById('displaywhenschedulewf').style.display = 'block';
}
function showwhenschedulewf() {
  if (checkvalidwhenwf() == false) return false;
  assigndisplaywhenschedulewf();
  showwhenschedulewfonly();
  document.getElementById('actionschedulewf').style.display = 'block';
  updatefinishwf('whenwf', true);
}
function showeditwhenschedulewfonly() {
  document.getElementById('displaywhenschedulewf').style.display = 'none';
  if (window.external.IsIE9Above()=='0') {
    document.getElementById('editwhenschedulewf').style.display = 'block';
  }else{
    document.getElementById('editwhenschedulewf').style.display = 'flex';
  }
}
function showeditwhenschedulewf() {
  showeditwhenschedulewfonly();
  document.getElementById('actionschedulewf').style.display = 'block';
  if(ISNEW==false) showbuttonsrow();
  updatefinishwf('whenwf', false);
}
function showeditactiontaskonly() {
  document.getElementById('editactiontask').style.display = 'block';
  document.getElementById('displayactiontask').style.display = 'none';
  toggleautoclosetime(document.getElementById(""chkautoclosetask""));
}
function showeditactiontask() {
  document.getElementById('actionlist').style.display = 'none';
  showeditactiontaskonly();
  setactiontype('TASK');
  showbuttonsrow();
  showcreatetasklabel();
  document.getElementById('txttaskname').focus();
  updatefinishwf('actionschedulewf', false);
}
function showeditactionmessagesonly() {
  document.getElementById('editactionsendmsg').style.display = 'block';
  document.getElementById('displayactionsendmsg').style.display = 'none';
}
function showeditactionmessages() {
  document.getElementById('actionlist').style.display = 'none';
  showeditactionmessagesonly();
  setactiontype('MESSAGE');
  showbuttonsrow();
  showsendmsglabel();
  document.getElementById('fsearch').focus();
  updatefinishwf('actionschedulewf', false);
}
function hideactionlabels() {
  document.getElementById('wfactionlabel').style.display = 'none';
  document.getElementById('wfsendmsglabel').style.display = 'none';
  document.getElementById('wfcreatetasklabel').style.display = 'none';
}
function showactionlabel() {
  hideactionlabels();
  document.getElementById('wfactionlabel').style.display = 'block';
}
function showsendmsglabel() {
  hideactionlabels();
  document.getElementById('wfsendmsglabel').style.display = 'block';
}
function showcreatetasklabel() {
  hideactionlabels();
  document.getElementById('wfcreatetasklabel').style.display = 'block';
}
function showbuttonsrow() {
  document.getElementById('buttonsrow').style.display = 'block';
}
function hidebuttonsrow() {
  document.getElementById('buttonsrow').style.display = 'none';
}
function showdisplayactionmessages() {
  document.getElementById('actionlist').style.display = 'none';
  document.getElementById('editactionsendmsg').style.display = 'none';
  switch (ACTIONTYPE) {
    case ""TASK"":
      document.getElementById('displayactiontask').style.display = 'block';
      showcreatetasklabel();
      break;
    default:
      document.getElementById('displayactionsendmsg').style.display = 'block';
      showsendmsglabel();
      break;
  }
}
function assigndisplayactionmessagedetails() {
  settextwf(document.getElementById(""wfactionmessage""), document.getElementById(""txtactionmessage"").value);
}
function resetdisplayactionmessagedetails() {
  document.getElementById(""txtactionmessage"").value = gettextwf(document.getElementById(""wfactionmessage""));
}
function assigndisplayactiontaskdetails() {
  settextwf(document.getElementById(""wftaskname""), document.getElementById(""txttaskname"").value);
  var wftaskautoclose =  document.getElementById(""wftaskautoclose"");
  wftaskautoclose.style.display ='none';
  if(document.getElementById(""chkautoclosetask"").checked){
    wftaskautoclose.style.display ='block';
  }
  settextwf(document.getElementById(""spnrepeattime""), document.getElementById(""cboautoclosetime"").value);
  settextwf(document.getElementById(""spnrepeathour""), document.getElementById(""txtautoclosehour"").value);
}
function resetdisplayactiontaskdetails() {
  document.getElementById(""txttaskname"").value = gettextwf(document.getElementById(""wftaskname""));
  var chkautoclosetask = document.getElementById(""chkautoclosetask"");
  chkautoclosetask.checked = false;
  if(document.getElementById(""wftaskautoclose"").style.display =='block'){
    chkautoclosetask.checked = true;
  }
  document.getElementById(""cboautoclosetime"").value = gettextwf(document.getElementById(""spnrepeattime""));
  document.getElementById(""txtautoclosehour"").value = gettextwf(document.getElementById(""spnrepeathour""));
  toggleautoclosetime(chkautoclosetask);
}
function cancelactionmessages() {
  if (ISNEW) {
    document.getElementById('actionlist').style.display = 'block';
    document.getElementById('editactionsendmsg').style.display = 'none';
    document.getElementById('editactiontask').style.display = 'none';
    showactionlabel();
    hidebuttonsrow();
    switch (ACTIONTYPE) {
      case ""TASK"":
        resetdisplayactiontaskdetails();
        clearfollowers('-atask');
        clearfollowers('-ftask');
        break;
      default:
        resetdisplayactionmessagedetails();
        clearfollowers('');
        break;
    }
    updatefinishwf('actionschedulewf', false);
    hidealertwf('wfactionalert');
  } else if (document.getElementById('editactionsendmsg').style.display == 'block') {
    document.getElementById('editactionsendmsg').style.display = 'none';
    document.getElementById('displayactionsendmsg').style.display = 'block';
    resetdisplayactionmessagedetails();
    clearfollowers('');
    window.external.ResetFollowers();
    updatefinishwf('actionschedulewf', true);
    hidealertwf('wfactionalert');
  } else if (document.getElementById('editactiontask').style.display == 'block') {
    document.getElementById('editactiontask').style.display = 'none';
    document.getElementById('displayactiontask').style.display = 'block';
    resetdisplayactiontaskdetails();
    clearfollowers('-atask');
    clearfollowers('-ftask');
    window.external.ResetFollowers();
    var aid = document.getElementById(""wftaskactionassignee"").getAttribute('aid');
    if(aid && aid != ''){
     window.external.GetAssigneeUserHtml(aid);
    }
    updatefinishwf('actionschedulewf', true);
    hidealertwf('wfactionalert');
  } else {
    closeworkflow();
  }
}
function getactionmessage() {
  var cbocondition = document.getElementById('cbocondition');
  var details = '';
  var users = getactionusers();
  switch (ACTIONTYPE) {
    case ""TASK"":
      var taskname = document.getElementById(""txttaskname"").value;
      var assignee = TASKASSIGNEEINSTANCE.getfollowers();
      if(assignee !=''){
        assignee = assignee.split(""||"")[0];
      }
      var isautoclose = document.getElementById(""chkautoclosetask"").checked;
      var autoclosetime = document.getElementById(""cboautoclosetime"").value;
      var autoclosehour = document.getElementById(""txtautoclosehour"").value;
      if(document.getElementById('cbocondition').value ==''){ //None
        isautoclose = false;
      }
      details = JSON.stringify({ taskname: taskname, assignee: assignee, isautoclose: isautoclose, autoclosehour: autoclosehour, autoclosetime: autoclosetime, users: users });
      break;
    default:
      //details = document.getElementById(""txtactionmessage"").value;
      if(document.getElementById('dvactionmessage').style.display == 'none'){
        details = JSON.stringify({ users: users }); //offline users condition selected
      }else{
        var message = document.getElementById(""txtactionmessage"").value;
        details = JSON.stringify({ message: message, users: users });
      }
      break;
  }
  return details;
}
function getactionusers() {
  var users = '';
  switch (ACTIONTYPE) {
    case ""TASK"":
      users = TASKFOLLOWERINSTANCE.getfollowers();
      break;
    default:
      users = SEARCHUSERINSTANCE.getfollowers();
      break;
  }
  return users;
}
function closeworkflow() {
  window.external.CloseWorkflow();
}
function toggleaddload(val) {
  var img = getElementsByClassName(document, 'add-load')[0];
  if (val == 1) {
    img.style.display = 'inline';
  } else {
    img.style.display = 'none';
  }
}
function updatestatus(msg) {
  //var status = document.getElementById('status');
  //status.innerHTML = msg;
  if (msg != '') {
    showalertwf('wfactionalert', msg);
    document.getElementById('btnsaveworkflow').disabled = false;
    toggleaddload(0);
  }
}
function addworkflow(that) {
  if (checkvalidwfdetails() == false) {
    if(document.getElementById('displaywfdetails').style.display != 'none'){
      showeditwfdetailsonly();
    }
    return false;
  }
  if (checkvalidconditionwf() == false) {
    if(document.getElementById('displayconditionwf').style.display != 'none' || document.getElementById('displayconditionapiwf').style.display != 'none' || document.getElementById('displayconditionmcwf').style.display != 'none' || document.getElementById('displayconditionouwf').style.display != 'none' || document.getElementById('displayconditionleavewf').style.display != 'none'){
      showeditconditionwfonly();
    }
    return false;
  }
  if (checkvalidwhenwf() == false) {
    if(document.getElementById('displaywhenschedulewf').style.display != 'none'){
      showeditwhenschedulewfonly();
    }
    return false;
  }
  if (checkvalidactionwf() == false) {
    switch (ACTIONTYPE) {
      case ""TASK"":
        if(document.getElementById('displayactiontask').style.display != 'none'){
          showeditactiontaskonly();
        }
        break;
      default:
        if(document.getElementById('displayactionsendmsg').style.display != 'none'){
          showeditactionmessagesonly();
        }
        break;
    }
    return false;
  }
  that.disabled = true;
  toggleaddload(1);
  //updatestatus('');
  var workflowname = document.getElementById(""txtwfname"").value;
  var description = document.getElementById(""txtwfdescription"").value;
  var conditiontype = document.getElementById(""cbocondition"").value;
  var conditionmessage = getconditionmessage();
  var startdate = document.getElementById(""txtstartdate"").value;
  var starttime = document.getElementById(""txtstartdatetime"").value;
  //var followers = getactionusers(); //SEARCHUSERINSTANCE.getfollowers();
  var actionmsg = getactionmessage(); //document.getElementById(""txtactionmessage"").value;
  var repeat = document.getElementById(""cborepeat"").value;
  window.external.SaveWorkflow(workflowname, description, conditiontype, conditionmessage, WHENTYPE, ACTIONTYPE, startdate, starttime, repeat, actionmsg);
}
function setwhentype(type) {
  WHENTYPE = type;
}
function setactiontype(type) {
  ACTIONTYPE = type;
}
function makeactionmessage(atype, message, users){
  var actionmessage='';
  switch (atype) {
    case ""TASK"":
      var jsondetails = JSON.parse(message);
      jsondetails.users = users;
      actionmessage = JSON.stringify(jsondetails);
    break;
    default:
      actionmessage = JSON.stringify({ message: message, users: users });
      break;
  }
  return actionmessage;
}
function assignworkflowvalues(wfname, description, ctype, conditionmessage, wtype, atype, startdate, starttime, repeat, actionmessage) {
  document.getElementById(""txtwfname"").value = wfname;
  document.getElementById(""txtwfdescription"").value = description;

  WHENTYPE = wtype;
  ACTIONTYPE = atype;

  assignwhenvalues(startdate, starttime, repeat);
  var jsondetails = JSON.parse(actionmessage);
  var followers = window.external.AddActionUsers(jsondetails.users)
  switch (atype) {
    case ""TASK"":
      document.getElementById(""txttaskname"").value = jsondetails.taskname;
      var chkautoclosetask = document.getElementById(""chkautoclosetask"");
      chkautoclosetask.checked = jsondetails.isautoclose;
      document.getElementById(""cboautoclosetime"").value = jsondetails.autoclosetime;
      if(!jsondetails.autoclosehour)  jsondetails.autoclosehour = 1;
      document.getElementById(""txtautoclosehour"").value = jsondetails.autoclosehour;
      var wftaskactionassignee = document.getElementById(""wftaskactionassignee"");
      wftaskactionassignee.innerHTML = window.external.GetAssigneeUserHtml(jsondetails.assignee);
      wftaskactionassignee.setAttribute('aid',jsondetails.assignee);
      document.getElementById(""wftaskactionfollowers"").innerHTML = followers;
      toggleautoclosetime(chkautoclosetask);
      assigndisplayactiontaskdetails();
      var conditionouoption = document.getElementById(""conditionouoption"");
      if(conditionouoption) conditionouoption.disabled = true;
      var conditionleaveopt = document.getElementById(""conditionleaveopt"");
      if(conditionleaveopt) conditionleaveopt.disabled = true;
      break;
    default:
      if(jsondetails.message) document.getElementById(""txtactionmessage"").value = jsondetails.message;
      document.getElementById(""wfactionusers"").innerHTML = followers;
      assigndisplayactionmessagedetails();
      break;
  }
  assigndisplaywfdetails();
  assigndisplaywhenschedulewf();
  assignconditionwf(ctype, conditionmessage);
  displayworkflow();
  updatefinishwf('startworkflow', true);
  updatefinishwf('conditionwf', true);
  updatefinishwf('whenwf', true);
  updatefinishwf('actionschedulewf', true);
}
function assignwhenvalues(startdate, starttime, repeat){
  var txtstartdate = document.getElementById(""txtstartdate"");
  txtstartdate.value = startdate;
  var txtstartdatetime = document.getElementById(""txtstartdatetime"");
  txtstartdatetime.value = starttime;
  if (STARTDATEPICKER) STARTDATEPICKER.setValue(startdate);
  if (STARTTIMETPICKER) STARTTIMETPICKER.setValue(starttime);
  document.getElementById(""cborepeat"").value = repeat;
}
function resetwhenvalues(){
  var startdate = document.getElementById(""txtstartdate"").tag;
  var starttime = document.getElementById(""txtstartdatetime"").tag;
  var repeat = document.getElementById(""cborepeat"").tag;

  assignwhenvalues(startdate, starttime, repeat);
}
function displayworkflow() {
  document.getElementById('startworkflow').style.display = 'block';
  document.getElementById('whenschedulewf').style.display = 'block';
  document.getElementById('actionschedulewf').style.display = 'block';

  showdisplaywfdetailsonly();
  showwhenschedulewfonly();
  showdisplayactionmessages();
}
function focuswfname() {
  document.getElementById('txtwfname').focus();
}
function onkeyupconditionevent(that) {
  var par = document.getElementById('webapi-table');
  var rowscount = par.getElementsByTagName('tbody')[0].rows.length;
  var tr = that.parentNode.parentNode;
  var holidayname = getElementsByClassName(tr, ""webapi-key"")[0];
  if (holidayname.value == '') return;
  if (rowscount == tr.rowIndex) {
    addconditionnewrow();
  }
}
function addconditionrow(td1html, td2html, td3html, td4html) {
  var par = document.getElementById('webapi-table').getElementsByTagName('tbody')[0];
  var row = par.insertRow(par.rows.length);
  row.className = 'table-light';
  var cell1 = row.insertCell(-1);
  cell1.innerHTML = td1html;

  var cell2 = row.insertCell(-1);
  cell2.innerHTML = td2html;

  var cell3 = row.insertCell(-1);
  cell3.innerHTML = td3html;

  var cell4 = row.insertCell(-1);
  cell4.innerHTML = td4html;
  if(row.rowIndex == 1){
    var deleteimg = getElementsByClassName(row, ""delete-row"")[0];
    deleteimg.style.display = 'none';
  }
}
function addconditionnewrow() {
  window.external.AddNewConditionRow();
}
function removeconditionrow(that) {
  var par = document.getElementById('webapi-table');
  var tr = that.parentNode.parentNode;
  par.deleteRow(tr.rowIndex);
}
function deleteconditionrows() {
  var par = document.getElementById('webapi-table').getElementsByTagName('tbody')[0];
  par.innerHTML = '';
}
function onconditionchange(that) {
  var webapiwf = document.getElementById(""editwebapiwf"");
  var msgcontainswf = document.getElementById(""editmsgcontainswf"");
  var offlineuserswf = document.getElementById(""editofflineuserswf"");
  var leavereportwf = document.getElementById(""editleavereportwf"");
  var autoclosetask = document.getElementById(""autoclosetask"");
  var wftaskautoclose = document.getElementById(""wftaskautoclose"");
  var testapiwf = document.getElementById(""testapiwf"");

  webapiwf.style.display = 'none';
  msgcontainswf.style.display = 'none';
  offlineuserswf.style.display = 'none';
  leavereportwf.style.display = 'none';
  autoclosetask.style.display = 'none';
  wftaskautoclose.style.display = 'none';
  testapiwf.style.display = 'none';
  switch (that.value) {
    case ConditionTypes.API:
      webapiwf.style.display = 'block';
      autoclosetask.style.display = 'block';
      if (document.getElementById(""chkautoclosetask"").checked) {
        wftaskautoclose.style.display = 'block';
      }
      testapiwf.style.display = 'block';
      break;
    case ConditionTypes.MSGCONTAINS:
      msgcontainswf.style.display = 'block';
      break;
    case ConditionTypes.OFFLINEUSERS:
      offlineuserswf.style.display = 'block';
      break;
    case ConditionTypes.LEAVEREPORT:
      leavereportwf.style.display = 'block';
      break;
    default:
      break;
  }
  toggleactiontask();
}
function assigndisplaywebapidetails(whdetails) {
  var jsonwhdetails = JSON.parse(whdetails);
  var par = document.getElementById('webapi-disp-table');
  var row;

  par.innerHTML = '';
  for (i = 0; i < jsonwhdetails.length; i++) {
    row = par.insertRow(par.rows.length);
    var cell1 = row.insertCell(-1);
    settextwf(cell1, jsonwhdetails[i].method);

    var cell2 = row.insertCell(-1);
    settextwf(cell2, jsonwhdetails[i].key);

    var cell3 = row.insertCell(-1);
    settextwf(cell3, jsonwhdetails[i].value);
  }
}
function collectwebapidetails() {
  var table = document.getElementById('webapi-table').getElementsByTagName('tbody')[0];
  var row;
  var whdetails = [];
  var method, key, value;

  for (var i = 0; i < table.rows.length; i++) {
    row = table.rows[i];
    method = getElementsByClassName(row, 'webapi-method')[0].value;
    key = getElementsByClassName(row, 'webapi-key')[0].value;
    if (key == '') continue;
    value = getElementsByClassName(row, 'webapi-value')[0].value;
    whdetails.push({ method: method, key: key, value: value });
  }
  return JSON.stringify(whdetails);
}
function collectwebapidisplaydetails() {
  var table = document.getElementById('webapi-disp-table');
  var row;
  var whdetails = [];
  var method, key, value;

  for (var i = 0; i < table.rows.length; i++) {
    row = table.rows[i];
    method = row.cells[0].textContent;
    key = row.cells[1].textContent;
    value = row.cells[2].textContent;
    whdetails.push({ method: method, key: key, value: value });
  }
  return JSON.stringify(whdetails);
}
function toggleautoclosetime(that) {
  document.getElementById('cboautoclosetime').disabled = !that.checked;
  document.getElementById('txtautoclosehour').disabled = !that.checked;
}
function updatefinishwf(parentname, isdone) {
  var par = document.getElementById(parentname);
  par.className = par.className.replace(/wh-finish/, '');
  if (isdone) {
    par.className += ' wh-finish';
  }
}
function testapiwf(that) {
  that.disabled = true;
  document.getElementById(""testapiload"").style.display = 'inline';
  document.getElementById(""wfconditionalert"").style.display = 'none';
  var apidetails = getconditionmessage();
  window.external.TestAPIWorkflow(apidetails);
}
function updatetestapiwfresult(success, message) {
  document.getElementById(""testapilink"").disabled = false;
  document.getElementById(""testapiload"").style.display = 'none';
  
  var wfconditionalert = document.getElementById(""wfconditionalert"");
  wfconditionalert.style.display = 'block';
  wfconditionalert.innerHTML = message;
  wfconditionalert.className = wfconditionalert.className.replace(/alert-danger/g,'').replace(/alert-success/g,'');
  if(success == '1'){
    wfconditionalert.className += ' alert-success';
  }else{
    wfconditionalert.className += ' alert-danger';
  }
}
function hideconditionalertwf() {
  document.getElementById(""wfconditionalert"").style.display = 'none';
}
function onchangeresulttype() {
  var cboapiresulttype = document.getElementById(""cboapiresulttype"");
  var apijsonreultwf = document.getElementById(""apijsonreultwf"");
  switch (cboapiresulttype.value.toUpperCase()) {
    case ""JSON"":
      apijsonreultwf.style.display = 'block';
      break;
    default:
      apijsonreultwf.style.display = 'none';
      break;
  }
}
function showalertwf(alertid, msg) {
  var wfalert = document.getElementById(alertid);
  wfalert.style.display = 'block';
  if (msg != '') wfalert.innerHTML = msg;
}
function hidealertwf(alertid) {
  document.getElementById(alertid).style.display = 'none';
}
function checkvalidwfdetails() {
  var  txtwfname = document.getElementById('txtwfname');
  if (txtwfname.value.trim() == """") {
    showalertwf('wfdetailsalert', '');
    txtwfname.focus();
    return false;
  }
  hidealertwf('wfdetailsalert');
  return true
}
function checkvalidconditionwf() {
  var cbocondition = document.getElementById('cbocondition');
  switch (cbocondition.value) {
    case ConditionTypes.API:
      var txturl = document.getElementById('txturl');
      if (txturl.value.trim() == """") {
        showalertwf('wfconditionalert', changelanguage('URL is required'));
        txturl.focus();
        return false;
      }
      break;
    case ConditionTypes.MSGCONTAINS:
      var txtmsgcontains = document.getElementById('txtmsgcontains');
      var txtchkmsgstarttime = document.getElementById('txtchkmsgstarttime');
      var txtchkmsgendtime = document.getElementById('txtchkmsgendtime');
      var fsearchmsgcontains = document.getElementById('fsearch-msgcontains');
      var users = MSGCONTAINSUSERINSTANCE.getfollowers();
      var isvalid = true;
      var errormsg = '';

      if (txtmsgcontains.value.trim() == """") {
        errormsg = changelanguage('Message');
        isvalid = false;
        txtmsgcontains.focus();
      }

      if (users == """") {
        if (errormsg != '') {
          errormsg += ', ';
        } else {
          fsearchmsgcontains.focus();
        }
        errormsg += changelanguage('Users/Rooms');
        isvalid = false;
      }
      if (txtchkmsgstarttime.value.trim() == """") {
        if (errormsg != '') {
          errormsg += ', ';
        } else {
          txtchkmsgstarttime.focus();
        }
        errormsg += changelanguage('From Time');
        isvalid = false;
      }
      if (txtchkmsgendtime.value.trim() == """") {
        if (errormsg != '') {
          errormsg += ', ';
        } else {
          txtchkmsgendtime.focus();
        }
        errormsg += changelanguage('To Time');
        isvalid = false;
      }
      if (isvalid == false) {
        if (errormsg.indexOf(',') >= 0) {
          errormsg += ' ' + changelanguage('are') + ' ';
        } else {
          errormsg += ' ' + changelanguage('is') + ' ';
        }
        errormsg += changelanguage('required');
        showalertwf('wfconditionalert', errormsg);
        return false;
      }
      errormsg = window.external.IsValidConditionDate(txtchkmsgstarttime.value, txtchkmsgendtime.value);
      if(errormsg != """"){
        showalertwf('wfconditionalert', errormsg);
        return false;
      }
      break;
    case ConditionTypes.OFFLINEUSERS:
      var users = OFFLINEUSERSINSTANCE.getfollowers();
      if (users == """") {
        showalertwf('wfconditionalert', changelanguage('Departments is required'));
        document.getElementById('fsearch-offlineuser').focus();
        return false;
      }
      break;
    case ConditionTypes.LEAVEREPORT:
      var txtleavestartdate = document.getElementById('txtleavestartdate');
      var txtleaveenddate = document.getElementById('txtleaveenddate');
      var fsearchleavereport = document.getElementById('fsearch-leavereport');
      var users = LEAVEREPORTINSTANCE.getfollowers();
      var isvalid = true;
      var errormsg = '';

      if (users == """") {
        errormsg = changelanguage('Departments');
        isvalid = false;
      }
      if (txtleavestartdate.value.trim() == """") {
        if (errormsg != '') {
          errormsg += ', ';
        } else {
          txtleavestartdate.focus();
        }
        errormsg += changelanguage('From Date');
        isvalid = false;
      }
      if (txtleaveenddate.value.trim() == """") {
        if (errormsg != '') {
          errormsg += ', ';
        } else {
          txtleaveenddate.focus();
        }
        errormsg += changelanguage('To Date');
        isvalid = false;
      }
      if (isvalid == false) {
        if (errormsg.indexOf(',') >= 0) {
          errormsg += ' ' + changelanguage('are') + ' ';
        } else {
          errormsg += ' ' + changelanguage('is') + ' ';
        }
        errormsg += changelanguage('required');
        showalertwf('wfconditionalert', errormsg);
        return false;
      }
      errormsg = window.external.IsValidConditionFullDate(txtleavestartdate.value, txtleaveenddate.value);
      if(errormsg != """"){
        showalertwf('wfconditionalert', errormsg);
        return false;
      }
      break;
  }
  hidealertwf('wfconditionalert');
  return true
}
function checkvalidwhenwf() {
  var txtstartdate = document.getElementById('txtstartdate');
  var txtstartdatetime = document.getElementById('txtstartdatetime');
  var isvalid = true;
  var errormsg = '';
  if (txtstartdate.value.trim() == """") {
    errormsg = changelanguage('Date');
    isvalid = false;
    txtstartdate.focus();
  }
  if (txtstartdatetime.value.trim() == """") {
    if (errormsg != '') {
      errormsg += ', ';
    } else {
      txtstartdatetime.focus();
    }
    errormsg += changelanguage('Time');
    isvalid = false;
  }
  if (isvalid == false) {
    if (errormsg.indexOf(',') >= 0) {
      errormsg += ' ' + changelanguage('are') + ' ';
    } else {
      errormsg += ' ' + changelanguage('is') + ' ';
    }
    errormsg += changelanguage('required');
    showalertwf('wfwhensalert', errormsg);
    return false;
  }
  if(document.getElementById('cborepeat').value == ''){ //no repeat
    errormsg = window.external.CheckWhenDate(txtstartdate.value, txtstartdatetime.value);
    if(errormsg != ''){
      showalertwf('wfwhensalert', errormsg);
      return false;
    }
  }
  hidealertwf('wfwhensalert');
  return true
}
function checkvalidactionwf() {
  var isvalid = true;
  var errormsg = '';

  switch (ACTIONTYPE) {
    case ""TASK"":
      var txttaskname = document.getElementById('txttaskname');
      var fsearchtask = document.getElementById('fsearch-atask');
      var assignee = TASKASSIGNEEINSTANCE.getfollowers();

      if (txttaskname.value.trim() == """") {
        errormsg = changelanguage('Task Name');
        isvalid = false;
        txttaskname.focus();
      }
      if (assignee == """") {
        if (errormsg != '') {
          errormsg += ', ';
        } else {
          fsearchtask.focus();
        }
        errormsg += changelanguage('Assignee');
        isvalid = false;
      }
      if(document.getElementById('chkautoclosetask').checked){
        var txtautoclosehour = document.getElementById('txtautoclosehour');
        if (txtautoclosehour.value.trim() == """") {
          if (errormsg != '') {
            errormsg += ', ';
          } else {
            txtautoclosehour.focus();
          }
          errormsg += changelanguage('Repeat Hours');
          isvalid = false;
        }
        if(isvalid){
          var nonNumeric = /[^0-9]/g;
          if (nonNumeric.test(txtautoclosehour.value)) {
              showalertwf('wfactionalert', changelanguage('Please enter numeric values only'));
              txtautoclosehour.value = txtautoclosehour.value.replace(nonNumeric, '');
              txtautoclosehour.focus();
              return false;
          }
        }
      }
      break;
    default:
      var txtactionmessage = document.getElementById('txtactionmessage');
      var dvactionmessage = document.getElementById('dvactionmessage');
      var fsearch = document.getElementById('fsearch');
      var actionsusers = getactionusers();

      if (actionsusers == """") {
        errormsg = changelanguage('User/Room');
        isvalid = false;
        fsearch.focus();
      }
      if (dvactionmessage.style.display != 'none') {
        if (txtactionmessage.value.trim() == """") {
          if (errormsg != '') {
            errormsg += ', ';
          } else {
            txtactionmessage.focus();
          }
          errormsg += changelanguage('Message');
          isvalid = false;
        }
      }
      break;
  }
  if (isvalid == false) {
    if (errormsg.indexOf(',') >= 0) {
      errormsg += ' ' + changelanguage('are') + ' ';
    } else {
      errormsg += ' ' + changelanguage('is') + ' ';
    }
    errormsg += changelanguage('required');
    showalertwf('wfactionalert', errormsg);
    return false;
  }
  hidealertwf('wfactionalert');
  return true
}
function showloading() {
  var main = document.getElementById('main');
  var loading = document.getElementById('loading');

  main.style.display = 'none';
  loading.style.display = 'block';
}
function hideloading() {
  var main = document.getElementById('main');
  var loading = document.getElementById('loading');

  main.style.display = 'block';
  loading.style.display = 'none';
}
function toggleactiontask() {
  var cbocondition = document.getElementById('cbocondition');
  var liactiontask = document.getElementById('liactiontask');
  var dvactionmessage = document.getElementById('dvactionmessage');
  var wfactionmessage = document.getElementById('wfactionmessage');

  switch (cbocondition.value) {
    case ConditionTypes.OFFLINEUSERS:
    case ConditionTypes.LEAVEREPORT:
      liactiontask.style.display = 'none';
      dvactionmessage.style.display = 'none';
      wfactionmessage.style.display = 'none';
      break;
    default:
      liactiontask.style.display = 'block';
      dvactionmessage.style.display = 'block';
      wfactionmessage.style.display = 'block';
      break;
  }
}
function changebuttonstheme(oldclassname, newclassname) {
  var buttons = document.getElementsByTagName('button');
  for (var i = 0; i < buttons.length; i++) {
    if (buttons[i].className.indexOf(oldclassname) > -1) {
      buttons[i].className = buttons[i].className.replace(oldclassname, newclassname);
    }
  }
}
"))
    ' Value returns the element's text content, which is the script itself without the CDATA
    ' markers, so the caller gets plain JavaScript ready to put into the page.
    Return xstring.Value
  End Function
End Class
