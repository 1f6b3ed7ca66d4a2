' Lets the user pick a square region of a photo and previews the cropped result. The shared
' ResizeImage scales an image and stores its source file path in shared state. It is the only code
' that sets that path, and every crop reads the file from disk through it, so it must run before
' this form loads. Dragging the selector label over picSelectPhoto, or its corner handle
' lblResize, moves or resizes it inside the picture box. On mouse release, adjustResizePos crops
' the file to the selector's area and shows the result in pctPhoto. Clicking lblOkPhoto passes
' that bitmap out through SetImage and closes the form.
Imports System.Drawing.Drawing2D
Imports OM.Common

Public Class frmPhoto

    ''' <summary>
    ''' Pointer position inside the pressed control at mouse-down; later moves are measured from it.
    ''' </summary>
    Private curX, curY As Integer
    ''' <summary>
    ''' dragging is set while the selector is being moved and dragging1 while the corner handle is
    ''' resizing it; the move handler does nothing while dragging1 is set.
    ''' </summary>
    Private dragging, dragging1 As Boolean
    Private selectormove As Boolean
    Private Shared IsSettings As Boolean = False
    ''' <summary>
    ''' Shared across all instances, so the most recent ResizeImage call decides which file every
    ''' open form crops.
    ''' </summary>
    Private Shared Property _OriginalFileName As String = String.Empty

    Private Sub frmPhoto_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then
            e.Handled = True
            Me.Close()
        End If

    End Sub

    Private Sub ChangeLanguage()
        Try
            ' For English the designer texts are kept as they are.
            If OM_LANGUAGE.Equals("English") Then Exit Sub
            Me.lblTitle.Text = ChangeLanguageForText("Photo") & " - " & PRODUCT_NAME
            Me.lblPreView.Text = ChangeLanguageForText("Preview")
            Me.lblOkPhoto.Text = ChangeLanguageForText("Ok")
            Me.lblCancelPhoto.Text = ChangeLanguageForText("Cancel")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub frmPhoto_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            selectormove = False
            dragging1 = False
            _changeselector = False

            ChangeLanguage()

            ' A Tag of "A" keeps the selector's existing size and place; otherwise it starts as a
            ' PROFILE_SIZE square at (76, 69).
            If lblSelector.Tag <> "A" Then
                lblSelector.Size = New Size(PROFILE_SIZE, PROFILE_SIZE)
                lblSelector.Location = New Point(76, 69)
            End If

            ' After reparenting, the selector's Location is relative to picSelectPhoto, which the
            ' crop mapping and the drag bounds rely on.
            lblSelector.Parent = picSelectPhoto

            ResizeControlLocation()

            ' Centres the form on the virtual screen, which spans all monitors.
            Top = SystemVirtualScreenHeight() \ 2 - Height \ 2
            Left = SystemVirtualScreenWidth() \ 2 - Width \ 2

            ' Builds the first preview from the selector's starting position, so pctPhoto shows a
            ' crop before any drag.
            adjustResizePos(lblSelector.Location.X, lblSelector.Location.Y)

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Scales image into a new bitmap. With preserveAspectRatio it uses the smaller of the two
    ''' scale factors so the result fits inside size: an 800x600 image with size 200x200 gives
    ''' factors 0.25 and 0.333, so the result is 200x150. Returns Nothing after logging if drawing
    ''' fails.
    ''' </summary>
    Public Shared Function ResizeImage(originalImageFileName As String, image As Image, size As Size, Optional preserveAspectRatio As Boolean = True, Optional settings As Boolean = True) As Image
        _OriginalFileName = originalImageFileName
        Dim newWidth As Integer
        Dim newHeight As Integer
        Dim newImage As Image
        Try
            IsSettings = settings
            If preserveAspectRatio Then
                Dim originalWidth As Integer = image.Width
                Dim originalHeight As Integer = image.Height
                Dim percentWidth As Single = CSng(CSng(size.Width) / CSng(originalWidth))
                Dim percentHeight As Single = CSng(CSng(size.Height) / CSng(originalHeight))
                Dim percent As Single = If(percentHeight < percentWidth, percentHeight, percentWidth)
                newWidth = CInt(originalWidth * percent)
                newHeight = CInt(originalHeight * percent)
            Else
                newWidth = size.Width
                newHeight = size.Height
            End If
            ' The caller owns the returned bitmap; the input image is only read.
            newImage = New Bitmap(newWidth, newHeight)

            Using graphicsHandle As Graphics = Graphics.FromImage(newImage)
                graphicsHandle.InterpolationMode = InterpolationMode.HighQualityBicubic
                graphicsHandle.DrawImage(image, 0, 0, newWidth, newHeight)

            End Using
            Return newImage

        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

    Private Sub ResizeControlLocation()
        Try
            ' lblResize is placed one pixel inside the selector's bottom-right corner.
            ' picSelectPhoto's offset is added because the selector's coordinates are relative to
            ' the picture box.
            lblResize.Location = New System.Drawing.Point(
                lblSelector.Left + lblSelector.Width + picSelectPhoto.Left - lblResize.Width - 1, lblSelector.Top + lblSelector.Height + picSelectPhoto.Top - lblResize.Height - 1)

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private m_CroppedBm As Bitmap
    Private m_CroppedSmallBm As Bitmap

    ''' <summary>
    ''' Rebuilds the preview from the selector's current bounds and rereads the source file each
    ''' time, so _OriginalFileName must point to a readable image.
    ''' </summary>
    Public Sub adjustResizePos(x As Integer, y As Integer)
        Try
            Dim cropArea As New Rectangle
            ResizeControlLocation()
            Dim imgWidth As Integer
            Dim imgHeight As Integer

            Using img = ImageFromFile(_OriginalFileName, True, False)
                imgWidth = img.Width
                imgHeight = img.Height
            End Using
            Dim pictureWidth As Integer
            Dim pictureHeight As Integer
            Using bmpFromPicturebox = New Bitmap(picSelectPhoto.Image)
                pictureWidth = bmpFromPicturebox.Width
                pictureHeight = bmpFromPicturebox.Height
            End Using
            ' Ratios of the file's size to the displayed picture's size, as Decimal.
            Dim ImagePictureWidthDifference As Decimal = imgWidth / pictureWidth
            Dim ImagePictureHeightDifference As Decimal = imgHeight / pictureHeight

            Using bm As New Bitmap(_OriginalFileName)
                ImageHelper.Rotate(bm)
                Dim mx As Decimal = lblSelector.Location.X * ImagePictureWidthDifference
                Dim my As Decimal = lblSelector.Location.Y * ImagePictureHeightDifference
                Dim mw As Decimal = lblSelector.Width * ImagePictureWidthDifference
                Dim mh As Decimal = lblSelector.Height * ImagePictureHeightDifference
                cropArea = New Rectangle(lblSelector.Location.X, lblSelector.Location.Y, lblSelector.Width, lblSelector.Height)

                Using img = Bitmap.FromFile(_OriginalFileName)
                    ' Scales the selector rectangle from picture-box pixels to source-image pixels
                    ' before cropping.
                    Dim actualCropArea As Rectangle = GetActualCropArea(picSelectPhoto, img, cropArea)
                    ' The old crop is disposed only after pctPhoto has switched to the new one, so
                    ' the control never draws a disposed bitmap.
                    Dim oldCroppedBm As Bitmap = m_CroppedBm
                    m_CroppedBm = CropImage(img, actualCropArea)
                    pctPhoto.Image = m_CroppedBm
                    If oldCroppedBm IsNot Nothing Then oldCroppedBm.Dispose()
                End Using
            End Using

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Function GetActualCropArea(pictureBox As PictureBox, sourceImage As Bitmap, cropArea As Rectangle) As Rectangle
        ' One ratio for both axes, the smaller fit of the image into the box. With a 400x300 box
        ' and an 800x600 image it is 0.5, so a crop of (76, 69, 100, 100) becomes (152, 138, 200,
        ' 200).
        Dim ratioBetweenWidthOfImageAndPictureBox As Single = CSng(Math.Min(CDbl(pictureBox.Width) / CDbl(sourceImage.Width), CDbl(pictureBox.Height) / CDbl(sourceImage.Height)))
        Return New Rectangle(CInt(cropArea.X / ratioBetweenWidthOfImageAndPictureBox), CInt(cropArea.Y / ratioBetweenWidthOfImageAndPictureBox), CInt(cropArea.Width / ratioBetweenWidthOfImageAndPictureBox), CInt(cropArea.Height / ratioBetweenWidthOfImageAndPictureBox))
    End Function

    Private Function CropImage(source As Bitmap, cropArea As Rectangle) As Bitmap
        ' The caller owns the new bitmap. A zero-width or zero-height area makes the Bitmap
        ' constructor throw, which adjustResizePos logs.
        Dim bmp As Bitmap = New Bitmap(cropArea.Width, cropArea.Height)

        Using g As Graphics = Graphics.FromImage(bmp)
            ' Copies only cropArea from the source and draws it at full size into the new bitmap.
            ' Parts of cropArea outside the source stay transparent.
            g.DrawImage(source, New Rectangle(0, 0, bmp.Width, bmp.Height), cropArea, GraphicsUnit.Pixel)
        End Using

        Return bmp
    End Function

    Private Sub lblSelector_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles lblSelector.MouseDown
        dragging = True
        dragging1 = False
        lblSelector.BringToFront()
        ' Pointer position inside the selector. Each move then shifts the selector by how far the
        ' pointer has moved from this point.
        curX = e.X
        curY = e.Y
        lblSelector.Cursor = Cursors.SizeAll
    End Sub

    Private Sub lblSelector_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles lblSelector.MouseMove
        Try
            If dragging Then
                If Not dragging1 Then
                    ' A move that would put the selector's left or top edge below 1 is dropped
                    ' whole, not clamped.
                    If ((lblSelector.Left + e.X) - curX < 1 OrElse (lblSelector.Top + e.Y) - curY < 1) Then
                        Return
                    End If
                    ' Moves that would push the right or bottom edge past the picture box are
                    ' dropped too, so the selector stays inside it.
                    If (lblSelector.Left + e.X) - curX + lblSelector.Width > picSelectPhoto.Width OrElse (lblSelector.Top + e.Y) - curY + lblSelector.Height > picSelectPhoto.Height Then
                        Return
                    End If
                    lblSelector.Left = (lblSelector.Left + e.X) - curX
                    lblSelector.Top = (lblSelector.Top + e.Y) - curY
                    selectormove = True
                    ResizeControlLocation()
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblSelector_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles lblSelector.MouseUp
        Try
            dragging = False
            dragging1 = False
            selectormove = True
            lblSelector.Cursor = Cursors.Default
            ' The preview is rebuilt only on release, not on every move, because each rebuild
            ' reads and crops the file.
            adjustResizePos(lblSelector.Location.X, lblSelector.Location.Y)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblResize_DragLeave(sender As Object, e As System.EventArgs) Handles lblResize.DragLeave
        adjustResizePos(lblSelector.Location.X, lblSelector.Location.Y)
    End Sub

    ''' <summary>
    ''' Starts a resize. Setting dragging1 makes the selector's move handler ignore pointer moves
    ''' until release.
    ''' </summary>
    Private Sub lblResize_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles lblResize.MouseDown
        curX = e.X
        curY = e.Y
        dragging1 = True
        lblSelector.SuspendLayout()
        lblResize.Cursor = Cursors.SizeNWSE
    End Sub

    Private Sub lblResize_MouseHover(sender As Object, e As System.EventArgs) Handles lblResize.MouseHover
        lblResize.Cursor = Cursors.SizeNWSE
    End Sub

    Private Sub lblResize_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles lblResize.MouseMove
        Try
            If dragging1 Then
                lblSelector.Cursor = Cursors.SizeAll
                Dim selectedWidth As Integer = lblSelector.Width
                Dim selectedHeight As Integer = lblSelector.Height

                Dim ctl As Control = CType(sender, Control)
                ' The selector's size plus the pointer's move on the handle, i.e. the requested
                ' width and height.
                Dim mx As Integer = lblSelector.Width + e.X - curX
                Dim my As Integer = lblSelector.Height + e.Y - curY

                ' A negative requested size is ignored, so the selector can't shrink past zero.
                If mx < 0 OrElse my < 0 Then
                    Return
                End If

                ' Once an edge is already past the picture box, any request to grow further in
                ' that direction is refused.
                If (lblSelector.Height + lblSelector.Top) > picSelectPhoto.Height AndAlso my > lblSelector.Height Then
                    Return
                End If

                If (lblSelector.Width + lblSelector.Left) > picSelectPhoto.Width AndAlso mx > lblSelector.Width Then
                    Return
                End If
                ' Only the width follows the pointer. The height is squared to match below.
                lblSelector.Width = mx

                ' Clips each dimension that now overruns the picture box back to its edge.
                If (lblSelector.Height + lblSelector.Top) > picSelectPhoto.Height Then
                    lblSelector.Height = lblSelector.Height - ((lblSelector.Height + lblSelector.Top) - picSelectPhoto.Height)
                End If

                If (lblSelector.Width + lblSelector.Left) > picSelectPhoto.Width Then
                    lblSelector.Width = lblSelector.Width - ((lblSelector.Width + lblSelector.Left) - picSelectPhoto.Width)
                End If

                ' Keeps the selector square. When it shrank, the smaller side wins. Otherwise the
                ' height follows the width. Example: 100x100 at left 300 in a 400-wide box with mx
                ' 120 clips the width to 100, so the height stays 100.
                If selectedWidth > lblSelector.Width Then
                    If lblSelector.Width < lblSelector.Height Then
                        lblSelector.Height = lblSelector.Width
                    Else
                        lblSelector.Width = lblSelector.Height
                    End If
                Else
                    lblSelector.Height = lblSelector.Width
                End If

                ResizeControlLocation()

                ctl.BringToFront()
                ctl.Invalidate()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblResize_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles lblResize.MouseUp
        dragging1 = False
        dragging = False
        ' Pairs with SuspendLayout at mouse-down.
        lblSelector.ResumeLayout(False)
        lblSelector.BorderStyle = BorderStyle.Fixed3D
        adjustResizePos(lblSelector.Location.X, lblSelector.Location.Y)
    End Sub

    Private Sub btnCancelButton_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.Close()
    End Sub

    Private Sub lblCancelPhoto_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblCancelPhoto.Click
        Me.Close()
    End Sub

    Private Sub lblOkPhoto_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblOkPhoto.Click
        Try
            ' Handlers receive m_CroppedBm, which is Nothing if no crop has been made yet.
            RaiseEvent SetImage(m_CroppedBm)
            ' The caller now shows this bitmap, so a later rebuild must not dispose it.
            m_CroppedBm = Nothing
            Me.Close()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private _changeselector As Boolean = False

    Public Event SetImage(bmap As Bitmap)

End Class
