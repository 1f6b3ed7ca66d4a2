' Builds the HTML fragments and the stylesheet for message reactions in the chat view: a hidden
' bar of quick emoji plus a forward button, a summary of the reactions already on a message with a
' tabbed tooltip listing who reacted, and an empty notification container. The markup calls script
' handlers such as togglereactbar, sendreactmessage, selecttooltoptab and deletereactmessage,
' which must exist in the page. It also uses class names that GetReactMessageCSS styles, so
' renaming a class means changing both. The HTML builders log any exception and return Nothing
' rather than throwing.
Imports System.Text
Imports OM.Client
Imports OM.Common.Modcommon
Imports System.Web.HttpUtility
Imports OM.RD
Imports System.Windows.Forms
Imports OM.OMDB
Imports Newtonsoft.Json
Imports OM.Packet
Imports OM.RichEditControl
Imports OM.Common
Imports OM.Common.Template
Imports System.Xml.Linq


Partial Public Class BrowserHelper

#Region "Message Quick Emoji HTML (Hub)"
    ''' <summary>
    ''' The bar is a smile icon that toggles a hidden list holding one item per configured emoji,
    ''' then an add-more item, a separator and a forward item with a light and a dark image. The
    ''' chatKey argument is not used in the markup.
    ''' </summary>
    Public Shared Function GetReactEmojiHtml(chatKey As String) As String
        Try
            Dim sb As New StringBuilder()
            ' Each icon is embedded from application resources through HtmlHelper, so the fragment
            ' needs no image files beside the page.
            Dim imgsmile As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.emoji, "emoji.png")
            Dim imgadd As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.plus_math_20, "plus_math_20.png")
            Dim imgarrow_light As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.forward_arrow_light_20, "forward_arrow_light_20.png")
            Dim imgarrow_dark As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.forward_arrow_dark_20, "forward_arrow_dark_20.png")

            ' The user's own comma-separated list from settings takes priority. The built-in
            ' default applies only when that setting is null or empty.
            Dim QUICK_EMOJI = ModCommon.OMDB.GetSettingsValue("EmojiList")

            If String.IsNullOrEmpty(QUICK_EMOJI) Then
                QUICK_EMOJI = "👍,❤,😂,😳,😢,🙏"
            End If

            Dim temoji() = QUICK_EMOJI.Split(","c)
            With sb
                .Append("<div class='react-message'>")
                .Append("<span class='smile-trigger'>")
                .AppendFormat("<img class='react-img' onclick=""togglereactbar(this);"" src='{0}' />", imgsmile)
                .Append("</span>")
                .Append("<div class='react-bar-wrap' style='display:none;'>")
                .Append("<ul class='react-bar-list'>")

                ' The Int16 counter would overflow past 32767 entries, which would throw and be
                ' logged by the Catch below.
                For i As Int16 = 0 To temoji.Count - 1
                    ' Each emoji item is clickable through sendreactmessage, and its content is
                    ' the emoji turned into an image by ReplaceEmojiSymbolToImage.
                    .Append("<li class='qem' onclick='sendreactmessage(this);'>")
                    .Append(ReplaceEmojiSymbolToImage(temoji(i)))
                    .Append("</li>")
                Next
                .Append("<li class='qem add-more' onclick='openmorereactmessage(this);'>")
                .AppendFormat("<img src='{0}' />", imgadd)
                .Append("</li>")
                .Append("<li class='qfwd-sep'></li>")
                .AppendFormat("<li class='qfwd' onclick='qfwdclick(this);' title='Forward'><img class='qfwd-light' src='{0}' /><img class='qfwd-dark' src='{1}' /></li>", imgarrow_light, imgarrow_dark)
                .Append("</ul>")
                .Append("</div>")

                .Append("</div>")

            End With

            Return sb.ToString()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Expects reactedUsers as entries separated by ";", each "name||emoji". Empty entries are
    ''' dropped. An entry without "||" makes parts(1) throw, so the whole call logs and returns
    ''' Nothing. With noneedOuterDiv set, only the inner markup is returned, without the wrapping
    ''' element whose id is "re_" plus the message id.
    ''' </summary>
    Public Shared Function GetReactedEmojiHtml(messageID As String, Optional isAmSender As Boolean = False, Optional reactedUsers As String = "", Optional noneedOuterDiv As Boolean = False) As String
        Try
            Dim sb As New StringBuilder()

            Dim hasReactedUsers As Boolean = Not String.IsNullOrEmpty(reactedUsers)

            If Not noneedOuterDiv Then
                ' The wrapper is always emitted with its id, but it is hidden when there are no
                ' reactions, so a reacted-msg element exists even for an unreacted message. The
                ' "my" class marks messages sent by the current user.
                sb.AppendFormat("<div id='re_{0}' class='reacted-msg {1}' onmouseover='javascript: showreacttooltip(this)' onmouseout='hidereacttooltip(this)' style='{2}'>", messageID, IIf(isAmSender, "my", ""), IIf(Not hasReactedUsers, "display:none", ""))
            End If

            If hasReactedUsers Then 'reacted users mode
                Dim rules = Split(reactedUsers, ";").Where(Function(ru) Not String.IsNullOrEmpty(ru)).ToArray

                Dim parts() As String
                Dim emoji As String
                ' Groups reactions by emoji: each key maps to the list of users who chose it. A
                ' repeated name under the same emoji is added again, not merged.
                Dim cd As SafeDictionary(Of String, List(Of ReactedUserDetails)) = New SafeDictionary(Of String, List(Of ReactedUserDetails))

                Dim lstUsers As List(Of ReactedUserDetails)
                ' Counts entries, not distinct users. One person reacting with two emoji counts
                ' twice here and in the All tab.
                Dim totalusers As Int16 = rules.Length
                Dim ONCLICK_DELETE = " onclick='deletereactmessage(this);' style='cursor:pointer;' "
                ' Delete handlers are attached only to rows whose name equals this display name,
                ' so the current user can remove only their own reaction.
                Dim user_userguid = ExClient.Client().Displayname
                ' Selects the layout: above 9 the compact "mini" list with smaller images,
                ' otherwise the "max" list with full-size images. The CSS sizes the icons at 18px
                ' and 22px to match.
                Dim HighVersion = IE_VERSION > 9

                For Each re In rules
                    If Not String.IsNullOrEmpty(re) Then
                        parts = Split(re, "||")
                        emoji = parts(1)
                        If cd.ContainsKey(emoji) Then
                            lstUsers = cd(emoji)
                        Else
                            lstUsers = New List(Of ReactedUserDetails)
                            cd.Add(emoji, lstUsers)
                        End If
                        lstUsers.Add(New ReactedUserDetails() With {.Emoji = emoji, .Name = parts(0)})

                    End If
                Next

                ' When more than one distinct emoji exists, an All tab is added to the tooltip.
                Dim cnttypeMsgs As Int16 = cd.Keys.Count
                'cd.<emoji, users>

                With sb
                    'mini mode always shows at the left of the msg
                    'max mode always shows at bottom of the msg
                    .AppendFormat("<ul class='react-{0}'>", IIf(HighVersion, "mini", "max"))
                    For Each k In cd.Keys
                        emoji = k
                        lstUsers = cd(emoji)

                        Dim cnt = ""
                        Dim noCntClass As Boolean = False
                        ' Worked example: "u1||A;u2||A;u3||B" gives totalusers 3, with A holding
                        ' two users and B holding one. A is followed by a react-cnt item showing
                        ' 2, and B gets class "nocnt" and no count. If there is only one reaction
                        ' in total, neither a class nor a count is written.
                        If totalusers > 1 Then 'must total > 1 to show tab of each emoji & show X user count
                            If lstUsers.Count > 1 Then
                                noCntClass = True
                            Else
                                cnt = "nocnt"
                            End If
                        End If
                        ' The id and emoji are escaped for a JavaScript string literal first and
                        ' then HTML-encoded, because the browser decodes the attribute before
                        ' running the handler. Reversing the order, or skipping either step, lets
                        ' quotes in the values break the onmouseover code.
                        Dim jsMessageID = System.Web.HttpUtility.HtmlEncode(System.Web.HttpUtility.JavaScriptStringEncode(messageID))
                        Dim jsEmoji = System.Web.HttpUtility.HtmlEncode(System.Web.HttpUtility.JavaScriptStringEncode(emoji))
                        If HighVersion Then 'above IE9 shows the mini version here
                            .AppendFormat("<li class='{3}' onmouseover=""autoselecttooltoptab('{1}', '{2}')"">{0}</li>", ReplaceEmojiSymbolToImageMini(emoji), jsMessageID, jsEmoji, cnt)
                        Else
                            .AppendFormat("<li class='{3}' onmouseover=""autoselecttooltoptab('{1}', '{2}')"">{0}</li>", ReplaceEmojiSymbolToImage(emoji), jsMessageID, jsEmoji, cnt)
                        End If

                        If noCntClass Then
                            .AppendFormat("<li class='react-cnt'>{0}</li>", lstUsers.Count)
                        End If
                    Next

                    .Append("</ul>")

                    'max mode tooltip
                    .Append("<div class='tooltip right'>")
                    .Append("<div class='tooltip-arrow'></div>")
                    .Append("<div class='tooltip-inner'>")
                    .Append("<ul class='tooltip-tabs'>")
                    ' The All tab uses uc='0' and tab index 0, matching the "tooltip-list tab0"
                    ' list built below, which holds every reaction.
                    If cnttypeMsgs > 1 Then
                        .AppendFormat("<li uc='0' class='selected' onclick='selecttooltoptab(this, 0)'>{0} <span class='react-cnt'>{1}</span></li>", ChangeLanguageForText("All"), totalusers)
                    End If
                    For Each k In cd.Keys
                        emoji = k
                        lstUsers = cd(emoji)
                        ' Each emoji tab carries the HTML-encoded emoji in uc and the
                        ' script-escaped emoji in the click handler. The per-emoji lists are given
                        ' the class "tab" plus the same encoded emoji, so both forms must stay in
                        ' sync.
                        .AppendFormat("<li uc='{2}' onclick=""selecttooltoptab(this, '{3}')"">{0} <span class='react-cnt'>{1}</span></li>", ReplaceEmojiSymbolToImage(emoji), lstUsers.Count, System.Web.HttpUtility.HtmlEncode(emoji), System.Web.HttpUtility.HtmlEncode(System.Web.HttpUtility.JavaScriptStringEncode(emoji)))
                    Next

                    .Append("</ul>")

                    .Append("<ul class='tooltip-list tab0'>")


                    Dim uphoto As String
                    Dim tempcnt As New StringBuilder
                    Dim ue As String

                    uphoto = String.Format("<img src=""{0}"" />", uphoto)
                    ' One pass fills two outputs. Rows with the emoji icon go straight into the
                    ' tab0 list. Rows without the icon go into tempcnt, which builds one hidden
                    ' list per emoji and is appended only after tab0 is closed, so the lists do
                    ' not nest.
                    For Each k In cd.Keys
                        emoji = k
                        lstUsers = cd(emoji)
                        tempcnt.AppendFormat("<ul class='tooltip-list tab{0}' style='display: none;'>", System.Web.HttpUtility.HtmlEncode(emoji))
                        For Each user In lstUsers
                            uphoto = HtmlHelper.GetUserImagePathOnly(UserCollection.GetUserByName(user.Name), user.Name)
                            ' User names are HTML-encoded before entering the markup. The photo
                            ' path comes from the user lookup and is inserted as returned.
                            Dim htmlName = System.Web.HttpUtility.HtmlEncode(user.Name)
                            .AppendFormat("<li data-uc='{4}' {2}><img class='uphoto' src='{3}'> {0} {1}</li>", htmlName, ReplaceEmojiSymbolToImage(emoji), IIf(user.Name = user_userguid, ONCLICK_DELETE, ""), uphoto, System.Web.HttpUtility.HtmlEncode(emoji))
                            tempcnt.AppendFormat("<li {1}><img class='uphoto' src='{2}'> {0}</li>", htmlName, IIf(user.Name = user_userguid, ONCLICK_DELETE, ""), uphoto)
                        Next
                        tempcnt.Append("</ul>")
                    Next

                    .Append("</ul>")
                    .Append(tempcnt.ToString())

                    .Append("</div>")
                    .Append("</div>")
                End With

                ' The grouping dictionary is emptied once its markup has been written, since only
                ' the string is returned.
                cd.Clear()
                cd = Nothing
            End If

            If Not noneedOuterDiv Then
                sb.Append("</div>")
            End If
            Return sb.ToString()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty container. The .react-notify rules give it a fixed position near the bottom
    ''' centre and keep it hidden until script fills and shows it.
    ''' </summary>
    Public Shared Function GetReactNotifyHtml() As String
        Dim str As String = "<div class='react-notify'></div>"
        Return str
    End Function

    ''' <summary>
    ''' Builds the stylesheet for every class used by the fragments above. The theme colour, the
    ''' foreground colour and five embedded category images are concatenated into the CSS text, so
    ''' the output changes with the current template colour index.
    ''' </summary>
    Public Shared Function GetReactMessageCSS() As String
        Dim c1 = FromColor(TEMPLATE_COLORS(TEMPLATE_COLOR_INDEX, 0))
        Dim c2 = ToRGB(TEMPLATE_COLORS(TEMPLATE_COLOR_INDEX, 0), "0.2")

        ' These images become the background-image for emoji-cat-0 through emoji-cat-4 inside the
        ' mini layout.
        Dim imgc0 = HtmlHelper.EmbedImageToSourcePath(My.Resources.cat0_mini, "cat0_mini.png")
        Dim imgc1 = HtmlHelper.EmbedImageToSourcePath(My.Resources.cat1_mini, "cat1_mini.png")
        Dim imgc2 = HtmlHelper.EmbedImageToSourcePath(My.Resources.cat2_mini, "cat2_mini.png")
        Dim imgc3 = HtmlHelper.EmbedImageToSourcePath(My.Resources.cat3_mini, "cat3_mini.png")
        Dim imgc4 = HtmlHelper.EmbedImageToSourcePath(My.Resources.cat4_mini, "cat4_mini.png")

        ' The XElement serves only as a holder for the text. Value returns the concatenated string
        ' with the colour and image values already inserted.
        Dim xnode As XElement = New XElement("css")

        ' The CSS shows the bar above the smile on hover of a message, hides it in the centrallog
        ' body, and lets script flip the bar below the smile or change its horizontal direction by
        ' adding classes. The !important flags in those classes let them override both the base
        ' rule and the narrow-view media rule.
        xnode.Add("
.react-message {
position: absolute;
display: none;
/*right: -32px;
top: 4px;*/
top: 0px;
right: -36px;
padding-left: 10px;
padding-right: 10px;
height: 100%;
}
.react-message img{
cursor:pointer;
}
.react-message img.react-img {
background-color: #ffffff;
border-radius: 50%;
padding: 4px;
}
body.dark-theme  .react-message img.react-img {
background-color: transparent;
}
body.custom-theme .react-message img.react-img {
background-color: rgba(240, 240, 240, 0.85);
}
body.dark-theme.custom-theme .react-message img.react-img {
background-color: rgba(240, 240, 240, 0.85);
}
/* The inline emoji bar (shown when the smile is clicked) floats ABOVE the smile, growing AWAY from the
   smile's offset side toward the open chat area so it never clips at the pane edge:
     - receiver (other-message): smile at right:-36px (right of a left bubble) -> anchor RIGHT, grow left.
     - sender (my-message) full view (>1000, bubble floats left): smile at right:-36px -> anchor RIGHT, grow left.
     - sender (my-message) narrow view (1000, bubble on the right): smile at left:-36px -> anchor LEFT, grow right (override below).
   white-space:nowrap keeps the pill on one row. */
.react-bar-wrap {
position: absolute;
bottom: 100%;
right: 0;
left: auto;
margin-bottom: 6px;
white-space: nowrap;
z-index: 10;
}
/* Sender bubble in narrow/docked view sits on the RIGHT with the smile at left:-36px, so grow rightward. */
@media all and (max-width:1000px) {
  .my-message .react-bar-wrap {
    left: 0;
    right: auto;
  }
}
/* Message near the TOP of the pane: the above-the-smile bar is clipped, so JS adds .react-below to flip
   it BELOW the SMILE. NOTE: .react-message is height:100% (full bubble), so 'top:100%' would land below the
   whole bubble — instead use a fixed offset (~smile height) from the top so the bar sits just under the
   smile, which is pinned at the top of .react-message. */
.react-bar-wrap.react-below {
  bottom: auto;
  top: 34px;
  margin-bottom: 0;
  margin-top: 0;
}
/* Horizontal-overflow flips, applied by togglereactbar when the bar's natural grow direction runs off a
   pane edge (common with small/narrow bubbles): switch the layout order. Use !important so these beat both
   the base .react-bar-wrap rule and the @media .my-message override. The matching tail side is set below. */
.react-bar-wrap.react-grow-right { left: 0 !important; right: auto !important; }
.react-bar-wrap.react-grow-left  { right: 0 !important; left: auto !important; }
.react-bar-wrap.react-grow-right .react-bar-list:after { left: 18px !important; right: auto !important; }
.react-bar-wrap.react-grow-left  .react-bar-list:after { right: 18px !important; left: auto !important; }
.message:hover .react-message, .msg_body:hover .react-message {
display: block;
}
body.centrallog .message:hover .react-message, body.centrallog .msg_body:hover .react-message{
display:none;
}
#au_react-emoji{
width: 204px;
}
#au_react-emoji li{
clear: none;
padding: 0px 0px;
border:solid 1px #ffffff;
float:left;
}
#au_react-emoji li:hover{
border:solid 1px #e8e8e8;
/*box-shadow: 2px 3px 10px rgba(0,0,0,0.2);*/
}
#au_react-emoji .popover-content{
padding-left: 5px;
padding-right: 5px;
}
#au_react-emoji .icon-emoji{
margin: 0px 2px 1px 1px;
}
#au_react-emoji li.add-more{
padding: 2px 0px 0px 5px;
/*height: 28px;*/
}
#au_react-emoji li.add-more img {
width:auto;
height:auto;
}
#au_react-emoji li.add-more:hover{
border:solid 1px #ffffff;
}
.reacted-msg {
clear: left;
float: left;
background-color: #313131;
color:#ffffff;
background-color: " & c1 & ";
color:" & FromColor(Template.FORE_COLOR) & ";
padding: 3px 3px 2px 4px;
border-radius: 10px;
margin: -8px 0px 4px 25px;
position: relative;
/*z-index: 10;*/
}
body.custom-theme .reacted-msg{
background-color: rgba(30, 30, 30, 0.5);
}
.group-pane .reacted-msg{
margin-left:65px;
}
.reacted-msg ul {
list-style-type: none;
position:relative;
}
.reacted-msg li {
display: inline;
padding: 0px;
}
.react-mini li, .react-max li{
padding: 1px;
vertical-align: middle;
}
.reacted-msg li.nocnt{
padding-right: 3px;
}
.react-cnt{
font-size: 11px;
margin-left: 2px;
margin-right: 2px;
}
.react-mini .react-cnt{
margin-right: 5px;
margin-left:-2px;
display: inline-block;
line-height: 18px;
height: 18px;
vertical-align: middle;
}
/*body.dark-theme #au_react-emoji li{
border: solid 1px #000000;
}
body.dark-theme #au_react-emoji li:hover {
box-shadow: 2px 3px 10px rgba(255,255,255,0.2);
}
body.dark-theme #au_react-emoji.popover {
background-color: #000000;
}
body.dark-theme #au_react-emoji.popover.bottom > .arrow::after {
border-bottom-color: #000000;
}
body.dark-theme .reacted-msg{
background-color: #000000;
color:#D4D4D4;
}
*/
/*** React Tooltip ***/
.reacted-msg .tooltip{
background-color: #313131;
}
.reacted-msg .tooltip-inner{
padding: 5px 10px 8px 10px;
background-color: transparent;
border-radius: 0px;
}
.tooltip.right .tooltip-arrow{
border-width: 5px 5px 5px 0px;
left: 0px;
right:auto;
top: 50%;
margin-left: -5px;
border-right-color: #ff006c;
}
.tooltip.right .tooltip-arrow.right {
border-width: 5px 0px 5px 5px;
right: 0px;
left:auto;
top: 50%;
margin-right: -5px;
border-left-color: #ff006c;
}
.reacted-msg .tooltip-list{
text-align:left;
max-height:200px;
overflow-y:auto;
}
.reacted-msg .tooltip-list.tab0{
padding-left: 30px !important;
}
.reacted-msg ul.tooltip-list li{
display:block;
padding:5px 2px;
}
ul.tooltip-tabs{
list-style-type: none;
text-align:left;
white-space:nowrap;
margin: 5px 0px 8px 0px;
padding-bottom:3px;
max-width:300px;
overflow-x:auto;
border-bottom: solid 1px #151515;
}
ul.tooltip-tabs li{
display:inline;
padding:5px;
cursor:pointer;
}
ul.tooltip-tabs li:hover {
border-bottom: solid 2px #ff74af;
}
ul.tooltip-tabs li.selected{
border-bottom: solid 2px #ff006c;
}
ul.tooltip-tabs .icon-emoji, .reacted-msg ul.tooltip-list .icon-emoji{
height:auto;
}
.reacted-msg ul.tooltip-list li img.icon-emoji{
position: absolute;
left: 0px;
margin-top:-3px;
}
.reacted-msg ul.tooltip-list li img.uphoto{
border-radius:50%;
width:20px;
height:20px;
vertical-align:middle;
margin-right:2px;
margin-top:-1px;
}
.group-pane .reacted-msg ul.tooltip-list li img.uphoto{
position:static;
}
body.dark-theme .reacted-msg .tooltip{
background-color:#000000;
}
body.dark-theme ul.tooltip-tabs{
border-bottom: solid 1px #2B2B2B;
}
/*** End React Tooltip ***/

