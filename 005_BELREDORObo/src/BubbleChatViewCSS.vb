Imports OM.Common

Partial Public Class BubbleChatViewCSS
    Public Shared Function GetMainCSS() As String
        Dim mainCss As XElement = <css>
                                      .message {
                                      padding: 8px 16px;
                                      line-height: 20px;
                                      border-radius: 7px;
                                      margin-bottom: 3px;
                                      position: relative;
                                      clear:both;
                                      max-width: 85%;
                                      margin-top: 5px;
                                      white-space: normal; /* or initial */
                                      word-wrap: break-word;
                                      overflow-wrap: break-word;
                                      }
                                      .message:before{
                                      bottom: 100%;
                                      top:-19px;
                                      right:10px;
                                      border: solid transparent;
                                      content: " ";
                                      height: 0;
                                      width: 0;
                                      position: absolute;
                                      pointer-events: none;
                                      border-bottom-color: #B6DEFF;
                                      border-width: 0px;
                                      }
                                      .my-message {
                                      background: #B6DEFF;
                                      color: black;
                                      float:right;
                                      }
                                      .other-message {
                                      background: #B9F98E;
                                      color: black;
                                      float:left;
                                      }
                                      .other-message:before {
                                      border-bottom-color: #B9F98E;
                                      left:unset;
                                      left:10px;
                                      }
                                      .my-message.edge-free{
                                      border-top-right-radius:0px;
                                      }
                                      .other-message.edge-free{
                                      border-top-left-radius:0px;
                                      }
                                      .message a{
                                      /*color:#0066cc;*/
                                      color: #000000;
                                      text-decoration:underline;
                                      cursor:hand;
                                      }
                                      .msg_notify a{
                                      text-decoration: underline;
                                      cursor: pointer;
                                      }
                                      a.mention-user{
                                      display: inline-block;
                                      background-color:#009901;
                                      color:#ffffff !important;
                                      text-decoration:none;
                                      padding:2px;
                                      margin-top:3px;
                                      border-radius:5px;
                                      font-family: Segoe UI !important;
                                      font-size:10pt !important;
                                      }
                                      .message-data {
                                      clear:both;
                                      margin-bottom: 0px;
                                      margin-top: 0px;
                                      }
                                      .message-data-time {
                                      padding-left: 6px;
                                      color:#2f2f2f;
                                      font-size:11px;
                                      padding-left:0px;
                                      }
                                      .my-message .message-data-name{
                                      color:#000000;
                                      }
                                      .other-message .message-data-name{
                                      color:#000000;
                                      }
                                      .message-data-name{
                                      font-size:12px;
                                      font-weight:bold;
                                      }
                                      .other-message .message-data-time{
                                      color: rgba(0,0,0,0.8);
                                      }
                                      .other-message.loading {
                                      background-color:transparent;
                                      }
                                      .align-right {
                                      text-align: right;
                                      }
                                      .sep{
                                      display:none;
                                      padding-left: 7px;
                                      }
                                      .loading .status{
                                      top: 13px;
                                      left: 55px;
                                      }
                                      .message.error, .message.error .message-data-name, .message.error .message-data-time{
                                      color:white;
                                      }
                                      .link.more {
                                      position: absolute;
                                      bottom: -25px;
                                      }
                                      #obo-chat{
                                      padding-bottom:40px;
                                      }
                                      /*** Dark Theme ***/
                                      /*body.dark-theme .msg-row {
                                      border-bottom:solid 1px #fff;
                                      }
                                      body.dark-theme .msg-time {
                                      color: #757575;
                                      }*/
                                      body.dark-theme .other-message.loading {
                                      color:<%= FromColor(Template.FORE_COLOR) %>;
                                      }
                                      body.dark-theme .link.more {
                                      color: #8FC7FF;
                                      }
                                      /*** End Dark Theme ***/
                                      @media (min-width: 1000px) {
                                        .my-message {
                                        float: left;
                                        }
                                        .message-data-name {
                                        float:left;
                                        }
                                        .align-right {
                                        text-align:left;
                                        }
                                      }
                                    </css>

        ' Value joins all text inside the css element, including the literal's indentation, its
        ' line breaks and the evaluated colour, so the caller gets bare stylesheet text with no
        ' XML tags; the extra whitespace does not change how browsers read the CSS.
        Return mainCss.Value
    End Function


End Class
