Imports System.Linq
Imports System.Xml.Linq

Partial Public Class BrowserHelper

    ''' <summary>
    ''' Builds the style sheet for the inline formatting classes md-bold, md-italic, md-strike and
    ''' md-code, plus the md-block variant of md-code. The message markup must already carry these
    ''' class names; this method only styles them and never produces or changes markup. The text is
    ''' wrapped in a local XElement and read straight back through Value, so the element is never
    ''' kept or serialized.
    ''' </summary>
    Public Shared Function GetMarkdownCSS() As String
        ' The bold, italic and strike rules carry !important, so any page rule without !important
        ' cannot undo them. The plain .md-code background has no !important, so the bubble
        ' overrides below win over it on !important alone. Between the two !important overrides,
        ' 'body.dark-theme .other-message .md-code' outranks '.other-message .md-code' by
        ' specificity. As a result, in the dark theme incoming chips get the white overlay while
        ' outgoing chips keep rgba(0,0,0,0.22). The overrides set only background-color, so a
        ' block chip (.md-code.md-block) inside a bubble still takes its 6px 8px padding and
        ' pre-wrap from the block rule. The overlays are translucent, so the chip colour is
        ' derived from the bubble underneath. For example, 22% black over a colour channel of 200
        ' gives about 156 (200 × 0.78), and 14% white over a dark channel of 40 gives about 70 (40
        ' × 0.86 + 255 × 0.14).
        Dim settingcss As XElement = New XElement("css", "" & vbLf &
"/*** WhatsApp markdown ***/" & vbLf &
".md-bold{ font-weight: bold !important; }" & vbLf &
".md-italic{ font-style: italic !important; }" & vbLf &
".md-strike{ text-decoration: line-through !important; }" & vbLf &
".md-code{" & vbLf &
"font-family: Consolas, 'Courier New', monospace !important;" & vbLf &
"background-color: rgba(135,135,135,0.22);" & vbLf &
"border-radius: 3px;" & vbLf &
"padding: 0px 4px;" & vbLf &
"}" & vbLf &
".md-code.md-block{" & vbLf &
"display: block;" & vbLf &
"white-space: pre-wrap;" & vbLf &
"padding: 6px 8px;" & vbLf &
"margin: 2px 0px;" & vbLf &
"}" & vbLf &
"/* Bubble view only: the shared neutral grey above is theme-neutral for the compact" & vbLf &
"   view + viewlog (flat dark bg), but on the bold/pastel bubble fills it desaturates" & vbLf &
"   the hue and reads muddy. Overlay a translucent BLACK instead so the chip becomes a" & vbLf &
"   darker shade of whatever bubble color is active - works for every scolor/rcolor and" & vbLf &
"   gradient automatically, keeps the bubble's white (outgoing) / dark (incoming) text" & vbLf &
"   legible. Scoped to .my-message/.other-message, which only exist in the bubble view. */" & vbLf &
".my-message .md-code{ background-color: rgba(0,0,0,0.22) !important; }" & vbLf &
".other-message .md-code{ background-color: rgba(0,0,0,0.10) !important; }" & vbLf &
"/* Dark theme flips incoming (.other-message) bubbles to DARK fills with light text," & vbLf &
"   so the black overlay above darkens an already-dark bubble and the chip vanishes." & vbLf &
"   Overlay translucent WHITE instead so the chip sits lighter than the bubble and the" & vbLf &
"   light text stays legible. Outgoing (.my-message) keeps its bold scolor fill in both" & vbLf &
"   themes, so it is left on the black overlay. */" & vbLf &
"body.dark-theme .other-message .md-code{ background-color: rgba(255,255,255,0.14) !important; }" & vbLf &
"/*** End WhatsApp markdown ***/" & vbLf
        )
        ' Value hands back the literal text unchanged, including its leading line feed. A new
        ' element and string are built on every call.
        Return settingcss.Value
    End Function


    ''' <summary>
    ''' V4 notification card CSS — wraps the notify-banner + notify_container so they
    ''' read as ONE rounded card with an accent rail on the left edge.
    ''' </summary>
    Public Shared Function GetNewNotifyCardCSS() As String
        ' GetNewNotifyCardCSS returns one style sheet that covers three things: the leave and task
        ' notification cards, the removal of the bubble background on .nobg messages, and the API
        ' notification card. The card rules work in layers. Rules under plain .message set the
        ' dark palette as the default. Rules gated by body:not(.dark-theme):not(.custom-theme)
        ' repaint the card for the light theme. Rules gated by body.custom-theme repaint it when a
        ' custom background is set. The API card rules sit in their own
        ' .notify_container.notify-context subtree and do not depend on .message.
        Dim c As XElement = New XElement("css", "" & vbLf &
"/* ============ V4 notify card — wraps banner + detail into one rounded card ============ */" & vbLf &
"/* The message bubble holding the leave card. The emit code outputs:" & vbLf &
"     div.notify-banner.leave-banner   (header text + click target)" & vbLf &
"     div.notify_container.notify-leave (body wrapper)" & vbLf &
"       div.notify-detail              (inner body w/ rows + reason + comments + buttons)" & vbLf &
"   We restyle these so the banner becomes the header strip, the container is the card," & vbLf &
"   and the detail block holds rows + reason + comments. Buttons get a footer strip. */" & vbLf &
"" & vbLf &
"/* Card outline + gradient rail via ::before" & vbLf &
"   Rail covers ONLY the body (container) since the banner has its own matching ::before. */" & vbLf &
".message .notify_container.notify-leave," & vbLf &
".message .notify_container.notify-task{" & vbLf &
"  background:#2a2a30 !important;" & vbLf &
"  border:1px solid #34343a !important;" & vbLf &
"  border-radius:6px !important;" & vbLf &
"  padding:0 !important;" & vbLf &
"  margin-top:0 !important;" & vbLf &
"  position:relative !important;" & vbLf &
"  overflow:hidden !important;" & vbLf &
"  float:none !important;" & vbLf &
"  width:100% !important;" & vbLf &
"  min-width:0 !important;" & vbLf &
"  padding-left:4px !important;" & vbLf &
"}" & vbLf &
".message .notify_container.notify-leave::before," & vbLf &
".message .notify_container.notify-task::before{" & vbLf &
"  content:"""";" & vbLf &
"  position:absolute;" & vbLf &
"  left:0;" & vbLf &
"  top:-1px; /* extend 1px above container to overlap the banner rail's bottom extension */" & vbLf &
"  bottom:0;" & vbLf &
"  width:4px;" & vbLf &
"  background:#DC3545;" & vbLf &
"  border-radius:0 0 0 6px; /* follow the container's bottom-left rounded corner */" & vbLf &
"  z-index:2;" & vbLf &
"}" & vbLf &
"/* Thin white separator beside the rail on the body too — runs the full container height" & vbLf &
"   so it lines up with the banner's separator above for one continuous accent line. */" & vbLf &
".message .notify_container.notify-leave::after," & vbLf &
".message .notify_container.notify-task::after{" & vbLf &
"  content:"""";" & vbLf &
"  position:absolute;" & vbLf &
"  left:4px;" & vbLf &
"  top:-1px;" & vbLf &
"  bottom:0;" & vbLf &
"  width:1px;" & vbLf &
"  background:unset;" & vbLf &
"  z-index:2;" & vbLf &
"}" & vbLf &
"/* Task rail — orange */" & vbLf &
".message .notify_container.notify-task:not(.notify-leave)::before{" & vbLf &
"  background:#ff8a3d;" & vbLf &
"}" & vbLf &
"" & vbLf &
"/* Header strip = the existing notify-banner that sits BEFORE the notify_container." & vbLf &
"   Banner gets its OWN ::before rail so the red bar reaches the top of the card." & vbLf &
"   The two rails (banner + container) sit flush and look continuous. */" & vbLf &
".message .notify-banner.leave-banner," & vbLf &
".message .notify-banner{" & vbLf &
"  background:#232328 !important;" & vbLf &
"  color:#ffffff !important;" & vbLf &
"  padding:9px 12px 9px 16px !important;" & vbLf &
"  margin-top:14px !important; /* breathing room below sender name/time row */" & vbLf &
"  margin-bottom:0 !important;" & vbLf &
"  border:1px solid #34343a !important;" & vbLf &
"  border-bottom:0 !important;" & vbLf &
"  border-radius:6px 6px 0 0 !important;" & vbLf &
"  font-size:15px !important;" & vbLf &
"  font-weight:600 !important;" & vbLf &
"  position:relative !important;" & vbLf &
"  padding-left:16px !important;" & vbLf &
"  /* No overflow:hidden — that would clip the bottom-extending ::before rail and create a" & vbLf &
"     visible seam where banner meets container. Instead we round the rail itself at top-left. */" & vbLf &
"}" & vbLf &
".message .notify-banner.leave-banner::before," & vbLf &
".message .notify-banner::before{" & vbLf &
"  content:"""";" & vbLf &
"  position:absolute;" & vbLf &
"  left:0px;" & vbLf &
"  top:0;" & vbLf &
"  bottom:-2px; /* extend 2px past the banner's bottom edge so it bridges to the container rail */" & vbLf &
"  width:4px;" & vbLf &
"  background:#DC3545;" & vbLf &
"  border-radius:6px 0 0 0; /* follow the banner's top-left rounded corner */" & vbLf &
"  z-index:2;" & vbLf &
"}" & vbLf &
"/* Plain .notify-banner (meeting / task notifications) pairs with .notify-task → orange rail. */" & vbLf &
".message .notify-banner:not(.leave-banner)::before{" & vbLf &
"  background:#ff8a3d;" & vbLf &
"}" & vbLf &
"body.custom-theme .message .notify-banner.leave-banner::before," & vbLf &
"body.custom-theme .message .notify-banner::before {" & vbLf &
"  left: -1px;" & vbLf &
"}" & vbLf &
"/* Thin white separator just to the right of the rail — visually detaches the colored rail" & vbLf &
"   from the card surface so it reads as an accent, not a flush edge. */" & vbLf &
".message .notify-banner.leave-banner::after," & vbLf &
".message .notify-banner::after{" & vbLf &
"  content:"""";" & vbLf &
"  position:absolute;" & vbLf &
"  left:4px;" & vbLf &
"  top:0;" & vbLf &
"  bottom:-2px;" & vbLf &
"  width:1px;" & vbLf &
"  background:unset;" & vbLf &
"  z-index:2;" & vbLf &
"}" & vbLf &
"/* Cancel/status icon inside the banner (""⊘ Leave Cancelled"" etc.) — shrink and add gap." & vbLf &
"   Original is the full-size block_red.png; we want a small inline icon, not a header image. */" & vbLf &
".message .notify-banner.leave-banner img," & vbLf &
".message .notify-banner img{" & vbLf &
"  width:14px !important;" & vbLf &
"  height:14px !important;" & vbLf &
"  vertical-align:middle !important;" & vbLf &
"  margin-right:8px !important;" & vbLf &
"  margin-top:-2px !important;" & vbLf &
"}" & vbLf &
"/* When a banner is followed by a notify_container, drop the container's top corners + top border" & vbLf &
"   so the two visually merge into one card. */" & vbLf &
".message .notify-banner + .notify_container.notify-leave," & vbLf &
".message .notify-banner + .notify_container.notify-task{" & vbLf &
"  border-top:0 !important;" & vbLf &
"  border-radius:0 0 6px 6px !important;" & vbLf &
"}" & vbLf &
"/* Inner body wrapper. Original .notify-detail had a left border + padding-left; we move the rail" & vbLf &
"   to the card root (::before), so reset those. */" & vbLf &
".message .notify_container.notify-leave .notify-detail," & vbLf &
".message .notify_container.notify-task .notify-detail{" & vbLf &
"  background:transparent !important;" & vbLf &
"  border:0 !important;" & vbLf &
"  border-left:0 !important;" & vbLf &
"  margin:0 !important;" & vbLf &
"  padding:10px 12px !important;" & vbLf &
"}" & vbLf &
"" & vbLf &
"/* Title row inside the body — meetings/tasks emit a .notify-taskname containing the" & vbLf &
"   subject + a small .msg_time. Leaves don't have this row. We promote it to a bold title" & vbLf &
"   that sits above the caption/value rows with its own underline separator, so the meeting" & vbLf &
"   card reads as: [banner header] → [subject title row] → [Date / Message / Organizer rows]. */" & vbLf &
".message .notify_container.notify-task .notify-detail > .notify-taskname{" & vbLf &
"  /*font-size:15px !important;*/" & vbLf &
"  font-weight:600 !important;" & vbLf &
"  color:#e8eaf0 !important;" & vbLf &
"  line-height:20px !important;" & vbLf &
"  padding:0 0 10px 0 !important;" & vbLf &
"  margin:0 0 0 0 !important;" & vbLf &
"  border-bottom:1px solid #34343a !important;" & vbLf &
"  clear:both !important;" & vbLf &
"}" & vbLf &
"/* Hide the inline meeting timestamp inside .notify-taskname — the chat bubble's sender row" & vbLf &
"   above already shows the send time, so showing it again next to the subject is redundant" & vbLf &
"   and visually misplaced (user wants it near the username, like the leave card pattern). */" & vbLf &
".message .notify_container.notify-task .notify-detail > .notify-taskname .msg_time{" & vbLf &
"  display:none !important;" & vbLf &
"  float:none !important;" & vbLf &
"  padding-left:10px !important;" & vbLf &
"  padding-top:0 !important;" & vbLf &
"  font-size:12px !important;" & vbLf &
"  font-weight:400 !important;" & vbLf &
"  color:#9aa0a6 !important;" & vbLf &
"}" & vbLf &
"" & vbLf &
"/* Detail rows: caption (label) + text (value) side-by-side." & vbLf &
"   Markup is a flat sequence of alternating .notify-caption and .notify-text divs (some" & vbLf &
"   captions have multiple .notify-text siblings, e.g. Leave -> date + duration-bold)." & vbLf &
"   We float the caption left at fixed width, then let following .notify-text rows flow" & vbLf &
"   into the remaining space until the next .notify-caption clears it. */" & vbLf &
".message .notify_container.notify-leave .notify-caption," & vbLf &
".message .notify_container.notify-task .notify-caption{" & vbLf &
"  color:#9aa0a6 !important;" & vbLf &
"  /*font-size:14px !important;*/" & vbLf &
"  font-weight:500 !important;" & vbLf &
"  float:left !important;" & vbLf &
"  clear:left !important;" & vbLf &
"  width:80px !important;" & vbLf &
"  padding-top:0 !important;" & vbLf &
"  margin-top:10px !important;" & vbLf &
"  line-height:20px !important;" & vbLf &
"}" & vbLf &
".message .notify_container.notify-leave .notify-caption.clear-margin-top," & vbLf &
".message .notify_container.notify-task .notify-caption.clear-margin-top{" & vbLf &
"  margin-top:0 !important;" & vbLf &
"}" & vbLf &
"/* Captions inside .comments-box (""Comments"" header above the textarea) are full-width labels," & vbLf &
"   not a left-column key. Cancel the float/width so the textarea below them sits flush left. */" & vbLf &
".message .notify_container.notify-leave .comments-box .notify-caption," & vbLf &
".message .notify_container.notify-task .comments-box .notify-caption{" & vbLf &
"  float:none !important;" & vbLf &
"  width:auto !important;" & vbLf &
"  clear:both !important;" & vbLf &
"  margin-top:8px !important;" & vbLf &
"}" & vbLf &
".message .notify_container.notify-leave .notify-text," & vbLf &
".message .notify_container.notify-task .notify-text{" & vbLf &
"  color:#e6e6e6 !important;" & vbLf &
"  /*font-size:14px !important;*/" & vbLf &
"  /* margin-top is 14px (not 10px like .notify-caption) — IE WebBrowser sets the value's" & vbLf &
"     baseline 4px higher than the caption's at 10px, so the row reads as two separate lines." & vbLf &
"     14px lines them up. Don't reduce. */" & vbLf &
"  margin-top:10px !important;" & vbLf &
"  margin-left:80px !important;" & vbLf &
"  line-height:20px !important;" & vbLf &
"}" & vbLf &
"/* The FIRST .notify-text in the body follows a .clear-margin-top caption (which sits at the" & vbLf &
"   very top with margin-top:0). Match it so both share the same top baseline." & vbLf &
"   Markup order is: caption.clear-margin-top + notify-text + notify-caption + notify-text + ..." & vbLf &
"   The first .notify-text immediately follows the .clear-margin-top caption. */" & vbLf &
".message .notify_container.notify-leave .notify-caption.clear-margin-top + .notify-text," & vbLf &
".message .notify_container.notify-task .notify-caption.clear-margin-top + .notify-text{" & vbLf &
"  margin-top:0 !important;" & vbLf &
"}" & vbLf &
".message .notify_container.notify-leave .notify-text + .notify-text," & vbLf &
".message .notify_container.notify-task .notify-text + .notify-text{" & vbLf &
"  margin-top:2px !important;" & vbLf &
"}" & vbLf &
".message .notify_container.notify-leave .notify-text-bold," & vbLf &
".message .notify_container.notify-task .notify-text-bold{" & vbLf &
"  font-weight:600 !important;" & vbLf &
"}" & vbLf &
"/* ""Cancelled By"" / ""Approved By"" / ""Declined By"" / ""Created By"" rows use .notify-assignee" & vbLf &
"   which has an absolutely-positioned 25×25 avatar at left:0 of the .notify-text." & vbLf &
"   We shrink the avatar to 20px so it matches the 20px line-height of the caption next to it," & vbLf &
"   and re-position so the caption text baseline aligns with the avatar+name text baseline. */" & vbLf &
".message .notify_container.notify-leave .notify-text.notify-assignee," & vbLf &
".message .notify_container.notify-task .notify-text.notify-assignee{" & vbLf &
"  padding-left:26px !important;" & vbLf &
"  padding-top:0 !important;" & vbLf &
"  height:auto !important;" & vbLf &
"  min-height:20px !important;" & vbLf &
"  line-height:20px !important;" & vbLf &
"  margin-top:10px !important; /* same as caption row top margin so baselines match */" & vbLf &
"}" & vbLf &
".message .notify_container.notify-leave .notify-text.notify-assignee .middle," & vbLf &
".message .notify_container.notify-task .notify-text.notify-assignee .middle{" & vbLf &
"  width:20px !important;" & vbLf &
"  height:20px !important;" & vbLf &
"  top:0 !important;" & vbLf &
"  left:0 !important;" & vbLf &
"}" & vbLf &
"" & vbLf &
"/* Leave-type color swatch (the small dot next to ""Casual"" / ""Sick"" / etc.)." & vbLf &
"   Original is 10×10; shrink to a tighter dot consistent with the V4 preview. */" & vbLf &
".message .notify_container.notify-leave .leave-color," & vbLf &
".message .notify_container.notify-task .leave-color{" & vbLf &
"  width:7px !important;" & vbLf &
"  height:7px !important;" & vbLf &
"  margin-right:6px !important;" & vbLf &
"  vertical-align:middle !important;" & vbLf &
"  position:relative !important;" & vbLf &
"  top:-1px !important;" & vbLf &
"}" & vbLf &
"" & vbLf &
"/* Reason (extra-line-height/white-space-pre) and Approver-comments may be long, so they" & vbLf &
"   should drop below the label, not sit beside it. Cancel margin-left for those." & vbLf &
"   Meeting Description emits just .white-space-pre (no .extra-line-height) — include it" & vbLf &
"   here so its panel + drop-below behavior matches leave's Reason. */" & vbLf &
".message .notify_container.notify-leave .notify-text.extra-line-height," & vbLf &
".message .notify_container.notify-task .notify-text.extra-line-height," & vbLf &
".message .notify_container.notify-leave .notify-text.white-space-pre," & vbLf &
".message .notify_container.notify-task .notify-text.white-space-pre," & vbLf &
".message .notify_container.notify-leave .comments-box," & vbLf &
".message .notify_container.notify-task .comments-box{" & vbLf &
"  clear:left !important;" & vbLf &
"  margin-left:0 !important;" & vbLf &
"}" & vbLf &
"/* Each row ends with a clearfix so floats don't escape into the next section */" & vbLf &
".message .notify_container.notify-leave .notify-detail::after," & vbLf &
".message .notify_container.notify-task .notify-detail::after{" & vbLf &
"  content:"""";" & vbLf &
"  display:block;" & vbLf &
"  clear:both;" & vbLf &
"}" & vbLf &
"" & vbLf &
"/* Reason block (extra-line-height + white-space-pre on notify-text)." & vbLf &
"   No bg panel — caption above, text flows below at body bg." & vbLf &
"   Override .white-space-pre's `white-space:pre` (which preserves newlines but never wraps," & vbLf &
"   so long sentences overflow horizontally) with `pre-wrap`: keep author's line breaks AND" & vbLf &
"   wrap on the right edge. word-wrap:break-word handles unbroken tokens (URLs) in IE. */" & vbLf &
".message .notify_container.notify-leave .notify-text.extra-line-height," & vbLf &
".message .notify_container.notify-task .notify-text.extra-line-height," & vbLf &
".message .notify_container.notify-leave .notify-text.white-space-pre," & vbLf &
".message .notify_container.notify-task .notify-text.white-space-pre{" & vbLf &
"  background:transparent !important;" & vbLf &
"  padding:0 !important;" & vbLf &
"  margin-top:2px !important;" & vbLf &
"  white-space:pre-wrap !important;" & vbLf &
"  word-wrap:break-word !important;" & vbLf &
"  overflow-wrap:break-word !important;" & vbLf &
"}" & vbLf &
"/* Captions marked .stacked-cap (Reason / Away Message / Description / Comments) sit" & vbLf &
"   full-width above their text block, not in the floated 80px key column. The emit code" & vbLf &
"   adds .stacked-cap to the caption that precedes any .extra-line-height/.white-space-pre" & vbLf &
"   notify-text. The text itself already gets clear:left + margin-left:0 from the rule above" & vbLf &
"   (the `.extra-line-height, .white-space-pre, .comments-box` group). */" & vbLf &
".message .notify_container.notify-leave .notify-caption.stacked-cap," & vbLf &
".message .notify_container.notify-task .notify-caption.stacked-cap{" & vbLf &
"  float:none !important;" & vbLf &
"  width:auto !important;" & vbLf &
"  clear:both !important;" & vbLf &
"  margin-top:10px !important;" & vbLf &
"}" & vbLf &
"" & vbLf &
"/* ""+ Comments"" link." & vbLf &
"   IMPORTANT: do NOT use `display:inline-block !important` here — the showapprovercomments" & vbLf &
"   JS sets `that.style.display = 'none'` on click to hide the link, and inline style only" & vbLf &
"   beats CSS when CSS has no !important. */" & vbLf &
".message .notify_container.notify-leave .comments-arrow," & vbLf &
".message .notify_container.notify-task .comments-arrow{" & vbLf &
"  color:#58a6ff !important;" & vbLf &
"  margin-top:12px !important;" & vbLf &
"  margin-left:0 !important;" & vbLf &
"  clear:left !important;" & vbLf &
"  cursor:pointer !important;" & vbLf &
"  font-size:13.5px !important;" & vbLf &
"  display:inline-block;" & vbLf &
"  float:none !important;" & vbLf &
"  width:auto !important;" & vbLf &
"}" & vbLf &
"/* Size the embedded plus_b_18.png so the ""+"" reads at the same visual weight as the" & vbLf &
"   ""Comments"" text and both share the same baseline. */" & vbLf &
".message .notify_container.notify-leave .comments-arrow img," & vbLf &
".message .notify_container.notify-task .comments-arrow img{" & vbLf &
"  width:14px !important;" & vbLf &
"  height:14px !important;" & vbLf &
"  vertical-align:middle !important;" & vbLf &
"  margin-right:4px !important;" & vbLf &
"  margin-top:-3px !important;" & vbLf &
"}" & vbLf &
".message .notify_container.notify-leave .comments-arrow:hover," & vbLf &
".message .notify_container.notify-task .comments-arrow:hover{" & vbLf &
"  text-decoration:underline !important;" & vbLf &
"}" & vbLf &
"" & vbLf &
"/* Expanded comments textarea container (display toggled by showapprovercomments JS) */" & vbLf &
".message .notify_container.notify-leave .comments-box," & vbLf &
".message .notify_container.notify-task .comments-box{" & vbLf &
"  margin-top:6px !important;" & vbLf &
"}" & vbLf &
".message .notify_container.notify-leave .approver-comments," & vbLf &
".message .notify_container.notify-task .approver-comments{" & vbLf &
"  background:#1a1a1f !important;" & vbLf &
"  border:1px solid #3a3a44 !important;" & vbLf &
"  border-radius:4px !important;" & vbLf &
"  color:#e6e6e6 !important;" & vbLf &
"  padding:6px 8px !important;" & vbLf &
"  margin:4px 0 0 0 !important;" & vbLf &
"  min-height:50px !important;" & vbLf &
"}" & vbLf &
"" & vbLf &
"/* Footer strip: contains .notify-buttons (Approve/Decline). No bg — buttons sit on the" & vbLf &
"   card body surface, separated from the content by a thin top border only. */" & vbLf &
".message .notify_container.notify-leave .notify-buttons," & vbLf &
".message .notify_container.notify-task .notify-buttons{" & vbLf &
"  background:transparent !important;" & vbLf &
"  border-top:1px solid #34343a !important;" & vbLf &
"  padding:8px 12px !important;" & vbLf &
"  margin:10px -12px -10px -12px !important; /* extend to card edges, cancel detail padding */" & vbLf &
"}" & vbLf &
".message .notify_container.notify-leave .notify-buttons .btn," & vbLf &
".message .notify_container.notify-task .notify-buttons .btn{" & vbLf &
"  padding:5px 10px !important;" & vbLf &
"  border:0 !important;" & vbLf &
"  border-radius:4px !important;" & vbLf &
"  color:#ffffff !important;" & vbLf &
"  font-weight:600 !important;" & vbLf &
"  font-size:12.5px !important;" & vbLf &
"  line-height:16px !important;" & vbLf &
"  cursor:pointer !important;" & vbLf &
"  vertical-align:middle !important;" & vbLf &
"}" & vbLf &
".message .notify_container.notify-leave .notify-buttons .btn img," & vbLf &
".message .notify_container.notify-task .notify-buttons .btn img{" & vbLf &
"  width:19px !important;" & vbLf &
"  vertical-align:-2px !important; /* nudge baseline so the icon sits centered on the text */" & vbLf &
"  margin-right:0px !important;" & vbLf &
"  margin-top:0 !important;" & vbLf &
"  margin-bottom:0 !important;" & vbLf &
"  margin-left:0 !important;" & vbLf &
"  display:inline !important;" & vbLf &
"}" & vbLf &
".message .notify_container.notify-leave .notify-buttons .btn-success," & vbLf &
".message .notify_container.notify-task .notify-buttons .btn-success{" & vbLf &
"  background:#2ea043 !important;" & vbLf &
"}" & vbLf &
".message .notify_container.notify-leave .notify-buttons .btn-danger," & vbLf &
".message .notify_container.notify-task .notify-buttons .btn-danger{" & vbLf &
"  background:#d73a49 !important;" & vbLf &
"}" & vbLf &
".message .notify_container.notify-leave .notify-buttons .btn.margin-left-5," & vbLf &
".message .notify_container.notify-task .notify-buttons .btn.margin-left-5{" & vbLf &
"  margin-left:6px !important;" & vbLf &
"}" & vbLf &
"" & vbLf &
"/* ============ Kill the parent bubble's bg when it carries a notify card ============" & vbLf &
"   The chat theme paints the bubble via selectors like:" & vbLf &
"     body.dark-theme.bcolor-rcolor6-gdiagonally .other-message { background-image:linear-gradient(...) !important; }   (gradients)" & vbLf &
"     body.dark-theme.bcolor-rcolor21 .other-message            { background-color:#881337 !important; }              (solids)" & vbLf &
"   Both must be killed on .nobg messages — only the dark/light card chrome should show." & vbLf &
"   Earlier version had [class*=""-g""] which only matched gradients, so solid colors like" & vbLf &
"   rcolor21 leaked through (notify card showed a burgundy border halo)." & vbLf &
"   [class*=""bcolor-""] alone covers both solid + all 5 gradient variants. */" & vbLf &
"body.dark-theme[class*=""bcolor-""] .other-message.nobg," & vbLf &
"body.dark-theme[class*=""bcolor-""] .my-message.nobg," & vbLf &
"body[class*=""bcolor-""] .other-message.nobg," & vbLf &
"body[class*=""bcolor-""] .my-message.nobg{" & vbLf &
"  background-image:none !important;" & vbLf &
"  background-color:transparent !important;" & vbLf &
"}" & vbLf &
"" & vbLf &
"/* Card stays fully painted on .nobg too — solid dark surface regardless of bubble color */" & vbLf &
".message.nobg .notify_container.notify-leave," & vbLf &
".message.nobg .notify_container.notify-task{" & vbLf &
"  background:#2a2a30 !important;" & vbLf &
"  border:1px solid #34343a !important;" & vbLf &
"}" & vbLf &
".message.nobg .notify-banner," & vbLf &
".message.nobg .notify-banner.leave-banner{" & vbLf &
"  background:#232328 !important;" & vbLf &
"  border:1px solid #34343a !important;" & vbLf &
"  border-bottom:0 !important;" & vbLf &
"}" & vbLf &
"" & vbLf &
"/* ============ Light theme overrides ============" & vbLf &
"   When body is NOT .dark-theme, flip card colors to a light palette matching the rest of" & vbLf &
"   the OM light/custom theme: white surfaces, dark text, soft borders." & vbLf &
"   Specificity bumped to 0,4,0 with body:not(.dark-theme) so it wins over the dark defaults." & vbLf &
"   Rail stays red — same brand color works on both light and dark surfaces. */" & vbLf &
"body:not(.dark-theme):not(.custom-theme) .message .notify_container.notify-leave," & vbLf &
"body:not(.dark-theme):not(.custom-theme) .message .notify_container.notify-task{" & vbLf &
"  background:#ffffff !important;" & vbLf &
"  border:1px solid #e0e0e0 !important;" & vbLf &
"}" & vbLf &
"body:not(.dark-theme):not(.custom-theme) .message .notify-banner.leave-banner," & vbLf &
"body:not(.dark-theme):not(.custom-theme) .message .notify-banner{" & vbLf &
"  background:#f6f7f9 !important;" & vbLf &
"  color:#233145 !important;" & vbLf &
"  border:1px solid #e0e0e0 !important;" & vbLf &
"  border-bottom:0 !important;" & vbLf &
"}" & vbLf &
"body:not(.dark-theme):not(.custom-theme) .message .notify_container.notify-leave .notify-caption," & vbLf &
"body:not(.dark-theme):not(.custom-theme) .message .notify_container.notify-task .notify-caption{" & vbLf &
"  color:#8a929e !important;" & vbLf &
"}" & vbLf &
"body:not(.dark-theme):not(.custom-theme) .message .notify_container.notify-leave .notify-text," & vbLf &
"body:not(.dark-theme):not(.custom-theme) .message .notify_container.notify-task .notify-text{" & vbLf &
"  color:#233145 !important;" & vbLf &
"}" & vbLf &
"body:not(.dark-theme):not(.custom-theme) .message .notify_container.notify-task .notify-detail > .notify-taskname{" & vbLf &
"  color:#1a1d24 !important;" & vbLf &
"  border-bottom-color:#e0e0e0 !important;" & vbLf &
"}" & vbLf &
"body:not(.dark-theme):not(.custom-theme) .message .notify_container.notify-task .notify-detail > .notify-taskname .msg_time{" & vbLf &
"  color:#8a929e !important;" & vbLf &
"}" & vbLf &
"body:not(.dark-theme):not(.custom-theme) .message .notify_container.notify-leave .notify-text.extra-line-height," & vbLf &
"body:not(.dark-theme):not(.custom-theme) .message .notify_container.notify-task .notify-text.extra-line-height," & vbLf &
"body:not(.dark-theme):not(.custom-theme) .message .notify_container.notify-leave .notify-text.white-space-pre," & vbLf &
"body:not(.dark-theme):not(.custom-theme) .message .notify_container.notify-task .notify-text.white-space-pre{" & vbLf &
"  background:transparent !important;" & vbLf &
"  color:#233145 !important;" & vbLf &
"}" & vbLf &
"body:not(.dark-theme):not(.custom-theme) .message .notify_container.notify-leave .comments-arrow," & vbLf &
"body:not(.dark-theme):not(.custom-theme) .message .notify_container.notify-task .comments-arrow{" & vbLf &
"  color:#208ed3 !important;" & vbLf &
"}" & vbLf &
"body:not(.dark-theme):not(.custom-theme) .message .notify_container.notify-leave .approver-comments," & vbLf &
"body:not(.dark-theme):not(.custom-theme) .message .notify_container.notify-task .approver-comments{" & vbLf &
"  background:#ffffff !important;" & vbLf &
"  border:1px solid #d5d9e0 !important;" & vbLf &
"  color:#233145 !important;" & vbLf &
"}" & vbLf &
"body:not(.dark-theme):not(.custom-theme) .message .notify_container.notify-leave .notify-buttons," & vbLf &
"body:not(.dark-theme):not(.custom-theme) .message .notify_container.notify-task .notify-buttons{" & vbLf &
"  background:transparent !important;" & vbLf &
"  border-top:1px solid #e0e0e0 !important;" & vbLf &
"}" & vbLf &
"/* On .nobg messages in light theme, the bubble gradient was already stripped (same selector" & vbLf &
"   beats it via [class*=""bcolor-""][class*=""-g""]) — keep the card chrome painted same as above. */" & vbLf &
"body:not(.dark-theme):not(.custom-theme) .message.nobg .notify_container.notify-leave," & vbLf &
"body:not(.dark-theme):not(.custom-theme) .message.nobg .notify_container.notify-task{" & vbLf &
"  background:#ffffff !important;" & vbLf &
"  border:1px solid #e0e0e0 !important;" & vbLf &
"}" & vbLf &
"body:not(.dark-theme):not(.custom-theme) .message.nobg .notify-banner," & vbLf &
"body:not(.dark-theme):not(.custom-theme) .message.nobg .notify-banner.leave-banner{" & vbLf &
"  background:#f6f7f9 !important;" & vbLf &
"  border:1px solid #e0e0e0 !important;" & vbLf &
"  border-bottom:0 !important;" & vbLf &
"}" & vbLf &
"" & vbLf &
"/* ============ Custom-theme overrides (user-set background image) ============" & vbLf &
"   When body has .custom-theme, a user-supplied bg image is visible behind chat." & vbLf &
"   Existing GetCommonCSS convention: rgba(255,255,255,0.8) white-translucent surface with" & vbLf &
"   DARK text, regardless of whether .dark-theme is also present. We match that." & vbLf &
"   This is also more readable on photo backgrounds than a dark-translucent surface. */" & vbLf &
"body.custom-theme .message .notify_container.notify-leave," & vbLf &
"body.custom-theme .message .notify_container.notify-task{" & vbLf &
"  background:rgba(255,255,255,0.85) !important;" & vbLf &
"  border:0px solid rgba(0,0,0,0.08) !important;" & vbLf &
"}" & vbLf &
"body.custom-theme .message .notify-banner," & vbLf &
"body.custom-theme .message .notify-banner.leave-banner{" & vbLf &
"  background:rgba(255,255,255,0.9) !important;" & vbLf &
"  color:#233145 !important;" & vbLf &
"  border:1px solid rgba(0,0,0,0.08) !important;" & vbLf &
"  /* In custom-theme the bubble ""hat"" (sender name/time row) already paints a translucent white" & vbLf &
"     surface directly above the banner. A top border + rounded top corners on the banner would" & vbLf &
"     show as a thin white seam between the hat and the card. Drop them so the banner sits flush" & vbLf &
"     against the hat — same bg color → visually merged. */" & vbLf &
"  border-top:0 !important;" & vbLf &
"  border-bottom:0 !important;" & vbLf &
"  border-radius:0 !important;" & vbLf &
"}" & vbLf &
"/* Rail (::before) on the banner originally rounded its top-left corner to follow the banner's" & vbLf &
"   own rounded top. With the banner flattened in custom-theme, the rail should be square at top" & vbLf &
"   so it lines up cleanly with the hat above. */" & vbLf &
"body.custom-theme .message .notify-banner.leave-banner::before," & vbLf &
"body.custom-theme .message .notify-banner::before{" & vbLf &
"  border-radius:0 !important;" & vbLf &
"}" & vbLf &
"body.custom-theme .message .notify_container.notify-leave .notify-caption," & vbLf &
"body.custom-theme .message .notify_container.notify-task .notify-caption{" & vbLf &
"  color:#5b6170 !important;" & vbLf &
"}" & vbLf &
"body.custom-theme .message .notify_container.notify-leave .notify-text," & vbLf &
"body.custom-theme .message .notify_container.notify-task .notify-text{" & vbLf &
"  color:#233145 !important;" & vbLf &
"}" & vbLf &
"body.custom-theme .message .notify_container.notify-task .notify-detail > .notify-taskname{" & vbLf &
"  color:#1a1d24 !important;" & vbLf &
"  border-bottom-color:rgba(0,0,0,0.08) !important;" & vbLf &
"}" & vbLf &
"body.custom-theme .message .notify_container.notify-task .notify-detail > .notify-taskname .msg_time{" & vbLf &
"  color:#5b6170 !important;" & vbLf &
"}" & vbLf &
"body.custom-theme .message .notify_container.notify-leave .notify-text.extra-line-height," & vbLf &
"body.custom-theme .message .notify_container.notify-task .notify-text.extra-line-height," & vbLf &
"body.custom-theme .message .notify_container.notify-leave .notify-text.white-space-pre," & vbLf &
"body.custom-theme .message .notify_container.notify-task .notify-text.white-space-pre{" & vbLf &
"  background:transparent !important;" & vbLf &
"  color:#233145 !important;" & vbLf &
"}" & vbLf &
"body.custom-theme .message .notify_container.notify-leave .comments-arrow," & vbLf &
"body.custom-theme .message .notify_container.notify-task .comments-arrow{" & vbLf &
"  color:#208ed3 !important;" & vbLf &
"}" & vbLf &
"body.custom-theme .message .notify_container.notify-leave .approver-comments," & vbLf &
"body.custom-theme .message .notify_container.notify-task .approver-comments{" & vbLf &
"  background:rgba(255,255,255,0.9) !important;" & vbLf &
"  border:1px solid rgba(0,0,0,0.12) !important;" & vbLf &
"  color:#233145 !important;" & vbLf &
"}" & vbLf &
"body.custom-theme .message .notify_container.notify-leave .notify-buttons," & vbLf &
"body.custom-theme .message .notify_container.notify-task .notify-buttons{" & vbLf &
"  background:transparent !important;" & vbLf &
"  border-top:1px solid rgba(0,0,0,0.08) !important;" & vbLf &
"}" & vbLf &
"" & vbLf &
"/* ============================================================" & vbLf &
"   API notification card (third-party notifications)." & vbLf &
"   DOM emitted by ApiNotification.GetNotificationMessage:" & vbLf &
"     div.notify_container.notify-context" & vbLf &
"       div.notify.notify-context  (inline style sets background-color from API)" & vbLf &
"         span.nickname.notify-context" & vbLf &
"         div.msg_time" & vbLf &
"         div.sep" & vbLf &
"         div.msg_body.msg_notify.notify-context" & vbLf &
"   Layout: API color forms a top banner (nickname + time on one line);" & vbLf &
"   body row paints a theme-aware panel below a thin divider." & vbLf &
"   ============================================================ */" & vbLf &
".notify_container.notify-context{" & vbLf &
"  background:transparent !important;" & vbLf &
"}" & vbLf &
".notify_container.notify-context > .notify{" & vbLf &
"  background-color:#C7EDFC;            /* fallback when API supplies no color (light blue) */" & vbLf &
"  padding:5px 0px !important;        /* zero bottom padding — banner sits flush against body, no gap */" & vbLf &
"  border-radius:5px 5px 0px 0px !important;" & vbLf &
"  -ms-border-radius:5px 5px 0px 0px !important;" & vbLf &
"  -webkit-border-radius:5px 5px 0px 0px !important;" & vbLf &
"  box-sizing:border-box;" & vbLf &
"  -ms-box-sizing:border-box;" & vbLf &
"  -webkit-box-sizing:border-box;" & vbLf &
"}" & vbLf &
".notify_container.notify-context .nickname.notify-context{" & vbLf &
"  display:inline-block;" & vbLf &
"  padding:0 8px 0 12px;" & vbLf &
"  font-weight:600;" & vbLf &
"  color:#1a1d24 !important;" & vbLf &
"  line-height:18px;" & vbLf &
"  vertical-align:top;" & vbLf &
"  max-width:70%;" & vbLf &
"  white-space:nowrap;" & vbLf &
"  overflow:hidden;" & vbLf &
"  text-overflow:ellipsis;" & vbLf &
"}" & vbLf &
".notify_container.notify-context .msg_time{" & vbLf &
"  float:right;" & vbLf &
"  padding:0 12px 0 8px;" & vbLf &
"  color:#3a3f4a !important;" & vbLf &
"  font-size:11px;" & vbLf &
"  font-weight:normal;" & vbLf &
"  line-height:18px;" & vbLf &
"}" & vbLf &
".notify_container.notify-context .sep{" & vbLf &
"  clear:both;" & vbLf &
"  height:0;" & vbLf &
"  line-height:0;" & vbLf &
"  font-size:0;" & vbLf &
"  margin:0;                            /* zero so no gap between banner and body (works whether .sep is inside .notify or sibling) */" & vbLf &
"}" & vbLf &
".notify_container.notify-context .msg_body.msg_notify{" & vbLf &
"  background:#F4F8FB;                  /* soft cool off-white — pairs with #C7EDFC banner without border */" & vbLf &
"  color:#1a1d24 !important;" & vbLf &
"  padding:9px 12px 11px 12px;" & vbLf &
"  line-height:18px;" & vbLf &
"  word-wrap:break-word;" & vbLf &
"  margin:0px 0 0 0 !important;        /* pull body up 1px to close residual gap below banner */" & vbLf &
"  width:100%;" & vbLf &
"  max-width: 100%;" & vbLf &
"  float:none !important;               /* base .msg_body is float:left — remove float so body stacks under banner cleanly */" & vbLf &
"  display:block !important;            /* base .msg_body is display:inline — make block so width:100% works */" & vbLf &
"  box-sizing:border-box;" & vbLf &
"  -ms-box-sizing:border-box;" & vbLf &
"  -webkit-box-sizing:border-box;" & vbLf &
"  border-radius:0px 0px 5px 5px !important;" & vbLf &
"  -ms-border-radius:0px 0px 5px 5px !important;" & vbLf &
"  -webkit-border-radius:0px 0px 5px 5px !important;" & vbLf &
"}" & vbLf &
"/* Dark theme: banner keeps API color; body bg goes dark. */" & vbLf &
"body.dark-theme .notify_container.notify-context .msg_body.msg_notify{" & vbLf &
"  background:#2a2e36 !important;" & vbLf &
"  color:#e8eaf0 !important;" & vbLf &
"}" & vbLf &
"body.dark-theme .notify_container.notify-context .sep{" & vbLf &
"  border-top-color:rgba(255,255,255,.10);" & vbLf &
"}" & vbLf &
"/* msg_time stays readable on the API-colored banner — banner color is unchanged in dark mode," & vbLf &
"   so the same dark text used in light mode still reads on top of it. */" & vbLf &
"body.dark-theme .notify_container.notify-context .msg_time{" & vbLf &
"  color:#3a3f4a !important;" & vbLf &
"}" & vbLf &
"                    ")
        ' XElement.Value returns the stored text content without XML escaping, so the '>' child
        ' combinators and quote characters in the selectors come out exactly as written in the
        ' literal. The result begins with the line feed from the leading "" & vbLf and ends with
        ' the run of spaces after the last rule, which a CSS parser treats as whitespace. Nothing
        ' is cached, so every call allocates a new element and a new string of the full sheet.
        Return c.Value
    End Function

End Class
