''' <summary>
''' Holds the JavaScript for the bubble chat view as a single shared string source.
''' </summary>
Public Class BubbleChatViewJS

    ''' <summary>
    ''' Returns the complete script text to inject into the chat view. It reads no state and has no
    ''' side effects.
    ''' </summary>
    Public Shared Function GetMainJS() As String
        ' The XElement serves only as a text accumulator. Its Value joins the text of every node
        ' added below in order, plain text and CDATA alike, and returns it unescaped. Quotes,
        ' angle brackets and ampersands in the script therefore need no XML escaping. Only the
        ' doubled quotes required by the VB string literal appear in the output as single quotes.
        Dim root As XElement = <string></string>
        ' DEFAULT_SCROLL_TOP_SIZE is assigned without var, so it becomes a page global when the
        ' script runs. Element ids follow fixed prefixes: "c_" plus the message id for the
        ' message, "r_" for its reply copy, "au_" for the user pop-up and "cb_" plus the chat key
        ' for the panel. Functions that strip these prefixes with replace remove only the first
        ' match. When the target message is not in the page and focus is requested,
        ' scrolltoelement passes the times count plus one to the host. The host can use that count
        ' to stop retrying. The script calls helpers it does not define itself, such as
        ' getElementsByClassName, closest, disable_scroll, instantenablescroll and msieversion.
        ' The page must already provide them.
        root.Add("
                  DEFAULT_SCROLL_TOP_SIZE = 9;
                  DEFAULT_ACK_USER_TOP = 15;
function scrolltoelement(id, key, times, rid, childdate, nofocus, nobgcolor) {
  var ele = document.getElementById(id);
  var msgdate='';

  if (rid !== undefined) {
    if(rid != ''){
      var childele = document.getElementById('c_' + rid);
      if(childele){
        msgdate = childele.getAttribute('tm');
      }
    }
  }
  if(!nofocus) nofocus=0;
  if(!nobgcolor) nobgcolor=0;
  if (ele) {
    selctioncss = ' message-selector';
    if (nobgcolor == 1) selctioncss = '';
    ele.className = ele.className + selctioncss;
    if (disable_scroll) {
      disable_scroll();
    };
    if (nobgcolor == 0){
      setTimeout(function(){
        var acolor = ['#ffffab', '#ffffcf', '#ffffde', '#fffff1', ''];
        accordionbgcolor(ele.id, acolor, 0);
      }, 2000);
    }
    setTimeout(function () {
      checkreplyarrowimg();
    }, 1000);
    if(nofocus==0){
      setTimeout(function(){
          ele.scrollIntoView();
      }, 200);
    }
  } else if(nofocus==0) {
    var dt =getrepymessagetime(rid);
    if(!dt){
      if(childdate){
        dt = childdate;
      }
    }
    window.external.FocusToMessage(id, key, parseInt(times) + 1, rid, dt);
    //return;
  }
  if (rid !== undefined) {
    if (rid != '') {
      window.external.ShowReplyArrow(rid, key, msgdate);
    }
  }
}
function getrepymessagetime(rid) {
  var par = document.getElementById('c_' + rid);
  if (par) {
    var replycontainer = getElementsByClassName(par, ""reply_container"")[0];
    if(replycontainer){
      var span = getElementsByClassName(replycontainer, ""msg_time"")[0];
      if (span) {
        return span.getAttribute('dt');
      }
    }
  }
}
function scrolltoreplyprivateelement(id, key, times,chatkey){
  var rid = id.replace('c_','r_');
  var replymsg = document.getElementById(rid);
  var span = getElementsByClassName(replymsg, ""msg_time"")[0];
  var replydt=''; 
  if (span) {
    replydt = span.getAttribute('dt');
  }
  window.external.OpenReplyPrivateChatWindow(id, key, parseInt(times)+1, chatkey, replydt);
}
    ")
        ' Second script block, appended after the first. accordionbgcolor runs one step every 50
        ' ms and adds message-selector plus the step index as a class. With the five-entry list
        ' from scrolltoelement, the fifth step removes every class containing message-selector,
        ' including scrolltoelement's own, and re-enables scrolling. A white inline background
        ' ends the steps early. showackusers shows the pop-up briefly to measure it. It then
        ' clamps its top to the visible scroll area and picks a side by comparing message plus
        ' pop-up width with the panel width. The vote handlers take the chat key and message id
        ' from the cb_ and c_ ids.
        root.Add(New XCData("
                  function accordionbgcolor(id, acolor, indx){
                    setTimeout(function(){ 
                      var ele = document.getElementById(id);                      
                      if (ele.style.backgroundColor == ""white"") {
                          instantenablescroll();
                          return;
                      }
                      //ele.style.backgroundColor=acolor[indx];
                      ele.className = ele.className + ' message-selector' + indx;
                      indx+=1;
                      if (indx <acolor.length){
                        accordionbgcolor(id, acolor, indx);
                      }else{
                        var cnames = ele.className.split("" "");
                        var newcname = '';
                        for (i = 0; i < cnames.length; i++) {
                          if (cnames[i].indexOf(""message-selector"") == -1) {
                            newcname +=  ' ' + cnames[i];
                          }
                        }
                        ele.className = newcname;
                        instantenablescroll(); 
                      }
                    }, 50);
                  }
     function showackusers(chatkey, mid, adjusttop) {
      var pop = document.getElementById('au_' + mid);
      if (!pop) return;
      var acklist = getElementsByClassName(pop, 'ack-list')[0];
      if (!acklist) return;
      var lielements = acklist.getElementsByTagName(""li"");
      if (lielements.length == 0) return;
      var popover = getElementsByClassName(pop, 'popover-content')[0];
      var poffsettop = pop.parentElement.offsetTop;

      if (mid == 'seen-users-list' || mid == 'react-emoji') {
        //poffsettop = pop.parentElement.parentElement.offsetTop;
        poffsettop =  pop.parentElement.parentElement.offsetTop + pop.parentElement.offsetTop;
      }
      if (pop.offsetHeight > 200) {
        if (popover) {
          popover.style.height = '200px';
          if (popover.scrollHeight > popover.clientHeight) {
            popover.style.paddingRight = '20px';
          }
        }
      }
      var top;
      var scrollTop = (document.documentElement && document.documentElement.scrollTop) || document.body.scrollTop;
      var scrollHeight = (document.documentElement && document.documentElement.scrollHeight) || document.body.scrollHeight;
      var offsetWidth = (document.documentElement && document.documentElement.offsetWidth) || document.body.offsetWidth;
      var chatpanel = document.getElementById(""cb_""+ chatkey); //web tab
      if (chatpanel) {
        scrollTop = chatpanel.scrollTop;
        scrollHeight = chatpanel.scrollHeight;
        offsetWidth = chatpanel.offsetWidth;
      }
      pop.style.display = 'block';
      var popwidth = pop.offsetWidth;
      var popheight = pop.offsetHeight;
      top = -1 * (popheight / 2 - adjusttop); //old code end here
      pop.style.display = 'none';
      var arrowtop = ""50%"";
      var poparrow = getElementsByClassName(pop, 'arrow')[0];
      if (top < scrollTop - poffsettop) {
        top = scrollTop - poffsettop;
        arrowtop = -1 * (scrollTop - poffsettop - pop.parentElement.offsetHeight + 6);
        if(poparrow) {
          if (poparrow.className.indexOf('unset') == -1) {
            poparrow.style.top = arrowtop;
          }
        }
      } else {
        if ((poffsettop + popheight) > scrollHeight) {
          if (scrollHeight > poffsettop) {
            top = (scrollHeight - poffsettop - popheight);
            if (msieversion() == 7) {
              top = top - 10;
            }
          } else {
            top = -1 * (popheight - 25);
          }
          arrowtop = scrollHeight - poffsettop - pop.parentElement.offsetHeight - 5;
          if(poparrow){
            if (poparrow.className.indexOf('unset') == -1) {
              poparrow.style.top = 'auto';
              poparrow.style.bottom = arrowtop - DEFAULT_ACK_USER_TOP;
            }
          }
        } else {
          if(poparrow) {
            if (poparrow.className.indexOf('unset') == -1) {
              poparrow.style.top = arrowtop;
            }
          }
        }
      }
      if (window.getComputedStyle) {
        var msgdv = document.getElementById('c_' + mid);
        var popparentfloat = window.getComputedStyle(pop.parentNode).cssFloat;
        var parentclassname = pop.parentNode.className;
        var adright = 0;
        var adleft = 0;
        var dvstyle;
        var totwidth;
        if (mid == 'seen-users-list') {
          msgdv = pop.parentElement;
          pop.parentElement.className = pop.parentElement.className + ' right';
          popparentfloat = window.getComputedStyle(pop.parentElement.parentElement).cssFloat;
          parentclassname = 'right';
          adright = 15;
          adleft = 7;
        }else if (mid == 'react-emoji') {
          msgdv = pop.parentElement.parentElement;
          popparentfloat = window.getComputedStyle(pop.parentElement.parentElement).cssFloat;
          dvstyle = msgdv.currentStyle || window.getComputedStyle(msgdv);
          totwidth = msgdv.offsetWidth + popwidth + 15 + parseInt(dvstyle.marginRight.replace('px', '')) + parseInt(dvstyle.marginLeft.replace('px', ''));
          var issender = false;
          if (popparentfloat.indexOf('right') > -1) { //sender message
            issender = true ;
          }
          if ((totwidth < offsetWidth && issender == true) || (totwidth > offsetWidth && issender == false)) {
            pop.style.left = (-1 * (popwidth - 48)) + 'px';
            poparrow.style.right = '14px';
            poparrow.style.left = 'auto';
          } else {
            pop.style.left = '3px';
            poparrow.style.left = '18px';
            poparrow.style.right = 'auto';
          }
          msgdv = null;
        }

        if(msgdv){
          dvstyle = msgdv.currentStyle || window.getComputedStyle(msgdv);
          totwidth = msgdv.offsetWidth + popwidth + 40 + parseInt(dvstyle.marginRight.replace('px', '')) + parseInt(dvstyle.marginLeft.replace('px', ''));
          //var ackdv = document.getElementById('a_' + mid);
          //var totwidth = ackdv.offsetWidth + ackdv.offsetLeft + popwidth + 23;
          if (totwidth > offsetWidth) {
            if (parentclassname.indexOf('right') > -1) { //sender message
              if (popparentfloat == 'right') { // width < 1000
                pop.className = ""popover right"";
                pop.style.left = 'auto';
                pop.style.right = (-1 * (popwidth + 30)) + 'px';
              } else {
                pop.className = ""popover left"";
                pop.style.right = 'auto';
                pop.style.left = (-1 * (popwidth + 20)) + 'px';
              }
            } else {    //receiver message
              pop.className = ""popover left"";
              pop.style.left = (-1 * (popwidth + 20)) + 'px';
            }
          } else {
            if (parentclassname.indexOf('right') > -1) {
              if (popparentfloat == 'right') { // width < 1000
                pop.className = ""popover left"";
                pop.style.left = 'auto';
                pop.style.right = (7 + adright) +  'px';
              } else {
                pop.className = ""popover right"";
                pop.style.left = (0 + adleft) + 'px';
                pop.style.right = 'auto';
              }
            } else {
              pop.className = ""popover right"";
              pop.style.left = '0px';
            }
          }
        }else{
          top=adjusttop;
        }
      }
      pop.style.top = top;
      pop.style.display = 'block';
    }
function sendreactmessage(that) {
  var img = getElementsByClassName(that, 'icon-emoji')[0];
  var ckey='';
  var mid='';
  var rmsg = closest(that, 'react-message', 'chat-pane');
  var par = closest(rmsg.parentElement, 'message ', 'chat-pane');
  if(!par){
    par = closest(rmsg.parentElement, 'notify-context', 'chat-pane');
  }
  var root = closest(par, 'panel-body', 'chat-pane');
  if(root){
    ckey = root.id.replace(""cb_"", """");
  }
  mid = par.id.replace('c_', '');
  window.external.SendReactMessage(ckey, mid, img.getAttribute('code'), par.getAttribute('tm'), par.getAttribute('otr'));
  // Collapse the inline bar back to the smile after reacting.
  if (typeof collapsereactbar === 'function') collapsereactbar(rmsg);
}
function openmorereactmessage(that) {
  var ckey='';
  var mid='';
  var rbar = closest(that, 'react-message', 'chat-pane');
  var par = closest(rbar.parentElement, 'message ', 'chat-pane');
  var root = closest(par, 'panel-body', 'chat-pane');
  if(root){
    ckey = root.id.replace(""cb_"", """");
  }
  mid = par.id.replace('c_', '');
  // Position the picker right next to the message, its top aligned with the message TOP. Coords must be
  // relative to the web control's client origin (document 0,0) because the .NET side adds
  // webChat.PointToScreen(0,0). So walk the offsetParent chain ALL THE WAY to the top (do NOT stop at
  // panel-body) — stopping at panel-body dropped its own offset within the document and put the picker a
  // bit below the message top. Subtract the scroll container's scrollTop for the visible position.
  var eX = 0, eY = 0;
  var node = par;
  while (node) {
    eX += node.offsetLeft || 0;
    eY += node.offsetTop || 0;
    node = node.offsetParent;
  }
  // Which side to open on. Receiver: right of the message. Sender (my-message): depends on view width —
  // narrow/docked (<1000) the bubble floats RIGHT, so open LEFT (_isMyMsg=1, .NET shifts left by picker
  // width); full view (>1000) the bubble floats LEFT with open space to its right, so open RIGHT like a
  // receiver. Detect via the message's computed float (right = narrow, left = full).
  var ismymsg = (par.className.indexOf('my-message') > -1) ? 1 : 0;
  if (ismymsg) {
    var parstyle = par.currentStyle || window.getComputedStyle(par);
    var parfloat = parstyle ? (parstyle.cssFloat || parstyle.styleFloat || '') : '';
    if (parfloat.indexOf('right') < 0) {
      // Full view (>1000): treat like a right-side opening — anchor at the message's RIGHT edge.
      ismymsg = 0;
    }
  }
  if (!ismymsg) eX += par.offsetWidth || 0;
  // Subtract scroll offset so the coords are viewport-relative within the chat panel.
  if (root) { eX -= root.scrollLeft || 0; eY -= root.scrollTop || 0; }
  window.external.OpenMoreReactEmoji(ckey, mid, par.getAttribute('tm'), eX, eY, ismymsg);
  // Hide the smile + react bar now that the full picker is opening.
  if (typeof collapsereactbar === 'function') collapsereactbar(rbar);
}
function sendpollvote(that, msg) {
  var ckey = '';
  var mid = '';
  var par = closest(that, 'message ', 'chat-pane');
  var root = closest(par, 'panel-body', 'chat-pane');
  if (root) {
    ckey = root.id.replace(""cb_"", """");
  }
  mid = par.id.replace('c_', '');
  window.external.SendVoteMessage(ckey, mid, msg, par.getAttribute('tm'));
}
function viewvotes(that) {
  var ckey = '';
  var mid = '';
  var par = closest(that, 'message ', 'chat-pane');
  var root = closest(par, 'panel-body', 'chat-pane');
  if (root) {
    ckey = root.id.replace(""cb_"", """");
  }
  mid = par.id.replace('c_', '');
  window.external.ViewVotes(ckey, mid, par.getAttribute('tm'));
}
    "))


        ' The script is rebuilt on every call. The result is the first block followed directly by
        ' the second.
        Return root.Value
    End Function

End Class
