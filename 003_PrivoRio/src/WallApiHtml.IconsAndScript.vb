' Builds the icon stylesheet and the script prefix for the wall page. Each glyph constant holds
' only the inner SVG shapes of a 16x16 drawing. GetSvgIconUri wraps the shapes in a complete
' stroked SVG and base64-encodes it as a data URI. AppendIcon turns that URI into a
' background-image rule, plus a body.dark-theme twin when the dark colour differs. GetIconCSS
' calls AppendIcon in an order where hover, active and chip-state rules come after the base rules
' they restyle. GetJS puts the emoji variables ahead of the GetMainJS output.
Imports System.Text

Partial Public NotInheritable Class WallApiHtml

    ' -- base glyphs (16x16) -----------------------------------------------
    Private Const SvgBack As String = "<path d='M10 3.25L5.25 8 10 12.75'/>"
    Private Const SvgRefresh As String = "<path d='M13.25 8a5.25 5.25 0 1 1-1.54-3.71'/><path d='M13.5 2.25v3.25h-3.25'/>"
    Private Const SvgBell As String = "<path d='M4 11.25V7.25a4 4 0 0 1 8 0v4l1.25 1.5H2.75z'/><path d='M6.5 14.25h3'/>"
    Private Const SvgPopout As String = "<path d='M9.5 2.25h4.25V6.5'/><path d='M13.5 2.5L8 8'/><path d='M12 9.5v3.25A1.25 1.25 0 0 1 10.75 14h-7.5A1.25 1.25 0 0 1 2 12.75v-7.5A1.25 1.25 0 0 1 3.25 4h3.25'/>"
    Private Const SvgDock As String = "<path d='M12.5 2.25L8 6.75'/><path d='M8 3.25v3.5h3.5'/><path d='M12 9.5v3.25A1.25 1.25 0 0 1 10.75 14h-7.5A1.25 1.25 0 0 1 2 12.75v-7.5A1.25 1.25 0 0 1 3.25 4h3.25'/>"
    Private Const SvgPhoto As String = "<rect x='2' y='3' width='12' height='10' rx='1.75'/><circle cx='6' cy='6.75' r='1.25'/><path d='M2.5 12l3.5-3.25 2.5 2.25 2-1.75 3 2.75'/>"
    Private Const SvgAttach As String = "<path d='M13 7.5l-5.2 5.2a3 3 0 0 1-4.25-4.25l5.6-5.6a2 2 0 0 1 2.85 2.85L6.4 11.3a1 1 0 0 1-1.4-1.4l4.9-4.9'/>"
    Private Const SvgTrash As String = "<path d='M2.5 4.25h11M6 4.25v-1.5h4v1.5M4 4.25l.65 9.25h6.7L12 4.25'/><path d='M6.6 6.9v4.1M9.4 6.9v4.1'/>"
    Private Const SvgClose As String = "<path d='M4.25 4.25l7.5 7.5M11.75 4.25l-7.5 7.5'/>"
    Private Const SvgPlus As String = "<path d='M8 3v10M3 8h10'/>"
    Private Const SvgFile As String = "<path d='M9 1.75H4.25A1.25 1.25 0 0 0 3 3v10a1.25 1.25 0 0 0 1.25 1.25h7.5A1.25 1.25 0 0 0 13 13V5.75z'/><path d='M9 1.75v4h4'/>"
    Private Const SvgDownload As String = "<path d='M8 2.5v7.5M4.75 7l3.25 3.25L11.25 7'/><path d='M2.75 13.25h10.5'/>"
    Private Const SvgSend As String = "<path d='M14 2L7.25 8.75'/><path d='M14 2l-4.25 12-2.5-5.25L2 6.25z'/>"
    Private Const SvgUp As String = "<path d='M8 13V3.5M4 7.25l4-4 4 4'/>"
    Private Const SvgChevronDown As String = "<path d='M3.75 6l4.25 4.25L12.25 6'/>"
    Private Const SvgLike As String = "<path d='M5 7v6.5H2.75V7z'/><path d='M5 7l2.6-4.6c.9 0 1.6.7 1.5 1.6L8.8 6.5h3.9a1.3 1.3 0 0 1 1.3 1.5l-.8 4.4a1.3 1.3 0 0 1-1.3 1.1H5'/>"
    ''' <summary>
    ''' The explicit fill='currentColor' overrides the wrapper's fill='none', and GetSvgIconUri
    ''' swaps currentColor for the concrete colour. That swap is needed because an image in a data
    ''' URI cannot inherit CSS color. The second path ends in z so the filled thumb is a closed
    ''' shape, unlike the open outline in SvgLike.
    ''' </summary>
    Private Const SvgLikeFill As String = "<path d='M5 7v6.5H2.75V7z' fill='currentColor'/><path d='M5 7l2.6-4.6c.9 0 1.6.7 1.5 1.6L8.8 6.5h3.9a1.3 1.3 0 0 1 1.3 1.5l-.8 4.4a1.3 1.3 0 0 1-1.3 1.1H5z' fill='currentColor'/>"
    Private Const SvgComment As String = "<path d='M3 3h10a1.25 1.25 0 0 1 1.25 1.25v5.5A1.25 1.25 0 0 1 13 11H7.5l-3 2.5V11H3a1.25 1.25 0 0 1-1.25-1.25v-5.5A1.25 1.25 0 0 1 3 3z'/>"
    Private Const SvgCheckCircle As String = "<circle cx='8' cy='8' r='6.25'/><path d='M5.3 8.25l1.85 1.85 3.55-3.75'/>"
    Private Const SvgCheck As String = "<path d='M3.5 8.4l2.9 2.9 6.1-6.6'/>"
    Private Const SvgAlertCircle As String = "<circle cx='8' cy='8' r='6.25'/><path d='M8 4.75v4'/><path d='M8 11.1v.15'/>"
    Private Const SvgEdit As String = "<path d='M10.6 2.6l2.8 2.8-7.6 7.6-3.4.6.6-3.4z'/><path d='M9.2 4l2.8 2.8'/>"
    Private Const SvgAnnounce As String = "<path d='M2.5 6.25v3.5h2.25l5.5 3V3.25l-5.5 3z'/><path d='M12.5 6a2.5 2.5 0 0 1 0 4'/><path d='M4.75 9.75l.75 3.5h1.75'/>"
    Private Const SvgAward As String = "<circle cx='8' cy='6' r='3.75'/><path d='M5.6 8.9L4.5 14l3.5-1.75L11.5 14l-1.1-5.1'/>"
    Private Const SvgPoll As String = "<path d='M3.25 13.25v-4.5M8 13.25V2.75M12.75 13.25v-7'/>"
    Private Const SvgSearch As String = "<circle cx='7.25' cy='7.25' r='4.5'/><path d='M10.6 10.6l3.15 3.15'/>"
    Private Const SvgHome As String = "<path d='M2.25 7.5L8 2.75l5.75 4.75'/><path d='M3.75 6.5v7h3.25V10h2v3.5h3.25v-7'/>"
    Private Const SvgSmile As String = "<circle cx='8' cy='8' r='6.25'/><path d='M5.4 9.4c.6.95 1.5 1.45 2.6 1.45s2-.5 2.6-1.45'/><path d='M6 6.1v.5M10 6.1v.5'/>"
    Private Const SvgClock As String = "<circle cx='8' cy='8' r='6.25'/><path d='M8 4.6V8l2.2 1.45'/>"
    Private Const SvgLeaf As String = "<path d='M3 13C3 7 6.5 3 13 3c0 6.5-4 10-10 10z'/><path d='M3 13l5.75-5.75'/>"
    Private Const SvgCar As String = "<path d='M2.75 11V8.6l1.4-3.4A1.25 1.25 0 0 1 5.3 4.4h5.4a1.25 1.25 0 0 1 1.15.8l1.4 3.4V11z'/><path d='M2.75 8.6h10.5'/><path d='M4.5 11v1.6M11.5 11v1.6'/>"
    Private Const SvgHash As String = "<path d='M6.6 2.75L5.4 13.25M10.6 2.75L9.4 13.25M3 6.1h10.25M2.75 9.9H13'/>"
    ''' <summary>
    ''' This is the same outline as SvgAwStar but filled through currentColor. It is used only for
    ''' the favourited (.pfav.on) state, so the outlined and filled stars line up exactly.
    ''' </summary>
    Private Const SvgStarFill As String = "<path d='M8 1.9l1.85 3.85 4.2.55-3.05 2.95.75 4.15L8 11.4l-3.75 2 .75-4.15L1.95 6.3l4.2-.55z' fill='currentColor'/>"

    ' -- award glyphs (JS `of` values) ------------------------------------
    Private Const SvgAwHeart As String = "<path d='M8 13.5S2.25 10.1 2.25 6.1A2.85 2.85 0 0 1 8 4.75a2.85 2.85 0 0 1 5.75 1.35C13.75 10.1 8 13.5 8 13.5z'/>"
    ''' <summary>
    ''' These glyphs feed the award loop at the end of GetIconCSS, keyed by name there. SvgAwStar is
    ''' also reused for the .ic-star navigation and favourite rules.
    ''' </summary>
    Private Const SvgAwMedal As String = "<circle cx='8' cy='10' r='3.5'/><path d='M5.5 7.5L3.5 2h3l1.5 3.5M10.5 7.5l2-5.5h-3L8 5.5'/>"
    Private Const SvgAwStar As String = "<path d='M8 1.9l1.85 3.85 4.2.55-3.05 2.95.75 4.15L8 11.4l-3.75 2 .75-4.15L1.95 6.3l4.2-.55z'/>"
    Private Const SvgAwCake As String = "<path d='M2.5 14h11V9.25A1.25 1.25 0 0 0 12.25 8h-8.5A1.25 1.25 0 0 0 2.5 9.25z'/><path d='M2.5 10.75c1.1 0 1.65.9 2.75.9s1.65-.9 2.75-.9 1.65.9 2.75.9 1.65-.9 2.75-.9'/><path d='M8 8V5.5'/><path d='M8 2.25c.6.7.9 1.2.9 1.6a.9.9 0 0 1-1.8 0c0-.4.3-.9.9-1.6z'/>"
    Private Const SvgAwTrophy As String = "<path d='M4.75 2.5h6.5v3.25a3.25 3.25 0 0 1-6.5 0z'/><path d='M4.75 3.75h-2c0 2 .9 3 2.3 3.2M11.25 3.75h2c0 2-.9 3-2.3 3.2'/><path d='M8 9v2.5M5.5 13.75h5M6.25 13.75l.5-2.25h2.5l.5 2.25'/>"
    Private Const SvgAwCrown As String = "<path d='M2.25 5.5l2.9 2.6L8 3.5l2.85 4.6 2.9-2.6-1.15 7H3.4z'/><path d='M3.5 13.75h9'/>"
    Private Const SvgAwDiamond As String = "<path d='M4.5 2.75h7l2.75 3.5L8 13.5 1.75 6.25z'/><path d='M1.75 6.25h12.5M6 2.75L5 6.25 8 13.5l3-7.25-1-3.5'/>"
    Private Const SvgAwGrad As String = "<path d='M1.5 6.25L8 3.25l6.5 3L8 9.25z'/><path d='M4.25 7.6v3.15c1 .95 2.3 1.5 3.75 1.5s2.75-.55 3.75-1.5V7.6'/><path d='M14.5 6.25v3.5'/>"
    Private Const SvgAwIdea As String = "<path d='M6 11.5h4M6.5 13.75h3'/><path d='M8 1.75a4.25 4.25 0 0 0-2.5 7.7c.35.3.5.7.5 1.15v.9h4v-.9c0-.45.15-.85.5-1.15A4.25 4.25 0 0 0 8 1.75z'/>"
    Private Const SvgAwGift As String = "<rect x='2' y='5.5' width='12' height='3' rx='.75'/><path d='M3 8.5v5.25h10V8.5M8 5.5v8.25'/><path d='M8 5.5S7.25 2.25 5.4 2.6c-1.6.3-.9 2.9 2.6 2.9zM8 5.5s.75-3.25 2.6-2.9c1.6.3.9 2.9-2.6 2.9z'/>"

