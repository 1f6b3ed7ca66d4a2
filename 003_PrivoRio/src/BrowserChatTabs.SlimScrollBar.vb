Imports OM.Common

Partial Public Class BrowserChatTabs
    Implements IChatTabs

    ''' <summary>The slim scroll bar styles of the chat document, in the current theme.</summary>
    Public Function GetSlimScrollBarCSS() As String Implements IChatTabs.GetSlimScrollBarCSS
        Return HtmlHelper.GetLightDocumentSlimScrollBarCSS(Template.IS_DARK_THEME)
    End Function

End Class
