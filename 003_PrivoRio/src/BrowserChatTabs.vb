Imports PrivoRio.Common.MessageProperties
Imports PrivoRio.Server.DataAccess
Imports PrivoRio.Interface

Partial Public Class BrowserChatTabs
    Implements IChatTabs
    Public IBROWSER_WINDOW_VIEW As IBrowserWindowView
    Private _groupChatTempUsers As New List(Of GroupChatTempUser)()
    Private ReadOnly _lock As Object = New Object()

    Public Sub New()
        ' Sets the view and the registry of open chats during construction, before any caller can use them.
        BrowserChatCollection.Init()
        Init()
    End Sub

    Public Sub Init() Implements IChatTabs.Init
        ' True picks the tabbed view, otherwise pop-up windows; calling Init again replaces
        ' the current view.
        If Modcommon.DEFAULTVIEW Then
            IBROWSER_WINDOW_VIEW = New BrowserTabbedWindowView()
            Return
        End If
        IBROWSER_WINDOW_VIEW = New BrowserPopupWindowView()
    End Sub
End Class
