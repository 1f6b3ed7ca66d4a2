Namespace Common
    ''' <summary>
    ''' A slim scroll bar for HTML pages: the page lists its scrolling boxes through
    ''' window.SLIM_FINDER (returning {el, narrow} items) and calls slimbarpoll(); each box gets a
    ''' thin rail after it whose thumb follows and drags the box's scroll position.
    ''' </summary>
    Public NotInheritable Class SlimScrollBarHtml
        Private Sub New()
        End Sub

        ''' <summary>Hides the native bar of the boxes and shows the rail while hoverSelector matches.</summary>
        Public Shared Function GetCSS(scrollSelector As String, hoverSelector As String, narrow As Boolean) As String
            Dim width = If(narrow, 4, 6)
            Return scrollSelector & " { -ms-overflow-style: none; scrollbar-width: none; } " &
                   ".slim-rail { position: absolute; width: " & width & "px; opacity: 0; transition: opacity .2s; z-index: 10; } " &
                   ".slim-rail.narrow { width: 4px; } " &
                   ".slim-thumb { position: absolute; left: 0; right: 0; border-radius: 3px; background-color: rgba(128,128,128,.6); cursor: pointer; } " &
                   hoverSelector & ", .slim-rail.on:hover, .slim-rail.drag { opacity: 1; }"
        End Function

        Public Shared Function GetJS() As String
            Return "
function slimbarattach(el, narrow) {
  if (el.slimRail) return el.slimRail;
  var rail = document.createElement('div'); rail.className = 'slim-rail' + (narrow ? ' narrow' : '');
  var thumb = document.createElement('div'); thumb.className = 'slim-thumb'; rail.appendChild(thumb);
  el.parentNode.insertBefore(rail, el.nextSibling);
  thumb.onmousedown = function (e) {
    e = e || window.event; var startY = e.clientY, startTop = el.scrollTop; rail.className += ' drag';
    document.onmousemove = function (m) { m = m || window.event; el.scrollTop = startTop + (m.clientY - startY) * el.scrollHeight / el.clientHeight; };
    document.onmouseup = function () { document.onmousemove = null; document.onmouseup = null; rail.className = rail.className.replace(' drag', ''); };
    return false;
  };
  el.slimRail = rail; return rail;
}
function slimbarupdate(el, narrow) {
  var rail = slimbarattach(el, narrow), thumb = rail.firstChild;
  var on = el.scrollHeight > el.clientHeight + 1;
  rail.className = rail.className.replace(' on', '') + (on ? ' on' : '');
  rail.style.top = el.offsetTop + 'px'; rail.style.left = (el.offsetLeft + el.offsetWidth - rail.offsetWidth - 1) + 'px';
  rail.style.height = el.clientHeight + 'px';
  if (!on) { thumb.style.height = '0px'; return; }
  var h = Math.max(20, el.clientHeight * el.clientHeight / el.scrollHeight);
  thumb.style.height = h + 'px';
  thumb.style.top = ((el.clientHeight - h) * el.scrollTop / (el.scrollHeight - el.clientHeight)) + 'px';
}
function slimbarpoll() {
  var list = window.SLIM_FINDER ? window.SLIM_FINDER() : [];
  for (var i = 0; i < list.length; i++) { try { slimbarupdate(list[i].el, list[i].narrow); } catch (e) { } }
  setTimeout(slimbarpoll, 250);
}
"
        End Function
    End Class
End Namespace
