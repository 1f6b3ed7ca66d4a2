Namespace Common

    ''' <summary>Script pieces the chat tabs page shares.</summary>
    Public NotInheritable Class ChatGuiHelper

        ''' <summary>The scrolling functions the client calls on the chat page (scrolltoelement, scrolltobottombody, scrolltotop).</summary>
        Public Shared Function GetScrollJs() As String
            Return "function scrolltoelement(id){var e=document.getElementById(id);if(e){e.scrollIntoView();}}" &
                   "function scrolltobottombody(key){var b=document.getElementById('cb_'+key)||document.body;b.scrollTop=b.scrollHeight;}" &
                   "function scrolltobottombodyclick(key){scrolltobottombody(key);}" &
                   "function scrolltotop(key){var b=document.getElementById('cb_'+key)||document.body;b.scrollTop=0;}"
        End Function

    End Class

End Namespace
