' Builds the CSS and JavaScript text for a workflow list page and a workflow add page, returning
' each as one plain string. GetCommonCSS puts a select-arrow image into fixed CSS, and GetListJS
' and GetAddJS join shared script blocks with page-specific ones. The scripts call the host
' through window.external (ChangeWorkflowTab, SearchWorkflow, SearchFollowerUser and others). The
' host calls page functions such as addworkflowrow or addfollowersearchusertolist by name, so
' their names and argument order are a contract with host code. Each script block sits in an
' XCData node and is read back through Value, so it comes out as raw text with nothing escaped.
Partial Public Class HtmlHelper
    ''' <summary>
    ''' The result hides the IE clear icon in text inputs and IE's own select arrow. In their place
    ''' it draws a 10px by 10px background image placed 10px from the right edge. The 30px right
    ''' padding on select.form-control keeps option text from running under that image.
    ''' </summary>
    Public Shared Function GetCommonCSS() As String
        'Select Background Image
        Dim stemplate As String = EmbedImageToSourcePath(GetResourceImage("select_arrow_b", "select_arrow_g"), GetTemplateValue("select_arrow_b.png", "select_arrow_g.png"), True)
        ' The XElement only gathers text here. Value joins its text nodes back into one string, so
        ' the element name never appears in the output.
        Dim xcss As New XElement(XName.Get("css", ""))

        ' In a VB literal a doubled quote stands for one quote, so this part ends with url(" and
        ' the image string is added right after it.
        xcss.Add("
::-ms-clear { display: none; } /* hide clear icon in input text*/
body.dark-theme select.form-control:focus::-ms-value{background-color:#333333;color:#D4D4D4;}
select::-ms-expand{
display: none;
}  
select {
background-image:url(""")
        xcss.Add(stemplate)
        ' Closes the url(" opened above. The image value therefore must not hold a double quote,
        ' or the CSS rule breaks early.
        xcss.Add(""") !important;
background-repeat:no-repeat !important;
background-position: right 10px center !important;
background-size:10px 10px;
}  
select.form-control {
appearance: none !important;
padding-right:30px;
}
")
        Return xcss.Value
    End Function

    ''' <summary>
    ''' The list page script relies on changelanguage and getElementsByClassName, which are defined
    ''' in the common block, so all three blocks must be in the returned text.
    ''' </summary>
    Public Shared Function GetListJS() As String
        Dim romeJs As String = GetRomeJS() 'Polyfill
        Dim commonjs As String = GetCommonJs()
        Dim strmain As String = GetListMainJS()
        ' vbCrLf between blocks keeps the last line of one block from running into the first line
        ' of the next.
        Return romeJs & vbCrLf &
            commonjs & vbCrLf &
            strmain
    End Function
    Private Shared Function GetListMainJS() As String
        Dim xjscript As New XElement(XName.Get("string", ""))
        ' changewftab with 'A' marks the all-workflows tab and sends the chosen department; any
        ' other type marks the my-workflows tab and sends an empty department. addworkflowrow
        ' updates or inserts a row keyed by 'tr' + id. A found row only gets cells 2 to 5
        ' replaced, so td1html, td6html and td7html take effect only on insert. A new row goes
        ' last unless inserttop parses to 1. getworkflowrowdetails returns the first cell's HTML,
        ' '||', then the Active checkbox state, for example 'name||true', or '' when the row is
        ' not found.
        xjscript.Add(New XCData("
function addbodyclassname(oldclassname, newclassname) {
  var regex = new RegExp(oldclassname, 'ig');
  document.body.className = document.body.className.replace(regex, '');
  if (newclassname != '') {
    document.body.className += ' ' + newclassname;
  }
}
function changewftab(type) {
  var lnkmywf = document.getElementById('lnkmywf');
  var lnkallwf = document.getElementById('lnkallwf');
  var wftable = document.getElementById('workflow-table');
  var department = '';

  lnkmywf.className = lnkmywf.className.replace(/active/g, '');
  lnkallwf.className = lnkallwf.className.replace(/active/g, '');
  wftable.className = wftable.className.replace(/all/g, '');

  switch (type) {
    case 'A':
      lnkallwf.className += ' active';
      wftable.className += ' all';
      addbodyclassname('all', 'all');
      department = document.getElementById('cbodepartments').value;
      break;
    default:
      lnkmywf.className += ' active';
      addbodyclassname('all', '');
      break;
  }
  var svalue = document.getElementById('txtsearch').value;
  window.external.ChangeWorkflowTab(type, svalue, department);
}
function addworkflow(id, uname) {
  window.external.AddWorkflow(id, uname);
}
function getworkflowrowdetails(wfid) {
  var row = document.getElementById('tr' + wfid);
  var details = '';
  if (row) {
    details += row.cells[0].innerHTML;
    var cell6 = row.cells[5];
    var checkbox = cell6.querySelector('input[type=""checkbox""]');
    details += '||' + checkbox.checked;
  }
  return details;
}
function addworkflowrow(wfid, td1html, td2html, td3html, td4html, td5html, td6html, td7html, inserttop) {
  var par = document.getElementById('workflow-table').getElementsByTagName('tbody')[0];
  var row = document.getElementById('tr' + wfid);
  var cell1, cell2, cell3, cell4, cell5;
  var insertpos=par.rows.length;
  
  if (row) {
    cell2 = row.cells[1]; //Workflow name
    cell3 = row.cells[2]; //Condition
    cell4 = row.cells[3]; //When
    cell5 = row.cells[4]; //Action
  } else {
    if(parseInt(inserttop)==1){insertpos=0};
    row = par.insertRow(insertpos); //insert at last
    //var row = par.insertRow(0); //insert at first
    row.id = 'tr' + wfid;

    cell1 = row.insertCell(-1); //Username
    cell1.innerHTML = td1html;
    cell1.className = 'td-user';

    cell2 = row.insertCell(-1); //Workflow name
    cell3 = row.insertCell(-1); //Condition
    cell4 = row.insertCell(-1); //When
    cell5 = row.insertCell(-1); //Action

    var cell6 = row.insertCell(-1); //Active
    cell6.innerHTML = td6html;
    cell6.className = 'td-wfactive';

    var cell7 = row.insertCell(-1); //Edit,Delete
    cell7.innerHTML = td7html;
    cell7.className = 'text-right';
  }
  cell2.innerHTML = td2html;
  cell3.innerHTML = td3html;
  cell4.innerHTML = td4html;
  cell5.innerHTML = td5html;
}
function deleteallrows() {
  var par = document.getElementById('workflow-table').getElementsByTagName('tbody')[0];
  par.innerHTML = '';
}
function deleterow(wfid) {
  var row = document.getElementById(""tr"" + wfid);
  if(row){
    row.parentNode.removeChild(row);
  }
}
function deleteworkflows(wfids) {
  var awfids = wfids.split(',');
  for (var i = 0; i < awfids.length; i++) {
    deleterow(awfids[i]);
  }
}
function deleteworkflow(id) {
  if (confirm(changelanguage(""Are you sure to remove this Workflow?"")) == true) {
    window.external.DeleteWorkflow(id);
  }
}
function activeworkflow(that, id, uname) {
  window.external.ActiveWorkflow(id, that.checked, uname);
}
function showprevmsgloaderinfo() {
  var par = document.getElementById('previous_message');
  if (!par) return;
  getElementsByClassName(par, 'load')[0].style.display = 'none';
  getElementsByClassName(par, 'info')[0].style.display = 'inline';
}
function showprevmsgloaderimg() {
  var par = document.getElementById('previous_message');
  if (!par) return;
  getElementsByClassName(par, 'load')[0].style.display = 'inline';
  getElementsByClassName(par, 'info')[0].style.display = 'none';
}
function hideprevmsgloader() {
  var par = document.getElementById('previous_message');
  if (!par) return;
  getElementsByClassName(par, 'load')[0].style.display = 'none';
  getElementsByClassName(par, 'info')[0].style.display = 'none';
}
function onsearchkeyup(that, e) {
  switch (e.keyCode) {
    case 13: //enter
      searchworkflow();
      break;
  }
}
function searchworkflow() {
  var svalue = document.getElementById('txtsearch').value;
  var department = document.getElementById('cbodepartments').value;
  window.external.SearchWorkflow(svalue, department);
}
function setscrolllistener(theme) {
  //var par = getElementsByClassName(document, 'wf-list')[0];
  //par.onscroll = onscrollwindow;
  setcustomscrollbar(theme);
}
/*var SCROLLED = false;
function onscrollwindow(event) {
  var that = event.target;
  if ((that.scrollHeight - that.scrollTop) <= (that.clientHeight)) {
    if (SCROLLED == false) {
      SCROLLED = true;
      var pmsg = document.getElementById('previous_message');
      var span = getElementsByClassName(pmsg, 'info')[0];
      if (span && span.style.display != 'none') {
        span.click();
      }
    }
  } else {
    SCROLLED = false;
  }
}*/
function showmodalpopup(id) {
  document.getElementById('modalmsg').innerHTML = document.getElementById('alert' + id).innerHTML;
  document.getElementById('wfmodal').style.display = 'block';
  document.getElementById('wfmodalbackdrop').style.display = 'block';
}
function hidemodalpopup() {
  document.getElementById('wfmodal').style.display = 'none';
  document.getElementById('wfmodalbackdrop').style.display = 'none';
}
function updatesyncstatus(status) {
  var syncstatus = document.getElementById('sync-status');
  syncstatus.innerHTML = status;
  if (status == '') {
    syncstatus.style.display = 'none';
  } else {
    syncstatus.style.display = 'block';
  }
}
function changecustomscrollbartheme(theme) {
  $("".wf-list"").mCustomScrollbar(""destroy""); // Destroy the current instance
  setcustomscrollbar(theme);
}
function setcustomscrollbar(theme) {
  $("".wf-list"").mCustomScrollbar({
    theme: theme,
    scrollInertia: 300,
    autoExpandScrollbar: false,
    live: ""one"",
    callbacks: {
        onScroll: function() {
            var scrollTop = this.mcs.top;
            var maxScrollTop = this.mcs.content.height() - $(this).height();

            if (Math.abs(scrollTop) >= maxScrollTop) {
              // Scroll has reached the bottom
              var pmsg = document.getElementById('previous_message');
              var span = getElementsByClassName(pmsg, 'info')[0];
              if (span && span.style.display != 'none') {
                span.click();
              }
            }
        }
    }
  });
}
"))
        Return xjscript.Value
    End Function


    ''' <summary>
    ''' Same layering as GetListJS, with the user picker script added last for the pickers on the
    ''' add page.
    ''' </summary>
    Public Shared Function GetAddJS() As String
        Dim romeJs As String = GetRomeJS() 'Polyfill
        Dim commonjs As String = GetCommonJs()
        Dim strmain As String = GetAddMainJS()
        Dim strsearch As String = GetSearchUserJS()
        Return romeJs & vbCrLf &
            commonjs & vbCrLf &
            strmain & vbCrLf &
            strsearch
    End Function

    ''' <summary>The rome date and time picker (it carries its own moment.js), shipped in Scripts.</summary>
    Private Shared Function GetRomeJS() As String
        Return ReadScript("rome.min.js")
    End Function

    ''' <summary>
    ''' Helpers both pages call: text through the host's language table, class lookup for IE
    ''' versions without getElementsByClassName, the body classes the host sets (theme,
    ''' manager, ie9), and an icon's hover image (mouseinimg / mouseoutimg, files in the icon's folder).
    ''' </summary>
    Private Shared Function GetCommonJs() As String
        Dim xjscript As New XElement(XName.Get("string", ""))
        ' changelanguage falls back to the given text when the host call throws, so pages still
        ' show wording without a host. The fallback class lookup matches the whole word only: with
        ' class 'a info', 'info' matches but 'inf' does not. changeimgonmouseover keeps the folder
        ' part of the current src, up to the last '/', and swaps only the file name.
        xjscript.Add(New XCData("
function changelanguage(text) {
  try {
    return window.external.ChangeLanguage(text);
  } catch (e) {
    return text;
  }
}
function getElementsByClassName(node, classname) {
  if (node.getElementsByClassName) return node.getElementsByClassName(classname);
  var result = [];
  var re = new RegExp('(^| )' + classname + '( |$)');
  var els = node.getElementsByTagName('*');
  for (var i = 0; i < els.length; i++) {
    if (re.test(els[i].className)) result.push(els[i]);
  }
  return result;
}
function setbodyclassname(classname) {
  document.body.className = classname;
}
function changeimgonmouseover(that) {
  var folder = that.src.substring(0, that.src.lastIndexOf('/') + 1);
  that.src = folder + that.getAttribute(window.event.type == 'mouseover' ? 'mouseinimg' : 'mouseoutimg');
}
"))
        Return xjscript.Value
    End Function

    ''' <summary>
    ''' The user / room / department pickers (OMUSERSEARCH). Typing asks the host
    ''' (SearchFollowerUser), which fills the suggestion list through addfollowersearchusertolist;
    ''' a pick adds a chip before the input. getfollowers gives the chips as "id||type" joined by
    ''' commas ("12||", "General||C", "Sales||D"), the form the host reads back.
    ''' </summary>
    Private Shared Function GetSearchUserJS() As String
        Dim xjscript As New XElement(XName.Get("string", ""))
        ' Instances are stored by suffix, and every element id is a base name plus that suffix, so
        ' several pickers can share one page. Each keystroke sends the host the text, the chips
        ' already picked, the suffix and the filter type. Names go in as text nodes, so markup in
        ' a name is shown rather than parsed. With issingleuser set to exactly true, a new pick
        ' first removes the existing chips. A chip is inserted before the search input's parent,
        ' so chips come before the input. clearfollowers walks backwards because a native
        ' getElementsByClassName result is live and shrinks as items are removed.
        xjscript.Add(New XCData("
var OMUSERSEARCHINSTANCES = {};
function OMUSERSEARCH(options) {
  var self = this;
  self.input = options.input;
  self.suffix = options.suffix;
  self.filtertype = options.filtertype;
  self.issingleuser = options.issingleuser === true;
  OMUSERSEARCHINSTANCES[self.suffix] = self;
  self.getfollowers = function () {
    var items = getElementsByClassName(document.getElementById('ui-users' + self.suffix), 'follower');
    var ids = [];
    for (var i = 0; i < items.length; i++) {
      ids.push(items[i].getAttribute('uid') + '||' + items[i].getAttribute('utype'));
    }
    return ids.join(',');
  };
  self.input.onkeyup = function () {
    window.external.SearchFollowerUser(self.input.value, self.getfollowers(), self.suffix, self.filtertype);
  };
}
function clearfolloweruserlist(suffix) {
  var list = document.getElementById('follower-search-list' + suffix);
  list.innerHTML = '';
  list.style.display = 'none';
}
function addfollowersearchusertolist(name, id, img, type, suffix) {
  var list = document.getElementById('follower-search-list' + suffix);
  var div = document.createElement('div');
  div.className = 'user-list';
  div.innerHTML = ""<img class='circle-photo' src='"" + img + ""' /><span class='user-name'></span>"";
  div.getElementsByTagName('span')[0].appendChild(document.createTextNode(name));
  div.onclick = function () {
    addfollowertolist(name, id, img, type, suffix);
    var search = OMUSERSEARCHINSTANCES[suffix];
    search.input.value = '';
    clearfolloweruserlist(suffix);
    search.input.focus();
  };
  list.appendChild(div);
  list.style.display = 'block';
}
function addfollowertolist(name, id, img, type, suffix) {
  var search = OMUSERSEARCHINSTANCES[suffix];
  if (search && search.issingleuser) clearfollowers(suffix);
  var ul = document.getElementById('ui-users' + suffix);
  var li = document.createElement('li');
  li.className = 'follower';
  li.setAttribute('uid', id);
  li.setAttribute('utype', type);
  li.innerHTML = ""<img class='circle-photo' src='"" + img + ""' /><span class='user-name'></span><span class='close-followers'>&times;</span>"";
  li.getElementsByTagName('span')[0].appendChild(document.createTextNode(name));
  li.getElementsByTagName('span')[1].onclick = function () { ul.removeChild(li); };
  ul.insertBefore(li, document.getElementById('fsearch' + suffix).parentNode);
}
function clearfollowers(suffix) {
  var ul = document.getElementById('ui-users' + suffix);
  var items = getElementsByClassName(ul, 'follower');
  for (var i = items.length - 1; i >= 0; i--) {
    ul.removeChild(items[i]);
  }
}
"))
        ' Value yields the CDATA content unescaped, so quotes and angle brackets in the script
        ' reach the page as written.
        Return xjscript.Value
    End Function

End Class