.react-mini .emoji-cat-0 {
background-image: url('" & imgc0 & "');
}
.react-mini .emoji-cat-1 {
background-image: url('" & imgc1 & "');
}
.react-mini .emoji-cat-2 {
background-image: url('" & imgc2 & "');
}
.react-mini .emoji-cat-3 {
background-image: url('" & imgc3 & "');
}
.react-mini .emoji-cat-4 {
background-image: url('" & imgc4 & "');
}
.react-mini .icon-emoji {
padding: 1px;
width: 18px;
height: 18px;
margin-top: 0px;
min-height: 18px;
min-width: 18px;
max-height: 18px;
max-width: 18px;
background-repeat:no-repeat;
box-sizing:content-box;
margin:0px;
vertical-align: middle;
}
.react-max .icon-emoji {
min-height: 22px;
min-width: 22px;
max-height: 22px;
max-width: 22px;
}
.react-notify {
margin: 0px auto;
padding: 8px 38px 8px 14px;
left: 50%;
bottom: 10px;
transform: translateX(-50%);
position: fixed;
z-index: 1000;
border-radius: 22px;
background-color: #ffffff;
color: #1c1c20;
display: none;
max-width: 80%;
-webkit-box-shadow: 0 6px 18px rgba(0,0,0,0.18);
box-shadow: 0 6px 18px rgba(0,0,0,0.18);
}
.react-notify span {
width: 100%;
overflow: hidden;
white-space: nowrap;
text-overflow: ellipsis;
box-sizing: border-box;
display: block;
cursor: pointer;
}
body.dark-theme .react-notify {
background-color: #1a1a1f;
color: #f1f1f3;
-webkit-box-shadow: 0 6px 18px rgba(0,0,0,0.45);
box-shadow: 0 6px 18px rgba(0,0,0,0.45);
}
.react-notify-close {
width: 14px;
height: 14px;
padding: 4px;
top: 50%;
right: 6px;
position: absolute;
cursor: pointer;
border-radius: 50%;
display: block;
-ms-transform: translateY(-50%);
-webkit-transform: translateY(-50%);
transform: translateY(-50%);
}
.react-notify-close:hover {
background-color: rgba(0,0,0,0.06);
}
body.dark-theme .react-notify-close:hover {
background-color: rgba(255,255,255,0.10);
}
                        ")

        ' The mini-layout rules from GetReactMiniCSS are appended after a line break, so they
        ' follow these rules in the returned stylesheet.
        Dim str = xnode.Value() & vbCrLf & GetReactMiniCSS()
        Return str
    End Function
End Class
