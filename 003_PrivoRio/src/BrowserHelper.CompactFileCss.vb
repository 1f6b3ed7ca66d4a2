' Builds one block of stylesheet text for the compact chat view and returns it from a single
' shared function. The text covers file cards, image-transfer cards and spacing for starred
' messages. It is assembled inside an XElement in three pieces, in this order: a first literal, a
' span holding a middle dot, and a second literal. Value then flattens them so only their
' characters survive, in the order they were added. Most file-card rules are scoped to .msg_body
' without the img-message or has-img-msg markers, so non-image files get the card layout and image
' bubbles keep their own overrides. Dark-theme variants repeat selectors under body.dark-theme.
Imports System.IO
Imports PrivoRio.Common.EnumHelper
Imports System.Security
Imports PrivoRio.Common.Helper
Imports System.Threading
Imports PrivoRio.Dialogs
Imports PrivoRio.URLPreviewer
Imports PrivoRio.GifPlayer
Imports PrivoRio.Common
Imports PrivoRio.Helpers
Imports System.Xml.Linq
Partial Public Class BrowserHelper
    ''' <summary>
    ''' Takes no input and keeps no state, so every call builds a fresh string with the same
    ''' content. Inside the card, the file-type icon floats left, and .single_inline_block uses
    ''' overflow:hidden to form a block formatting context that sits to the right of the float. The
    ''' filename fills the first row as a block. Status, cancelled, open, download and retry items
    ''' all float left so they share the second row. Separators (.fsep) are floated too, so they
    ''' land between those floats. Without that float, an inline separator drifts to wherever the
    ''' inline flow ends, after the floats.
    ''' </summary>
    Public Shared Function GetNewCompactFileAndStarCSS() As String
        ' The element only collects text; its name "css" never reaches the caller because the
        ' function returns Value, not ToString. Doubled quotes inside the VB literals become
        ' single quotes in the CSS, so content:""·"" is emitted as content:"·". Several display
        ' declarations deliberately leave out !important. Script sets inline display values on
        ' these elements, such as 'none' on .retryfile after a retry click, or 'inline' on
        ' .downloadfile after cancel or timeout. With !important those toggles would lose, and
        ' elements like "Cancelled" would show during a normal receive.
        Dim cssElement As New XElement("css")
        'In compact view, unlike bubble view, .msg_body may be wrapping single_inline_block with all file related message elements like filename, progress bar and other elements. We need to place filename on first line and progress below filename.

        cssElement.Add("
/* ============ Compact view file card (mirrors the bubble file card, scoped to .msg_body) ============
   Scope: .msg_body:not(.img-message):not(.has-img-msg) — same pattern as bubble view. The bubble
   class FileWorker.vb emits with Actions.GetFileImageCss includes ' img-message' for image files;
   the HtmlHelper scanner adds/strips .img-message (big images) and .has-img-msg (small images) on
   the bubble parent so these selectors stay in sync as transfer state changes. Non-image files
   never carry either marker → get the modern file-card layout. */
.msg_body:not(.img-message):not(.has-img-msg) .file_container:not(.has-img),
.msg_body:not(.img-message):not(.has-img-msg) .file:not(.has-img),
.msg_body:not(.img-message):not(.has-img-msg) .single_inline:not(.has-img){
  border-radius:10px !important;
  /*background:rgba(0,0,0,.06) !important;
  padding:8px 12px 8px 8px !important;*/
  margin:2px 0 !important;
  position:relative;
  display:block;
  overflow:hidden;
}
body.dark-theme .msg_body .file_container:not(.has-img),
body.dark-theme .msg_body .file:not(.has-img),
body.dark-theme .msg_body .single_inline:not(.has-img){
  /*background:rgba(255,255,255,.08) !important;*/
}
/* File-type icon — rounded square frame, floated left. No background tint — the icon image itself
   carries its color; a gray frame behind it just clutters the layout. */
.msg_body:not(.img-message):not(.has-img-msg) .file_container > img,
.msg_body:not(.img-message):not(.has-img-msg) .file_container .file_format > img,
.msg_body:not(.img-message):not(.has-img-msg) .file .file_format > img,
.msg_body:not(.img-message):not(.has-img-msg) .single_inline .file_format > img{
  border-radius:8px !important;
  background:transparent !important;
  padding-right:4px !important;
  /*width:32px !important;height:32px !important;
  margin:0 8px 0 0 !important;*/
  float:left;
  -webkit-box-sizing:border-box;box-sizing:border-box;
}
.msg_body:not(.img-message):not(.has-img-msg) .file_container .file_format,
.msg_body:not(.img-message):not(.has-img-msg) .file .file_format,
.msg_body:not(.img-message):not(.has-img-msg) .single_inline .file_format{
  display:inline;float:left;margin:0;padding:0;height:auto !important;
}
/* Right-side content wrapper — overflow:hidden builds a block formatting context past the float. */
.msg_body:not(.img-message):not(.has-img-msg) .single_inline_block{
  display:block !important;
  margin-left:0 !important;
  padding-left:0 !important;
  overflow:hidden !important;
  min-width:0;
  white-space:normal !important;
  top:auto !important;
  line-height:18px !important;
}
/* Filename — block, bold, ellipsis. Establishes a BFC past the floated icon. */
.msg_body:not(.img-message):not(.has-img-msg) .single_inline_block .filename,
.msg_body:not(.img-message):not(.has-img-msg) .file > .filename,
.msg_body:not(.img-message):not(.has-img-msg) .file_container > .filename{
  display:block !important;
  font-weight:600 !important;
  color:inherit !important;
  white-space:nowrap;
  overflow:hidden;
  text-overflow:ellipsis;
  margin:0 0 2px 0 !important;
  padding-left:0 !important;
  font-size:13px !important;
  line-height:18px !important;
  float:none !important;
  clear:none !important;
}
/* History-cancelled path: .status is nested INSIDE .filename (DefaultChatView.vb cancelled-case
   markup at lines 878-913, rendered for ""cancelled sent"" / ""cancelled received"" / ""timeout"" /
   ""failed"" / ""nodevices"" / ""larger file size"" history entries). Force it inline-block so it sits
   on the same row as the filename text, not a new block below it. IE9-safe (no :has). */
.msg_body:not(.img-message):not(.has-img-msg) .file_container > .filename > .status,
.msg_body:not(.img-message):not(.has-img-msg) .file > .filename > .status{
  display:inline-block !important;
  float:none !important;
  margin:0 0 0 8px !important;
  padding:0 !important;
  font-weight:400 !important;
  font-size:12px !important;
  opacity:.7;
  vertical-align:middle;
  line-height:18px !important;
}
/* Filesize / status — muted secondary line below the filename. */
.msg_body:not(.img-message):not(.has-img-msg) .filesize{
  font-size:12px !important;
  color:inherit !important;
  opacity:.7;
  font-weight:400;
  padding-left:0 !important;
  vertical-align:baseline;
  line-height:18px !important;
}
.msg_body:not(.img-message):not(.has-img-msg) .status,
.msg_body:not(.img-message):not(.has-img-msg) .r_status,
.msg_body:not(.img-message):not(.has-img-msg) .rc_status{
  display:inline-block !important;
  font-size:12px !important;
  color:inherit !important;
  opacity:.7;
  padding:0 !important;
  margin:0 !important;
  line-height:18px !important;
  vertical-align:middle;
  float:left !important;
  white-space:nowrap;
}
/* Empty .status (after cancel/download set innerHTML='') — don't reserve space for the leading gap. */
.msg_body:not(.img-message):not(.has-img-msg) .status:empty{
  margin:0 !important;
  padding:0 !important;
}
/* Sending/Receiving wrapper sits on its own line.
   Earlier image-overlay CSS at BrowserHelper.vb:2629 sets these to position:absolute;bottom:0 with a
   plain .msg_body selector — that was meant for image bubbles only but bleeds into non-image bubbles
   too. Force them back into normal flow here. Don't !important display — JS toggles 'none'/'inline'/
   '' to drive visibility on cancel / transfer-end. */
.msg_body:not(.img-message):not(.has-img-msg) .sending,
.msg_body:not(.img-message):not(.has-img-msg) .receiving{
  position:static !important;
  left:auto !important;right:auto !important;
  top:auto !important;bottom:auto !important;
  pointer-events:auto !important;
  margin:6px 0 0 0 !important;
  padding:0 !important;
  clear:both;
}
/* Same overlay-bleed fix for .meter-container and its child .pbar — pull them back into the right
   column so the progress bar sits below the filename, not absolutely positioned over the bubble.
   min-height:20px reserves vertical room for the absolutely-positioned .pbar-x (18px circle,
   margin-top:-9px from center) so it doesn't get clipped by ancestor overflow:hidden. */
.msg_body:not(.img-message):not(.has-img-msg) .meter-container{
  position:static !important;
  left:auto !important;right:auto !important;
  top:auto !important;bottom:auto !important;
  float:none !important;
  width:auto !important;
  min-height:20px !important;
  padding:8px 0 4px 0 !important;
}
.msg_body:not(.img-message):not(.has-img-msg) .meter-container .pbar{
  padding:8px 30px 8px 0 !important;
}
/* Cancel button — the legacy .cancel_file image is replaced by the injected .pbar-x in the new GUI.
   Hide the legacy element entirely so it doesn't render alongside the inline pbar-x. */
.msg_body:not(.img-message):not(.has-img-msg) .cancel_file{
  display:none !important;
}
/* Accept — small circular icon button (receive-side, before file is accepted). */
.msg_body:not(.img-message):not(.has-img-msg) .accept{
  width:28px !important;height:28px !important;
  border-radius:50% !important;
  background:rgba(0,0,0,.10) !important;
  margin-left:8px !important;
  vertical-align:middle;
  display:inline-block;
  text-align:center;
  cursor:pointer;
  padding:0 !important;
  -webkit-transition:background-color 0.12s ease;
  transition:background-color 0.12s ease;
}
body.dark-theme .msg_body:not(.img-message):not(.has-img-msg) .accept{
  background:rgba(255,255,255,.14) !important;
}
.msg_body:not(.img-message):not(.has-img-msg) .accept:hover{
  background:rgba(0,0,0,.18) !important;
}
body.dark-theme .msg_body:not(.img-message):not(.has-img-msg) .accept:hover{
  background:rgba(255,255,255,.22) !important;
}
.msg_body:not(.img-message):not(.has-img-msg) .accept img,
.msg_body:not(.img-message):not(.has-img-msg) .openfile img,
.msg_body:not(.img-message):not(.has-img-msg) .downloadfile img,
.msg_body:not(.img-message):not(.has-img-msg) .retryfile img{
  width:16px !important;height:16px !important;
  margin-top:6px;
  vertical-align:middle;
}
/* Open / Download / Retry — text-link style, sits inline with size/status.
   NOTE: do NOT use !important on display — clickretry() in HtmlHelper.vb sets style.display='none'
   on .retryfile after click; cancelreceivingfile() / timeoutreceivingfile() set the downloadfile
   to 'inline'; etc. Forcing !important would defeat those state changes. */
.msg_body:not(.img-message):not(.has-img-msg) .retryfile,
.msg_body:not(.img-message):not(.has-img-msg) .downloadfile,
.msg_body:not(.img-message):not(.has-img-msg) .openfile{
  width:auto !important;height:auto !important;
  padding:0 !important;
  /*margin:0 0 0 8px !important;*/
  background:transparent !important;
  border-radius:0 !important;
  display:inline-block;
  line-height:18px !important;
  vertical-align:middle;
  float:left !important;
  white-space:nowrap;
}
/* History-cancelled/failed path: .retryfile / .openfile / .downloadfile are DIRECT children of
   .file_container/.file (sibling of .filename), with no .single_inline_block wrapper. After
   pbarSetup unwraps the nested .status, the layout becomes: [icon] filename / .status .openfile.
   Use float:left so .status + .openfile sit inline on row 2 next to each other (past the floated
   icon, under filename block). NOTE: do NOT use !important on display — clickretry() sets
   style.display='none' on .retryfile after click. */
.msg_body:not(.img-message):not(.has-img-msg) .file_container > .retryfile,
.msg_body:not(.img-message):not(.has-img-msg) .file > .retryfile,
.msg_body:not(.img-message):not(.has-img-msg) .file_container > .downloadfile,
.msg_body:not(.img-message):not(.has-img-msg) .file > .downloadfile,
.msg_body:not(.img-message):not(.has-img-msg) .file_container > .openfile,
.msg_body:not(.img-message):not(.has-img-msg) .file > .openfile{
  float:left !important;
  clear:none !important;
  display:inline-block;
  overflow:visible !important;
  margin:0 0 0 0px !important;
  vertical-align:baseline;
  width:auto !important;
}
.msg_body:not(.img-message):not(.has-img-msg) .retryfile .retryfilespan,
.msg_body:not(.img-message):not(.has-img-msg) .downloadfile .downloadfilespan,
.msg_body:not(.img-message):not(.has-img-msg) .downloadfile .autodownloadfile,
.msg_body:not(.img-message):not(.has-img-msg) .openfile .autodownloadfile,
.msg_body:not(.img-message):not(.has-img-msg) .openfile > span{
  font-size:12px !important;
  font-weight:600 !important;
  color:#0078ca !important;
  cursor:pointer;
  padding:0 !important;
}
body.dark-theme .msg_body:not(.img-message):not(.has-img-msg) .retryfile .retryfilespan,
body.dark-theme .msg_body:not(.img-message):not(.has-img-msg) .downloadfile .downloadfilespan,
body.dark-theme .msg_body:not(.img-message):not(.has-img-msg) .downloadfile .autodownloadfile,
body.dark-theme .msg_body:not(.img-message):not(.has-img-msg) .openfile .autodownloadfile,
body.dark-theme .msg_body:not(.img-message):not(.has-img-msg) .openfile > span{
  color:#60a5fa !important;
}
.msg_body:not(.img-message):not(.has-img-msg) .retryfile .retryfilespan:hover,
.msg_body:not(.img-message):not(.has-img-msg) .downloadfile .downloadfilespan:hover,
.msg_body:not(.img-message):not(.has-img-msg) .downloadfile .autodownloadfile:hover,
.msg_body:not(.img-message):not(.has-img-msg) .openfile .autodownloadfile:hover,
.msg_body:not(.img-message):not(.has-img-msg) .openfile > span:hover{
  text-decoration:underline !important;
}
.msg_body:not(.img-message):not(.has-img-msg) .openfile span.fsep,
.msg_body:not(.img-message):not(.has-img-msg) .downloadfile span.fsep,
.msg_body:not(.img-message):not(.has-img-msg) .retryfile span.fsep{
  display:inline-block !important;
  margin:0 6px !important;
  opacity:.6;
  font-weight:400 !important;
  vertical-align:baseline;
  color:inherit !important;
  padding:0 !important;
  min-width:4px;
  text-align:center;
}
/* Top-level fseps injected by JS (cancelreceivingfile, _ensureFsepBefore) as siblings of
   .status / .cancelled / .downloadfile / .openfile. These can be direct children of either
   .single_inline_block (FileWorker.vb live transfer path) or .file_container / .file
   (DefaultChatView.vb history-cancelled path). Without an explicit float, an inline fsep between
   two float:left siblings gets pushed to wherever the inline flow ends — visually showing AFTER
   the floats instead of between them. Float it so it joins the row. */
.msg_body:not(.img-message):not(.has-img-msg) .single_inline_block > span.fsep,
.msg_body:not(.img-message):not(.has-img-msg) .file_container > span.fsep,
.msg_body:not(.img-message):not(.has-img-msg) .file > span.fsep{
  float:left !important;
  display:inline-block !important;
  margin:0 6px !important;
  padding:0 !important;
  opacity:.6;
  font-weight:400;
  vertical-align:middle;
  line-height:18px !important;
  color:inherit !important;
  min-width:4px;
  text-align:center;
}
/* Cancelled status pill — inline-block so it sits on the same row as .retryfile / .downloadfile.
   NOTE: do NOT use !important on display — FileWorker.vb emits .cancelled with inline
   style=""display:none"" and JS toggles it via cancelreceivingfile() / timeoutreceivingfile().
   Forcing !important would make ""Cancelled"" appear during normal receive flow. */
.msg_body:not(.img-message):not(.has-img-msg) .cancelled{
  font-size:12px !important;
  color:inherit !important;
  opacity:.7;
  line-height:18px !important;
  display:inline-block;
  padding:0 !important;
  margin:0 !important;
  white-space:nowrap !important;
  vertical-align:middle;
  float:left !important;
}
.msg_body:not(.img-message):not(.has-img-msg) .cancelled .rc_status{
  font-size:12px !important;
  color:inherit !important;
  line-height:18px !important;
  display:inline !important;
  padding:0 !important;
}
/* Dot separator between Cancelled and Retry — pure CSS so we don't depend on extra DOM.
   NOTE: only for .retryfile — for .downloadfile, the JS cancelreceivingfile() in HtmlHelper.vb
   already DOM-injects an actual ")

        ' The stylesheet text is split here, at the point where a CSS comment refers to the dot
        ' that script inserts before .downloadfile. This span adds only its text to the returned
        ' string; its tag and attribute vanish when Value flattens the tree. The CSS comment
        ' therefore reads "already DOM-injects an actual · before .downloadfile".
        Dim spanElement As New XElement("span")
        ' The class attribute affects only the XML tree. It would show only if cssElement were
        ' serialized with ToString, never in the returned stylesheet.
        spanElement.Add(New XAttribute("class", "fsep"))
        ' This middle dot is the same glyph that the .cancelled + .retryfile:before rule in the
        ' next literal draws through content. The comment text and the rule therefore show
        ' matching separators.
        spanElement.Add("·")
        cssElement.Add(spanElement)

        ' The second literal holds the remaining rules, in this order. First, the :before dot,
        ' drawn only when .cancelled directly precedes .retryfile, because + matches only the
        ' adjacent sibling. Next come progress-meter sizing and hiding of br tags inside the card.
        ' Then the img-progress overrides pull the transfer block back into normal flow below an
        ' image while the class is present. After those, cancelled small-image cards are
        ' baseline-aligned, image containers become inline-block so absolute overlays anchor to
        ' the image box, and top spacing is set for a .starred that follows a .msg_body.
        cssElement.Add(" before .downloadfile, so a CSS :before
   would render a SECOND duplicate dot. */
.msg_body:not(.img-message):not(.has-img-msg) .cancelled + .retryfile:before{
  content:""·"";
  display:inline-block;
  margin:0 6px;
  opacity:.5;
  font-weight:700;
  vertical-align:middle;
}
/* Progress meter — slimmer + accent color. */
.msg_body:not(.img-message):not(.has-img-msg) .meter-container{
  padding:4px 8px 0 0 !important;
  display:inline-block;
}
.msg_body:not(.img-message):not(.has-img-msg) .meter-wrap,
.msg_body:not(.img-message):not(.has-img-msg) .meter-value{
  width:140px !important;
  height:6px !important;
  border-radius:3px !important;
}
.msg_body:not(.img-message):not(.has-img-msg) .meter-wrap{
  background-color:rgba(0,0,0,.10) !important;
}
body.dark-theme .msg_body:not(.img-message):not(.has-img-msg) .meter-wrap{
  background-color:rgba(255,255,255,.14) !important;
}
.msg_body:not(.img-message):not(.has-img-msg) .meter-value{
  background-color:#318ce7 !important;
}
/* Hide stray br tags that emit between filename and the link block. */
.msg_body:not(.img-message):not(.has-img-msg) .single_inline_block > br,
.msg_body:not(.img-message):not(.has-img-msg) .file_container > br,
.msg_body:not(.img-message):not(.has-img-msg) .file > br{display:none !important;}

/* ============ Image transfer in progress (.img-progress) ============
   FileWorker.vb adds 'img-progress' class to .single_inline_block while an image is uploading or
   downloading (line 832). Two pre-existing image-overlay rules need to be overridden during
   transfer so the progress bar flows BELOW the image rather than overlaying it:
   1. .msg_body.img-message .r_file_block_size at ~line 2660 — position:absolute; top:0;left:0;
      right:0;bottom:0 (the .single_inline_block.r_file_block_size IS the wrapper that gets
      .img-progress); break out of absolute so the block flows normally below the image.
   2. .msg_body .receiving / .sending at ~line 2677 — position:absolute; bottom:0; pull those
      back into normal flow too.
   Once transfer completes, JS strips .img-progress and both blocks return to their normal
   absolute-overlay positions for the completed-image hover style. */
.msg_body.img-message .r_file_block_size.img-progress,
.msg_body.img-message .s_file_block_size.img-progress,
.msg_body.has-img-msg .r_file_block_size.img-progress,
.msg_body.has-img-msg .s_file_block_size.img-progress{
  position:static !important;
  left:auto !important;right:auto !important;
  top:auto !important;bottom:auto !important;
  width:auto !important;height:auto !important;
  /* margin-left:48px lines the block (filename + progress bar) up with the floated icon's right
     edge: icon is 32px + 8px right-margin + 4px padding + 4px breathing room ≈ 48px. */
  margin:6px 0 0 35px !important;
  padding:0 !important;
  pointer-events:auto !important;
  display:block !important;
}
.msg_body .single_inline_block.img-progress .receiving,
.msg_body .single_inline_block.img-progress .sending{
  position:static !important;
  left:auto !important;right:auto !important;
  top:auto !important;bottom:auto !important;
  margin:6px 0 0 0 !important;
  padding:0 !important;
  pointer-events:auto !important;
}

/* Cancelled image card — baseline-align Cancelled / dot / Download on the same row.
   Without this, .cancelled (div), .fsep (span), and .downloadfile (div) each fall back to
   their default inline baseline, so ""Download"" drifts visibly above ""Cancelled"". Mirror the
   file-card normalization at BrowserHelper.vb:4495 (display:inline-block, line-height:18px,
   vertical-align:middle). Scoped to .has-img-msg so it only applies to small-image cards. */
.msg_body.has-img-msg .cancelled,
.msg_body.has-img-msg .downloadfile,
.message.has-img-msg .cancelled,
.message.has-img-msg .downloadfile{
  display:inline-block;
  line-height:18px !important;
  vertical-align:middle !important;
  padding:0 !important;
  margin:0 !important;
  white-space:nowrap !important;
}
.msg_body.has-img-msg .cancelled .rc_status,
.message.has-img-msg .cancelled .rc_status{
  font-size:12px !important;
  line-height:18px !important;
  display:inline !important;
  padding:0 !important;
}
.msg_body.has-img-msg .fsep,
.message.has-img-msg .fsep{
  display:inline-block !important;
  vertical-align:middle !important;
  line-height:18px !important;
  margin:0 6px !important;
  opacity:.5;
  font-weight:700;
}

/* ============ Compact view image bubble — fix .r_file_block_size overlay anchoring ============
   For image bubbles in compact view, .msg_body.img-message wraps a .single_inline element
   (legacy display:inline). The image-overlay CSS at BrowserHelper.vb:2604-2627 forces
   .single_inline to position:relative AND its child .r_file_block_size to absolute fill.
   But because .single_inline is still display:inline, its containing block for absolute children
   is the first line box — which means the .r_file_block_size overlay (containing filename +
   Open/Open Folder/Move on hover) anchors to the wrong place (typically top-right of the inline
   element box instead of covering the full image). Force inline-block so it has a proper
   containing block for the absolute overlay. Apply the same to .file (sent image) variant. */
.msg_body.img-message .single_inline,
.msg_body.has-img-msg .single_inline,
.msg_body.img-message .file_container,
.msg_body.has-img-msg .file_container,
.msg_body.img-message .file,
.msg_body.has-img-msg .file{
  display:inline-block !important;
  vertical-align:top !important;
  max-width:100% !important;
}

/* ============ Compact view starred message — amber edge accent ============
   The scanner in HtmlHelper.vb tags .msg_body with 'starred-msg' when followed by a visible .starred
   span (mirroring the bubble-view behavior). Apply an amber left/right border so the bubble reads
   as starred at a glance. Outgoing bubbles in compact view ARE NOT separated by my-message vs
   other-message class — both sides use .msg_body — so we apply a left accent uniformly. */
/*.msg_body.starred-msg{
  border-left:3px solid #ff9d2f;
  padding-left:9px !important;
  background:rgba(255,157,47,.05);
  border-radius:0 6px 6px 0;
}
body.dark-theme .msg_body.starred-msg{
  background:rgba(255,157,47,.08);
}*/
/* The legacy .starred span is already restyled to a glyph by GetNewBubbleHeaderCSS — nudge spacing
   so it sits flush to the right of the message bubble in compact view's left-to-right flow. */
.msg_body + .starred,
.msg_body ~ .starred{
  margin-top:4px !important;
}
                        ")

        ' XElement.Value concatenates the text of all descendant text nodes in document order, so
        ' the result is the first literal plus "·" plus the second literal, with no markup. It
        ' also returns characters unescaped. A selector such as ".file_container > img" keeps a
        ' literal >, whereas ToString would wrap the text in css tags and write the character as
        ' &gt;, which a stylesheet would not parse.
        Return cssElement.Value
    End Function

End Class
