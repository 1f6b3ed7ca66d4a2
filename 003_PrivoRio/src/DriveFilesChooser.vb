' Shows a pop-up picker that lists shared drive files and folders in an embedded browser and lets
' the user share one into the chat. On Load the page is built from generated HTML, styled and
' scripted, and then the first page of files is requested from the server. The reply arrives as a
' client message on another thread, is moved to the UI thread, and is turned into table rows
' through page script functions. The fields hold the current scope (user, room or all files, plus
' subfolder, search text and remote server) and a paging cursor; every request sends all of them.
' Changing scope, folder or search resets the cursor before the next request.
Imports System.Text
Imports System.IO
Imports System.Net
Imports System.Xml.Linq
Imports OM.User
Imports OM.Packet.protocol.client
Imports OM.OMDB.DTO
Imports OM.Common.Commands
Imports OM.Common.Template
Imports OM.Client
Imports OM.Common

Public Class DriveFilesChooser
    ''' <summary>
    ''' Script helper built with a reference to this form; it becomes the browser's
    ''' ObjectForScripting, so page calls to window.external go to it.
    ''' </summary>
    Private _fileScript As New ChatScriptHelper(Me)
    ''' <summary>
    ''' Paging cursor: FileKey of the last row received, sent with the next request so the server
    ''' can continue after it.
    ''' </summary>
    Private _lastMessageID As String
    ''' <summary>
    ''' ModifiedDate of the last row received, sent alongside _lastMessageID; ClearMessageIDsOnly
    ''' resets it to 1/1/1900.
    ''' </summary>
    Private _lastMessageDate As Date
    ''' <summary>
    ''' Page size sent with each request. A reply with fewer rows than this is taken to be the last
    ''' page.
    ''' </summary>
    Private _noOfRows As Int16 = 10
    Private _chatMaster As ChatMaster
    ''' <summary>
    ''' Row count of the last reply; -1 means nothing has been fetched yet for the current scope, so
    ''' GetDriveFilesFromServer always sends the first request.
    ''' </summary>
    Private _lastFilesCount As Int16 = -1
    Private _userKey As String
    Private _roomKey As String
    Private _searchValue As String
    ''' <summary>
    ''' Set only by ChangeRoom for the "All" menu entry; when True, each row shows the room and
    ''' folder it belongs to under its name.
    ''' </summary>
    Private _isAllFiles As Boolean
    Private _subFolder As String = String.Empty
    Private _orderBy As String = String.Empty
    Private _orderType As String = String.Empty
    ''' <summary>
    ''' Remote server of the selected room, looked up by SetRemoteServerID; 0 when no room is
    ''' selected.
    ''' </summary>
    Private _remoteServerID As Long
    ''' <summary>
    ''' Shape of the JSON body of a ListSharedFile reply; Json.NET fills DriveFiles from the
    ''' property of the same name.
    ''' </summary>
    Class DriveFilesResponse
        Public DriveFiles As List(Of DriveFile)
    End Class
    ''' <summary>
    ''' One row of a reply. A row with SubFolder set and FileName empty is a folder, not a file.
    ''' </summary>
    Class DriveFile
        Public Property UserID As Long
        Public Property RoomKey As String
        Public Property FileKey As String
        Public Property FileName As String
        Public Property FilePath As String
        Public Property SubFolder As String
        Public Property ModifiedBy As Long
        Public Property ModifiedDate As Date
        Public Property FileSize As Long?
        ''' <summary>
        ''' Nullable so a missing value in the JSON still deserializes; starts as False.
        ''' </summary>
        Public Property IsSharedAll As Boolean? = False
        Public Property CreatedName As String
        Public Property ModifiedName As String
    End Class
    ''' <summary>
    ''' Starts in "my files" scope: the current user's key is set and the room key is empty.
    ''' </summary>
    Sub New(ByVal cMaster As ChatMaster)
        InitializeComponent()
        _chatMaster = cMaster
        ' Placement comes from the chat window, given this form's own size.
        Location = cMaster.GetChatToolLocation(Width, Height)
        _userKey = UserServices.GetCurrentUser.Key
        _roomKey = String.Empty
    End Sub

    ''' <summary>
    ''' Setting a room switches the scope to that room and clears the user key, so requests are no
    ''' longer limited to the current user's files.
    ''' </summary>
    Public Property RoomKey As String
        Get
            Return _roomKey
        End Get
        Set(value As String)
            _roomKey = value
            _userKey = String.Empty
        End Set
    End Property

    ''' <summary>
    ''' The order matters: the document must exist before styles and script are injected. Handlers
    ''' are attached before the request so the reply is caught, and settings and the remote server
    ''' ID are loaded first because they are sent with the request.
    ''' </summary>
    Private Sub DriveFilesChooser_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            BrowserControlDocumentWrite()
            AssignStyleSheet(webDriveFile)
            AddHandlers()
            LoadSettings()
            SetRemoteServerID()
            GetDriveFilesFromServer()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub BrowserControlDocumentWrite()
        Try
            ' Writes the page only once; on later calls just the scripting object is ensured.
            If webDriveFile.Document Is Nothing Then
                Dim strHtml As String = String.Format("<html><body>{0}</body></html>", GetHtml())
                ' The page is written at once, so the document and its head element are available to
                ' AssignStyleSheet in the same Load call.
                webDriveFile.Navigate("about:blank")
                webDriveFile.Document.OpenNew(True)
                webDriveFile.Document.Write(strHtml)
            End If
            If webDriveFile.ObjectForScripting Is Nothing Then webDriveFile.ObjectForScripting = _fileScript
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the saved sort column and direction. The direction defaults to "desc" when no setting
    ''' is stored; the column stays empty if unset.
    ''' </summary>
    Private Sub LoadSettings()
        Try
            Dim lstSettings As List(Of Settings) = OMDB.GetSettingsValue(New String() {"DriveOrderBy", "DriveOrderType"}, False)
            If lstSettings IsNot Nothing AndAlso lstSettings.Count > 0 Then
                For Each adt As Settings In lstSettings
                    Select Case adt.Type
                        Case "DriveOrderBy"
                            _orderBy = adt.Value
                        Case "DriveOrderType"
                            _orderType = adt.Value
                    End Select
                Next
            End If
            If String.IsNullOrEmpty(_orderType) Then
                _orderType = "desc"
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Resets to 0 first, so a failed lookup or an empty room key leaves no ID from a previous
    ''' room.
    ''' </summary>
    Private Sub SetRemoteServerID()
        Try
            _remoteServerID = 0
            If Not String.IsNullOrEmpty(_roomKey) Then
                _remoteServerID = OMDB.GetChatRoomRemoteServerID(_roomKey)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Called with the mode and id of a filter menu entry. Mode "D" with key "M" gives the current
    ''' user's files; mode "D" with any other key (the "All" entry uses "A") sets _isAllFiles with
    ''' both keys empty; any other mode, such as "C" for rooms, uses key as the room key.
    ''' </summary>
    Public Sub ChangeRoom(ByVal mode As String, ByVal key As String)
        Try
            ' Clears folder, search and paging state so the new scope starts from its first page.
            ClearValues()
            Dim userKey As String = String.Empty
            Dim roomKey As String = String.Empty

            Select Case mode
                Case "D" 'Default
                    If key = "M" Then
                        userKey = UserServices.GetCurrentUser.Key
                    Else
                        _isAllFiles = True
                    End If
                Case Else
                    roomKey = key
            End Select
            _userKey = userKey
            _roomKey = roomKey
            SetRemoteServerID()
            GetDriveFilesFromServer()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Full reset of scope and paging. OpenSubFolder and SearchFile use ClearMessageIDsOnly
    ''' instead, keeping the user or room scope.
    ''' </summary>
    Private Sub ClearValues()
        Try
            _userKey = String.Empty
            _roomKey = String.Empty
            _subFolder = String.Empty
            _isAllFiles = False
            _remoteServerID = 0
            ClearMessageIDsOnly()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resets paging and search only. Setting _lastFilesCount to -1 lets the next
    ''' GetDriveFilesFromServer send a request even if the previous scope had run out of rows.
    ''' </summary>
    Private Sub ClearMessageIDsOnly()
        Try
            _lastFilesCount = -1
            _searchValue = String.Empty
            _lastMessageID = String.Empty
            _lastMessageDate = #1/1/1900#
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

#Region "Assign style sheet"
    ''' <summary>
    ''' Adds the base CSS as the first style sheet (index 0) and the page script to the head, then
    ''' applies the theme layer through AppendStyleSheet.
    ''' </summary>
    Private Sub AssignStyleSheet(ByVal wBrowser As WebBrowser)
        Try
            Dim name = wBrowser.Name
            Dim rules As String

            Dim ssheet As mshtml.IHTMLStyleSheet2
            Dim document2 As mshtml.IHTMLDocument2 = wBrowser.Document.DomDocument

            ssheet = document2.createStyleSheet("", 0)
            rules = HtmlHelper.GetSharedFilesCSS() & vbNewLine & HtmlHelper.GetButtonCSS()
            ssheet.cssText = rules
            'Create a script element and add javascript code 
            Dim head As HtmlElement = wBrowser.Document.GetElementsByTagName("head")(0)
            Dim script As HtmlElement = wBrowser.Document.CreateElement("script")
            Dim mshtmlScript As mshtml.IHTMLScriptElement = script.DomElement
            ' The script text goes through the MSHTML element, because HtmlElement offers no way
            ' to set a script's code.
            mshtmlScript.text = HtmlHelper.GetSharedFilesJS
            head.AppendChild(script)
            AppendStyleSheet(wBrowser)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Also run on each theme change. It sets the body class through page script (empty for the
    ''' light theme) and adds a style sheet at the end of the list, so its dark rules come after and
    ''' override the base sheet.
    ''' </summary>
    Private Sub AppendStyleSheet(ByVal wBrowser As WebBrowser)
        Try
            If wBrowser.Document Is Nothing Then Exit Sub
            Dim cls As String = String.Empty
            If Template.IS_DARK_THEME Then
                cls = "dark-theme"
            End If
            ' setbodyclassname comes from the script added in AssignStyleSheet, so this must run
            ' after that script is in the head.
            wBrowser.Document.InvokeScript("setbodyclassname", New String() {cls})
            Dim hddocument As mshtml.IHTMLDocument2 = wBrowser.Document.DomDocument

            Dim ssheet As mshtml.IHTMLStyleSheet2
            ssheet = hddocument.createStyleSheet("", hddocument.styleSheets.length)

            If Template.IS_DARK_THEME Then
                ssheet.cssText = HtmlHelper.GetSharedFilesThemeCss()
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Builds the filter menu items. Each item passes its mode and id to selectmenu: "D" with "M"
    ''' or "A" for the two fixed entries, and "C" with the room key for each chat room. These are
    ''' the same pairs ChangeRoom reads.
    ''' </summary>
    Private Function GetFilterHtml() As String
        Try
            Dim lstChatRooms As List(Of ChatRoomInfo) = UserServices.GetChatRooms
            Dim sbMenus As New StringBuilder
            With sbMenus
                .AppendFormat("<li id='li_{0}' class='spopover-item' mode='{2}' onclick='javascript: selectmenu(this, ""{2}"",""{0}"");'>{1}</li>", "M", ChangeLanguageForText("My"), "D")
                .AppendFormat("<li id='li_{0}' class='spopover-item bottom-sep' mode='{2}' onclick='javascript: selectmenu(this, ""{2}"",""{0}"");'>{1}</li>", "A", ChangeLanguageForText("All"), "D")
                For Each chatRoomItem As ChatRoomInfo In lstChatRooms
                    ' Room names are HTML-encoded; the room key is inserted as is into the id and
                    ' the onclick arguments.
                    .AppendFormat("<li id='li_{0}' class='spopover-item' mode='{2}' onclick='javascript: selectmenu(this, ""{2}"",""{0}"");'>#{1}</li>", chatRoomItem.ChatRoomKey, WebUtility.HtmlEncode(chatRoomItem.ChatRoomName), "C")
                Next
            End With
            Return sbMenus.ToString
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Builds the header bar (filter menu, search box, title) as one HTML string. Markup goes in as
    ''' CDATA and values as text nodes; XElement.Value joins all of their text unescaped, so the
    ''' result is plain markup with the values inserted at those points.
    ''' </summary>
    Private Function GetHeaderHtml()
        Try
            ' Images are embedded as source strings so the page needs no files on disk.
            Dim arrowImg As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.inbox_arrow, "inbox_arrow.png")
            Dim searchImg As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.search2_1, "search4.png")
            Dim searchImgh As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.search2_blue, "search4b.png")
            Dim closeImg As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.closes, "closegc.png")
            Dim closeImgh As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.closegc1, "closegc1.png")
            Dim style As String = String.Empty

            Dim x As New XElement("html")
            x.Add(New XCData(vbLf & "<div id='menu-header' class='menu-header'>" & vbLf &
                         "  <ul class='file-menu'>" & vbLf &
                         "    <li class=""file-menu-selected"" id=""lismenu"" style='display:none;' onclick='javascript: togglecontextfilemenu(""menus"", 24);'>" & vbLf &
                         "      <span class=""menu-name"">"))
            x.Add(ChangeLanguageForText("My"))
            x.Add(New XCData("</span>" & vbLf &
                         "      <img class=""menu-arrow"" src="""))
            x.Add(arrowImg)
            x.Add(New XCData(""" />" & vbLf &
                         "      <div class=""spopover left"" id=""au_menus"" style=""display: none;"">" & vbLf &
                         "        <div class=""spopover-content"">" & vbLf &
                         "          <ul class=""spopover-list"">" & vbLf &
                         "          "))
            ' The filter menu items go inside the popover list of the filter header item.
            x.Add(GetFilterHtml())
            x.Add(New XCData(vbLf &
                         "          </ul>" & vbLf &
                         "        </div>" & vbLf &
                         "      </div>" & vbLf &
                         "    </li>" & vbLf &
                         "    <li class='searchfile nomargin' id='searchfile' style='padding:3px 0px 2px 7px !important'><img id='searchimg'   title='"))
            x.Add(ChangeLanguageForText("Search Shared File"))
            x.Add(New XCData("' onmouseover='javascript:mouseoveroutdotimage(this,"""))
            x.Add(searchImgh)
            x.Add(New XCData(""");' onmouseout ='javascript:mouseoveroutdotimage(this,"""))
            x.Add(searchImg)
            x.Add(New XCData(""");' onclick=""javascript: togglesearchfile('t');"" src="""))
            x.Add(searchImg)
            x.Add(New XCData(" ""/></li>" & vbLf &
                         "    <li class='nomargin'>" & vbLf &
                         "      <div id='file-search' style='display:inline-block;'>" & vbLf &
                         "        <input type='text' id='file-search-box' placeholder='' onkeyup='javascript:onsearchkeyup(this,event)'" &
                         " onkeypress='javascript:onsearchkeypress(this, event);' onfocus='onsearchfocus();' onblur='onsearchblur()' />" &
                         vbLf &
                         "        <img class='search-close-icon' "))
            x.Add(" src=""")
            x.Add(closeImg)
            x.Add(""" ")
            x.Add(New XCData(" onclick='javascript:togglesearchfile(""c"");'" &
                         " title='close' onmouseover='javascript:mouseoveroutdotimage(this,"""))
            x.Add(closeImgh)
            x.Add(New XCData(""");' onmouseout ='javascript:mouseoveroutdotimage(this,"""))
            x.Add(closeImg)
            x.Add(New XCData(""");' />" & vbLf &
                         "      </div>" & vbLf &
                         "    </li>" & vbLf &
                         "  </ul>" & vbLf &
                         "  <div class='file-title'>"))
            x.Add(ChangeLanguageForText("Drive"))
            x.Add(New XCData("</div>" & vbLf &
                             "</div>" & vbLf &
                             "                             "))
            Return x.Value
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Page layout: header, an empty breadcrumb list, a fixed header table, and a scrolling body
    ''' table that ProcessSharedFiles fills one row at a time. The footer holds Cancel and a Share
    ''' Link button that starts disabled.
    ''' </summary>
    Private Function GetHtml()
        Try
            Dim sbHtml As New StringBuilder
            sbHtml.Append(GetHeaderHtml())
            sbHtml.Append("<div id='breadcrumb-container'>")
            sbHtml.Append("<ul id='breadcrumb' class='breadcrumb'></ul>")
            sbHtml.Append("</div>")
            sbHtml.Append("<div id='file-main' class='file-main'>")
            sbHtml.Append("<table cellspacing='0' cellpadding='0'>")
            sbHtml.Append("<thead>")
            sbHtml.Append("<tr>")
            sbHtml.AppendFormat("<td class='imgtype'>{0}</td>", ChangeLanguageForText("Type"))
            sbHtml.AppendFormat("<td class='fname'>{0}</td>", ChangeLanguageForText("Name"))
            sbHtml.AppendFormat("<td class='modifed-date'>{0}</td>", ChangeLanguageForText("Modified"))
            sbHtml.AppendFormat("<td class='file-size'>{0}</td>", ChangeLanguageForText("Size"))
            sbHtml.AppendFormat("<td class='modifed-by'>{0}</td>", ChangeLanguageForText("Modified by"))
            sbHtml.Append("</tr>")
            sbHtml.Append("</thead>")
            sbHtml.Append("</table>")
            ' Scrolling this div calls onscrolltoloadmorefiles, the page's way to ask for the next
            ' page.
            sbHtml.Append("<div id='file-list' onscroll='onscrolltoloadmorefiles(this);'>")
            sbHtml.Append("<table id='tblfilelist' cellspacing='0' cellpadding='0'>")
            sbHtml.Append("<tbody>")
            sbHtml.Append("</tbody>")
            sbHtml.Append("</table>")
            sbHtml.Append("</div>")
            sbHtml.Append("<div class='btn-container'>")
            ' window.external goes to the ObjectForScripting set in BrowserControlDocumentWrite.
            sbHtml.AppendFormat("<button class='btn btn-closed' type='button' onclick=""window.external.CloseDriveFiles();"">{0}</button>", ChangeLanguageForText("Cancel"))
            sbHtml.AppendFormat("<button id='btnsharelink' class='btn btn-success disabled' disabled onclick='assignfile();'>{0}</button>", ChangeLanguageForText("Share Link"))
            sbHtml.Append("</div>")
            sbHtml.Append("</div>")
            Return sbHtml.ToString
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function
    Private Sub OnThemeChange()
        Try
            AppendStyleSheet(webDriveFile)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Both are shared events, so RemoveHandlers on FormClosed has to detach them, or the closed
    ''' form would still be called.
    ''' </summary>
    Private Sub AddHandlers()
        Try
            AddHandler OM.Common.Template.OnThemeChange, AddressOf OnThemeChange
            AddHandler ExClient.Client.OnMessage, AddressOf OnThreadMessageReceived
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    Private Sub RemoveHandlers()
        Try
            RemoveHandler OM.Common.Template.OnThemeChange, AddressOf OnThemeChange
            RemoveHandler ExClient.Client.OnMessage, AddressOf OnThreadMessageReceived
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Client messages arrive off the UI thread; BeginInvoke moves the work onto the form's thread.
    ''' The Created check skips messages before the window handle exists, since BeginInvoke needs a
    ''' handle.
    ''' </summary>
    Private Sub OnThreadMessageReceived(ByVal sender As Object, ByVal msg As OM.Packet.protocol.client.Message)
        Try
            If Created Then Me.BeginInvoke(New MethodInvoker(Sub() OnMessageReceived(msg)))
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only ListSharedFile replies are handled; any other cmd value, including a missing attribute,
    ''' does nothing.
    ''' </summary>
    Public Sub OnMessageReceived(ByVal msg As OM.Packet.protocol.client.Message)
        Try
            Dim cmd As Commands.CAD
            If msg.HasAttribute("cmd") Then cmd = msg.GetAttribute("cmd")
            Select Case cmd
                Case Commands.CAD.ListSharedFile
                    ProcessSharedFiles(msg)
            End Select
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Appends one page of rows through the page's addrowfile function, then moves the paging
    ''' cursor and updates the load-more state and the breadcrumb. Rows are appended, so the caller
    ''' must clear the table for a new scope.
    ''' </summary>
    Private Sub ProcessSharedFiles(msg As OM.Packet.protocol.client.Message)
        Try
            Dim strRows As New StringBuilder
            Dim driveFilesResponse As New DriveFilesResponse
            ' In a room the shared-with-all flag is not sent to the page (empty string); elsewhere
            ' it comes from IsSharedAll.
            Dim isInRoom As Boolean = Not String.IsNullOrEmpty(_roomKey)
            driveFilesResponse = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DriveFilesResponse)(msg.Body)
            For Each sFile As DriveFile In driveFilesResponse.DriveFiles
                Dim strFolder As String = String.Empty
                Dim td1Html As String, td2Html As String, td3Html As String, td4Html As String, td5Html As String
                If Not String.IsNullOrEmpty(sFile.SubFolder) AndAlso String.IsNullOrEmpty(sFile.FileName) Then
                    ' Backslashes are doubled for folder rows so the path stays intact when the
                    ' page script uses it as a string literal.
                    strFolder = sFile.SubFolder.Replace("\", "\\")
                End If
                sFile.FilePath = String.Empty
                If Not String.IsNullOrEmpty(sFile.FileName) Then
                    ' Relative path built as owner\FileKey\FileName, where owner is UserID if
                    ' positive and RoomKey otherwise. For example UserID 42, key "k1", name
                    ' "a.txt" gives "42\k1\a.txt". Folder rows keep an empty path.
                    sFile.FilePath = Path.Combine(IIf(sFile.UserID > 0, sFile.UserID, sFile.RoomKey), sFile.FileKey, sFile.FileName)
                End If
                Dim createdDate As String = ToStandardDateString(sFile.ModifiedDate.ToLocalTime)
                Dim fSharedAll As String = String.Empty

                If Not isInRoom Then
                    fSharedAll = CBit(sFile.IsSharedAll)
                End If
                GetDriveFileHtml(sFile, td1Html, td2Html, td3Html, td4Html, td5Html)

                webDriveFile.Document.InvokeScript("addrowfile", New String() {td1Html, td2Html, td3Html, td4Html, td5Html, sFile.FilePath, strFolder, createdDate, fSharedAll, sFile.CreatedName})
            Next
            ' Example with page size 10: a reply of 10 rows allows another request, while 7 rows,
            ' or 0, makes GetDriveFilesFromServer send nothing more until the cursor is reset.
            _lastFilesCount = driveFilesResponse.DriveFiles.Count
            If driveFilesResponse.DriveFiles.Count > 0 Then
                ' The cursor moves only on a non-empty page; an empty page keeps the previous
                ' cursor.
                _lastMessageID = driveFilesResponse.DriveFiles(driveFilesResponse.DriveFiles.Count - 1).FileKey
                _lastMessageDate = driveFilesResponse.DriveFiles(driveFilesResponse.DriveFiles.Count - 1).ModifiedDate
            End If
            ' Load more is offered only when the reply filled a whole page, the same test
            ' GetDriveFilesFromServer uses.
            webDriveFile.Document.InvokeScript("showloadmore", New String() {CBit(driveFilesResponse.DriveFiles.Count >= _noOfRows)})
            webDriveFile.Document.InvokeScript("setbreadcrumbhtml", New String() {GetBreadCrumbHtml()})
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    Private Sub PrintHtml()
        Try
            Console.WriteLine(webDriveFile.Document.Body.InnerHtml)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the breadcrumb for _subFolder: a Home link, a link for each parent segment, and the
    ''' last segment as plain text. For "A\B\C" the links go to "", "A" and "A\B", and "C" is shown
    ''' as the current folder. No subfolder gives an empty breadcrumb.
    ''' </summary>
    Private Function GetBreadCrumbHtml() As String
        Try
            If String.IsNullOrEmpty(_subFolder) Then
                Return String.Empty
            End If
            Dim sbText As New StringBuilder
            Dim spt() As String = _subFolder.Split("\")
            Dim arrowImg As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.arrow_r_active_12, "arrow_r_active_12.png")
            Dim linkPath As String = String.Empty
            With sbText
                .Append("<li class='link' onclick='togglesearchfile(""f"",""")
                .Append("")
                .Append("")
                .Append(""")'>Home</li>")
                .AppendFormat("<li><img src='{0}' /></li>", arrowImg)
                ' Stops one short of the end; the last segment is written after the loop without a
                ' link.
                For i As Short = 0 To spt.Count - 2 'Since last indexs is the current folder
                    ' Builds each link path from the segments so far, so each link opens that
                    ' folder level.
                    linkPath = Path.Combine(linkPath, spt(i))
                    .AppendFormat("<li class='link' onclick='togglesearchfile(""f"",""{1}"")'>{0}</li>", WebUtility.HtmlEncode(spt(i)), EncodeJsStringAttribute(linkPath))
                    .AppendFormat("<li><img src='{0}' /></li>", arrowImg)
                Next
                .AppendFormat("<li class='last'>{0}</li>", WebUtility.HtmlEncode(spt(spt.Count - 1)))

                Return sbText.ToString
            End With
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Escapes a value for a JavaScript string that sits inside an HTML attribute: JS escaping
    ''' first, then HTML encoding, because the browser decodes the attribute before running the
    ''' script. Backslashes are replaced first so the backslashes added by later replacements are
    ''' not doubled again. Example: A\B becomes A\\B.
    ''' </summary>
    Private Shared Function EncodeJsStringAttribute(ByVal value As String) As String
        If value Is Nothing Then Return String.Empty
        Return WebUtility.HtmlEncode(value.Replace("\", "\\").Replace("""", "\""").Replace(vbCr, "\r").Replace(vbLf, "\n"))
    End Function

    ''' <summary>
    ''' Fills the first five table cells through ByRef: type icon, name (plus location in "All"
    ''' scope), modified time, size and modifier. Folder rows fill only the first two cells.
    ''' </summary>
    Private Function GetDriveFileHtml(ByVal sFile As DriveFile, ByRef td1Html As String, ByRef td2Html As String, ByRef td3Html As String, ByRef td4Html As String, ByRef td5Html As String) As String
        Try
            ' If the modifier is not a known local user, the name and photo stay empty.
            Dim localUser As UserInfo = UserServices.GetUser(sFile.ModifiedBy)
            Dim uName As String = String.Empty
            Dim uPhotoPath As String = String.Empty
            Dim fName As String = sFile.FileName
            Dim fPath As String = String.Empty
            Dim subFolderHtml As String = String.Empty
            If localUser IsNot Nothing Then
                uName = localUser.Name
                uPhotoPath = UserServices.GetUserPhotoPath(localUser, "")
            End If
            Dim extImg As String
            Dim isFolder As Boolean
            If Not String.IsNullOrEmpty(sFile.SubFolder) AndAlso String.IsNullOrEmpty(sFile.FileName) Then
                ' A folder row shows the last segment of its SubFolder path as its name.
                fName = Path.GetFileName(sFile.SubFolder)
                extImg = HtmlHelper.EmbedImageToSourcePath(My.Resources.folder_26, "folder_26")
                isFolder = True
            Else
                extImg = ImageHandler.GetExtensionImgString(sFile.FileName)
                fName = sFile.FileName
            End If
            Dim createdDate As Date = sFile.ModifiedDate.ToLocalTime

            td1Html = String.Format("<img src='{0}' />", extImg)
            ' In "All" scope files from many rooms and folders are mixed, so each row shows where
            ' it belongs under its name.
            If _isAllFiles Then
                If Not String.IsNullOrEmpty(sFile.SubFolder) OrElse Not String.IsNullOrEmpty(sFile.RoomKey) Then
                    subFolderHtml = String.Format("<br /><span class='sub-folder'>{0}</span>", WebUtility.HtmlEncode(GetBreadCrumbsWithParent(sFile.RoomKey, sFile.SubFolder)))
                End If
            End If
            td2Html = String.Format("<div class='fname'>{0}{1}</div>", WebUtility.HtmlEncode(fName), subFolderHtml)
            td3Html = String.Empty
            td4Html = String.Empty
            td5Html = String.Empty
            If Not isFolder Then
                td3Html = String.Format("{0}", ToShortDateTimeFormat2(createdDate))
                ' Size is shown only when positive; a missing (null) size counts as not positive
                ' and leaves the cell empty.
                If sFile.FileSize > 0 Then td4Html = HRSize(sFile.FileSize)
                td5Html = String.Format("<div class='modifed-by'><img class='circle-photo' src='{1}' /> {0}</div>", WebUtility.HtmlEncode(uName), uPhotoPath)
            End If

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Joins the room name and the folder path with " &gt; ". For room "Sales" and folder "A\B"
    ''' this gives "Sales &gt; A &gt; B"; with no room the format gives "  A &gt; B", which Trim
    ''' turns into "A &gt; B".
    ''' </summary>
    Private Function GetBreadCrumbsWithParent(ByVal roomKey As String, ByVal subFolder As String) As String
        Try
            Dim spt As String = String.Empty
            If Not String.IsNullOrEmpty(roomKey) Then
                spt = UserServices.GetChatRoomName(roomKey)
            End If
            If Not String.IsNullOrEmpty(subFolder) Then
                spt = String.Format("{0} {1} {2}", spt, IIf(Not String.IsNullOrEmpty(spt), ">", ""), subFolder.Replace("\", " > ")).Trim
            End If
            Return spt
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Sends the next page request for the current scope and cursor, unless the last reply showed
    ''' that no rows are left. Both Load and the scope-changing methods call this after resetting
    ''' state.
    ''' </summary>
    Public Sub GetDriveFilesFromServer()
        Try
            ' -1 means no reply yet, so the first request always goes out.
            If _lastFilesCount <> -1 Then
                If _lastFilesCount = 0 OrElse _lastFilesCount < _noOfRows Then Exit Sub
            End If
            Actions.SendDriveFileRequest(_lastMessageID, _lastMessageDate, _noOfRows, _userKey, _roomKey, _searchValue, _subFolder, _orderBy, _orderType, _remoteServerID)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    Private Sub DriveFilesChooser_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        Try
            RemoveHandlers()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The picker closes as soon as it loses activation or focus, or Escape is pressed, so it acts
    ''' as a transient pop-up.
    ''' </summary>
    Private Sub DriveFilesChooser_Deactivate(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Deactivate
        CloseDriveFiles()
    End Sub
    Private Sub DriveFilesChooser_LostFocus(sender As Object, e As EventArgs) Handles Me.LostFocus
        CloseDriveFiles()
    End Sub
    Private Sub webDriveFile_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles webDriveFile.PreviewKeyDown
        If e.KeyCode = Keys.Escape Then
            CloseDriveFiles()
        End If
    End Sub
    ''' <summary>
    ''' Closes and disposes the form, then puts focus back in the chat's send box. The chat master
    ''' fields are still read after Dispose, but they belong to the other form.
    ''' </summary>
    Public Sub CloseDriveFiles()
        Try
            ' Clears the active key through ActiveChatHelper before closing.
            ActiveChatHelper.ClearActiveKey()
            Close()
            Dispose(True)
            If _chatMaster IsNot Nothing Then
                _chatMaster.webChat.Focus()
                _chatMaster.txtSend.Focus()
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hands the chosen file's name, path, date and creator name to the chat window's reply
    ''' preview, then closes the picker.
    ''' </summary>
    Public Sub AssignFile(ByVal fName As String, ByVal fPath As String, ByVal fDate As String, ByVal createdName As String)
        Try
            _chatMaster.ShowReplyMessage("3", fName, fPath, fDate, True, False, "", "", False, False, False, "")
            CloseDriveFiles()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Keeps the user or room scope but restarts paging. It also clears any search text, so the
    ''' folder opens unfiltered.
    ''' </summary>
    Public Sub OpenSubFolder(subFolder As String)
        Try
            ClearMessageIDsOnly()
            _subFolder = subFolder
            GetDriveFilesFromServer()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Keeps scope and subfolder, resets the cursor, and then sets the new search text, so results
    ''' start from the first page.
    ''' </summary>
    Public Sub SearchFile(ByVal searchVal As Object)
        Try
            ClearMessageIDsOnly()
            _searchValue = searchVal
            GetDriveFilesFromServer()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
End Class
