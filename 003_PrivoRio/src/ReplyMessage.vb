' A WinForms user control that shows a reply preview: a name label, a message label, an optional
' file thumbnail with a drive-file icon, and edit and close buttons. Callers set Tag and the flags
' (IsQuoteSelection, IsForwardMessage, IsDriveFile) before calling Init or AssignFile, because
' those methods read them to choose text and layout. AssignFile fills the file preview and then
' branches on Tag: "101" for images, "3" for drive files. The SetColor overloads style the labels.
' Clicking close raises CloseReply, clicking edit raises EditImage with the current thumbnail, and
' lblMessage re-checks its text direction on every text change.
Imports System.ComponentModel
Imports OM.Common

''' <summary>
''' It is designed to elaborate a insert simple type of messages or link or files (Both Chat or group)
''' Message, link and sent files(DF, Sys file)
''' </summary>
''' <remarks></remarks>
Public Class ReplyMessage
    Event EditImage(ByVal img As Image)

    Event CloseReply()

    Public Property ReplyPrivateKey As String = String.Empty 'For Filter
    Public Property MessageDate As String
    ''' <summary>
    ''' Set by AssignFile. Clicking picFile opens this path, and clicking close may delete it when
    ''' it matches the audio path pattern.
    ''' </summary>
    Public Property FileFullPath As String

    ''' <summary>
    ''' Set from AssignFile's isDFile and cleared by HideFile. AlterControls reads it to decide
    ''' whether the drive icon is docked.
    ''' </summary>
    Public Property IsDriveFile As Boolean

    Public Property IsLeave As Boolean

    Public Property IsQuoteSelection As Boolean

    Private _isForwardMessage As Boolean

    <Category("Appearance")>
    Public Property ShowCancelButton As Boolean
        Get
            Return picClose.Visible
        End Get
        Set(ByVal value As Boolean)
            picClose.Visible = value
        End Set
    End Property
    <Category("Appearance")>
    Public Property LeftColor As Color
        Get
            Return lblLeftColor.BackColor
        End Get
        Set(ByVal value As Color)
            lblLeftColor.BackColor = value
        End Set
    End Property
    <Category("Appearance")>
    Public Property IsForwardMessage As Boolean
        Get
            Return _isForwardMessage
        End Get
        Set(ByVal value As Boolean)
            _isForwardMessage = value
        End Set
    End Property
    ''' <summary>
    ''' IIf returns an Object, which is converted to the String "1" when the thumbnail is visible
    ''' and "0" otherwise, for example "0" after HideFile.
    ''' </summary>
    Public ReadOnly Property IsFile As String
        Get
            Return IIf(picFile.Visible, 1, 0)
        End Get

    End Property

    Public Sub Init()
        Try
            ' The message text must already be set. Only quote selections are changed: the raw
            ' text is kept in Tag and the label shows it in quotes, so hello becomes "hello".
            If Not IsQuoteSelection Then

                Exit Sub
            End If

            lblMessage.Tag = lblMessage.Text
            lblMessage.Text = String.Format("""{0}""", lblMessage.Text)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' createdName takes priority. Without it, the shown name is derived from the path by
    ''' HtmlHelper. Tag keeps the full path.
    ''' </summary>
    Private Sub SetDriveFile(ByVal displayName As String, ByVal filePath As String, Optional createdName As String = "")
        Try

            lblName.Text = displayName

            If Not String.IsNullOrEmpty(createdName) Then
                lblMessage.Text = createdName
            Else
                lblMessage.Text = HtmlHelper.ConvertDriveFilePathToName(filePath, False, False, "", "", 0L, False, "", "", "")
            End If
            lblMessage.Tag = filePath

        Catch ex As Exception
            LogData(ex)
        End Try


    End Sub

    ''' <summary>
    ''' Resets the preview so that IsFile reports "0" and the drive icon is hidden.
    ''' </summary>
    Public Sub HideFile()
        picFile.Visible = False
        picFile.ImageLocation = Nothing
        IsDriveFile = False
        picDriveFile.Visible = False
    End Sub

    ''' <summary>
    ''' lblName must be filled first. In one-to-one chats the passed colour is ignored: the name
    ''' turns blue when it equals the current client's display name and grey otherwise. In group
    ''' chats an empty clr leaves the colour unchanged.
    ''' </summary>
    Public Sub SetColor(ByVal isGroupChat As Boolean, Optional ByVal clr As String = "")
        Try
            If isGroupChat = False Then
                If lblName.Text = ExClient.Client().Displayname Then
                    clr = "#319aff"
                Else
                    clr = "#A1A1A1"
                End If
            End If
            If String.IsNullOrEmpty(clr) = False Then lblName.ForeColor = ColorTranslator.FromHtml(clr)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only non-empty fields are applied. The message colour is copied to the child label, and the
    ''' background colour to lblLeftSupport. Unlike the other methods, failures here are swallowed
    ''' without logging.
    ''' </summary>
    Public Sub SetColor(ByVal colorArgument As ReplyMessageColorArguments)
        Try
            If colorArgument Is Nothing Then Exit Sub
            If Not String.IsNullOrEmpty(colorArgument.LeftColor) Then lblLeftColor.BackColor = ToColor(colorArgument.LeftColor)
            If Not String.IsNullOrEmpty(colorArgument.DisplayNameColor) Then lblName.ForeColor = ToColor(colorArgument.DisplayNameColor)
            If Not String.IsNullOrEmpty(colorArgument.MessageColor) Then lblMessage.ForeColor = ToColor(colorArgument.MessageColor) : lblChildMessage.ForeColor = lblMessage.ForeColor
            If Not String.IsNullOrEmpty(colorArgument.BgColor) Then Me.BackColor = ToColor(colorArgument.BgColor) : lblLeftSupport.BackColor = Me.BackColor
            If colorArgument.CloseImage IsNot Nothing Then picClose.Image = colorArgument.CloseImage
        Catch ex As Exception

        End Try
    End Sub

    Private Sub AlterControls()
        Try
            'alter the control position

            lblName.Dock = DockStyle.None
            picFile.Dock = DockStyle.None
            lblMessage.Dock = DockStyle.None

            lblName.Dock = DockStyle.Top
            picFile.Dock = DockStyle.Left
            picFile.BringToFront()

            ' This is the same test AssignFile uses to show the drive icon, so the icon is laid
            ' out whenever it is visible.
            If Me.IsDriveFile OrElse Me.Tag = "3" Then
                picDriveFile.Dock = DockStyle.Left
                picDriveFile.BringToFront()
            End If

            lblMessage.Dock = DockStyle.Fill
            lblMessage.BringToFront()

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    ''' <summary>
    ''' Assign file in the message reply for corresponding extension
    ''' </summary>
    ''' <param name="filePath"> The path of the replied file </param>
    ''' <remarks></remarks>
    Public Sub AssignFile(ByVal filePath As String, Optional displayName As String = "", Optional isDFile As Boolean = False, Optional createdName As String = "")
        Try

            ' The tooltip texts are translated again on every call.
            ToolTip1.SetToolTip(picClose, ChangeLanguageForText("Close"))
            ToolTip1.SetToolTip(picEdit, ChangeLanguageForText("Edit"))

            Me.FileFullPath = filePath
            Me.IsDriveFile = isDFile
            ' The drive icon is only switched on here. Nothing in this method hides it, so only
            ' HideFile turns it off.
            If Me.IsDriveFile OrElse Me.Tag = "3" Then
                picDriveFile.Visible = True
            End If

            lblMessage.Text = IO.Path.GetFileName(filePath)
            Dim pth As String = filePath
            Dim Isimg As Boolean = ImageHandler.IsValidImageExtension(filePath)
            Dim extension As String = ImageHandler.GetExtensionImgString(filePath)

            ' If the conversion throws, pth keeps the original filePath.
            Try
                pth = ConvertFileUriToLocalPath(filePath)
            Catch ex As Exception

            End Try

            ' An image counts only if the file exists locally. Otherwise pth becomes the extension
            ' string from ImageHandler, and picFile loads that instead. For example, a missing
            ' a.png is not treated as an image.
            If Not IO.File.Exists(pth) Then Isimg = False

            If Not Isimg Then
                pth = extension
            End If
            picFile.Visible = True

            ' The edit button appears only for an existing image when Tag is "101".
            If Isimg AndAlso Me.Tag = "101" Then
                picEdit.Visible = True
            Else
                picEdit.Visible = False
            End If
            picFile.ImageLocation = pth

            ' This checks the extension of the original path, not whether the file exists, so a
            ' missing image still gets Zoom.
            If ImageHandler.IsValidImageExtension(filePath) Then
                picFile.SizeMode = PictureBoxSizeMode.Zoom
            Else
                picFile.SizeMode = PictureBoxSizeMode.CenterImage
            End If

            ' Forward messages need the relayout so the thumbnail and drive icon sit to the left
            ' of the text.
            If Me.IsForwardMessage Then
                AlterControls()
            End If
            lblLeftColor.Visible = True
            ' For "101" the left strip is hidden, the file name moves to lblName, and the message
            ' shows the size from HRSize. If the file is missing, FileInfo.Length throws and the
            ' outer Catch skips the rest, including the tooltip.
            Select Case Me.Tag
                Case "101"  'An image is sent.
                    lblLeftColor.Visible = False
                    lblName.Text = lblMessage.Text
                    lblMessage.Text = HRSize(New IO.FileInfo(filePath).Length)
                Case "3"  'This is drive file
                    SetDriveFile(displayName, filePath, "")
            End Select

            ' When isDFile is set and Tag is "3", SetDriveFile runs twice, and this second call
            ' with createdName wins.
            If isDFile Then
                SetDriveFile(displayName, filePath, createdName)
            End If

            ' This runs last so the tooltip matches the final message text.
            SetMessageTooltip()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub picClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picClose.Click
        Try
            ' A file is deleted only when its path contains both "\Audios\" and "\Audio_".
            ' CloseReply is raised in every case.
            If Not String.IsNullOrEmpty(Me.FileFullPath) AndAlso Me.FileFullPath.Contains("\Audios\") AndAlso Me.FileFullPath.Contains("\Audio_") Then DeleteFile(Me.FileFullPath)

            RaiseEvent CloseReply()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Chaning the direction of the label if it contain persian characters.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub lblMessage_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblMessage.TextChanged
        Try
            ' Empty text leaves the previous direction unchanged.
            If String.IsNullOrEmpty(lblMessage.Text) Then Exit Sub
            If IsRTL(lblMessage.Text, False) Then
                lblMessage.RightToLeft = RightToLeft.Yes
            Else
                lblMessage.RightToLeft = RightToLeft.No
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub picFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picFile.Click
        Try
            HtmlHelper.OpenFile(FileFullPath, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub picEdit_MouseHover(sender As Object, e As EventArgs) Handles picEdit.MouseHover
        picEdit.Image = My.Resources.edit_bb
    End Sub

    Private Sub picEdit_MouseLeave(sender As Object, e As EventArgs) Handles picEdit.MouseLeave
        picEdit.Image = My.Resources.edit_gg
    End Sub

    Private Sub picClose_MouseHover(sender As Object, e As EventArgs) Handles picClose.MouseHover
        picClose.Image = My.Resources.closegc1
    End Sub

    Private Sub picClose_MouseLeave(sender As Object, e As EventArgs) Handles picClose.MouseLeave
        picClose.Image = My.Resources.closegc

    End Sub

    Public Sub SetChildMessage(ByVal message As String)
        Try

            lblChildMessage.Text = message
            ' AdjustHeight reads this visibility, so call this method before AdjustHeight.
            lblChildMessage.Visible = Not String.IsNullOrEmpty(message)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub AdjustHeight()
        Try
            ' The base height is 71. A hidden child label takes its own height off, so a 20-pixel
            ' child gives 51.
            Dim ctlHeight As Int16 = 71
            If Not lblChildMessage.Visible Then ctlHeight -= lblChildMessage.Height
            Me.Height = ctlHeight

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub picEdit_Click(sender As Object, e As EventArgs) Handles picEdit.Click
        Try

            ' This passes whatever picFile currently holds, which may be Nothing if no image has
            ' loaded.
            RaiseEvent EditImage(Me.picFile.Image)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub SetMessageTooltip()
        Try
            ' The tooltip is a snapshot of the text, so call this again after the message text
            ' changes.
            Me.ToolTip1.SetToolTip(Me.lblMessage, Me.lblMessage.Text)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
