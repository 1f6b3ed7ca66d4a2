' Builds the HTML and CSS for message reactions in the chat view. GetReactedEmojiHtml turns a
' packed list of "name||emoji" entries into a strip of emoji with counts, plus a hidden tooltip
' that lists who reacted, split into one tab per emoji. ReactionJsString escapes emoji so they can
' be passed to the inline JavaScript handlers in that markup. GetReactMessageCSS and
' GetReactNotifyHtml supply the stylesheet and notification container whose class names
' (reacted-msg, react-mini/react-max, tooltip-tabs, tooltip-list, react-notify) match that markup,
' so renaming a class in one place means renaming it in the others.
Imports Microsoft.VisualBasic.PowerPacks
Imports System.Text.RegularExpressions
Imports System.Reflection
Imports OM.Common
Imports OM.Client

Partial Public Class BrowserHelper

    ''' <summary>
    ''' Expects reactedUsers as ";"-separated entries of "name||emoji". For example,
    ''' "Ann||X;Bob||X;Cy||Y" gives three users in two emoji groups: X with Ann and Bob, Y with Cy.
    ''' With noneedOuterDiv the wrapper div is left off and only its contents are returned, so an
    ''' empty reactedUsers then yields an empty string. On any exception the error is logged and the
    ''' function returns Nothing.
    ''' </summary>
    Public Shared Function GetReactedEmojiHtml(ByVal messageID As String, Optional ByVal isAmSender As Boolean = False, Optional reactedUsers As String = "", Optional noneedOuterDiv As Boolean = False) As String
        Try
            Dim sbHtml As New System.Text.StringBuilder
            Dim anyUserExist = Not String.IsNullOrEmpty(reactedUsers)
            ' The wrapper carries id re_{messageID}. It is still emitted when nobody has reacted,
            ' but hidden with display:none, so the message always has a reaction container.
            If noneedOuterDiv = False Then
                sbHtml.AppendFormat("<div id='re_{0}' class='reacted-msg {1}' onmouseover='javascript: showreacttooltip(this)' onmouseout='hidereacttooltip(this)' style='{2}'>", messageID, IIf(isAmSender = True, "my", ""), IIf(anyUserExist = False, "display:none", ""))
            End If
            If anyUserExist Then
                ' Empty pieces are dropped, so a trailing ";" or a doubled ";;" adds no phantom
                ' user. totalReactedUsers counts entries, not distinct names, so the same name
                ' listed twice is counted twice.
                Dim reactedUserArray = Strings.Split(reactedUsers, ";").Where(Function(ru) Not String.IsNullOrEmpty(ru)).ToArray
                Dim allReactedUsers As New SafeDictionary(Of String, List(Of ReactedUserDetails))
                Dim userDetails As String()
                Dim emoji As String
                Dim userList As List(Of ReactedUserDetails)
                Dim totalReactedUsers As Short = reactedUserArray.Length
                ' Attached only to rows for the current client's own name (compared against
                ' myname), so only those rows get the click-to-remove handler and pointer cursor.
                Dim removebyclick As String = " onclick='deletereactmessage(this);' style='cursor:pointer;' "
                Dim myname As String = ExClient.Client.Displayname
                ' Chooses between the mini and full-size emoji images and the matching
                ' react-mini/react-max class used by the stylesheet. For IE_VERSION 9 or lower the
                ' full-size "max" variant is used.
                Dim useMiniIcons As Boolean = IE_VERSION > 9


                For Each ru As String In reactedUserArray
                    If Not String.IsNullOrEmpty(ru) Then
                        ' An entry with no "||" splits into a single element, so userDetails(1)
                        ' throws and the whole call falls into the Catch.
                        userDetails = Strings.Split(ru, "||")
                        emoji = userDetails(1)

                        ' Groups users by emoji string. The first user with a given emoji creates
                        ' that emoji's list, and later users with the same emoji append to it.
                        If allReactedUsers.ContainsKey(emoji) Then
                            userList = allReactedUsers.Item(emoji)
                        Else
                            userList = New List(Of ReactedUserDetails)
                            allReactedUsers.Add(emoji, userList)
                        End If
                        userList.Add(New ReactedUserDetails With {
                         .Emoji = emoji,
                         .Name = userDetails(0)
                    })
                    End If
                Next

                Dim totalReactedEmoji As Short = allReactedUsers.Keys.Count

                With sbHtml
                    .AppendFormat("<ul class='react-{0}'>", IIf(useMiniIcons = True, "mini", "max"))
                    For Each emoji In allReactedUsers.Keys
                        userList = allReactedUsers.Item(emoji)

                        Dim newclass As String = String.Empty
                        Dim showcnt As Boolean = False
                        ' Count badges appear only when more than one user reacted overall. In the
                        ' example (3 users), X with 2 users gets a "2" badge, and Y with 1 user
                        ' gets the nocnt class and no badge. With a single reaction overall,
                        ' neither the badge nor nocnt is applied.
                        If totalReactedUsers > 1 Then
                            If userList.Count > 1 Then
                                showcnt = True
                            Else
                                newclass = "nocnt"
                            End If
                        End If

                        If useMiniIcons = True Then
                            ' ReactionJsString escapes the emoji for the single-quoted JavaScript
                            ' arguments inside this double-quoted attribute, so symbol characters
                            ' cannot end the string or the attribute.
                            .AppendFormat("<li class='{3}' onmouseover=""autoselecttooltoptab('{1}', '{2}')"">{0}</li>", ReplaceEmojiSymbolToImageMini(emoji), messageID, ReactionJsString(emoji), newclass)
                        Else
                            .AppendFormat("<li class='{3}' onmouseover=""autoselecttooltoptab('{1}', '{2}')"">{0}</li>", ReplaceEmojiSymbolToImage(emoji), messageID, ReactionJsString(emoji), newclass)
                        End If

                        If showcnt Then
                            .AppendFormat("<li class='react-cnt'>{0}</li>", userList.Count)
                        End If
                    Next
                    .Append("</ul>")
                    .Append("<div class='tooltip right'>")
                    .Append("<div class='tooltip-arrow'></div>")
                    .Append("<div class='tooltip-inner'>")
                    .Append("<ul class='tooltip-tabs'>")
                    ' The "All" tab, preselected and carrying uc='0', is added only when there are
                    ' at least two distinct emoji; its badge shows totalReactedUsers (3 in the
                    ' example).
                    If totalReactedEmoji > 1 Then
                        .AppendFormat("<li uc='0' class='selected' onclick='selecttooltoptab(this, 0)'>{0} <span class='react-cnt'>{1}</span></li>", ChangeLanguageForText("All"), totalReactedUsers)
                    End If
                    For Each emoji In allReactedUsers.Keys
                        userList = allReactedUsers.Item(emoji)
                        ' uc holds the HTML-encoded emoji, which matches the tab{emoji} class of
                        ' the per-emoji lists and the data-uc of rows in the tab0 list. The
                        ' onclick gets the JavaScript-escaped form instead.
                        .AppendFormat("<li uc='{2}' onclick=""selecttooltoptab(this, '{3}')"">{0} <span class='react-cnt'>{1}</span></li>", ReplaceEmojiSymbolToImage(emoji), userList.Count, System.Net.WebUtility.HtmlEncode(emoji), ReactionJsString(emoji))
                    Next
                    .Append("</ul>")
                    ' The tab0 list gets every user together with their emoji image. Meanwhile,
                    ' sb_all collects one hidden list per emoji holding only names and photos.
                    ' These lists are appended after tab0 is closed, so they sit beside it in the
                    ' tooltip rather than inside it.
                    .Append("<ul class='tooltip-list tab0'>")
                    Dim sb_all As New System.Text.StringBuilder
                    Dim imgsrc As String
                    Dim imgtag As String = String.Format("<img src=""{0}"" />", imgsrc)
                    For Each emoji In allReactedUsers.Keys
                        userList = allReactedUsers.Item(emoji)
                        sb_all.AppendFormat("<ul class='tooltip-list tab{0}' style='display: none;'>", System.Net.WebUtility.HtmlEncode(emoji))
                        For Each ru As ReactedUserDetails In userList
                            ' Each row's photo path is looked up by the reactor's name; both the
                            ' name and the path are HTML-encoded before going into the markup.
                            imgsrc = HtmlHelper.GetUserImagePathOnly(UserCollection.GetUserByName(ru.Name), ru.Name, False, False)
                            .AppendFormat("<li data-uc='{4}' {2}><img class='uphoto' src='{3}'> {0} {1}</li>", System.Net.WebUtility.HtmlEncode(ru.Name), ReplaceEmojiSymbolToImage(emoji), IIf(ru.Name = myname, removebyclick, ""), System.Net.WebUtility.HtmlEncode(imgsrc), System.Net.WebUtility.HtmlEncode(emoji))
                            sb_all.AppendFormat("<li {1}><img class='uphoto' src='{2}'> {0}</li>", System.Net.WebUtility.HtmlEncode(ru.Name), IIf(ru.Name = myname, removebyclick, ""), System.Net.WebUtility.HtmlEncode(imgsrc))
                        Next
                        sb_all.Append("</ul>")
                    Next
                    .Append("</ul>")
                    .Append(sb_all.ToString)
                    .Append("</div>")
                    .Append("</div>")
                End With

                ' The grouping dictionary is only needed while building this string and is emptied
                ' once the markup is complete.
                allReactedUsers.Clear()
                allReactedUsers = Nothing
            End If

            ' Closes the wrapper only when the first check on noneedOuterDiv opened it, so the
            ' tags stay balanced in both modes.
            If noneedOuterDiv = False Then
                sbHtml.Append("</div>")
            End If

            Return sbHtml.ToString
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Private Shared Function ReactionJsString(ByVal value As String) As String
        Dim sb As New System.Text.StringBuilder
        If value Is Nothing Then Return String.Empty
        For Each c As Char In value
            If Char.IsLetterOrDigit(c) Then
                sb.Append(c)
            Else
                sb.AppendFormat("\u{0:x4}", Convert.ToInt32(c))
            End If
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Returns an empty container whose .react-notify rules in GetReactMessageCSS fix it at the
    ''' bottom centre and hide it by default.
    ''' </summary>
    Public Shared Function GetReactNotifyHtml() As String
        Return "<div class='react-notify'></div>"
    End Function

    Public Shared Function GetReactMessageCSS() As String

        ' Only the first column of the active template colour row feeds the CSS. It sets the
        ' background of the reacted-msg strip, and FORE_COLOR sets its text colour.
        Dim bgColor = FromColor(TEMPLATE_COLORS(TEMPLATE_COLOR_INDEX, 0))
        Dim linkColor = ToRGB(TEMPLATE_COLORS(TEMPLATE_COLOR_INDEX, 0), "0.2")

        ' Each of the five category images is turned into a source string by
        ' HtmlHelper.EmbedImageToSourcePath. These strings become the background-image of the
        ' matching .react-mini .emoji-cat-N rule, so mini emoji draw from these sprites.
        Dim smileEmojiCat0 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.cat0_mini, "cat0_mini.png")
        Dim smileEmojiCat1 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.cat1_mini, "cat1_mini.png")
        Dim smileEmojiCat2 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.cat2_mini, "cat2_mini.png")
        Dim smileEmojiCat3 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.cat3_mini, "cat3_mini.png")
        Dim smileEmojiCat4 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.cat4_mini, "cat4_mini.png")

        ' The stylesheet is written as an XML literal, so its text must stay well-formed XML: a
        ' raw "&" or "<" added to the CSS would stop it compiling. The <%= %> holes insert the
        ' computed colours and image sources as text.
        Dim el As XElement = <css>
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
background-color: <%= bgColor %>;
color:<%= FromColor(FORE_COLOR) %>;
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
background-image: url('<%= smileEmojiCat0 %>');
}
.react-mini .emoji-cat-1 {
background-image: url('<%= smileEmojiCat1 %>');
}
.react-mini .emoji-cat-2 {
background-image: url('<%= smileEmojiCat2 %>');
}
.react-mini .emoji-cat-3 {
background-image: url('<%= smileEmojiCat3 %>');
}
.react-mini .emoji-cat-4 {
background-image: url('<%= smileEmojiCat4 %>');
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
                        </css>
        ' The text content of the literal is the plain CSS with the embedded values filled in; the
        ' mini-icon rules from GetReactMiniCSS are appended after a newline.
        Return el.Value & vbNewLine & GetReactMiniCSS()
    End Function

End Class
