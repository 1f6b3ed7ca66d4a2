' Builds the JavaScript that runs chat tabs, chat panes, group member strips, the media gallery,
' message badges, multi-select and an image viewer inside the hosted browser, and returns it as
' one string. GetChatTabsJS fills a VB XML literal with two close-button images, a template color
' and a localized "Members" word, then appends the literal's text after the horizontal scroll-tab
' script from IBROWSER_WINDOW_VIEW. Inside the script, every element of a chat is found by an id
' prefix plus the chat key (tab_, chat_, cb_, overlay_, gc_h_, gc_v_, cti_, galleryinfo_,
' gallery_), so code that re-keys a chat has to rename those ids together. The host is reached
' through window.external, and page state shared between calls lives in a few globals: userScroll,
' notifyTimer, SCROLLBOTTOMTIMEOUT, INTERVAL_BLINKCHAT, USERNOTIFYTIMER and the viewer's image
' list and index.
Imports OM.Common
Partial Public Class BrowserChatTabs
  Implements IChatTabs

  ''' <summary>
  ''' Returns the horizontal scroll-tab script, a CRLF, then this script, so the page evaluates that
  ''' script before any function defined here.
  ''' </summary>
  Public Function GetChatTabsJS() As String Implements IChatTabs.GetChatTabsJS
    ' Each resource image becomes a string usable as an img src; closegc is the normal close image
    ' and closegc1 the hover image, and both are spliced into mouseoutcloseimage and
    ' mouseovercloseimage further down.
    Dim closegc As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.closegc, "closegc.png")
    Dim closegc1 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.closegc1, "closegc1.png")
    ' The <%= %> holes are evaluated in VB each time the method runs, and js.Value joins the text
    ' and CDATA content, so the script body can hold < and & without escaping.
    Dim js = <string>
               var userScroll = true;   
               ' closegccolor is the color mouseoveroutclosecolor restores on mouse-out, and
               ' memberkey is the localized word appended to every member count.
               var closegccolor = ' <%= OM.Common.Modcommon.FromColor(OM.Common.Template.CHAT_TAB_FORE_COLOR) %>';
                var memberkey = '<%= Modcommon.ChangeLanguageForText("Members") %>';
             <![CDATA[
' Adds one acknowledging user to the au_<mid> popover, ignoring a name whose text already appears
' in the list, so repeated host pushes for "Ann" still leave one row and a count of 1.
function addackuser(mid, name, dt) {
  var pop = document.getElementById('au_' + mid);
  if (!pop) return;
  ' Assumes the popover holds an ack-list element; without one the lookups below throw.
  var list = pop.getElementsByClassName('ack-list')[0];
  var users = list.getElementsByClassName('ack-user');
  for (var i = 0; i < users.length; i++) {
    if (users[i].textContent == name) return;
  }
  ' The row's spans are created empty and then filled through textContent, so the name and date
  ' are inserted as plain text rather than parsed as markup.
  var li = document.createElement('li');
  li.className = 'ack-item';
  li.innerHTML = "<span class='ack-user'></span><span class='ack-Date'></span>";
  li.childNodes[0].textContent = name;
  li.childNodes[1].textContent = dt;
  list.appendChild(li);
  ' The count shown next to the popover is recomputed from the number of li rows, not incremented,
  ' so it stays right even if a row was removed elsewhere.
  var cnt = pop.parentNode.getElementsByClassName('ack-user-cnt')[0];
  if (cnt) cnt.innerHTML = list.getElementsByTagName('li').length;
  var ack = document.getElementById('a_' + mid);
  if (ack) ack.style.display = '';
}
' Removes the ab_<mid> button from the DOM rather than hiding it, so later calls find nothing and
' return.
function hideacknowledgementbutton(mid) {
  var btn = document.getElementById('ab_' + mid);
  if (btn) btn.parentNode.removeChild(btn);
}
' For each image under a_<mid>, replaces the first occurrence of oldclass with newclass; the match
' is a plain substring, so oldclass can also hit part of a longer class name.
function updateacknowledgement(mid, oldclass, newclass) {
  var ack = document.getElementById('a_' + mid);
  if (!ack) return;
  var imgs = ack.getElementsByTagName('img');
  for (var i = 0; i < imgs.length; i++) {
    imgs[i].className = imgs[i].className.replace(oldclass, newclass);
  }
}
' Passes the click straight to the host, which does the sending.
function sendacknowledgement(key, mid, tablename) {
  window.external.SendAcknowledgement(key, mid, tablename);
}
' Inserts raw markup directly after the element with the given id, or does nothing if that id is
' not in the page.
function inerthtmlafterelement(id, html) {
  var ele = document.getElementById(id);
  if (ele) ele.insertAdjacentHTML('afterend', html);
}
' A falsy html removes the pin banner and every panel-pin class from cb_<key>; otherwise the
' banner div is created once, placed just before the body, and its markup replaced.
function showpinmessage(key, html) {
  var pane = document.getElementById('chat_' + key);
  var body = document.getElementById('cb_' + key);
  if (!pane || !body) return;
  var pin = pane.getElementsByClassName('pin-message')[0];
  if (!html) {
    if (pin) pin.parentNode.removeChild(pin);
    ' The regex strips every panel-pin together with its leading whitespace, so repeated show/hide
    ' cycles do not leave stray spaces or duplicates.
    body.className = body.className.replace(/\s*panel-pin/g, '');
    return;
  }
  ' The banner is created only when missing, so a second pin update reuses the same element.
  if (!pin) {
    pin = document.createElement('div');
    pin.className = 'pin-message';
    body.parentNode.insertBefore(pin, body);
  }
  pin.innerHTML = html;
  ' The indexOf check keeps panel-pin from being appended twice when the pin text changes.
  if (body.className.indexOf('panel-pin') == -1) body.className += ' panel-pin';
}
' Thin alias kept so both names reach the same logic.
function showpinmessageinchat(key, html) {
  showpinmessage(key, html);
}
' Returns the pin's description text, or an empty string when the pane, banner or pin-desc element
' is missing.
function getpinmessage(key) {
  var pane = document.getElementById('chat_' + key);
  var pin = pane ? pane.getElementsByClassName('pin-message')[0] : null;
  var desc = pin ? pin.getElementsByClassName('pin-desc')[0] : null;
  return desc ? desc.textContent : '';
}
' Fills the pane's react-notify element and shows it; autohidereactnotify can be called afterwards
' to hide it.
function showreactnotify(key, html) {
  var pane = document.getElementById('chat_' + key);
  var notify = pane ? pane.getElementsByClassName('react-notify')[0] : null;
  if (!notify) return;
  ' Markup is inserted as HTML, so callers pass already-formatted content.
  notify.innerHTML = html;
  notify.style.display = 'block';
}
function hidereactnotify(key) {
  var pane = document.getElementById('chat_' + key);
  var notify = pane ? pane.getElementsByClassName('react-notify')[0] : null;
  if (notify) notify.style.display = 'none';
}
' Each call starts its own 5000 ms timer and none is cancelled, so an earlier timer can hide a
' newer notice.
function autohidereactnotify(key) {
  setTimeout(function () { hidereactnotify(key); }, 5000);
}
' Despite the name, this rebuilds the emoji chooser: any existing au_react-emoji is removed and
' fresh markup from the host is appended to the body.
function deletereactelement() {
  var chooser = document.getElementById('au_react-emoji');
  if (chooser) chooser.parentNode.removeChild(chooser);
  ' Removing first keeps exactly one element with id au_react-emoji in the page.
  document.body.insertAdjacentHTML('beforeend', window.external.GetReactEmojiChooserHtml());
}
' Returns '1' when c_<mid> overlaps cb_<key> vertically, even partly, and '0' otherwise or when
' either element is missing; strings are returned for the host.
function ismessagevisible(key, mid) {
  var ele = document.getElementById('c_' + mid);
  var body = document.getElementById('cb_' + key);
  if (!ele || !body) return '0';
  var er = ele.getBoundingClientRect();
  var br = body.getBoundingClientRect();
  ' Example: body spans 100 to 500 and the message 480 to 560; 560 > 100 and 480 < 500, so the
  ' result is '1'.
  return (er.bottom > br.top && er.top < br.bottom) ? '1' : '0';
}
' Turns multi-select mode on the pane on or off; the regex first strips every mselect-msg so the
' class ends up present at most once.
function setmultimsgselectionchat(key, val) {
  var pane = document.getElementById('chat_' + key);
  if (!pane) return;
  pane.className = pane.className.replace(/\s*mselect-msg/g, '');
  if (val == 1) pane.className += ' mselect-msg';
}
function setthemeimage(path) {
  document.body.style.backgroundImage = path ? "url('" + encodeURI('file:///' + path.replace(/\\/g, '/')) + "')" : '';
}
' Builds "name||emoji" pairs from each li under re_<mid> that has a data-uc attribute, joined by
' ';', for example "Ann||X;Bob||Y"; rows without data-uc are skipped.
function getreactedusers(mid) {
  var re = document.getElementById('re_' + mid);
  if (!re) return '';
  var items = re.getElementsByTagName('li');
  var users = [];
  for (var i = 0; i < items.length; i++) {
    var emoji = items[i].getAttribute('data-uc');
    if (emoji) users.push(items[i].textContent.replace(/^\s+|\s+$/g, '') + '||' + emoji);
  }
  ' Returns an empty string when no row qualifies.
  return users.join(';');
}
' Returns the outer markup of the first .reply inside the element, or an empty string.
function getreplyhtml(id) {
  var ele = document.getElementById(id);
  var reply = ele ? ele.getElementsByClassName('reply')[0] : null;
  return reply ? reply.outerHTML : '';
}
' Creates the au_seen-users-list popover on the body the first time, then on every call replaces
' its content and leaves it hidden.
function createseenusers(html) {
  var pop = document.getElementById('au_seen-users-list');
  if (!pop) {
    pop = document.createElement('div');
    pop.id = 'au_seen-users-list';
    pop.className = 'popover left';
    document.body.appendChild(pop);
  }
  pop.innerHTML = html;
  ' Display is reset to none so fresh content never appears before another call positions and
  ' shows it.
  pop.style.display = 'none';
}
' Removes the first "active" substring from each tab's class, leaving the surrounding space in
' place.
function deselectalltabs() {
  var tabs = getElementsByClassName(document, 'tab');
  for (var i = 0; i < tabs.length; i++) {
    tabs[i].className = tabs[i].className.replace('active', '');
  }
}
' Replaces both member lists wholesale, then overwrites the label with the host-supplied count
' instead of the count clearaddgroupuser just computed from the list.
function addgroupusers(key, h_html, v_html, count) {
  clearaddgroupuser(key, v_html, h_html);
  var user_count = getElementsByClassName(document.getElementById('chat_' + key), 'group-user-count')[0];
  if (user_count) user_count.innerHTML = count + ' ' + memberkey;
}
' Replaces the task assignee markup and then re-measures the member strip.
function changetaskassignee(key, html) {
  var par = document.getElementById('chat_' + key);
  if (!par) return;
  var assignee = getElementsByClassName(par, 'task-assignee')[0];
  if (assignee) assignee.innerHTML = html;
  ' The assignee width is subtracted from the strip width in resizegchatuserlist, so a resize must
  ' follow any change to it.
  resizegchatuserlist(key);
}
' Status text goes through innerText, so it is never parsed as markup; its color is set inline.
function changetaskstatus(key, status, color) {
  var task_status = document.getElementById('gc_st_' + key);
  if (!task_status) return;
  task_status.innerText = status;
  task_status.style.color = color;
  resizegchatuserlist(key);
}
' Strips " admin-only" (with its leading space) before optionally adding it back, so the class
' appears at most once.
function setadminonlychat(key, val) {
  var par = document.getElementById('chat_' + key);
  if (!par) return;
  par.className = par.className.replace(' admin-only', '');
  if (val == '1') par.className += ' admin-only';
}
' Sets the first image inside profile_<key>, if present.
function setroomphotosrc(key, src) {
  var profile = document.getElementById('profile_' + key);
  var img = profile ? profile.getElementsByTagName('img')[0] : null;
  if (img) img.src = src;
}
function setuserphotosrc(key, src) {
  var name = src.split('?')[0].split(/[\\\/]/).pop();
  var imgs = document.getElementsByTagName('img');
  for (var i = 0; i < imgs.length; i++) {
    if (decodeURIComponent(imgs[i].src.split('?')[0].split('/').pop()) == name) imgs[i].src = src;
  }
}
' Same substring removal of "active" as deselectalltabs, applied to chat panes.
function deselectallchatpane() {
  var tabs = getElementsByClassName(document, 'chat-pane');
  for (var i = 0; i < tabs.length; i++) {
    //tabs[i].className = 'chat-pane'
    tabs[i].className = tabs[i].className.replace('active', '');
  }
}
' Returns the key of the first pane whose class contains "active", or undefined when no pane
' matches.
function getactivechattabkey() {
	var tabs = getElementsByClassName(document, 'chat-pane');
	for (var i = 0; i < tabs.length; i++) {
		if (tabs[i].className.indexOf('active') > -1) {
			return tabs[i].id.replace('chat_', '');
		}
	}
}
' Shows or clears the badge on the overflow entry htab_<key>; isshow 1 gives the blinking
' tab-badge-new style, anything else resets it.
function shownewmsgalerttohiddentab(key, isshow) {
  var tab = document.getElementById('htab_' + key);
  var alertele = getElementsByClassName(tab, 'tab-badge')[0];
  if (!alertele) return;
  if (isshow == 1) {
    alertele.className = 'tab-badge tab-badge-new';
    alertele.style.display = 'block';
  } else {
    alertele.className = 'tab-badge'
    alertele.style.display = 'none';
  }
  ' Re-evaluates the overflow button's image so it reflects whether any hidden entry still has a
  ' badge.
  togglehiddenmoretabsalert();
}
' True only when the chat filter item li_f_chat_<key> carries the new-chat class.
function checkfilterchattabnotification(key) {
  var lifchat = document.getElementById('li_f_chat_' + key);
  if (lifchat) {
    if (lifchat.className.indexOf('new-chat') > -1) {
      return true;
    }
  }
  return false;
}
' Marks the chat filter item with new-chat, plus my-new-chat for a mention, or clears both when
' isshow is not 1.
function showfilternewmsgalert(key, isshow, ismynotify) {
  var tab = document.getElementById('chat_' + key);
  if (!tab) return;
  if (!ismynotify) ismynotify = 0;
        
  ' ischatfilteractive returns undefined when the all-files item is missing, so in that case the
  ' alert is not suppressed.
  if (ischatfilteractive(key) && isshow == 1) {
    isshow = 0; //for active tab, no need to show notification alert
  }
  var lifchat = document.getElementById('li_f_chat_' + key);
  if (lifchat) {
    var mynotifycss = '';
    if (ismynotify == 1 || lifchat.className.indexOf('my-new-chat') > -1) {
      mynotifycss = ' my-new-chat'; //showing different color for @myname notification
    }
    ' The mention style is decided before classes are stripped, so an earlier mention stays
    ' highlighted on later alerts; because ' new-chat' is always appended before ' my-new-chat',
    ' the first replace takes the standalone class and the second the mention class.
    lifchat.className = lifchat.className.replace('new-chat', '').replace('my-new-chat', '');
    if (isshow == 1) {
      lifchat.className += ' new-chat' + mynotifycss
    }
  }

  /*var alertele = getElementsByClassName(tab, 'tab-badge')[0];
  if (alertele) {
    if (isshow == 1) {
      var mynotifycss = '';
      if (ismynotify == 1 || alertele.className.indexOf('tab-badge-me') > -1) {
        mynotifycss = ' tab-badge-me'; //showing different color for @myname notification
      }
      alertele.className = 'tab-badge tab-badge-small tab-badge-new' + mynotifycss;
      alertele.style.display = 'block';
    } else {
      alertele.className = 'tab-badge tab-badge-small'
      alertele.style.display = 'none';
    }
    startbadge();
  }*/
}
' Shows or clears the badge on tab_<key>, never showing it on the active tab; a mention adds
' tab-badge-me, which sticks until the badge is cleared.
function shownewmsgalert(key, isshow, ismynotify) {
  var tab = document.getElementById('tab_' + key);
  if(tab){
    if(!ismynotify) ismynotify = 0;
    ' Forcing isshow to 0 here makes the active tab go through the clearing branch instead.
    if (tab.className.indexOf('active') > -1 && isshow == 1) {
      isshow = 0; //for active tab, no need to show notification alert
    }
    var alertele = getElementsByClassName(tab, 'tab-badge')[0];
    if(alertele){
      if (isshow ==1) {
        var mynotifycss = '';
        if(ismynotify == 1 || alertele.className.indexOf('tab-badge-me') > -1){
          mynotifycss = ' tab-badge-me'; //showing different color for @myname notification
        }
        alertele.className = 'tab-badge tab-badge-new' + mynotifycss;
        alertele.style.display = 'block';
      } else {
        alertele.className = 'tab-badge'
        alertele.style.display = 'none';
      }
      ' When the badged tab is scrolled out of the strip, its content is exchanged with another
      ' tab's slot so the alerting chat becomes visible.
      if (isvisiblearea(key)==false) {
        //shownewmsgalerttohiddentab(key, isshow)
        ' First choice is a visible, inactive tab with no badge; swapelements moves id, content
        ' and class, so tab_<key> then lives in that slot.
        var inactiveli = getinactivetab(key);
        if (inactiveli) {
          swapelements(inactiveli, tab);
          resizechattabs();
        } else {
          inactiveli = getinactivetabfromhiddenarea(key);
          if (inactiveli) {
            swapelements(inactiveli, tab);
            resizechattabs();
          }else{
            //shownewmsgalerttohiddentab(key, isshow)
            ' With no tab to exchange with, the scroll arrows are flagged instead.
            togglescrolltabsalert();
          }
        }
      }
      ' Restarts the 2 s badge interval, which stops itself once no tab-badge-new remains.
      startbadge();
    }
  }
}
' Returns the key of the first tab whose pluginname attribute equals the argument, or "" when none
' matches.
function getplugintabkey(pluginname) {
  var par = document.getElementById("chattabs");
  var lielements = getElementsByClassName(par, "tab");
  var li;
  for (var i = 0; i < lielements.length ; i++) {
    li = lielements[i];
    if (li.hasAttribute('pluginname')) {
      if (li.getAttribute('pluginname') == pluginname) {
        return li.id.replace("tab_","");
      }
    }
  }
  return "";
}
' Same search as getplugintabkey, but a match is also selected as a new tab; "1" or "0" is
' returned as a string for the host.
function checkplugintabexists(pluginname) {
  var par = document.getElementById("chattabs");
  var lielements = getElementsByClassName(par, "tab");
  var li;
  for (var i = 0; i < lielements.length ; i++) {
    li = lielements[i];
    if (li.hasAttribute('pluginname')) {
      if (li.getAttribute('pluginname') == pluginname) {
        resizechattabs();
        selectchattab(li.id.replace("tab_",""), 1);
        return "1";
      }
    }
  }
  return "0";
}
' Opens a tab: builds the li, hands it to tabSet, brings it into view if it landed off-screen,
' then either selects it or badges it; single view also refreshes the move-tab counter.
function addtab(key, html, isactive, pluginname, issingleview) {
  initscrolltab();
  var classname ='';
  //if(isactive ==1) {
    //classname='active';
  //}
  var par = document.getElementById('chattabs');
  var li = document.createElement("li");
  li.id = 'tab_' + key;
  li.className ='tab ' +classname;
  li.innerHTML = html;
   li.draggable=false;
  ' Hover handlers are stored as attribute strings so they survive the outerHTML round trip
  ' through tabSet and move along in swapelements.
  li.setAttribute("onmouseover", "javascript:showcloseicon('" + key + "', 1)");
  li.setAttribute("onmouseout", "javascript:showcloseicon('" + key + "', 0)");
  if(pluginname !='') li.setAttribute("pluginname", pluginname);
  //li.setAttribute("ondrop", "javascript:dragleavenavtab(event)");
  var inactiveli;
  //if(checkhiddentabexists()){
//      inactiveli = getinactivetab(key);
    //}
  //par.appendChild(li);
  ' Only the serialized markup is passed on; the li created here is never appended itself.
  tabSet.addTab(li.outerHTML);
  ' The element actually in the page is fetched by id, so all later steps work on it.
  li = document.getElementById('tab_' + key);
  //var scrollinner = getElementsByClassName(par, 'scroll_tab_inner')[0];
  if (isvisiblearea(key)==false) {
    inactiveli = getinactivetab(key);
  }
  ' Deselection happens before the swap so no tab or pane is left marked active when the new one
  ' is selected.
  if(isactive ==1) {
    deselectalltabs();
    deselectallchatpane();
  }
  ' After the swap tab_<key> sits in the other node, so the two variables are exchanged and li
  ' again points at the element with the new key.
  if (inactiveli) {
    swapelements(inactiveli, li);
    var templi = li;
    li = inactiveli;
    inactiveli = templi;
  }
  ' isnewtab 1 makes selectchattab skip the host's BeforeActiveChatTab call.
  if(isactive==1) {
    resizechattabs();
    selectchattab(key, 1);
  }else{
    if(par.getElementsByTagName("li").length >1){ //avoid first tab display alert icon
      shownewmsgalert(key, 1);
    }else{
      shownewmsgalert(key, 0);
    }
    resizechattabs();
  }
  ' In single view the move-tab control's badge count and enabled state are recomputed.
  if(issingleview == 1) {
    displaynewmessagenotification();
  }
}
' Clears checkgallery from every menu anchor in the gallery dropdown, then sets it on the anchor
' whose id is '2'.
function checkdefaultgallerymenu(key) {
	var i=0;
	var par = document.getElementById('galleryinfo_' + key);
	var gallery = getElementsByClassName(par, 'mdropdown-content')[0];
	if (gallery) {
		var menus=gallery.getElementsByTagName("a");
		while(i<menus.length){
			menus[i].className =menus[i].className.replace('checkgallery','');
			if (menus[i].id=='2') {
				menus[i].className += ' checkgallery';
			}
			i++;
		}
	}
}
' Pins cb_<key> with fixed positioning and hides its vertical overflow so the body stops
' scrolling.
function stopgalleryscroll(key){
  var chatbody = document.getElementById('cb_' + key);
  if (chatbody){
  chatbody.style.position = 'fixed';
    chatbody.style.overflowY = "hidden"; 
  }
}
' Reads the inline display only, so any value other than 'block', including the empty default,
' counts as closed and opens the gallery.
function togglegallery(key) {
  var par = document.getElementById('galleryinfo_' + key);
  if (!par) return;
	//var chatbody = document.getElementById('cb_' + key);
  //var tinfo = getElementsByClassName(chatbody, 'gallery-info')[0];
	//var overlay = getElementsByClassName(chatbody, 'overlay')[0];
  //var overlay = document.getElementById('overlay_' + key);
  //var winwidth = (document.documentElement && document.documentElement.offsetWidth) || document.body.offsetWidth;
  //var diff = winwidth - tinfo.offsetWidth;

  ' Opening does not call the host; closing goes through closegallery, which does.
  if (par.style.display != 'block') {
    showgallery(key);
		//par.style.display = 'block';
    //overlay.style.display = 'none';
    //cleardateheader(); //clear date header

		//par.style.width = "250px";
		//overlay.style.marginRight = "250px";
  } else {
    //par.style.width = "0px";
    //par.style.paddingLeft='0px';
    //overlay.style.marginRight = "0px";
    //splitter.options.panel1.style.removeProperty('margin-right');

    //par.style.display = 'none';
    //overlay.style.display = 'block';
    //window.external.CloseGallery(key);
    closegallery(key);
  }
}
' Shows the gallery, hides the message overlay_<key> and removes the floating date header; the
' overlay is assumed to exist.
function showgallery(key) {
  var par = document.getElementById('galleryinfo_' + key);
  if (!par) return;

  if (par.style.display != 'block') {
		par.style.display = 'block';
    var overlay = document.getElementById('overlay_' + key);
    overlay.style.display = 'none';
    cleardateheader(); //clear date header
  }
}
' Reverses showgallery without notifying the host; selectchatfiltermenu relies on this quiet
' version.
function hidegallery(key) {
  var par = document.getElementById('galleryinfo_' + key);
  if (!par) return;
  var overlay = document.getElementById('overlay_' + key);

  par.style.display = 'none';
  overlay.style.display = 'block';
}
' Hides the panel and then tells the host the gallery was closed.
function closegallery(key) {
  var par = document.getElementById('galleryinfo_' + key);
  if (!par) return;
  hidegallery(key);
  window.external.CloseGallery(key);
}
' True unless the inline display is exactly 'none', so a panel that has never been toggled also
' reports true; false when the panel is missing.
function checkgalleryexists(key) {
  var par = document.getElementById('galleryinfo_' + key);
  if (!par) return false;
  if (par.style.display == 'none') {
    return false;
  } else {
    return true;
  }
  /*if (par.style.width == '250px') {
    return true;
  } else {
    return false;
  }*/
}
' An empty header name shows 'Media'; after updating the caption the dropdown menu is closed.
' Returns false only when the panel is missing.
function changegallerycaption(key,headername) {
  var par = document.getElementById('galleryinfo_' + key);
  if (!par) return false;
  var header = getElementsByClassName(par, 'header-name')[0];
  if (header) {
    if (headername === "") {
      header.innerText = 'Media';
    } else {
      header.innerText = headername;
    }
  }
  hidegallerychatmenu(key);
}
' Activates a chat: host pre-notice, optional switch to the chat filter, tab and pane marking,
' badge clearing, member resize, splitter setup, host notice, scroll reset, scroll handler replay,
' notification hide, in that order.
function selectchattab(key, isnewtab) {
  try{
    if(!isnewtab){
      window.external.BeforeActiveChatTab();
    }
  }catch(err){
  }
  var tab = document.getElementById('tab_' + key);
  if(tab){
    var havenewmsg = window.external.CheckNewMessageExists(key);
    ' Switches to the chat filter first when this tab is not yet active, the all-files view is
    ' showing and the host reports unread messages; ischatfilteractive returning undefined keeps
    ' this from running.
    if (tab.className.indexOf('active') == -1 && ischatfilteractive(key) == false && havenewmsg=="1"){ //no active tab with filter menu active
      selectchatfiltermenubykey(key); //open chat filter menu
    }
  }
  //viewuserprofile(key);
  ' All tabs lose "active" before this one gains it, so only one tab stays marked.
  deselectalltabs();
  if(tab){
    tab.className = tab.className + ' active';
    if (!tab.getAttribute("re")) {
       tab.removeAttribute("re");
       ' The "re" marker is set by dragenterchattab during a drag over the active pane; only
       ' without it is the host told the mouse entered the tab.
       window.external.MouseEnterChatTab(key);
     }
  }
  deselectallchatpane();
  var chatpane = document.getElementById('chat_' + key);
  if(chatpane){
    chatpane.className = chatpane.className + ' active';
  }
  ' Clears this tab's badge now that it is active.
  shownewmsgalert(key, 0);
  ' The member strip is re-measured because its width depended on a pane that may have been
  ' hidden.
  resizegchatuserlist(key);
	' Re-runs splitter setup for this pane each time it is activated.
	setsplitterinitialize(key);
  ' The host is told only after tab and pane are visibly active.
  window.external.ActiveChatTab(key);
	resetscroll(key);
  ' Calling the body's onscroll with the global event object lets the scroll handler recompute its
  ' state for the newly shown body.
  var chatbody = document.getElementById('cb_' + key);
  if (chatbody) {
    if (chatbody.onscroll) {
      chatbody.onscroll(event);
    }
  }
	hideusernotification();
}
' Works like a radio group: checkgallery is cleared from every anchor, put on the clicked one, the
' host loads that menu by the anchor's id and the dropdown closes.
function clickgallerydropdown(key,el){
	var i = 0;
	var par = document.getElementById('galleryinfo_' + key);
	var gallery = getElementsByClassName(par, 'mdropdown-content')[0];
	if (gallery) {
		var menus=gallery.getElementsByTagName("a");
		while(i<menus.length){
			menus[i].className = menus[i].className.replace("checkgallery","");
			//if  (menus[i].hasAttribute('checkgallery')) { 
			//	menus[i].setAttribute('checkgallery',  ' ');
			//}
			// menus[i].classList.remove('checkgallery');
			i++;
		}
	}
	//el.classList += ' checkgallery';
	el.className += ' checkgallery';
	window.external.SelectGalleryMenu(key,el.id);
	hidegallerychatmenu(key);
}
' Hides the gallery dropdown of one chat.
function hidegallerychatmenu(key){
	var par = document.getElementById('galleryinfo_' + key);
	var gallery = getElementsByClassName(par, 'mdropdown-content')[0];
	if (gallery) {
		gallery.style.display = 'none';
	}
}
' Hides only the first dropdown found with inline display 'block', then stops.
function hidegallerymenu(){
var gallery = getElementsByClassName(document, 'mdropdown-content');
  if(gallery){
    for (var i=0; i<gallery.length; i++){
      var gallerym = gallery[i];
      if (gallerym.style.display=='block'){
        gallerym.style.display='none';
        break;
      }
    }
}
}
' Toggles the dropdown between block and none based on its inline display.
function showgallerydropdown(key){
  var par = document.getElementById('galleryinfo_' + key);
//alert(par.innerHTML);
var gallery = getElementsByClassName(par, 'mdropdown-content')[0];
if (gallery) {
 if (gallery.style.display != 'block') {
   gallery.style.display = 'block';
  } else {
   gallery.style.display = 'none';
 }
  }
}

' Gallery scroll handler: when userScroll is false the scroll came from galleryscrolltotop, so one
' event is skipped and the flag reset.
function galleryscroll(key){
  if (userScroll == false) {
   userScroll = true;
   return;
  }
  ' Example: scrollHeight 1200, clientHeight 400, scrollTop 800 gives 1200 - 800 = 400, an exact
  ' bottom hit, so the last visible .info element is clicked.
  var gallerybody = document.getElementById('galleryinfo_' + key);
  if (gallerybody) {
    if ((gallerybody.scrollHeight - gallerybody.scrollTop) == (gallerybody.clientHeight)) {
      //if ((gallerybody.scrollHeight - gallerybody.scrollTop) <= (gallerybody.clientHeight + 100)) {
      //  if (gallerybody.scrollTop == 0) {
      //var spn = getElementsByClassName(gallerybody,'info')[0];
      var spns = getElementsByClassName(gallerybody, 'info');
      var spn = spns[spns.length - 1];
      if (spn && spn.style.display != 'none'){
        spn.click();
      }
    }
  }
}
' Appends into the last next_message_container inside overlay_<key> when one exists, otherwise at
' the end of the overlay itself.
function appendnexthtml(key, html) {
  var chatbody = document.getElementById('overlay_' + key);
  if (chatbody) {
    var nmsgcontainers = getElementsByClassName(chatbody, 'next_message_container');
    if(nmsgcontainers.length > 0){
      nmsgcontainers[nmsgcontainers.length - 1].insertAdjacentHTML('beforeend', html);
    }else{
      chatbody.insertAdjacentHTML('beforeend', html);
    }
  }
}
' Appends message markup at the end of the chat's overlay.
function appendhtml(key, html) {
  var chatbody = document.getElementById('overlay_' + key);
  if (chatbody) {
    chatbody.insertAdjacentHTML('beforeend', html);
  }
}

' Appends markup to the end of the document body.
function appendhtmltobody(html) {
  document.body.insertAdjacentHTML('beforeend', html);
}
' Returns the body's inner markup, or undefined when cb_<key> is missing.
function getbodychathtml(key) {
  var chatbody = document.getElementById('cb_' + key);
  if (chatbody) {
     return chatbody.innerHTML;
  }
}
' innerHTML += rebuilds the whole gallery from its serialized markup plus the new html, then
' scrolls the gallery panel to its top.
function appendgalleryhtml(key, html) {
  var gallerybody = document.getElementById('gallery_' + key);
  if (gallerybody) {
    //gallerybody.insertAdjacentHTML('afterbegin', html);
    gallerybody.innerHTML += html ;
    ' The top-scroll clears userScroll so galleryscroll ignores the scroll it triggers.
    galleryscrolltotop('galleryinfo_' + key);
  }
}
' insertAdjacentHTML adds markup without rebuilding existing nodes and leaves the scroll position
' untouched.
function appendgalleryhtmlend(key, html) {
  var gallerybody = document.getElementById('gallery_' + key);
  if (gallerybody) {
    gallerybody.insertAdjacentHTML('beforeend', html);
    //gallerybody.style.paddingLeft ="10px";
    //gallerybody.style.paddingRight ="10px";
    //galleryscrolltotop('galleryinfo_' + key);
  }
}

' Same rebuild as appendgalleryhtml but without the scroll to top.
function insertgalleryhtml(key, html) {
  var gallerybody = document.getElementById('gallery_' + key);
  if (gallerybody) {
    gallerybody.innerHTML += html ;
    //gallerybody.style.paddingLeft ="10px";
    //gallerybody.style.paddingRight ="10px";
    //gallerybody.insertAdjacentHTML('afterend', html);
    //galleryscrolltobottombody('gallery_' + key);
  }
}
' Inserts markup as the first children of the overlay, above all existing messages.
function inserthtml(key, html) {
  var chatbody = document.getElementById('overlay_' + key);
  if (chatbody) {
    //chatbody.innerHTML = html + chatbody.innerHTML;
    chatbody.insertAdjacentHTML('afterbegin', html);
  }
}
' Appends the pane markup to #chat-panels and then wires its splitter, which works only once the
' pane is in the page.
function addbodycontainer(key, html) {
  var panels = document.getElementById('chat-panels');
  //panels.innerHTML = panels.innerHTML + html;
  panels.insertAdjacentHTML('beforeend', html);
	setsplitterinitialize(key);
  //document.body.innerHTML += html;
}
' Calls splitterinit only when the body, ginfo-splitter_<key>, an overlay and a gallery-info are
' all present; any error is swallowed so activation continues.
function setsplitterinitialize(key){
  try{
		var par = document.getElementById('cb_' + key);
		if(!par) return;
		var splitter = document.getElementById('ginfo-splitter_' + key);
		if(!splitter) return;
		var overlay = getElementsByClassName(par, 'overlay')[0];
		if(!overlay) return;
		var galleryinfo = getElementsByClassName(par, 'gallery-info')[0];
		if(!galleryinfo) return;
		' Vertical split between the message overlay and the gallery panel.
		splitterinit(splitter,overlay,galleryinfo,null,null,null,'vertical', 'fixed');
  }catch(err){
  }
}
' Inserts a loading image as the overlay's first child; the overlay must exist, and every call
' adds another element with id 'topload'.
function addloadimageinwebtab(key, path) {
  var img = document.createElement('img');
  img.id = 'topload';
  img.className = 'top_load';
  img.src = path;
  var chatbody = document.getElementById('overlay_' + key);
  chatbody.insertBefore(img, chatbody.firstChild);
}
' Picks the tab to show after closing: the previous tab, or the second tab when the closed one is
' first; "" when there is at most one tab.
function getnexttab(key) {
  var par = document.getElementById("chattabs");
  var lielements = getElementsByClassName(par, "tab");
  var li;
  var tabkey = 'tab_' + key;
  var nextkey='';
  if (lielements.length > 1){
    for (i = 0; i < lielements.length ; i++) {
      li = lielements[i];
      if (li.className.indexOf('tab') == -1) continue;
      if (tabkey == li.id) {
        break;
      }
    }
    ' Example: tabs [A, B, C]; closing B stops at i = 1 and returns A, closing A returns B, and a
    ' key that is not found leaves i at the length, giving the last tab.
    if (i == 0) {
      i = i + 1;
    } else {
      i = i - 1;
    }
    nextkey = lielements[i].id.replace('tab_', '');
  }
  return nextkey;
}
' Collects the neighbor and the plugin name and, only with isexternalcallback 1, asks the host to
' close the chat; removing the DOM elements happens in closechattabheader.
function closechattab(key, isexternalcallback) {
  var ele;
  var nexttab = getnexttab(key);
 /* ele = document.getElementById('chat_' + key); //remove body
  if (ele) ele.remove();
  ele = document.getElementById('tab_' + key); //remove tab
  if (ele) ele.remove();
  resizechattabs();*/
  ele = document.getElementById('tab_' + key); //remove tab
  var pluginname ='';
  if (ele) pluginname =ele.getAttribute('pluginname');
  if(isexternalcallback == 1) {
    window.external.CloseWebChat(key, nexttab, pluginname);
  }
}
' Asks the host to close every tab except key, passing an empty next-tab key; the plugin name is
' null for tabs without that attribute.
function closealltabsexceptme(key) {
  var par = document.getElementById("chattabs");
  var lielements = getElementsByClassName(par, "tab");
  var li;
  var tabkey = 'tab_' + key;
  var pluginname;

  if (lielements.length > 0) {
    for (i = 0; i < lielements.length ; i++) {
      li = lielements[i];
      if (li.className.indexOf('tab') == -1) continue;
      if (tabkey == li.id) {
        continue;
      }
      pluginname = li.getAttribute('pluginname');
      window.external.CloseWebChat(lielements[i].id.replace('tab_', ''), '', pluginname);
    }
  }
}
' Removes the pane and the tab element, reflows the strip and, in single view, refreshes the
' move-tab counter.
function closechattabheader(key, issingleview) {
  var ele;
  //var nexttab = getnexttab(key);
  ele = document.getElementById('chat_' + key); //remove body
  if (ele) ele.remove();
  ele = document.getElementById('tab_' + key); //remove tab
  if (ele) ele.remove();
  resizechattabs();
  if(issingleview == 1) {
    displaynewmessagenotification();
  }  
}
' Switches the member display between the horizontal strip gc_h_<key> and the vertical panel
' gc_v_<key>; which way it goes is read from whether the strip's class contains "show". All
' looked-up elements are assumed present.
function showgcusers(key) {
  var par = document.getElementById('chat_' + key);
  var name_panel = getElementsByClassName(par, 'name-panel')[0];
  var v_panel = getElementsByClassName(par, 'vertical-user-container')[0];
  var h_users = document.getElementById('gc_h_' + key);
  var v_users = document.getElementById('gc_v_' + key);
   var task_status = document.getElementById('gc_st_' + key);
  var arrow_image = getElementsByClassName(par, 'group-arrow')[0];
  var chat_body = document.getElementById('cb_' + key);
  //var chat_icons = document.getElementById('cti_' + key);

  if (h_users.className.indexOf("show") > -1) {
    if (task_status){
			//task_status.className =task_status.className.replace("show", "hide");
    }
    ' Each replace swaps only the first occurrence, so show and hide must appear once in these
    ' class names for the toggle to flip cleanly.
    h_users.className = h_users.className.replace("show", "hide");
    v_users.className = v_users.className.replace("hide", "show");
    v_panel.style.display = 'block';
    //name_panel.className = name_panel.className.replace("top", "left");
    name_panel.className = name_panel.className + ' top-left';
    arrow_image.src=arrow_image.src.replace("right_arrow_trans2.png", "down_arrow_trans2.png");
    if(arrow_image.parentNode && arrow_image.parentNode.parentNode){ arrow_image.parentNode.parentNode.className += ' expanded'; }
    chat_body.className = chat_body.className + ' panel-body-move';
    //chat_icons.style.display = 'none';
    showchattopicons(key, false);
		' The vertical list is filled from the horizontal one only if it is still empty.
		copyhuserstovusers(getElementsByClassName(h_users, 'user-list')[0],v_users);
  } else {
    if (task_status){
      //task_status.className = task_status.className.replace("hide", "show");
    }
    h_users.className = h_users.className.replace("hide", "show");
    v_users.className = v_users.className.replace("show", "hide");
    v_panel.style.display = 'none';
    //name_panel.className = name_panel.className.replace("left", "top");
    name_panel.className = name_panel.className.replace("top-left", "");
    arrow_image.src = arrow_image.src.replace("down_arrow_trans2.png", "right_arrow_trans2.png");
    if(arrow_image.parentNode && arrow_image.parentNode.parentNode){ arrow_image.parentNode.parentNode.className = arrow_image.parentNode.parentNode.className.replace(' expanded',''); }
    chat_body.className = chat_body.className.replace("panel-body-move", "");
    //chat_icons.style.display = 'block';
    showchattopicons(key, true);
    resizeactivegchatuserlist();
  }
}
' Clones each horizontal member row into the vertical list with class 'list', swapping the status
' icon to its small variant; skipped when the vertical list already has rows, so repeated expands
' do not duplicate members.
function copyhuserstovusers(h_users, v_users){
	if(v_users.getElementsByTagName("li").length > 0) return;
	' Maps a horizontal status icon name to the vertical one; the first key found in the src wins.
	var srcMap = {
		'user_online_new.png': 's_online.png',
		'useroffline1.png':    's_offline.png',
		'mobile_online_5.png': 'mobile_online_7.png',
		'mobile_offline_5.png':'mobile_offline_10.png',
		'useridle4.png':       's_idle.png'
	};
	var hLis = h_users.getElementsByTagName("li");
	var fragment = document.createDocumentFragment();
	for (var i = 0; i < hLis.length; i++) {
		var li = hLis[i].cloneNode(true);
		li.className = 'list';
		var img = li.getElementsByTagName("img")[0];
		if (img) {
			var src = img.src;
			for (var key in srcMap) {
				if (src.indexOf(key) !== -1) {
					img.src = src.replace(key, srcMap[key]);
					' Example: a src ending mobile_online_5.png becomes mobile_online_7.png and
					' the img gets class 'mobile'.
					if (src.indexOf('mobile') !== -1) img.className = 'mobile';
					break;
				}
			}
		}
		' Members whose dname span has an owner attribute get the admin style.
		var hspan = getElementsByClassName(li, 'dname')[0];
		if (hspan && hspan.hasAttribute('owner')) {
			li.className += ' admin';
		}
		fragment.appendChild(li);
	}
	' All cloned rows are inserted through one fragment in a single DOM insertion.
	v_users.appendChild(fragment);
}
' Always shows the top-icons container and clears name-icon from the header; when val is false,
' name-icon is added back. A chat-notification element must exist, since its parent is read before
' any check.
function showchattopicons(key, val){
  var gcname = document.getElementById('gc_n_' + key);
  var chat_icons = document.getElementById('cti_' + key);
  var ack  = getElementsByClassName(chat_icons, 'chat-ack')[0];
  var adduser = getElementsByClassName(chat_icons, 'chat-add-user')[0];
  var notification = getElementsByClassName(chat_icons, 'chat-notification')[0];
  var chatexit = getElementsByClassName(chat_icons, 'chat-exit')[0];
  var history = getElementsByClassName(chat_icons, 'chat-history')[0];
  var gallery = getElementsByClassName(chat_icons, 'chat-gallery')[0];
	var notificationparentclass = notification.parentNode.className;

  ' Shown first so the icons stay visible in both the expanded and the collapsed state.
  if(chat_icons)chat_icons.style.display = 'block';
  if(gcname) gcname.className = gcname.className.replace('name-icon', '');
  if(val){
    //if(ack)ack.className = ack.className.replace('hide', '');
    //if(notification)notification.className = notification.className.replace('hide', '');
		//if( notificationparentclass=='' && notification)notification.className = notification.className.replace('hide', '');
    //if(chatexit)chatexit.className = chatexit.className.replace('hide', '');
    //if(history)history.className = history.className.replace('hide', '');
    //if(gallery)gallery.className = gallery.className.replace('hide', '');
  }else{
    //if(ack)ack.className = ack.className + ' hide';
    //if(notification)notification.className = notification.className + ' hide';
		//if (notificationparentclass == '' && notification) notification.className = notification.className + ' hide';
    //if(chatexit)chatexit.className = chatexit.className + ' hide';
    //if(history)history.className = history.className + ' hide';
    //if(gallery)gallery.className = gallery.className + ' hide';
    if(gcname)gcname.className = gcname.className + ' name-icon';
  }
}
' Appends a member row to the horizontal list and, only if the vertical list is already filled, to
' it as well; an empty vertical list is rebuilt from the horizontal one on the next expand.
function addgroupuser(key, name, v_html, h_html) {
  var v_users = document.getElementById('gc_v_' + key);
  var h_users = document.getElementById('gc_h_' + key);
  var h_users_ul = getElementsByClassName(h_users, 'user-list')[0];
 	if (v_users.getElementsByTagName("li").length > 0){
  		var li = document.createElement("li");
		li.className = 'list';
		li.innerHTML = v_html;
 		v_users.appendChild(li);
  	}

  var li2 = document.createElement("li");
  li2.innerHTML = h_html;
  h_users_ul.appendChild(li2);
  setgroupusercount(key);
  resizegchatuserlist(key);
  //resizeactivegchatuserlist();
}
' Replaces both member lists with host markup, recounts from the horizontal list and resizes the
' active pane's strip; note the parameter order is v_html before h_html.
function clearaddgroupuser(key, v_html, h_html) {
  var v_users = document.getElementById('gc_v_' + key);
  var h_users = document.getElementById('gc_h_' + key);
  var h_users_ul = getElementsByClassName(h_users, 'user-list')[0];

  v_users.innerHTML = v_html;
  h_users_ul.innerHTML = h_html;
  setgroupusercount(key);
  resizeactivegchatuserlist();
}
' Removes the first row in each list whose dn matches name exactly, case included, then recounts;
' no resize follows.
function removegroupuser(key, name) {
  var v_users = document.getElementById('gc_v_' + key);
  var h_users = document.getElementById('gc_h_' + key);
  var h_users_ul = getElementsByClassName(h_users, 'user-list')[0];
  var v_user_spans = getElementsByClassName(v_users, 'dname');
  var h_user_spans = getElementsByClassName(h_users_ul, 'dname');

  for (var i = 0; i < v_user_spans.length; i++) {
    if (v_user_spans[i].getAttribute('dn') == name) {
      v_user_spans[i].parentNode.remove();
      break;
    }
  }
  for (var i = 0; i < h_user_spans.length; i++) {
    if (h_user_spans[i].getAttribute('dn') == name) {
      h_user_spans[i].parentNode.remove();
      break;
    }
  }
  setgroupusercount(key);
}
' Returns the zero-based row of name in the horizontal list, matching dn case-insensitively and
' trimmed, or -1.
function finduserrowingroup(key, name) {
  //var v_users = document.getElementById('gc_v_' + key);
	var h_users = document.getElementById('gc_h_' + key);
	var h_users_ul = getElementsByClassName(h_users, 'user-list')[0];

	var h_user_spans = getElementsByClassName(h_users_ul, 'dname');
	var row = -1;
  ' Example: " ANN " and a dn of "ann" both normalize to "ann", so they match.
  name = name.toLowerCase().trim();
	for (var i = 0; i < h_user_spans.length; i++) {
		if (h_user_spans[i].getAttribute('dn').toLowerCase().trim() == name) {
			row = i;
			break;
		}
	}
	return row;
}
' Counts dname spans in the horizontal list, which is always filled, unlike the vertical one.
function getusercountingroup(key) {
	//var v_users = document.getElementById('gc_v_' + key);
	var h_users = document.getElementById('gc_h_' + key);
	var h_users_ul = getElementsByClassName(h_users, 'user-list')[0];

	var h_user_spans = getElementsByClassName(h_users_ul, 'dname');
	return h_user_spans.length;
}
' Writes "<count> <Members word>" into the group-user-count label when it exists.
function setgroupusercount(key) {
  var par = document.getElementById('chat_' + key);
  var user_count = getElementsByClassName(par, 'group-user-count')[0];
  if(user_count){
    user_count.innerHTML = getusercountingroup(key) + ' ' + memberkey;
  }
}
' Replaces the first image inside the hovered element with nimg.
function mouseoveroutimage(that,nimg){
  var imgele = that.getElementsByTagName("img")[0];
  imgele.src = nimg;
}
function mouseoveroutimg(that, imgname) {
  that.src = imgname;
}
' 'T' means the mouse is over: red; any other value restores the template color.
function mouseoveroutclosecolor(that,mouseover){
if (mouseover == 'T'){
that.style.color='red';
}else{
that.style.color=closegccolor;
}
}
' Same over/out switch with fixed colors for the previous-button style.
function mouseoveroutprevcolor(that,mouseover){
if (mouseover == 'T'){
that.style.color='#318ce7';
}else{
that.style.color='#555151';
}
}
' If the current icon is one of the "on" variants the hover image becomes nimg, otherwise nfimg,
' so the hover picture follows the current state.
function mouseovernotificationimage(that,nimg,nfimg){
  var imgele = that.getElementsByTagName("img")[0];
  if (imgele.src.indexOf("Notifyon2.png") > -1 || imgele.src.indexOf("Notifyon3.png") > -1  || imgele.src.indexOf("Notifyon2_b.png") > -1) {
    imgele.src = nimg;
  }else{
    imgele.src = nfimg;
  }
}
 ' Same state-following hover swap for the snooze icon's variants.
 function mouseoversnoozeimage(that,nimg,nfimg){
  var imgele = that.getElementsByTagName("img")[0];
   if (imgele.src.indexOf("snooze_16_11.png") > -1 || imgele.src.indexOf("snooze_16_12.png") > -1  || imgele.src.indexOf("snooze_16_b_11.png") > -1) {
    imgele.src = nimg;
   }else{
    imgele.src = nfimg;
   }
 }
function mouseoveroutdotimage(that,nimg){
 that.src = nimg;
}
' Triggers the snooze item's own click handler programmatically.
function snoozeclick(key){
var par = document.getElementById('cti_' + key);
  var snooze= getElementsByClassName(par, 'chat-snooze')[0];
   snooze.click();
}
' '1' hides the snooze item, any other value shows it.
function snoozehide(key, st){
  var par = document.getElementById('cti_' + key);
  var snooze= getElementsByClassName(par, 'chat-snooze')[0];
 if (st == '1') {
  snooze.style.display =  'none';
  }else{
   snooze.style.display = 'block';
  }
}
' notifyTimer is the single pending hide timer for shownotificationalert, so a new label restarts
' the 3 s window; togglesnooze below only forwards to the host, and its image changes come from
' other calls.
var notifyTimer;
//var snoozeTimer;
//function togglesnooze(key,snoozeon,snoozeoff) {
function togglesnooze(key) {
  window.external.ToggleGroupChatSnooze(key);
  /*var par = document.getElementById('cti_' + key);
  var snooze= getElementsByClassName(par, 'chat-snooze')[0];
  var img = snooze.getElementsByTagName("img")[0];
  var snoozetxt;   
  if (img.src.indexOf("snooze_16_c_sel_11.png") > -1) {
     img.src = img.src.replace("snooze_16_c_sel_11.png", "snooze_16_11.png");
    snoozetxt= snoozeoff;
  } else {
    img.src = img.src.replace("snooze_16_b_11.png", "snooze_16_c_11.png");
    snoozetxt= snoozeon;
  }
 // shownotificationalert(key, snoozetxt);
  window.external.ToggleGroupChatSnooze(key);
  */
}
' Flips the notification icon between its on and off names and shows the matching label text, then
' tells the host. Example: ".../Notifyon3.png" becomes ".../Notifyoff3.png" and the label shows
' notifyoff.
function togglenotification(key,notifyon,notifyoff) {
  var par = document.getElementById('cti_' + key);
  var notification = getElementsByClassName(par, 'chat-notification')[0];
  var img = notification.getElementsByTagName("img")[0];
  //var notifylabel = getElementsByClassName(par, "notify-label")[0];
  var notificationtxt;   
  ' The current state is read from the icon file name, not from stored data.
  if (img.src.indexOf("Notifyon2.png") > -1 || img.src.indexOf("Notifyon3.png") > -1) {
    img.src = img.src.replace("Notifyon2.png", "Notifyoff2.png").replace("Notifyon3.png", "Notifyoff3.png");
    //notifylabel.innerHTML = notifyoff;
    notificationtxt= notifyoff;
   } else {
    img.src = img.src.replace("Notifyoff2.png", "Notifyon2.png").replace("Notifyoff3.png", "Notifyon3.png");
    //notifylabel.innerHTML =notifyon;
    notificationtxt= notifyon;
  }
 // if  (img.src.indexOf('off') !== -1) {
  //  snoozehide(key, '1');
  //}  else {
  //  snoozehide(key, '0');
 // }
  //notifylabel.style.display = 'block';
  //clearTimeout(notifyTimer);
  //notifyTimer = setTimeout(function () {
  // notifylabel.style.display = 'none';
  //}, 3000);
  ' Label first, then the overflow check, then the host call.
  shownotificationalert(key, notificationtxt);
  checkmoreiconsavailable(key);
  window.external.ToggleGroupChatNotification(key);
}
' Sets the notification icon; when it is an "off" icon and the button currently sits in the
' overflow list, a copy is placed in the main icon bar and the overflow item hidden.
function setnottificationimage(key, img, mouseoutfunc) {
  var par = document.getElementById('cti_' + key);
  var notification = getElementsByClassName(par, 'chat-notification')[0];
  var imgele = notification.getElementsByTagName("img")[0];
  imgele.src = img;
	' Only the off state is promoted to the main bar, so a muted chat's state is visible without
	' opening the menu.
	if (img.indexOf('Notifyoff2.png') > -1 || img.indexOf('Notifyoff3.png') > -1) { //if notification off, display in main list
		var ul = par.getElementsByTagName("ul")[0];
		var moreli = imgele.parentNode;
		var moreul = moreli.parentNode;
		' The parent ul's class has to be exactly "ack-list" for the button to be treated as
		' sitting in the overflow list.
		if (moreul.className == "ack-list") {
			var lielements = ul.getElementsByTagName("li");
			var li = document.createElement("li");
			li.innerHTML = moreli.innerHTML;
			li.className = moreli.className;
			li.setAttribute('onclick', moreli.getAttribute('onclick'));
      li.setAttribute('onmouseover', moreli.getAttribute('onmouseover'));
      //li.setAttribute('onmouseout', moreli.getAttribute('onmouseout'));
      li.setAttribute('onmouseout', mouseoutfunc);
      try{
     			  ul.insertBefore(li, lielements[2]);
      }catch(err){
      	    ul.insertBefore(li, lielements[1]);
      }
 		  ' The overflow item is hidden, not removed, so checkmoreiconsavailable can see it.
 		  moreli.style.display = 'none';
		}
	}
  checkmoreiconsavailable(key);
}
' Hides the three-dot item in the main bar when every li in the overflow list has inline display
' 'none'; an empty list also hides it. It never shows the item again.
function checkmoreiconsavailable(key) {
  var autopicons = document.getElementById('au_topicons_' + key);
  if (!autopicons) return;
  var moreul = autopicons.getElementsByTagName("ul")[0];
  if (!moreul) return;
  var lielements = moreul.getElementsByTagName("li");
  var li;
  var dispexists = false;

  for (var i = 0; i < lielements.length; i++) {
    li = lielements[i];
    if (li.style.display != 'none') {
      dispexists = true;
      break;
    }
  }
  ' dispexists stays false only when no overflow entry is visible.
  if (dispexists == false) { //no display icons, hide 3 dots (more icons)
    var par = document.getElementById('cti_' + key);
    var ul = par.getElementsByTagName("ul")[0];
    var moreli = getElementsByClassName(ul, 'topmoreicons')[0];
    if (moreli) {
      moreli.style.display = 'none';
    }
  }
}
' Like setnottificationimage but promotes the snooze button whenever it sits in the overflow list,
' whatever image is set, and positions it from the end of the bar.
function setsnoozeimage(key, img, mouseoutfunc) {
//setTimeout(function () {
  var par = document.getElementById('cti_' + key);
  var snooze = getElementsByClassName(par, 'chat-snooze')[0];
  var imgele = snooze.getElementsByTagName("img")[0];

  imgele.src = img;
	//if (img.indexOf('snooze_16_c_11.png') > -1 || img.indexOf('snooze_16_11.png') > -1) { //if snooze off, display in main list
  var ul = par.getElementsByTagName("ul")[0];
	var moreli = imgele.parentNode;
	var moreul = moreli.parentNode;
	' The same exact-class check identifies the overflow list.
	if (moreul.className == "ack-list") {
 		//var lielements = ul.getElementsByTagName("li");
    ' The list comes from getDirectLiChildren rather than all descendant li elements by tag name.
    var lielements = getDirectLiChildren(ul);
		var li = document.createElement("li");
		li.innerHTML = moreli.innerHTML;
		li.className = moreli.className;
		li.setAttribute('onclick', moreli.getAttribute('onclick'));
    li.setAttribute('onmouseover', moreli.getAttribute('onmouseover'));
    //li.setAttribute('onmouseout', moreli.getAttribute('onmouseout'));
    li.setAttribute('onmouseout', mouseoutfunc);
		try{
      //ul.insertBefore(li, lielements[2]);
      ' Inserted before the second-to-last direct item; if that fails, before the last one.
      ul.insertBefore(li, lielements[lielements.length-2]);
    }catch(err){
      //ul.insertBefore(li, lielements[1]);
      ul.insertBefore(li, lielements[lielements.length-1]);
    }
		moreli.style.display = 'none';
	}
	//}
  //}, 1000); //for animation chat
  checkmoreiconsavailable(key);
}
' Shows text in the notify-label of the chat's top icons and hides it 3 s later, restarting any
' earlier timer.
function shownotificationalert(key, text){
  var par = document.getElementById('cti_' + key);
  var notifylabel = getElementsByClassName(par, "notify-label")[0];
  notifylabel.innerHTML = text;
  notifylabel.style.display = 'block';
  clearTimeout(notifyTimer);
  notifyTimer = setTimeout(function () {
    notifylabel.style.display = 'none';
  }, 3000);
}

' Removes pane and tab before telling the host the user left; the strip is not reflowed here.
function exitgroupchat(key) {
  var ele;
  ele = document.getElementById('chat_' + key); //remove body
  if (ele) ele.remove();
  ele = document.getElementById('tab_' + key); //remove tab
  if (ele) ele.remove();
  window.external.ExitGroupChat(key);
}
' types is a comma list such as "AddUser,Exit"; val 0 hides the named icons, any other value shows
' them, and unknown names are ignored.
function togglechattopicons(key, val, types) {
  var par = document.getElementById('cti_' + key);
  var adduser = getElementsByClassName(par, 'chat-add-user')[0];
  var notification = getElementsByClassName(par, 'chat-notification')[0];
  var chatexit = getElementsByClassName(par, 'chat-exit')[0];
  var display = 'block';
  var atypes = types.split(',');

  if (val == 0) display = 'none';
  for (var i = 0; i < atypes.length; i++) {
    switch (atypes[i]) {
      case "AddUser":
        adduser.style.display = display;
        break;
      case "Notify":
        notification.style.display = display;
        break;
      case "Exit":
        chatexit.style.display = display;
        break;
    }
  }
}
' Hides only the first au_topicons menu with inline display 'block'.
function hidetopmenuicons(){
  var topicons = getElementsByClassName(document, 'au_topicons');
  if(topicons){
    for (var i=0; i<topicons.length; i++){
      var topicon = topicons[i];
      if (topicon.style.display=='block'){
        topicon.style.display='none';
        break;
      }
    }
  }
}
' Same single-menu hide for any class name passed in.
function hidecontextmenu(classname) {
  var topicons = getElementsByClassName(document, classname);
  if (topicons) {
    for (var i = 0; i < topicons.length; i++) {
      var topicon = topicons[i];
      if (topicon.style.display == 'block') {
        topicon.style.display = 'none';
        break;
      }
    }
  }
}
' Closes the top-icons and all-files menus, then the first visible remove-user popup, clearing the
' selected style from that row's name.
function hideremoveusermenu(){
  hidetopmenuicons();
  hidecontextmenu('au_sf_allfiles');
  var removeusers = getElementsByClassName(document, 'gc-remove-user');
  var removeuser;
  if(!removeusers) return;
  for (var i=0; i<removeusers.length; i++){
    removeuser = removeusers[i];
    if (removeuser.style.display=='block'){
      removeuser.style.display='none';
      var par  = removeuser.parentNode;
      var span= getElementsByClassName(par, 'dname')[0];
      if(span){
        span.className= span.className.replace('selected','');
      }
      break;

    }
  }
}
' True when the overlay holds only whitespace text.
function checkbodychat(ckey) {
  var cbody = document.getElementById('overlay_' + ckey);
  var ctext = cbody.innerText;
   if (ctext.trim() != "") {
    return false;
   }else{
        return true;
   }
  }
' On a right-click (button 2) over a member name, shows that row's remove popup, but only while
' the chat body holds no text; any other button hides it.
function showremoveusermenu(name, ckey, e, that) {
  e = window.event || e;
  var cbody = document.getElementById('cb_' + ckey);
  var ctext = cbody.innerText;
  var par = that.parentNode;
  var removeuser = getElementsByClassName(par, 'gc-remove-user')[0];
  if(!removeuser) return;
  ' Once the chat has content the popup is kept hidden and nothing else happens.
  if (ctext.trim() != "") {
    removeuser.style.display='none';
    return;
  }
  ' Closes any other open popup first, so at most one is shown.
  hideremoveusermenu();
  that.className.replace('selected','');
  if (e.button == 2) {
    removeuser.style.display='block';
    that.className = that.className + ' selected';
  } else {
    removeuser.style.display='none';
  } 
}
' Removes the member from both lists, matching dn case-insensitively and trimmed; the recount and
' the host's RemoveUserChat run only inside the vertical-list match.
function removeuserclick(key, uname) {
  var v_users = document.getElementById('gc_v_' + key);
  var v_user_spans = getElementsByClassName(v_users, 'dname');
  var h_users = document.getElementById('gc_h_' + key);
  var h_users_ul = getElementsByClassName(h_users, 'user-list')[0];
  var h_user_spans = getElementsByClassName(h_users_ul, 'dname');
  var trimname = uname.toLowerCase().trim();

  for (var i = 0; i < h_user_spans.length; i++) {
    if (h_user_spans[i].getAttribute('dn').toLowerCase().trim() == trimname) {
      h_user_spans[i].parentNode.remove();
      break;
    }
  }
  ' The vertical loop holds the host call, so it decides whether the host hears of the removal.
  for (var i = 0; i < v_user_spans.length; i++) {
    if (v_user_spans[i].getAttribute('dn').toLowerCase().trim() == trimname) {
      v_user_spans[i].parentNode.remove();
      setgroupusercount(key);
      window.external.RemoveUserChat(key,uname);
      break;
    }
  }
}
' Same local removal as removeuserclick without any host call.
function removeuserchatroom(key, uname) {
  var v_users = document.getElementById('gc_v_' + key);
  var v_user_spans = getElementsByClassName(v_users, 'dname');
  var h_users = document.getElementById('gc_h_' + key);
  var h_users_ul = getElementsByClassName(h_users, 'user-list')[0];
  var h_user_spans = getElementsByClassName(h_users_ul, 'dname');
  var trimname = uname.toLowerCase().trim();
  
  for (var i = 0; i < h_user_spans.length; i++) {
    if (h_user_spans[i].getAttribute('dn').toLowerCase().trim() == trimname) {
      h_user_spans[i].parentNode.remove();
      break;
    }
  }
  for (var i = 0; i < v_user_spans.length; i++) {
    if (v_user_spans[i].getAttribute('dn').toLowerCase().trim() == trimname) {
      v_user_spans[i].parentNode.remove();
      setgroupusercount(key);
      break;
    }
  }
}
' Activates the tab after key, wrapping to the first; example: with three tabs and key at index 2,
' tab 0 is activated.
function movetonexttab(key){
  var tabs = getElementsByClassName(document, 'tab');
  for (var i = 0; i < tabs.length; i++) {
    if (tabs[i].id=='tab_' + key){
      if (tabs.length>=i+1){
        if (i+1==tabs.length){
          var ckey=tabs[0].id;
        }else{
          var ckey=tabs[i+1].id;
        }
        ckey=ckey.replace("tab_", "");
        activetab(ckey);
        break;
      }else{
        if (i-1<0){
            var ckey=tabs[tabs.length-1].id;
        }else{
          var ckey=tabs[i-1].id;
        }
        ckey=ckey.replace("tab_", "");
        activetab(ckey);
        break;
      }
    }
  }
}
' With more than one tab, jumps first to the first tab showing a badge; only when none has one
' does it move to the tab after the active one.
function movenexttab() {
  var par = document.getElementById("chattabs");
  var lielements = getElementsByClassName(par, "tab");
  if (lielements.length == 1) return;

  var key;
  for (var i = 0; i < lielements.length ; i++) {
    li = lielements[i];
    ' isnewmsgexists looks for a badge with inline display 'block'.
    if (isnewmsgexists(li)) {
      key = li.id.replace("tab_", "");
      selectchattab(key); //focus to new message tab first
      return;
    }
  }
  ' No badged tab, so normal cycling from the active key.
  key = getactivechattabkey();
  movetonexttab(key);
}
' Closes the active chat through the host path with the neighbor as next tab.
function closeactivetab() {
  var key = getactivechattabkey();
  closechattab(key, 1)
}
' Recomputes the move-tab control: bg-alert and a numeric badge when any tab is badged, disabled
' when only one tab exists. Returns the control's class plus "||" plus the count, for example "...
' bg-alert||2" with two badged tabs.
function displaynewmessagenotification() {
  var par = document.getElementById("chattabs");
  var limovetab = document.getElementById("limovetab");
  var lielements = getElementsByClassName(par, "tab");
  var tabbadge = getElementsByClassName(limovetab, "tab-s-badge")[0];
  var tabbadgenum = getElementsByClassName(limovetab, "tab-s-badge-num")[0];
  var newmsgcnt = 0;

  limovetab.className = limovetab.className.replace('bg-alert', '').replace('disabled', '');
  tabbadge.style.display = 'none';
  tabbadgenum.innerHTML =''
  for (var i = 0; i < lielements.length ; i++) {
    li = lielements[i];
    if (isnewmsgexists(li)) {
      newmsgcnt += 1;
    }
  }
  if (newmsgcnt > 0) {
    limovetab.className = limovetab.className + ' bg-alert';
    tabbadge.style.display = 'block';
    tabbadgenum.innerHTML = newmsgcnt;
  }
  ' A single tab disables the control instead of hiding it.
  if (lielements.length == 1) {
    //limovetab.style.display = 'none';
    limovetab.className = limovetab.className + ' disabled';
  } else {
    limovetab.style.display = 'inline-block';
  }
  ' The host parses both parts from this one string.
  return limovetab.className + '||' + newmsgcnt;
}
' Updates the pane header and, when a tab exists, the tab's name text.
function changegroupchattitle(key,chattitle) {
  setchatheader(key,chattitle);
  //var name_users = document.getElementById('gc_n_' + key);
  //name_users.innerText=chattitle;
  var tab = document.getElementById('tab_' + key);
  if(tab){
    var un = getElementsByClassName(tab, 'user-name')[0];
    un.innerText=chattitle;
  }
}
' Sets the header span's text and its tooltip to the same title; gc_n_<key> must exist.
function setchatheader(key,chattitle) {
  var name_users = document.getElementById('gc_n_' + key);
  var span=name_users.getElementsByTagName("span")[0];
  //name_users.innerText=chattitle;
  span.innerText=chattitle;
	span.setAttribute('title',chattitle);
}
' Returns the id of the count-th div (zero-based) anywhere inside the overlay; an out-of-range
' count throws.
function getdiv(key,count) {
   var tab = document.getElementById('overlay_' + key);
   var dv= tab.getElementsByTagName("div")[count];
   return dv.id;
}
' Same as getdiv, limited to divs with the given class.
function getclassnamediv(key, classname, count) {
  var tab = document.getElementById('overlay_' + key);
  var dv= getElementsByClassName(tab, classname)[count];
  return dv.id;
}
' Counts all nested divs in the overlay, not only direct children.
function getdivcount(key) {
 var chatbody = document.getElementById('overlay_' + key);
 var divcount=chatbody.getElementsByTagName("div").length;
 return divcount;
}
function getclassnamedivcount(key, classname) {
 var chatbody = document.getElementById('overlay_' + key);
 var divcount=getElementsByClassName(chatbody, classname).length;
 return divcount;
}
' Sets the status label in the pane as HTML.
function changestatus(key,status) {
 var chatpane = document.getElementById('chat_' + key);
 var ustatuslabel = getElementsByClassName(chatpane, 'user-status-label')[0];
 ustatuslabel.innerHTML = status;
}
' Returns member names from the horizontal list as "a,b,c", followed by "||owner" when a row has
' an owner attribute (the last one wins); an empty list gives "".
function getgroupchatusers(key) {
 	//var v_users = document.getElementById('gc_v_' + key);
	var h_users = document.getElementById('gc_h_' + key);
	var h_users_ul = getElementsByClassName(h_users, 'user-list')[0];

	var h_user_spans = getElementsByClassName(h_users_ul, 'dname');
	var users = '';
  var ownername ='';
	for (var i = 0; i < h_user_spans.length; i++) {
		users = users + h_user_spans[i].getAttribute('dn') + ',';
    if(h_user_spans[i].hasAttribute('owner')){
      ownername = h_user_spans[i].getAttribute('dn');
    }
	}
	' Example: names Ann, Bob with Bob as owner give "Ann,Bob||Bob".
	if (users != '') {
		users = users.substr(0, users.length - 1);
    if(ownername !='') {
      users = users + '||' + ownername;
    }
	}
	return users;
}
' Sets the status icon of the first exact dn match in each list; returns quietly when either list
' or the horizontal ul is missing.
function changeuserstatusingroup(key, name, h_img, v_img, voice) {
  var v_users = document.getElementById('gc_v_' + key);
  var h_users = document.getElementById('gc_h_' + key);
  if (!v_users || !h_users) return;
  var h_users_ul_arr = getElementsByClassName(h_users, 'user-list');
  var h_users_ul = h_users_ul_arr && h_users_ul_arr[0];
  if (!h_users_ul) return;
  var v_user_spans = getElementsByClassName(v_users, 'dname');
  var h_user_spans = getElementsByClassName(h_users_ul, 'dname');
  var img;

  for (var i = 0; i < v_user_spans.length; i++) {
    if (v_user_spans[i].getAttribute('dn') == name) {
      v_user_spans[i].parentNode.getElementsByTagName("img")[0].src = v_img;
      ' Voice 'V' or 'O' gives a 10px vertical icon, anything else 7px.
      if (voice == 'V' || voice=='O' ) {
         v_user_spans[i].parentNode.getElementsByTagName("img")[0].style.width = '10px';
        v_user_spans[i].parentNode.getElementsByTagName("img")[0].style.height = '10px';
        }
        else {
        v_user_spans[i].parentNode.getElementsByTagName("img")[0].style.width = '7px';
        v_user_spans[i].parentNode.getElementsByTagName("img")[0].style.height = '7px';
        }

      break;
    }
  }
  for (var i = 0; i < h_user_spans.length; i++) {
    if (h_user_spans[i].getAttribute('dn') == name) {
      h_user_spans[i].parentNode.getElementsByTagName("img")[0].src = h_img;
      break;
    }
  }
}
' keys is newline-separated; blank lines are skipped.
function changeuserstatusingroupbatch(keys, name, h_img, v_img, voice) {
  if (!keys) return;
  var keyArr = keys.split('\n');
  for (var k = 0; k < keyArr.length; k++) {
    var key = keyArr[k];
    if (!key) continue;
    ' Each key is wrapped separately so one broken pane does not stop updates to the rest.
    try {
      changeuserstatusingroup(key, name, h_img, v_img, voice);
    } catch (e) { }
  }
}
' Replaces the network-N class on the pane's network icon and sets its tooltip; the icon must
' exist when the pane does.
function changenetworkicon(key, networkid, networkname) {
  var par = document.getElementById('chat_' + key);
  if (par) {
    var networkicon = getElementsByClassName(par, 'network-icon')[0];
    var networkclass = networkicon.className;
    ' Removes the substrings network-0 through network-16 before adding network-<networkid>.
    for (var i=0;i<=16; i++){
      networkclass = networkclass.replace('network-' + i, '');
    }
    networkicon.className = networkclass + ' ' + 'network-' + networkid;
    networkicon.title = networkname;
  }
}
' Updates the tab's status and name classes with the tab style, then the pane's status class with
' the body style and its label text.
function userstatuschange(key, newstatus, tabstatusclassname, bodystatusclassname) {
  var par = document.getElementById('tab_' + key);
  if(par){
    var ustatus = getElementsByClassName(par, 'user-status')[0];
    if(ustatus){
      ustatus.className = replaceuserstatus(ustatus.className, tabstatusclassname);
    }
    var username = getElementsByClassName(par, 'user-name')[0];
    if(username){
      username.className = replaceuserstatus(username.className, tabstatusclassname);
    }
  }
  var chatpane = document.getElementById('chat_' + key);
  if(chatpane){
    ustatus = getElementsByClassName(chatpane, 'user-status')[0];
    ustatus.className = replaceuserstatus(ustatus.className, bodystatusclassname);
    var ustatuslabel = getElementsByClassName(chatpane, 'user-status-label')[0];
    ustatuslabel.innerHTML = newstatus;
  }
}
' Removes the first occurrence of each of the five status icon classes and appends the new one.
' Example: "user-status useronline-icon" with "useroffline-icon" becomes "user-status
' useroffline-icon".
function replaceuserstatus(statusclass, statusclassname) {
  statusclass = statusclass.replace("useronline-icon", '');
  statusclass = statusclass.replace("useroffline-icon", '');
  statusclass = statusclass.replace("useridle-icon", '');
  statusclass = statusclass.replace("useronline-m-icon", '');
  statusclass = statusclass.replace("useroffline-m-icon", '');
  statusclass = statusclass + ' ' + statusclassname;
  return statusclass;
}
' True when name is the first member in either list, by exact dn.
function checkfirstgroupchatuser(key,name) {
   var v_users = document.getElementById('gc_v_' + key);
   var h_users = document.getElementById('gc_h_' + key);
  var h_users_ul = getElementsByClassName(h_users, 'user-list')[0];
  var v_user_spans = getElementsByClassName(v_users, 'dname');
  var h_user_spans = getElementsByClassName(h_users_ul, 'dname');
  if(v_user_spans.length > 0){
    if (v_user_spans[0].getAttribute('dn')==name){
      return true;
    }
  }
  if(h_user_spans.length > 0){
    if ( h_user_spans[0].getAttribute('dn')==name){
      return true;
    }
  }
  return false;
}
' Reflows the strip through tabSet.refreshState, then re-measures the active pane's member strip.
function resizechattabs() {
tabSet.refreshState();
resizeactivegchatuserlist();
return;
try{
  var par = document.getElementById("chattabs");
  var lielements = getElementsByClassName(par, "tab");
  var li;
  var hiddenusers = getElementsByClassName(document, "hidden-more-tab-users")[0];
  var moretab = getElementsByClassName(par, "more-tab")[0];
  var key;
  hiddenusers.innerHTML = '';
  for (var i = 0; i < lielements.length ; i++) {
    li = lielements[i];
    if (li.className.indexOf('tab') == -1) continue;
    li.className = li.className.replace("hidden-tab", "");

    if (li.className == 'more-tab') {
      continue;
    }
    if (li.offsetTop > 0) {
      if (li.className.indexOf('active') > -1) { //check its active tab or not
        var prevli = lielements[i - 1];
        par.insertBefore(li, prevli); //if active tab, insert to previous position
        prevli.className = prevli.className + ' ' + 'hidden-tab';
        key = prevli.id.replace("tab_", "");
        addusertohiddentabs(key, getElementsByClassName(prevli, "user-name")[0].innerHTML, isnewmsgexists(prevli));
        continue;
      }
      li.className = li.className + ' ' + 'hidden-tab';
      key = li.id.replace("tab_", "");
      addusertohiddentabs(key, getElementsByClassName(li, "user-name")[0].innerHTML, isnewmsgexists(li));
    }
  }
  togglemoretab();
  //if (hiddenusers.getElementsByTagName("li").length == 0) {
   // moretab.style.display = 'none';
  //} else {
//    moretab.style.display = 'block';
  //}
  resizeactivegchatuserlist();
  }catch(err){
  }
}
' Shows the more-tab item only when the hidden-users list has entries, then updates its alert
' image.
function togglemoretab() {
  var par = document.getElementById("chattabs");
  var moretab = getElementsByClassName(par, "more-tab")[0];
  var hiddenusers = getElementsByClassName(document, "hidden-more-tab-users")[0];
  if (hiddenusers.getElementsByTagName("li").length == 0) {
    moretab.style.display = 'none';
  } else {
    moretab.style.display = 'block';
  }
  togglehiddenmoretabsalert();
}
' Adds an overflow entry htab_<key> whose click selects that tab; the badge starts visible when
' newmessage is truthy.
function addusertohiddentabs(key, name, newmessage) {
  var hiddenusers = getElementsByClassName(document, "hidden-more-tab-users")[0];
  var liuser = document.createElement("li");
  liuser.id = 'htab_' + key;
  liuser.setAttribute("onclick", "javascript:selecthiddentab(this, '" + key + "')");
  //liuser.innerHTML = '<span class="name">' + name + '</span><span class="new-message" style="display:' + (newmessage ? 'block' : 'none') +'"></span>';
  liuser.innerHTML = '<span class="name">' + name + '</span><div class="tab-badge" style="display:' + (newmessage ? 'block' : 'none') +'"><div class="tab-badge-num"></div></div>';
  hiddenusers.appendChild(liuser);  //append name to hidden user tab
}
' Brings a tab from the overflow into view by exchanging it with a visible inactive tab, then
' selects it; if every tab fits in the strip, nothing happens, not even selection.
function selecthiddentab(that, key) {
  var par = document.getElementById("chattabs");
  var scrollinner = getElementsByClassName(par, 'scroll_tab_inner')[0];
  var lielements = getElementsByClassName(par, "tab");
  var li;
  var selli = document.getElementById('tab_' + key);
  var innerwidth = scrollinner.offsetWidth;
  var matched = false;
  var prevli;
  var i;
  var scrollleft = scrollinner.scrollLeft;
  var tabwidth = 0;
  innerwidth = innerwidth + scrollleft;
  for (i = 0; i < lielements.length ; i++) {
    li = lielements[i];
    tabwidth = tabwidth + li.offsetWidth;
    ' Cumulative widths give each tab's right edge. Example: a 600px viewport at scrollLeft 0 with
    ' four 200px tabs reaches 800 > 600 on the fourth, so a tab is hidden.
    if (tabwidth < scrollleft || tabwidth > innerwidth) { //check hidden tabs available or not
      matched = true;
      break;
    }
  }
  if (matched == false) return;
  ' A badge-free visible tab is preferred; otherwise any visible inactive tab is taken.
  prevli = getinactivetab(key);
  if (prevli) {
    swapelements(prevli, selli);
  } else {
    prevli = getinactivetab(key, true);
    swapelements(prevli, selli);
  }
  selectchattab(key);
}
' Shows or hides the overflow list.
function showhiddenmoretabs(isshow) {
  var hiddentabs = getElementsByClassName(document, 'hidden-more-tab')[0];
  if(!hiddentabs) return;
  if (isshow) {
    hiddentabs.style.display = 'block';
  } else {
    hiddentabs.style.display = 'none';
  }
}
' Toggles on the inline value, so an unset display counts as shown and is hidden first.
function togglehiddenmoretabs() {
  var hiddentabs = getElementsByClassName(document, 'hidden-more-tab')[0];
  if(!hiddentabs) return;
  if (hiddentabs.style.display == 'none') {
    hiddentabs.style.display = 'block';
  } else {
    hiddentabs.style.display = 'none';
  }
}
' A tab marked hidden-tab is brought in through its overflow entry; any other tab is selected
' directly.
function activetab(key) {
  var tab = document.getElementById('tab_' + key);
  if (tab.className.indexOf('hidden-tab') > -1) {
    var htab = document.getElementById('htab_' + key);
    selecthiddentab(htab, key);
  }else{
    selectchattab(key);
  }
}
' Same behavior as showhiddenmoretabs under another name.
function showmoretabs(isshow) {
  var hiddentabs = getElementsByClassName(document, 'hidden-more-tab')[0];
  if(!hiddentabs) return;
  if (isshow) {
    hiddentabs.style.display = 'block';
  } else {
    hiddentabs.style.display = 'none';
  }
}
' Empties the chat's messages, drops the floating date header, resets the body's overflow style
' and removes latest-msg from the panel body; overlay_<key> must exist.
function clearbody(key) {
  var ele = document.getElementById('overlay_' + key);
  ele.innerHTML = '';
  cleardateheader();
  ele = document.getElementById('cb_' + key);
  if(ele){
    setoverflowchatpanel(ele);
  }
  removeclasspanelbody(key, 'latest-msg');
}
' Removes the single floating date header, if any.
function cleardateheader() {
  var ele = document.getElementById('dateheader'); //remove header
  if (ele) ele.remove();
}
' Empties the gallery and resets the body's overflow style; gallery_<key> must exist.
function galleryclearbody(key) {
  var ele = document.getElementById('gallery_' + key);
  ele.innerHTML = '';
  cleardateheader();
  ele = document.getElementById('cb_' + key);
  if(ele){
    setoverflowchatpanel(ele);
  }
}
' "1" when the gallery has any markup, "0" otherwise.
function havegallerycontent(key) {
  var ele = document.getElementById('gallery_' + key);
  if(ele.innerHTML != ''){
    return "1";
  }else{
    return "0";
  }
}
' Returns undefined when the id is missing.
function getscrolltop(id){
  var ele = document.getElementById(id);
  if(ele){
    return ele.scrollTop;
  }
}
' After moving, the overflow style is re-evaluated for the new content height.
function setscrolltop(id, top){
  var ele = document.getElementById(id);
  if(ele){
    ele.scrollTop = top;
    setoverflowchatpanel(ele);
  }
}
' Smooth-scrolls the element to the bottom edge of view, then resets the chat body's horizontal
' scroll; the element must exist.
function smoothscrolltoelement(id, key) {
  var ele = document.getElementById(id);
  ele.scrollIntoView({ behavior: "smooth", block: "end"});
    
  ele = document.getElementById('cb_' + key);
    if(ele){
    if(ele.scrollLeft > 0) {
      ele.scrollLeft = 0;
    }
    setoverflowchatpanel(ele);
  }
}
' Jumps to the bottom now and again 100 ms later, then reports the key (id without 'cb_') to the
' host.
function scrolltobottombodyclick(id) {
  var ele = document.getElementById(id);
  if(ele){
    ele.scrollTop = ele.scrollHeight - ele.clientHeight;
    ' The second pass reaches the bottom again if content grew during the delay.
    setTimeout(function () {
      ele.scrollTop = ele.scrollHeight - ele.clientHeight;
      window.external.SetScrollPosition(id.replace('cb_',''));
    }, 100); //for animation chat
  }
}
' Holds the one pending delayed scroll of scrolltobottombody, so only the latest call's delayed
' scroll and host report run.
var SCROLLBOTTOMTIMEOUT = null;
function cancelscrolltobottombody(){
  if(SCROLLBOTTOMTIMEOUT){
    clearTimeout(SCROLLBOTTOMTIMEOUT);
    SCROLLBOTTOMTIMEOUT = null;
  }
}
' Same two-pass scroll as the click version with a 1000 ms delay, cancelling any earlier pending
' pass.
function scrolltobottombody(id) {
  var ele = document.getElementById(id);
  if(ele){
    ele.scrollTop = ele.scrollHeight - ele.clientHeight;
    cancelscrolltobottombody();
    ' The handle is cleared inside the timer so cancelscrolltobottombody knows nothing is pending.
    SCROLLBOTTOMTIMEOUT = setTimeout(function () {
      ele.scrollTop = ele.scrollHeight - ele.clientHeight;
      window.external.SetScrollPosition(id.replace('cb_',''));
      SCROLLBOTTOMTIMEOUT = null;
    }, 1000); //for animation chat

    setoverflowchatpanel(ele);
    
    //remove latest message button
    /*var orgid = id.replace('cb_','');
    var latestmsgdvid = 'e_' + orgid;
    var latestmsg = document.getElementById(latestmsgdvid);
    if(latestmsg){
      hideearliermsgloader(latestmsgdvid);
      removeclasspanelbody(orgid, 'latest-msg');
    }*/
  }
}
' Smooth-scrolls the gallery panel into view and fixes its overflow style; the panel must exist.
function galleryscrolltoelement(key) {
  var ele = document.getElementById('galleryinfo_' + key);
  ele.scrollIntoView({ behavior: "smooth", block: "end"});
  setoverflowchatpanel(ele);
}
' Two-pass bottom scroll with a 1000 ms delay and no cancellation of earlier timers.
function galleryscrolltobottombody(id) {
  var ele = document.getElementById(id);
  if(ele){
    ele.scrollTop = ele.scrollHeight - ele.clientHeight;
    setTimeout(function () {
      ele.scrollTop = ele.scrollHeight - ele.clientHeight;
      window.external.SetScrollPosition(id.replace('cb_',''));
    }, 1000); //for animation chat

    setoverflowchatpanel(ele);
  }
}

' Jumps to the top and re-evaluates overflow.
function scrolltotop(id) {
  var ele = document.getElementById(id);
  if(ele){
    ele.scrollTop = 0;
    setoverflowchatpanel(ele);
  }
}

' userScroll is cleared before moving so galleryscroll ignores the resulting scroll event.
function galleryscrolltotop(id) {
  var ele = document.getElementById(id);
  if(ele){
    userScroll=false;
    ele.scrollTop = 0;
    //setTimeout(function () {
    //  ele.scrollTop = 0;
    //}, 1000);
    setoverflowchatpanel(ele);
  }
}

' Sets overflowY to 'scroll' when content is taller than the box and 'auto' otherwise, writing
' only on change. Example: scrollHeight 900 over clientHeight 500 gives 'scroll'.
function setoverflowchatpanel(ele) {
  if (!ele) return;
  if (ele.scrollHeight > ele.clientHeight) {
    if (ele.style.overflowY.toLowerCase() != 'scroll') {
      ele.style.overflowY = 'scroll';
    }
  } else {
    if (ele.style.overflowY.toLowerCase() != 'auto') {
      ele.style.overflowY = 'auto';
    }
  }
}
' Looks in the tab, or in the pane when no tab exists, for the first of my-user-photo,
' croom-headerphoto or tab-hash and sets its src.
function changephoto(key, path) {
  var tab = document.getElementById('tab_' + key);
  if(!tab){
    tab = document.getElementById('chat_' + key); //popup view
  }
  if (tab) {
    var img = getElementsByClassName(tab, 'my-user-photo')[0];
    if(!img){
      img = getElementsByClassName(tab, 'croom-headerphoto')[0]; //popup view chatroom
    }
    if(!img){
      img = getElementsByClassName(tab, 'tab-hash')[0];
    }
    if (img) {
      img.src = path;
    }
    ' Also updates the pane's iphoto so the single view shows the new photo.
    tab = document.getElementById('chat_' + key); //popup view
    if (tab) {
      img = getElementsByClassName(tab, 'iphoto')[0]; //single view too update
      if (img) {
        img.src = path;
      }
    }
  }
}
' Only for an active tab or pane, finds the first photo image in priority order and passes its src
' to the host.
function viewuserprofile(key) {
  var tab = document.getElementById('tab_' + key);
  if(!tab){
    tab = document.getElementById('chat_' + key); //popup view
  }
  if (tab) {
    if (tab.className.indexOf('active') > -1) {
      var img = getElementsByClassName(tab, 'my-user-photo')[0];
      if(!img){
        img = getElementsByClassName(tab, 'croom-headerphoto')[0]; //popup view chatroom
      }
      if(!img){
        img = getElementsByClassName(tab, 'iphoto')[0]; //single view
      }
      if(!img){
        img = getElementsByClassName(tab, 'tab-hash')[0];
      }
      if(img){
        window.external.OpenUserProfile(img.src);
      }
    }
  }
}
' val 1 shows the acknowledgement icon, any other value hides it.
function showack(key, val) {
  var par = document.getElementById('chat_' + key);
  var ack = getElementsByClassName(par, 'chat-ack')[0];
  if(!ack) return;
  if (val == 1) {
    ack.style.display = 'block';
  } else {
    ack.style.display = 'none';
  }
}
' val 1 shows the add-user icon, any other value hides it.
function showadduser(key, val) {
  var par = document.getElementById('cti_' + key);
  var adduser = getElementsByClassName(par, 'chat-add-user')[0];
  if(!adduser) return;
  if (val == 1) {
    adduser.style.display = 'block';
  } else {
    adduser.style.display = 'none';
  }
}
' Fits the horizontal member strip into the header: hides members that do not fit and shows "and N
' more".
function resizegchatuserlist(key) {
  var cpanel= document.getElementById('chat_' + key);
  if (!cpanel) return;
  var morespan;
  var h_users = document.getElementById('gc_h_' + key);
  if(!h_users) return;
  var taskstatus = document.getElementById('gc_st_' + key);
  var par = h_users.parentNode;
  var assignee = getElementsByClassName(par, 'task-assignee')[0];
  var filtertab = getElementsByClassName(par, 'filter-tab-containter')[0];
  var awidth = 0;
  ' Widths of the assignee, task status and filter tab are summed; the strip gets the parent width
  ' minus that sum minus 180px.
  if (assignee) {
    awidth = assignee.offsetWidth;
  }
  if (taskstatus) {
    awidth += taskstatus.offsetWidth;
  }
  if (filtertab) {
    awidth += filtertab.offsetWidth;
  }
  //h_users.style.maxWidth  = (par.offsetWidth - awidth - 180) + 'px';
  h_users.style.width  = (par.offsetWidth - awidth - 180) + 'px';

  var h_users_ul = getElementsByClassName(h_users, 'user-list')[0];
  var spans = getElementsByClassName(h_users_ul, "dname");
  morespan = getElementsByClassName(cpanel, "h-more-user-count")[0];
        
  var span, totw = 0, parw = 0;
  var hideusercount = 0;
  var totusers = spans.length;
  var visibleusercount = 0;

  parw = h_users.clientWidth;
  ' Rows are unhidden first so their natural widths can be measured.
  for (var j = 0; j < spans.length; j++) {
    spans[j].parentNode.className = '';
  }
  ' Shown before measuring so its width is real during the fit below.
  morespan.style.display = 'block';
  for (var j = 0; j < totusers; j++) {
    span = spans[j];
    totw += span.parentNode.clientWidth;
    ' At the first member that overflows, the code walks back to find how many fit beside the more
    ' label.
    if (totw > parw) {
      morespan.innerHTML = ' and ' + (totusers - j) + ' more';
      var k, temptotw = totw;

      ' Each step removes member k's width and stops once the rest plus the label plus 5px fits.
      ' Example: width 300, members 100px, label 60: k=3 leaves 300 (365 > 300, continue), k=2
      ' leaves 200 (265 fits), so members 0 and 1 stay.
      for (k = j; k > 0;k--){ //find out which one suitable with more span
        temptotw = temptotw - spans[k].parentNode.clientWidth;
        if (temptotw + morespan.clientWidth + 5 > parw) {
          continue;
        } else {
          break;
        }
      }
      ' k becomes the index of the last visible member; everything after it is hidden.
      k = k - 1;
      visibleusercount = k;
      for (var m = k + 1; m < totusers; m++) { //hide other users
        hideusercount += 1;
        spans[m].parentNode.className = 'hide';
      }
      //if(hideusercount == totusers){
        //h_users.style.display='none';
      //}else{
      //  h_users.style.display='';
      //}
      break;
      //hideusercount += 1;
      //spans[j - 1].parentNode.className = 'hide';
      //span.parentNode.className = 'hide';
    } else {
      span.parentNode.className = '';
    }
  }
  ' The label is shown only when some but not all members are hidden; otherwise it is emptied and
  ' hidden.
  if(morespan){
     if(hideusercount > 0 && totusers !=hideusercount){
       //hideusercount += 1;
      morespan.style.display = 'block';
      morespan.innerHTML = ' and ' + hideusercount + ' more';
    } else {
      morespan.innerHTML = '';
      morespan.style.display = 'none';
    }
  }
  ' visibleusercount is -1 when the walk-back reached k=0, meaning every member was hidden, so the
  ' strip collapses to zero width.
  if (visibleusercount < 0) {
    h_users.style.width = '0px'; //all users hide, set width to 0
  }
}
' Re-measures the member strip of the first active pane, then returns.
function resizeactivegchatuserlist() {
  var chatpanels = getElementsByClassName(document, "chat-pane");
  if(!chatpanels) return;
  var cpanel;
  var key;
  var morespan;
  for (var i = 0; i < chatpanels.length ; i++) {
    cpanel = chatpanels[i];
    ' Inactive panes are skipped because their sizes cannot be measured while hidden.
    if (cpanel.className.indexOf('active') == -1) continue;
    key = cpanel.id.replace("chat_", "");
    resizegchatuserlist(key);
    /*var h_users = document.getElementById('gc_h_' + key);
    if(!h_users) return;
    var h_users_ul = getElementsByClassName(h_users, 'user-list')[0];
    var spans = getElementsByClassName(h_users_ul, "dname");
    morespan = getElementsByClassName(cpanel, "h-more-user-count")[0];
        
    var span, totw = 0, parw = 0;
    var hideusercount = 0;
    var totusers = spans.length;
    parw = h_users.clientWidth;
    for (var j = 0; j < spans.length; j++) {
      spans[j].parentNode.className = '';
    }
    for (var j = 0; j < totusers; j++) {
      span = spans[j];
      totw += span.parentNode.clientWidth;
      if (totw > parw) {
        morespan.innerHTML = ' and ' + (totusers - j) + ' more';
        var k, temptotw = totw;

        for (k = j-1; k > 0;k--){ //find out which one suitable with more span
          temptotw = temptotw - spans[k].parentNode.clientWidth;
          if (temptotw + morespan.clientWidth > parw) {
            continue;
          } else {
            break;
          }
        }
        for (var m = k; m < totusers; m++) { //hide other users
          hideusercount += 1;
          spans[m].parentNode.className = 'hide';
        }
        break;
        //hideusercount += 1;
        //spans[j - 1].parentNode.className = 'hide';
        //span.parentNode.className = 'hide';
      } else {
        span.parentNode.className = '';
      }
    }
    if(hideusercount > 0){
      //hideusercount += 1;
      morespan.style.display = 'block';
      morespan.innerHTML = ' and ' + hideusercount + ' more';
    } else {
      morespan.innerHTML = '';
      morespan.style.display = 'none';
    }*/
    return;
  }
}
' When a drag enters the active pane, the host is told the mouse left the tab, once; the "re"
' marker blocks repeats until drop or drag-leave clears it.
function dragenterchattab(key,e) {

    var tab = document.getElementById('tab_' + key);
       if (tab.className.indexOf('active') > -1 && tab.hasAttribute("re")===false) { //check its active tab or not
       tab.setAttribute("re", "1");
         window.external.MouseLeaveChatTab(key);
       }
        
   }
   ' Reports a drag entering the nav area, telling apart the strip's inner scroller from a tab.
   function dragenternavtab(e) {

      var x = e.clientX;     // Get the horizontal coordinate
      var y = e.clientY;
      ' Probes the element at the drag's x and y = 10, the tab strip row; only a class list that
      ' is exactly "scroll_tab_inner" counts as the scroller.
      var el= document.elementFromPoint(x, 10);
      var ff= el.classList;
      if (ff=="scroll_tab_inner") {
    window.external.DragEnterNavTab();
    }else{
    window.external.DragEnterNavChatTab();
      }
   }
      function dragleavenavtab(e) {
         var x = e.clientX;     // Get the horizontal coordinate
      var y = e.clientY;
      var el= document.elementFromPoint(x, 10);
      var ff= el.classList;
      if (ff=="scroll_tab_inner") {
    window.external.DragLeaveNavTab();
    }else{
    window.external.DragLeaveNavChatTab();
      }
   }
' preventDefault on dragover is what lets the pane accept a drop.
function dragchattab(key,e) {

  //  e.stopPropagation();
    e.preventDefault();
   //window.external.MouseLeaveChatTab(key);
     //  var tab = document.getElementById('tab_' + key);
 //    if (tab.className.indexOf('active') == -1) { //check its active tab or not
     // selectchattab(key);
   //  window.external.MouseLeaveChatTab(key);
  //   }
 }
 ' Clears the drag marker and hands the drop to the host.
 function dropchattab(key,e) {
    //e.stopPropagation();
    e.preventDefault();
       var tab = document.getElementById('tab_' + key);
      if (tab.hasAttribute("re")) {
     tab.removeAttribute("re");
     }
     window.external.DropChatTab(key);
 }
 ' Clears the drag marker and tells the host the drag left.
 function dragleavechattab(key,e) {
     e.preventDefault();
    var tab = document.getElementById('tab_' + key);
      if (tab.hasAttribute("re")) {
     tab.removeAttribute("re");
    
     }
    window.external.DragLeaveChatTab(key);
 }
' Allows drops onto the group member area.
function draggcuser(key,e) {
    //e.stopPropagation();
    e.preventDefault();
 
 }
 ' Takes the dropped text and sends the part before the first ">D>" to the host. Example:
 ' "ann>D>rest" passes "ann".
 function dropgcuser(key,e) {

    //e.stopPropagation();
    e.preventDefault();
    var data = event.dataTransfer.getData("Text");
    ' Data is read from the global event object, not the e parameter.
    var res = data.split(">D>");
   window.external.DropGroupChatUser(key,res[0]);
 }

' val 1 shows the tab's close icon, any other value hides it.
function showcloseicon(key, val) {

  var tab = document.getElementById('tab_' + key);
  var close = getElementsByClassName(tab, 'close')[0];
  if (val == 1) {
    close.style.display = 'block';
  } else {
    close.style.display = 'none';
  }
  
}
' Decides from cumulative tab widths whether tab_<key> is visible in the scrolled strip; false
' when the key is not found.
function isvisiblearea(key) {
  var par = document.getElementById("chattabs");
  var lielements = getElementsByClassName(par, "tab");
  var scrollinner = getElementsByClassName(par, 'scroll_tab_inner')[0];
  var innerwidth = scrollinner.offsetWidth;
  var li;
  var tabwidth = 0;
  var scrollleft = scrollinner.scrollLeft;
  var isvisible = false;
  var tabcalcwidth = 0;
      
  key = 'tab_' + key;
  innerwidth = innerwidth  + scrollleft;
  for (var i = 0; i < lielements.length ; i++) {
    li = lielements[i];
    tabwidth = tabwidth + li.offsetWidth;
    ' A badged tab must have its left edge inside the view; an unbadged one only needs its right
    ' edge past scrollLeft.
    if (li.id == key) {
      if (isnewmsgexists(li)) {
        tabcalcwidth = tabwidth - li.offsetWidth;
      } else {
        tabcalcwidth = tabwidth;
      }
      ' The visible range runs from scrollLeft to scrollLeft plus the strip width.
      if (tabcalcwidth >= scrollleft && tabwidth <= innerwidth) {
        isvisible = true;
      }else{
        var diff = tabwidth - innerwidth;
        ' A tab cut off on the right by less than its own width still counts. Example: view ends
        ' at 600, tab 150px wide ends at 650, diff 50 < 150, so it is visible.
        if (diff > 0 && diff  < li.offsetWidth) {
          isvisible = true;
        }
      }
      break;
    }
  }
  return isvisible;
}
' Returns the first tab other than curkey lying fully in view, not active and, unless the flag is
' set, without a badge; null otherwise.
function getinactivetab(curkey, noneedchknewmsgexists) {
  if (noneedchknewmsgexists == undefined) {
    noneedchknewmsgexists = false;
  }
  var par = document.getElementById("chattabs");
  var lielements = getElementsByClassName(par, "tab");
  var scrollinner = getElementsByClassName(par, 'scroll_tab_inner')[0];
  var innerwidth = scrollinner.offsetWidth;
  var li;
  var tabwidth = 0;
  var scrollleft = scrollinner.scrollLeft;
  var curid = 'tab_' + curkey;

  innerwidth += scrollleft;
  for (var i = 0; i < lielements.length ; i++) {
    li = lielements[i];
    tabwidth  = tabwidth + li.offsetWidth;
    if (li.id == curid) continue;
    ' Fully visible means left edge at or after scrollLeft and right edge within the view.
    if ((tabwidth-li.offsetWidth) >= scrollleft && tabwidth <= innerwidth) {
      if (li.className.indexOf('active') == -1) { //check its active tab or not
        if (isnewmsgexists(li) == false || noneedchknewmsgexists) {
          return li;
        }
      }
    }
  }
  return null;
}
' Mirror of getinactivetab that searches tabs not fully in view.
function getinactivetabfromhiddenarea(curkey, noneedchknewmsgexists) {
  if (noneedchknewmsgexists == undefined) {
    noneedchknewmsgexists = false;
  }
  var par = document.getElementById("chattabs");
  var lielements = getElementsByClassName(par, "tab");
  var scrollinner = getElementsByClassName(par, 'scroll_tab_inner')[0];
  var innerwidth = scrollinner.offsetWidth;
  var li;
  var tabwidth = 0;
  var scrollleft = scrollinner.scrollLeft;
  var curid = 'tab_' + curkey;

  innerwidth += scrollleft;
  for (var i = 0; i < lielements.length ; i++) {
    li = lielements[i];
    tabwidth = tabwidth + li.offsetWidth;
    if (li.id == curid) continue;
    ' The negated visibility test selects tabs partly or wholly outside the strip.
    if (!((tabwidth - li.offsetWidth) >= scrollleft && tabwidth <= innerwidth)) {
      if (li.className.indexOf('active') == -1) { //check its active tab or not
        if (isnewmsgexists(li) == false || noneedchknewmsgexists) {
          return li;
        }
      }
    }
  }
  return null;
}
' Re-keys a chat: renames tab_, chat_, cb_, overlay_ and cti_ ids, rebuilds the handler strings
' that embed the key and replaces the tab and top-icon markup.
function changeuserkey(oldkey, newkey, html, topiconshtml) {
  var tab = document.getElementById("tab_" + oldkey);
  if (tab) {
    tab.id = 'tab_' + newkey;
    tab.innerHTML = html;
    tab.setAttribute("onmouseover", "javascript:showcloseicon('" + newkey + "', 1)");
    tab.setAttribute("onmouseout", "javascript:showcloseicon('" + newkey + "', 0)");
  }
  var chattab = document.getElementById("chat_" + oldkey);
  if (chattab) {
    chattab.id = 'chat_' + newkey;
    chattab.setAttribute("ondragenter", "javascript:dragenterchattab('" + newkey + "', event)");
    chattab.setAttribute("ondragover", "javascript:dragchattab('" + newkey + "', event)");
    chattab.setAttribute("ondragleave", "javascript:dragleavechattab('" + newkey + "', event)");
    chattab.setAttribute("ondrop", "javascript:dropchattab('" + newkey + "', event)");
  }
  var chatbody = document.getElementById("cb_" + oldkey);
  if (chatbody) {
    chatbody.id = 'cb_' + newkey;
  }
  var overlay = document.getElementById("overlay_" + oldkey);
  if (overlay) {
    overlay.id = 'overlay_' + newkey;
  }
  var topicons = document.getElementById("cti_" + oldkey);
  if (topicons) {
    topicons.id = 'cti_' + newkey;
    topicons.innerHTML = topiconshtml;
  }
}
' Exchanges id, content, class and hover handlers between two tab nodes in place, so the chats
' change slots while the nodes stay where they are; other attributes stay with their node.
function swapelements(a, b) {
  var a_id = a.id;
  var b_id = b.id;
  var a_html = a.innerHTML;
  var b_html = b.innerHTML;
  var a_class = a.className;
  var b_class = b.className;
  var a_mouseover = a.getAttribute("onmouseover");
  var b_mouseover = b.getAttribute("onmouseover");
  var a_mouseout = a.getAttribute("onmouseout");
  var b_mouseout = b.getAttribute("onmouseout");

  a.innerHTML = b_html;
  b.innerHTML = a_html;
  a.id = b_id;
  b.id = a_id;
  a.className = b_class;
  b.className = a_class;
  ' Handlers are exchanged only when b has them.
  if (b_mouseover) {
    a.setAttribute("onmouseover", b_mouseover);
    b.setAttribute("onmouseover", a_mouseover);
  }
  if (b_mouseout) {
    a.setAttribute("onmouseout", b_mouseout);
    b.setAttribute("onmouseout", a_mouseout);
  }
}
' True when the element holds a tab-badge with inline display 'block'.
function isnewmsgexists(li) {
  var isexists = false;
  var newmsg = getElementsByClassName(li, "tab-badge")[0];
  if (newmsg) {
    if (newmsg.style.display == 'block') {
      isexists = true;
    }
  }
  return isexists;
}
' Flags the left arrow when a badged tab ends before scrollLeft and the right arrow when a badged
' tab ends past the visible right edge.
function togglescrolltabsalert() {
  var par = document.getElementById("chattabs");
  var lielements = getElementsByClassName(par, "tab");
  var scrollleft = getElementsByClassName(par, "scroll_tab_left_button")[0];
  var scrollright = getElementsByClassName(par, "scroll_tab_right_button")[0];
  var scrollinner = getElementsByClassName(par, 'scroll_tab_inner')[0];
  var innerwidth = scrollinner.offsetWidth;
  var li;
  var tabwidth = 0;
  var scrollinnerleft = scrollinner.scrollLeft;

  innerwidth = innerwidth + scrollinnerleft;
  if (scrollleft) {
    scrollleft.className = scrollleft.className.replace('alert', '');
    for (var i = 0; i < lielements.length ; i++) {
      li = lielements[i];
      tabwidth = tabwidth + li.offsetWidth;
      ' Right edge before scrollLeft means the tab is entirely off to the left.
      if (tabwidth < scrollinnerleft) {
        if (isnewmsgexists(li)) {
          scrollleft.className = scrollleft.className + ' alert';
          break;
        }
      }
    }
  }
  if (scrollright) {
    tabwidth = 0;
    scrollright.className = scrollright.className.replace('alert', '');
    for (var i = 0; i < lielements.length ; i++) {
      li = lielements[i];
      tabwidth = tabwidth + li.offsetWidth;
      ' Right edge past the view means the tab is at least partly off to the right.
      if (tabwidth > innerwidth) {
        if (isnewmsgexists(li)) {
          scrollright.className = scrollright.className + ' alert'
          break;
        }
      }
    }
  }
}
' Switches the more-tabs image between its notify and plain versions, depending on whether any
' overflow entry shows a badge.
function togglehiddenmoretabsalert() {
  var hiddenusers = getElementsByClassName(document, "hidden-more-tab-users")[0];
  var newmsgs = getElementsByClassName(hiddenusers, "tab-badge");
  var isnewmsgexists = false;
  var span;
  for (var i = 0; i < newmsgs.length ; i++) {
    span = newmsgs[i];
    if (span.style.display == 'block') {
      isnewmsgexists = true;
      break;
    }
  }
  var par = document.getElementById("chattabs");
  var moretablink = getElementsByClassName(par, "more-tab-link")[0];
  if(!moretablink) return;
  var moreimg = moretablink.getElementsByTagName("img")[0];
  if (isnewmsgexists) {
    //moretablink.className = 'more-tab-link alert';
    moreimg.src = moreimg.src.replace('align_justify_36.png', 'align_justify_notify_36.png');
  } else {
    //moretablink.className = 'more-tab-link';
    moreimg.src = moreimg.src.replace('align_justify_notify_36.png', 'align_justify_36.png');
  }
}
' True when any tab carries the hidden-tab class.
function checkhiddentabexists() {
  var par = document.getElementById("chattabs");
  var lielements = getElementsByClassName(par, "tab");
  var li;
  var matched = false;
  var i;
  for (i = 0; i < lielements.length ; i++) {
    li = lielements[i];
    if (li.className.indexOf('hidden-tab') > -1) {
      matched = true;
      break;
    }
  }
  return matched;
}
' Finds an element by id inside overlay_<key> even when several chats contain the same id; the
' attribute selector returns every copy, unlike getElementById.
function getelementbyquery(key, id) {
  var elms = document.querySelectorAll("[id='" + id + "']");
  var ele;
  var parele;

  ' Walks each copy's ancestors and returns the first one under this chat's overlay; undefined
  ' when none is.
  for (var i = 0; i < elms.length; i++) {
    parele = elms[i].parentElement;
    while (parele) {
      if (parele.id == 'overlay_' + key) {
        return elms[i];
      }
      parele = parele.parentElement;
    }
    /*if (elms[i].parentNode.id == 'overlay_' + key) {
      ele = elms[i];
      break;
    }*/
  }
  return ele;
}
' Same lookup for the gallery, but only direct children of gallery_<key> count.
function getgalleryelementbyquery(key, id) {
  var elms = document.querySelectorAll("[id='" + id + "']");
    var ele;
  for (var i = 0; i < elms.length; i++) {
    if (elms[i].parentNode.id == 'gallery_' + key) {
      ele = elms[i];
      break;
    }
  }
     return ele;
}                                                                                                                                                                                                         
' Returns 1 when the id exists under this chat's overlay at any depth, else 0.
function haselementbyquery(key, id) {
  var elms = document.querySelectorAll("[id='" + id + "']");
  var parele;
  var isexists = 0;

  for (var i = 0; i < elms.length; i++) {
    parele = elms[i].parentElement;
    while (parele) {
      if (parele.id == 'overlay_' + key) {
        return 1;
      }
      parele = parele.parentElement;
    }
    /*if (elms[i].parentNode.id == 'overlay_' + key || elms[i].parentNode.className == 'next_message_container') {
      isexists = 1;
      break;
    }*/
  }
  return isexists;
}
' Returns 1 when the id is a direct child of gallery_<key>, else 0.
function hasgalleryelementbyquery(key, id) {
   var elms = document.querySelectorAll("[id='" + id + "']");
  var isexists = 0;
  for (var i = 0; i < elms.length; i++) {
    if (elms[i].parentNode.id == 'gallery_' + key) {
        isexists = 1;
      break;
    }
  }
  return isexists;
}
' Handle of the single badge interval; startbadge clears the previous one before setting a new
' one.
var INTERVAL_BLINKCHAT = 0;
' Every call restarts the 2000 ms cycle from now.
function startbadge() {
  stopbadge();
  INTERVAL_BLINKCHAT = setInterval(updatebadge, 2000);
}
function stopbadge() {
  clearInterval(INTERVAL_BLINKCHAT);
}
' On each tick, every new-message badge gets a fresh tab-badge-num element as its first child; the
' interval stops itself when no badge is left.
function updatebadge() {
  var badges = getElementsByClassName(document, 'tab-badge-new');
  if (badges.length == 0) {
    stopbadge();
    return;
  }
  var badge;
  for (var i = 0; i < badges.length; i++) {
    badge = badges[i];
    ' The old number element is removed only when the first child has exactly that class.
    var badgeChild = badge.children[0];
    if (badgeChild.className == 'tab-badge-num')
      badge.removeChild(badge.children[0]);

    badgeNum = document.createElement('div');
    badgeNum.setAttribute('class', 'tab-badge-num');
    //badgeNum.innerText = alertNum;
    var insertedElement = badge.insertBefore(badgeNum, badge.firstChild);
  }
  //var arrowleft = getElementsByClassName(document, 'scroll_tab_left_button')[0];
  //badgetabarrow(arrowleft);
  //var arrowright = getElementsByClassName(document, 'scroll_tab_right_button')[0];
  //badgetabarrow(arrowright);

}
' Alternates an alerted arrow between arrow-badge and arrow-badge2 on each call.
function badgetabarrow(ele){
  if(ele){
    if(ele.className.indexOf('alert') > -1){
      if(ele.className.indexOf('arrow-badge2') > -1){
        ele.className = ele.className.replace(' arrow-badge2', '');
        ele.className = ele.className + ' arrow-badge';
      }else{
        ele.className = ele.className.replace(' arrow-badge', '');
        ele.className = ele.className + ' arrow-badge2';
      }
    }
  }
}
' Sets the title as HTML in the tab's user-name, or in the pane's name element when no tab exists.
function changetitle(key, title) {
  var tab = document.getElementById('tab_' + key);
  var uname;
  if (tab) {
    uname = getElementsByClassName(tab, 'user-name')[0];
    if (uname) uname.innerHTML = title;
  } else {
    tab = document.getElementById('chat_' + key);
    if (tab) {
      uname = getElementsByClassName(tab, 'name')[0];
      if (uname) uname.innerHTML = title;
    }
  }
}
' Re-keys a plugin tab and its pane, replacing the tab markup and handlers; the pane must exist
' once the tab does.
function updateplugintab(oldkey, newkey, title, html) {
  var tab = document.getElementById('tab_' + oldkey);
  if (!tab) return;
  tab.id = 'tab_' + newkey;
  tab.innerHTML = html;
  tab.setAttribute("onmouseover", "javascript:showcloseicon('" + newkey + "', 1)");
  tab.setAttribute("onmouseout", "javascript:showcloseicon('" + newkey + "', 0)");

  var chat = document.getElementById('chat_' + oldkey);
  chat.id = 'chat_' + newkey;
  changetitle(newkey, title);
}
' Returns the description's text, or an empty string when the message or description is missing.
function getfiledescription(key) {
  var par = document.getElementById('c_' + key);
  var html = '';
  if (par) {
    var desc = getElementsByClassName(par, 'file-description')[0];
    if (desc) {
      //html =desc.innerHTML;
      html =desc.innerText;
    }
  }
  return html;
}
' '1' when the message holds a workflow element, else '0'.
function isworkflowfile(key) {
  var par = document.getElementById('c_' + key);
  if (par) {
    var workflow = getElementsByClassName(par, 'workflow')[0];
    if (workflow) {
      return '1';
    }
  }
  return '0';
}
' Sets the src of every element with the given class.
function changeloadicon(classname, newpath){
  var imgs = getElementsByClassName(document, classname);
  for (var i=0 ; i<imgs.length; i++){
    imgs[i].src = newpath;
  }
}
' Single pending hide timer for the user-notify label, so a new message restarts the 3 s window.
var USERNOTIFYTIMER;
function showusernotification(text) {
	var notifylabel = document.getElementById("user-notify");
	notifylabel.innerHTML = text;
	notifylabel.style.display = 'block';
	clearTimeout(USERNOTIFYTIMER);
	USERNOTIFYTIMER = setTimeout(function () {
		notifylabel.style.display = 'none';
	}, 3000);
}
function hideusernotification() {
	var notifylabel = document.getElementById("user-notify");
	if(notifylabel){
		notifylabel.style.display = 'none';
	}
}
' Accepts a call for the active chat, passing empty strings for the two middle arguments.
function voicevideoaccept(type) {
	window.external.AcceptVideoVoiceRequest(getactivechattabkey(), '', '', type);
}
function voicevideodecline() {
	window.external.CancelVideoVoiceRequest(getactivechattabkey(), '', '');
}
' Moves subject_<key> to be the overlay's first child, keeping it above inserted messages.
function movesubjecttotop(key) {
  var par = document.getElementById('overlay_' + key);
  if (!par) return;
  var subject = document.getElementById('subject_' + key);
  if (!subject) return;
  par.insertBefore(subject, par.childNodes[0]);
}
' Returns 0 when no subject exists.
function getsubjectheight(key) {
  var subject = document.getElementById('subject_' + key);
  if (!subject) return 0;
  return subject.offsetHeight;
}
' Removes every match of adclass from the panel body's class and then appends it once, so repeated
' calls keep a single copy.
function addclasspanelbody(key, adclass) {
  var chatbody = document.getElementById("chat_" + key);
  if (!chatbody) return;

  var panelbody = getElementsByClassName(chatbody, "panel-body")[0];
  if (!panelbody) return;
  ' adclass is used as a regex pattern, so it matches anywhere inside longer class names too.
  var re = new RegExp(adclass, "g");
  panelbody.className = panelbody.className.replace(re, '');
  panelbody.className = panelbody.className + ' ' + adclass;
}
function removeclasspanelbody(key, adclass) {
  var chatbody = document.getElementById("chat_" + key);
  if (!chatbody) return;

  var panelbody = getElementsByClassName(chatbody, "panel-body")[0];
  if (!panelbody) return;
  var re = new RegExp(adclass, "g");
  panelbody.className = panelbody.className.replace(re, '');
}
' When more than one today header is visible in the pane, hides the last one, so a single today
' header stays.
function hidelasttodayheader(key) {
  var par = document.getElementById('chat_' + key);
  if (!par) return;
  var todayheaders = getElementsByClassName(par, "todaydateheader");
  if (todayheaders.length == 0) return;
  var vcnt = 0;
  for (var i = 0; i < todayheaders.length; i++) {
    if (todayheaders[i].parentNode.style.display != 'none') {
      vcnt += 1;
    }
  }
  ' Example: two visible headers give vcnt 2, so the last one's row is hidden.
  if (vcnt > 1) {
    todayheaders[todayheaders.length - 1].parentNode.style.display = 'none'
  }
}
' Rebuilds date headers after the day changes: yesterday boxes with day 1, today boxes with day 0,
' then replays the scroll handler.
function changedayfinisheddateheader(key) {
  var par = document.getElementById('cb_' + key);
  if (!par) return;
  var yesterdaydateboxs = getElementsByClassName(par, "yesterdaydatebox");
  changedateheader(yesterdaydateboxs, 1);

  var todaydateheaders = getElementsByClassName(par, "todaydatebox");
  changedateheader(todaydateheaders, 0);

  manualscrollwindow(key);
}
' For each header box, its grandparent row is removed when hidden, or replaced with markup from
' the host built from its dt attribute.
function changedateheader(dateheaders, day) {
  if (!dateheaders) return;
  var dateheader, dashedline;
  var dt;
  for(i=0; i < dateheaders.length; i++){
    dateheader = dateheaders[i];
    ' The row two levels up is what carries the dt attribute and the display state.
    dashedline = dateheader.parentElement.parentElement; //dashedline
    if (dashedline) {
      if (dashedline.style.display == 'none') {
        dashedline.remove();
        continue;
      }
      dt = dashedline.getAttribute('dt');
      if (dt != '') {
        var html = window.external.GetDateHeader(dt, day);
        if(html != ''){
          dashedline.outerHTML = html;
        }
      }
    }
  }
}
' Replaces any existing quick-leave block in the pane with the new markup.
function addquickleave(key, html) {
  var par = document.getElementById('chat_' + key);
  var quickleave = getElementsByClassName(par, "quick-leave-request")[0];
  if (quickleave) {
    quickleave.remove();
  }
  par.insertAdjacentHTML('beforeend', html);
}
function removequickleave(key) {
  var par = document.getElementById('chat_' + key);
  var quickleave = getElementsByClassName(par, "quick-leave-request")[0];
  if (quickleave) {
    quickleave.remove();
  }
}
' Appends an answer to leave-answers; the quick-leave block must exist.
function addquickleaveanswer(key, html) {
  var par = document.getElementById('chat_' + key);
  var quickleave = getElementsByClassName(par, "quick-leave-request")[0];
  var notifydetail = getElementsByClassName(quickleave, "notify-detail")[0];
  var leaveanswers = getElementsByClassName(notifydetail, "leave-answers")[0];
  leaveanswers.innerHTML += html;
}
' Returns "typeid||duration||sdate||fdate||stime||ftime||reason"; the type id is the part before
' "_" in the leave-types select value, and a missing duration or reason leaves empty fields.
function getquickleavedetails(key) {
  var par = document.getElementById('chat_' + key);
  var quickleave = getElementsByClassName(par, "quick-leave-request")[0];
  var leavetype = getElementsByClassName(quickleave, "leavetype")[0];
  var duration = getElementsByClassName(quickleave, "duration")[0];
  var reason = getElementsByClassName(quickleave, "reason")[0];
  var leavetypes = getElementsByClassName(quickleave, "leave-types")[0];
  var details = '';
  //var letypeid = leavetype.getAttribute('letypeid');
  var letypeid = leavetypes.value.split("_")[0];
  var reasontxt ='';
  var durationval = '';
  var sdate = '';
  var fdate = '';
  var stime = '';
  var ftime = '';
  if (duration){
    durationval = duration.getAttribute('duration');
    sdate = duration.getAttribute('sdate');
    fdate = duration.getAttribute('fdate');
    stime = duration.getAttribute('stime');
    ftime = duration.getAttribute('ftime');
  }
  if(reason){
    reasontxt = reason.innerText;
  }
  ' Example: value "7_#3c8dbc", duration 1 with no times and reason "Sick" give
  ' "7||1||sdate||fdate||||||Sick".
  details = letypeid + '||' + durationval + '||' + sdate + '||' + fdate + '||' + stime + '||' + ftime + '||' + reasontxt;
  return details;
}
' On select change, copies the chosen option text into the label and uses the part after "_" of
' the value as the swatch color.
function changequickleavetypes(that) {
  var par = that.parentElement;
  var leavecolor = getElementsByClassName(par.parentElement, "leave-color")[0];
  var absname = getElementsByClassName(par, "letype-absname")[0];
  absname.innerHTML = that.options[that.selectedIndex].text;
  leavecolor.style.backgroundColor = that.value.split("_")[1];
}
' Removes leave-today and leave-tomorrow from the icon, adds leaveclass unless empty, then updates
' the tooltip markup.
function changeuserleaveicon(key, leaveclass, leavetitle, loadhtml) {
  var par = document.getElementById('chat_' + key);
  if (!par) return;
  var leaveicon = getElementsByClassName(par, "leave-icon")[0];
  var leclassname = leaveicon.className;
  leclassname = leclassname.replace(/leave-today/g, "").replace(/leave-tomorrow/g, "");
  if (leaveclass != '') {
    leclassname = leclassname + ' ' + leaveclass;
  }
  leaveicon.className = leclassname;
  //leaveicon.setAttribute('title', leavetitle);
  displaytooltipleave(key, loadhtml);
}
' Replaces the inner content of the pane's first tooltip.
function displaytooltipleave(key, html) {
  var par = document.getElementById('chat_' + key);
  if (!par) return;
  var tooltip = getElementsByClassName(par, 'tooltip')[0];
  if (tooltip) {
    var tooltipinner = getElementsByClassName(tooltip, 'tooltip-inner')[0];
    if (tooltipinner) {
      tooltipinner.innerHTML = html;
    }
  }
}
' parseInt lets both 1 and '1' show the terminal client element.
function toggleterminalclient(key, val) {
  var par = document.getElementById('chat_' + key);
  if (par) {
    var tclient = getElementsByClassName(par, 'terminal-client')[0];
    if(tclient){
      if (parseInt(val) == 1) {
        tclient.style.display = 'block';
      } else {
        tclient.style.display = 'none';
      }
    }
  }
}
' Shows the tooltip and asks the host for its content only while a 'load' image is still inside
' it.
function showtooltip(ele, key) {
  var tooltip = getElementsByClassName(ele, 'tooltip')[0];
  if (tooltip) {
    tooltip.style.display = 'block';
    var img = getElementsByClassName(tooltip, 'load')[0];
    if (img) {
      window.external.ShowToolTipLeave(key);
    }
  }
}
' Hides the element's tooltip, if any.
function hidetooltip(ele) {
  var tooltip = getElementsByClassName(ele, 'tooltip')[0];
  if (tooltip) {
    tooltip.style.display = 'none';
  }
}
' The CDATA section is closed around an embedded VB expression, so the image string becomes a
' literal inside the JavaScript quotes.
function mouseovercloseimage(that) {
  var img = that.getElementsByTagName("img")[0];
  ' The hover image computed in VB is written into the script text.
  img.src = "]]><%= closegc1 %><![CDATA[";
}
function mouseoutcloseimage(that) {
  var img = that.getElementsByTagName("img")[0];
  img.src = "]]><%= closegc %><![CDATA[";
}
' Stops the click from reaching parent handlers, flips the message checkbox, restyles the row and
' updates the counter.
function togglemscbox(key, mid, event) {
  event.stopPropagation();
  var chkbox = document.getElementById('mschk_' + mid);
  var cmsg = document.getElementById('c_' + mid);
  if(chkbox){
    chkbox.checked = !chkbox.checked;
    highlightselecetedmessage(chkbox, cmsg);
    updateselectedmessagecount(key);
  }
}
' Clears both selection classes, then a checked box gets message-selector on other users' messages
' and select-message on others.
function highlightselecetedmessage(chkbox, cmsg) {
  cmsg.className = cmsg.className.replace(/select-message/gi, '').replace(/message-selector/gi, '');
  if (chkbox.checked) {
    if (cmsg.className.indexOf('other-message') > -1) {
      cmsg.className += " message-selector";
    } else {
      cmsg.className += " select-message";
    }
  }
}
' Forces the checkbox on, unlike togglemscbox.
function selectmscbox(key, mid) {
  var chkbox = document.getElementById('mschk_' + mid);
  var cmsg = document.getElementById('c_' + mid);
  if(chkbox){
    chkbox.checked = true;
    highlightselecetedmessage(chkbox, cmsg);
    updateselectedmessagecount(key);
  }
}
' Leaves selection mode, unchecks everything and then tells the host.
function closemultiselectmessages(key) {
  setmultimsgselectionchat(key, 0);
  uncheckselectedmessages(key);
  window.external.CloseMultiSelectMessages(key);
}
' Removes the checkbox's grandparent element and recounts.
function deletemscbox(key, mid) {
  var chkbox = document.getElementById('mschk_' + mid);
  if (chkbox) {
    chkbox.parentElement.parentElement.remove();
    updateselectedmessagecount(key);
  }
}
' Shows "<n> " plus the localized word, and hides copy and forward when nothing is selected.
function updateselectedmessagecount(key) {
  var par = document.getElementById('chat_' + key);
  var mspanel = getElementsByClassName(par, "ms-msg-panel")[0];
  var spnname = getElementsByClassName(mspanel, "name")[0];
  var selectedmsgs = collectselectedmessages(key);
  var licopy = getElementsByClassName(mspanel, "copy_messages")[0];
  var liforward = getElementsByClassName(mspanel, "forward_messages")[0];

  spnname.innerHTML = selectedmsgs.length + ' ' + window.external.ChangeLanguage('Messages Selected');
  if (selectedmsgs.length == 0) {
    licopy.style.display = 'none';
    liforward.style.display = 'none';
  } else {
    licopy.style.display = 'block';
    liforward.style.display = 'block';
  }
}
' Returns the message ids, the checkbox ids without the mschk_ prefix, of every checked box in the
' pane.
function collectselectedmessages(key) {
  var par = document.getElementById('chat_' + key);
  var checkboxes = getElementsByClassName(par, "msc-box");
  var checkboxesChecked = [];
  for (var i = 0; i < checkboxes.length; i++) {
    if (checkboxes[i].checked) {
      checkboxesChecked.push(checkboxes[i].id.replace('mschk_', ''));
    }
  }
  return checkboxesChecked;
}
function uncheckselectedmessages(key) {
  var par = document.getElementById('chat_' + key);
  var checkboxes = getElementsByClassName(par, "msc-box");
  var cmsg;
  for (var i = 0; i < checkboxes.length; i++) {
    if (checkboxes[i].checked) {
      checkboxes[i].checked = false;
      cmsg = document.getElementById('c_' + checkboxes[i].id.replace('mschk_', ''));
      highlightselecetedmessage(checkboxes[i], cmsg);
    }
  }
  var mspanel = getElementsByClassName(par, "ms-msg-panel")[0];
  var spnname = getElementsByClassName(mspanel, "name")[0];
  spnname.innerHTML = '';
}
' Ids are collected before closing, because closing unchecks every box.
function copyselectedmessages(key) {
  var selectedmsgs = collectselectedmessages(key);
  ' toString turns the id array into a comma-separated string for the host.
  closemultiselectmessages(key);
  window.external.CopySelectedMessages(selectedmsgs.toString());
}
function forwardselectedmessages(key) {
  var selectedmsgs = collectselectedmessages(key);
  closemultiselectmessages(key);
  window.external.ForwardSelectedMessages(selectedmsgs.toString());
}
//Common menu selection
' Makes the clicked item the only active one among its siblings.
function selectcommonmenu(that) {
  var ul = that.parentElement;
  deselectcommonmenu(ul);
  that.className = that.className + ' active';
}
' Only direct li children of ul are cleared, and the regex removes every "active" from each.
function deselectcommonmenu(ul) {
  var lis = ul.getElementsByTagName('li');

  for (var i = 0; i < ul.children.length; i++) {
    if (ul.children[i].tagName === 'LI') {
      ul.children[i].className = ul.children[i].className.replace(/active/g, '');
    }
  }
}
//End Common menu selection
//Filter Tab
' Selects the chat filter item for key when it exists.
function selectchatfiltermenubykey(key) {
  var lifchat = document.getElementById('li_f_chat_' + key);
  if(lifchat){
    selectchatfiltermenu(lifchat, key)
  }
}
' Hides the gallery without notifying the host, marks the chat filter active, clears its badge and
' then tells the host.
function selectchatfiltermenu(that, key) {
  //closegallery(key);
  hidegallery(key);
  selectcommonmenu(that);
  //window.external.SetScrollToPosition(key);
  showfilternewmsgalert(key, 0, 0);
  window.external.SelectChatFilterMenu(key);
}
' True when the all-files item exists and is not active, false when it is active, undefined when
' it is missing.
function ischatfilteractive(key) {
  var lifallfiles = document.getElementById('li_f_allfiles_' + key);
  if(lifallfiles){
    if (lifallfiles.className.indexOf('active') > -1) {
      return false;
    } else {
      return true;
    }
  }
}
' Clicking the already-active all-files item toggles its submenu; otherwise it becomes active and
' the gallery is loaded or shown.
function selectfiltermenu(that, key, gtype) {
  if (that.className.indexOf('active') > -1) {
    togglecontextmenu(key, "sf_allfiles_" + key, "20");
  } else {
    window.external.OnSetScrollTop(key);
    selectcommonmenu(that);
    ' The caption remembers the chosen gtype; the first time, the passed gtype is stored.
    var spnsfcaption = document.getElementById('spnsfcaption_' + key);
    var curgtype = spnsfcaption.getAttribute('gtype');
    if(!curgtype) { 
      curgtype = gtype;
      spnsfcaption.setAttribute("gtype", gtype);
    }
    //if(spnsfcaption.hasAttribute('gtype')){
    var gallery = document.getElementById('gallery_' + key);
    if (gallery.innerHTML == ''){
      window.external.SelectGalleryMenu(key, curgtype);
    }else{
      showgallery(key);
      window.external.SetFilterFileTab(key);
    }
    //}else{
      //window.external.OpenChatGalleryMenu(key);
    //}
  }
}
' Stopping propagation keeps window.onclick and the parent item's handler from running; picking
' the current gtype again only toggles the submenu.
function selectsubfiltermenu(that, evt, key, gtype) {
  evt.stopPropagation();
  var spnsfcaption = document.getElementById('spnsfcaption_' + key);
  var prevgtype = spnsfcaption.getAttribute('gtype');
  if(!prevgtype) prevgtype = '';
  if (prevgtype == gtype) {
    togglecontextmenu(key, "sf_allfiles_" + key, "20");
    return; //if same gtype, return;
  }

  ' The submenu item is marked active among its siblings, and then the parent all-files tab is
  ' activated too.
  deselectcommonmenu(that.parentElement);
  that.className = that.className + ' active';

  selectcommonmenu(that);
  var lifallfiles = document.getElementById('li_f_allfiles_' + key);
  selectcommonmenu(lifallfiles); //select filter tab active
  spnsfcaption.innerHTML = that.innerHTML;
  spnsfcaption.setAttribute("gtype", gtype);
  hidecontextmenu('au_sf_allfiles');
  //window.external.OpenChatGalleryMenu(key);
  window.external.SelectGalleryMenu(key, gtype);
}
//End Filter Tab

' Any click closes open popups unless its target is one of the elements that open them.
window.onclick = function(e){
  e = window.event || e;
  var target = e.target || e.srcElement;
	if(target){
    var par = target.parentNode;
    var parentclass;
    var myclassname=target.className;
	  if(par){
	    parentclass=target.parentNode.className;
	  }
    ' Class tests are substring matches, so any class containing these words, such as "read", also
    ' keeps popups open.
    if(myclassname.indexOf('dname') > -1 || myclassname.indexOf('react-img') > -1 || parentclass == 'more-tab-link' || myclassname.indexOf('topicons') > -1 || myclassname.indexOf('header-name') > -1 || myclassname.indexOf('checkgallery') > -1 || myclassname.indexOf('arrowgallery') > -1 || myclassname.indexOf('server-delivered') > -1 || myclassname.indexOf('read') > -1 || myclassname.indexOf('delivered') > -1 || myclassname.indexOf('edit') > -1) {
      return;
    }
	}
  ' Closes the gallery dropdown, remove-user popup, overflow list and seen-users popover in turn.
  hidegallerymenu();
  hideremoveusermenu();
  showhiddenmoretabs(false);
  hideseenusers();
};
//window.onresize = resizechattabs;
' '1' when the earlier-messages element e_<key> exists.
function checkearlymessageexists(key) {
  return document.getElementById('e_' + key) ? '1' : '0';
}
' Boolean test for the gallery's not-found message.
function checkgallerynotfoundmessage(key) {
  return document.getElementById('gallerynot-' + key) ? true : false;
}
function showgallerynotfoundmessage(key, html) {
  var gallerybody = document.getElementById('gallery_' + key);
  if (gallerybody) {
    gallerybody.insertAdjacentHTML('beforeend', html);
  }
}
' Removes the not-found message and a directly following BR, so no blank line is left.
function hidegallerynotfoundmessage(key) {
  var ele = document.getElementById('gallerynot-' + key);
  if (ele) {
    var br = ele.nextElementSibling;
    if (br && br.tagName == 'BR') {
      br.parentNode.removeChild(br);
    }
    ele.parentNode.removeChild(ele);
  }
}
' 'n' when more than 1px remains below the view, else 'y'; a missing body also gives 'y'. Example:
' 1000 - 600 - 399 = 1 gives 'y'.
function checkscrollwindowatbottom(key) {
  var chatbody = document.getElementById('cb_' + key);
  if (chatbody && chatbody.scrollHeight - chatbody.scrollTop - chatbody.clientHeight > 1) {
    return 'n';
  }
  return 'y';
}
' Runs the body's scroll handler with no event argument.
function manualscrollwindow(key) {
  var chatbody = document.getElementById('cb_' + key);
  if (chatbody && chatbody.onscroll) {
    chatbody.onscroll();
  }
}
' Stretches the body from its top offset to the pane's bottom. Example: pane 700px and offsetTop
' 120 give 580px.
function adjustpanelbodyheight(key) {
  var pane = document.getElementById('chat_' + key);
  var chatbody = document.getElementById('cb_' + key);
  if (pane && chatbody) {
    chatbody.style.height = (pane.clientHeight - chatbody.offsetTop) + 'px';
  }
}
' filehashes lists element ids separated by commas; the autodownloadfile link inside each is
' clicked, and missing ids are skipped.
function autodownloadfile(filehashes) {
  var hashes = filehashes.split(',');
  for (var i = 0; i < hashes.length; i++) {
    var file = document.getElementById(hashes[i]);
    var link = file ? file.getElementsByClassName('autodownloadfile')[0] : null;
    if (link) {
      link.click();
    }
  }
}
' Puts content into the description's pre when present, else into the description itself.
function updatefiledescription(id, content, bullethtml, classname) {
  var ele = document.getElementById(id);
  var desc = ele ? ele.getElementsByClassName('file-description')[0] : null;
  if (!desc) return;
  var pre = desc.getElementsByTagName('pre')[0];
  (pre ? pre : desc).innerHTML = content;
  ' An empty bullethtml leaves bullets alone; otherwise an existing bullet of that class is
  ' replaced or a new one placed after the description.
  if (bullethtml != '') {
    var bullet = ele.getElementsByClassName(classname)[0];
    if (bullet) {
      bullet.outerHTML = bullethtml;
    } else {
      desc.insertAdjacentHTML('afterend', bullethtml);
    }
  }
}
' The current viewer group and position, rebuilt on every openViewer.
var VIEWER_IMAGES = [];
var VIEWER_INDEX = 0;
' Builds the modal once; later calls find global-img-modal and return.
function ensureGlobalImageModal() {
  if (document.getElementById('global-img-modal')) return;
  document.body.insertAdjacentHTML('beforeend', "<div id='global-img-modal' class='img-modal' style='display:none'>" +
    "<div class='modal-bg' onclick='closeimageviewer()'></div>" +
    "<div class='img-center'><div class='img-cell'><img id='global-img-view' /></div></div>" +
    "<span class='close-btn' onclick='closeimageviewer()'>&times;</span>" +
    "<span class='nav left' onclick='moveimageviewer(-1)'>&#10094;</span>" +
    "<span class='nav right' onclick='moveimageviewer(1)'>&#10095;</span>" +
    "<div class='thumb-strip' id='global-img-thumbs'></div></div>");
}
' Collects the data-src of every image sharing the clicked image's data-group, stored at its
' data-index, builds thumbnails, then opens at the clicked index.
function openViewer(el) {
  ensureGlobalImageModal();
  var group = el.getAttribute('data-group');
  var imgs = document.getElementsByTagName('img');
  var thumbs = document.getElementById('global-img-thumbs');
  VIEWER_IMAGES = [];
  ' Slots follow data-index rather than page order, so the gallery order comes from that
  ' attribute.
  for (var i = 0; i < imgs.length; i++) {
    if (imgs[i].getAttribute('data-group') == group) {
      VIEWER_IMAGES[parseInt(imgs[i].getAttribute('data-index'), 10)] = imgs[i].getAttribute('data-src');
    }
  }
  thumbs.innerHTML = '';
  for (var j = 0; j < VIEWER_IMAGES.length; j++) {
    var thumb = document.createElement('img');
    thumb.src = VIEWER_IMAGES[j];
    ' The wrapper captures the current j, since var is function-scoped and a bare closure would
    ' see the final value.
    thumb.onclick = (function (n) { return function () { showviewerimage(n); }; })(j);
    thumbs.appendChild(thumb);
  }
  document.getElementById('global-img-modal').style.display = 'flex';
  showviewerimage(parseInt(el.getAttribute('data-index'), 10));
}
' Out-of-range indices are ignored, so moving past either end does nothing rather than wrapping.
function showviewerimage(index) {
  if (index < 0 || index >= VIEWER_IMAGES.length) return;
  VIEWER_INDEX = index;
  document.getElementById('global-img-view').src = VIEWER_IMAGES[index];
  var thumbs = document.getElementById('global-img-thumbs').getElementsByTagName('img');
  for (var i = 0; i < thumbs.length; i++) {
    thumbs[i].className = (i == index) ? 'active' : '';
  }
}
' Moves relative to the current index by the given step.
function moveimageviewer(step) {
  showviewerimage(VIEWER_INDEX + step);
}
' Hides the modal and keeps it for reuse.
function closeimageviewer() {
  document.getElementById('global-img-modal').style.display = 'none';
}
               ]]>           
             </string>

    Return IBROWSER_WINDOW_VIEW.GetHorizontalScrollTabsJS() + vbCrLf + js.Value
  End Function

End Class
