' Builds the complete HTML page for the wall view as one string, along with its theme stylesheet
' and the matching host background color. GetDocument puts the pieces together in order: the main
' and icon CSS, the theme CSS, the slim scrollbar script, the page script, and then the static
' body markup. The dark-theme flag on Template controls three things: the body class, whether
' GetThemeCSS adds color overrides, and which color GetPageBackColor returns. Every user-visible
' text in the body goes through H, which translates it and then HTML-encodes it. Elements are
' exposed to the page script by id and by data-act attributes.
Imports System.Net
Imports System.Text
Imports System.Drawing
Imports System.Xml.Linq
Imports OM.Common

Partial Public NotInheritable Class WallApiHtml

    ''' <summary>
    ''' The scrollbar script block comes before the page script, and inline scripts run in document
    ''' order, so its definitions exist by the time the page script runs. The X-UA-Compatible meta
    ''' asks an embedded Internet Explorer engine to use its newest document mode.
    ''' </summary>
    Public Shared Function GetDocument() As String
        Dim sb As New StringBuilder()
        sb.Append("<!DOCTYPE html><html><head><meta http-equiv=""X-UA-Compatible"" content=""IE=edge""><meta charset=""utf-8""><title>Wall</title>")
        sb.Append("<style id=""wl-main"">").Append(GetCSS()).Append(GetIconCSS()).Append("</style>")
        sb.Append("<style id=""wl-theme"">").Append(GetThemeCSS()).Append("</style>")
        sb.Append("<script id=""om_slimscrollbar"">").Append(SlimScrollBarHtml.GetJS()).Append("</script>")
        sb.Append("<script>").Append(GetJS()).Append("</script>")
        ' The body always has the class "ng" and gains " dark-theme" only when the flag is set,
        ' giving class="ng dark-theme". Every override selector in GetThemeCSS starts with
        ' body.dark-theme, so those rules have no effect without this class.
        sb.Append("</head><body class=""ng").Append(If(Template.IS_DARK_THEME, " dark-theme", "")).Append(""">")
        sb.Append(GetBodyHtml())
        sb.Append("</body></html>")
        Return sb.ToString()
    End Function

    Public Shared Function GetThemeCSS() As String
        ' Builds scrollbar CSS for the six scrollable containers listed in the first argument. The
        ' second argument lists, for each container, the selector that matches an active
        ' .slim-rail sibling while that container is hovered.
        Dim css As String = SlimScrollBarHtml.GetCSS("#wl-scroll, .sscroll, .wl-nlist, .wl-sugg, .wl-plist, .wl-elist", "#wl-scroll:hover ~ .slim-rail.on, .sscroll:hover ~ .slim-rail.on, .wl-nlist:hover ~ .slim-rail.on, .wl-sugg:hover ~ .slim-rail.on, .wl-plist:hover ~ .slim-rail.on, .wl-elist:hover ~ .slim-rail.on", False)
        ' In the light theme only the scrollbar CSS is returned, and no color overrides are added.
        If Not Template.IS_DARK_THEME Then Return css

        ' Converts template colors to CSS color text. The background color is used for the body,
        ' header, popups and cards. The left menu color is used for inputs and pickers. The
        ' control separator color fills secondary buttons. The panel split color is used for their
        ' borders and their pressed state.
        Dim cBg As String = OM.Common.Modcommon.FromColor(Template.BACKGROUND_COLOR)
        Dim cFg As String = OM.Common.Modcommon.FromColor(Template.FORE_COLOR)
        Dim cInp As String = OM.Common.Modcommon.FromColor(Template.LEFT_MENU_COLOR)
        Dim cSec As String = OM.Common.Modcommon.FromColor(Template.CONTROL_SEP_COLOR)
        Dim cBd As String = OM.Common.Modcommon.FromColor(Template.PANEL_SPLIT_COLOR)
        ' The XML literal serves as a multi-line template with the color strings embedded. Reading
        ' .Value returns its plain text content, which is appended after the scrollbar CSS.
        Return css & <css>
body.dark-theme, body.dark-theme #wl-head{background-color:<%= cBg %>;color:<%= cFg %>}
body.dark-theme .wl-pop, body.dark-theme #wl-modal .mcard, body.dark-theme #wl-people .pcard, body.dark-theme .wl-sugg, body.dark-theme .wl-emoji{background-color:<%= cBg %>}
body.dark-theme .inp, body.dark-theme .awpick, body.dark-theme .cmin{background-color:<%= cInp %>;color:<%= cFg %>}
body.dark-theme .wl-btn.sec{background-color:<%= cSec %>;border-color:<%= cBd %>;color:#c9ced8}
body.dark-theme .wl-btn.sec:hover{border-color:#4BA5FF;color:<%= cFg %>}
body.dark-theme .wl-btn.sec:active{background-color:<%= cBd %>}
</css>.Value
    End Function

    Public Shared Function GetPageBackColor() As Color
        ' In the dark theme the host uses the same template background that the dark CSS gives the
        ' body. Otherwise it uses the fixed light grey RGB(243, 244, 247).
        If Template.IS_DARK_THEME Then Return Template.BACKGROUND_COLOR
        Return Color.FromArgb(243, 244, 247)
    End Function

    Private Shared Function GetBodyHtml() As String
        ' The CDATA sections keep the markup as literal text, so .Value returns raw HTML, and only
        ' the H(...) pieces spliced between them are encoded. The composer starts with class t-M,
        ' which matches the "M" tab marked "on". The tabs M, A, W and P correspond to the sections
        ' cs-A, cs-W and cs-P, and M has no extra section. Among the poll toggles, "show results
        ' after voting" and "hide voters" start checked, and "multiple answers" starts unchecked.
        ' The side menu offers the views all, ann, poll and fav, and the emoji tabs use the
        ' categories 0 through 5. Two feed containers, wl-feed-all and wl-feed-alt, sit side by
        ' side above the state and more placeholders.
        Return <html><![CDATA[
<div id="wl-head">
  <div class="hin">
    <button type="button" class="ibtn" id="wl-back" data-act="back" title="]]><%= H("Back") %><![CDATA["><i class="ic ic-back"></i></button>
    <div class="htitle" id="wl-title"><span class="ht">]]><%= H("Wall") %><![CDATA[</span></div>
    <div class="huser" id="wl-huser"></div>
    <span class="hsp"></span>
    <button type="button" class="ibtn" data-act="refresh" title="]]><%= H("Refresh") %><![CDATA["><i class="ic ic-refresh"></i></button>
    <span class="bellw"><button type="button" class="ibtn" id="wl-bellbtn" data-act="bell" title="]]><%= H("Notifications") %><![CDATA["><i class="ic ic-bell"></i></button><span class="bdg" id="wl-bdg"></span></span>
    <button type="button" class="ibtn" id="wl-popbtn" data-act="popout" title="]]><%= H("Open in a separate window") %><![CDATA["><i class="ic ic-popout"></i></button>
  </div>
</div>
<div id="wl-notif" class="wl-pop">
  <div class="nh">]]><%= H("Notifications") %><![CDATA[</div>
  <div class="wl-nlist" id="wl-nlist"></div>
</div>
<div id="wl-scroll">
  <div class="wl-col">
    <div id="wl-profile"></div>
    <div id="wl-comp" class="wl-card t-M">
      <div class="cbar" data-act="compose">
        <span id="wl-cav"></span>
        <span class="cfake">]]><%= H("Share something with your team...") %><![CDATA[</span>
        <button type="button" class="ibtn" data-act="attach" title="]]><%= H("Add photos or files") %><![CDATA["><i class="ic ic-photo"></i></button>
      </div>
      <div class="cform">
        <div class="ctabs">
          <span class="ctab on" data-act="ctype" data-type="M"><i class="ic ic-msg"></i>]]><%= H("Post") %><![CDATA[</span>
          <span class="ctab" data-act="ctype" data-type="A"><i class="ic ic-ann"></i>]]><%= H("Announcement") %><![CDATA[</span>
          <span class="ctab" data-act="ctype" data-type="W"><i class="ic ic-award"></i>]]><%= H("Award") %><![CDATA[</span>
          <span class="ctab" data-act="ctype" data-type="P"><i class="ic ic-poll"></i>]]><%= H("Poll") %><![CDATA[</span>
        </div>
        <div class="csec cs-W">
          <div class="clabel">]]><%= H("Award") %><![CDATA[</div>
          <div class="awtiles" id="wl-awtiles"></div>
          <div class="clabel">]]><%= H("To") %><![CDATA[</div>
          <div class="awpick" id="wl-awpick" data-act="awfocus">
            <span id="wl-awchips"></span><input type="text" id="wl-awq" class="awq" autocomplete="off" placeholder="]]><%= H("Type a name") %><![CDATA[">
            <div class="wl-sugg" id="wl-sugg"></div>
          </div>
        </div>
        <input type="text" id="wl-subj" class="inp" maxlength="250" placeholder="]]><%= H("Subject") %><![CDATA[">
        <textarea id="wl-msg" class="inp ta" rows="3" placeholder="]]><%= H("Write your message") %><![CDATA["></textarea>
        <div class="csec cs-P">
          <div class="clabel">]]><%= H("Options") %><![CDATA[</div>
          <div id="wl-answers"></div>
          <a class="lnk" id="wl-addans" data-act="addans"><i class="ic ic-plus"></i>]]><%= H("Add option") %><![CDATA[</a>
          <div class="ctog"><label class="tg"><input type="checkbox" id="wl-pmulti"><span class="tk"></span></label><span>]]><%= H("Allow multiple answers") %><![CDATA[</span></div>
          <div class="ctog"><label class="tg"><input type="checkbox" id="wl-pres" checked="checked"><span class="tk"></span></label><span>]]><%= H("Show results only after voting") %><![CDATA[</span></div>
          <div class="ctog"><label class="tg"><input type="checkbox" id="wl-phide" checked="checked"><span class="tk"></span></label><span>]]><%= H("Hide who voted") %><![CDATA[</span></div>
        </div>
        <div class="csec cs-A">
          <div class="ctog"><label class="tg"><input type="checkbox" id="wl-ack"><span class="tk"></span></label><span>]]><%= H("Ask everyone to acknowledge") %><![CDATA[</span></div>
        </div>
        <div class="cfiles" id="wl-cfiles"></div>
        <div class="cerr" id="wl-cerr"></div>
        <div class="cfoot">
          <button type="button" class="ibtn" data-act="attach" title="]]><%= H("Add photos or files") %><![CDATA["><i class="ic ic-attach"></i></button>
          <button type="button" class="ibtn" data-act="emoji" title="]]><%= H("Emoji") %><![CDATA["><i class="ic ic-emoji"></i></button>
          <span class="hsp"></span>
          <button type="button" class="wl-btn sec" data-act="cancelpost">]]><%= H("Cancel") %><![CDATA[</button>
          <button type="button" class="wl-btn pri" id="wl-postbtn" data-act="post">]]><%= H("Post") %><![CDATA[</button>
        </div>
      </div>
    </div>
    <div id="wl-feed-all" class="wl-feed"></div>
    <div id="wl-feed-alt" class="wl-feed"></div>
    <div id="wl-state"></div>
    <div id="wl-more"></div>
  </div>
</div>
<div id="wl-side"><div class="sscroll" id="wl-sscroll">
  <div class="wl-card sbox">
    <div class="sfind"><input type="text" id="wl-find" class="inp" maxlength="100" autocomplete="off" placeholder="]]><%= H("Search posts") %><![CDATA["><button type="button" class="ibtn" data-act="find" title="]]><%= H("Search") %><![CDATA["><i class="ic ic-search"></i></button></div>
  </div>
  <div class="wl-card sbox">
    <div class="sh">]]><%= H("Menu") %><![CDATA[</div>
    <div class="smi on" data-act="menu" data-view="all"><i class="ic ic-home"></i>]]><%= H("My Wall") %><![CDATA[</div>
    <div class="smi" data-act="menu" data-view="ann"><i class="ic ic-ann"></i>]]><%= H("Announcements") %><![CDATA[</div>
    <div class="smi" data-act="menu" data-view="poll"><i class="ic ic-poll"></i>]]><%= H("Polls") %><![CDATA[</div>
    <div class="smi" data-act="menu" data-view="fav"><i class="ic ic-star"></i>]]><%= H("Favorites") %><![CDATA[</div>
  </div>
  <div class="wl-card sbox">
    <div class="sh">]]><%= H("Trends") %><![CDATA[</div>
    <div id="wl-trends"></div>
  </div>
</div></div>
<div id="wl-newpill" data-act="shownew"><i class="ic ic-up"></i><span id="wl-newtxt"></span></div>
<div id="wl-toast"></div>
<div id="wl-modal"><div class="mcard"><div class="mt" id="wl-mt"></div><div class="mx" id="wl-mx"></div><div class="mf"><button type="button" class="wl-btn sec" data-act="mcancel">]]><%= H("Cancel") %><![CDATA[</button><button type="button" class="wl-btn dng" id="wl-mok" data-act="mok"></button></div></div></div>
<div id="wl-people"><div class="pcard">
  <div class="pph"><i class="ic" id="wl-ppi"></i><span class="ppt" id="wl-ppt"></span><span class="ppn muted" id="wl-ppn"></span><span class="hsp"></span><button type="button" class="ibtn" data-act="ppclose" title="]]><%= H("Close") %><![CDATA["><i class="ic ic-close"></i></button></div>
  <div class="wl-plist" id="wl-plist"></div>
</div></div>
<div id="wl-emoji" class="wl-emoji">
  <div class="emtabs" id="wl-emtabs"><button type="button" class="emt" data-act="emotab" data-cat="0" title="]]><%= H("Recent") %><![CDATA["><i class="ic ic-erecent"></i></button><button type="button" class="emt" data-act="emotab" data-cat="1" title="]]><%= H("Smileys & People") %><![CDATA["><i class="ic ic-esmile"></i></button><button type="button" class="emt" data-act="emotab" data-cat="2" title="]]><%= H("Nature") %><![CDATA["><i class="ic ic-enature"></i></button><button type="button" class="emt" data-act="emotab" data-cat="3" title="]]><%= H("Objects") %><![CDATA["><i class="ic ic-eobject"></i></button><button type="button" class="emt" data-act="emotab" data-cat="4" title="]]><%= H("Places") %><![CDATA["><i class="ic ic-eplace"></i></button><button type="button" class="emt" data-act="emotab" data-cat="5" title="]]><%= H("Symbols") %><![CDATA["><i class="ic ic-esymbol"></i></button></div>
  <div class="emname" id="wl-emname"></div>
  <div class="wl-elist" id="wl-elist"></div>
</div>
]]></html>.Value
    End Function

    ''' <summary>
    ''' Translation comes first and encoding second, so the translated text is what gets escaped.
    ''' For example, "Smileys &amp; People" is emitted as "Smileys &amp;amp; People" if the
    ''' translation keeps the ampersand. A double quote becomes &amp;quot;, so a translated title
    ''' cannot end the surrounding title="..." attribute early.
    ''' </summary>
    Private Shared Function H(ByVal key As String) As String
        Return WebUtility.HtmlEncode(Modcommon.ChangeLanguageForText(key))
    End Function

End Class
