''' <summary>
''' Styles of the compact chat view (DefaultChatView): name line, message body, matched log
''' rows, sources and links, in the same XML-literal form as BubbleChatViewCSS.
''' </summary>
Public Class DefaultChatViewCSS
    Public Shared Function GetMainCSS() As String
        Dim mainCss As XElement = <css>
                                      body { margin: 0; font-family: Segoe UI, Arial, sans-serif; font-size: 13px; overflow: hidden; }
                                      .panel-body { overflow-y: auto; overflow-x: hidden; padding: 0 10px; }
                                      .name-panel { padding: 8px 10px; }
                                      .name-panel .name { font-weight: bold; font-size: 15px; }
                                      .status-icon { width: 8px; height: 8px; border-radius: 4px; margin: 5px 6px 0 0; }
                                      .online-icon { background-color: #3cb371; }
                                      .offline-icon { background-color: #a0a0a0; }
                                      .pull-left { float: left; }
                                      .model-sep, .model { margin-left: 6px; color: #808080; }
                                      .chat-top-icons ul { list-style: none; margin: 0; padding: 0; float: right; }
                                      .chat-top-icons li { display: inline-block; cursor: pointer; margin-left: 8px; }
                                      .nloading { margin-top: 8px; }
                                      .currentusernickname, .nickname { font-weight: bold; margin-right: 6px; }
                                      .msg_time, .msg-time { color: #808080; font-size: 11px; }
                                      .sep { clear: both; }
                                      .bubble-emotion { float: left; width: 14px; }
                                      .msg_body { margin-left: 16px; }
                                      .msg_body pre { margin: 2px 0; white-space: pre-wrap; word-wrap: break-word; font-family: inherit; }
                                      .msg_body.error { color: #d9534f; }
                                      .msg_body.loading { color: #808080; font-style: italic; }
                                      .md-formatted pre { white-space: normal; }
                                      .msg-row { padding: 3px 0; border-bottom: 1px dotted #c0c0c0; }
                                      .msg_content { display: inline; }
                                      .link { color: #1e90ff; cursor: pointer; }
                                      .link.more { margin-top: 4px; }
                                      .source { margin-top: 4px; color: #808080; }
                                      .source img { width: 14px; height: 14px; vertical-align: middle; }
                                      .cursor { cursor: pointer; }
                                      .margin-left-0 { margin-left: 0; }
                                      .sample-link { color: #1e90ff; cursor: pointer; display: block; }
                                      .just-notify { display: none; position: fixed; bottom: 10px; left: 10px; right: 10px; padding: 6px; text-align: center; background-color: #333; color: #fff; }
                                      .prev-loader { text-align: center; color: #808080; }
                                  </css>
        Return mainCss.Value
    End Function
End Class
