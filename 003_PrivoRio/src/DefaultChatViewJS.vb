''' <summary>
''' Produces the JavaScript that a chat view loads into its hosted browser page, as one string built
''' from two XML literals. The script highlights and scrolls to a message, then fades the highlight
''' out. It also positions the popover listing acknowledging users, and sends reactions, poll votes
''' and vote-view requests. For host work it calls window.external, passing the chat key (the
''' enclosing panel-body id without 'cb_') and the message id (the message element id without 'c_').
''' The only server-side input is the dark-theme flag, which is fixed into the highlight colours
''' when the string is built; ReplyMessageColorArguments separately holds the colours and close
''' image for a reply preview.
''' </summary>
Public Class DefaultChatViewJS
  ''' <summary>
  ''' Returns bare script text with no surrounding tags, so the caller can inject it as it is; each
  ''' call builds a fresh string.
  ''' </summary>
  Shared Function GetMainJS(Optional isViewLog As Boolean = False) As String
    ' The theme is read once per call, so a theme change reaches the page only when this script is
    ' built again.
    Dim isdark As Boolean = OM.Common.Template.IS_DARK_THEME
    ' View-log pages always get the light palette, whatever the current theme.
    If isViewLog Then isdark = False
    ' This literal holds the first half of the script and contains no < or &, so it needs no
    ' escaping and can still evaluate the embedded isdark expression. The Boolean is written as
    ' text, and the script lowercases it before comparing it with 'true', so either capitalisation
    ' selects the dark colours. When scrolltoelement finds the message, it tints it and waits 2
    ' seconds, then fades it through five colours ending in '' (no inline colour). When the
    ' message is absent and focus is wanted, it asks the host's FocusToMessage to load it, raising
    ' times by one, so '2' becomes 3.
    Dim fn As XElement = <string>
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
    var elementRect = ele.getBoundingClientRect();
    var absoluteElementTop = elementRect.top + window.pageYOffset;
    var isdarktheme = '<%= isdark %>'.toLowerCase();

    if (nobgcolor == 0){
      if (isdarktheme == 'true') {
        //ele.style.backgroundColor = '#37373D';
        ele.style.backgroundColor = '#5A2BFF';
      } else {
        //ele.style.backgroundColor = '#e5f1fe';
        ele.style.backgroundColor = '#9FCFFF';
      }
    }
    if (disable_scroll) {
      disable_scroll();
    };
    if (nobgcolor == 0){
      setTimeout(function () {
        //ele.style.backgroundColor='';
        //var acolor= ['#EFF7FF','#F2F8FF' ,'#F7FBFF','#F9FCFF',''];
        var acolor = [];
        if (isdarktheme == 'true') {
          //acolor = ['#37373a', '#37373b', '#37373c', '#373730', ''];
          acolor = ['#4D24DB', '#35189B', '#2E1586', '#24106C', ''];
        } else {
          //acolor = ['#EFF7FF', '#F2F8FF', '#F7FBFF', '#F9FCFF', ''];
          acolor = ['#ACD6FF', '#BADDFF', '#C4E1FF', '#E3F1FF', ''];
        }
        accordionbgcolor(ele.id, acolor, 0);
      }, 2000);
    }
    setTimeout(function () {
      checkreplyarrowimg();
    }, 1000);
    //if (window.pageXOffset !== undefined){
    //window.scrollTo(0, absoluteElementTop - 30);
    //}else{
    if(nofocus==0){
      ele.scrollIntoView();
    }
    //}
  } else if(nofocus==0) {
    var dt = getrepymessagetime(rid);
    if(!dt){
      if(childdate){
        dt = childdate;
      }
    }
    window.external.FocusToMessage(id, key, parseInt(times) + 1, rid, dt);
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
    var replycontainer = getElementsByClassName(par, "reply_container")[0];
    var span = getElementsByClassName(replycontainer, "msg_time")[0];
    if (span) {
      return span.getAttribute('dt');
    }
  }
}
function scrolltoreplyprivateelement(id, key, times,chatkey){
  var rid = id.replace('c_','r_');
  var replymsg = document.getElementById(rid);
  var span = getElementsByClassName(replymsg, "msg_time")[0];
  var replydt=''; 
  if (span) {
    replydt = span.getAttribute('dt');
  }
  window.external.OpenReplyPrivateChatWindow(id, key, parseInt(times)+1,chatkey);
}
  </string>
    ' The second half sits in a CDATA section because it uses < and && freely, which a plain
    ' literal would reject; an embedded expression in here would stay literal text.
    ' accordionbgcolor sets one colour per 50 ms tick, so five colours take about 250 ms. It stops
    ' early and re-enables scrolling if the colour has become white. showackusers shows the
    ' popover briefly to measure it, then hides it again. With height 100 and adjusttop 15, top
    ' starts at -35; it is then clamped so the popover begins no higher than the visible scroll
    ' top, and moved up when it would run past scrollHeight.
    fn.Add(<![CDATA[
                  function accordionbgcolor(id, acolor, indx){
                    setTimeout(function(){ 
                      var ele = document.getElementById(id);                      
                      if (ele.style.backgroundColor == "white") {
                          instantenablescroll();
                          return;
                      }
                      ele.style.backgroundColor=acolor[indx];
                      indx+=1;
                      if (indx <acolor.length){
                        accordionbgcolor(id, acolor, indx);
                      }else{
                        instantenablescroll(); 
                      }
                    }, 50);
                  }
     function showackusers(chatkey, mid, adjusttop) {
      var pop = document.getElementById('au_' + mid);
      if (!pop) return;
      var acklist = getElementsByClassName(pop, 'ack-list')[0];
      if (!acklist) return;
      var lielements = acklist.getElementsByTagName("li");
      if (lielements.length == 0) return;
      var popover = getElementsByClassName(pop, 'popover-content')[0];
      var poffsettop = pop.parentElement.offsetTop;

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
      var chatpanel = document.getElementById("cb_"+ chatkey); //web tab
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
      var arrowtop = "50%";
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
          if(poparrow){
            if (poparrow.className.indexOf('unset') == -1) {
              poparrow.style.top = arrowtop;
            }
          }
        }
      }
      if (window.getComputedStyle) {
        //var msgdv = document.getElementById('c_' + mid);
        //var totwidth = msgdv.offsetWidth + popwidth + 20;
        var ackdv = document.getElementById('a_' + mid);
        var popparentfloat = window.getComputedStyle(pop.parentNode).cssFloat;
        var parentclassname = pop.parentNode.className;
        var adright = 0;
        var adleft = 0;
        var adclass = '';
        if (mid == 'seen-users-list') {
          ackdv = pop.parentElement;
          msgdv = pop.parentElement;
          //pop.parentElement.className = pop.parentElement.className + ' right';
          popparentfloat = 'left';
          parentclassname = 'left';
          adright = 15;
          var ischatroom=false;
          if(chatkey.indexOf('conference') > -1){
            ischatroom=true;
          }
          if (pop.className.indexOf('viewlog') > -1) {
            adleft = 22;
            adclass = ' viewlog';
          }else{
            if(ischatroom){
              adleft = 62;
            }else{
              adleft = 22;
            }
          }
        } else if (mid == 'react-emoji') {
          msgdv = pop.parentElement.parentElement;
          popparentfloat = window.getComputedStyle(pop.parentElement.parentElement).cssFloat;
          dvstyle = msgdv.currentStyle || window.getComputedStyle(msgdv);
          totwidth = msgdv.offsetWidth + popwidth + 15 + parseInt(dvstyle.marginRight.replace('px', '')) + parseInt(dvstyle.marginLeft.replace('px', ''));
          var issender = false;
          if (popparentfloat.indexOf('right') > -1) { //sender message
            issender = true;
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

        if(ackdv){
          var dvstyle = ackdv.currentStyle || window.getComputedStyle(ackdv);
          var totwidth = ackdv.offsetWidth + ackdv.offsetLeft + popwidth + 40 + parseInt(dvstyle.marginRight.replace('px', '')) + parseInt(dvstyle.marginLeft.replace('px', ''));
          if (totwidth > offsetWidth) {
            if (parentclassname.indexOf('right') > -1) { //sender message
              if (popparentfloat == 'right') { // width < 1000
                pop.className = "popover right";
                pop.style.left = 'auto';
                pop.style.right = (-1 * (popwidth + 30)) + 'px';
              } else {
                pop.className = "popover left";
                pop.style.right = 'auto';
                pop.style.left = (-1 * (popwidth + 20)) + 'px';
              }
            } else {    //receiver message
              pop.className = "popover left";
              pop.style.left = (-1 * (popwidth + 20)) + 'px';
            }
          } else {
            if (parentclassname.indexOf('right') > -1) {
              if (popparentfloat == 'right') { // width < 1000
                pop.className = "popover left";
                pop.style.left = 'auto';
                pop.style.right = (7 + adright) +  'px';
              } else {
                pop.className = "popover right";
                pop.style.left = (0 + adleft) + 'px';
                pop.style.right = 'auto';
              }
            } else {
              pop.className = "popover right";
              pop.style.left = (0 + adleft) + 'px';
            }
          }
        }else{
          top=adjusttop;
        }
      }
      if (adclass!='') pop.className = pop.className + adclass;
      pop.style.top = top;
      pop.style.display = 'block';
    }
function sendreactmessage(that) {
  var img = getElementsByClassName(that, 'icon-emoji')[0];
  var ckey='';
  var mid='';
  var rmsg = closest(that, 'react-message', 'panel-body');
  var par = closest(rmsg.parentElement, 'msg_body', 'panel-body');
  if(!par){
    par = closest(that, 'notify-context', 'chat-pane');
  }
  var root = closest(par, 'panel-body', 'chat-pane');
  if(root){
    ckey = root.id.replace("cb_", "");
  }
  mid = par.id.replace('c_', '');
  window.external.SendReactMessage(ckey, mid, img.getAttribute('code'), par.getAttribute('tm'), par.getAttribute('otr'));
  // Collapse the inline bar back to the smile after reacting.
  if (typeof collapsereactbar === 'function') collapsereactbar(rmsg);
}
function openmorereactmessage(that) {
  var ckey='';
  var mid='';
  var rbar = closest(that, 'react-message', 'panel-body');
  var par = closest(rbar.parentElement, 'msg_body', 'panel-body');
  var root = closest(par, 'panel-body', 'chat-pane');
  if(root){
    ckey = root.id.replace("cb_", "");
  }
  mid = par.id.replace('c_', '');
  // Position the picker right next to the message, top aligned with the message TOP. Coords relative to the
  // web control's client origin (document 0,0) — walk the offsetParent chain ALL THE WAY up (do NOT stop at
  // panel-body, which would drop its own document offset and push the picker below the message top).
  var eX = 0, eY = 0;
  var node = par;
  while (node) {
    eX += node.offsetLeft || 0;
    eY += node.offsetTop || 0;
    node = node.offsetParent;
  }
  eX += par.offsetWidth || 0;
  if (root) { eX -= root.scrollLeft || 0; eY -= root.scrollTop || 0; }
  window.external.OpenMoreReactEmoji(ckey, mid, par.getAttribute('tm'), eX, eY, 0);
  // Hide the smile + react bar now that the full picker is opening.
  if (typeof collapsereactbar === 'function') collapsereactbar(rbar);
}
function sendpollvote(that, msg) {
  var ckey = '';
  var mid = '';
  var par = closest(that, 'msg_body', 'panel-body');
  var root = closest(par, 'panel-body', 'chat-pane');
  if (root) {
    ckey = root.id.replace("cb_", "");
  }
  mid = par.id.replace('c_', '');
  window.external.SendVoteMessage(ckey, mid, msg, par.getAttribute('tm'));
}
function viewvotes(that) {
  var ckey = '';
  var mid = '';
  var par = closest(that, 'msg_body', 'panel-body');
  var root = closest(par, 'panel-body', 'chat-pane');
  if (root) {
    ckey = root.id.replace("cb_", "");
  }
  mid = par.id.replace('c_', '');
  window.external.ViewVotes(ckey, mid, par.getAttribute('tm'));
}
    ]]>)
    ' XElement.Value joins the text of every child node in document order, so the result is the
    ' first script followed directly by the CDATA script.
    Return fn.Value
  End Function
End Class
''' <summary>
''' Groups the colours for drawing a reply preview, plus the image for its close control. Every
''' member is a plain read-write property with no defaults or checks, so any value left unset stays
''' Nothing.
''' </summary>
Public Class ReplyMessageColorArguments
  Public Property LeftColor As String
  Public Property BgColor As String
  Public Property DisplayNameColor As String
  Public Property TimeColor As String
  Public Property MessageColor As String
  ''' <summary>
  ''' This is the only member that is not a colour string; it holds an image object rather than a
  ''' colour value.
  ''' </summary>
  Public Property CloseImage As Image
End Class
