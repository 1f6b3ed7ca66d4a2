Imports System.Drawing
Imports System.IO
Imports System.Media
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports System.Web
Imports System.Windows.Forms
Imports NAudio.Wave
Imports OM.Common
Imports OM.File
Imports OM.OMDB

''' <summary>
''' Drives one file transfer's entry in a log view form. The constructor builds the sending or
''' receiving HTML block and inserts it into the form's web view. It saves a log row and starts,
''' accepts or times the transfer. The handlers it attaches then push progress, status, size and the
''' final outcome into page scripts. Completion or a failure detaches everything again.
''' </summary>
Friend NotInheritable Class ViewLogFileWorker
	Private _fchat As frmViewLog
	Dim _filechat As New FileTransfer
	''' <summary>
	''' Set to True once a receive-side completion has been handled.
	''' </summary>
	Dim _fileReceived As Boolean = False
	Dim _fromDisplayname As String
	Dim _isImageFile As Boolean
	Dim _isAudioFile As Boolean
	Dim _createdTime As DateTime
	''' <summary>
	''' Used as the conversation key in log lookups and retry/download links; a key containing
	''' "conference" also makes the HTML builders fill in profile HTML.
	''' </summary>
	Public ChatKey As String
#Region "File Progressing"
	''' <summary>
	''' Shared by all instances, so only one worker at a time inserts its block into a log view.
	''' </summary>
	Private Shared ReadOnly _lock As New Object


	''' <summary>
	''' A created time still at the 1/1/1900 default is replaced by Now. The username and profile
	''' strings are filled ByRef by the HTML builders and then handed to the form.
	''' </summary>
	Public Sub New(chatform As frmViewLog, flchat As FileTransfer, cKey As String, Optional fromDisplayname As String = "", Optional isPendingFile As Boolean = False, Optional createdTime As DateTime = #1/1/1900#)
		Try
			' Registers this worker under the transfer's Hash; RemoveFileHandler removes it under
			' the same key. Any exception from registering is ignored so construction continues.
			Try
				Util.FileWorkers.Add(flchat.Hash, Me)
			Catch ex As Exception
			End Try
			_fchat = chatform
			_filechat = flchat
			_fromDisplayname = fromDisplayname
			If createdTime.Year = 1900 Then createdTime = Now
			_createdTime = createdTime
			ChatKey = cKey

			' These four subscriptions are the only path by which transfer events reach the view;
			' RemoveFileHandler detaches exactly these four.
			AddHandler flchat.FileProgress, AddressOf OnFileProgress
			AddHandler flchat.FileCompleted, AddressOf OnFileCompleted
			AddHandler flchat.FileStatus, AddressOf OnFileStatusChange
			AddHandler flchat.FileSize, AddressOf OnFileSize

			Dim currMessageUniqueID As Int16 = 0
			Dim body = String.Empty

			Dim username, profile As String

			profile = String.Empty

			' Audio is tested only when the name is not an image, so at most one of the two flags
			' is True.
			_isImageFile = ImageHandler.IsValidImageExtension(_filechat.FileName)
			If _isImageFile = False Then
				_isAudioFile = ImageHandler.IsAudioFile(_filechat.FileName)
			End If

			Dim types As String
			Dim logCanSave As Boolean
			Dim sending As Boolean
			Dim add_but As Boolean
			' Pending files (isPendingFile True) get no HTML, no log save and no accept or timer;
			' only the direction code is recorded.
			If _filechat.FType = FileType.Send Then
				types = "S"
				UserID(_filechat._to)
				If isPendingFile = False Then
					logCanSave = True
					' add_but is passed to SaveLog and is True only for one-to-one sends, not chat
					' rooms or group files.
					If flchat.IsChatRoom = False AndAlso flchat.IsGroupFile = False Then
						add_but = True
					End If
					body &= FileUploadHTMLCode(createdTime, username, profile)
					sending = True
				End If
			Else
				UserID(_filechat._from)
				types = "R"
				If isPendingFile = False Then
					logCanSave = True
					body &= FileUploadReceiveHTMLCode(createdTime, username, profile)
				End If
			End If

			' Body is empty for pending files or when a builder caught an exception, and then
			' nothing is inserted or sent.
			If String.IsNullOrEmpty(body) = False Then

				SyncLock _lock
					' Content is inserted only for download, retry or server-down transfers. With
					' a MessageID it goes into element c_<MessageID>, otherwise into c_<SaveHash>
					' together with the name and profile HTML.
					If _filechat.IsDownloadFile OrElse _filechat.IsRetryFile OrElse _filechat.IsServerDownFile Then

						If _fchat IsNot Nothing Then

							If String.IsNullOrEmpty(_filechat.MessageID) = False Then
								_fchat.LoadContentToElement(String.Format("c_{0}", _filechat.MessageID), String.Format("c_{0}", _filechat.SaveHash), body, _isImageFile, _filechat.FileDescription)
							Else
								_fchat.LoadContentToElementWithNameHTML(String.Format("c_{0}", _filechat.SaveHash), body, username, profile, _isImageFile, _filechat.FileDescription)
							End If
						End If
					End If
				End SyncLock
				' Pending window messages are pumped after the insert and before a send starts via
				' ThreadSendSiIq.
				Application.DoEvents()
				If sending Then
					flchat.ThreadSendSiIq()
				End If

			End If

			If logCanSave Then
				Dim cLog As String = "Pending"
				' The log status is "offline" when the client is not authenticated, or when a chat
				' room transfer runs on a peer client; otherwise it is "Pending".
				If ExClient.Client.Authenticated = False OrElse (flchat.IsChatRoom AndAlso ExClient.Client.IsPeerClient) Then cLog = "offline"
				_filechat.SaveLog(cLog, currMessageUniqueID, createdTime, add_but)
			End If

			' A new incoming file is accepted at once if the client is active, or if a form exists
			' and the transfer is a room or group file. Otherwise StartTimer(False) is called
			' instead.
			If types = "R" AndAlso isPendingFile = False Then
				If ExClient.Client.IsActive OrElse (_fchat IsNot Nothing AndAlso (flchat.IsChatRoom OrElse flchat.IsGroupFile)) Then
					_filechat.Acceptfile()
				Else
					_filechat.StartTimer(False)
				End If
			End If


		Catch ex As Exception
			LogData(ex)
		End Try
	End Sub

	Delegate Sub InvokeProgressCallback(progress As Integer)

	''' <summary>
	''' Runs on the transfer's thread and re-invokes itself on the form's UI thread through a
	''' delegate. The page is sent the transfer's PProgress value, not the progress argument.
	''' </summary>
	Private Sub OnFileProgress(progress As Int16)
		Try
			If _fchat.InvokeRequired Then
				Dim d As New InvokeProgressCallback(AddressOf OnFileProgress)
				_fchat.Invoke(d, New Object() {progress})

			Else
				' Window messages are pumped only on every fifth value (0, 5, 10, …) to keep the
				' UI responsive without pumping on every event.
				If progress Mod 5 = 0 Then Application.DoEvents()

				' If the form is gone, this worker detaches itself so later events stop arriving.
				If _fchat.IsDisposed Then
					RemoveFileHandler()
					Exit Sub
				End If

				_fchat.webViewLog.Document.InvokeScript("fileprogress", New String() {_filechat.Hash, _filechat.PProgress})
			End If
		Catch ex As Exception
			' A disposed form can also surface as an exception during Invoke; that message text
			' triggers the same detach, while other errors are dropped.
			If ex.Message.Contains("Cannot access a disposed object") Then
				RemoveFileHandler()
			End If
		End Try
	End Sub

	Delegate Sub InvokeStatusChangeCallback(status As String)
	''' <summary>
	''' Exits before marshaling when the form is missing or disposed. It forwards the status text
	''' unchanged to the page's filestatus script with the transfer Hash.
	''' </summary>
	Private Sub OnFileStatusChange(status As String)
		Try
			If _fchat Is Nothing OrElse _fchat.IsDisposed Then Exit Sub
			If _fchat.InvokeRequired Then
				Dim d As New InvokeStatusChangeCallback(AddressOf OnFileStatusChange)
				_fchat.Invoke(d, New Object() {status})
			Else

				_fchat.webViewLog.Document.InvokeScript("filestatus", New String() {_filechat.Hash, status})
			End If

		Catch ex As Exception
			LogData(ex)
		End Try
	End Sub

	Delegate Sub InvokeFizeSizeChangeCallback(size As Long)

	''' <summary>
	''' Formats the byte count with HRSize on the UI thread and passes that text to the page's
	''' updatefilesize script.
	''' </summary>
	Private Sub OnFileSize(size As Long)
		Try
			If _fchat.IsDisposed Then Exit Sub
			If _fchat.InvokeRequired Then

				Dim d As New InvokeFizeSizeChangeCallback(AddressOf OnFileSize)
				_fchat.Invoke(d, New Object() {size})

			Else
				Dim strSize = HRSize(size)
				_fchat.webViewLog.Document.InvokeScript("updatefilesize", New String() {_filechat.Hash, strSize})


			End If
		Catch ex As Exception
			LogData(ex)
		End Try
	End Sub
	''' <summary>
	''' Undoes everything the constructor registered and also drops the SaveHash entry from
	''' ViewLogDownloadFileHelper. Exceptions are swallowed so cleanup never throws to the event
	''' source.
	''' </summary>
	Private Sub RemoveFileHandler()
		Try
			RemoveHandler _filechat.FileProgress, AddressOf OnFileProgress
			RemoveHandler _filechat.FileCompleted, AddressOf OnFileCompleted
			RemoveHandler _filechat.FileStatus, AddressOf OnFileStatusChange
			RemoveHandler _filechat.FileSize, AddressOf OnFileSize
			Util.FileWorkers.Remove(_filechat.Hash)
			ViewLogDownloadFileHelper.RemoveFile(_filechat.SaveHash)
		Catch ex As Exception

		End Try
	End Sub

	Delegate Sub InvokeCompletedCallback()

	''' <summary>
	''' Chooses one final page script per outcome, checked in a fixed order. On the sending side the
	''' order is TimeOut, NoDevicesFound, LargerFile, Failed, Cancelled, then success; the receiving
	''' side uses the same order without NoDevicesFound. The worker is detached afterwards, and also
	''' when an exception occurs, so it handles at most one completion.
	''' </summary>
	Private Sub OnFileCompleted()
		Try
			If _fchat.InvokeRequired Then

				Dim d As New InvokeCompletedCallback(AddressOf OnFileCompleted)
				_fchat.Invoke(d)
			Else

				Dim body As New StringBuilder

				Dim extends = ICHAT_TABS.GetExtendsArg(ChatKey)
				Dim status_alert = String.Empty
				If _filechat.FType = FileType.Send Then
					UserID(_filechat._to)
					If _filechat.TimeOut Then
						' The third argument is CBit of Not IsRetryFile, so an original send and a
						' retried send are reported differently to the timeout script.
						_fchat.webViewLog.Document.InvokeScript("timeoutsendingfile", New String() {_filechat.Hash, "Timeout", CBit(Not _filechat.IsRetryFile), status_alert})
					ElseIf _filechat.NoDevicesFound Then
						' Without an error message the text "No Device Found" is used. When a
						' message already exists, " status-alert" is passed along with it.
						If String.IsNullOrEmpty(_filechat.ErrorMessage) Then
							_filechat.ErrorMessage = "No Device Found"
						Else
							status_alert = " status-alert"
						End If
						_fchat.webViewLog.Document.InvokeScript("timeoutsendingfile", New String() {_filechat.Hash, _filechat.ErrorMessage, CBit(Not _filechat.IsRetryFile), status_alert})
					ElseIf _filechat.LargerFile Then
						If String.IsNullOrEmpty(_filechat.ErrorMessage) Then
							_filechat.ErrorMessage = "Denied: Larger File Size"
						End If
						' Larger-file denials pass the fixed value 2 as the third script argument
						' and plain failures pass 0.
						_fchat.webViewLog.Document.InvokeScript("timeoutsendingfile", New String() {_filechat.Hash, _filechat.ErrorMessage, 2, status_alert})
					ElseIf _filechat.Failed Then
						_fchat.webViewLog.Document.InvokeScript("timeoutsendingfile", New String() {_filechat.Hash, "Failed", 0, status_alert})
					ElseIf _filechat.Cancelled Then
						_fchat.webViewLog.Document.InvokeScript("cancelsendingfile", New String() {_filechat.Hash})
					Else
						' A successful send reports both Hash and SaveHash. Audio additionally
						' gets player HTML built from the file URI with apostrophes converted.
						_fchat.webViewLog.Document.InvokeScript("sentfile", New String() {_filechat.Hash, _filechat.SaveHash})
						If _isAudioFile Then
							Dim audioHTML As String = HtmlHelper.GetAudioHTML(ConvertApostrophe(New Uri(_filechat.GetFullPath(_filechat.CreatedTime), True).AbsoluteUri))
							_fchat.webViewLog.Document.InvokeScript("showaudiofile", New String() {_filechat.Hash, audioHTML})
						End If

					End If
				Else

					UserID(_filechat._from)
					' Marks the receive-side completion before the outcome branches run.
					_fileReceived = True
					If _filechat.TimeOut Then
						_fchat.webViewLog.Document.InvokeScript("timeoutreceivingfile", New String() {_filechat.Hash, "Timeout", CBit(Not _filechat.IsDownloadFile)})
					ElseIf _filechat.LargerFile Then
						If String.IsNullOrEmpty(_filechat.ErrorMessage) Then
							_filechat.ErrorMessage = "Denied: Larger File Size"
						End If
						_fchat.webViewLog.Document.InvokeScript("timeoutreceivingfile", New String() {_filechat.Hash, _filechat.ErrorMessage, 0})
					ElseIf _filechat.Failed Then
						_fchat.webViewLog.Document.InvokeScript("timeoutreceivingfile", New String() {_filechat.Hash, "Failed", 0})
					ElseIf _filechat.Cancelled Then
						_fchat.webViewLog.Document.InvokeScript("cancelreceivingfile", New String() {_filechat.Hash})
					Else
						_fchat.webViewLog.Document.InvokeScript("filereceived", New String() {_filechat.Hash, _filechat.SaveHash})

						If _isImageFile Then
							Dim w, h As Integer
							' The width and height start at IMAGE_MAX_SIZE before GetAvgSize is
							' called with the saved file path, and they feed the thumbnail and
							' open-position calculation.
							w = IMAGE_MAX_SIZE
							h = IMAGE_MAX_SIZE
							Dim fileName = _filechat.GetFullPath(_filechat.CreatedTime)
							ImageHelper.GetAvgSize(fileName, w, h)
							Dim pos = BrowserHelper.GetOpenFileLeftTop(w, h)

							' The fifth argument is 1 when the sender's display name equals the
							' form's LogUserName, else 0. The last argument is CSS derived from
							' the same width and height.
							_fchat.webViewLog.Document.InvokeScript("showsmallimage", New String() {_filechat.Hash, fileName, w, h, IIf(_fromDisplayname = _fchat.LogUserName, 1, 0), pos.X, pos.Y, _filechat.SaveHash, Actions.GetBigImageCss(w, h)})
							' Only downloaded files scroll. Forwarded images scroll to
							' c_<MessageID> with 300 extra pixels; other images scroll to
							' c_<SaveHash>.
							If _filechat.IsDownloadFile Then
								If _filechat.IsForwardMessage = False Then
									ScrollElement(String.Format("c_{0}", _filechat.SaveHash), 0)
								ElseIf _filechat.IsForwardMessage Then
									ScrollElement(String.Format("c_{0}", _filechat.MessageID), 300)
								End If
							End If

						ElseIf _isAudioFile Then
							Dim audioHTML As String = HtmlHelper.GetAudioHTML(ConvertApostrophe(New Uri(_filechat.GetFullPath(_filechat.CreatedTime), True).AbsoluteUri))
							_fchat.webViewLog.Document.InvokeScript("receivershowaudiofile", New String() {_filechat.Hash, audioHTML})
							' Audio scrolls the same way as images, but with no extra height in
							' either case.
							If _filechat.IsDownloadFile Then
								If _filechat.IsForwardMessage = False Then
									ScrollElement(String.Format("c_{0}", _filechat.SaveHash), 0)
								ElseIf _filechat.IsForwardMessage Then
									ScrollElement(String.Format("c_{0}", _filechat.MessageID), 0)
								End If
							End If
						End If
					End If
				End If
				RemoveFileHandler()
			End If


		Catch ex As Exception
			LogData(ex)
			RemoveFileHandler()
		End Try
	End Sub

	''' <summary>
	''' Reports whether the log view's body has inner HTML. An exception is logged and the function
	''' then returns False, the Boolean default.
	''' </summary>
	Private Function HasContent() As Boolean
		Try
			Return _fchat.webViewLog.Document.Body.InnerHtml IsNot Nothing
		Catch ex As Exception
			LogData(ex)
		End Try
	End Function
#End Region

	''' <summary>
	''' True only for a downloaded non-group file whose log row, looked up by SaveHash in the table
	''' for _createdTime, belongs to another user and has type "S". Any other case yields False.
	''' </summary>
	Private Function IsSenderFileDownload() As Boolean
		Try
			Dim isFileDownload As Boolean = False
			If _filechat.IsDownloadFile AndAlso _filechat.IsGroupFile = False Then
				Dim lu = OMLOGDB.GetLogMessage(OMLOGDB.CTableName(_createdTime), UserID(ChatKey), _filechat.SaveHash, "", False, False, True, 0L)
				If lu IsNot Nothing Then
					If lu.UserID <> ExClient.Client.UserId Then isFileDownload = lu.Type.Equals("S")
				End If
			End If
			Return isFileDownload
		Catch ex As Exception
			LogData(ex)
		End Try
	End Function
	''' <summary>
	''' Scrolls the form to the element with the given id, passing the extra height through. A
	''' missing element is a no-op.
	''' </summary>
	Private Sub ScrollElement(id As String, Optional increaseHeight As Int16 = 0)
		Try
			Dim elm = _fchat.webViewLog.Document.GetElementById(id)
			If elm IsNot Nothing Then
				_fchat.ScrollToElement(elm, increaseHeight)
			End If
		Catch ex As Exception
			LogData(ex)
		End Try
	End Sub
	''' <summary>
	''' Builds the sender-side file block. Its outer div id is the transfer Hash, which every later
	''' page script uses to find it. It holds a thumbnail or type icon, name, hidden size, status,
	''' progress meter, a cancel button and a hidden retry link. The caller's username and profile
	''' strings are filled ByRef.
	''' </summary>
	Private Function FileUploadHTMLCode(createdTime As DateTime, ByRef usernameHtml As String, ByRef profileHtml As String) As String
		Try

			Dim htmlStr As New StringBuilder

			Dim cancelIcon = HtmlHelper.EmbedImageToSourcePath(My.Resources.cancel_new2, "cancel_new2.png")
			Dim mfilename = _filechat.GetFullPath(_filechat.CreatedTime)

			Dim bullet_img As String
			' The same URI feeds two strings: textHref goes into the img src and fullpath into
			' single-quoted JavaScript arguments, so each is escaped differently below.
			Dim fullpath As String = New Uri(mfilename, True).AbsoluteUri
			Dim textHref As String = New Uri(mfilename, True).AbsoluteUri
			Dim _fname As String = Path.GetFileName(_filechat.FileName)
			Dim fnameHtml As String = HttpUtility.HtmlEncode(_fname)
			Dim _sizeText As String = HRSize(_filechat._fileLength)
			Dim iw, ih As Long
			Dim sFileNameShort As String
			Dim is_image As Boolean
			Dim w = String.Empty
			If ChatKey.Contains("conference") Then
				Dim _lu = UserCollection.GetUser(_fchat.LogUserID)
				profileHtml = ICHAT_DESIGN.GetUserProfileHtml(_lu, _fchat.LogUserName)

			End If
			bullet_img = ImageHandler.GetExtensionImgString(mfilename)
			sFileNameShort = Path.GetFileName(bullet_img)
			is_image = ImageHandler.IsValidImageExtension(mfilename)

			' Apostrophes would end the single-quoted onclick argument. For example, a path ending
			' it's.png becomes it\'s.png in fullpath. The encoded right single quote %E2%80%99 and
			' the literal ’ become &#8217;.
			If fullpath.Contains("'") OrElse fullpath.Contains("%E2%80%99") Then
				textHref = ConvertCharacterToHTML(textHref)
				fullpath = fullpath.Replace("'", "\'")
				fullpath = fullpath.Replace("’", "&#8217;")
				fullpath = fullpath.Replace("%E2%80%99", "&#8217;")
			End If
			' Turns &%2339; back into the &#39; entity inside fullpath.
			If fullpath.Contains("&%2339;") Then
				fullpath = fullpath.Replace("&%2339;", "&#39;")
			End If

			usernameHtml = ICHAT_DESIGN.GetDisplaynameHTML(_fchat.LogUserName, createdTime, "")

			With htmlStr
				' The bullet defaults to "non-delivered". An authenticated group file uses the
				' group default status, unless it is a chat room on a peer client.
				Dim statusClass = HtmlHelper.GetBulletImage("", "non-delivered")
				If ExClient.Client.Authenticated AndAlso _filechat.IsGroupFile Then
					If _filechat.IsChatRoom = False OrElse ExClient.Client.IsPeerClient = False Then
						statusClass = HtmlHelper.GetBulletImage("", ICHAT_DESIGN.GetGroupChatDefaultMessageStatus)
					End If
				End If
				.AppendFormat("<div id='{0}' class='file {1} {2}' onmouseover='showfilename(this)' onmouseout='hidefilename(this)'>", _filechat.Hash, statusClass, IIf(_isImageFile OrElse _isAudioFile, "s_file_container", "")).Append(vbCrLf)
				If _isImageFile Then
					Dim w2, h2 As Integer
					w2 = IMAGE_MAX_SIZE
					h2 = IMAGE_MAX_SIZE
					ImageHelper.GetAvgSize(_filechat.GetFullPath(_filechat.CreatedTime), w2, h2)
					' The thumbnail click opens the file through window.external using the escaped
					' fullpath. onerror hands the extension icon's file name to errorimage.
					.Append("<div class='small_file' style='display:inline;'>" & "<img id='s_" & _filechat.Hash & "' src=""" & textHref & """ onerror=""javascript:errorimage(this, '" & sFileNameShort & "')""  alt=""" & fnameHtml & """ align=""absmiddle"" width='" & w2 & "' height='" & h2 & "' onclick=""window.external.OpenReceivedFile('" & fullpath & "')"" />").Append(vbCrLf).Append("</div>")
				Else
					.Append("<div class='file_format'><img src=""" & bullet_img & """ alt=""" & fnameHtml & """ align=""absmiddle"" onclick=""window.external.OpenReceivedFile('" & fullpath & "')"" /></div>")
					If _isAudioFile Then
						.Append("<div class='audio_file'></div>")
					End If
				End If

				' Image and audio blocks are placed with a right offset. For example, an audio
				' file starts at IMAGE_MAX_SIZE, adds 60 and then 50, so right is IMAGE_MAX_SIZE +
				' 110 px. The w attribute carries the measured file name width.
				If _isImageFile OrElse _isAudioFile Then
					Dim iw2, ih2 As Integer
					iw2 = IMAGE_MAX_SIZE
					ih2 = IMAGE_MAX_SIZE
					If _isImageFile Then
						_filechat.GetImageFileSize(iw, ih)
						ImageHelper.GetAvgSize(iw, ih, iw2, ih2)
					End If
					Dim filename_size = GetTextSize(_fname)
					If _isAudioFile Then iw2 += 60
					w = String.Format(" w='{0}' style='right:{1}px'", filename_size.Width, IIf(iw2 > 0, iw2 + 50, ""))
				End If
				.AppendFormat("<div class='single_inline_block {0}' {1}>", IIf(is_image, "s_file_block_size", ""), w)
				.Append("<div class='filename'>").Append(fnameHtml).Append("</div>")
				.Append("<div class='filesize' style='display:none;'>").Append(_sizeText).Append("</div>")
				.Append("<div class='status'>" & ChangeLanguageForText("Preparing") & "</div>").Append(vbCrLf)
				.Append("<div class='sending'>")
				.Append("<div class='meter-container'>").Append(vbCrLf)
				.Append("<div class='meter-wrap' id='meter-ex_" & _filechat.Hash & "' >").Append(vbCrLf)
				.Append("<div class='meter-value'>").Append(vbCrLf)
				.Append("<div class='meter-text'>0%</div>").Append(vbCrLf)
				.Append("</div>").Append(vbCrLf)
				.Append("</div>").Append(vbCrLf)
				.Append("</div>").Append(vbCrLf)
				.Append("<div class='cancel_file' >").Append(vbCrLf)
				' Cancel first updates the page with cancelsendingfile and then tells the host
				' through window.external, both keyed by Hash.
				.Append("<img src=""" & cancelIcon & """  alt=""Cancel"" onclick=""javascript:cancelsendingfile('" & _filechat.Hash & "');window.external.CancelSendingFile('" & _filechat.Hash & "')"" style=""width:46px;height:16px"" align=""left"" border=""0"" />").Append(vbCrLf)
				.Append("</div>").Append(vbCrLf)
				.Append("</div>")

				.Append("<div class='retryfile' style='display:none;white-space: nowrap;overflow: visible'>").Append(vbCrLf)
				' The retry link passes the chat key, the standard date string, SaveHash and the
				' path with apostrophes as &#39; to clickretry.
				.Append("<span class='retryfilespan' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick='clickretry(this, """ & ChatKey & """,""" & ToStandardDateString(createdTime) & """, """ & _filechat.SaveHash & """, """ & fullpath.Replace("'", "&#39;") & """) '>" & ChangeLanguageForText("Retry") & "</span>").Append(vbCrLf)
				.Append("</div>")

				.Append("</div>")
				.Append("</div>")

			End With
			' For a retry, the status classes of the old bubble b_<SaveHash> and of its first
			' image are copied into a new bubble bullet. Nothing is appended unless both classes
			' are non-empty.
			If _filechat.IsRetryFile Then
				Dim oldBubble = _fchat.webViewLog.Document.GetElementById(String.Format("b_{0}", _filechat.SaveHash))
				If oldBubble IsNot Nothing Then
					Dim bulletStatusClass = oldBubble.GetAttribute("classname")
					If String.IsNullOrEmpty(bulletStatusClass) = False Then
						bulletStatusClass = bulletStatusClass.ToLower
						Dim imgs = oldBubble.GetElementsByTagName("img")
						If imgs.Count > 0 Then
							Dim imgStatusClass = imgs(0).GetAttribute("classname")
							If String.IsNullOrEmpty(imgStatusClass) = False Then
								imgStatusClass = imgStatusClass.ToLower
								bullet_img = HtmlHelper.GetBulletImage("", imgStatusClass)
								htmlStr.Append(ICHAT_DESIGN.GetBubbleBulletMessage(_filechat.SaveHash, bulletStatusClass, "", bullet_img, "", _filechat.IsChatRoom, createdTime, ChatKey, _fchat.LogUserName, False))

							End If
						End If
					End If
				End If
			End If
			Return htmlStr.ToString
		Catch ex As Exception
			LogData(ex)
		End Try
	End Function

	''' <summary>
	''' Builds the receiver-side file block, including hidden accept, received, open, cancelled and
	''' download sections that page scripts reveal by outcome. On an exception it logs and returns
	''' Nothing.
	''' </summary>
	Private Function FileUploadReceiveHTMLCode(createdTime As DateTime, ByRef usernameHtml As String, ByRef profileHtml As String) As String
		Try
			Dim htmlStr As New StringBuilder
			Dim acceptIcon = HtmlHelper.EmbedImageToSourcePath(My.Resources.accept, "accept.gif")
			Dim cancelIcon = HtmlHelper.EmbedImageToSourcePath(My.Resources.cancel_new2, "cancel_new2.png")

			HtmlHelper.EmbedImageToSourcePath(My.Resources.openfile, "openfile.gif")
			Dim files = _filechat.GetFullPath(_filechat.CreatedTime)
			Dim bullet_img As String
			Dim fullpath As String = New Uri(files, True).AbsoluteUri
			WinMod.IsActiveWindow(_fchat.Handle)

			bullet_img = (HtmlHelper.GetBulletImage("", "read"))
			Dim _fname As String = Path.GetFileName(_filechat.FileName)
			Dim fnameHtml As String = HttpUtility.HtmlEncode(_fname)
			Dim _sizeText As String = HRSize(_filechat._fileLength)
			Dim w = String.Empty
			If ChatKey.Contains("conference") Then
				Dim lu = UserCollection.GetUserByName(_fromDisplayname)
				profileHtml = ICHAT_DESIGN.GetUserProfileHtml(lu, _fromDisplayname)
			End If
			Dim bullet_img_url = ImageHandler.GetExtensionImgString(files)
			Dim _specialimage = Path.GetFileName(bullet_img_url)

			' Here the whole fullpath goes through ConvertCharacterToHTML when it has an
			' apostrophe or either form of the right single quote, and any remaining %E2%80%99
			' becomes &#8217;.
			If fullpath.Contains("'") OrElse fullpath.Contains("%E2%80%99") OrElse fullpath.Contains("’") Then
				fullpath = ConvertCharacterToHTML(fullpath)
				fullpath = fullpath.Replace("%E2%80%99", "&#8217;")
			End If

			' An empty sender name leaves usernameHtml untouched. The sender's own files get the
			' plain display name header, while others get the header naming both users.
			If String.IsNullOrEmpty(_fromDisplayname) = False Then
				If _fchat.LogUserName.Equals(_fromDisplayname) Then
					usernameHtml = ICHAT_DESIGN.GetDisplaynameHTML(_fromDisplayname, createdTime, "")
				Else
					usernameHtml = ICHAT_DESIGN.GetToUserDisplaynameHTML(_fchat.LogUserName, _fromDisplayname, createdTime, "")
				End If
			End If

			With htmlStr

				Dim classname = String.Empty

				' Despite its name, this string holds tag attributes (tm, un and optionally
				' orghash) that go into the opening div, not CSS classes.
				classname = GetTmArg(createdTime) & GetUnArg(_fromDisplayname)

				' orghash is added only when SaveHash is non-empty and differs from Hash.
				If _filechat.Hash <> _filechat.SaveHash AndAlso String.IsNullOrEmpty(_filechat.SaveHash) = False Then
					classname &= GetOrgHashArg(_filechat.SaveHash)
				End If
				.AppendFormat("<div id='{0}' class='single_inline {2}' onmouseover='showopenfolder(this)' onmouseout='hideopenfolder(this)' {1}>", _filechat.Hash, classname, IIf(_isImageFile OrElse _isAudioFile, "r_file_container", "")).Append(vbCrLf)

				.Append("<div class='file_format'><img src=""" & bullet_img_url & """ onclick='openreceivedfile(""" & _filechat.Hash & """,""" & fullpath & """)' alt=""" & fnameHtml & """ align=""absmiddle"" /></div>")
				If _isImageFile Then
					.Append("<div class='small_file'><img id='s_" & _filechat.Hash & "' onerror=""javascript:errorimage(this, '" & _specialimage & "')"" alt=""" & fnameHtml & """ onclick='openreceivedfile(""" & _filechat.Hash & """,""" & fullpath & """)' align=""absmiddle"" />").Append("</div>")
				ElseIf _isAudioFile Then
					.Append("<div class='audio_file'></div>")
				End If
				Dim isFromUser As Boolean = _fromDisplayname = _fchat.LogUserName
				Dim filename_size As SizeF
				If _isImageFile OrElse _isAudioFile Then
					filename_size = GetTextSize(_fname & _sizeText)
					' The extra width ex starts at 110 and depends on the measured name-plus-size
					' text. At 300 px (over 270) ex is 0, giving 300. At 150 px, 260 < 270 so ex
					' is 180, giving 330. At 200 px ex is 140, giving 340.
					Dim ex As Int16 = 110
					If _isImageFile OrElse _isAudioFile Then
						If filename_size.Width > 270 Then
							ex = 0
						ElseIf (ex + filename_size.Width) < 270 Then
							ex += 70
						Else
							ex += 30
						End If
					End If


					w = String.Format(" w='{0}' ", filename_size.Width + ex)
					w = ICHAT_DESIGN.GetChatStyles(w)

					' For the log user's own files the w attribute is replaced by r, with the
					' width plus 10 for forwarded messages and plus 0 otherwise.
					If isFromUser Then
						ex = 0
						If _filechat.IsForwardMessage Then ex += 10
						w = String.Format(" r='{0}' ", filename_size.Width + ex)
					End If
				End If
				Dim styleText As String = String.Empty
				' filename_size stays at its zero default for non-media files, so the sender's own
				' non-media block gets left:-10px in the non-compact view.
				If isFromUser AndAlso COMPACT_CHAT_VIEW = False Then
					styleText = String.Format("left:-{0}px", filename_size.Width + 10)
				End If
				.AppendFormat("<div class='single_inline_block {0}' {1} style='{2}'>", IIf(_isImageFile OrElse _isAudioFile, "r_file_block_size", ""), w, styleText)
				.Append("<div class='filename'>").Append(fnameHtml).Append("</div>")
				.Append("<div class='filesize' style='display:none;'>").Append(_sizeText).Append("</div>")
				.Append("<div class='status'></div><br />").Append(vbCrLf)
				.Append("<div class='receiving'>")
				.Append("<div class='meter-container'>").Append(vbCrLf)
				.Append("<div class='meter-wrap' id='meter-ex_" & _filechat.Hash & "'>").Append(vbCrLf)
				.Append("<div class='meter-value'>").Append(vbCrLf)
				.Append("<div class='meter-text'>0%</div>").Append(vbCrLf)
				.Append("</div>").Append(vbCrLf)
				.Append("</div>").Append(vbCrLf)
				.Append("</div>").Append(vbCrLf)

				.Append("<div class='accept' style='display:none'>").Append(vbCrLf)
				.Append("<img src=""" & acceptIcon & """ alt=""Accept"" onclick=""acceptfile('" & _filechat.Hash & "');window.external.Acceptfile('" & _filechat.Hash & "')"" align=""left"" border=""0"" />").Append(vbCrLf)
				.Append("</div>").Append(vbCrLf)
				.Append("<div class='cancel_file'>").Append(vbCrLf)
				.Append("<img src=""" & cancelIcon & """ alt=""Cancel"" onclick=""javascript:cancelreceivingfile('" & _filechat.Hash & "');window.external.CancelReceivingFile('" & _filechat.Hash & "')"" align=""left"" border=""0"" />").Append(vbCrLf)

				.Append("</div>")
				.Append("</div>")
				.Append("<div class='received' style='display:none;white-space: nowrap;overflow: visible'>")
				.Append("<div class='r_status'>File received.</div></div>").Append(vbCrLf)
				' Open, Open Folder and Move links are offered only for files from someone other
				' than the log user.
				If isFromUser = False Then
					.Append("<div class='openfile' style='display:none;white-space: nowrap;overflow: visible'>").Append(vbCrLf)
					.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.OpenReceivedFile('" & fullpath & "')"">" & ChangeLanguageForText("Open") & "</span>")
					.Append("<span class='fsep'>.</span>")
					.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.ShowInFolder('" & fullpath & "')"">" & ChangeLanguageForText("Open Folder") & "</span>")
					.Append("<span class='fsep'>.</span>")
					.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.MoveReceivedFile('" & fullpath & "')"">" & ChangeLanguageForText("Move") & "</span>")
					.Append("</div>")
				End If
				.Append("<div class='cancelled' style='display:none'>").Append(vbCrLf)
				.Append("<div class='rc_status'>" & ChangeLanguageForText("Cancelled") & "</div>").Append(vbCrLf)
				.Append("</div>").Append(vbCrLf)
				.Append("<div class='downloadfile' style='display:none;white-space: nowrap;overflow: visible'>").Append(vbCrLf)
				' The download link passes the file and sender names as single-quote-escaped and
				' HTML-encoded values, along with the escaped SessionID and three empty arguments.
				.Append("<span class='downloadfilespan' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.ViewLogDownloadFile('" & ChatKey & "','" & ToStandardDateString(createdTime) & "', '" & _filechat.SaveHash & "', '" & HttpUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(_fname)) & "', '" & HttpUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(_fromDisplayname)) & "', '" & StringHelper.EscapeSingleQuotes(_filechat.SessionID) & "','','','') "">" & ChangeLanguageForText("Download") & "</span>").Append(vbCrLf)
				.Append("</div>")
				.Append("</div>")
				.Append("</div>").Append(vbCrLf)
				' When the file was sent by another user as checked above, its bubble bullet uses
				' the status class the form reports for SaveHash. It is skipped when no class is
				' returned.
				If IsSenderFileDownload() Then
					Dim statusClass As String
					_fchat.GetMessageStatusClass(_filechat.SaveHash, statusClass)
					If String.IsNullOrEmpty(statusClass) = False Then
						bullet_img = HtmlHelper.GetBulletImage("", statusClass)
						.Append(ICHAT_DESIGN.GetBubbleBulletMessage(_filechat.SaveHash, "filebullet", "", bullet_img, "", _filechat.IsChatRoom, createdTime, ChatKey, _fromDisplayname, False))
					End If
				End If
			End With


			Return htmlStr.ToString
		Catch ex As Exception
			LogData(ex)
		End Try
	End Function

	''' <summary>
	''' Each attribute helper pads with spaces on both sides so concatenated attributes stay
	''' separated inside the tag.
	''' </summary>
	Private Function GetTmArg(dt As DateTime) As String
		Return String.Format(" tm=""{0}"" ", Modcommon.ToStandardDateString(dt))
	End Function

	Private Function GetUnArg(name As String) As String
		' The name has single quotes escaped and is then HTML-encoded, so it is safe inside the
		' double-quoted un attribute.
		Return String.Format(" un=""{0}"" ", System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(name)))
	End Function

	Private Function GetOrgHashArg(orgHash As String) As String
		Return String.Format(" orghash=""{0}"" ", StringHelper.EscapeSingleQuotes(orgHash))
	End Function
End Class
