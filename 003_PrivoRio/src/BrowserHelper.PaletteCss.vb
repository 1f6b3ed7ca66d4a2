' Builds a fixed block of CSS that colors chat bubbles from classes on the body element. The
' bcolor-scolorN classes style the sender's my-message bubble. The bcolor-rcolorN classes style
' other-message, chat-style and box-shadow elements. A -gright, -gleft, -gbottom, -gtop,
' -gdiagonally or -gfull suffix on either class picks a gradient instead of a flat color. The same
' scolorN and rcolorN names also paint the swatches inside a bubble-colors container. The method
' takes no input and reads no state, so every call returns the same text.
Partial Public Class BrowserHelper
    ''' <summary>
    ''' Palette-selection CSS for outgoing (scolorN) and incoming (rcolorN) chat bubbles,
    ''' with gradient variants and light/dark theme overrides.
    ''' </summary>
    Public Shared Function GetModernPaletteCSS() As String
        ' The XElement only holds the text. Its name, css, never reaches the result, because the
        ' method returns Value rather than the serialized element. Renaming it or giving it a
        ' namespace would therefore leave the output unchanged.
        Dim modernCssElement As New XElement(XName.Get("css"))

        ' The string becomes a single text child of the element. Inside this VB literal, each
        ' doubled quote yields one quote, so attribute selectors reach the browser with normal
        ' quotes. Class selectors match whole tokens: body.bcolor-rcolor1 does not match a body
        ' whose class is bcolor-rcolor10. The class*= attribute selectors match substrings
        ' instead, so class*=bcolor-rcolor19 matches both bcolor-rcolor19 and
        ' bcolor-rcolor19-gfull. It would also match any longer index that starts with 19. Many
        ' rules tie on specificity and all use !important, so moving a block can change which
        ' color wins.
        modernCssElement.Add("
/* ============ Modern split palette (outgoing bold / incoming light) ============ */

/* Outgoing (scolorN) — bold, saturated, white text. Used for ""my-message"" bubble + outgoing picker swatches. */
.bubble-colors .scolor1,body.bcolor-scolor1 .my-message{background-color:#7c3aed !important;color:#ffffff !important;}
.bubble-colors .scolor2,body.bcolor-scolor2 .my-message{background-color:#f97316 !important;color:#ffffff !important;}
.bubble-colors .scolor3,body.bcolor-scolor3 .my-message{background-color:#ef4444 !important;color:#ffffff !important;}
.bubble-colors .scolor4,body.bcolor-scolor4 .my-message{background-color:#4f46e5 !important;color:#ffffff !important;}
.bubble-colors .scolor5,body.bcolor-scolor5 .my-message{background-color:#334155 !important;color:#ffffff !important;}
.bubble-colors .scolor6,body.bcolor-scolor6 .my-message{background-color:#3b82f6 !important;color:#ffffff !important;}
.bubble-colors .scolor7,body.bcolor-scolor7 .my-message{background-color:#10b981 !important;color:#ffffff !important;}
.bubble-colors .scolor8,body.bcolor-scolor8 .my-message{background-color:#fb7185 !important;color:#ffffff !important;}
.bubble-colors .scolor9,body.bcolor-scolor9 .my-message{background-color:#f43f5e !important;color:#ffffff !important;}
.bubble-colors .scolor10,body.bcolor-scolor10 .my-message{background-color:#9333ea !important;color:#ffffff !important;}
.bubble-colors .scolor11,body.bcolor-scolor11 .my-message{background-color:#1e293b !important;color:#ffffff !important;}
.bubble-colors .scolor12,body.bcolor-scolor12 .my-message{background-color:#0ea5e9 !important;color:#ffffff !important;}
.bubble-colors .scolor13,body.bcolor-scolor13 .my-message{background-color:#14b8a6 !important;color:#ffffff !important;}
.bubble-colors .scolor14,body.bcolor-scolor14 .my-message{background-color:#b45309 !important;color:#ffffff !important;}
.bubble-colors .scolor15,body.bcolor-scolor15 .my-message{background-color:#ec4899 !important;color:#ffffff !important;}
.bubble-colors .scolor16,body.bcolor-scolor16 .my-message{background-color:#15803d !important;color:#ffffff !important;}
.bubble-colors .scolor17,body.bcolor-scolor17 .my-message{background-color:#475569 !important;color:#ffffff !important;}
.bubble-colors .scolor18,body.bcolor-scolor18 .my-message{background-color:#06b6d4 !important;color:#ffffff !important;}
.bubble-colors .scolor19,body.bcolor-scolor19 .my-message{background-color:#84cc16 !important;color:#000000 !important;}
.bubble-colors .scolor20,body.bcolor-scolor20 .my-message{background-color:#d946ef !important;color:#ffffff !important;}
.bubble-colors .scolor21,body.bcolor-scolor21 .my-message{background-color:#e11d48 !important;color:#ffffff !important;}

/* Incoming (rcolorN) — light, pastel, dark text. 21 distinct hues, no duplicates.
   Used for ""other-message"" bubble + incoming picker swatches on light theme. */
.bubble-colors .rcolor1,body.bcolor-rcolor1 .other-message,body.bcolor-rcolor1 .chat-style,body.bcolor-rcolor1 .box-shadow{background-color:#dcfce7 !important;color:#14532d !important;} /* mint */
.bubble-colors .rcolor2,body.bcolor-rcolor2 .other-message,body.bcolor-rcolor2 .chat-style,body.bcolor-rcolor2 .box-shadow{background-color:#fed7aa !important;color:#7c2d12 !important;} /* peach */
.bubble-colors .rcolor3,body.bcolor-rcolor3 .other-message,body.bcolor-rcolor3 .chat-style,body.bcolor-rcolor3 .box-shadow{background-color:#fecaca !important;color:#7f1d1d !important;} /* coral */
.bubble-colors .rcolor4,body.bcolor-rcolor4 .other-message,body.bcolor-rcolor4 .chat-style,body.bcolor-rcolor4 .box-shadow{background-color:#c7d2fe !important;color:#3730a3 !important;} /* periwinkle */
.bubble-colors .rcolor5,body.bcolor-rcolor5 .other-message,body.bcolor-rcolor5 .chat-style,body.bcolor-rcolor5 .box-shadow{background-color:#cbd5e1 !important;color:#1e293b !important;} /* slate */
.bubble-colors .rcolor6,body.bcolor-rcolor6 .other-message,body.bcolor-rcolor6 .chat-style,body.bcolor-rcolor6 .box-shadow{background-color:#bfdbfe !important;color:#1e3a8a !important;} /* sky blue */
.bubble-colors .rcolor7,body.bcolor-rcolor7 .other-message,body.bcolor-rcolor7 .chat-style,body.bcolor-rcolor7 .box-shadow{background-color:#a7f3d0 !important;color:#065f46 !important;} /* mint-bright */
.bubble-colors .rcolor8,body.bcolor-rcolor8 .other-message,body.bcolor-rcolor8 .chat-style,body.bcolor-rcolor8 .box-shadow{background-color:#fef08a !important;color:#713f12 !important;} /* yellow */
.bubble-colors .rcolor9,body.bcolor-rcolor9 .other-message,body.bcolor-rcolor9 .chat-style,body.bcolor-rcolor9 .box-shadow{background-color:#fbcfe8 !important;color:#831843 !important;} /* pink */
.bubble-colors .rcolor10,body.bcolor-rcolor10 .other-message,body.bcolor-rcolor10 .chat-style,body.bcolor-rcolor10 .box-shadow{background-color:#e9d5ff !important;color:#581c87 !important;} /* lavender */
.bubble-colors .rcolor11,body.bcolor-rcolor11 .other-message,body.bcolor-rcolor11 .chat-style,body.bcolor-rcolor11 .box-shadow{background-color:#f1f5f9 !important;color:#0f172a !important;} /* off-white */
.bubble-colors .rcolor12,body.bcolor-rcolor12 .other-message,body.bcolor-rcolor12 .chat-style,body.bcolor-rcolor12 .box-shadow{background-color:#bae6fd !important;color:#075985 !important;} /* light blue */
.bubble-colors .rcolor13,body.bcolor-rcolor13 .other-message,body.bcolor-rcolor13 .chat-style,body.bcolor-rcolor13 .box-shadow{background-color:#99f6e4 !important;color:#134e4a !important;} /* teal */
.bubble-colors .rcolor14,body.bcolor-rcolor14 .other-message,body.bcolor-rcolor14 .chat-style,body.bcolor-rcolor14 .box-shadow{background-color:#fed7aa !important;color:#9a3412 !important;} /* warm-cream */
.bubble-colors .rcolor15,body.bcolor-rcolor15 .other-message,body.bcolor-rcolor15 .chat-style,body.bcolor-rcolor15 .box-shadow{background-color:#f9a8d4 !important;color:#831843 !important;} /* rose */
.bubble-colors .rcolor16,body.bcolor-rcolor16 .other-message,body.bcolor-rcolor16 .chat-style,body.bcolor-rcolor16 .box-shadow{background-color:#ddd6fe !important;color:#4c1d95 !important;} /* violet-light */
.bubble-colors .rcolor17,body.bcolor-rcolor17 .other-message,body.bcolor-rcolor17 .chat-style,body.bcolor-rcolor17 .box-shadow{background-color:#e2e8f0 !important;color:#334155 !important;} /* gray */
.bubble-colors .rcolor18,body.bcolor-rcolor18 .other-message,body.bcolor-rcolor18 .chat-style,body.bcolor-rcolor18 .box-shadow{background-color:#a5f3fc !important;color:#155e75 !important;} /* cyan */
.bubble-colors .rcolor19,body.bcolor-rcolor19 .other-message,body.bcolor-rcolor19 .chat-style,body.bcolor-rcolor19 .box-shadow{background-color:#d9f99d !important;color:#365314 !important;} /* lime */
.bubble-colors .rcolor20,body.bcolor-rcolor20 .other-message,body.bcolor-rcolor20 .chat-style,body.bcolor-rcolor20 .box-shadow{background-color:#fdba74 !important;color:#7c2d12 !important;} /* amber */
.bubble-colors .rcolor21,body.bcolor-rcolor21 .other-message,body.bcolor-rcolor21 .chat-style,body.bcolor-rcolor21 .box-shadow{background-color:#fda4af !important;color:#881337 !important;} /* salmon */

/* ============ Gradient overrides — new palette ============
   The legacy 552 gradient rules use old hex stops that clash with the new palette.
   Override each direction (gright/gleft/gbottom/gtop/gdiagonally/gfull) with stops
   derived from the new palette. Receiver (rcolor) uses pastel-to-pastel within hue
   family. Sender (scolor) uses bold-to-bolder within hue family. */

/* ---- Light theme — incoming (rcolorN) gradients ---- */
/* right */
body.bcolor-rcolor1-gright .other-message,body.bcolor-rcolor1-gright .chat-style,body.bcolor-rcolor1-gright .box-shadow{background-image:linear-gradient(to right,#dcfce7,#bbf7d0) !important;color:#14532d !important;}
body.bcolor-rcolor2-gright .other-message,body.bcolor-rcolor2-gright .chat-style,body.bcolor-rcolor2-gright .box-shadow{background-image:linear-gradient(to right,#fed7aa,#fdba74) !important;color:#7c2d12 !important;}
body.bcolor-rcolor3-gright .other-message,body.bcolor-rcolor3-gright .chat-style,body.bcolor-rcolor3-gright .box-shadow{background-image:linear-gradient(to right,#fecaca,#fca5a5) !important;color:#7f1d1d !important;}
body.bcolor-rcolor4-gright .other-message,body.bcolor-rcolor4-gright .chat-style,body.bcolor-rcolor4-gright .box-shadow{background-image:linear-gradient(to right,#c7d2fe,#a5b4fc) !important;color:#3730a3 !important;}
body.bcolor-rcolor5-gright .other-message,body.bcolor-rcolor5-gright .chat-style,body.bcolor-rcolor5-gright .box-shadow{background-image:linear-gradient(to right,#cbd5e1,#94a3b8) !important;color:#1e293b !important;}
body.bcolor-rcolor6-gright .other-message,body.bcolor-rcolor6-gright .chat-style,body.bcolor-rcolor6-gright .box-shadow{background-image:linear-gradient(to right,#bfdbfe,#93c5fd) !important;color:#1e3a8a !important;}
body.bcolor-rcolor7-gright .other-message,body.bcolor-rcolor7-gright .chat-style,body.bcolor-rcolor7-gright .box-shadow{background-image:linear-gradient(to right,#a7f3d0,#6ee7b7) !important;color:#065f46 !important;}
body.bcolor-rcolor8-gright .other-message,body.bcolor-rcolor8-gright .chat-style,body.bcolor-rcolor8-gright .box-shadow{background-image:linear-gradient(to right,#fef08a,#fde047) !important;color:#713f12 !important;}
body.bcolor-rcolor9-gright .other-message,body.bcolor-rcolor9-gright .chat-style,body.bcolor-rcolor9-gright .box-shadow{background-image:linear-gradient(to right,#fbcfe8,#f9a8d4) !important;color:#831843 !important;}
body.bcolor-rcolor10-gright .other-message,body.bcolor-rcolor10-gright .chat-style,body.bcolor-rcolor10-gright .box-shadow{background-image:linear-gradient(to right,#e9d5ff,#d8b4fe) !important;color:#581c87 !important;}
body.bcolor-rcolor11-gright .other-message,body.bcolor-rcolor11-gright .chat-style,body.bcolor-rcolor11-gright .box-shadow{background-image:linear-gradient(to right,#f1f5f9,#e2e8f0) !important;color:#0f172a !important;}
body.bcolor-rcolor12-gright .other-message,body.bcolor-rcolor12-gright .chat-style,body.bcolor-rcolor12-gright .box-shadow{background-image:linear-gradient(to right,#bae6fd,#7dd3fc) !important;color:#075985 !important;}
body.bcolor-rcolor13-gright .other-message,body.bcolor-rcolor13-gright .chat-style,body.bcolor-rcolor13-gright .box-shadow{background-image:linear-gradient(to right,#99f6e4,#5eead4) !important;color:#134e4a !important;}
body.bcolor-rcolor14-gright .other-message,body.bcolor-rcolor14-gright .chat-style,body.bcolor-rcolor14-gright .box-shadow{background-image:linear-gradient(to right,#fed7aa,#fdba74) !important;color:#9a3412 !important;}
body.bcolor-rcolor15-gright .other-message,body.bcolor-rcolor15-gright .chat-style,body.bcolor-rcolor15-gright .box-shadow{background-image:linear-gradient(to right,#f9a8d4,#f472b6) !important;color:#831843 !important;}
body.bcolor-rcolor16-gright .other-message,body.bcolor-rcolor16-gright .chat-style,body.bcolor-rcolor16-gright .box-shadow{background-image:linear-gradient(to right,#ddd6fe,#c4b5fd) !important;color:#4c1d95 !important;}
body.bcolor-rcolor17-gright .other-message,body.bcolor-rcolor17-gright .chat-style,body.bcolor-rcolor17-gright .box-shadow{background-image:linear-gradient(to right,#e2e8f0,#cbd5e1) !important;color:#334155 !important;}
body.bcolor-rcolor18-gright .other-message,body.bcolor-rcolor18-gright .chat-style,body.bcolor-rcolor18-gright .box-shadow{background-image:linear-gradient(to right,#a5f3fc,#67e8f9) !important;color:#155e75 !important;}
body.bcolor-rcolor19-gright .other-message,body.bcolor-rcolor19-gright .chat-style,body.bcolor-rcolor19-gright .box-shadow{background-image:linear-gradient(to right,#d9f99d,#bef264) !important;color:#365314 !important;}
body.bcolor-rcolor20-gright .other-message,body.bcolor-rcolor20-gright .chat-style,body.bcolor-rcolor20-gright .box-shadow{background-image:linear-gradient(to right,#fdba74,#fb923c) !important;color:#7c2d12 !important;}
body.bcolor-rcolor21-gright .other-message,body.bcolor-rcolor21-gright .chat-style,body.bcolor-rcolor21-gright .box-shadow{background-image:linear-gradient(to right,#fda4af,#fb7185) !important;color:#881337 !important;}
/* left */
body.bcolor-rcolor1-gleft .other-message,body.bcolor-rcolor1-gleft .chat-style,body.bcolor-rcolor1-gleft .box-shadow{background-image:linear-gradient(to left,#dcfce7,#bbf7d0) !important;color:#14532d !important;}
body.bcolor-rcolor2-gleft .other-message,body.bcolor-rcolor2-gleft .chat-style,body.bcolor-rcolor2-gleft .box-shadow{background-image:linear-gradient(to left,#fed7aa,#fdba74) !important;color:#7c2d12 !important;}
body.bcolor-rcolor3-gleft .other-message,body.bcolor-rcolor3-gleft .chat-style,body.bcolor-rcolor3-gleft .box-shadow{background-image:linear-gradient(to left,#fecaca,#fca5a5) !important;color:#7f1d1d !important;}
body.bcolor-rcolor4-gleft .other-message,body.bcolor-rcolor4-gleft .chat-style,body.bcolor-rcolor4-gleft .box-shadow{background-image:linear-gradient(to left,#c7d2fe,#a5b4fc) !important;color:#3730a3 !important;}
body.bcolor-rcolor5-gleft .other-message,body.bcolor-rcolor5-gleft .chat-style,body.bcolor-rcolor5-gleft .box-shadow{background-image:linear-gradient(to left,#cbd5e1,#94a3b8) !important;color:#1e293b !important;}
body.bcolor-rcolor6-gleft .other-message,body.bcolor-rcolor6-gleft .chat-style,body.bcolor-rcolor6-gleft .box-shadow{background-image:linear-gradient(to left,#bfdbfe,#93c5fd) !important;color:#1e3a8a !important;}
body.bcolor-rcolor7-gleft .other-message,body.bcolor-rcolor7-gleft .chat-style,body.bcolor-rcolor7-gleft .box-shadow{background-image:linear-gradient(to left,#a7f3d0,#6ee7b7) !important;color:#065f46 !important;}
body.bcolor-rcolor8-gleft .other-message,body.bcolor-rcolor8-gleft .chat-style,body.bcolor-rcolor8-gleft .box-shadow{background-image:linear-gradient(to left,#fef08a,#fde047) !important;color:#713f12 !important;}
body.bcolor-rcolor9-gleft .other-message,body.bcolor-rcolor9-gleft .chat-style,body.bcolor-rcolor9-gleft .box-shadow{background-image:linear-gradient(to left,#fbcfe8,#f9a8d4) !important;color:#831843 !important;}
body.bcolor-rcolor10-gleft .other-message,body.bcolor-rcolor10-gleft .chat-style,body.bcolor-rcolor10-gleft .box-shadow{background-image:linear-gradient(to left,#e9d5ff,#d8b4fe) !important;color:#581c87 !important;}
body.bcolor-rcolor11-gleft .other-message,body.bcolor-rcolor11-gleft .chat-style,body.bcolor-rcolor11-gleft .box-shadow{background-image:linear-gradient(to left,#f1f5f9,#e2e8f0) !important;color:#0f172a !important;}
body.bcolor-rcolor12-gleft .other-message,body.bcolor-rcolor12-gleft .chat-style,body.bcolor-rcolor12-gleft .box-shadow{background-image:linear-gradient(to left,#bae6fd,#7dd3fc) !important;color:#075985 !important;}
body.bcolor-rcolor13-gleft .other-message,body.bcolor-rcolor13-gleft .chat-style,body.bcolor-rcolor13-gleft .box-shadow{background-image:linear-gradient(to left,#99f6e4,#5eead4) !important;color:#134e4a !important;}
body.bcolor-rcolor14-gleft .other-message,body.bcolor-rcolor14-gleft .chat-style,body.bcolor-rcolor14-gleft .box-shadow{background-image:linear-gradient(to left,#fed7aa,#fdba74) !important;color:#9a3412 !important;}
body.bcolor-rcolor15-gleft .other-message,body.bcolor-rcolor15-gleft .chat-style,body.bcolor-rcolor15-gleft .box-shadow{background-image:linear-gradient(to left,#f9a8d4,#f472b6) !important;color:#831843 !important;}
body.bcolor-rcolor16-gleft .other-message,body.bcolor-rcolor16-gleft .chat-style,body.bcolor-rcolor16-gleft .box-shadow{background-image:linear-gradient(to left,#ddd6fe,#c4b5fd) !important;color:#4c1d95 !important;}
body.bcolor-rcolor17-gleft .other-message,body.bcolor-rcolor17-gleft .chat-style,body.bcolor-rcolor17-gleft .box-shadow{background-image:linear-gradient(to left,#e2e8f0,#cbd5e1) !important;color:#334155 !important;}
body.bcolor-rcolor18-gleft .other-message,body.bcolor-rcolor18-gleft .chat-style,body.bcolor-rcolor18-gleft .box-shadow{background-image:linear-gradient(to left,#a5f3fc,#67e8f9) !important;color:#155e75 !important;}
body.bcolor-rcolor19-gleft .other-message,body.bcolor-rcolor19-gleft .chat-style,body.bcolor-rcolor19-gleft .box-shadow{background-image:linear-gradient(to left,#d9f99d,#bef264) !important;color:#365314 !important;}
body.bcolor-rcolor20-gleft .other-message,body.bcolor-rcolor20-gleft .chat-style,body.bcolor-rcolor20-gleft .box-shadow{background-image:linear-gradient(to left,#fdba74,#fb923c) !important;color:#7c2d12 !important;}
body.bcolor-rcolor21-gleft .other-message,body.bcolor-rcolor21-gleft .chat-style,body.bcolor-rcolor21-gleft .box-shadow{background-image:linear-gradient(to left,#fda4af,#fb7185) !important;color:#881337 !important;}
/* bottom */
body.bcolor-rcolor1-gbottom .other-message,body.bcolor-rcolor1-gbottom .chat-style,body.bcolor-rcolor1-gbottom .box-shadow{background-image:linear-gradient(to bottom,#dcfce7,#bbf7d0) !important;color:#14532d !important;}
body.bcolor-rcolor2-gbottom .other-message,body.bcolor-rcolor2-gbottom .chat-style,body.bcolor-rcolor2-gbottom .box-shadow{background-image:linear-gradient(to bottom,#fed7aa,#fdba74) !important;color:#7c2d12 !important;}
body.bcolor-rcolor3-gbottom .other-message,body.bcolor-rcolor3-gbottom .chat-style,body.bcolor-rcolor3-gbottom .box-shadow{background-image:linear-gradient(to bottom,#fecaca,#fca5a5) !important;color:#7f1d1d !important;}
body.bcolor-rcolor4-gbottom .other-message,body.bcolor-rcolor4-gbottom .chat-style,body.bcolor-rcolor4-gbottom .box-shadow{background-image:linear-gradient(to bottom,#c7d2fe,#a5b4fc) !important;color:#3730a3 !important;}
body.bcolor-rcolor5-gbottom .other-message,body.bcolor-rcolor5-gbottom .chat-style,body.bcolor-rcolor5-gbottom .box-shadow{background-image:linear-gradient(to bottom,#cbd5e1,#94a3b8) !important;color:#1e293b !important;}
body.bcolor-rcolor6-gbottom .other-message,body.bcolor-rcolor6-gbottom .chat-style,body.bcolor-rcolor6-gbottom .box-shadow{background-image:linear-gradient(to bottom,#bfdbfe,#93c5fd) !important;color:#1e3a8a !important;}
body.bcolor-rcolor7-gbottom .other-message,body.bcolor-rcolor7-gbottom .chat-style,body.bcolor-rcolor7-gbottom .box-shadow{background-image:linear-gradient(to bottom,#a7f3d0,#6ee7b7) !important;color:#065f46 !important;}
body.bcolor-rcolor8-gbottom .other-message,body.bcolor-rcolor8-gbottom .chat-style,body.bcolor-rcolor8-gbottom .box-shadow{background-image:linear-gradient(to bottom,#fef08a,#fde047) !important;color:#713f12 !important;}
body.bcolor-rcolor9-gbottom .other-message,body.bcolor-rcolor9-gbottom .chat-style,body.bcolor-rcolor9-gbottom .box-shadow{background-image:linear-gradient(to bottom,#fbcfe8,#f9a8d4) !important;color:#831843 !important;}
body.bcolor-rcolor10-gbottom .other-message,body.bcolor-rcolor10-gbottom .chat-style,body.bcolor-rcolor10-gbottom .box-shadow{background-image:linear-gradient(to bottom,#e9d5ff,#d8b4fe) !important;color:#581c87 !important;}
body.bcolor-rcolor11-gbottom .other-message,body.bcolor-rcolor11-gbottom .chat-style,body.bcolor-rcolor11-gbottom .box-shadow{background-image:linear-gradient(to bottom,#f1f5f9,#e2e8f0) !important;color:#0f172a !important;}
body.bcolor-rcolor12-gbottom .other-message,body.bcolor-rcolor12-gbottom .chat-style,body.bcolor-rcolor12-gbottom .box-shadow{background-image:linear-gradient(to bottom,#bae6fd,#7dd3fc) !important;color:#075985 !important;}
body.bcolor-rcolor13-gbottom .other-message,body.bcolor-rcolor13-gbottom .chat-style,body.bcolor-rcolor13-gbottom .box-shadow{background-image:linear-gradient(to bottom,#99f6e4,#5eead4) !important;color:#134e4a !important;}
body.bcolor-rcolor14-gbottom .other-message,body.bcolor-rcolor14-gbottom .chat-style,body.bcolor-rcolor14-gbottom .box-shadow{background-image:linear-gradient(to bottom,#fed7aa,#fdba74) !important;color:#9a3412 !important;}
body.bcolor-rcolor15-gbottom .other-message,body.bcolor-rcolor15-gbottom .chat-style,body.bcolor-rcolor15-gbottom .box-shadow{background-image:linear-gradient(to bottom,#f9a8d4,#f472b6) !important;color:#831843 !important;}
body.bcolor-rcolor16-gbottom .other-message,body.bcolor-rcolor16-gbottom .chat-style,body.bcolor-rcolor16-gbottom .box-shadow{background-image:linear-gradient(to bottom,#ddd6fe,#c4b5fd) !important;color:#4c1d95 !important;}
body.bcolor-rcolor17-gbottom .other-message,body.bcolor-rcolor17-gbottom .chat-style,body.bcolor-rcolor17-gbottom .box-shadow{background-image:linear-gradient(to bottom,#e2e8f0,#cbd5e1) !important;color:#334155 !important;}
body.bcolor-rcolor18-gbottom .other-message,body.bcolor-rcolor18-gbottom .chat-style,body.bcolor-rcolor18-gbottom .box-shadow{background-image:linear-gradient(to bottom,#a5f3fc,#67e8f9) !important;color:#155e75 !important;}
body.bcolor-rcolor19-gbottom .other-message,body.bcolor-rcolor19-gbottom .chat-style,body.bcolor-rcolor19-gbottom .box-shadow{background-image:linear-gradient(to bottom,#d9f99d,#bef264) !important;color:#365314 !important;}
body.bcolor-rcolor20-gbottom .other-message,body.bcolor-rcolor20-gbottom .chat-style,body.bcolor-rcolor20-gbottom .box-shadow{background-image:linear-gradient(to bottom,#fdba74,#fb923c) !important;color:#7c2d12 !important;}
body.bcolor-rcolor21-gbottom .other-message,body.bcolor-rcolor21-gbottom .chat-style,body.bcolor-rcolor21-gbottom .box-shadow{background-image:linear-gradient(to bottom,#fda4af,#fb7185) !important;color:#881337 !important;}
/* top */
body.bcolor-rcolor1-gtop .other-message,body.bcolor-rcolor1-gtop .chat-style,body.bcolor-rcolor1-gtop .box-shadow{background-image:linear-gradient(to top,#dcfce7,#bbf7d0) !important;color:#14532d !important;}
body.bcolor-rcolor2-gtop .other-message,body.bcolor-rcolor2-gtop .chat-style,body.bcolor-rcolor2-gtop .box-shadow{background-image:linear-gradient(to top,#fed7aa,#fdba74) !important;color:#7c2d12 !important;}
body.bcolor-rcolor3-gtop .other-message,body.bcolor-rcolor3-gtop .chat-style,body.bcolor-rcolor3-gtop .box-shadow{background-image:linear-gradient(to top,#fecaca,#fca5a5) !important;color:#7f1d1d !important;}
body.bcolor-rcolor4-gtop .other-message,body.bcolor-rcolor4-gtop .chat-style,body.bcolor-rcolor4-gtop .box-shadow{background-image:linear-gradient(to top,#c7d2fe,#a5b4fc) !important;color:#3730a3 !important;}
body.bcolor-rcolor5-gtop .other-message,body.bcolor-rcolor5-gtop .chat-style,body.bcolor-rcolor5-gtop .box-shadow{background-image:linear-gradient(to top,#cbd5e1,#94a3b8) !important;color:#1e293b !important;}
body.bcolor-rcolor6-gtop .other-message,body.bcolor-rcolor6-gtop .chat-style,body.bcolor-rcolor6-gtop .box-shadow{background-image:linear-gradient(to top,#bfdbfe,#93c5fd) !important;color:#1e3a8a !important;}
body.bcolor-rcolor7-gtop .other-message,body.bcolor-rcolor7-gtop .chat-style,body.bcolor-rcolor7-gtop .box-shadow{background-image:linear-gradient(to top,#a7f3d0,#6ee7b7) !important;color:#065f46 !important;}
body.bcolor-rcolor8-gtop .other-message,body.bcolor-rcolor8-gtop .chat-style,body.bcolor-rcolor8-gtop .box-shadow{background-image:linear-gradient(to top,#fef08a,#fde047) !important;color:#713f12 !important;}
body.bcolor-rcolor9-gtop .other-message,body.bcolor-rcolor9-gtop .chat-style,body.bcolor-rcolor9-gtop .box-shadow{background-image:linear-gradient(to top,#fbcfe8,#f9a8d4) !important;color:#831843 !important;}
body.bcolor-rcolor10-gtop .other-message,body.bcolor-rcolor10-gtop .chat-style,body.bcolor-rcolor10-gtop .box-shadow{background-image:linear-gradient(to top,#e9d5ff,#d8b4fe) !important;color:#581c87 !important;}
body.bcolor-rcolor11-gtop .other-message,body.bcolor-rcolor11-gtop .chat-style,body.bcolor-rcolor11-gtop .box-shadow{background-image:linear-gradient(to top,#f1f5f9,#e2e8f0) !important;color:#0f172a !important;}
body.bcolor-rcolor12-gtop .other-message,body.bcolor-rcolor12-gtop .chat-style,body.bcolor-rcolor12-gtop .box-shadow{background-image:linear-gradient(to top,#bae6fd,#7dd3fc) !important;color:#075985 !important;}
body.bcolor-rcolor13-gtop .other-message,body.bcolor-rcolor13-gtop .chat-style,body.bcolor-rcolor13-gtop .box-shadow{background-image:linear-gradient(to top,#99f6e4,#5eead4) !important;color:#134e4a !important;}
body.bcolor-rcolor14-gtop .other-message,body.bcolor-rcolor14-gtop .chat-style,body.bcolor-rcolor14-gtop .box-shadow{background-image:linear-gradient(to top,#fed7aa,#fdba74) !important;color:#9a3412 !important;}
body.bcolor-rcolor15-gtop .other-message,body.bcolor-rcolor15-gtop .chat-style,body.bcolor-rcolor15-gtop .box-shadow{background-image:linear-gradient(to top,#f9a8d4,#f472b6) !important;color:#831843 !important;}
body.bcolor-rcolor16-gtop .other-message,body.bcolor-rcolor16-gtop .chat-style,body.bcolor-rcolor16-gtop .box-shadow{background-image:linear-gradient(to top,#ddd6fe,#c4b5fd) !important;color:#4c1d95 !important;}
body.bcolor-rcolor17-gtop .other-message,body.bcolor-rcolor17-gtop .chat-style,body.bcolor-rcolor17-gtop .box-shadow{background-image:linear-gradient(to top,#e2e8f0,#cbd5e1) !important;color:#334155 !important;}
body.bcolor-rcolor18-gtop .other-message,body.bcolor-rcolor18-gtop .chat-style,body.bcolor-rcolor18-gtop .box-shadow{background-image:linear-gradient(to top,#a5f3fc,#67e8f9) !important;color:#155e75 !important;}
body.bcolor-rcolor19-gtop .other-message,body.bcolor-rcolor19-gtop .chat-style,body.bcolor-rcolor19-gtop .box-shadow{background-image:linear-gradient(to top,#d9f99d,#bef264) !important;color:#365314 !important;}
body.bcolor-rcolor20-gtop .other-message,body.bcolor-rcolor20-gtop .chat-style,body.bcolor-rcolor20-gtop .box-shadow{background-image:linear-gradient(to top,#fdba74,#fb923c) !important;color:#7c2d12 !important;}
body.bcolor-rcolor21-gtop .other-message,body.bcolor-rcolor21-gtop .chat-style,body.bcolor-rcolor21-gtop .box-shadow{background-image:linear-gradient(to top,#fda4af,#fb7185) !important;color:#881337 !important;}
/* diagonally */
body.bcolor-rcolor1-gdiagonally .other-message,body.bcolor-rcolor1-gdiagonally .chat-style,body.bcolor-rcolor1-gdiagonally .box-shadow{background-image:linear-gradient(to bottom right,#dcfce7,#bbf7d0) !important;color:#14532d !important;}
body.bcolor-rcolor2-gdiagonally .other-message,body.bcolor-rcolor2-gdiagonally .chat-style,body.bcolor-rcolor2-gdiagonally .box-shadow{background-image:linear-gradient(to bottom right,#fed7aa,#fdba74) !important;color:#7c2d12 !important;}
body.bcolor-rcolor3-gdiagonally .other-message,body.bcolor-rcolor3-gdiagonally .chat-style,body.bcolor-rcolor3-gdiagonally .box-shadow{background-image:linear-gradient(to bottom right,#fecaca,#fca5a5) !important;color:#7f1d1d !important;}
body.bcolor-rcolor4-gdiagonally .other-message,body.bcolor-rcolor4-gdiagonally .chat-style,body.bcolor-rcolor4-gdiagonally .box-shadow{background-image:linear-gradient(to bottom right,#c7d2fe,#a5b4fc) !important;color:#3730a3 !important;}
body.bcolor-rcolor5-gdiagonally .other-message,body.bcolor-rcolor5-gdiagonally .chat-style,body.bcolor-rcolor5-gdiagonally .box-shadow{background-image:linear-gradient(to bottom right,#cbd5e1,#94a3b8) !important;color:#1e293b !important;}
body.bcolor-rcolor6-gdiagonally .other-message,body.bcolor-rcolor6-gdiagonally .chat-style,body.bcolor-rcolor6-gdiagonally .box-shadow{background-image:linear-gradient(to bottom right,#bfdbfe,#93c5fd) !important;color:#1e3a8a !important;}
body.bcolor-rcolor7-gdiagonally .other-message,body.bcolor-rcolor7-gdiagonally .chat-style,body.bcolor-rcolor7-gdiagonally .box-shadow{background-image:linear-gradient(to bottom right,#a7f3d0,#6ee7b7) !important;color:#065f46 !important;}
body.bcolor-rcolor8-gdiagonally .other-message,body.bcolor-rcolor8-gdiagonally .chat-style,body.bcolor-rcolor8-gdiagonally .box-shadow{background-image:linear-gradient(to bottom right,#fef08a,#fde047) !important;color:#713f12 !important;}
body.bcolor-rcolor9-gdiagonally .other-message,body.bcolor-rcolor9-gdiagonally .chat-style,body.bcolor-rcolor9-gdiagonally .box-shadow{background-image:linear-gradient(to bottom right,#fbcfe8,#f9a8d4) !important;color:#831843 !important;}
body.bcolor-rcolor10-gdiagonally .other-message,body.bcolor-rcolor10-gdiagonally .chat-style,body.bcolor-rcolor10-gdiagonally .box-shadow{background-image:linear-gradient(to bottom right,#e9d5ff,#d8b4fe) !important;color:#581c87 !important;}
body.bcolor-rcolor11-gdiagonally .other-message,body.bcolor-rcolor11-gdiagonally .chat-style,body.bcolor-rcolor11-gdiagonally .box-shadow{background-image:linear-gradient(to bottom right,#f1f5f9,#e2e8f0) !important;color:#0f172a !important;}
body.bcolor-rcolor12-gdiagonally .other-message,body.bcolor-rcolor12-gdiagonally .chat-style,body.bcolor-rcolor12-gdiagonally .box-shadow{background-image:linear-gradient(to bottom right,#bae6fd,#7dd3fc) !important;color:#075985 !important;}
body.bcolor-rcolor13-gdiagonally .other-message,body.bcolor-rcolor13-gdiagonally .chat-style,body.bcolor-rcolor13-gdiagonally .box-shadow{background-image:linear-gradient(to bottom right,#99f6e4,#5eead4) !important;color:#134e4a !important;}
body.bcolor-rcolor14-gdiagonally .other-message,body.bcolor-rcolor14-gdiagonally .chat-style,body.bcolor-rcolor14-gdiagonally .box-shadow{background-image:linear-gradient(to bottom right,#fed7aa,#fdba74) !important;color:#9a3412 !important;}
body.bcolor-rcolor15-gdiagonally .other-message,body.bcolor-rcolor15-gdiagonally .chat-style,body.bcolor-rcolor15-gdiagonally .box-shadow{background-image:linear-gradient(to bottom right,#f9a8d4,#f472b6) !important;color:#831843 !important;}
body.bcolor-rcolor16-gdiagonally .other-message,body.bcolor-rcolor16-gdiagonally .chat-style,body.bcolor-rcolor16-gdiagonally .box-shadow{background-image:linear-gradient(to bottom right,#ddd6fe,#c4b5fd) !important;color:#4c1d95 !important;}
body.bcolor-rcolor17-gdiagonally .other-message,body.bcolor-rcolor17-gdiagonally .chat-style,body.bcolor-rcolor17-gdiagonally .box-shadow{background-image:linear-gradient(to bottom right,#e2e8f0,#cbd5e1) !important;color:#334155 !important;}
body.bcolor-rcolor18-gdiagonally .other-message,body.bcolor-rcolor18-gdiagonally .chat-style,body.bcolor-rcolor18-gdiagonally .box-shadow{background-image:linear-gradient(to bottom right,#a5f3fc,#67e8f9) !important;color:#155e75 !important;}
body.bcolor-rcolor19-gdiagonally .other-message,body.bcolor-rcolor19-gdiagonally .chat-style,body.bcolor-rcolor19-gdiagonally .box-shadow{background-image:linear-gradient(to bottom right,#d9f99d,#bef264) !important;color:#365314 !important;}
body.bcolor-rcolor20-gdiagonally .other-message,body.bcolor-rcolor20-gdiagonally .chat-style,body.bcolor-rcolor20-gdiagonally .box-shadow{background-image:linear-gradient(to bottom right,#fdba74,#fb923c) !important;color:#7c2d12 !important;}
body.bcolor-rcolor21-gdiagonally .other-message,body.bcolor-rcolor21-gdiagonally .chat-style,body.bcolor-rcolor21-gdiagonally .box-shadow{background-image:linear-gradient(to bottom right,#fda4af,#fb7185) !important;color:#881337 !important;}
/* full — Facebook-style contrast: chosen color at top, complementary hue at bottom */
body.bcolor-rcolor1-gfull .other-message,body.bcolor-rcolor1-gfull .chat-style,body.bcolor-rcolor1-gfull .box-shadow{background-image:linear-gradient(#dcfce7 30%,#fef08a) !important;background-attachment:fixed;color:#14532d !important;}
body.bcolor-rcolor2-gfull .other-message,body.bcolor-rcolor2-gfull .chat-style,body.bcolor-rcolor2-gfull .box-shadow{background-image:linear-gradient(#fed7aa 30%,#a7f3d0) !important;background-attachment:fixed;color:#7c2d12 !important;}
body.bcolor-rcolor3-gfull .other-message,body.bcolor-rcolor3-gfull .chat-style,body.bcolor-rcolor3-gfull .box-shadow{background-image:linear-gradient(#fecaca 30%,#bae6fd) !important;background-attachment:fixed;color:#7f1d1d !important;}
body.bcolor-rcolor4-gfull .other-message,body.bcolor-rcolor4-gfull .chat-style,body.bcolor-rcolor4-gfull .box-shadow{background-image:linear-gradient(#c7d2fe 30%,#fed7aa) !important;background-attachment:fixed;color:#3730a3 !important;}
body.bcolor-rcolor5-gfull .other-message,body.bcolor-rcolor5-gfull .chat-style,body.bcolor-rcolor5-gfull .box-shadow{background-image:linear-gradient(#cbd5e1 30%,#fbcfe8) !important;background-attachment:fixed;color:#1e293b !important;}
body.bcolor-rcolor6-gfull .other-message,body.bcolor-rcolor6-gfull .chat-style,body.bcolor-rcolor6-gfull .box-shadow{background-image:linear-gradient(#bfdbfe 30%,#fed7aa) !important;background-attachment:fixed;color:#1e3a8a !important;}
body.bcolor-rcolor7-gfull .other-message,body.bcolor-rcolor7-gfull .chat-style,body.bcolor-rcolor7-gfull .box-shadow{background-image:linear-gradient(#a7f3d0 30%,#fef08a) !important;background-attachment:fixed;color:#065f46 !important;}
body.bcolor-rcolor8-gfull .other-message,body.bcolor-rcolor8-gfull .chat-style,body.bcolor-rcolor8-gfull .box-shadow{background-image:linear-gradient(#fef08a 30%,#c7d2fe) !important;background-attachment:fixed;color:#713f12 !important;}
body.bcolor-rcolor9-gfull .other-message,body.bcolor-rcolor9-gfull .chat-style,body.bcolor-rcolor9-gfull .box-shadow{background-image:linear-gradient(#fbcfe8 30%,#a7f3d0) !important;background-attachment:fixed;color:#831843 !important;}
body.bcolor-rcolor10-gfull .other-message,body.bcolor-rcolor10-gfull .chat-style,body.bcolor-rcolor10-gfull .box-shadow{background-image:linear-gradient(#e9d5ff 30%,#fef08a) !important;background-attachment:fixed;color:#581c87 !important;}
body.bcolor-rcolor11-gfull .other-message,body.bcolor-rcolor11-gfull .chat-style,body.bcolor-rcolor11-gfull .box-shadow{background-image:linear-gradient(#f1f5f9 30%,#fbcfe8) !important;background-attachment:fixed;color:#0f172a !important;}
body.bcolor-rcolor12-gfull .other-message,body.bcolor-rcolor12-gfull .chat-style,body.bcolor-rcolor12-gfull .box-shadow{background-image:linear-gradient(#bae6fd 30%,#fed7aa) !important;background-attachment:fixed;color:#075985 !important;}
body.bcolor-rcolor13-gfull .other-message,body.bcolor-rcolor13-gfull .chat-style,body.bcolor-rcolor13-gfull .box-shadow{background-image:linear-gradient(#99f6e4 30%,#fbcfe8) !important;background-attachment:fixed;color:#134e4a !important;}
body.bcolor-rcolor14-gfull .other-message,body.bcolor-rcolor14-gfull .chat-style,body.bcolor-rcolor14-gfull .box-shadow{background-image:linear-gradient(#fed7aa 30%,#a5f3fc) !important;background-attachment:fixed;color:#9a3412 !important;}
body.bcolor-rcolor15-gfull .other-message,body.bcolor-rcolor15-gfull .chat-style,body.bcolor-rcolor15-gfull .box-shadow{background-image:linear-gradient(#f9a8d4 30%,#a7f3d0) !important;background-attachment:fixed;color:#831843 !important;}
body.bcolor-rcolor16-gfull .other-message,body.bcolor-rcolor16-gfull .chat-style,body.bcolor-rcolor16-gfull .box-shadow{background-image:linear-gradient(#ddd6fe 30%,#fef08a) !important;background-attachment:fixed;color:#4c1d95 !important;}
body.bcolor-rcolor17-gfull .other-message,body.bcolor-rcolor17-gfull .chat-style,body.bcolor-rcolor17-gfull .box-shadow{background-image:linear-gradient(#e2e8f0 30%,#fbcfe8) !important;background-attachment:fixed;color:#334155 !important;}
body.bcolor-rcolor18-gfull .other-message,body.bcolor-rcolor18-gfull .chat-style,body.bcolor-rcolor18-gfull .box-shadow{background-image:linear-gradient(#a5f3fc 30%,#fed7aa) !important;background-attachment:fixed;color:#155e75 !important;}
body.bcolor-rcolor19-gfull .other-message,body.bcolor-rcolor19-gfull .chat-style,body.bcolor-rcolor19-gfull .box-shadow{background-image:linear-gradient(#d9f99d 30%,#fbcfe8) !important;background-attachment:fixed;color:#365314 !important;}
body.bcolor-rcolor20-gfull .other-message,body.bcolor-rcolor20-gfull .chat-style,body.bcolor-rcolor20-gfull .box-shadow{background-image:linear-gradient(#fdba74 30%,#a7f3d0) !important;background-attachment:fixed;color:#7c2d12 !important;}
body.bcolor-rcolor21-gfull .other-message,body.bcolor-rcolor21-gfull .chat-style,body.bcolor-rcolor21-gfull .box-shadow{background-image:linear-gradient(#fda4af 30%,#a5f3fc) !important;background-attachment:fixed;color:#881337 !important;}

/* ---- Outgoing (scolorN) gradients — bold-to-bolder, theme-agnostic ---- */
/* right */
body.bcolor-scolor1-gright .my-message{background-image:linear-gradient(to right,#7c3aed,#6d28d9) !important;color:#ffffff !important;}
body.bcolor-scolor2-gright .my-message{background-image:linear-gradient(to right,#f97316,#ea580c) !important;color:#ffffff !important;}
body.bcolor-scolor3-gright .my-message{background-image:linear-gradient(to right,#ef4444,#dc2626) !important;color:#ffffff !important;}
body.bcolor-scolor4-gright .my-message{background-image:linear-gradient(to right,#4f46e5,#4338ca) !important;color:#ffffff !important;}
body.bcolor-scolor5-gright .my-message{background-image:linear-gradient(to right,#334155,#1e293b) !important;color:#ffffff !important;}
body.bcolor-scolor6-gright .my-message{background-image:linear-gradient(to right,#3b82f6,#2563eb) !important;color:#ffffff !important;}
body.bcolor-scolor7-gright .my-message{background-image:linear-gradient(to right,#10b981,#059669) !important;color:#ffffff !important;}
body.bcolor-scolor8-gright .my-message{background-image:linear-gradient(to right,#fb7185,#f43f5e) !important;color:#ffffff !important;}
body.bcolor-scolor9-gright .my-message{background-image:linear-gradient(to right,#f43f5e,#e11d48) !important;color:#ffffff !important;}
body.bcolor-scolor10-gright .my-message{background-image:linear-gradient(to right,#9333ea,#7e22ce) !important;color:#ffffff !important;}
body.bcolor-scolor11-gright .my-message{background-image:linear-gradient(to right,#1e293b,#0f172a) !important;color:#ffffff !important;}
body.bcolor-scolor12-gright .my-message{background-image:linear-gradient(to right,#0ea5e9,#0284c7) !important;color:#ffffff !important;}
body.bcolor-scolor13-gright .my-message{background-image:linear-gradient(to right,#14b8a6,#0d9488) !important;color:#ffffff !important;}
body.bcolor-scolor14-gright .my-message{background-image:linear-gradient(to right,#b45309,#92400e) !important;color:#ffffff !important;}
body.bcolor-scolor15-gright .my-message{background-image:linear-gradient(to right,#ec4899,#db2777) !important;color:#ffffff !important;}
body.bcolor-scolor16-gright .my-message{background-image:linear-gradient(to right,#15803d,#14532d) !important;color:#ffffff !important;}
body.bcolor-scolor17-gright .my-message{background-image:linear-gradient(to right,#475569,#334155) !important;color:#ffffff !important;}
body.bcolor-scolor18-gright .my-message{background-image:linear-gradient(to right,#06b6d4,#0891b2) !important;color:#ffffff !important;}
body.bcolor-scolor19-gright .my-message{background-image:linear-gradient(to right,#84cc16,#65a30d) !important;color:#000000 !important;}
body.bcolor-scolor20-gright .my-message{background-image:linear-gradient(to right,#d946ef,#c026d3) !important;color:#ffffff !important;}
body.bcolor-scolor21-gright .my-message{background-image:linear-gradient(to right,#e11d48,#be123c) !important;color:#ffffff !important;}
/* left */
body.bcolor-scolor1-gleft .my-message{background-image:linear-gradient(to left,#7c3aed,#6d28d9) !important;color:#ffffff !important;}
body.bcolor-scolor2-gleft .my-message{background-image:linear-gradient(to left,#f97316,#ea580c) !important;color:#ffffff !important;}
body.bcolor-scolor3-gleft .my-message{background-image:linear-gradient(to left,#ef4444,#dc2626) !important;color:#ffffff !important;}
body.bcolor-scolor4-gleft .my-message{background-image:linear-gradient(to left,#4f46e5,#4338ca) !important;color:#ffffff !important;}
body.bcolor-scolor5-gleft .my-message{background-image:linear-gradient(to left,#334155,#1e293b) !important;color:#ffffff !important;}
body.bcolor-scolor6-gleft .my-message{background-image:linear-gradient(to left,#3b82f6,#2563eb) !important;color:#ffffff !important;}
body.bcolor-scolor7-gleft .my-message{background-image:linear-gradient(to left,#10b981,#059669) !important;color:#ffffff !important;}
body.bcolor-scolor8-gleft .my-message{background-image:linear-gradient(to left,#fb7185,#f43f5e) !important;color:#ffffff !important;}
body.bcolor-scolor9-gleft .my-message{background-image:linear-gradient(to left,#f43f5e,#e11d48) !important;color:#ffffff !important;}
body.bcolor-scolor10-gleft .my-message{background-image:linear-gradient(to left,#9333ea,#7e22ce) !important;color:#ffffff !important;}
body.bcolor-scolor11-gleft .my-message{background-image:linear-gradient(to left,#1e293b,#0f172a) !important;color:#ffffff !important;}
body.bcolor-scolor12-gleft .my-message{background-image:linear-gradient(to left,#0ea5e9,#0284c7) !important;color:#ffffff !important;}
body.bcolor-scolor13-gleft .my-message{background-image:linear-gradient(to left,#14b8a6,#0d9488) !important;color:#ffffff !important;}
body.bcolor-scolor14-gleft .my-message{background-image:linear-gradient(to left,#b45309,#92400e) !important;color:#ffffff !important;}
body.bcolor-scolor15-gleft .my-message{background-image:linear-gradient(to left,#ec4899,#db2777) !important;color:#ffffff !important;}
body.bcolor-scolor16-gleft .my-message{background-image:linear-gradient(to left,#15803d,#14532d) !important;color:#ffffff !important;}
body.bcolor-scolor17-gleft .my-message{background-image:linear-gradient(to left,#475569,#334155) !important;color:#ffffff !important;}
body.bcolor-scolor18-gleft .my-message{background-image:linear-gradient(to left,#06b6d4,#0891b2) !important;color:#ffffff !important;}
body.bcolor-scolor19-gleft .my-message{background-image:linear-gradient(to left,#84cc16,#65a30d) !important;color:#000000 !important;}
body.bcolor-scolor20-gleft .my-message{background-image:linear-gradient(to left,#d946ef,#c026d3) !important;color:#ffffff !important;}
body.bcolor-scolor21-gleft .my-message{background-image:linear-gradient(to left,#e11d48,#be123c) !important;color:#ffffff !important;}
/* bottom */
body.bcolor-scolor1-gbottom .my-message{background-image:linear-gradient(to bottom,#7c3aed,#6d28d9) !important;color:#ffffff !important;}
body.bcolor-scolor2-gbottom .my-message{background-image:linear-gradient(to bottom,#f97316,#ea580c) !important;color:#ffffff !important;}
body.bcolor-scolor3-gbottom .my-message{background-image:linear-gradient(to bottom,#ef4444,#dc2626) !important;color:#ffffff !important;}
body.bcolor-scolor4-gbottom .my-message{background-image:linear-gradient(to bottom,#4f46e5,#4338ca) !important;color:#ffffff !important;}
body.bcolor-scolor5-gbottom .my-message{background-image:linear-gradient(to bottom,#334155,#1e293b) !important;color:#ffffff !important;}
body.bcolor-scolor6-gbottom .my-message{background-image:linear-gradient(to bottom,#3b82f6,#2563eb) !important;color:#ffffff !important;}
body.bcolor-scolor7-gbottom .my-message{background-image:linear-gradient(to bottom,#10b981,#059669) !important;color:#ffffff !important;}
body.bcolor-scolor8-gbottom .my-message{background-image:linear-gradient(to bottom,#fb7185,#f43f5e) !important;color:#ffffff !important;}
body.bcolor-scolor9-gbottom .my-message{background-image:linear-gradient(to bottom,#f43f5e,#e11d48) !important;color:#ffffff !important;}
body.bcolor-scolor10-gbottom .my-message{background-image:linear-gradient(to bottom,#9333ea,#7e22ce) !important;color:#ffffff !important;}
body.bcolor-scolor11-gbottom .my-message{background-image:linear-gradient(to bottom,#1e293b,#0f172a) !important;color:#ffffff !important;}
body.bcolor-scolor12-gbottom .my-message{background-image:linear-gradient(to bottom,#0ea5e9,#0284c7) !important;color:#ffffff !important;}
body.bcolor-scolor13-gbottom .my-message{background-image:linear-gradient(to bottom,#14b8a6,#0d9488) !important;color:#ffffff !important;}
body.bcolor-scolor14-gbottom .my-message{background-image:linear-gradient(to bottom,#b45309,#92400e) !important;color:#ffffff !important;}
body.bcolor-scolor15-gbottom .my-message{background-image:linear-gradient(to bottom,#ec4899,#db2777) !important;color:#ffffff !important;}
body.bcolor-scolor16-gbottom .my-message{background-image:linear-gradient(to bottom,#15803d,#14532d) !important;color:#ffffff !important;}
body.bcolor-scolor17-gbottom .my-message{background-image:linear-gradient(to bottom,#475569,#334155) !important;color:#ffffff !important;}
body.bcolor-scolor18-gbottom .my-message{background-image:linear-gradient(to bottom,#06b6d4,#0891b2) !important;color:#ffffff !important;}
body.bcolor-scolor19-gbottom .my-message{background-image:linear-gradient(to bottom,#84cc16,#65a30d) !important;color:#000000 !important;}
body.bcolor-scolor20-gbottom .my-message{background-image:linear-gradient(to bottom,#d946ef,#c026d3) !important;color:#ffffff !important;}
body.bcolor-scolor21-gbottom .my-message{background-image:linear-gradient(to bottom,#e11d48,#be123c) !important;color:#ffffff !important;}
/* top */
body.bcolor-scolor1-gtop .my-message{background-image:linear-gradient(to top,#7c3aed,#6d28d9) !important;color:#ffffff !important;}
body.bcolor-scolor2-gtop .my-message{background-image:linear-gradient(to top,#f97316,#ea580c) !important;color:#ffffff !important;}
body.bcolor-scolor3-gtop .my-message{background-image:linear-gradient(to top,#ef4444,#dc2626) !important;color:#ffffff !important;}
body.bcolor-scolor4-gtop .my-message{background-image:linear-gradient(to top,#4f46e5,#4338ca) !important;color:#ffffff !important;}
body.bcolor-scolor5-gtop .my-message{background-image:linear-gradient(to top,#334155,#1e293b) !important;color:#ffffff !important;}
body.bcolor-scolor6-gtop .my-message{background-image:linear-gradient(to top,#3b82f6,#2563eb) !important;color:#ffffff !important;}
body.bcolor-scolor7-gtop .my-message{background-image:linear-gradient(to top,#10b981,#059669) !important;color:#ffffff !important;}
body.bcolor-scolor8-gtop .my-message{background-image:linear-gradient(to top,#fb7185,#f43f5e) !important;color:#ffffff !important;}
body.bcolor-scolor9-gtop .my-message{background-image:linear-gradient(to top,#f43f5e,#e11d48) !important;color:#ffffff !important;}
body.bcolor-scolor10-gtop .my-message{background-image:linear-gradient(to top,#9333ea,#7e22ce) !important;color:#ffffff !important;}
body.bcolor-scolor11-gtop .my-message{background-image:linear-gradient(to top,#1e293b,#0f172a) !important;color:#ffffff !important;}
body.bcolor-scolor12-gtop .my-message{background-image:linear-gradient(to top,#0ea5e9,#0284c7) !important;color:#ffffff !important;}
body.bcolor-scolor13-gtop .my-message{background-image:linear-gradient(to top,#14b8a6,#0d9488) !important;color:#ffffff !important;}
body.bcolor-scolor14-gtop .my-message{background-image:linear-gradient(to top,#b45309,#92400e) !important;color:#ffffff !important;}
body.bcolor-scolor15-gtop .my-message{background-image:linear-gradient(to top,#ec4899,#db2777) !important;color:#ffffff !important;}
body.bcolor-scolor16-gtop .my-message{background-image:linear-gradient(to top,#15803d,#14532d) !important;color:#ffffff !important;}
body.bcolor-scolor17-gtop .my-message{background-image:linear-gradient(to top,#475569,#334155) !important;color:#ffffff !important;}
body.bcolor-scolor18-gtop .my-message{background-image:linear-gradient(to top,#06b6d4,#0891b2) !important;color:#ffffff !important;}
body.bcolor-scolor19-gtop .my-message{background-image:linear-gradient(to top,#84cc16,#65a30d) !important;color:#000000 !important;}
body.bcolor-scolor20-gtop .my-message{background-image:linear-gradient(to top,#d946ef,#c026d3) !important;color:#ffffff !important;}
body.bcolor-scolor21-gtop .my-message{background-image:linear-gradient(to top,#e11d48,#be123c) !important;color:#ffffff !important;}
/* diagonally */
body.bcolor-scolor1-gdiagonally .my-message{background-image:linear-gradient(to bottom right,#7c3aed,#6d28d9) !important;color:#ffffff !important;}
body.bcolor-scolor2-gdiagonally .my-message{background-image:linear-gradient(to bottom right,#f97316,#ea580c) !important;color:#ffffff !important;}
body.bcolor-scolor3-gdiagonally .my-message{background-image:linear-gradient(to bottom right,#ef4444,#dc2626) !important;color:#ffffff !important;}
body.bcolor-scolor4-gdiagonally .my-message{background-image:linear-gradient(to bottom right,#4f46e5,#4338ca) !important;color:#ffffff !important;}
body.bcolor-scolor5-gdiagonally .my-message{background-image:linear-gradient(to bottom right,#334155,#1e293b) !important;color:#ffffff !important;}
body.bcolor-scolor6-gdiagonally .my-message{background-image:linear-gradient(to bottom right,#3b82f6,#2563eb) !important;color:#ffffff !important;}
body.bcolor-scolor7-gdiagonally .my-message{background-image:linear-gradient(to bottom right,#10b981,#059669) !important;color:#ffffff !important;}
body.bcolor-scolor8-gdiagonally .my-message{background-image:linear-gradient(to bottom right,#fb7185,#f43f5e) !important;color:#ffffff !important;}
body.bcolor-scolor9-gdiagonally .my-message{background-image:linear-gradient(to bottom right,#f43f5e,#e11d48) !important;color:#ffffff !important;}
body.bcolor-scolor10-gdiagonally .my-message{background-image:linear-gradient(to bottom right,#9333ea,#7e22ce) !important;color:#ffffff !important;}
body.bcolor-scolor11-gdiagonally .my-message{background-image:linear-gradient(to bottom right,#1e293b,#0f172a) !important;color:#ffffff !important;}
body.bcolor-scolor12-gdiagonally .my-message{background-image:linear-gradient(to bottom right,#0ea5e9,#0284c7) !important;color:#ffffff !important;}
body.bcolor-scolor13-gdiagonally .my-message{background-image:linear-gradient(to bottom right,#14b8a6,#0d9488) !important;color:#ffffff !important;}
body.bcolor-scolor14-gdiagonally .my-message{background-image:linear-gradient(to bottom right,#b45309,#92400e) !important;color:#ffffff !important;}
body.bcolor-scolor15-gdiagonally .my-message{background-image:linear-gradient(to bottom right,#ec4899,#db2777) !important;color:#ffffff !important;}
body.bcolor-scolor16-gdiagonally .my-message{background-image:linear-gradient(to bottom right,#15803d,#14532d) !important;color:#ffffff !important;}
body.bcolor-scolor17-gdiagonally .my-message{background-image:linear-gradient(to bottom right,#475569,#334155) !important;color:#ffffff !important;}
body.bcolor-scolor18-gdiagonally .my-message{background-image:linear-gradient(to bottom right,#06b6d4,#0891b2) !important;color:#ffffff !important;}
body.bcolor-scolor19-gdiagonally .my-message{background-image:linear-gradient(to bottom right,#84cc16,#65a30d) !important;color:#000000 !important;}
body.bcolor-scolor20-gdiagonally .my-message{background-image:linear-gradient(to bottom right,#d946ef,#c026d3) !important;color:#ffffff !important;}
body.bcolor-scolor21-gdiagonally .my-message{background-image:linear-gradient(to bottom right,#e11d48,#be123c) !important;color:#ffffff !important;}
/* full — Facebook-style contrast: chosen color at top, complementary hue at bottom.
   background-attachment needs !important here: the body carries both -gbottom (legacy fallback
   class added in ChatMaster) and -gfull, and the read-tick wash rule in HtmlHelper
   (.bcolor-scolorN-gbottom .my-message.message) uses the background shorthand, which resets
   attachment to scroll on scolor 1/4/10/17 and killed the viewport-wide gradient. */
body.bcolor-scolor1-gfull .my-message{background-image:linear-gradient(#7c3aed 30%,#f97316) !important;background-attachment:fixed !important;color:#ffffff !important;}
body.bcolor-scolor2-gfull .my-message{background-image:linear-gradient(#f97316 30%,#7c3aed) !important;background-attachment:fixed !important;color:#ffffff !important;}
body.bcolor-scolor3-gfull .my-message{background-image:linear-gradient(#ef4444 30%,#10b981) !important;background-attachment:fixed !important;color:#ffffff !important;}
body.bcolor-scolor4-gfull .my-message{background-image:linear-gradient(#4f46e5 30%,#f59e0b) !important;background-attachment:fixed !important;color:#ffffff !important;}
body.bcolor-scolor5-gfull .my-message{background-image:linear-gradient(#334155 30%,#eab308) !important;background-attachment:fixed !important;color:#ffffff !important;}
body.bcolor-scolor6-gfull .my-message{background-image:linear-gradient(#3b82f6 30%,#f97316) !important;background-attachment:fixed !important;color:#ffffff !important;}
body.bcolor-scolor7-gfull .my-message{background-image:linear-gradient(#10b981 30%,#ef4444) !important;background-attachment:fixed !important;color:#ffffff !important;}
body.bcolor-scolor8-gfull .my-message{background-image:linear-gradient(#fb7185 30%,#10b981) !important;background-attachment:fixed !important;color:#ffffff !important;}
body.bcolor-scolor9-gfull .my-message{background-image:linear-gradient(#f43f5e 30%,#14b8a6) !important;background-attachment:fixed !important;color:#ffffff !important;}
body.bcolor-scolor10-gfull .my-message{background-image:linear-gradient(#9333ea 30%,#10b981) !important;background-attachment:fixed !important;color:#ffffff !important;}
body.bcolor-scolor11-gfull .my-message{background-image:linear-gradient(#1e293b 30%,#f59e0b) !important;background-attachment:fixed !important;color:#ffffff !important;}
body.bcolor-scolor12-gfull .my-message{background-image:linear-gradient(#0ea5e9 30%,#f97316) !important;background-attachment:fixed !important;color:#ffffff !important;}
body.bcolor-scolor13-gfull .my-message{background-image:linear-gradient(#14b8a6 30%,#f43f5e) !important;background-attachment:fixed !important;color:#ffffff !important;}
body.bcolor-scolor14-gfull .my-message{background-image:linear-gradient(#b45309 30%,#10b981) !important;background-attachment:fixed !important;color:#ffffff !important;}
body.bcolor-scolor15-gfull .my-message{background-image:linear-gradient(#ec4899 30%,#14b8a6) !important;background-attachment:fixed !important;color:#ffffff !important;}
body.bcolor-scolor16-gfull .my-message{background-image:linear-gradient(#15803d 30%,#f97316) !important;background-attachment:fixed !important;color:#ffffff !important;}
body.bcolor-scolor17-gfull .my-message{background-image:linear-gradient(#475569 30%,#eab308) !important;background-attachment:fixed !important;color:#ffffff !important;}
body.bcolor-scolor18-gfull .my-message{background-image:linear-gradient(#06b6d4 30%,#f97316) !important;background-attachment:fixed !important;color:#ffffff !important;}
body.bcolor-scolor19-gfull .my-message{background-image:linear-gradient(#84cc16 30%,#ef4444) !important;background-attachment:fixed !important;color:#000000 !important;}
body.bcolor-scolor20-gfull .my-message{background-image:linear-gradient(#d946ef 30%,#14b8a6) !important;background-attachment:fixed !important;color:#ffffff !important;}
body.bcolor-scolor21-gfull .my-message{background-image:linear-gradient(#e11d48 30%,#0ea5e9) !important;background-attachment:fixed !important;color:#ffffff !important;}

/* ============ Dark theme — incoming (rcolorN) overrides ============
   21 distinct medium-saturation tones — visible on dark chat bg, no duplicates.
   Each pairs a dark-but-not-black bg with a clearly-readable lighter fg.
   Outgoing (scolorN) stays untouched — bold colors work in both themes. */
body.dark-theme .bubble-colors .rcolor1,body.dark-theme.bcolor-rcolor1 .other-message,body.dark-theme.bcolor-rcolor1 .chat-style,body.dark-theme.bcolor-rcolor1 .box-shadow{background-color:#1f4a36 !important;color:#86efac !important;} /* deep mint */
body.dark-theme .bubble-colors .rcolor2,body.dark-theme.bcolor-rcolor2 .other-message,body.dark-theme.bcolor-rcolor2 .chat-style,body.dark-theme.bcolor-rcolor2 .box-shadow{background-color:#4a3522 !important;color:#fdba74 !important;} /* warm peach */
body.dark-theme .bubble-colors .rcolor3,body.dark-theme.bcolor-rcolor3 .other-message,body.dark-theme.bcolor-rcolor3 .chat-style,body.dark-theme.bcolor-rcolor3 .box-shadow{background-color:#4a2629 !important;color:#fca5a5 !important;} /* coral */
body.dark-theme .bubble-colors .rcolor4,body.dark-theme.bcolor-rcolor4 .other-message,body.dark-theme.bcolor-rcolor4 .chat-style,body.dark-theme.bcolor-rcolor4 .box-shadow{background-color:#312e6e !important;color:#a5b4fc !important;} /* periwinkle */
body.dark-theme .bubble-colors .rcolor5,body.dark-theme.bcolor-rcolor5 .other-message,body.dark-theme.bcolor-rcolor5 .chat-style,body.dark-theme.bcolor-rcolor5 .box-shadow{background-color:#3d5a18 !important;color:#d9f99d !important;} /* brighter lime-tinted dark */
body.dark-theme .bubble-colors .rcolor6,body.dark-theme.bcolor-rcolor6 .other-message,body.dark-theme.bcolor-rcolor6 .chat-style,body.dark-theme.bcolor-rcolor6 .box-shadow{background-color:#1e3a8a !important;color:#93c5fd !important;} /* deep blue */
body.dark-theme .bubble-colors .rcolor7,body.dark-theme.bcolor-rcolor7 .other-message,body.dark-theme.bcolor-rcolor7 .chat-style,body.dark-theme.bcolor-rcolor7 .box-shadow{background-color:#134e4a !important;color:#5eead4 !important;} /* deep teal */
body.dark-theme .bubble-colors .rcolor8,body.dark-theme.bcolor-rcolor8 .other-message,body.dark-theme.bcolor-rcolor8 .chat-style,body.dark-theme.bcolor-rcolor8 .box-shadow{background-color:#3f3415 !important;color:#fde047 !important;} /* mustard */
body.dark-theme .bubble-colors .rcolor9,body.dark-theme.bcolor-rcolor9 .other-message,body.dark-theme.bcolor-rcolor9 .chat-style,body.dark-theme.bcolor-rcolor9 .box-shadow{background-color:#4a2440 !important;color:#f9a8d4 !important;} /* mauve */
body.dark-theme .bubble-colors .rcolor10,body.dark-theme.bcolor-rcolor10 .other-message,body.dark-theme.bcolor-rcolor10 .chat-style,body.dark-theme.bcolor-rcolor10 .box-shadow{background-color:#3d2554 !important;color:#d8b4fe !important;} /* purple */
body.dark-theme .bubble-colors .rcolor11,body.dark-theme.bcolor-rcolor11 .other-message,body.dark-theme.bcolor-rcolor11 .chat-style,body.dark-theme.bcolor-rcolor11 .box-shadow{background-color:#2a3145 !important;color:#e2e8f0 !important;} /* steel */
body.dark-theme .bubble-colors .rcolor12,body.dark-theme.bcolor-rcolor12 .other-message,body.dark-theme.bcolor-rcolor12 .chat-style,body.dark-theme.bcolor-rcolor12 .box-shadow{background-color:#0c4a6e !important;color:#7dd3fc !important;} /* ocean */
body.dark-theme .bubble-colors .rcolor13,body.dark-theme.bcolor-rcolor13 .other-message,body.dark-theme.bcolor-rcolor13 .chat-style,body.dark-theme.bcolor-rcolor13 .box-shadow{background-color:#155e75 !important;color:#67e8f9 !important;} /* aqua */
body.dark-theme .bubble-colors .rcolor14,body.dark-theme.bcolor-rcolor14 .other-message,body.dark-theme.bcolor-rcolor14 .chat-style,body.dark-theme.bcolor-rcolor14 .box-shadow{background-color:#3f2a17 !important;color:#fbbf24 !important;} /* bronze */
body.dark-theme .bubble-colors .rcolor15,body.dark-theme.bcolor-rcolor15 .other-message,body.dark-theme.bcolor-rcolor15 .chat-style,body.dark-theme.bcolor-rcolor15 .box-shadow{background-color:#5a1d3d !important;color:#f472b6 !important;} /* magenta */
body.dark-theme .bubble-colors .rcolor16,body.dark-theme.bcolor-rcolor16 .other-message,body.dark-theme.bcolor-rcolor16 .chat-style,body.dark-theme.bcolor-rcolor16 .box-shadow{background-color:#5b21b6 !important;color:#c4b5fd !important;} /* violet */
body.dark-theme .bubble-colors .rcolor17,body.dark-theme.bcolor-rcolor17 .other-message,body.dark-theme.bcolor-rcolor17 .chat-style,body.dark-theme.bcolor-rcolor17 .box-shadow{background-color:#52525b !important;color:#e4e4e7 !important;} /* graphite */
body.dark-theme .bubble-colors .rcolor18,body.dark-theme.bcolor-rcolor18 .other-message,body.dark-theme.bcolor-rcolor18 .chat-style,body.dark-theme.bcolor-rcolor18 .box-shadow{background-color:#164e63 !important;color:#a5f3fc !important;} /* cyan */
body.dark-theme .bubble-colors .rcolor19,body.dark-theme.bcolor-rcolor19 .other-message,body.dark-theme.bcolor-rcolor19 .chat-style,body.dark-theme.bcolor-rcolor19 .box-shadow{background-color:#B9F98E !important;color:#365314 !important;} /* lime */
body.dark-theme .bubble-colors .rcolor20,body.dark-theme.bcolor-rcolor20 .other-message,body.dark-theme.bcolor-rcolor20 .chat-style,body.dark-theme.bcolor-rcolor20 .box-shadow{background-color:#7c2d12 !important;color:#fdba74 !important;} /* rust */
body.dark-theme .bubble-colors .rcolor21,body.dark-theme.bcolor-rcolor21 .other-message,body.dark-theme.bcolor-rcolor21 .chat-style,body.dark-theme.bcolor-rcolor21 .box-shadow{background-color:#881337 !important;color:#fda4af !important;} /* burgundy */

/* ============ Dark theme — incoming (rcolorN) gradient overrides ============
   Each rcolor uses the dark base color paired with a slightly different shade in the
   same hue family for the gradient endpoint. */
/* right */
body.dark-theme.bcolor-rcolor1-gright .other-message,body.dark-theme.bcolor-rcolor1-gright .chat-style,body.dark-theme.bcolor-rcolor1-gright .box-shadow{background-image:linear-gradient(to right,#1f4a36,#2d6a4f) !important;color:#86efac !important;}
body.dark-theme.bcolor-rcolor2-gright .other-message,body.dark-theme.bcolor-rcolor2-gright .chat-style,body.dark-theme.bcolor-rcolor2-gright .box-shadow{background-image:linear-gradient(to right,#4a3522,#6b4423) !important;color:#fdba74 !important;}
body.dark-theme.bcolor-rcolor3-gright .other-message,body.dark-theme.bcolor-rcolor3-gright .chat-style,body.dark-theme.bcolor-rcolor3-gright .box-shadow{background-image:linear-gradient(to right,#4a2629,#6b2c2f) !important;color:#fca5a5 !important;}
body.dark-theme.bcolor-rcolor4-gright .other-message,body.dark-theme.bcolor-rcolor4-gright .chat-style,body.dark-theme.bcolor-rcolor4-gright .box-shadow{background-image:linear-gradient(to right,#312e6e,#3730a3) !important;color:#a5b4fc !important;}
body.dark-theme.bcolor-rcolor5-gright .other-message,body.dark-theme.bcolor-rcolor5-gright .chat-style,body.dark-theme.bcolor-rcolor5-gright .box-shadow{background-image:linear-gradient(to right,#3d5a18,#4d7c0f) !important;color:#d9f99d !important;}
body.dark-theme.bcolor-rcolor6-gright .other-message,body.dark-theme.bcolor-rcolor6-gright .chat-style,body.dark-theme.bcolor-rcolor6-gright .box-shadow{background-image:linear-gradient(to right,#1e3a8a,#1e40af) !important;color:#93c5fd !important;}
body.dark-theme.bcolor-rcolor7-gright .other-message,body.dark-theme.bcolor-rcolor7-gright .chat-style,body.dark-theme.bcolor-rcolor7-gright .box-shadow{background-image:linear-gradient(to right,#134e4a,#115e59) !important;color:#5eead4 !important;}
body.dark-theme.bcolor-rcolor8-gright .other-message,body.dark-theme.bcolor-rcolor8-gright .chat-style,body.dark-theme.bcolor-rcolor8-gright .box-shadow{background-image:linear-gradient(to right,#3f3415,#54470f) !important;color:#fde047 !important;}
body.dark-theme.bcolor-rcolor9-gright .other-message,body.dark-theme.bcolor-rcolor9-gright .chat-style,body.dark-theme.bcolor-rcolor9-gright .box-shadow{background-image:linear-gradient(to right,#4a2440,#6b2e57) !important;color:#f9a8d4 !important;}
body.dark-theme.bcolor-rcolor10-gright .other-message,body.dark-theme.bcolor-rcolor10-gright .chat-style,body.dark-theme.bcolor-rcolor10-gright .box-shadow{background-image:linear-gradient(to right,#3d2554,#4c1d95) !important;color:#d8b4fe !important;}
body.dark-theme.bcolor-rcolor11-gright .other-message,body.dark-theme.bcolor-rcolor11-gright .chat-style,body.dark-theme.bcolor-rcolor11-gright .box-shadow{background-image:linear-gradient(to right,#2a3145,#334155) !important;color:#e2e8f0 !important;}
body.dark-theme.bcolor-rcolor12-gright .other-message,body.dark-theme.bcolor-rcolor12-gright .chat-style,body.dark-theme.bcolor-rcolor12-gright .box-shadow{background-image:linear-gradient(to right,#0c4a6e,#075985) !important;color:#7dd3fc !important;}
body.dark-theme.bcolor-rcolor13-gright .other-message,body.dark-theme.bcolor-rcolor13-gright .chat-style,body.dark-theme.bcolor-rcolor13-gright .box-shadow{background-image:linear-gradient(to right,#155e75,#0e7490) !important;color:#67e8f9 !important;}
body.dark-theme.bcolor-rcolor14-gright .other-message,body.dark-theme.bcolor-rcolor14-gright .chat-style,body.dark-theme.bcolor-rcolor14-gright .box-shadow{background-image:linear-gradient(to right,#3f2a17,#57350c) !important;color:#fbbf24 !important;}
body.dark-theme.bcolor-rcolor15-gright .other-message,body.dark-theme.bcolor-rcolor15-gright .chat-style,body.dark-theme.bcolor-rcolor15-gright .box-shadow{background-image:linear-gradient(to right,#5a1d3d,#831843) !important;color:#f472b6 !important;}
body.dark-theme.bcolor-rcolor16-gright .other-message,body.dark-theme.bcolor-rcolor16-gright .chat-style,body.dark-theme.bcolor-rcolor16-gright .box-shadow{background-image:linear-gradient(to right,#5b21b6,#6d28d9) !important;color:#c4b5fd !important;}
body.dark-theme.bcolor-rcolor17-gright .other-message,body.dark-theme.bcolor-rcolor17-gright .chat-style,body.dark-theme.bcolor-rcolor17-gright .box-shadow{background-image:linear-gradient(to right,#52525b,#71717a) !important;color:#e4e4e7 !important;}
body.dark-theme.bcolor-rcolor18-gright .other-message,body.dark-theme.bcolor-rcolor18-gright .chat-style,body.dark-theme.bcolor-rcolor18-gright .box-shadow{background-image:linear-gradient(to right,#164e63,#155e75) !important;color:#a5f3fc !important;}
body.dark-theme.bcolor-rcolor19-gright .other-message,body.dark-theme.bcolor-rcolor19-gright .chat-style,body.dark-theme.bcolor-rcolor19-gright .box-shadow{background-image:linear-gradient(to right,#B9F98E,#86efac) !important;color:#365314 !important;}
body.dark-theme.bcolor-rcolor20-gright .other-message,body.dark-theme.bcolor-rcolor20-gright .chat-style,body.dark-theme.bcolor-rcolor20-gright .box-shadow{background-image:linear-gradient(to right,#7c2d12,#9a3412) !important;color:#fdba74 !important;}
body.dark-theme.bcolor-rcolor21-gright .other-message,body.dark-theme.bcolor-rcolor21-gright .chat-style,body.dark-theme.bcolor-rcolor21-gright .box-shadow{background-image:linear-gradient(to right,#881337,#9f1239) !important;color:#fda4af !important;}
/* left */
body.dark-theme.bcolor-rcolor1-gleft .other-message,body.dark-theme.bcolor-rcolor1-gleft .chat-style,body.dark-theme.bcolor-rcolor1-gleft .box-shadow{background-image:linear-gradient(to left,#1f4a36,#2d6a4f) !important;color:#86efac !important;}
body.dark-theme.bcolor-rcolor2-gleft .other-message,body.dark-theme.bcolor-rcolor2-gleft .chat-style,body.dark-theme.bcolor-rcolor2-gleft .box-shadow{background-image:linear-gradient(to left,#4a3522,#6b4423) !important;color:#fdba74 !important;}
body.dark-theme.bcolor-rcolor3-gleft .other-message,body.dark-theme.bcolor-rcolor3-gleft .chat-style,body.dark-theme.bcolor-rcolor3-gleft .box-shadow{background-image:linear-gradient(to left,#4a2629,#6b2c2f) !important;color:#fca5a5 !important;}
body.dark-theme.bcolor-rcolor4-gleft .other-message,body.dark-theme.bcolor-rcolor4-gleft .chat-style,body.dark-theme.bcolor-rcolor4-gleft .box-shadow{background-image:linear-gradient(to left,#312e6e,#3730a3) !important;color:#a5b4fc !important;}
body.dark-theme.bcolor-rcolor5-gleft .other-message,body.dark-theme.bcolor-rcolor5-gleft .chat-style,body.dark-theme.bcolor-rcolor5-gleft .box-shadow{background-image:linear-gradient(to left,#3d5a18,#4d7c0f) !important;color:#d9f99d !important;}
body.dark-theme.bcolor-rcolor6-gleft .other-message,body.dark-theme.bcolor-rcolor6-gleft .chat-style,body.dark-theme.bcolor-rcolor6-gleft .box-shadow{background-image:linear-gradient(to left,#1e3a8a,#1e40af) !important;color:#93c5fd !important;}
body.dark-theme.bcolor-rcolor7-gleft .other-message,body.dark-theme.bcolor-rcolor7-gleft .chat-style,body.dark-theme.bcolor-rcolor7-gleft .box-shadow{background-image:linear-gradient(to left,#134e4a,#115e59) !important;color:#5eead4 !important;}
body.dark-theme.bcolor-rcolor8-gleft .other-message,body.dark-theme.bcolor-rcolor8-gleft .chat-style,body.dark-theme.bcolor-rcolor8-gleft .box-shadow{background-image:linear-gradient(to left,#3f3415,#54470f) !important;color:#fde047 !important;}
body.dark-theme.bcolor-rcolor9-gleft .other-message,body.dark-theme.bcolor-rcolor9-gleft .chat-style,body.dark-theme.bcolor-rcolor9-gleft .box-shadow{background-image:linear-gradient(to left,#4a2440,#6b2e57) !important;color:#f9a8d4 !important;}
body.dark-theme.bcolor-rcolor10-gleft .other-message,body.dark-theme.bcolor-rcolor10-gleft .chat-style,body.dark-theme.bcolor-rcolor10-gleft .box-shadow{background-image:linear-gradient(to left,#3d2554,#4c1d95) !important;color:#d8b4fe !important;}
body.dark-theme.bcolor-rcolor11-gleft .other-message,body.dark-theme.bcolor-rcolor11-gleft .chat-style,body.dark-theme.bcolor-rcolor11-gleft .box-shadow{background-image:linear-gradient(to left,#2a3145,#334155) !important;color:#e2e8f0 !important;}
body.dark-theme.bcolor-rcolor12-gleft .other-message,body.dark-theme.bcolor-rcolor12-gleft .chat-style,body.dark-theme.bcolor-rcolor12-gleft .box-shadow{background-image:linear-gradient(to left,#0c4a6e,#075985) !important;color:#7dd3fc !important;}
body.dark-theme.bcolor-rcolor13-gleft .other-message,body.dark-theme.bcolor-rcolor13-gleft .chat-style,body.dark-theme.bcolor-rcolor13-gleft .box-shadow{background-image:linear-gradient(to left,#155e75,#0e7490) !important;color:#67e8f9 !important;}
body.dark-theme.bcolor-rcolor14-gleft .other-message,body.dark-theme.bcolor-rcolor14-gleft .chat-style,body.dark-theme.bcolor-rcolor14-gleft .box-shadow{background-image:linear-gradient(to left,#3f2a17,#57350c) !important;color:#fbbf24 !important;}
body.dark-theme.bcolor-rcolor15-gleft .other-message,body.dark-theme.bcolor-rcolor15-gleft .chat-style,body.dark-theme.bcolor-rcolor15-gleft .box-shadow{background-image:linear-gradient(to left,#5a1d3d,#831843) !important;color:#f472b6 !important;}
body.dark-theme.bcolor-rcolor16-gleft .other-message,body.dark-theme.bcolor-rcolor16-gleft .chat-style,body.dark-theme.bcolor-rcolor16-gleft .box-shadow{background-image:linear-gradient(to left,#5b21b6,#6d28d9) !important;color:#c4b5fd !important;}
body.dark-theme.bcolor-rcolor17-gleft .other-message,body.dark-theme.bcolor-rcolor17-gleft .chat-style,body.dark-theme.bcolor-rcolor17-gleft .box-shadow{background-image:linear-gradient(to left,#52525b,#71717a) !important;color:#e4e4e7 !important;}
body.dark-theme.bcolor-rcolor18-gleft .other-message,body.dark-theme.bcolor-rcolor18-gleft .chat-style,body.dark-theme.bcolor-rcolor18-gleft .box-shadow{background-image:linear-gradient(to left,#164e63,#155e75) !important;color:#a5f3fc !important;}
body.dark-theme.bcolor-rcolor19-gleft .other-message,body.dark-theme.bcolor-rcolor19-gleft .chat-style,body.dark-theme.bcolor-rcolor19-gleft .box-shadow{background-image:linear-gradient(to left,#B9F98E,#86efac) !important;color:#365314 !important;}
body.dark-theme.bcolor-rcolor20-gleft .other-message,body.dark-theme.bcolor-rcolor20-gleft .chat-style,body.dark-theme.bcolor-rcolor20-gleft .box-shadow{background-image:linear-gradient(to left,#7c2d12,#9a3412) !important;color:#fdba74 !important;}
body.dark-theme.bcolor-rcolor21-gleft .other-message,body.dark-theme.bcolor-rcolor21-gleft .chat-style,body.dark-theme.bcolor-rcolor21-gleft .box-shadow{background-image:linear-gradient(to left,#881337,#9f1239) !important;color:#fda4af !important;}
/* bottom */
body.dark-theme.bcolor-rcolor1-gbottom .other-message,body.dark-theme.bcolor-rcolor1-gbottom .chat-style,body.dark-theme.bcolor-rcolor1-gbottom .box-shadow{background-image:linear-gradient(to bottom,#1f4a36,#2d6a4f) !important;color:#86efac !important;}
body.dark-theme.bcolor-rcolor2-gbottom .other-message,body.dark-theme.bcolor-rcolor2-gbottom .chat-style,body.dark-theme.bcolor-rcolor2-gbottom .box-shadow{background-image:linear-gradient(to bottom,#4a3522,#6b4423) !important;color:#fdba74 !important;}
body.dark-theme.bcolor-rcolor3-gbottom .other-message,body.dark-theme.bcolor-rcolor3-gbottom .chat-style,body.dark-theme.bcolor-rcolor3-gbottom .box-shadow{background-image:linear-gradient(to bottom,#4a2629,#6b2c2f) !important;color:#fca5a5 !important;}
body.dark-theme.bcolor-rcolor4-gbottom .other-message,body.dark-theme.bcolor-rcolor4-gbottom .chat-style,body.dark-theme.bcolor-rcolor4-gbottom .box-shadow{background-image:linear-gradient(to bottom,#312e6e,#3730a3) !important;color:#a5b4fc !important;}
body.dark-theme.bcolor-rcolor5-gbottom .other-message,body.dark-theme.bcolor-rcolor5-gbottom .chat-style,body.dark-theme.bcolor-rcolor5-gbottom .box-shadow{background-image:linear-gradient(to bottom,#3d5a18,#4d7c0f) !important;color:#d9f99d !important;}
body.dark-theme.bcolor-rcolor6-gbottom .other-message,body.dark-theme.bcolor-rcolor6-gbottom .chat-style,body.dark-theme.bcolor-rcolor6-gbottom .box-shadow{background-image:linear-gradient(to bottom,#1e3a8a,#1e40af) !important;color:#93c5fd !important;}
body.dark-theme.bcolor-rcolor7-gbottom .other-message,body.dark-theme.bcolor-rcolor7-gbottom .chat-style,body.dark-theme.bcolor-rcolor7-gbottom .box-shadow{background-image:linear-gradient(to bottom,#134e4a,#115e59) !important;color:#5eead4 !important;}
body.dark-theme.bcolor-rcolor8-gbottom .other-message,body.dark-theme.bcolor-rcolor8-gbottom .chat-style,body.dark-theme.bcolor-rcolor8-gbottom .box-shadow{background-image:linear-gradient(to bottom,#3f3415,#54470f) !important;color:#fde047 !important;}
body.dark-theme.bcolor-rcolor9-gbottom .other-message,body.dark-theme.bcolor-rcolor9-gbottom .chat-style,body.dark-theme.bcolor-rcolor9-gbottom .box-shadow{background-image:linear-gradient(to bottom,#4a2440,#6b2e57) !important;color:#f9a8d4 !important;}
body.dark-theme.bcolor-rcolor10-gbottom .other-message,body.dark-theme.bcolor-rcolor10-gbottom .chat-style,body.dark-theme.bcolor-rcolor10-gbottom .box-shadow{background-image:linear-gradient(to bottom,#3d2554,#4c1d95) !important;color:#d8b4fe !important;}
body.dark-theme.bcolor-rcolor11-gbottom .other-message,body.dark-theme.bcolor-rcolor11-gbottom .chat-style,body.dark-theme.bcolor-rcolor11-gbottom .box-shadow{background-image:linear-gradient(to bottom,#2a3145,#334155) !important;color:#e2e8f0 !important;}
body.dark-theme.bcolor-rcolor12-gbottom .other-message,body.dark-theme.bcolor-rcolor12-gbottom .chat-style,body.dark-theme.bcolor-rcolor12-gbottom .box-shadow{background-image:linear-gradient(to bottom,#0c4a6e,#075985) !important;color:#7dd3fc !important;}
body.dark-theme.bcolor-rcolor13-gbottom .other-message,body.dark-theme.bcolor-rcolor13-gbottom .chat-style,body.dark-theme.bcolor-rcolor13-gbottom .box-shadow{background-image:linear-gradient(to bottom,#155e75,#0e7490) !important;color:#67e8f9 !important;}
body.dark-theme.bcolor-rcolor14-gbottom .other-message,body.dark-theme.bcolor-rcolor14-gbottom .chat-style,body.dark-theme.bcolor-rcolor14-gbottom .box-shadow{background-image:linear-gradient(to bottom,#3f2a17,#57350c) !important;color:#fbbf24 !important;}
body.dark-theme.bcolor-rcolor15-gbottom .other-message,body.dark-theme.bcolor-rcolor15-gbottom .chat-style,body.dark-theme.bcolor-rcolor15-gbottom .box-shadow{background-image:linear-gradient(to bottom,#5a1d3d,#831843) !important;color:#f472b6 !important;}
body.dark-theme.bcolor-rcolor16-gbottom .other-message,body.dark-theme.bcolor-rcolor16-gbottom .chat-style,body.dark-theme.bcolor-rcolor16-gbottom .box-shadow{background-image:linear-gradient(to bottom,#5b21b6,#6d28d9) !important;color:#c4b5fd !important;}
body.dark-theme.bcolor-rcolor17-gbottom .other-message,body.dark-theme.bcolor-rcolor17-gbottom .chat-style,body.dark-theme.bcolor-rcolor17-gbottom .box-shadow{background-image:linear-gradient(to bottom,#52525b,#71717a) !important;color:#e4e4e7 !important;}
body.dark-theme.bcolor-rcolor18-gbottom .other-message,body.dark-theme.bcolor-rcolor18-gbottom .chat-style,body.dark-theme.bcolor-rcolor18-gbottom .box-shadow{background-image:linear-gradient(to bottom,#164e63,#155e75) !important;color:#a5f3fc !important;}
body.dark-theme.bcolor-rcolor19-gbottom .other-message,body.dark-theme.bcolor-rcolor19-gbottom .chat-style,body.dark-theme.bcolor-rcolor19-gbottom .box-shadow{background-image:linear-gradient(to bottom,#B9F98E,#86efac) !important;color:#365314 !important;}
body.dark-theme.bcolor-rcolor20-gbottom .other-message,body.dark-theme.bcolor-rcolor20-gbottom .chat-style,body.dark-theme.bcolor-rcolor20-gbottom .box-shadow{background-image:linear-gradient(to bottom,#7c2d12,#9a3412) !important;color:#fdba74 !important;}
body.dark-theme.bcolor-rcolor21-gbottom .other-message,body.dark-theme.bcolor-rcolor21-gbottom .chat-style,body.dark-theme.bcolor-rcolor21-gbottom .box-shadow{background-image:linear-gradient(to bottom,#881337,#9f1239) !important;color:#fda4af !important;}
/* top */
body.dark-theme.bcolor-rcolor1-gtop .other-message,body.dark-theme.bcolor-rcolor1-gtop .chat-style,body.dark-theme.bcolor-rcolor1-gtop .box-shadow{background-image:linear-gradient(to top,#1f4a36,#2d6a4f) !important;color:#86efac !important;}
body.dark-theme.bcolor-rcolor2-gtop .other-message,body.dark-theme.bcolor-rcolor2-gtop .chat-style,body.dark-theme.bcolor-rcolor2-gtop .box-shadow{background-image:linear-gradient(to top,#4a3522,#6b4423) !important;color:#fdba74 !important;}
body.dark-theme.bcolor-rcolor3-gtop .other-message,body.dark-theme.bcolor-rcolor3-gtop .chat-style,body.dark-theme.bcolor-rcolor3-gtop .box-shadow{background-image:linear-gradient(to top,#4a2629,#6b2c2f) !important;color:#fca5a5 !important;}
body.dark-theme.bcolor-rcolor4-gtop .other-message,body.dark-theme.bcolor-rcolor4-gtop .chat-style,body.dark-theme.bcolor-rcolor4-gtop .box-shadow{background-image:linear-gradient(to top,#312e6e,#3730a3) !important;color:#a5b4fc !important;}
body.dark-theme.bcolor-rcolor5-gtop .other-message,body.dark-theme.bcolor-rcolor5-gtop .chat-style,body.dark-theme.bcolor-rcolor5-gtop .box-shadow{background-image:linear-gradient(to top,#3d5a18,#4d7c0f) !important;color:#d9f99d !important;}
body.dark-theme.bcolor-rcolor6-gtop .other-message,body.dark-theme.bcolor-rcolor6-gtop .chat-style,body.dark-theme.bcolor-rcolor6-gtop .box-shadow{background-image:linear-gradient(to top,#1e3a8a,#1e40af) !important;color:#93c5fd !important;}
body.dark-theme.bcolor-rcolor7-gtop .other-message,body.dark-theme.bcolor-rcolor7-gtop .chat-style,body.dark-theme.bcolor-rcolor7-gtop .box-shadow{background-image:linear-gradient(to top,#134e4a,#115e59) !important;color:#5eead4 !important;}
body.dark-theme.bcolor-rcolor8-gtop .other-message,body.dark-theme.bcolor-rcolor8-gtop .chat-style,body.dark-theme.bcolor-rcolor8-gtop .box-shadow{background-image:linear-gradient(to top,#3f3415,#54470f) !important;color:#fde047 !important;}
body.dark-theme.bcolor-rcolor9-gtop .other-message,body.dark-theme.bcolor-rcolor9-gtop .chat-style,body.dark-theme.bcolor-rcolor9-gtop .box-shadow{background-image:linear-gradient(to top,#4a2440,#6b2e57) !important;color:#f9a8d4 !important;}
body.dark-theme.bcolor-rcolor10-gtop .other-message,body.dark-theme.bcolor-rcolor10-gtop .chat-style,body.dark-theme.bcolor-rcolor10-gtop .box-shadow{background-image:linear-gradient(to top,#3d2554,#4c1d95) !important;color:#d8b4fe !important;}
body.dark-theme.bcolor-rcolor11-gtop .other-message,body.dark-theme.bcolor-rcolor11-gtop .chat-style,body.dark-theme.bcolor-rcolor11-gtop .box-shadow{background-image:linear-gradient(to top,#2a3145,#334155) !important;color:#e2e8f0 !important;}
body.dark-theme.bcolor-rcolor12-gtop .other-message,body.dark-theme.bcolor-rcolor12-gtop .chat-style,body.dark-theme.bcolor-rcolor12-gtop .box-shadow{background-image:linear-gradient(to top,#0c4a6e,#075985) !important;color:#7dd3fc !important;}
body.dark-theme.bcolor-rcolor13-gtop .other-message,body.dark-theme.bcolor-rcolor13-gtop .chat-style,body.dark-theme.bcolor-rcolor13-gtop .box-shadow{background-image:linear-gradient(to top,#155e75,#0e7490) !important;color:#67e8f9 !important;}
body.dark-theme.bcolor-rcolor14-gtop .other-message,body.dark-theme.bcolor-rcolor14-gtop .chat-style,body.dark-theme.bcolor-rcolor14-gtop .box-shadow{background-image:linear-gradient(to top,#3f2a17,#57350c) !important;color:#fbbf24 !important;}
body.dark-theme.bcolor-rcolor15-gtop .other-message,body.dark-theme.bcolor-rcolor15-gtop .chat-style,body.dark-theme.bcolor-rcolor15-gtop .box-shadow{background-image:linear-gradient(to top,#5a1d3d,#831843) !important;color:#f472b6 !important;}
body.dark-theme.bcolor-rcolor16-gtop .other-message,body.dark-theme.bcolor-rcolor16-gtop .chat-style,body.dark-theme.bcolor-rcolor16-gtop .box-shadow{background-image:linear-gradient(to top,#5b21b6,#6d28d9) !important;color:#c4b5fd !important;}
body.dark-theme.bcolor-rcolor17-gtop .other-message,body.dark-theme.bcolor-rcolor17-gtop .chat-style,body.dark-theme.bcolor-rcolor17-gtop .box-shadow{background-image:linear-gradient(to top,#52525b,#71717a) !important;color:#e4e4e7 !important;}
body.dark-theme.bcolor-rcolor18-gtop .other-message,body.dark-theme.bcolor-rcolor18-gtop .chat-style,body.dark-theme.bcolor-rcolor18-gtop .box-shadow{background-image:linear-gradient(to top,#164e63,#155e75) !important;color:#a5f3fc !important;}
body.dark-theme.bcolor-rcolor19-gtop .other-message,body.dark-theme.bcolor-rcolor19-gtop .chat-style,body.dark-theme.bcolor-rcolor19-gtop .box-shadow{background-image:linear-gradient(to top,#B9F98E,#86efac) !important;color:#365314 !important;}
body.dark-theme.bcolor-rcolor20-gtop .other-message,body.dark-theme.bcolor-rcolor20-gtop .chat-style,body.dark-theme.bcolor-rcolor20-gtop .box-shadow{background-image:linear-gradient(to top,#7c2d12,#9a3412) !important;color:#fdba74 !important;}
body.dark-theme.bcolor-rcolor21-gtop .other-message,body.dark-theme.bcolor-rcolor21-gtop .chat-style,body.dark-theme.bcolor-rcolor21-gtop .box-shadow{background-image:linear-gradient(to top,#881337,#9f1239) !important;color:#fda4af !important;}
/* diagonally */
body.dark-theme.bcolor-rcolor1-gdiagonally .other-message,body.dark-theme.bcolor-rcolor1-gdiagonally .chat-style,body.dark-theme.bcolor-rcolor1-gdiagonally .box-shadow{background-image:linear-gradient(to bottom right,#1f4a36,#2d6a4f) !important;color:#86efac !important;}
body.dark-theme.bcolor-rcolor2-gdiagonally .other-message,body.dark-theme.bcolor-rcolor2-gdiagonally .chat-style,body.dark-theme.bcolor-rcolor2-gdiagonally .box-shadow{background-image:linear-gradient(to bottom right,#4a3522,#6b4423) !important;color:#fdba74 !important;}
body.dark-theme.bcolor-rcolor3-gdiagonally .other-message,body.dark-theme.bcolor-rcolor3-gdiagonally .chat-style,body.dark-theme.bcolor-rcolor3-gdiagonally .box-shadow{background-image:linear-gradient(to bottom right,#4a2629,#6b2c2f) !important;color:#fca5a5 !important;}
body.dark-theme.bcolor-rcolor4-gdiagonally .other-message,body.dark-theme.bcolor-rcolor4-gdiagonally .chat-style,body.dark-theme.bcolor-rcolor4-gdiagonally .box-shadow{background-image:linear-gradient(to bottom right,#312e6e,#3730a3) !important;color:#a5b4fc !important;}
body.dark-theme.bcolor-rcolor5-gdiagonally .other-message,body.dark-theme.bcolor-rcolor5-gdiagonally .chat-style,body.dark-theme.bcolor-rcolor5-gdiagonally .box-shadow{background-image:linear-gradient(to bottom right,#3d5a18,#4d7c0f) !important;color:#d9f99d !important;}
body.dark-theme.bcolor-rcolor6-gdiagonally .other-message,body.dark-theme.bcolor-rcolor6-gdiagonally .chat-style,body.dark-theme.bcolor-rcolor6-gdiagonally .box-shadow{background-image:linear-gradient(to bottom right,#1e3a8a,#1e40af) !important;color:#93c5fd !important;}
body.dark-theme.bcolor-rcolor7-gdiagonally .other-message,body.dark-theme.bcolor-rcolor7-gdiagonally .chat-style,body.dark-theme.bcolor-rcolor7-gdiagonally .box-shadow{background-image:linear-gradient(to bottom right,#134e4a,#115e59) !important;color:#5eead4 !important;}
body.dark-theme.bcolor-rcolor8-gdiagonally .other-message,body.dark-theme.bcolor-rcolor8-gdiagonally .chat-style,body.dark-theme.bcolor-rcolor8-gdiagonally .box-shadow{background-image:linear-gradient(to bottom right,#3f3415,#54470f) !important;color:#fde047 !important;}
body.dark-theme.bcolor-rcolor9-gdiagonally .other-message,body.dark-theme.bcolor-rcolor9-gdiagonally .chat-style,body.dark-theme.bcolor-rcolor9-gdiagonally .box-shadow{background-image:linear-gradient(to bottom right,#4a2440,#6b2e57) !important;color:#f9a8d4 !important;}
body.dark-theme.bcolor-rcolor10-gdiagonally .other-message,body.dark-theme.bcolor-rcolor10-gdiagonally .chat-style,body.dark-theme.bcolor-rcolor10-gdiagonally .box-shadow{background-image:linear-gradient(to bottom right,#3d2554,#4c1d95) !important;color:#d8b4fe !important;}
body.dark-theme.bcolor-rcolor11-gdiagonally .other-message,body.dark-theme.bcolor-rcolor11-gdiagonally .chat-style,body.dark-theme.bcolor-rcolor11-gdiagonally .box-shadow{background-image:linear-gradient(to bottom right,#2a3145,#334155) !important;color:#e2e8f0 !important;}
body.dark-theme.bcolor-rcolor12-gdiagonally .other-message,body.dark-theme.bcolor-rcolor12-gdiagonally .chat-style,body.dark-theme.bcolor-rcolor12-gdiagonally .box-shadow{background-image:linear-gradient(to bottom right,#0c4a6e,#075985) !important;color:#7dd3fc !important;}
body.dark-theme.bcolor-rcolor13-gdiagonally .other-message,body.dark-theme.bcolor-rcolor13-gdiagonally .chat-style,body.dark-theme.bcolor-rcolor13-gdiagonally .box-shadow{background-image:linear-gradient(to bottom right,#155e75,#0e7490) !important;color:#67e8f9 !important;}
body.dark-theme.bcolor-rcolor14-gdiagonally .other-message,body.dark-theme.bcolor-rcolor14-gdiagonally .chat-style,body.dark-theme.bcolor-rcolor14-gdiagonally .box-shadow{background-image:linear-gradient(to bottom right,#3f2a17,#57350c) !important;color:#fbbf24 !important;}
body.dark-theme.bcolor-rcolor15-gdiagonally .other-message,body.dark-theme.bcolor-rcolor15-gdiagonally .chat-style,body.dark-theme.bcolor-rcolor15-gdiagonally .box-shadow{background-image:linear-gradient(to bottom right,#5a1d3d,#831843) !important;color:#f472b6 !important;}
body.dark-theme.bcolor-rcolor16-gdiagonally .other-message,body.dark-theme.bcolor-rcolor16-gdiagonally .chat-style,body.dark-theme.bcolor-rcolor16-gdiagonally .box-shadow{background-image:linear-gradient(to bottom right,#5b21b6,#6d28d9) !important;color:#c4b5fd !important;}
body.dark-theme.bcolor-rcolor17-gdiagonally .other-message,body.dark-theme.bcolor-rcolor17-gdiagonally .chat-style,body.dark-theme.bcolor-rcolor17-gdiagonally .box-shadow{background-image:linear-gradient(to bottom right,#52525b,#71717a) !important;color:#e4e4e7 !important;}
body.dark-theme.bcolor-rcolor18-gdiagonally .other-message,body.dark-theme.bcolor-rcolor18-gdiagonally .chat-style,body.dark-theme.bcolor-rcolor18-gdiagonally .box-shadow{background-image:linear-gradient(to bottom right,#164e63,#155e75) !important;color:#a5f3fc !important;}
body.dark-theme.bcolor-rcolor19-gdiagonally .other-message,body.dark-theme.bcolor-rcolor19-gdiagonally .chat-style,body.dark-theme.bcolor-rcolor19-gdiagonally .box-shadow{background-image:linear-gradient(to bottom right,#B9F98E,#86efac) !important;color:#365314 !important;}
body.dark-theme.bcolor-rcolor20-gdiagonally .other-message,body.dark-theme.bcolor-rcolor20-gdiagonally .chat-style,body.dark-theme.bcolor-rcolor20-gdiagonally .box-shadow{background-image:linear-gradient(to bottom right,#7c2d12,#9a3412) !important;color:#fdba74 !important;}
body.dark-theme.bcolor-rcolor21-gdiagonally .other-message,body.dark-theme.bcolor-rcolor21-gdiagonally .chat-style,body.dark-theme.bcolor-rcolor21-gdiagonally .box-shadow{background-image:linear-gradient(to bottom right,#881337,#9f1239) !important;color:#fda4af !important;}
/* full — Facebook-style contrast: chosen color at top, complementary hue at bottom */
body.dark-theme.bcolor-rcolor1-gfull .other-message,body.dark-theme.bcolor-rcolor1-gfull .chat-style,body.dark-theme.bcolor-rcolor1-gfull .box-shadow{background-image:linear-gradient(#1f4a36 30%,#5a1d3d) !important;background-attachment:fixed;color:#86efac !important;}
body.dark-theme.bcolor-rcolor2-gfull .other-message,body.dark-theme.bcolor-rcolor2-gfull .chat-style,body.dark-theme.bcolor-rcolor2-gfull .box-shadow{background-image:linear-gradient(#4a3522 30%,#134e4a) !important;background-attachment:fixed;color:#fdba74 !important;}
body.dark-theme.bcolor-rcolor3-gfull .other-message,body.dark-theme.bcolor-rcolor3-gfull .chat-style,body.dark-theme.bcolor-rcolor3-gfull .box-shadow{background-image:linear-gradient(#4a2629 30%,#0c4a6e) !important;background-attachment:fixed;color:#fca5a5 !important;}
body.dark-theme.bcolor-rcolor4-gfull .other-message,body.dark-theme.bcolor-rcolor4-gfull .chat-style,body.dark-theme.bcolor-rcolor4-gfull .box-shadow{background-image:linear-gradient(#312e6e 30%,#3f3415) !important;background-attachment:fixed;color:#a5b4fc !important;}
body.dark-theme.bcolor-rcolor5-gfull .other-message,body.dark-theme.bcolor-rcolor5-gfull .chat-style,body.dark-theme.bcolor-rcolor5-gfull .box-shadow{background-image:linear-gradient(#3d5a18 30%,#5a1d3d) !important;background-attachment:fixed;color:#d9f99d !important;}
body.dark-theme.bcolor-rcolor6-gfull .other-message,body.dark-theme.bcolor-rcolor6-gfull .chat-style,body.dark-theme.bcolor-rcolor6-gfull .box-shadow{background-image:linear-gradient(#1e3a8a 30%,#3f2a17) !important;background-attachment:fixed;color:#93c5fd !important;}
body.dark-theme.bcolor-rcolor7-gfull .other-message,body.dark-theme.bcolor-rcolor7-gfull .chat-style,body.dark-theme.bcolor-rcolor7-gfull .box-shadow{background-image:linear-gradient(#134e4a 30%,#4a2629) !important;background-attachment:fixed;color:#5eead4 !important;}
body.dark-theme.bcolor-rcolor8-gfull .other-message,body.dark-theme.bcolor-rcolor8-gfull .chat-style,body.dark-theme.bcolor-rcolor8-gfull .box-shadow{background-image:linear-gradient(#3f3415 30%,#312e6e) !important;background-attachment:fixed;color:#fde047 !important;}
body.dark-theme.bcolor-rcolor9-gfull .other-message,body.dark-theme.bcolor-rcolor9-gfull .chat-style,body.dark-theme.bcolor-rcolor9-gfull .box-shadow{background-image:linear-gradient(#4a2440 30%,#134e4a) !important;background-attachment:fixed;color:#f9a8d4 !important;}
body.dark-theme.bcolor-rcolor10-gfull .other-message,body.dark-theme.bcolor-rcolor10-gfull .chat-style,body.dark-theme.bcolor-rcolor10-gfull .box-shadow{background-image:linear-gradient(#3d2554 30%,#3f3415) !important;background-attachment:fixed;color:#d8b4fe !important;}
body.dark-theme.bcolor-rcolor11-gfull .other-message,body.dark-theme.bcolor-rcolor11-gfull .chat-style,body.dark-theme.bcolor-rcolor11-gfull .box-shadow{background-image:linear-gradient(#2a3145 30%,#3f2a17) !important;background-attachment:fixed;color:#e2e8f0 !important;}
body.dark-theme.bcolor-rcolor12-gfull .other-message,body.dark-theme.bcolor-rcolor12-gfull .chat-style,body.dark-theme.bcolor-rcolor12-gfull .box-shadow{background-image:linear-gradient(#0c4a6e 30%,#4a2629) !important;background-attachment:fixed;color:#7dd3fc !important;}
body.dark-theme.bcolor-rcolor13-gfull .other-message,body.dark-theme.bcolor-rcolor13-gfull .chat-style,body.dark-theme.bcolor-rcolor13-gfull .box-shadow{background-image:linear-gradient(#155e75 30%,#5a1d3d) !important;background-attachment:fixed;color:#67e8f9 !important;}
body.dark-theme.bcolor-rcolor14-gfull .other-message,body.dark-theme.bcolor-rcolor14-gfull .chat-style,body.dark-theme.bcolor-rcolor14-gfull .box-shadow{background-image:linear-gradient(#3f2a17 30%,#1e3a8a) !important;background-attachment:fixed;color:#fbbf24 !important;}
body.dark-theme.bcolor-rcolor15-gfull .other-message,body.dark-theme.bcolor-rcolor15-gfull .chat-style,body.dark-theme.bcolor-rcolor15-gfull .box-shadow{background-image:linear-gradient(#5a1d3d 30%,#134e4a) !important;background-attachment:fixed;color:#f472b6 !important;}
body.dark-theme.bcolor-rcolor16-gfull .other-message,body.dark-theme.bcolor-rcolor16-gfull .chat-style,body.dark-theme.bcolor-rcolor16-gfull .box-shadow{background-image:linear-gradient(#5b21b6 30%,#3f3415) !important;background-attachment:fixed;color:#c4b5fd !important;}
body.dark-theme.bcolor-rcolor17-gfull .other-message,body.dark-theme.bcolor-rcolor17-gfull .chat-style,body.dark-theme.bcolor-rcolor17-gfull .box-shadow{background-image:linear-gradient(#52525b 30%,#3f2a17) !important;background-attachment:fixed;color:#e4e4e7 !important;}
body.dark-theme.bcolor-rcolor18-gfull .other-message,body.dark-theme.bcolor-rcolor18-gfull .chat-style,body.dark-theme.bcolor-rcolor18-gfull .box-shadow{background-image:linear-gradient(#164e63 30%,#4a3522) !important;background-attachment:fixed;color:#a5f3fc !important;}
body.dark-theme.bcolor-rcolor19-gfull .other-message,body.dark-theme.bcolor-rcolor19-gfull .chat-style,body.dark-theme.bcolor-rcolor19-gfull .box-shadow{background-image:linear-gradient(#B9F98E 30%,#fed7aa) !important;background-attachment:fixed;color:#365314 !important;}
body.dark-theme.bcolor-rcolor20-gfull .other-message,body.dark-theme.bcolor-rcolor20-gfull .chat-style,body.dark-theme.bcolor-rcolor20-gfull .box-shadow{background-image:linear-gradient(#7c2d12 30%,#134e4a) !important;background-attachment:fixed;color:#fdba74 !important;}
body.dark-theme.bcolor-rcolor21-gfull .other-message,body.dark-theme.bcolor-rcolor21-gfull .chat-style,body.dark-theme.bcolor-rcolor21-gfull .box-shadow{background-image:linear-gradient(#881337 30%,#134e4a) !important;background-attachment:fixed;color:#fda4af !important;}

/* ============ Dark theme — force plain white incoming text ============
   The rcolorN rules above (solid + gright/gleft/gbottom/gtop/gdiagonally/gfull) each set
   a hue-tinted color on the incoming bubble (e.g. #d8b4fe for rcolor10 purple). We don't
   want that — name/time/message should read as plain white in dark theme regardless of
   bubble color. Attribute selector matches all 21 colors x 6 variants (solid + 5 gradients)
   without enumerating them. Specificity = 0,3,1 — same as the rules above, but this block
   comes later in source order so it wins.
   :not(.custom-theme) excludes the user-set-bg-image variant — there the bubble surface is
   translucent white and the bg image may be light, so white text fails contrast. Custom-theme
   has its own .msg_time color (#5B5B5D) and dark .notify-text colors which we leave alone. */
body.dark-theme:not(.custom-theme)[class*=""bcolor-rcolor""]:not([class*=""bcolor-rcolor19""]) .other-message,
body.dark-theme:not(.custom-theme)[class*=""bcolor-rcolor""]:not([class*=""bcolor-rcolor19""]) .other-message .nickname,
body.dark-theme:not(.custom-theme)[class*=""bcolor-rcolor""]:not([class*=""bcolor-rcolor19""]) .other-message .msg_time,
body.dark-theme:not(.custom-theme)[class*=""bcolor-rcolor""]:not([class*=""bcolor-rcolor19""]) .other-message .message-data-time,
body.dark-theme:not(.custom-theme)[class*=""bcolor-rcolor""]:not([class*=""bcolor-rcolor19""]) .other-message .msg_body,
body.dark-theme:not(.custom-theme)[class*=""bcolor-rcolor""]:not([class*=""bcolor-rcolor19""]) .other-message .message-text,
body.dark-theme:not(.custom-theme)[class*=""bcolor-rcolor""]:not([class*=""bcolor-rcolor19""]) .other-message .msg-text,
body.dark-theme:not(.custom-theme)[class*=""bcolor-rcolor""]:not([class*=""bcolor-rcolor19""]) .other-message > pre{
  color:#ffffff !important;
}
/* rcolor19 is the only incoming color whose bg is a bright pastel (#B9F98E lime) even in
   dark theme — white text fails contrast. Force black instead. Attribute substring matches
   bcolor-rcolor19 (solid) and bcolor-rcolor19-gright/gleft/gbottom/gtop/gdiagonally/gfull. */
body.dark-theme[class*=""bcolor-rcolor19""] .other-message,
body.dark-theme[class*=""bcolor-rcolor19""] .other-message .nickname,
body.dark-theme[class*=""bcolor-rcolor19""] .other-message .msg_time,
body.dark-theme[class*=""bcolor-rcolor19""] .other-message .message-data-time,
body.dark-theme[class*=""bcolor-rcolor19""] .other-message .msg_body,
body.dark-theme[class*=""bcolor-rcolor19""] .other-message .message-text,
body.dark-theme[class*=""bcolor-rcolor19""] .other-message .msg-text,
body.dark-theme[class*=""bcolor-rcolor19""] .other-message > pre{
  color:#000000 !important;
}
/* Notify-card exception: when rcolor19's lime bg is stripped (.nobg messages), black text
   on the dark chat background is invisible. Restore white only for the .nobg case so the
   header row (nickname + time) stays readable above the notify card. Comes after the rule
   above so it wins. Specificity 0,3,2 beats the rcolor19 rule's 0,3,1. */
body.dark-theme[class*=""bcolor-rcolor19""] .other-message.nobg,
body.dark-theme[class*=""bcolor-rcolor19""] .other-message.nobg .nickname,
body.dark-theme[class*=""bcolor-rcolor19""] .other-message.nobg .msg_time,
body.dark-theme[class*=""bcolor-rcolor19""] .other-message.nobg .message-data-time,
body.dark-theme[class*=""bcolor-rcolor19""] .other-message.nobg .msg_body,
body.dark-theme[class*=""bcolor-rcolor19""] .other-message.nobg .message-text,
body.dark-theme[class*=""bcolor-rcolor19""] .other-message.nobg .msg-text,
body.dark-theme[class*=""bcolor-rcolor19""] .other-message.nobg > pre{
  color:#ffffff !important;
}

/* ============ Light theme — force plain black incoming text ============
   Mirror of the dark-theme override above. Default light-theme rcolor rules either set
   color:#ffffff for the saturated bubbles (rcolor7,8,9,10,11,12,16,17) or leave color
   unset (so .nickname inherits #A1A1A1 gray). User wants pure black across ALL 21 colors
   regardless of bubble brightness — no tints, no white. Matches all 21 colors x 6 variants
   (solid + 5 gradients). */
body:not(.dark-theme)[class*=""bcolor-rcolor""] .other-message,
body:not(.dark-theme)[class*=""bcolor-rcolor""] .other-message .nickname,
body:not(.dark-theme)[class*=""bcolor-rcolor""] .other-message .msg_time,
body:not(.dark-theme)[class*=""bcolor-rcolor""] .other-message .message-data-time,
body:not(.dark-theme)[class*=""bcolor-rcolor""] .other-message .msg_body,
body:not(.dark-theme)[class*=""bcolor-rcolor""] .other-message .message-text,
body:not(.dark-theme)[class*=""bcolor-rcolor""] .other-message .msg-text,
body:not(.dark-theme)[class*=""bcolor-rcolor""] .other-message > pre{
  color:#000000 !important;
}

/* ============ Important (""!!"") message — force BLACK body text on the light callout ============
   The important message renders as a light (#fff3f3) callout in every theme. The per-color
   incoming-text rules above paint .other-message > pre white/tinted in dark+bcolor themes with
   specificity (0,0,4,2), beating the view-CSS .important-message * rule. These selectors carry
   higher specificity (html body...) + !important so black always wins, for both sides and all
   theme combos (plain dark, dark+bcolor, light+bcolor). Covers pre body + name ONLY — the time
   (.message-data-time / .msg_time) is deliberately left alone so it keeps its theme color. */
html body .message.important-message > pre,
html body .message.important-message .nickname,
html body .message.important-message .currentusernickname,
html body .message.important-message .message-data-name,
html body .message.important-message .msg-text,
html body .message.important-message .message-text,
html body[class*=""bcolor""] .message.important-message > pre,
html body[class*=""bcolor""] .message.important-message .nickname,
html body[class*=""bcolor""] .message.important-message .message-data-name,
html body.dark-theme:not(.custom-theme)[class*=""bcolor""] .message.important-message > pre,
html body.dark-theme:not(.custom-theme)[class*=""bcolor""] .message.important-message .nickname,
html body.dark-theme:not(.custom-theme)[class*=""bcolor""] .message.important-message .message-data-name,
html body .msg_body.important-message > pre,
html body .msg_body.important-message .msg-text,
html body .msg_body.important-message .message-text,
html body[class*=""bcolor""] .msg_body.important-message > pre,
html body.dark-theme:not(.custom-theme)[class*=""bcolor""] .msg_body.important-message > pre{
  color:#000000 !important;
}

/* Important message TIME on the light callout — readable muted gray (overrides the per-color
   white/tinted .message-data-time / .msg_time rules in dark+bcolor themes). */
html body .message.important-message .message-data-time,
html body .message.important-message .msg_time,
html body[class*=""bcolor""] .message.important-message .message-data-time,
html body[class*=""bcolor""] .message.important-message .msg_time,
html body.dark-theme:not(.custom-theme)[class*=""bcolor""] .message.important-message .message-data-time,
html body.dark-theme:not(.custom-theme)[class*=""bcolor""] .message.important-message .msg_time{
  color:#6b7280 !important;
  opacity:1 !important;
}

/* ============ Custom theme — incoming text on translucent-white bubble surface ============
   Custom-theme (with or without dark-theme) paints incoming bubbles with a translucent-
   white surface over the user's bg image. The bg image may be light or dark — but the
   bubble surface itself is light, so dark text reads cleanly regardless. Mirrors the
   existing .custom-theme .msg_time:#5B5B5D convention. Comes after dark-theme white and
   light-theme black blocks so it wins for both theme combos. */
/*body.custom-theme[class*=""bcolor-rcolor""] .other-message,
body.custom-theme[class*=""bcolor-rcolor""] .other-message .nickname,
body.custom-theme[class*=""bcolor-rcolor""] .other-message .msg_body,
body.custom-theme[class*=""bcolor-rcolor""] .other-message .message-text,
body.custom-theme[class*=""bcolor-rcolor""] .other-message .msg-text,
body.custom-theme[class*=""bcolor-rcolor""] .other-message > pre{
  color:#233145 !important;
}
body.custom-theme[class*=""bcolor-rcolor""] .other-message .msg_time,
body.custom-theme[class*=""bcolor-rcolor""] .other-message .message-data-time{
  color:#5B5B5D !important;
}*/

/* ============ scolor19 (lime) — special-case dark text ============
   Outgoing color uses dark text on the bubble (white fails contrast). Reply/forward
   quotes inside it must also use dark text so they remain readable. Override the generic
   outgoing white-text rules. */
body.bcolor-scolor19 .my-message .reply .reply_name,
body.bcolor-scolor19 .my-message .reply .reply_message,
body.bcolor-scolor19 .my-message .reply .reply_message *,
body.bcolor-scolor19 .my-message .reply .file-description,
body.bcolor-scolor19 .my-message .reply .msg_time,
body.bcolor-scolor19 .my-message .forward .reply_name,
body.bcolor-scolor19 .my-message .forward .reply_message,
body.bcolor-scolor19 .my-message .forward .reply_message *,
body.bcolor-scolor19 .my-message .forward .file-description,
body.bcolor-scolor19 .my-message .forward .msg_time,
body.bcolor-scolor19 .my-message .forward_message,
body.bcolor-scolor19 .my-message .forward_message *{
  color:#000000 !important;
}
/* Reply/forward inner box — darker tint for visibility against the bright lime bubble bg. */
body.bcolor-scolor19 .my-message .reply{
  background:rgba(0,0,0,.10) !important;
  /*border-left-color:rgba(0,0,0,.30) !important;*/
}
/* rcolor19 (lime) receiver — VC card's blue strip blends into lime; use darker
   tone so the card has a visible left edge. */
body.bcolor-rcolor19 .other-message .reply.vc_reply{
  border-left-color:rgba(0,0,0,.45) !important;
}
body.bcolor-scolor19 .my-message .forward{
  background:rgba(0,0,0,.10) !important;
}
body.bcolor-scolor19 .my-message .forward .reply_name{
  color:#000000 !important;
}

/* ============ Link color follows bubble text color ============
   `.message a` defaults to black (BubbleChatViewCSS.vb). On saturated/dark bubble bgs the
   default black link is unreadable — make links inherit the same text color the bubble
   already uses, so they stay legible across all palette + theme combos. */

/* Sender — scolor1-18, 20, 21 use white text → links white. */
body[class*=""bcolor-scolor""]:not([class*=""bcolor-scolor19""]) .my-message a{
  color:#ffffff !important;
}
/* Sender — scolor19 (lime) uses dark text → links dark. */
body[class*=""bcolor-scolor19""] .my-message a{
  color:#000000 !important;
}

/* Receiver — dark theme, rcolor1-18, 20, 21 use white text → links white. */
body.dark-theme[class*=""bcolor-rcolor""]:not([class*=""bcolor-rcolor19""]) .other-message a{
  color:#ffffff !important;
}
/* Receiver — dark theme rcolor19 (lime) uses black text → links black. */
body.dark-theme[class*=""bcolor-rcolor19""] .other-message a{
  color:#000000 !important;
}
/* Receiver — light theme uses black text across all rcolors → links black. */
body:not(.dark-theme)[class*=""bcolor-rcolor""] .other-message a{
  color:#000000 !important;
}
/* Receiver — custom theme uses #233145 text → links match. */
body.custom-theme[class*=""bcolor-rcolor""] .other-message a{
  color:#233145 !important;
}
/* Video Conference Join button has its own green pill background — keep its
   label white regardless of palette/theme, beating the per-palette link rules above
   (including rcolor19/scolor19 lime which would otherwise force black text). */
body.dark-theme[class*=""bcolor""] .my-message .vc_message a.vc_link,
body.dark-theme[class*=""bcolor""] .other-message .vc_message a.vc_link,
body.custom-theme[class*=""bcolor""] .my-message .vc_message a.vc_link,
body.custom-theme[class*=""bcolor""] .other-message .vc_message a.vc_link,
body[class*=""bcolor""] .my-message .vc_message a.vc_link,
body[class*=""bcolor""] .other-message .vc_message a.vc_link,
body .my-message .vc_message a.vc_link,
body .other-message .vc_message a.vc_link,
.vc_message a.vc_link{
  color:#ffffff !important;
}
                        ")

        ' Value joins the text content of the element. Here that is the single string added above,
        ' returned unchanged and never null. It includes the leading line break and the trailing
        ' indentation spaces of the literal. The caller gets bare CSS with no css tags around it.
        ' Characters are not escaped, so the child combinators stay as written. ToString would
        ' instead give "<css>...</css>" and turn each ">" in selectors such as ".other-message >
        ' pre" into "&gt;", which a style sheet cannot parse.
        Return modernCssElement.Value
    End Function

End Class
