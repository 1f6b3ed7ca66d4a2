' Produces, as one string, the client script that runs the Wall inside a hosted browser page. The
' script keeps its state in the WL object and sends each server call through the host object
' (window.WLHOST, else window.external) under an id such as r12. The reply comes back through
' wl_done, which parses it with wlparse and runs the stored callback once. Server posts are
' reshaped by buildPost, kept in WL.posts by id and drawn from HTML strings; one post can sit in
' both the main and the alternate feed, so paint rewrites every node carrying its data-pid. Post
' and comment text passes through wlsanitize, which renames risky tags, parses in a separate
' document and rebuilds from WL_SAFE_TAGS. The host must call wl_init first: it sets WL.ready,
' binds the document events and loads users before the first feed page, and wl_message, wl_active,
' wl_shown and wl_reload do nothing until then.
Partial Public NotInheritable Class WallApiHtml

#Region "Code"
    ''' <summary>
    ''' Shared and stateless: each call builds the same text again. Inside the VB literal every
    ''' double quote of the script is written twice, so class=""emo"" reaches the page as
    ''' class="emo" and the /""/g in esc becomes /"/g. A single quote needs no doubling, but a lone
    ''' double quote would end the VB string early, so any double quote added to the script must be
    ''' doubled here.
    ''' </summary>
    Private Shared Function GetMainJS() As String
        ' The element only carries the text. Only its Value leaves this method, so the name js
        ' never reaches the page.
        Dim main As New XElement("js")
        ' The CDATA node holds the script verbatim, and Value later returns it without XML
        ' escaping, so the script's < and & stay as typed. Inside the script, loadFeed captures
        ' WL.feeds[key].gen before each call and ignores a reply whose gen has since changed;
        ' resetFeed and setView('all') both move it on. A search stops only after
        ' WL_SEARCH_EMPTY_PAGES empty pages in a row (6), while other lists stop at their first
        ' empty page. Likes, acknowledgements and favourites change the post and repaint it first,
        ' then undo the change and show a toast if the reply is not ok.
        main.Add(New XCData("
/* ===== Output Wall, built in the client =====================================
   Everything the server sends is data. window.external (WallApiScriptHelper)
   makes the calls - the token, the headers and the 401 retry live there - and
   hands each reply back through wl_done(id, status, body, error). The Wall's
   own HTML (post and comment text) goes through wlsanitize before it reaches
   the page, because this page can call window.external.
=============================================================================== */
var WL = {
  me: '', myName: '', role: '', entity: '1', api: '', wall: '', site: '', standalone: false,
  L: {}, users: {}, userList: [], posts: {}, ready: false,
  view: 'all', viewUser: '', viewPost: '', viewArg: '',
  feeds: { all: { page: 0, done: false, loading: false, gen: 0, top: 0 }, alt: { page: 0, done: false, loading: false, gen: 0, top: 0, empty: 0 } },
  trends: { loaded: false, loading: false },
  reqs: {}, seq: 0, nodeSeq: 0, newPosts: 0, bell: 0, stale: false,
  notif: { page: 0, done: false, loading: false },
  inert: null
};
var WL_AWARDS = ['heart', 'medal', 'star', 'cake', 'award', 'crown', 'diamond', 'graduation', 'idea', 'gift'];
var WL_AWARD_TEXT = { heart: 'Heart', medal: 'Medal', star: 'Star', cake: 'Cake', award: 'Award', crown: 'Crown', diamond: 'Diamond', graduation: 'Graduation', idea: 'Idea', gift: 'Gift' };
var WL_AV_COLORS = ['#5b6677', '#1A88CE', '#2faa55', '#d98a00', '#8c6cd6', '#1f9f9f', '#d9363e', '#b8862a', '#4f6bd8', '#c2569b'];
var WL_IMAGE_TYPES = { jpg: 1, jpeg: 1, png: 1, gif: 1, bmp: 1 };
var WL_SAFE_TAGS = { B: 'b', STRONG: 'b', I: 'i', EM: 'i', U: 'u', S: 's', STRIKE: 's', P: 'p', DIV: 'div', SPAN: 'span', UL: 'ul', OL: 'ol', LI: 'li', BLOCKQUOTE: 'blockquote', PRE: 'pre', CODE: 'code', SUB: 'sub', SUP: 'sup', H1: 'b', H2: 'b', H3: 'b', H4: 'b', H5: 'b', H6: 'b' };
var WL_MAX_ANSWERS = 10;
var WL_MAX_FILES = 10;
var C = { type: 'M', award: 'heart', awardUsers: [], files: [], answers: ['', ''], busy: false, sugg: [], suggIdx: 0, suggQ: '' };

/* ---------- small helpers ---------- */
function $id(id) { return document.getElementById(id); }
function wlhost() { return window.WLHOST || window.external; }
function esc(s) {
  return String(s === null || s === undefined ? '' : s).replace(/&/g, '&amp;').replace(/</g, '&lt;').replace(/>/g, '&gt;').replace(/""/g, '&quot;').replace(/'/g, '&#39;');
}
function t(key) {
  if (!WL.L.hasOwnProperty(key)) {
    var v = '';
    try { v = wlhost().text(key); } catch (e) { }
    WL.L[key] = v ? String(v) : key;
  }
  return WL.L[key];
}
function num(v) { var n = parseInt(v, 10); return isNaN(n) ? 0 : n; }
function truthy(v) { return v === true || v === 1 || v === '1' || v === 'true'; }
function csv(s) {
  var out = [], parts = String(s || '').split(','), i;
  for (i = 0; i < parts.length; i++) { if (parts[i] !== '') out.push(parts[i]); }
  return out;
}
function idx(arr, v) { for (var i = 0; i < arr.length; i++) { if (String(arr[i]) === String(v)) return i; } return -1; }
function cleanId(v) { return String(v === null || v === undefined ? '' : v).replace(/[^0-9A-Za-z_\-]/g, ''); }
function hasClass(el, c) { return el && (' ' + el.className + ' ').indexOf(' ' + c + ' ') > -1; }
function addClass(el, c) { if (el && !hasClass(el, c)) el.className = (el.className ? el.className + ' ' : '') + c; }
function removeClass(el, c) { if (el) el.className = (' ' + el.className + ' ').replace(' ' + c + ' ', ' ').replace(/^\s+|\s+$/g, ''); }
function toggleClass(el, c, on) { if (on) addClass(el, c); else removeClass(el, c); }
function on(el, ev, fn) { if (!el) return; if (el.addEventListener) el.addEventListener(ev, fn, false); else el.attachEvent('on' + ev, fn); }
function up(el, cls) { while (el && el.nodeType === 1) { if (hasClass(el, cls)) return el; el = el.parentNode; } return null; }
function upAct(el) { while (el && el.nodeType === 1) { if (el.getAttribute && el.getAttribute('data-act')) return el; el = el.parentNode; } return null; }
function upTag(el, tag) { while (el && el.nodeType === 1) { if (el.nodeName === tag) return el; el = el.parentNode; } return null; }
function stop(e) { if (e.preventDefault) e.preventDefault(); e.returnValue = false; }
function fmtSize(n) {
  n = num(n);
  if (n >= 1048576) return (n / 1048576).toFixed(1) + ' MB';
  if (n >= 1024) return Math.round(n / 1024) + ' KB';
  return n ? n + ' B' : '';
}
function cssUrl(u) { return String(u).replace(/'/g, '%27').replace(/\(/g, '%28').replace(/\)/g, '%29').replace(/\s/g, '%20'); }
function nolrm(s) { return String(s).replace(/[\u200E\u200F]/g, ''); }

/* ---------- dates: epoch seconds; the time follows the Windows 12/24 hour setting ---------- */
function sameDay(a, b) { return a.getFullYear() === b.getFullYear() && a.getMonth() === b.getMonth() && a.getDate() === b.getDate(); }
function fmtClock(d) {
  try { return nolrm(d.toLocaleTimeString([], { hour: 'numeric', minute: '2-digit' })); } catch (e) { }
  var m = d.getMinutes(); return d.getHours() + ':' + (m < 10 ? '0' : '') + m;
}
function fmtDay(d, withYear) {
  try {
    var o = { day: 'numeric', month: 'short' };
    if (withYear) o.year = 'numeric';
    return nolrm(d.toLocaleDateString([], o));
  } catch (e) { }
  return d.getDate() + '/' + (d.getMonth() + 1) + (withYear ? '/' + d.getFullYear() : '');
}
function fmtTime(sec) {
  sec = num(sec);
  if (!sec) return '';
  var d = new Date(sec * 1000), now = new Date(), diff = (now.getTime() - d.getTime()) / 1000;
  if (diff < 60) return t('Just now');
  if (diff < 3600) return Math.floor(diff / 60) + ' ' + t('min');
  if (sameDay(d, now)) return fmtClock(d);
  var y = new Date(now.getTime()); y.setDate(now.getDate() - 1);
  if (sameDay(d, y)) return t('Yesterday') + ' ' + fmtClock(d);
  return fmtDay(d, d.getFullYear() !== now.getFullYear()) + ', ' + fmtClock(d);
}
function fmtFull(sec) {
  sec = num(sec);
  if (!sec) return '';
  var d = new Date(sec * 1000);
  try { return nolrm(d.toLocaleString()); } catch (e) { return String(d); }
}

/* ---------- emoji: the Wall stores :name: and shows the character ---------- */
var WL_EMO = null, WL_EMO_REV = null, WL_EMO_RE = null;
function cpstr(hex) {
  var parts = hex.split('-'), s = '', i, cp;
  for (i = 0; i < parts.length; i++) {
    cp = parseInt(parts[i], 16);
    if (cp > 0xFFFF) { cp -= 0x10000; s += String.fromCharCode(0xD800 + (cp >> 10), 0xDC00 + (cp & 0x3FF)); }
    else s += String.fromCharCode(cp);
  }
  return s;
}
function emojiInit() {
  if (WL_EMO) return;
  WL_EMO = {}; WL_EMO_REV = {};
  var list = WL_EMOJI_SRC.split('|'), keys = [], i, j, k, names, ch, code, first, cap;
  for (i = 0; i < list.length; i++) {
    k = list[i].lastIndexOf(':');
    if (k < 1) continue;
    names = list[i].substring(0, k).split(',');
    code = list[i].substring(k + 1);
    first = parseInt(code, 16);
    ch = cpstr(code);
    /* a keycap (1, 2 .. # and U+20E3) draws as one emoji only with U+FE0F in between; the reverse
       map is keyed without it, as unemojify drops every FE0F first */
    cap = /-20e3$/.test(code);
    for (j = 0; j < names.length; j++) WL_EMO[names[j]] = cap ? ch.charAt(0) + String.fromCharCode(0xFE0F, 0x20E3) : ch;
    /* only real emoji go back to :name: - (c), (r), TM and the arrows stay as typed. Nobody types a keycap by accident. */
    if ((first >= 0x2190 || cap) && !WL_EMO_REV.hasOwnProperty(ch)) { WL_EMO_REV[ch] = names[0]; keys.push(ch); }
  }
  keys.sort(function (a, b) { return b.length - a.length; });
  for (i = 0; i < keys.length; i++) keys[i] = keys[i].replace(/[\\^$.*+?()[\]{}|\-]/g, '\\$&');
  WL_EMO_RE = new RegExp(keys.join('|'), 'g');
}
function emojify(html) {
  emojiInit();
  return html.replace(/:([a-z0-9_+\-]+):/g, function (m, name) { return WL_EMO.hasOwnProperty(name) ? WL_EMO[name] : m; });
}
function unemojify(text) {
  emojiInit();
  return text.replace(/\uFE0F/g, '').replace(WL_EMO_RE, function (m) { return ':' + WL_EMO_REV[m] + ':'; });
}

/* ---------- emoji picker: Recent plus the old page's five groups. The pick goes in at the caret
   of the box being written, which keeps the focus (mousedown on the button and the picker is
   cancelled); the old page closed the picker after each pick too. ---------- */
var WL_EMO_TAB_NAMES = ['Recent', 'Smileys & People', 'Nature', 'Objects', 'Places', 'Symbols'];
var WL_EMO_MAX_RECENT = 24;
var EMO = { cats: null, recent: null, tab: -1, btn: null, field: null, last: null };
function emoCats() {
  if (!EMO.cats) {
    var list = WL_EMOJI_CATS.split('|'), i;
    EMO.cats = [];
    for (i = 0; i < list.length; i++) EMO.cats.push(list[i].split(','));
  }
  return EMO.cats;
}
function emoRecent() {
  if (!EMO.recent) {
    var s = '', list, i;
    try { s = String(wlhost().emojirecent() || ''); } catch (e) { }
    emojiInit();
    EMO.recent = [];
    list = s.split(',');
    for (i = 0; i < list.length && EMO.recent.length < WL_EMO_MAX_RECENT; i++) {
      if (WL_EMO.hasOwnProperty(list[i]) && idx(EMO.recent, list[i]) < 0) EMO.recent.push(list[i]);
    }
  }
  return EMO.recent;
}
function emoTitle(n) { var s = String(n).replace(/_/g, ' '); return s.charAt(0).toUpperCase() + s.substring(1); }
function showEmoTab(tab) {
  var list = tab === 0 ? emoRecent() : emoCats()[tab - 1] || [], tabs = $id('wl-emtabs').childNodes, el = $id('wl-elist'), h = '', i;
  emojiInit();
  EMO.tab = tab;
  for (i = 0; i < tabs.length; i++) { if (tabs[i].nodeType === 1) toggleClass(tabs[i], 'on', num(tabs[i].getAttribute('data-cat')) === tab); }
  for (i = 0; i < list.length; i++) {
    if (WL_EMO.hasOwnProperty(list[i])) h += '<span class=""emo"" data-act=""emo"" data-n=""' + esc(list[i]) + '"" title=""' + esc(emoTitle(list[i])) + '"">' + esc(WL_EMO[list[i]]) + '</span>';
  }
  $id('wl-emname').innerHTML = esc(t(WL_EMO_TAB_NAMES[tab]));
  el.innerHTML = h || '<div class=""emnone muted"">' + esc(t('Emoji you use will show here')) + '</div>';
  el.scrollTop = 0;
  slimpoke();
}
/* the box an emoji goes into: the comment box the button sits in, or the composer field last typed in */
function emoField(btn) {
  var box = up(btn, 'cmin'), f = EMO.last;
  if (box) return box.getElementsByTagName('textarea')[0] || null;
  if (f && up(f, 'cform') && document.body.contains(f)) return f;
  return $id('wl-msg');
}
function toggleEmoji(btn) {
  var same = EMO.btn === btn;
  closePops();
  if (same) return;
  EMO.field = emoField(btn);
  if (!EMO.field) return;
  EMO.btn = btn;
  addClass(btn, 'eon');
  addClass($id('wl-emoji'), 'on');
  showEmoTab(EMO.tab < 0 ? (emoRecent().length ? 0 : 1) : EMO.tab);
  placeEmoji();
}
function closeEmoji() {
  if (!EMO.btn) return;
  removeClass(EMO.btn, 'eon');
  EMO.btn = null; EMO.field = null;
  removeClass($id('wl-emoji'), 'on');
}
/* under the button, or over it when the window has no room below; always inside the window.
   The composer's button is at the left, so the picker opens to the right of it; a comment box's
   button is at the right end, so that one opens to the left (over the post, not the side box).
   Closed once the button scrolls out of sight or is gone. */
function placeEmoji() {
  var box = $id('wl-emoji'), btn = EMO.btn, de = document.documentElement, vw, vh, r, w, h, left, top, toLeft;
  if (!btn) return;
  if (!document.body.contains(btn) || !btn.offsetWidth) { closeEmoji(); return; }
  vw = de.clientWidth; vh = de.clientHeight;
  r = btn.getBoundingClientRect();
  if (r.bottom < 53 || r.top > vh) { closeEmoji(); return; }
  box.style.width = Math.min(292, vw - 16) + 'px';
  $id('wl-elist').style.height = Math.max(102, Math.min(204, vh - 130)) + 'px';
  w = box.offsetWidth; h = box.offsetHeight;
  toLeft = !!up(btn, 'cmin');
  left = toLeft ? (r.right - w >= 8 ? r.right - w : r.left) : (r.left + w <= vw - 8 ? r.left : r.right - w);
  left = Math.max(8, Math.min(left, vw - w - 8));
  top = r.bottom + 6;
  if (top + h > vh - 8) top = r.top - 6 - h >= 8 ? r.top - 6 - h : Math.max(8, vh - 8 - h);
  box.style.left = Math.round(left) + 'px';
  box.style.top = Math.round(top) + 'px';
}
function pickEmoji(name) {
  var f = EMO.field, ch, v, s, e, max, rec, k;
  emojiInit();
  ch = WL_EMO.hasOwnProperty(name) ? WL_EMO[name] : '';
  if (!f || !ch || f.disabled || !document.body.contains(f)) { closeEmoji(); return; }
  v = String(f.value || '');
  try { s = f.selectionStart; e = f.selectionEnd; } catch (x) { }
  if (typeof s !== 'number' || typeof e !== 'number' || e > v.length || s > e) { s = e = v.length; }
  max = num(f.getAttribute('maxlength'));
  if (max && v.length - (e - s) + ch.length > max) { closeEmoji(); return; }
  f.value = v.substring(0, s) + ch + v.substring(e);
  s += ch.length;
  try { f.focus(); f.setSelectionRange(s, s); } catch (x) { }
  if (up(f, 'pcnew')) growComment(f);
  else if (f.id === 'wl-msg') growMsg(f);
  /* newest first, each once */
  rec = emoRecent(); k = idx(rec, name);
  if (k > -1) rec.splice(k, 1);
  rec.unshift(name);
  if (rec.length > WL_EMO_MAX_RECENT) rec.length = WL_EMO_MAX_RECENT;
  hostCall('setemojirecent', rec.join(','));
  closeEmoji();
}

/* ---------- the Wall's HTML, made safe ----------
   Parsed in a document that has no window, with every tag that can load or run
   something renamed first, then rebuilt from a short list of plain tags. Links
   keep only an http/https/mailto/ftp href and open through window.external. */
function linkify(h) {
  return h.replace(/(\b(?:https?|ftp):\/\/[^\s<]+[^\s<.,;:!?)\]'""]|\bwww\.[^\s<]+[^\s<.,;:!?)\]'""])/gi, function (u) {
    var href = /^www\./i.test(u) ? 'http://' + u : u;
    return '<a href=""' + href + '"" data-act=""link"">' + u + '</a>';
  });
}
function textHtml(text, inLink) {
  var h = emojify(esc(text));
  return inLink ? h : linkify(h);
}
/* A picture's src, made absolute: web, the Wall server (relative to the old page,
   /output/wall/) or a base64 picture. Anything else is dropped. */
function imgSrc(src) {
  src = String(src || '').replace(/^\s+|\s+$/g, '');
  if (/^data:image\/(png|jpe?g|gif|bmp);base64,[a-z0-9+\/=\s]+$/i.test(src)) return src.replace(/\s+/g, '');
  if (/^https?:\/\//i.test(src)) return src;
  if (/^\/\//.test(src)) return (/^https:/i.test(WL.site) ? 'https:' : 'http:') + src;
  if (!src || !WL.site || /^[a-z][a-z0-9+.\-]*:/i.test(src)) return '';
  return src.charAt(0) === '/' ? WL.site + src : WL.wall + '/wall/' + src;
}
/* <img> in a comment: the old web page shows comment text as raw HTML, so pictures
   were sent that way. Its own emoji (<img class=""icon-emoji"" txt=""smile"">) go back to :smile:. */
function imgHtml(c, inLink) {
  var name = c.getAttribute('txt'), url;
  if (name && /icon-emoji/.test(String(c.getAttribute('class') || ''))) return textHtml(':' + name + ':', inLink);
  url = imgSrc(c.getAttribute('src'));
  if (!url) return '';
  return '<span class=""cimgw""><img class=""cimg"" src=""' + esc(url) + '"" alt=""""' + (inLink ? '' : ' data-act=""cimg""') + '></span>';
}
function wlwalk(node, inLink) {
  var s = '', c, tag, href, safe;
  for (c = node.firstChild; c; c = c.nextSibling) {
    if (c.nodeType === 3) { s += textHtml(c.nodeValue, inLink); continue; }
    if (c.nodeType !== 1) continue;
    tag = String(c.nodeName).toUpperCase();
    if (tag === 'BR') { s += '<br>'; continue; }
    if (tag === 'A') {
      href = String(c.getAttribute('href') || '');
      if (!inLink && /^(https?:|mailto:|ftp:)/i.test(href)) s += '<a href=""' + esc(href) + '"" data-act=""link"">' + wlwalk(c, true) + '</a>';
      else s += wlwalk(c, inLink);
      continue;
    }
    /* renamed, x-img is no longer an empty tag, so the text after it ends up inside it */
    if (tag === 'X-IMG') { s += imgHtml(c, inLink) + wlwalk(c, inLink); continue; }
    if (/^X-/.test(tag)) continue;
    safe = WL_SAFE_TAGS[tag];
    if (safe) s += '<' + safe + '>' + wlwalk(c, inLink) + '</' + safe + '>';
    else s += wlwalk(c, inLink);
  }
  return s;
}
function wlsanitize(html) {
  html = String(html || '');
  if (!/[<&]/.test(html)) return textHtml(html, false);
  html = html.replace(/<(\/?)(script|style|img|iframe|frame|frameset|object|embed|applet|svg|math|link|meta|base|form|input|button|textarea|select|video|audio|source|track|xml|bgsound)\b/gi, '<$1x-$2')
             .replace(/\son[a-z]+\s*=/gi, ' data-x=');
  try {
    if (!WL.inert) WL.inert = document.implementation.createHTMLDocument('');
    var box = WL.inert.createElement('div');
    box.innerHTML = html;
    return wlwalk(box, false);
  } catch (e) {
    return textHtml(html.replace(/<[^>]*>/g, ''), false);
  }
}
/* Server text keeps line breaks as \n */
function renderText(raw) {
  return wlsanitize(String(raw || '').replace(/\r\n|\r|\n/g, '<br>'));
}
/* What we send: plain text, escaped the way the web page saves it, links wrapped */
function toServerText(text) {
  var s = unemojify(String(text || '')).replace(/^\s+|\s+$/g, '');
  s = s.replace(/&/g, '&amp;').replace(/</g, '&lt;').replace(/>/g, '&gt;');
  return s.replace(/(\b(?:https?|ftp):\/\/[^\s<]+[^\s<.,;:!?)\]'""])/gi, function (u) { return '<a target=""_blank"" href=""' + u + '"">' + u + '</a>'; });
}
function toCommentText(text) {
  var s = unemojify(String(text || '')).replace(/^\s+|\s+$/g, '');
  return s.replace(/&/g, '&amp;').replace(/</g, '&lt;').replace(/>/g, '&gt;');
}

/* ---------- calls ---------- */
function wlparse(status, text, err) {
  var st = num(status), json = null, r;
  try { if (text) json = JSON.parse(text); } catch (e) { }
  r = { ok: false, status: st, json: json, data: null, error: '' };
  if (st >= 200 && st < 300 && json && typeof json === 'object' && !(json instanceof Array) && json.hasOwnProperty('data')) {
    r.ok = true; r.data = json.data;
  } else {
    var msg = json && typeof json === 'object' ? (json.message || json.error || json.error_description || json.Message) : '';
    if (typeof msg !== 'string') msg = '';
    if (!msg && st >= 200 && st < 300 && json) msg = '';
    else if (!msg) msg = st ? ('Code ' + st + (err ? ', ' + err : '')) : (err || t('The Wall did not answer.'));
    r.error = msg;
  }
  return r;
}
function wlcall(method, path, body, cb) {
  var id = 'r' + (++WL.seq);
  WL.reqs[id] = cb || null;
  try { wlhost().api(id, method, path, body ? JSON.stringify(body) : ''); }
  catch (e) { delete WL.reqs[id]; if (cb) cb({ ok: false, status: 0, json: null, data: null, error: String(e.message || e) }); }
}
function wl_done(id, status, text, err) {
  var cb = WL.reqs[id];
  delete WL.reqs[id];
  if (cb) { try { cb(wlparse(status, text, err)); } catch (e) { wllog('callback ' + e.message); } }
}
function wllog(s) { try { wlhost().log(String(s)); } catch (e) { } }

/* ---------- users ---------- */
function user(id) {
  id = String(id);
  var u = WL.users[id];
  if (u) return u;
  return { id: id, name: id === WL.me && WL.myName ? WL.myName : t('Unknown user'), email: '', group: '', img: '', role: 'U' };
}
function myRole() { var u = WL.users[WL.me]; return (u && u.role) || WL.role || 'U'; }
/* What the server (mod.wall.php) allows: the writer or an admin deletes a post; a comment can also be
   deleted by the owner of its post. Moderators get no delete there, so they get no link here. */
function canDelete(by) { return String(by) === WL.me || myRole() === 'A'; }
function canDeleteComment(p, c) { return canDelete(c.by) || String(p.by) === WL.me; }
function initials(name) {
  var p = String(name || '?').replace(/^\s+|\s+$/g, '').split(/\s+/);
  var s = p[0] ? p[0].charAt(0) : '?';
  if (p.length > 1 && p[p.length - 1]) s += p[p.length - 1].charAt(0);
  return s.toUpperCase();
}
function avatarUrl(u) {
  if (!u || !u.img) return '';
  if (/^https?:/i.test(u.img)) return u.img;
  return WL.site + '/profimg/1/' + encodeURI(u.img);
}
/* plain: no click - inside a row that has its own action (picker, chip, notification) */
function avatar(uid, size, plain) {
  var u = user(uid), n = 0, s = String(uid), i, url = avatarUrl(u);
  for (i = 0; i < s.length; i++) n = (n * 31 + s.charCodeAt(i)) % 9973;
  return '<span class=""av s' + size + '"" style=""background-color:' + WL_AV_COLORS[n % WL_AV_COLORS.length] + (plain ? ';cursor:inherit""' : '"" data-act=""user"" data-uid=""' + esc(uid) + '""') + ' title=""' + esc(u.name) + '"">' +
    esc(initials(u.name)) + (url ? '<img src=""' + esc(url) + '"" alt="""" onerror=""this.style.display=\'none\'"">' : '') + '</span>';
}
function names(ids) {
  var out = [], i;
  for (i = 0; i < ids.length && i < 30; i++) out.push(user(ids[i]).name);
  if (ids.length > 30) out.push('+' + (ids.length - 30));
  return out.join('\n');
}
function loadUsers(cb) {
  var id = 'r' + (++WL.seq);
  WL.reqs[id] = function (r) {
    var list = r.json && r.json.users, i, u, uid;
    if (list && list.length) {
      WL.users = {}; WL.userList = [];
      for (i = 0; i < list.length; i++) {
        u = list[i];
        if (!u || u.user_id === undefined || u.user_id === null) continue;
        uid = String(u.user_id);
        WL.users[uid] = { id: uid, name: u.first_name || u.email || uid, email: u.email || '', group: u.group_name || '', img: u.user_image || '', role: u.user_role || 'U' };
        WL.userList.push(WL.users[uid]);
      }
      WL.userList.sort(function (a, b) { return a.name.toLowerCase() < b.name.toLowerCase() ? -1 : 1; });
    } else {
      wllog('users: ' + (r.error || 'empty'));
    }
    /* #1 has run by now, so the host knows the Wall's entity and this user's role */
    try { var en = wlhost().entity(); if (en) WL.entity = String(en); } catch (e) { }
    try { var ro = wlhost().role(); if (ro) WL.role = String(ro); } catch (e) { }
    cb();
  };
  try { wlhost().users(id); } catch (e) { delete WL.reqs[id]; cb(); }
}

/* ---------- posts: the reply objects, made into one shape ---------- */
function groupBy(list, key) {
  var out = {}, i, k;
  if (!list || !list.length) return out;
  for (i = 0; i < list.length; i++) {
    k = String(list[i][key]);
    if (!out[k]) out[k] = [];
    out[k].push(list[i]);
  }
  return out;
}
function parseJson(v) {
  if (v && typeof v === 'object') return v;
  try { return v ? JSON.parse(v) : {}; } catch (e) { return {}; }
}
function buildComment(c, catts) {
  var id = String(c.comment_id);
  return { id: id, post: String(c.module_id), by: String(c.created_by), date: num(c.created_date), message: c.message || '',
    likeCount: num(c.like_count), liked: csv(c.liked), isLiked: truthy(c.is_liked), atts: (catts && catts[id]) || [] };
}
function sortComments(list) { list.sort(function (a, b) { return num(a.id) - num(b.id); }); return list; }
/* the server's comments_count can drift below zero (seen: ""-2 comments"" on a post with a comment), so the
   count is never less than the comments on screen */
function fixCommentCount(p) { if (p.commentsCount < p.comments.length) p.commentsCount = p.comments.length; }
function buildPost(p, atts, comments, catts) {
  var type = String(p.post_type || 'M'), post, i;
  post = { id: String(p.post_id), by: String(p.post_by), type: type, subject: p.post_subject || '', message: p.post_message || '',
    date: num(p.post_date), likeCount: num(p.like_count), liked: csv(p.liked), isLiked: truthy(p.is_liked),
    ackCount: num(p.ack_count), ack: csv(p.ack), isAck: truthy(p.is_acknowledge), commentsCount: num(p.comments_count),
    input: String(p.post_input || ''), isVoted: truthy(p.is_voted), isFav: truthy(p.is_favorite), atts: atts || [], comments: [], showResults: false, expanded: false, cmOpen: false, content: null };
  if (type === 'P' || type === 'A') post.content = parseJson(p.post_content);
  else post.content = p.post_content || '';
  if (!post.isLiked && idx(post.liked, WL.me) > -1) post.isLiked = true;
  if (!post.isAck && idx(post.ack, WL.me) > -1) post.isAck = true;
  if (comments) { for (i = 0; i < comments.length; i++) post.comments.push(buildComment(comments[i], catts)); }
  sortComments(post.comments);
  fixCommentCount(post);
  return post;
}
/* A fresh copy of a post that is already showing: take its numbers, keep the comments
   already loaded and add the new ones. */
function mergePost(old, fresh) {
  var keep = old.comments, i, j, found;
  fresh.expanded = old.expanded;
  fresh.showResults = old.showResults;
  fresh.cmOpen = old.cmOpen;
  for (i = 0; i < keep.length; i++) {
    found = false;
    for (j = 0; j < fresh.comments.length; j++) { if (fresh.comments[j].id === keep[i].id) { found = true; break; } }
    if (!found && num(keep[i].id) < num(fresh.comments.length ? fresh.comments[0].id : 0)) fresh.comments.push(keep[i]);
  }
  sortComments(fresh.comments);
  fixCommentCount(fresh);
  return fresh;
}
function ackRequired(p) { return p.type === 'A' && p.content && truthy(p.content.ack_required); }
function isImage(a) { return WL_IMAGE_TYPES.hasOwnProperty(String(a.file_type || '').toLowerCase()); }
function photoUrl(a, size) {
  /* Wall v2 replies carry the photo URLs; the PHP Wall's are built from its folder layout */
  if (size == 940 && a.photo_url) return a.photo_url;
  if (size == 246 && a.thumb_url) return a.thumb_url;
  return WL.wall + '//uploads/' + WL.entity + '/wall/' + size + '/' + a.file_path;
}

/* ---------- post markup ---------- */
function postHtml(p) {
  var seq = ++WL.nodeSeq;
  return '<div class=""wl-card wl-post t-' + esc(p.type) + '"" data-pid=""' + esc(p.id) + '"" data-seq=""' + seq + '"">' +
    '<div class=""pbody"">' + bodyHtml(p, seq) + '</div>' +
    '<div class=""pfoot"">' + footHtml(p) + '</div>' +
    '<div class=""pcms' + (p.comments.length || p.commentsCount ? '' : ' none') + '"">' + commentsHtml(p) + '</div>' +
    '<div class=""pcnew' + (p.cmOpen ? '' : ' off') + '"">' + avatar(WL.me, 28) + '<div class=""cmin""><textarea rows=""1"" placeholder=""' + esc(t('Write a comment...')) + '""></textarea>' +
    '<button type=""button"" class=""ibtn"" data-act=""emoji"" title=""' + esc(t('Emoji')) + '""><i class=""ic ic-emoji""></i></button>' +
    '<button type=""button"" class=""ibtn"" data-act=""sendcm"" title=""' + esc(t('Send')) + '""><i class=""ic ic-send""></i></button></div></div>' +
    '</div>';
}
function bodyHtml(p, seq) {
  var u = user(p.by), h = '', chip = '';
  if (p.type === 'A') chip = '<span class=""chip c-A""><i class=""ic ic-ann""></i>' + esc(t('Announcement')) + '</span>';
  else if (p.type === 'P') chip = '<span class=""chip c-P""><i class=""ic ic-poll""></i>' + esc(t('Poll')) + '</span>';
  else if (p.type === 'W') chip = '<span class=""chip c-W""><i class=""ic ic-award""></i>' + esc(t('Award')) + '</span>';
  h += '<div class=""ph"">' + avatar(p.by, 38) + '<div class=""pmeta""><div class=""pname""><a class=""un"" data-act=""user"" data-uid=""' + esc(p.by) + '"">' + esc(u.name) + '</a>' + chip + '</div>' +
    '<div class=""ptime muted"" title=""' + esc(fmtFull(p.date)) + '"">' + esc(fmtTime(p.date)) + '</div></div>' +
    '<button type=""button"" class=""ibtn pfav' + (p.isFav ? ' on' : '') + '"" data-act=""fav"" title=""' + esc(t(p.isFav ? 'Remove from favorites' : 'Add to favorites')) + '""><i class=""ic ic-star""></i></button>' +
    (canDelete(p.by) ? '<button type=""button"" class=""ibtn pdel"" data-act=""delpost"" title=""' + esc(t('Delete post')) + '""><i class=""ic ic-trash""></i></button>' : '') + '</div>';
  if (p.type === 'W') h += awardHtml(p);
  if (p.subject) h += '<div class=""psub"">' + emojify(esc(p.subject)) + '</div>';
  if (p.message) h += '<div class=""pmsg' + (p.expanded ? '' : ' clamp') + '"">' + renderText(p.message) + '</div><a class=""seemore"" data-act=""seemore"">' + esc(t('See more')) + '<i class=""ic ic-more""></i></a>';
  h += attHtml(p.atts);
  if (p.type === 'P') h += pollHtml(p, seq);
  return h;
}
function awardHtml(p) {
  var type = String(p.content || 'award'), ids = csv(p.input), h = '', i;
  if (!WL_AWARD_TEXT.hasOwnProperty(type)) type = 'award';
  for (i = 0; i < ids.length; i++) h += '<a data-act=""user"" data-uid=""' + esc(ids[i]) + '"">' + avatar(ids[i], 22, true) + esc(user(ids[i]).name) + '</a>';
  return '<div class=""paw""><i class=""awi aw-' + type + '"" title=""' + esc(t(WL_AWARD_TEXT[type])) + '""></i><div class=""awx""><div class=""awl muted"">' +
    esc(t(WL_AWARD_TEXT[type])) + ' &middot; ' + esc(t('Awarded to')) + '</div><div class=""awu"">' + h + '</div></div></div>';
}
function attHtml(list, inComment) {
  var imgs = [], files = [], h = '', i, a, n, url;
  if (!list || !list.length) return '';
  for (i = 0; i < list.length; i++) { if (isImage(list[i])) imgs.push(list[i]); else files.push(list[i]); }
  if (imgs.length === 1) {
    h += '<div class=""pg g1""><img class=""pgimg"" data-act=""img"" data-idx=""0"" src=""' + esc(photoUrl(imgs[0], inComment ? 246 : 940)) + '"" alt="""" ondragstart=""return false""></div>';
  } else if (imgs.length) {
    n = imgs.length;
    h += '<div class=""pg g' + Math.min(n, 4) + '"">';
    for (i = 0; i < n && i < 4; i++) {
      a = imgs[i];
      url = photoUrl(a, n === 3 && i === 0 && !inComment ? 940 : 246);
      h += '<div class=""pgi i' + i + '"" data-act=""img"" data-idx=""' + i + '"" style=""background-image:url(\'' + esc(cssUrl(url)) + '\')"">' +
        (i === 3 && n > 4 ? '<span class=""more"">+' + (n - 4) + '</span>' : '') + '</div>';
    }
    h += '</div>';
  }
  if (files.length) {
    h += '<div class=""pf"">';
    for (i = 0; i < files.length; i++) {
      a = files[i];
      h += '<a class=""fchip"" data-act=""file"" data-key=""' + esc(a.encrypt_key) + '"" data-url=""' + esc(a.download_url || '') + '"" data-name=""' + esc(a.file_name + '.' + a.file_type) + '"" title=""' + esc(t('Download')) + '"">' +
        '<i class=""ic ic-file""></i><span class=""fn"">' + esc(a.file_name + '.' + a.file_type) + '</span><span class=""fs muted"">' + esc(fmtSize(a.file_size)) + '</span><i class=""ic ic-dl""></i></a>';
    }
    h += '</div>';
  }
  return h;
}
function pollStats(p) {
  var items = p.input.split(','), counts = {}, voters = {}, mine = {}, who = {}, nvoters = 0, sum = 0, nitems = 0, i, k, uid, aid;
  for (i = 0; i < items.length; i++) {
    k = items[i].indexOf('#');
    if (k < 1) continue;
    uid = items[i].substring(0, k); aid = items[i].substring(k + 1);
    counts[aid] = (counts[aid] || 0) + 1; sum++; nitems++;
    if (!who[aid]) who[aid] = [];
    if (uid !== '0') who[aid].push(uid);
    if (!voters[uid]) { voters[uid] = 1; nvoters++; }
    if (uid === WL.me) mine[aid] = 1;
  }
  /* with hidden voters every id is 0, so count answers instead of people */
  var hidden = p.content && truthy(p.content.hide_identity);
  var total = hidden ? (p.content && truthy(p.content.multiple_choice) ? sum : nitems) : nvoters;
  return { counts: counts, mine: mine, who: who, total: total, hidden: hidden };
}
function pollHtml(p, seq) {
  var c = p.content || {}, answers = c.answers || [], multi = truthy(c.multiple_choice), h = '<div class=""poll"">', i, a, aid, st, cnt, pct;
  if (p.isVoted || p.showResults) {
    st = pollStats(p);
    for (i = 0; i < answers.length; i++) {
      a = answers[i]; aid = String(a.id); cnt = st.counts[aid] || 0;
      pct = st.total ? Math.round(cnt * 100 / st.total) : 0;
      h += '<div class=""pr' + (st.mine[aid] ? ' mine' : '') + '""' + (st.hidden ? '' : ' title=""' + esc(names(st.who[aid] || [])) + '""') + '>' +
        '<div class=""prb"" style=""width:' + pct + '%""></div><span class=""prt"">' + (st.mine[aid] ? '<i class=""ic ic-check""></i>' : '') + emojify(esc(a.answer)) +
        '</span><span class=""prp"">' + pct + '%</span></div>';
    }
    h += '<div class=""pollf muted""><span>' + st.total + ' ' + esc(t(st.total === 1 ? 'vote' : 'votes')) + '</span>' +
      (!p.isVoted ? '<a data-act=""pollvote"">' + esc(t('Vote')) + '</a>' : '') + '</div>';
  } else {
    for (i = 0; i < answers.length; i++) {
      a = answers[i];
      h += '<label class=""po' + (multi ? ' multi' : '') + '""><input type=""' + (multi ? 'checkbox' : 'radio') + '"" name=""wlpoll' + seq + '"" value=""' + esc(a.id) + '""><span class=""pomark""></span><span class=""pot"">' + emojify(esc(a.answer)) + '</span></label>';
    }
    h += '<div class=""pollf""><button type=""button"" class=""wl-btn pri"" data-act=""vote"">' + esc(t('Vote')) + '</button>' +
      (multi ? '<span class=""muted"">' + esc(t('Choose one or more')) + '</span>' : '') +
      (!truthy(c.result_after_vote) ? '<a data-act=""pollres"">' + esc(t('View results')) + '</a>' : '') + '</div>';
  }
  return h + '</div>';
}
function footHtml(p) {
  var s = '', ack = ackRequired(p);
  if (p.likeCount) s += '<a class=""st"" data-act=""likers"" title=""' + esc(names(p.liked)) + '""><i class=""ic ic-likes""></i>' + p.likeCount + '</a>';
  if (ack && p.ackCount) s += '<a class=""st"" data-act=""ackers"" title=""' + esc(names(p.ack)) + '""><i class=""ic ic-acks""></i>' + p.ackCount + ' ' + esc(t('acknowledged')) + '</a>';
  if (p.commentsCount) s += '<a class=""st r"" data-act=""comment"">' + p.commentsCount + ' ' + esc(t(p.commentsCount === 1 ? 'comment' : 'comments')) + '</a>';
  return (s ? '<div class=""pstats"">' + s + '</div>' : '') +
    '<div class=""pacts""><button type=""button"" class=""act' + (p.isLiked ? ' on' : '') + '"" data-act=""like""><i class=""ic ic-like""></i>' + esc(t('Like')) + '</button>' +
    '<button type=""button"" class=""act"" data-act=""comment""><i class=""ic ic-comment""></i>' + esc(t('Comment')) + '</button>' +
    (ack ? '<button type=""button"" class=""act ack' + (p.isAck ? ' done' : '') + '"" data-act=""ack""><i class=""ic ic-ack""></i>' + esc(t(p.isAck ? 'Acknowledged' : 'Acknowledge')) + '</button>' : '') +
    '</div>';
}
function commentsHtml(p) {
  var h = '', i, more = p.commentsCount - p.comments.length;
  if (more > 0) h += '<a class=""cmprev"" data-act=""prevcm"">' + esc(t('View previous comments')) + ' (' + more + ')</a>';
  for (i = 0; i < p.comments.length; i++) h += commentHtml(p, p.comments[i]);
  return h;
}
function commentHtml(p, c) {
  var text = renderText(c.message);
  return '<div class=""cm"" data-cid=""' + esc(c.id) + '"">' + avatar(c.by, 28) + '<div class=""cmb""><div class=""cmbub""><a class=""cmn"" data-act=""user"" data-uid=""' + esc(c.by) + '"">' +
    esc(user(c.by).name) + '</a><div class=""cmt"">' + text + '</div></div>' + attHtml(c.atts, true) +
    '<div class=""cmm""><span class=""muted"" title=""' + esc(fmtFull(c.date)) + '"">' + esc(fmtTime(c.date)) + '</span>' +
    '<a class=""' + (c.isLiked ? 'on' : '') + '"" data-act=""cmlike"">' + esc(t('Like')) + '</a>' +
    (c.likeCount ? '<a class=""cnt"" data-act=""cmlikers"" title=""' + esc(names(c.liked)) + '""><i class=""ic ic-likes""></i>' + c.likeCount + '</a>' : '') +
    (canDeleteComment(p, c) ? '<a class=""cdel"" data-act=""cmdel"">' + esc(t('Delete')) + '</a>' : '') + '</div></div></div>';
}

/* ---------- painting: a post can show in two feeds at once (the Wall and a profile) ---------- */
function postNodes(pid) {
  var out = [], list = document.getElementsByClassName ? document.getElementsByClassName('wl-post') : [], i;
  for (i = 0; i < list.length; i++) { if (list[i].getAttribute('data-pid') === String(pid)) out.push(list[i]); }
  return out;
}
function part(node, cls) {
  for (var c = node.firstChild; c; c = c.nextSibling) { if (c.nodeType === 1 && hasClass(c, cls)) return c; }
  return null;
}
function paint(p, what) {
  var nodes = postNodes(p.id), i, n, cms;
  for (i = 0; i < nodes.length; i++) {
    n = nodes[i];
    if (what.body) { part(n, 'pbody').innerHTML = bodyHtml(p, n.getAttribute('data-seq')); checkClamp(n); }
    if (what.foot) part(n, 'pfoot').innerHTML = footHtml(p);
    if (what.cms) { cms = part(n, 'pcms'); cms.innerHTML = commentsHtml(p); toggleClass(cms, 'none', !(p.comments.length || p.commentsCount)); }
  }
}
/* ""See more"" under a long message. A message less than a line over the limit is shown whole
   instead - cutting it would hide part of its last line and offer nothing back. One measured
   while its feed had no size (loaded in the background) is checked again by measureLater. */
var WL_CLAMP_SLACK = 24;
function checkClamp(node) {
  var msg = null, more = null, c, b = part(node, 'pbody');
  if (!b) return;
  for (c = b.firstChild; c; c = c.nextSibling) {
    if (c.nodeType !== 1) continue;
    if (hasClass(c, 'pmsg')) msg = c;
    if (hasClass(c, 'seemore')) more = c;
  }
  if (!msg || !more) return;
  removeClass(node, 'unmeasured');
  if (!hasClass(msg, 'clamp')) { removeClass(more, 'on'); return; }
  if (!msg.clientHeight) { addClass(node, 'unmeasured'); WL.unmeasured = true; return; }
  if (msg.scrollHeight <= msg.clientHeight + WL_CLAMP_SLACK) { removeClass(msg, 'clamp'); removeClass(more, 'on'); return; }
  addClass(more, 'on');
}
function measureLater() {
  if (!WL.unmeasured) return;
  WL.unmeasured = false;
  var list = document.querySelectorAll('.wl-post.unmeasured'), i;
  for (i = 0; i < list.length; i++) checkClamp(list[i]);
}
function feedEl(key) { return $id(key === 'all' ? 'wl-feed-all' : 'wl-feed-alt'); }
function curKey() { return WL.view === 'all' ? 'all' : 'alt'; }

/* Adds a reply's posts to a feed. Returns how many were in the reply. */
function addPosts(data, key, atTop) {
  if (!data || !data.posts || !data.posts.length) return 0;
  var atts = groupBy(data.posts_attachments, 'module_id'), cms = groupBy(data.comments, 'module_id'), catts = groupBy(data.comments_attachment, 'module_id');
  var feed = feedEl(key), html = '', added = [], i, p, id, existing;
  for (i = 0; i < data.posts.length; i++) {
    p = data.posts[i];
    if (!p || p.post_id === undefined) continue;
    id = String(p.post_id);
    var post = buildPost(p, atts[id], cms[id], catts);
    existing = WL.posts[id];
    if (existing) post = mergePost(existing, post);
    WL.posts[id] = post;
    if (feedHas(feed, id)) { paint(post, { body: 1, foot: 1, cms: 1 }); continue; }
    html += postHtml(post);
    added.push(id);
  }
  if (html) {
    feed.insertAdjacentHTML(atTop ? 'afterbegin' : 'beforeend', html);
    for (i = 0; i < added.length; i++) { var ns = postNodes(added[i]); for (var j = 0; j < ns.length; j++) checkClamp(ns[j]); }
  }
  return data.posts.length;
}
function feedHas(feed, id) {
  for (var c = feed.firstChild; c; c = c.nextSibling) { if (c.nodeType === 1 && c.getAttribute('data-pid') === id) return true; }
  return false;
}
function removePost(pid) {
  var nodes = postNodes(pid), i;
  for (i = 0; i < nodes.length; i++) nodes[i].parentNode.removeChild(nodes[i]);
  delete WL.posts[pid];
  updateState();
}

/* ---------- feed loading ---------- */
function feedPath(key, page) {
  var pg = page ? '/' + page : '';
  if (key === 'all') return 'list/all' + pg;
  switch (WL.view) {
    case 'user': return 'user/' + WL.viewUser + pg;
    case 'ann': return 'list/announcement' + pg;
    case 'poll': return 'list/poll' + pg;
    case 'fav': return 'list/favorite' + pg;
    case 'tag': return 'hashtag/' + pathPart(WL.viewArg) + pg;
    case 'search': return 'search/' + pathPart(WL.viewArg) + pg;
  }
  return 'post/' + WL.viewPost;
}
/* A search word or tag as one path segment: the Wall's router takes letters, digits and % ~ . _ - only */
function pathPart(s) {
  return encodeURIComponent(s).replace(/[!'()*~]/g, function (c) { return '%' + c.charCodeAt(0).toString(16).toUpperCase(); });
}
/* The server filters one page of 10 posts at a time for a search, so an empty page is not
   the end: this many empty pages in a row is. */
var WL_SEARCH_EMPTY_PAGES = 6;
function resetFeed(key) {
  var f = WL.feeds[key];
  f.gen++; f.page = 0; f.done = false; f.loading = false; f.empty = 0;
  feedEl(key).innerHTML = '';
}
function loadFeed(key) {
  var f = WL.feeds[key], gen = f.gen, page = f.page;
  if (f.loading || f.done) return;
  f.loading = true;
  if (feedEl(key).firstChild) setMore('loading'); else showState('loading');
  wlcall('GET', feedPath(key, page), null, function (r) {
    if (gen !== f.gen) return;
    f.loading = false;
    if (!r.ok) {
      if (feedEl(key).firstChild) setMore('error', r.error); else showState('error', r.error);
      return;
    }
    if (key === 'all' && page === 0) { WL.newPosts = 0; showNewPill(); hostCall('postnotify', 0); }
    if (key === 'alt' && WL.view === 'user' && page === 0) paintProfile(r.data && r.data.award);
    /* page 0 of any list moves the server's read marker to that list's newest post, which
       would raise the icon's new-post count again: page 0 of the Wall puts it back */
    if (key === 'alt' && page === 0 && WL.feeds.all.page) refreshTop(true);
    var n = addPosts(r.data, key, false);
    f.page++;
    if (key === 'alt' && WL.view === 'search') { f.empty = n ? 0 : f.empty + 1; if (f.empty >= WL_SEARCH_EMPTY_PAGES) f.done = true; }
    else if (!n || WL.view === 'post' && key === 'alt') f.done = true;
    if (WL.view === 'post' && key === 'alt' && WL.viewPost) flashPost(WL.viewPost);
    updateState();
    fillPage();
  });
}
/* Keep loading while the column does not reach well below the fold - the Wall's pages
   are only 4 posts long. */
function fillPage() {
  var key = curKey(), f = WL.feeds[key], sc = $id('wl-scroll');
  if (f.loading || f.done || curKey() !== key) return;
  if (sc.scrollHeight - sc.scrollTop - sc.clientHeight < 900) loadFeed(key);
}
function refreshTop(holdReset) {
  if (!WL.ready) return;
  WL.stale = false;
  wlcall('GET', 'list/all', null, function (r) {
    if (!r.ok) return;
    var feed = feedEl('all'), fresh = [], i, id, posts = (r.data && r.data.posts) || [];
    for (i = 0; i < posts.length; i++) { id = String(posts[i].post_id); if (!feedHas(feed, id)) fresh.push(posts[i]); }
    var fdata = { posts: fresh, posts_attachments: r.data.posts_attachments, comments: r.data.comments, comments_attachment: r.data.comments_attachment };
    var known = { posts: [], posts_attachments: r.data.posts_attachments, comments: r.data.comments, comments_attachment: r.data.comments_attachment };
    for (i = 0; i < posts.length; i++) { if (feedHas(feed, String(posts[i].post_id))) known.posts.push(posts[i]); }
    addPosts(known, 'all', false);
    addPosts(fdata, 'all', true);
    WL.newPosts = 0; showNewPill();
    if (!holdReset) hostCall('postnotify', 0);
    if (WL.feeds.all.page === 0) WL.feeds.all.page = 1;
    updateState();
  });
}
function reload() {
  closePops();
  if (WL.view === 'all') { resetFeed('all'); WL.newPosts = 0; showNewPill(); loadFeed('all'); }
  else { resetFeed('alt'); loadFeed('alt'); }
  loadCount();
  if (WL.trends.loaded) loadTrends();
}

/* ---------- states ---------- */
function showState(kind, detail) {
  var el = $id('wl-state'), h = '';
  if (kind === 'loading') {
    h = '<div class=""wl-card sk""><i class=""a""></i><i class=""b""></i><i class=""c""></i><i class=""d""></i><i class=""e""></i></div>' +
        '<div class=""wl-card sk""><i class=""a""></i><i class=""b""></i><i class=""c""></i><i class=""d""></i><i class=""e""></i></div>';
    el.style.padding = '0'; el.style.textAlign = 'left';
  } else {
    el.style.padding = ''; el.style.textAlign = '';
    if (kind === 'error') {
      h = '<span class=""disc""><i class=""ic ic-alert""></i></span><h3>' + esc(t('Could not load the Wall')) + '</h3><p class=""muted"">' + esc(detail || '') + '</p>' +
          '<button type=""button"" class=""wl-btn pri"" data-act=""refresh"">' + esc(t('Try again')) + '</button>';
    } else if (kind === 'empty') {
      var found = WL.view === 'search' || WL.view === 'tag';
      h = '<span class=""disc""><i class=""ic ic-comment""></i></span><h3>' + esc(t(found ? 'No posts found' : 'No posts yet')) + '</h3><p class=""muted"">' +
          esc(WL.view === 'all' ? t('Share news, polls and awards with your team.') : WL.view === 'fav' ? t('Star a post to keep it here.') :
              found ? t('Try another word.') : t('Nothing has been posted here yet.')) + '</p>';
    }
  }
  el.innerHTML = h;
  toggleClass(el, 'on', !!h);
  if (kind !== 'loading') setMore('');
}
function updateState() {
  var key = curKey(), f = WL.feeds[key], has = !!feedEl(key).firstChild;
  if (has) showState('');
  else if (f.done) showState('empty');
  setMore(has && !f.loading ? (f.done ? '' : 'idle') : (f.loading && has ? 'loading' : ''));
}
function setMore(kind, detail) {
  var el = $id('wl-more');
  if (kind === 'loading') el.innerHTML = '<span class=""spin""></span>';
  else if (kind === 'error') el.innerHTML = '<span class=""muted"">' + esc(detail || '') + '</span> <a data-act=""more"">' + esc(t('Try again')) + '</a>';
  else el.innerHTML = '';
}
function showNewPill() {
  var el = $id('wl-newpill');
  $id('wl-newtxt').innerHTML = esc(t('New posts')) + (WL.newPosts > 1 ? ' (' + WL.newPosts + ')' : '');
  toggleClass(el, 'on', WL.newPosts > 0 && WL.view === 'all');
}
function toast(text, isErr) {
  var el = $id('wl-toast');
  el.innerHTML = esc(text);
  el.className = 'on' + (isErr ? ' err' : '');
  clearTimeout(WL.toastTimer);
  WL.toastTimer = setTimeout(function () { el.className = ''; }, 4500);
}
function confirmBox(title, text, okText, cb) {
  $id('wl-mt').innerHTML = esc(title);
  $id('wl-mx').innerHTML = esc(text);
  $id('wl-mok').innerHTML = esc(okText);
  WL.modalCb = cb;
  addClass($id('wl-modal'), 'on');
  try { $id('wl-mok').focus(); } catch (e) { }
}
function closeModal(ok) {
  removeClass($id('wl-modal'), 'on');
  var cb = WL.modalCb; WL.modalCb = null;
  if (ok && cb) cb();
}
function hostCall(name, a, b) {
  try { var h = wlhost(); if (b !== undefined) h[name](a, b); else if (a !== undefined) h[name](a); else h[name](); } catch (e) { }
}

/* ---------- views: the Wall, one person's posts, one post ---------- */
function setView(view, arg) {
  closePops();
  var sc = $id('wl-scroll');
  if (WL.view === 'all') WL.feeds.all.top = sc.scrollTop;
  WL.view = view;
  WL.viewArg = view === 'tag' || view === 'search' ? String(arg || '') : '';
  if (view !== 'search') $id('wl-find').value = '';
  markMenu();
  document.body.className = document.body.className.replace(/\s*\bv-(alt|user|post|list)\b/g, '');
  if (view === 'all') {
    feedEl('alt').innerHTML = '';
    WL.feeds.alt.gen++;
    $id('wl-huser').innerHTML = '';
    showNewPill();
    updateState();
    sc.scrollTop = WL.feeds.all.top;
    measureLater(); /* posts added while this feed was hidden */
    if (WL.stale) refreshTop(false);
    if (!WL.feeds.all.page && !WL.feeds.all.loading) loadFeed('all');
    return;
  }
  addClass(document.body, 'v-alt');
  addClass(document.body, view === 'user' ? 'v-user' : view === 'post' ? 'v-post' : 'v-list');
  WL.viewUser = view === 'user' ? cleanId(arg) : '';
  WL.viewPost = view === 'post' ? cleanId(arg) : '';
  showNewPill();
  if (view === 'user') {
    var u = user(WL.viewUser);
    $id('wl-huser').innerHTML = avatar(WL.viewUser, 32) + '<div class=""htx""><div class=""hn"">' + esc(u.name) + '</div></div>';
    paintProfile(null);
  } else {
    $id('wl-huser').innerHTML = '<div class=""htx"" style=""margin-left:0""><div class=""hn"">' + esc(viewTitle(view)) + '</div></div>';
  }
  resetFeed('alt');
  sc.scrollTop = 0;
  loadFeed('alt');
}
/* ---------- right side box: menu, search, trends ---------- */
function viewTitle(view) {
  switch (view) {
    case 'ann': return t('Announcements');
    case 'poll': return t('Polls');
    case 'fav': return t('Favorites');
    case 'tag': return '#' + WL.viewArg;
    case 'search': return t('Search') + ': ' + WL.viewArg;
  }
  return t('Post');
}
function markMenu() {
  var items = $id('wl-side').getElementsByTagName('div'), i, el, v, on;
  for (i = 0; i < items.length; i++) {
    el = items[i];
    if (!hasClass(el, 'smi')) continue;
    v = el.getAttribute('data-view');
    on = v ? v === WL.view : WL.view === 'tag' && el.getAttribute('data-tag') === WL.viewArg;
    toggleClass(el, 'on', on);
  }
}
function sideShown() { var s = $id('wl-side'); return !!s && s.offsetWidth > 0; }
/* The box only shows in a wide window, so the trends are asked for the first time it does */
function sideCheck() { if (WL.ready && !WL.trends.loaded && !WL.trends.loading && sideShown()) loadTrends(); }
function loadTrends() {
  WL.trends.loading = true;
  wlcall('GET', 'trends', null, function (r) {
    WL.trends.loading = false;
    WL.trends.loaded = true;
    var list = r.ok && r.data && r.data.length ? r.data : [], h = '', i, n;
    for (i = 0; i < list.length && i < 10; i++) {
      n = String(list[i].name || '');
      if (!n) continue;
      h += '<div class=""smi"" data-act=""tag"" data-tag=""' + esc(n) + '"" title=""#' + esc(n) + '""><span class=""tgh"">#</span><span class=""tgn"">' + esc(n) + '</span>' +
        (num(list[i].tag_count) ? '<span class=""tgc muted"">' + num(list[i].tag_count) + '</span>' : '') + '</div>';
    }
    $id('wl-trends').innerHTML = h || '<div class=""snone muted"">' + esc(t(r.ok ? 'No trends yet' : 'Could not load the trends')) + '</div>';
    markMenu();
    slimpoke();
  });
}
function findPosts() {
  var q = $id('wl-find').value.replace(/^\s+|\s+$/g, '');
  if (!q) { if (WL.view === 'search') setView('all'); return; }
  setView('search', q);
}
function favPost(p) {
  var on = !p.isFav;
  p.isFav = on;
  paint(p, { body: 1 });
  wlcall('POST', on ? 'favorite' : 'unfavorite', { post_id: num(p.id) }, function (r) {
    if (r.ok) return;
    p.isFav = !on;
    paint(p, { body: 1 });
    toast(r.error || t('Could not update favorites'), true);
  });
}
function paintProfile(awards) {
  var u = user(WL.viewUser), d = [u.group, u.email], dl = [], i, h = '';
  for (i = 0; i < d.length; i++) { if (d[i]) dl.push(esc(d[i])); }
  if (awards && awards.length) {
    for (i = 0; i < awards.length; i++) {
      var tp = WL_AWARD_TEXT.hasOwnProperty(awards[i].type) ? awards[i].type : 'award';
      h += '<span title=""' + esc(t(WL_AWARD_TEXT[tp])) + '""><i class=""awi aw-' + tp + '""></i>' + num(awards[i].count) + '</span>';
    }
  }
  $id('wl-profile').innerHTML = '<div class=""wl-card prof"">' + avatar(WL.viewUser, 40) + '<div class=""ptx""><div class=""pn"">' + esc(u.name) + '</div>' +
    (dl.length ? '<div class=""pd muted"">' + dl.join(' &middot; ') + '</div>' : '') + (h ? '<div class=""paws"">' + h + '</div>' : '') + '</div></div>';
}
function flashPost(pid) {
  var nodes = postNodes(pid), n = null, i, sc = $id('wl-scroll');
  for (i = 0; i < nodes.length; i++) { if (nodes[i].offsetHeight > 0) { n = nodes[i]; break; } }
  if (!n) return false;
  var top = 0, e = n;
  while (e && e !== sc) { top += e.offsetTop; e = e.offsetParent; }
  sc.scrollTop = Math.max(0, top - 12);
  removeClass(n, 'flash');
  setTimeout(function () { addClass(n, 'flash'); }, 30);
  return true;
}
function openPost(pid) {
  pid = cleanId(pid);
  if (!pid) return;
  closePops();
  if (WL.view !== 'all') setView('all');
  if (!flashPost(pid)) setView('post', pid);
}

/* ---------- post actions ---------- */
function postOf(el) { var n = up(el, 'wl-post'); return n ? WL.posts[n.getAttribute('data-pid')] : null; }
function likePost(p) {
  var was = p.isLiked;
  p.isLiked = !was;
  p.likeCount = Math.max(0, p.likeCount + (was ? -1 : 1));
  if (was) { var k = idx(p.liked, WL.me); if (k > -1) p.liked.splice(k, 1); } else if (idx(p.liked, WL.me) < 0) p.liked.push(WL.me);
  paint(p, { foot: 1 });
  wlcall('POST', was ? 'unlike' : 'like', { post_id: num(p.id) }, function (r) {
    if (r.ok) return;
    p.isLiked = was;
    p.likeCount = Math.max(0, p.likeCount + (was ? 1 : -1));
    if (was) p.liked.push(WL.me); else { var j = idx(p.liked, WL.me); if (j > -1) p.liked.splice(j, 1); }
    paint(p, { foot: 1 });
    toast(r.error, true);
  });
}
function ackPost(p) {
  if (p.isAck) return;
  p.isAck = true; p.ackCount++; if (idx(p.ack, WL.me) < 0) p.ack.push(WL.me);
  paint(p, { foot: 1 });
  wlcall('POST', 'acknowledge', { post_id: num(p.id) }, function (r) {
    if (r.ok) return;
    p.isAck = false; p.ackCount = Math.max(0, p.ackCount - 1);
    var j = idx(p.ack, WL.me); if (j > -1) p.ack.splice(j, 1);
    paint(p, { foot: 1 });
    toast(r.error, true);
  });
}
function deletePost(p) {
  confirmBox(t('Delete post'), t('Delete this post and its comments?'), t('Delete'), function () {
    wlcall('POST', 'delete', { post_id: num(p.id) }, function (r) {
      if (r.ok && r.data) removePost(p.id);
      else toast(r.error || t('The post could not be deleted.'), true);
    });
  });
}
function vote(p, node) {
  var inputs = node.getElementsByTagName('input'), picks = [], i, body = { post_id: num(p.id) };
  for (i = 0; i < inputs.length; i++) { if (inputs[i].checked && String(inputs[i].name).indexOf('wlpoll') === 0) picks.push(String(inputs[i].value)); }
  if (!picks.length) { toast(t('Choose an answer first.'), true); return; }
  body['answer_post_' + p.id] = (p.content && truthy(p.content.multiple_choice)) ? picks : picks[0];
  wlcall('POST', 'poll_vote', body, function (r) {
    if (!r.ok) { toast(r.error, true); return; }
    if (r.data && r.data.post_input !== undefined) p.input = String(r.data.post_input || '');
    else { for (i = 0; i < picks.length; i++) p.input += ',' + WL.me + '#' + picks[i]; }
    p.isVoted = true;
    paint(p, { body: 1 });
  });
}
function openImages(p, el) {
  var cm = up(el, 'cm'), list = p.atts, imgs = [], i, c;
  if (cm) {
    for (i = 0; i < p.comments.length; i++) { if (p.comments[i].id === cm.getAttribute('data-cid')) { list = p.comments[i].atts; break; } }
  }
  for (i = 0; i < list.length; i++) { if (isImage(list[i])) imgs.push(photoUrl(list[i], 940)); }
  if (imgs.length) hostCall('openimages', imgs.join(','), String(num(el.getAttribute('data-idx'))));
}
/* A picture inside comment text: the Wall's own in the viewer, a web one in the browser */
function openPicture(url) {
  url = String(url || '');
  if (WL.site && url.toLowerCase().indexOf(WL.site.toLowerCase() + '/') === 0) hostCall('openimages', url, '0');
  else if (/^https?:\/\//i.test(url)) hostCall('openlink', url);
}
function downloadFile(el) {
  /* Wall v2 sends download_url; the PHP Wall's is built from encrypt_key */
  var url = el.getAttribute('data-url'), key = el.getAttribute('data-key');
  if (!url && key) url = WL.api + '/api/v1/wall/download/' + key;
  if (!url) return;
  hostCall('download', url, el.getAttribute('data-name') || 'file');
}

/* ---------- comments ---------- */
function commentBox(node) {
  var n = part(node, 'pcnew');
  return n ? n.getElementsByTagName('textarea')[0] : null;
}
function focusComment(node) {
  var ta = commentBox(node);
  if (ta) { try { ta.focus(); } catch (e) { } }
}
/* The box shows only after Comment is clicked, as on the old page. The Comment button opens and closes it;
   the ""N comments"" count only opens it. */
function toggleComment(p, node, canClose) {
  var nodes = postNodes(p.id), i, n;
  p.cmOpen = !(canClose && p.cmOpen);
  for (i = 0; i < nodes.length; i++) { n = part(nodes[i], 'pcnew'); if (n) toggleClass(n, 'off', !p.cmOpen); }
  if (p.cmOpen) focusComment(node);
}
function sendComment(p, node) {
  var ta = commentBox(node), text;
  if (!ta || ta.getAttribute('data-busy')) return;
  text = toCommentText(ta.value);
  if (!text) return;
  ta.setAttribute('data-busy', '1');
  ta.disabled = true;
  wlcall('POST', 'comment_save', { comment_id: 0, message: text, module_id: num(p.id), module_type: 'O' }, function (r) {
    ta.removeAttribute('data-busy');
    ta.disabled = false;
    if (!r.ok || !r.data || !r.data.comment_id) { toast(r.error || t('The comment could not be saved.'), true); return; }
    ta.value = '';
    growComment(ta);
    p.comments.push({ id: String(r.data.comment_id), post: p.id, by: WL.me, date: num(r.data.created_date) || Math.floor(new Date().getTime() / 1000),
      message: text, likeCount: 0, liked: [], isLiked: false, atts: [] });
    p.commentsCount++;
    paint(p, { foot: 1, cms: 1 });
    try { ta.focus(); } catch (e) { }
  });
}
function commentOf(p, el) {
  var cm = up(el, 'cm'), id = cm ? cm.getAttribute('data-cid') : '', i;
  for (i = 0; i < p.comments.length; i++) { if (p.comments[i].id === id) return p.comments[i]; }
  return null;
}
function likeComment(p, c) {
  var was = c.isLiked;
  c.isLiked = !was; c.likeCount = Math.max(0, c.likeCount + (was ? -1 : 1));
  if (was) { var k = idx(c.liked, WL.me); if (k > -1) c.liked.splice(k, 1); } else if (idx(c.liked, WL.me) < 0) c.liked.push(WL.me);
  paint(p, { cms: 1 });
  wlcall('POST', was ? 'comment_unlike' : 'comment_like', { comment_id: num(c.id) }, function (r) {
    if (r.ok) return;
    c.isLiked = was; c.likeCount = Math.max(0, c.likeCount + (was ? 1 : -1));
    if (was) c.liked.push(WL.me); else { var j = idx(c.liked, WL.me); if (j > -1) c.liked.splice(j, 1); }
    paint(p, { cms: 1 });
    toast(r.error, true);
  });
}
function deleteComment(p, c) {
  confirmBox(t('Delete comment'), t('Delete this comment?'), t('Delete'), function () {
    wlcall('POST', 'comment_delete', { comment_id: num(c.id) }, function (r) {
      if (!r.ok || !r.data) { toast(r.error || t('The comment could not be deleted.'), true); return; }
      var k = p.comments.indexOf(c);
      if (k > -1) p.comments.splice(k, 1);
      p.commentsCount = Math.max(0, p.commentsCount - 1);
      paint(p, { foot: 1, cms: 1 });
    });
  });
}
function previousComments(p, el) {
  if (!p.comments.length || el.getAttribute('data-busy')) return;
  el.setAttribute('data-busy', '1');
  el.innerHTML = '<span class=""spin"" style=""width:14px;height:14px""></span>';
  wlcall('GET', 'comments/' + num(p.id) + '/' + num(p.comments[0].id), null, function (r) {
    var list = r.ok && r.data && r.data.comments, catts = r.ok && r.data ? groupBy(r.data.comments_attachment, 'module_id') : {}, i, j, c, dup;
    if (list && list.length) {
      for (i = 0; i < list.length; i++) {
        c = buildComment(list[i], catts); dup = false;
        for (j = 0; j < p.comments.length; j++) { if (p.comments[j].id === c.id) { dup = true; break; } }
        if (!dup) p.comments.push(c);
      }
      sortComments(p.comments);
    }
    /* nothing older came back: the count was ahead of the list, so stop offering more */
    if (r.ok && (!list || !list.length)) p.commentsCount = p.comments.length;
    fixCommentCount(p);
    paint(p, { cms: 1, foot: 1 });
    if (!r.ok) toast(r.error, true);
  });
}
function growComment(ta) {
  ta.style.height = '20px';
  var h = Math.min(ta.scrollHeight, 120);
  ta.style.height = h + 'px';
  ta.style.overflowY = ta.scrollHeight > 120 ? 'auto' : 'hidden';
}
function growMsg(ta) {
  ta.style.height = 'auto';
  ta.style.height = Math.min(Math.max(ta.scrollHeight + 2, 72), 260) + 'px';
}

/* ---------- notifications ---------- */
function setBell(n) {
  WL.bell = Math.max(0, num(n));
  var b = $id('wl-bdg');
  b.innerHTML = WL.bell > 99 ? '99+' : String(WL.bell);
  toggleClass(b, 'on', WL.bell > 0);
}
function loadCount() {
  wlcall('GET', 'get_count', null, function (r) {
    if (!r.ok || !r.data) return;
    var n = num(r.data.user_notification_count);
    setBell(n);
    if (n) hostCall('notify', n);
  });
}
function toggleBell() {
  var pop = $id('wl-notif');
  if (hasClass(pop, 'on')) { removeClass(pop, 'on'); return; }
  closePops();
  addClass(pop, 'on');
  WL.notif = { page: 0, done: false, loading: false };
  $id('wl-nlist').innerHTML = '';
  loadNotifications();
  setBell(0);
  hostCall('notify', 0);
}
function loadNotifications() {
  var nf = WL.notif, list = $id('wl-nlist');
  if (nf.loading || nf.done) return;
  nf.loading = true;
  list.insertAdjacentHTML('beforeend', '<div class=""nnone"" id=""wl-nspin""><span class=""spin""></span></div>');
  wlcall('GET', 'notification' + (nf.page ? '/' + nf.page : ''), null, function (r) {
    var sp = $id('wl-nspin'), items = r.json && r.json.items, h = '', unread = [], i, n;
    if (sp) sp.parentNode.removeChild(sp);
    nf.loading = false;
    if (r.status < 200 || r.status > 299) {
      list.insertAdjacentHTML('beforeend', '<div class=""nnone muted"">' + esc(r.error || t('The Wall did not answer.')) + '</div>');
      nf.done = true; return;
    }
    if (!items || !items.length) {
      nf.done = true;
      if (!nf.page) list.innerHTML = '<div class=""nnone""><span class=""disc""><i class=""ic ic-bell""></i></span><p class=""muted"">' + esc(t('No notifications yet')) + '</p></div>';
      return;
    }
    for (i = 0; i < items.length; i++) {
      n = items[i];
      if (!num(n.is_read) && num(n.user_id)) unread.push(num(n.notification_id));
      h += notificationHtml(n);
    }
    list.insertAdjacentHTML('beforeend', h);
    nf.page++;
    if (unread.length) wlcall('POST', 'notification_update', { ids: unread }, null);
  });
}
function notificationHtml(n) {
  var actors = [], parts = String(n.post_by || '').split(','), i, k, txt, more, first = '', action, obj = '';
  for (i = 0; i < parts.length; i++) {
    k = parts[i].indexOf('#');
    if (k < 1) continue;
    actors.push({ id: parts[i].substring(0, k), name: parts[i].substring(k + 1) });
  }
  if (actors.length) first = actors[0].id;
  txt = '';
  for (i = 0; i < actors.length && i < 2; i++) txt += (i ? ', ' : '') + esc(actors[i].name);
  more = actors.length - 2;
  if (more > 0) txt += ' ' + esc(t('and')) + ' ' + more + ' ' + esc(t(more === 1 ? 'other' : 'others'));
  action = { C: 'commented on', L: 'liked', A: 'acknowledged', OA: 'posted a new announcement' }[n.module_action] || 'updated';
  if (n.module_action !== 'OA') {
    obj = String(n.created_by) === WL.me ? esc(t(n.module_type === 'C' ? 'your comment' : 'your post'))
      : '<b>' + esc(user(n.created_by).name) + '</b>' + esc(t(n.module_type === 'C' ? ""'s comment"" : ""'s post""));
  }
  return '<div class=""ni' + (!num(n.is_read) ? ' un' : '') + '"" data-act=""openpost"" data-pid=""' + esc(n.post_id) + '"">' + (first ? avatar(first, 32, true) : '') +
    '<div class=""nx""><div><b>' + txt + '</b> ' + esc(t(action)) + ' ' + obj + '</div>' +
    (n.subject ? '<div class=""ns muted"">' + emojify(esc(String(n.subject).replace(/<[^>]*>/g, ''))) + '</div>' : '') +
    '<div class=""nt muted"">' + esc(fmtTime(n.posted_on)) + '</div></div></div>';
}
function closePops() {
  removeClass($id('wl-notif'), 'on');
  hideSugg();
  closePeople();
  closeEmoji();
}

/* ---------- who liked / acknowledged: the list behind a count ---------- */
function showPeople(kind, p, c) {
  closePops();
  WL.people = { kind: kind, pid: p.id, cid: c ? c.id : '' };
  renderPeople();
  addClass($id('wl-people'), 'on');
  sizePeople();
  $id('wl-plist').scrollTop = 0;
  slimpoke();
  if (kind === 'ack') return;
  /* the list on hand can be behind (a like that came in as a notification), so ask again */
  wlcall('POST', c ? 'clikes' : 'likes', c ? { comment_id: num(c.id) } : { post_id: num(p.id) }, function (r) {
    if (!r.ok || !r.data || WL.posts[p.id] !== p) return;
    var o = c || p;
    o.likeCount = num(r.data.like_count); o.liked = csv(r.data.liked);
    paint(p, c ? { cms: 1 } : { foot: 1 });
    if (WL.people && WL.people.pid === p.id && WL.people.cid === (c ? c.id : '')) { renderPeople(); slimpoke(); }
  });
}
function renderPeople() {
  var s = WL.people, p = s ? WL.posts[s.pid] : null, c = null, list, ids = [], h = '', i, id, u;
  if (!p) { closePeople(); return; }
  if (s.cid) { for (i = 0; i < p.comments.length; i++) { if (p.comments[i].id === s.cid) c = p.comments[i]; } if (!c) { closePeople(); return; } }
  list = s.kind === 'ack' ? p.ack : (c || p).liked;
  /* the newest first, like the old page; ids no longer in the user list are left out */
  for (i = list.length - 1; i >= 0; i--) {
    id = String(list[i]);
    if ((WL.users[id] || id === WL.me) && idx(ids, id) < 0) ids.push(id);
  }
  for (i = 0; i < ids.length; i++) {
    u = user(ids[i]);
    h += '<div class=""ppr"" data-act=""user"" data-uid=""' + esc(ids[i]) + '"">' + avatar(ids[i], 32, true) +
      '<div class=""ppx""><div class=""ppnm"">' + esc(u.name) + '</div>' + (u.group ? '<div class=""ppd muted"">' + esc(u.group) + '</div>' : '') + '</div></div>';
  }
  $id('wl-ppi').className = 'ic ' + (s.kind === 'ack' ? 'ic-acks' : 'ic-likes');
  $id('wl-ppt').innerHTML = esc(t(s.kind === 'ack' ? 'Acknowledged by' : 'Liked by'));
  $id('wl-ppn').innerHTML = ids.length ? String(ids.length) : '';
  $id('wl-plist').innerHTML = h || '<div class=""ppnone muted"">' + esc(t('No one yet')) + '</div>';
}
/* a short window keeps the whole card on screen */
function sizePeople() {
  if (!hasClass($id('wl-people'), 'on')) return;
  var h = document.documentElement.clientHeight || document.body.clientHeight;
  $id('wl-plist').style.maxHeight = Math.max(120, Math.min(360, h - 80 - 50 - 24)) + 'px';
}
function closePeople() {
  WL.people = null;
  removeClass($id('wl-people'), 'on');
}

/* ---------- composer ---------- */
function openComposer() {
  var c = $id('wl-comp');
  if (hasClass(c, 'open')) return;
  addClass(c, 'open');
  renderAnswers();
  setTimeout(function () { try { $id(C.type === 'W' ? 'wl-awq' : 'wl-subj').focus(); } catch (e) { } }, 0);
}
function resetComposer() {
  C.type = 'M'; C.award = 'heart'; C.awardUsers = []; C.files = []; C.answers = ['', '']; C.busy = false;
  $id('wl-subj').value = ''; $id('wl-msg').value = ''; $id('wl-awq').value = '';
  $id('wl-ack').checked = false; $id('wl-pmulti').checked = false; $id('wl-pres').checked = true; $id('wl-phide').checked = true;
  $id('wl-msg').style.height = '';
  setType('M'); renderAwardChips(); renderFiles(); renderAnswers(); composerError('');
  closeEmoji(); EMO.last = null;
  removeClass($id('wl-comp'), 'open');
  setBusy(false);
}
function setType(tp) {
  C.type = tp;
  var c = $id('wl-comp'), tabs = c.getElementsByTagName('span'), i;
  c.className = c.className.replace(/\bt-[MAWP]\b/g, '') + ' t-' + tp;
  c.className = c.className.replace(/\s+/g, ' ');
  for (i = 0; i < tabs.length; i++) { if (hasClass(tabs[i], 'ctab')) toggleClass(tabs[i], 'on', tabs[i].getAttribute('data-type') === tp); }
  $id('wl-msg').setAttribute('placeholder', t(tp === 'P' ? 'Ask a question' : tp === 'W' ? 'Say why (optional)' : 'Write your message'));
  composerError('');
}
function renderAwardTiles() {
  var h = '', i, a;
  for (i = 0; i < WL_AWARDS.length; i++) {
    a = WL_AWARDS[i];
    h += '<span class=""awt' + (a === C.award ? ' on' : '') + '"" data-act=""awtype"" data-aw=""' + a + '"" title=""' + esc(t(WL_AWARD_TEXT[a])) + '""><i class=""awi aw-' + a + '""></i><b>' + esc(t(WL_AWARD_TEXT[a])) + '</b></span>';
  }
  $id('wl-awtiles').innerHTML = h;
}
function renderAwardChips() {
  var h = '', i;
  for (i = 0; i < C.awardUsers.length; i++) {
    h += '<span class=""awchip"">' + avatar(C.awardUsers[i], 22, true) + esc(user(C.awardUsers[i]).name) + '<i class=""x ic ic-close"" data-act=""awrm"" data-uid=""' + esc(C.awardUsers[i]) + '""></i></span>';
  }
  $id('wl-awchips').innerHTML = h;
}
function showSugg() {
  var q = String($id('wl-awq').value || '').toLowerCase().replace(/^\s+|\s+$/g, ''), out = [], i, u, h = '';
  C.suggQ = $id('wl-awq').value;
  for (i = 0; i < WL.userList.length && out.length < 60; i++) {
    u = WL.userList[i];
    if (idx(C.awardUsers, u.id) > -1) continue;
    if (q && u.name.toLowerCase().indexOf(q) < 0 && u.email.toLowerCase().indexOf(q) < 0) continue;
    out.push(u);
  }
  C.sugg = out; C.suggIdx = 0;
  for (i = 0; i < out.length; i++) {
    h += '<div class=""sg' + (i === 0 ? ' on' : '') + '"" data-act=""awpick"" data-uid=""' + esc(out[i].id) + '"">' + avatar(out[i].id, 28, true) +
      '<div class=""sgt""><div class=""sgn"">' + esc(out[i].name) + '</div>' + (out[i].group || out[i].email ? '<div class=""sgd muted"">' + esc(out[i].group || out[i].email) + '</div>' : '') + '</div></div>';
  }
  if (!h) h = '<div class=""sgnone muted"">' + esc(WL.userList.length ? t('No match') : t('The user list could not be loaded.')) + '</div>';
  var s = $id('wl-sugg');
  s.innerHTML = h;
  s.scrollTop = 0;
  addClass(s, 'on');
}
/* closes the list only; the box keeps its focus ring until the focus leaves it (onFocusOut) */
function hideSugg() { removeClass($id('wl-sugg'), 'on'); }
function moveSugg(d) {
  var s = $id('wl-sugg'), rows = s.childNodes, i;
  if (!C.sugg.length) return;
  C.suggIdx = Math.max(0, Math.min(C.sugg.length - 1, C.suggIdx + d));
  for (i = 0; i < rows.length; i++) toggleClass(rows[i], 'on', i === C.suggIdx);
  var r = rows[C.suggIdx];
  if (r.offsetTop < s.scrollTop) s.scrollTop = r.offsetTop;
  else if (r.offsetTop + r.offsetHeight > s.scrollTop + s.clientHeight) s.scrollTop = r.offsetTop + r.offsetHeight - s.clientHeight;
}
function pickAwardUser(uid) {
  uid = String(uid);
  if (idx(C.awardUsers, uid) < 0) C.awardUsers.push(uid);
  $id('wl-awq').value = ''; C.suggQ = '';
  renderAwardChips();
  hideSugg();
  composerError('');
  try { $id('wl-awq').focus(); } catch (e) { }
}
function renderAnswers() {
  var h = '', i;
  for (i = 0; i < C.answers.length; i++) {
    h += '<div class=""ansrow""><input type=""text"" class=""inp"" maxlength=""200"" data-ans=""' + i + '"" value=""' + esc(C.answers[i]) + '"" placeholder=""' + esc(t('Option') + ' ' + (i + 1)) + '"">' +
      (C.answers.length > 2 ? '<button type=""button"" class=""ibtn"" data-act=""rmans"" data-ans=""' + i + '"" title=""' + esc(t('Remove')) + '""><i class=""ic ic-close""></i></button>' : '') + '</div>';
  }
  $id('wl-answers').innerHTML = h;
  $id('wl-addans').style.display = C.answers.length >= WL_MAX_ANSWERS ? 'none' : '';
}
function readAnswers() {
  var list = $id('wl-answers').getElementsByTagName('input'), i;
  for (i = 0; i < list.length; i++) C.answers[num(list[i].getAttribute('data-ans'))] = list[i].value;
}
function renderFiles() {
  var h = '', i, f;
  for (i = 0; i < C.files.length; i++) {
    f = C.files[i];
    h += '<span class=""cfile"" title=""' + esc(f.name) + '"">' + (f.thumb ? '<span class=""th"" style=""background-image:url(\'' + esc(f.thumb) + '\')""></span>' :
      '<span class=""fc""><i class=""ic ic-file""></i>' + esc(f.name) + '</span>') + '<span class=""rm"" data-act=""rmfile"" data-fid=""' + esc(f.id) + '""><i class=""ic ic-close""></i></span></span>';
  }
  $id('wl-cfiles').innerHTML = h;
}
function wl_attached(json) {
  var list = [], i;
  try { list = JSON.parse(json) || []; } catch (e) { }
  for (i = 0; i < list.length; i++) {
    if (C.files.length >= WL_MAX_FILES) { composerError(t('Up to 10 files can go in one post.')); break; }
    C.files.push(list[i]);
  }
  openComposer();
  renderFiles();
}
function composerError(text) {
  var e = $id('wl-cerr');
  e.innerHTML = esc(text || '');
  toggleClass(e, 'on', !!text);
}
function setBusy(b) {
  C.busy = b;
  var btn = $id('wl-postbtn');
  btn.disabled = b;
  btn.innerHTML = esc(t(b ? 'Posting...' : 'Post'));
}
function submitPost() {
  if (C.busy) return;
  readAnswers();
  var subject = String($id('wl-subj').value || '').replace(/^\s+|\s+$/g, ''), message = toServerText($id('wl-msg').value), body, i, a, ans = [], ids = [];
  body = { post_subject: unemojify(subject), post_message: message, post_type: C.type, post_to: '' };
  if (C.type === 'W') {
    if (!C.awardUsers.length) { composerError(t('Choose who gets the award.')); return; }
    body.award_type = C.award;
    body.award_users = C.awardUsers.slice(0);
  } else if (C.type === 'P') {
    for (i = 0; i < C.answers.length; i++) {
      a = String(C.answers[i] || '').replace(/^\s+|\s+$/g, '');
      if (a) ans.push({ id: String(ans.length + 1), answer: unemojify(a) });
    }
    if (ans.length < 2) { composerError(t('A poll needs at least two options.')); return; }
    if (!subject && !message) { composerError(t('Write the question first.')); return; }
    body.answers = ans;
    body.multiple_choice = $id('wl-pmulti').checked ? '1' : '0';
    body.result_after_vote = $id('wl-pres').checked ? '1' : '0';
    body.hide_identity = $id('wl-phide').checked ? '1' : '0';
  } else if (C.type === 'A') {
    body.ack_required = $id('wl-ack').checked ? '1' : '0';
  }
  if (C.type !== 'W' && C.type !== 'P' && !subject && !message && !C.files.length) { composerError(t('Write something or add a file first.')); return; }
  for (i = 0; i < C.files.length; i++) ids.push(C.files[i].id);
  composerError('');
  setBusy(true);
  var id = 'r' + (++WL.seq);
  WL.reqs[id] = function (r) {
    setBusy(false);
    if (!r.ok || !r.data || !r.data.post) { composerError(r.error || t('The post could not be saved.')); return; }
    var data = { posts: [r.data.post], posts_attachments: r.data.attachments || [] };
    resetComposer();
    if (WL.view !== 'all') setView('all');
    addPosts(data, 'all', true);
    updateState();
    $id('wl-scroll').scrollTop = 0;
  };
  try { wlhost().savepost(id, JSON.stringify(body), ids.join(',')); }
  catch (e) { delete WL.reqs[id]; setBusy(false); composerError(String(e.message || e)); }
}

/* ---------- messages from the server (XMPP plugin notification) ---------- */
function wl_message(text, inactive, front) {
  var d = null, pid, p, c, i;
  try { d = JSON.parse(text); } catch (e) { return; }
  if (!d || !WL.ready || String(d.posted_by) === WL.me) return;
  pid = String(d.module_id || '');
  p = WL.posts[pid];
  if (pid && p) {
    if (d.deleted && d.module_type === 'O') { removePost(pid); return; }
    if (d.module_type === 'C' && d.deleted) {
      for (i = 0; i < p.comments.length; i++) { if (p.comments[i].id === String(d.comment_id)) { p.comments.splice(i, 1); p.commentsCount = Math.max(0, p.commentsCount - 1); break; } }
      paint(p, { foot: 1, cms: 1 });
      return;
    }
    if (d.module_type === 'C' && d.module_action === 'L') {
      for (i = 0; i < p.comments.length; i++) {
        c = p.comments[i];
        if (c.id === String(d.comment_id)) { c.likeCount++; if (d.posted_by && idx(c.liked, d.posted_by) < 0) c.liked.push(String(d.posted_by)); break; }
      }
      paint(p, { cms: 1 });
    } else if (d.module_action === 'C' && d.comment_id) {
      wlcall('GET', 'comment/' + num(pid) + '/' + num(d.comment_id), null, function (r) {
        var list = r.ok && r.data && r.data.comments;
        if (!list || !list.length) return;
        c = buildComment(list[0], groupBy(r.data.comments_attachment, 'module_id'));
        for (i = 0; i < p.comments.length; i++) { if (p.comments[i].id === c.id) return; }
        p.comments.push(c); p.commentsCount++;
        sortComments(p.comments);
        paint(p, { foot: 1, cms: 1 });
      });
    } else if (d.module_action === 'L') {
      wlcall('POST', 'likes', { post_id: num(pid) }, function (r) {
        if (!r.ok || !r.data) return;
        p.likeCount = num(r.data.like_count); p.liked = csv(r.data.liked);
        paint(p, { foot: 1 });
      });
    } else if (d.module_action === 'A') {
      p.ackCount++;
      if (d.posted_by && idx(p.ack, d.posted_by) < 0) p.ack.push(String(d.posted_by));
      paint(p, { foot: 1 });
    }
    setBell(WL.bell + 1);
    hostCall('notify', WL.bell);
    return;
  }
  if (d.module_action === 'L' || d.module_action === 'C' || d.module_action === 'A' || d.comment_id) {
    setBell(WL.bell + 1);
    hostCall('notify', WL.bell);
    return;
  }
  if (d.deleted) return;
  /* a new post. With the Wall not on screen it is loaded quietly; on screen the reader
     is told and nothing moves under them. At the top of a Wall in the window they are
     working in (front) it is shown at once, so the icon's new-post count (raised after
     this call) is cleared again when the post arrives. Minimized or behind another
     window, it waits behind ""New posts"" with the count, as on the old page. */
  if (inactive === true || inactive === 'true' || WL.view !== 'all') { WL.stale = true; if (WL.view === 'all') refreshTop(true); return; }
  var sc = $id('wl-scroll');
  if ((front === true || front === 'true') && sc.scrollTop < 40 && !hasClass($id('wl-comp'), 'open')) { refreshTop(false); return; }
  WL.newPosts++;
  showNewPill();
  hostCall('postnotify', WL.newPosts);
}
function wl_active() { if (WL.ready && (WL.stale || WL.newPosts)) refreshTop(true); measureLater(); }
function wl_shown() {
  if (!WL.ready) return;
  if (WL.stale && WL.view === 'all') refreshTop(true);
  measureLater();
  slimpoke();
}
function wl_setstandalone(v) {
  WL.standalone = v === true || v === 'true';
  toggleClass(document.body, 'standalone', WL.standalone);
  $id('wl-popbtn').title = t(WL.standalone ? 'Put back in the main window' : 'Open in a separate window');
}
function wl_settheme(dark, css) {
  toggleClass(document.body, 'dark-theme', dark === true || dark === 'true');
  var old = $id('wl-theme'), st = document.createElement('style');
  st.id = 'wl-theme';
  st.type = 'text/css';
  if (st.styleSheet) st.styleSheet.cssText = css; else st.appendChild(document.createTextNode(css));
  if (old) old.parentNode.replaceChild(st, old); else document.getElementsByTagName('head')[0].appendChild(st);
}
function wl_toast(text, isErr) { toast(text, isErr === true || isErr === 'true'); }
function wl_reload() { if (WL.ready) { if (WL.view !== 'all') setView('all'); reload(); } }
function slimpoke() { try { if (typeof slimbarpoll === 'function') slimbarpoll(); } catch (e) { } }

/* ---------- events ---------- */
function onClick(e) {
  e = e || window.event;
  var target = e.target || e.srcElement, el = upAct(target), act, p, node;
  if (upTag(target, 'A')) stop(e);
  if (!up(target, 'wl-pop') && !(el && el.getAttribute('data-act') === 'bell')) removeClass($id('wl-notif'), 'on');
  if (!up(target, 'awpick')) hideSugg();
  if (!up(target, 'wl-emoji') && !(el && el.getAttribute('data-act') === 'emoji')) closeEmoji();
  if (target.id === 'wl-people') { closePeople(); return; }
  if (!el) return;
  act = el.getAttribute('data-act');
  node = up(el, 'wl-post');
  p = node ? WL.posts[node.getAttribute('data-pid')] : null;
  switch (act) {
    case 'link': hostCall('openlink', el.getAttribute('href')); break;
    case 'cimg': openPicture(el.getAttribute('src')); break;
    case 'user': if (el.getAttribute('data-uid')) setView('user', el.getAttribute('data-uid')); break;
    case 'back': setView('all'); break;
    case 'menu': setView(el.getAttribute('data-view') || 'all'); break;
    case 'tag': setView('tag', el.getAttribute('data-tag')); break;
    case 'find': findPosts(); break;
    case 'refresh': reload(); break;
    case 'bell': toggleBell(); break;
    case 'popout': hostCall('togglewindow'); break;
    case 'shownew': refreshTop(false); $id('wl-scroll').scrollTop = 0; break;
    case 'more': setMore(''); loadFeed(curKey()); break;
    case 'openpost': openPost(el.getAttribute('data-pid')); break;
    case 'mok': closeModal(true); break;
    case 'mcancel': closeModal(false); break;
    case 'ppclose': closePeople(); break;
    case 'compose': openComposer(); break;
    case 'attach': if (!C.busy) hostCall('pickfiles'); break;
    case 'emoji': toggleEmoji(el); break;
    case 'emotab': showEmoTab(num(el.getAttribute('data-cat'))); break;
    case 'emo': pickEmoji(el.getAttribute('data-n')); break;
    case 'ctype': setType(el.getAttribute('data-type')); if (C.type === 'W') { try { $id('wl-awq').focus(); } catch (x) { } } break;
    case 'awtype': C.award = el.getAttribute('data-aw'); renderAwardTiles(); break;
    case 'awfocus': try { $id('wl-awq').focus(); } catch (x) { } break;
    case 'awpick': pickAwardUser(el.getAttribute('data-uid')); break;
    case 'awrm': C.awardUsers.splice(idx(C.awardUsers, el.getAttribute('data-uid')), 1); renderAwardChips(); if (hasClass($id('wl-sugg'), 'on')) showSugg(); break;
    case 'addans': readAnswers(); if (C.answers.length < WL_MAX_ANSWERS) { C.answers.push(''); renderAnswers(); var ins = $id('wl-answers').getElementsByTagName('input'); try { ins[ins.length - 1].focus(); } catch (x) { } } break;
    case 'rmans': readAnswers(); C.answers.splice(num(el.getAttribute('data-ans')), 1); renderAnswers(); break;
    case 'rmfile': for (var i = 0; i < C.files.length; i++) { if (String(C.files[i].id) === el.getAttribute('data-fid')) { C.files.splice(i, 1); break; } } renderFiles(); break;
    case 'cancelpost': resetComposer(); break;
    case 'post': submitPost(); break;
  }
  if (!p) return;
  switch (act) {
    case 'like': likePost(p); break;
    case 'likers': showPeople('like', p); break;
    case 'ackers': showPeople('ack', p); break;
    case 'fav': favPost(p); break;
    case 'ack': ackPost(p); break;
    case 'comment': toggleComment(p, node, hasClass(el, 'act')); break;
    case 'delpost': deletePost(p); break;
    case 'seemore': p.expanded = true; paint(p, { body: 1 }); break;
    case 'vote': vote(p, node); break;
    case 'pollres': p.showResults = true; paint(p, { body: 1 }); break;
    case 'pollvote': p.showResults = false; paint(p, { body: 1 }); break;
    case 'img': openImages(p, el); break;
    case 'file': downloadFile(el); break;
    case 'sendcm': sendComment(p, node); break;
    case 'prevcm': previousComments(p, el); break;
    case 'cmlike': var c1 = commentOf(p, el); if (c1) likeComment(p, c1); break;
    case 'cmlikers': var c3 = commentOf(p, el); if (c3) showPeople('like', p, c3); break;
    case 'cmdel': var c2 = commentOf(p, el); if (c2) deleteComment(p, c2); break;
  }
}
function onKeyDown(e) {
  e = e || window.event;
  var target = e.target || e.srcElement, k = e.keyCode, node;
  if (k === 27) { if (hasClass($id('wl-modal'), 'on')) closeModal(false); else closePops(); return; }
  if (hasClass($id('wl-modal'), 'on') && k === 13) { stop(e); closeModal(true); return; }
  if (target.nodeName === 'TEXTAREA' && up(target, 'pcnew') && k === 13 && !e.shiftKey) {
    stop(e);
    node = up(target, 'wl-post');
    if (node && WL.posts[node.getAttribute('data-pid')]) sendComment(WL.posts[node.getAttribute('data-pid')], node);
    return;
  }
  if (target.id === 'wl-msg' && k === 13 && e.ctrlKey) { stop(e); submitPost(); return; }
  if (target.id === 'wl-find' && k === 13) { stop(e); findPosts(); return; }
  if (target.id === 'wl-awq') {
    if (k === 40) { stop(e); if (!hasClass($id('wl-sugg'), 'on')) showSugg(); else moveSugg(1); }
    else if (k === 38) { stop(e); moveSugg(-1); }
    else if (k === 13) { stop(e); if (hasClass($id('wl-sugg'), 'on') && C.sugg[C.suggIdx]) pickAwardUser(C.sugg[C.suggIdx].id); }
    else if (k === 8 && !target.value && C.awardUsers.length) { C.awardUsers.pop(); renderAwardChips(); }
  }
}
function onInput(e) {
  e = e || window.event;
  var target = e.target || e.srcElement;
  if (target.nodeName === 'TEXTAREA' && up(target, 'pcnew')) growComment(target);
  else if (target.id === 'wl-msg') growMsg(target);
  /* IE also fires input when a box with a placeholder gains or loses the focus; only a changed value is typing.
     The names show once letters are typed, and go away when the box is emptied again. */
  else if (target.id === 'wl-awq' && target.value !== C.suggQ) {
    if (/\S/.test(target.value)) showSugg(); else { C.suggQ = target.value; hideSugg(); }
  }
}
function onFocusIn(e) {
  e = e || window.event;
  var target = e.target || e.srcElement, box;
  if (target.id === 'wl-awq') addClass($id('wl-awpick'), 'foc');
  else if (up(target, 'cform') && (target.nodeName === 'TEXTAREA' || (target.nodeName === 'INPUT' && String(target.type).toLowerCase() === 'text'))) EMO.last = target;
  box = up(target, 'cmin');
  if (box) addClass(box, 'foc');
}
/* the emoji button and the picker leave the focus, and so the caret, in the box being written */
function onMouseDown(e) {
  e = e || window.event;
  var target = e.target || e.srcElement, el = upAct(target);
  if (up(target, 'wl-emoji') || (el && el.getAttribute('data-act') === 'emoji')) stop(e);
  /* so do the To box's chips and list: picking a name must not blur the name field, or its focus would reopen the list */
  else if (up(target, 'awpick') && target.id !== 'wl-awq') stop(e);
}
function onFocusOut(e) {
  e = e || window.event;
  var target = e.target || e.srcElement, box = up(target, 'cmin');
  if (target.id === 'wl-awq') { hideSugg(); removeClass($id('wl-awpick'), 'foc'); }
  if (box) removeClass(box, 'foc');
}
function onScroll() {
  var sc = $id('wl-scroll');
  measureLater();
  placeEmoji();
  if (sc.scrollHeight - sc.scrollTop - sc.clientHeight < 900) loadFeed(curKey());
  if (sc.scrollTop < 40 && WL.newPosts && WL.view === 'all') { refreshTop(false); }
}

/* ---------- start ---------- */
var SLIM_FINDER_WALL = function () {
  var out = [], sc = $id('wl-scroll'), nl = $id('wl-nlist'), sg = $id('wl-sugg'), ss = $id('wl-sscroll'), pl = $id('wl-plist'), el = $id('wl-elist');
  if (sc) out.push({ el: sc, narrow: true });
  if (ss && sideShown()) out.push({ el: ss, narrow: true });
  if (nl && hasClass($id('wl-notif'), 'on')) { slimnochain(nl); out.push({ el: nl, narrow: true }); }
  if (sg && hasClass(sg, 'on')) { slimnochain(sg); out.push({ el: sg, narrow: true }); }
  if (pl && hasClass($id('wl-people'), 'on')) { slimnochain(pl); out.push({ el: pl, narrow: true }); }
  if (el && EMO.btn) { slimnochain(el); out.push({ el: el, narrow: true }); }
  return out;
};
function wl_init(cfgText) {
  var cfg = {};
  try { cfg = JSON.parse(cfgText) || {}; } catch (e) { }
  WL.me = String(cfg.me || ''); WL.myName = cfg.name || ''; WL.role = cfg.role || '';
  WL.api = cfg.api || ''; WL.wall = cfg.wall || ''; WL.site = cfg.site || ''; WL.entity = String(cfg.entity || '1');
  if (WL.ready) { reload(); return; }
  WL.ready = true;
  wl_setstandalone(cfg.standalone);
  on(document, 'click', onClick);
  on(document, 'mousedown', onMouseDown);
  on(document, 'keydown', onKeyDown);
  on(document, 'input', onInput);
  on(document, 'focusin', onFocusIn);
  on(document, 'focusout', onFocusOut);
  on($id('wl-scroll'), 'scroll', onScroll);
  on($id('wl-nlist'), 'scroll', function () { var l = $id('wl-nlist'); if (l.scrollHeight - l.scrollTop - l.clientHeight < 80) loadNotifications(); });
  on(window, 'resize', function () { measureLater(); fillPage(); sideCheck(); sizePeople(); placeEmoji(); });
  if (typeof SLIM_OK !== 'undefined') { SLIM_FINDER = SLIM_FINDER_WALL; slimpoke(); }
  renderAwardTiles();
  setType('M');
  $id('wl-cav').innerHTML = avatar(WL.me, 38, true);
  showState('loading');
  loadUsers(function () {
    $id('wl-cav').innerHTML = avatar(WL.me, 38, true);
    loadFeed('all');
    loadCount();
    sideCheck();
  });
}
/* the host starts the page with wl_init when the document is in; the page also says so itself,
   in case the WebBrowser's DocumentCompleted was missed */
on(window, 'load', function () { if (!WL.ready) hostCall('pageready'); });
"))
        ' Value joins the element's text nodes, which here is the single CDATA node. The string
        ' returned is therefore the script exactly as it stands between the quotes, with each
        ' doubled quote already read as one under VB's string literal rules.
        Return main.Value
    End Function
#End Region

End Class
