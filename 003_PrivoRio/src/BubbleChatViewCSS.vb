Imports OM.Common

''' <summary>
''' The bubble view's style sheets. GetMainCSS is in the Obo plug-in's BubbleChatViewCSS.vb, built
''' into this project as well (see PrivoRio.vbproj); the other sheets are here.
''' </summary>
Partial Public Class BubbleChatViewCSS

    ''' <summary>Browser defaults cleared, so every sheet starts from the same base.</summary>
    Public Shared Function GetResetCSS() As String
        Return "html,body,div,span,p,pre,ul,li,img,table,td{margin:0;padding:0;border:0;}ul{list-style:none;}img{vertical-align:middle;}"
    End Function

    ''' <summary>Files look the same in both views.</summary>
    Public Shared Function GetFileCSS() As String
        Return DefaultChatViewCSS.GetFileCSS()
    End Function

    ''' <summary>Colours of the current theme: page and text.</summary>
    Public Shared Function GetThemeCSS() As String
        Return String.Format("body{{background-color:{0};color:{1};}}", Modcommon.FromColor(Template.CHAT_BG_COLOR), Modcommon.FromColor(Template.FORE_COLOR))
    End Function

    ''' <summary>The member's photo beside his messages in a group chat.</summary>
    Public Shared Function GetGroupChatUserProfileCSS() As String
        Return ".gc-user-photo{width:28px;height:28px;border-radius:14px;float:left;margin:2px 6px 0 0;}"
    End Function

    ''' <summary>Wider bubbles on large screens.</summary>
    Public Shared Function GetBigMonitorCSS() As String
        Return "@media (min-width:1400px){.message{max-width:70%;}}"
    End Function

    ''' <summary>The log window shows every message full width, with no animation.</summary>
    Public Shared Function GetViewlogCSS() As String
        Return ".viewlog .message{max-width:100%;}.viewlog .animated{animation:none;}"
    End Function

End Class