#Region "Icon CSS"

    ' one decodable data URI per icon (avoids IE8's ~32 KB whole-stylesheet limit).
    Private Shared Function GetIconCSS() As String
        ' Rules are appended in a fixed order. Where two selectors have equal specificity, CSS
        ' lets the later one win, so several state rules below depend on coming after the rules
        ' they override.
        Dim sb As New StringBuilder
        ' The base class only sizes and positions the box. background-size 100% stretches each
        ' 16x16 image to fill it. Every background-image comes from the rules that follow, so an
        ' element with .ic but no matching icon class shows nothing.
        sb.AppendLine(".ic{display:inline-block;width:16px;height:16px;background-repeat:no-repeat;background-position:center center;background-size:100% 100%;vertical-align:middle}")
        AppendIcon(sb, ".ic-back", SvgBack, "#5c6169", "#b4bac4", "1.8")
        AppendIcon(sb, ".ic-refresh", SvgRefresh, "#5c6169", "#b4bac4", "1.5")
        AppendIcon(sb, ".ic-bell", SvgBell, "#5c6169", "#b4bac4", "1.5")
        AppendIcon(sb, ".ic-popout", SvgPopout, "#5c6169", "#b4bac4", "1.5")
        ' In standalone mode the pop-out button swaps to the dock glyph. The selector starts with
        ' "body.", so its dark twin becomes "body.dark-theme.standalone .ic-popout" rather than a
        ' descendant selector.
        AppendIcon(sb, "body.standalone .ic-popout", SvgDock, "#5c6169", "#b4bac4", "1.5")
        AppendIcon(sb, ".ic-photo", SvgPhoto, "#8a8f99", "#8d929b", "1.5")
        ' ".ibtn:hover .ic-photo" has higher specificity than ".ic-photo", so it overrides the
        ' grey icon wherever it appears. Its dark twin adds body.dark-theme and so also beats the
        ' plain dark base rule.
        AppendIcon(sb, ".ibtn:hover .ic-photo", SvgPhoto, "#1A88CE", "#4BA5FF", "1.5")
        AppendIcon(sb, ".ic-attach", SvgAttach, "#8a8f99", "#8d929b", "1.5")
        AppendIcon(sb, ".ibtn:hover .ic-attach", SvgAttach, "#1A88CE", "#4BA5FF", "1.5")
        AppendIcon(sb, ".ic-emoji", SvgSmile, "#8a8f99", "#8d929b", "1.5")
        AppendIcon(sb, ".ibtn:hover .ic-emoji, .ibtn.eon .ic-emoji", SvgSmile, "#1A88CE", "#4BA5FF", "1.5")
        ' Each pair is a class suffix and a glyph, and each produces an idle rule and an active
        ' ".emt.on" rule. For example, "eobject" yields ".ic-eobject" and ".emt.on .ic-eobject",
        ' both drawn with the bell glyph.
        For Each e In New String()() {New String() {"erecent", SvgClock}, New String() {"esmile", SvgSmile}, New String() {"enature", SvgLeaf}, New String() {"eobject", SvgBell}, New String() {"eplace", SvgCar}, New String() {"esymbol", SvgHash}}
            AppendIcon(sb, ".ic-" & e(0), e(1), "#5c6169", "#b4bac4", "1.5")
            AppendIcon(sb, ".emt.on .ic-" & e(0), e(1), "#10609e", "#72bdf5", "1.5")
        Next
        AppendIcon(sb, ".ic-trash", SvgTrash, "#8a8f99", "#8d929b", "1.5")
        AppendIcon(sb, ".ibtn:hover .ic-trash", SvgTrash, "#d9363e", "#ff7b7f", "1.5")
        ' close: plain X on the composer's removable tags/chips (opaque fill)
        ' -> white in BOTH schemes.
        AppendIcon(sb, ".ic-close", SvgClose, "#8a8f99", "#8d929b", "1.8")
        ' Both colours are "#ffffff", so AppendIcon emits just one rule with no dark twin. That
        ' single white rule serves both themes.
        AppendIcon(sb, ".rm .ic-close, .awchip .ic-close", SvgClose, "#ffffff", "#ffffff", "2")
        ' the sub-tab remove x (.awchip) sits on the page background, not a blue
        ' fill -> theme-aware, NOT white-on-white in light.
        AppendIcon(sb, ".awchip .ic-close", SvgClose, "#10609e", "#72bdf5", "1.8")
        AppendIcon(sb, ".ic-plus", SvgPlus, "#1A88CE", "#4BA5FF", "2")
        AppendIcon(sb, ".ic-file", SvgFile, "#8a8f99", "#8d929b", "1.3")
        AppendIcon(sb, ".ic-dl", SvgDownload, "#8a8f99", "#8d929b", "1.5")
        ' The download glyph turns blue only while its enclosing .fchip is hovered, not just when
        ' the icon itself is hovered.
        AppendIcon(sb, ".fchip:hover .ic-dl", SvgDownload, "#1A88CE", "#4BA5FF", "1.5")
        AppendIcon(sb, ".ic-send", SvgSend, "#1A88CE", "#4BA5FF", "1.5")
        ' Light and dark colours are equal, so only one rule is written. The stroke width 2 is
        ' thicker than most glyphs here.
        AppendIcon(sb, ".ic-up", SvgUp, "#ffffff", "#ffffff", "2")
        AppendIcon(sb, ".ic-more", SvgChevronDown, "#1A88CE", "#4BA5FF", "1.8")
        AppendIcon(sb, ".ic-like", SvgLike, "#5c6169", "#b4bac4", "1.5")
        ' The active like state swaps the glyph as well as the colour, replacing the outline with
        ' the filled thumb. ".ic-likes" always uses the filled form.
        AppendIcon(sb, ".act.on .ic-like", SvgLikeFill, "#1A88CE", "#4BA5FF", "1.5")
        AppendIcon(sb, ".ic-likes", SvgLikeFill, "#1A88CE", "#4BA5FF", "1.5")
        AppendIcon(sb, ".ic-comment", SvgComment, "#5c6169", "#b4bac4", "1.5")
        AppendIcon(sb, ".ic-ack", SvgCheckCircle, "#1A88CE", "#4BA5FF", "1.5")
        ' ".act.ack.done .ic-ack" outranks ".ic-ack", so a done acknowledgement turns from blue to
        ' green. ".ic-acks" is always green.
        AppendIcon(sb, ".act.ack.done .ic-ack", SvgCheckCircle, "#1d7a3f", "#72d39b", "1.5")
        AppendIcon(sb, ".ic-acks", SvgCheckCircle, "#1d7a3f", "#72d39b", "1.5")
        AppendIcon(sb, ".ic-check", SvgCheck, "#1A88CE", "#4BA5FF", "2.2")
        AppendIcon(sb, ".ic-msg", SvgEdit, "#5c6169", "#b4bac4", "1.5")
        AppendIcon(sb, ".ic-ann", SvgAnnounce, "#5c6169", "#b4bac4", "1.5")
        AppendIcon(sb, ".ic-award", SvgAward, "#5c6169", "#b4bac4", "1.5")
        AppendIcon(sb, ".ic-poll", SvgPoll, "#5c6169", "#b4bac4", "1.8")
        ' The active compose-tab rules come after their base rules and carry the extra ".ctab.on"
        ' classes. Each keeps the stroke width of its base icon, so only the colour changes.
        AppendIcon(sb, ".ctab.on .ic-msg", SvgEdit, "#10609e", "#72bdf5", "1.5")
        AppendIcon(sb, ".ctab.on .ic-ann", SvgAnnounce, "#10609e", "#72bdf5", "1.5")
        AppendIcon(sb, ".ctab.on .ic-award", SvgAward, "#10609e", "#72bdf5", "1.5")
        AppendIcon(sb, ".ctab.on .ic-poll", SvgPoll, "#10609e", "#72bdf5", "1.8")
        ' Chip colours depend on the chip's letter class. For example, ".chip.c-P" tints the poll
        ' glyph purple; a chip with another letter keeps the base grey.
        AppendIcon(sb, ".chip.c-A .ic-ann", SvgAnnounce, "#8f6200", "#f0c25e", "1.5")
        AppendIcon(sb, ".chip.c-P .ic-poll", SvgPoll, "#6a48b8", "#bba6f2", "1.8")
        AppendIcon(sb, ".chip.c-W .ic-award", SvgAward, "#1d7a3f", "#72d39b", "1.5")
        ' The .disc variants use a thinner 1.25 stroke and their own colours. The .ic-alert glyph
        ' is only defined inside .disc.
        AppendIcon(sb, ".disc .ic-comment", SvgComment, "#1A88CE", "#4BA5FF", "1.25")
        AppendIcon(sb, ".disc .ic-alert", SvgAlertCircle, "#d9363e", "#ff7b7f", "1.25")
        AppendIcon(sb, ".disc .ic-bell", SvgBell, "#1A88CE", "#4BA5FF", "1.25")
        AppendIcon(sb, ".ic-search", SvgSearch, "#8a8f99", "#8d929b", "1.6")
        AppendIcon(sb, ".ibtn:hover .ic-search", SvgSearch, "#1A88CE", "#4BA5FF", "1.6")
        AppendIcon(sb, ".ic-home", SvgHome, "#5c6169", "#b4bac4", "1.5")
        ' "star" NAV glyph reuses the single award star SVG (the same award a
        ' star award renders), so the sidebar nav item and an awarded star
        ' award are one symbol.
        AppendIcon(sb, ".ic-star", SvgAwStar, "#5c6169", "#b4bac4", "1.5")
        ' The active sidebar items mirror the ctab rules. ".ic-star" here uses the award star, as
        ' noted above.
        AppendIcon(sb, ".smi.on .ic-home", SvgHome, "#10609e", "#72bdf5", "1.5")
        AppendIcon(sb, ".smi.on .ic-ann", SvgAnnounce, "#10609e", "#72bdf5", "1.5")
        AppendIcon(sb, ".smi.on .ic-poll", SvgPoll, "#10609e", "#72bdf5", "1.8")
        AppendIcon(sb, ".smi.on .ic-star", SvgAwStar, "#10609e", "#72bdf5", "1.5")
        ' The three favourite states tie on specificity: ".pfav:hover .ic-star" and ".pfav.on
        ' .ic-star" each weigh three classes. Because the .on rule is emitted last, hovering an
        ' already favourited item keeps the filled star. The same order holds between their dark
        ' twins.
        AppendIcon(sb, ".pfav .ic-star", SvgAwStar, "#8a8f99", "#8d929b", "1.5")
        AppendIcon(sb, ".pfav:hover .ic-star", SvgAwStar, "#d99a00", "#f0c25e", "1.5")
        AppendIcon(sb, ".pfav.on .ic-star", SvgStarFill, "#e0a100", "#f0c25e", "1.5")
        ' award glyphs (white icon on a solid color tile; data-icon = `of` value).
        For Each a In New String()() {
                New String() {"heart", SvgAwHeart, "#e5484d"},
                New String() {"medal", SvgAwMedal, "#e0901a"},
                New String() {"star", SvgAwStar, "#f0a500"},
                New String() {"cake", SvgAwCake, "#e2609c"},
                New String() {"award", SvgAwTrophy, "#1A88CE"},
                New String() {"crown", SvgAwCrown, "#b8862a"},
                New String() {"diamond", SvgAwDiamond, "#1f9fbf"},
                New String() {"graduation", SvgAwGrad, "#5b5fc7"},
                New String() {"idea", SvgAwIdea, "#d99a00"},
                New String() {"gift", SvgAwGift, "#2faa55"}
            }
            ' The award tiles get a single white glyph over a per-award background-color, with no
            ' dark twin. The same rule applies in both themes. In the format string, {{ and }} are
            ' literal braces, {1} is the URI and {2} the tile colour. For example, "gift" yields
            ' ".awi.aw-gift{background-color:#2faa55;...}".
            sb.AppendFormat(".awi.aw-{0}{{background-color:{2};background-image:url(""{1}"")}}", a(0), GetSvgIconUri(a(1), "#ffffff", "1.5"), a(2)).AppendLine()
        Next
        ' The output is one rule per line, because each AppendFormat is followed by AppendLine.
        Return sb.ToString
    End Function

    ''' <summary>
    ''' This writes the light rule first. A dark rule is written only when the two colour strings
    ''' differ. The comparison is an exact string match, so "#FFFFFF" and "#ffffff" would count as
    ''' different and produce a redundant twin. The selector is split on commas and each part
    ''' prefixed separately. For example, ".ibtn:hover .ic-emoji, .ibtn.eon .ic-emoji" becomes
    ''' "body.dark-theme .ibtn:hover .ic-emoji, body.dark-theme .ibtn.eon .ic-emoji".
    ''' </summary>
    Private Shared Sub AppendIcon(sb As StringBuilder, selector As String, shapes As String, lightColor As String, darkColor As String, Optional strokeWidth As String = "1.5")
        sb.AppendFormat("{0}{{background-image:url(""{1}"")}}", selector, GetSvgIconUri(shapes, lightColor, strokeWidth)).AppendLine()
        If darkColor <> lightColor Then
            ' Splitting on every comma assumes no selector part contains a comma of its own, such
            ' as inside a :not() list. Trim removes the space left after each comma before the
            ' prefix is added.
            Dim darkSelector = String.Join(", ", selector.Split(","c).Select(Function(s) ToDarkSelector(s.Trim)).ToArray)
            sb.AppendFormat("{0}{{background-image:url(""{1}"")}}", darkSelector, GetSvgIconUri(shapes, darkColor, strokeWidth)).AppendLine()
        End If
    End Sub

    ''' <summary>
    ''' A selector that already targets body gets the theme class merged onto it. Substring(4) keeps
    ''' the dot, so "body.standalone .x" becomes "body.dark-theme.standalone .x". Any other selector
    ''' becomes a descendant of "body.dark-theme ". Either way the dark rule gains specificity over
    ''' its light twin.
    ''' </summary>
    Private Shared Function ToDarkSelector(selector As String) As String
        If selector.StartsWith("body.") Then Return "body.dark-theme" & selector.Substring(4)
        Return "body.dark-theme " & selector
    End Function

    Private Shared Function GetSvgIconUri(shapes As String, color As String, strokeWidth As String) As String
        ' fill='none' and the round caps and joins apply to every shape unless a shape sets its
        ' own fill. Every currentColor is replaced by the same colour as the stroke. The stroke
        ' width is inserted as given, so it must be a valid SVG number string such as "1.5".
        Dim svg As String = String.Format("<svg xmlns='http://www.w3.org/2000/svg' width='16' height='16' viewBox='0 0 16 16' fill='none' stroke='{0}' stroke-width='{1}' stroke-linecap='round' stroke-linejoin='round'>{2}</svg>", color, strokeWidth, shapes.Replace("currentColor", color))
        ' Base64 of the UTF-8 bytes means quotes, # and < in the SVG need no URL escaping inside
        ' the CSS url(""). The cost is about four output characters for every three input bytes.
        Return "data:image/svg+xml;base64," & Convert.ToBase64String(Encoding.UTF8.GetBytes(svg))
    End Function

#End Region

#Region "JavaScript"

    ''' <summary>
    ''' Both variables are placed inside JavaScript double quotes without escaping, so their
    ''' contents must hold no double quote, backslash or line break. WL_EMOJI_CATS holds five groups
    ''' separated by "|", each a comma-separated list of emoji names. The variables come before
    ''' GetMainJS so they exist when that script runs.
    ''' </summary>
    Private Shared Function GetJS() As String
        ' color-emoji sheet + category list are injected ahead of the shared client
        ' so the wall renders natively from the same WL_EMOJI_SRC slicing.
        Return "var WL_EMOJI_SRC = """ & EmojiMenu.GetEmojiMap() & """;" & vbCrLf &
               "var WL_EMOJI_CATS = """ & "smile,smiley,grinning,blush,relaxed,wink,heart_eyes,kissing_heart,kissing_closed_eyes,kissing,kissing_smiling_eyes,stuck_out_tongue_winking_eye,stuck_out_tongue_closed_eyes,stuck_out_tongue,flushed,grin,pensive,relieved,unamused,disappointed,persevere,cry,joy,sob,sleepy,disappointed_relieved,cold_sweat,sweat_smile,sweat,weary,tired_face,fearful,scream,angry,rage,triumph,confounded,satisfied,yum,mask,sunglasses,sleeping,dizzy_face,astonished,worried,frowning,anguished,smiling_imp,imp,open_mouth,grimacing,neutral_face,confused,hushed,no_mouth,innocent,smirk,expressionless,man_with_gua_pi_mao,man_with_turban,cop,construction_worker,guardsman,baby,boy,girl,man,woman,older_man,older_woman,person_with_blond_hair,angel,princess,smiley_cat,smile_cat,heart_eyes_cat,kissing_cat,smirk_cat,scream_cat,crying_cat_face,joy_cat,pouting_cat,japanese_ogre,japanese_goblin,see_no_evil,hear_no_evil,speak_no_evil,skull,alien,hankey,fire,sparkles,star2,dizzy,boom,anger,sweat_drops,droplet,zzz,dash,ear,eyes,nose,tongue,lips,thumbsup,thumbsdown,ok_hand,facepunch,fist,v,wave,hand,open_hands,point_up_2,point_down,point_right,point_left,raised_hands,pray,point_up,clap,muscle,walking,runner,dancer,couple,family,two_men_holding_hands,two_women_holding_hands,couplekiss,couple_with_heart,dancers,ok_woman,no_good,information_desk_person,raising_hand,massage,haircut,nail_care,bride_with_veil,person_with_pouting_face,person_frowning,bow,tophat,crown,womans_hat,athletic_shoe,mans_shoe,sandal,high_heel,boot,shirt,necktie,womans_clothes,dress,running_shirt_with_sash,jeans,kimono,bikini,briefcase,handbag,pouch,purse,eyeglasses,ribbon,closed_umbrella,lipstick,yellow_heart,blue_heart,purple_heart,green_heart,heart,broken_heart,heartpulse,heartbeat,two_hearts,sparkling_heart,revolving_hearts,cupid,love_letter,kiss,ring,gem,bust_in_silhouette,busts_in_silhouette,speech_balloon,footprints,thought_balloon|dog,wolf,cat,mouse,hamster,rabbit,frog,tiger,koala,bear,pig,pig_nose,cow,boar,monkey_face,monkey,horse,sheep,elephant,panda_face,penguin,bird,baby_chick,hatched_chick,hatching_chick,chicken,snake,turtle,bug,bee,ant,beetle,snail,octopus,shell,tropical_fish,fish,dolphin,whale,whale2,cow2,ram,rat,water_buffalo,tiger2,rabbit2,dragon,racehorse,goat,rooster,dog2,pig2,mouse2,ox,dragon_face,blowfish,crocodile,camel,dromedary_camel,leopard,cat2,poodle,feet,bouquet,cherry_blossom,tulip,four_leaf_clover,rose,sunflower,hibiscus,maple_leaf,leaves,fallen_leaf,herb,ear_of_rice,mushroom,cactus,palm_tree,evergreen_tree,deciduous_tree,chestnut,seedling,blossom,globe_with_meridians,sun_with_face,full_moon_with_face,new_moon_with_face,new_moon,waxing_crescent_moon,first_quarter_moon,moon,full_moon,waning_gibbous_moon,last_quarter_moon,waning_crescent_moon,last_quarter_moon_with_face,first_quarter_moon_with_face,crescent_moon,earth_africa,earth_americas,earth_asia,volcano,milky_way,stars,star,sunny,partly_sunny,cloud,zap,umbrella,snowflake,snowman,cyclone,foggy,rainbow,ocean|bamboo,gift_heart,dolls,school_satchel,mortar_board,flags,fireworks,sparkler,wind_chime,rice_scene,jack_o_lantern,ghost,santa,christmas_tree,gift,tanabata_tree,tada,confetti_ball,balloon,crossed_flags,crystal_ball,movie_camera,camera,video_camera,vhs,cd,dvd,minidisc,floppy_disk,computer,iphone,phone,telephone_receiver,pager,fax,satellite,tv,radio,loud_sound,sound,speaker,mute,bell,no_bell,mega,loudspeaker,hourglass_flowing_sand,hourglass,alarm_clock,watch,unlock,lock,lock_with_ink_pen,closed_lock_with_key,key,mag_right,bulb,flashlight,high_brightness,low_brightness,electric_plug,battery,mag,bath,bathtub,shower,toilet,wrench,nut_and_bolt,hammer,door,smoking,bomb,gun,hocho,pill,syringe,moneybag,yen,dollar,pound,euro,credit_card,money_with_wings,calling,e-mail,inbox_tray,outbox_tray,email,envelope_with_arrow,incoming_envelope,postal_horn,mailbox,mailbox_closed,mailbox_with_mail,mailbox_with_no_mail,postbox,package,memo,page_facing_up,page_with_curl,bookmark_tabs,bar_chart,chart_with_upwards_trend,chart_with_downwards_trend,scroll,clipboard,date,calendar,card_index,file_folder,open_file_folder,scissors,pushpin,paperclip,black_nib,pencil2,straight_ruler,triangular_ruler,closed_book,green_book,blue_book,orange_book,notebook,notebook_with_decorative_cover,ledger,books,book,bookmark,name_badge,microscope,telescope,newspaper,art,clapper,microphone,headphones,musical_score,musical_note,notes,musical_keyboard,violin,trumpet,saxophone,guitar,space_invader,video_game,black_joker,flower_playing_cards,mahjong,game_die,dart,football,basketball,soccer,baseball,tennis,8ball,rugby_football,bowling,golf,mountain_bicyclist,bicyclist,checkered_flag,horse_racing,trophy,ski,snowboarder,swimmer,surfer,fishing_pole_and_fish,coffee,tea,sake,baby_bottle,beer,beers,cocktail,tropical_drink,wine_glass,fork_and_knife,pizza,hamburger,fries,poultry_leg,meat_on_bone,spaghetti,curry,fried_shrimp,bento,sushi,fish_cake,rice_ball,rice_cracker,rice,ramen,stew,oden,dango,egg,bread,doughnut,custard,icecream,ice_cream,shaved_ice,birthday,cake,cookie,chocolate_bar,candy,lollipop,honey_pot,apple,green_apple,tangerine,lemon,cherries,grapes,watermelon,strawberry,peach,melon,banana,pear,pineapple,sweet_potato,eggplant,tomato,corn|house,house_with_garden,school,office,post_office,hospital,bank,convenience_store,love_hotel,hotel,wedding,church,department_store,european_post_office,city_sunrise,city_sunset,japanese_castle,european_castle,tent,factory,tokyo_tower,japan,mount_fuji,sunrise_over_mountains,sunrise,night_with_stars,statue_of_liberty,bridge_at_night,carousel_horse,ferris_wheel,fountain,roller_coaster,ship,boat,speedboat,rowboat,anchor,rocket,airplane,seat,helicopter,steam_locomotive,tram,station,mountain_railway,train2,bullettrain_side,bullettrain_front,light_rail,metro,monorail,railway_car,train,trolleybus,bus,oncoming_bus,blue_car,oncoming_automobile,car,taxi,oncoming_taxi,articulated_lorry,truck,rotating_light,police_car,oncoming_police_car,fire_engine,ambulance,minibus,bike,aerial_tramway,suspension_railway,mountain_cableway,tractor,barber,busstop,ticket,vertical_traffic_light,traffic_light,warning,construction,beginner,fuelpump,izakaya_lantern,slot_machine,hotsprings,moyai,circus_tent,performing_arts,round_pushpin,triangular_flag_on_post,jp,kr,de,cn,us,fr,es,it,ru,gb|one,two,three,four,five,six,seven,eight,nine,zero,keycap_ten,1234,hash,symbols,arrow_up,arrow_down,arrow_left,arrow_right,capital_abcd,abcd,abc,arrow_upper_right,arrow_upper_left,arrow_lower_right,arrow_lower_left,left_right_arrow,arrow_up_down,arrows_counterclockwise,arrow_backward,arrow_forward,arrow_up_small,arrow_down_small,leftwards_arrow_with_hook,arrow_right_hook,information_source,rewind,fast_forward,arrow_double_up,arrow_double_down,arrow_heading_down,arrow_heading_up,ok,twisted_rightwards_arrows,repeat,repeat_one,new,up,cool,free,ng,signal_strength,cinema,koko,u6307,u7a7a,u6e80,u5408,u7981,ideograph_advantage,u5272,u55b6,u6709,u7121,restroom,mens,womens,baby_symbol,wc,potable_water,put_litter_in_its_place,parking,wheelchair,no_smoking,u6708,u7533,sa,m,passport_control,baggage_claim,left_luggage,customs,accept,secret,congratulations,cl,sos,id,no_entry_sign,underage,no_mobile_phones,do_not_litter,non-potable_water,no_bicycles,no_pedestrians,children_crossing,no_entry,eight_spoked_asterisk,sparkle,negative_squared_cross_mark,white_check_mark,eight_pointed_black_star,heart_decoration,vs,vibration_mode,mobile_phone_off,a,b,ab,o2,diamond_shape_with_a_dot_inside,loop,recycle,aries,taurus,gemini,cancer,leo,virgo,libra,scorpius,sagittarius,capricorn,aquarius,pisces,ophiuchus,six_pointed_star,atm,chart,heavy_dollar_sign,currency_exchange,copyright,registered,tm,x,bangbang,interrobang,exclamation,question,grey_exclamation,grey_question,o,top,end,back,on,soon,arrows_clockwise,clock12,clock1230,clock1,clock130,clock2,clock230,clock3,clock330,clock4,clock430,clock5,clock530,clock6,clock7,clock8,clock9,clock10,clock11,clock630,clock730,clock830,clock930,clock1030,clock1130,heavy_multiplication_x,heavy_plus_sign,heavy_minus_sign,heavy_division_sign,spades,hearts,clubs,diamonds,white_flower,100,heavy_check_mark,ballot_box_with_check,radio_button,link,curly_loop,wavy_dash,part_alternation_mark,trident,black_medium_square,white_medium_square,black_medium_small_square,white_medium_small_square,black_small_square,white_small_square,small_red_triangle,black_square_button,white_square_button,black_circle,white_circle,red_circle,large_blue_circle,small_red_triangle_down,white_large_square,black_large_square,large_orange_diamond,large_blue_diamond,small_orange_diamond,small_blue_diamond" & """;" & vbCrLf &
               GetMainJS()
    End Function

#End Region

End Class
