''' <summary>
''' Lets the user choose a square region of an image file and produces a scaled crop of it. On load
''' the file is scaled to fit a 305 by 329 box, shown centred in pnlPhoto, and a 120-pixel square
''' selector label is laid over it. Dragging the selector moves it inside the image, and dragging
''' the lblResize handle changes its size while keeping it square and inside the image. Each mouse
''' release calls adjustResizePos, which redraws the selected pixels into a new bitmap kept in
''' m_CroppedBm and shown in pctPhoto. File_Name must be set before the form loads, and m_CroppedBm
''' holds the latest crop when OK closes the form.
''' </summary>
Public Class frmPhoto


#Region "Declaration"
    Dim m_X2 As Single
    Dim m_Y2 As Single
    Dim w As Integer
    Dim h As Integer
    Dim PicWid As Single
    Dim PicHgt As Single
    Dim curX, curY As Integer
    Dim rr As Integer


    ''' <summary>
    ''' Shared, so every instance sees them; each successful ResizeImage call overwrites them with
    ''' the scaled size.
    ''' </summary>
    Private Shared _newWidth As Integer = 324
    Private Shared _newHeight As Integer = 329
    Private staticX, staticY As Boolean

    Private Const GAP As Single = 20 ' Gap from left and right 
    ''' <summary>
    ''' Set by the MouseDown handlers and cleared on MouseUp; the MouseMove handlers do nothing
    ''' unless their flag is set.
    ''' </summary>
    Dim dragging, resizing As Boolean
    ''' <summary>
    ''' Copy of the displayed image; adjustResizePos disposes and rebuilds it on every crop.
    ''' </summary>
    Dim bm_source As Bitmap
    Public File_Name As String
    ''' <summary>
    ''' Replaced on every crop; the previous bitmap is disposed only after pctPhoto shows the new
    ''' one.
    ''' </summary>
    Public m_CroppedBm As Bitmap
    Private Shared Property _OriginalFileName As String = String.Empty
#End Region

#Region "MyPhoto"


    ''' <summary>
    ''' Closing a modal form without setting DialogResult gives the caller Cancel.
    ''' </summary>
    Private Sub frmPhoto_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then
            e.Handled = True
            Me.Close()
        End If
    End Sub

    Private Sub frmPhoto_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Any failure, such as a missing or unreadable file, is reported and the form closes
        ' with a Cancel result.
        Try
            ' The target box stays 305 by 329 whatever the image size; ResizeImage then fits the
            ' image inside it.
            Dim width As Integer = 305 ' If image load is less then width of panel then 305 use as picture width
            Dim height As Integer = 329 ' If image load is less then height of panel then 329 use as picture height

            ' Image.FromFile keeps the file locked until the image is disposed, which happens
            ' right after the scaled copy is made.
            Dim _image As Image = Image.FromFile(File_Name)
            If _image.Width < 305 Then
                width = 305
            End If
            If _image.Height < 329 Then
                height = 329
            End If

            Dim _timage As Image = ResizeImage(File_Name, _image, New System.Drawing.Size(width, height))
            _image.Dispose()

            picSelectPhoto.Width = width
            picSelectPhoto.Height = height
            picSelectPhoto.Image = _timage
            ' Centres the picture box in the panel; a panel 345 wide would give X = (345 - 305) /
            ' 2 = 20.
            picSelectPhoto.Location = New Point(CInt(((pnlPhoto.Width) - (picSelectPhoto.Width)) / 2), CInt(((pnlPhoto.Height) - (picSelectPhoto.Height)) / 2))

            lblSelector.Size = New System.Drawing.Size(120, 120)
            lblSelector.Location = New System.Drawing.Point(76, 69)
            ' Parenting to the picture box puts the selector's Location in picture-box pixels,
            ' which adjustResizePos uses directly as the source rectangle of the crop.
            lblSelector.Parent = picSelectPhoto

            SetResizeLocation()
            w = Me.Width
            h = Me.Height

            ' Integer division centres the form in the screen's working area.
            Me.Top = My.Computer.Screen.WorkingArea.Height \ 2 - Me.Height \ 2
            Me.Left = My.Computer.Screen.WorkingArea.Width \ 2 - Me.Width \ 2

            ' Builds the first crop preview so pctPhoto is filled before any mouse action.
            adjustResizePos(lblSelector.Location.X, lblSelector.Location.Y)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            ' Setting DialogResult on a modal form closes it.
            Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        End Try
    End Sub

    ''' <summary>
    ''' Returns a new bitmap the caller owns, or Nothing if any step throws.
    ''' </summary>
    Public Shared Function ResizeImage(ByVal originalImageFileName As String, ByVal image As Image, ByVal size As Size, Optional ByVal preserveAspectRatio As Boolean = True) As Image
        _OriginalFileName = originalImageFileName

        Dim newWidth As Integer
        Dim newHeight As Integer
        Try
            If preserveAspectRatio Then
                Dim originalWidth As Integer = image.Width
                Dim originalHeight As Integer = image.Height
                Dim percentWidth As Single = CSng(size.Width) / CSng(originalWidth)
                Dim percentHeight As Single = CSng(size.Height) / CSng(originalHeight)
                ' The smaller ratio lets both sides fit; 610 by 400 into 305 by 329 gives ratios
                ' 0.5 and 0.8225, so 0.5 is used and the result is 305 by 200.
                Dim percent As Single = If(percentHeight < percentWidth, percentHeight, percentWidth)
                newWidth = CInt((originalWidth * percent))
                newHeight = CInt((originalHeight * percent))
            Else
                newWidth = size.Width
                newHeight = size.Height
            End If

            Dim newImage As Image = New Bitmap(newWidth, newHeight)
            Using graphicsHandle As Graphics = Graphics.FromImage(newImage)
                graphicsHandle.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
                graphicsHandle.DrawImage(image, 0, 0, newWidth, newHeight)
            End Using


            _newWidth = newWidth
            _newHeight = newHeight

            Return newImage
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Each call copies the displayed image, then scales the selector's rectangle of it onto a
    ''' bitmap the size of pctPhoto; any exception is swallowed and the previous preview stays.
    ''' </summary>
    Public Sub adjustResizePos(ByVal x As Integer, ByVal y As Integer)
        Try
            Dim recsource As Rectangle
            Dim RecDest As Rectangle
            SetResizeLocation()
            If bm_source IsNot Nothing Then bm_source.Dispose()
            bm_source = New Bitmap(picSelectPhoto.Image)

            'Make a bitmap for the result.

            recsource = New Rectangle(lblSelector.Location.X, lblSelector.Location.Y, lblSelector.Width, lblSelector.Height)
            ' The destination covers all of pctPhoto, so a 120-pixel selection is stretched or
            ' shrunk to that size.
            RecDest = New Rectangle(0, 0, pctPhoto.Width, pctPhoto.Height)

            ' The old crop is kept until pctPhoto holds the new one, so the picture box never
            ' shows a disposed bitmap.
            Dim oldCroppedBm As Bitmap = m_CroppedBm
            m_CroppedBm = New Bitmap(pctPhoto.Width, pctPhoto.Height)

            'Make a Graphics object for the result Bitmap.
            Using gr_dest = Graphics.FromImage(m_CroppedBm)
                gr_dest.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality
                gr_dest.CompositingQuality = System.Drawing.Drawing2D.CompositingQuality.HighQuality
                gr_dest.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
                gr_dest.DrawImage(bm_source, RecDest, recsource, GraphicsUnit.Pixel)

            End Using
            pctPhoto.Image = m_CroppedBm
            If oldCroppedBm IsNot Nothing Then oldCroppedBm.Dispose()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub SetResizeLocation()
        ' Places the handle at the selector's bottom-right corner, shifted by half the difference
        ' between 260 or 295 and the picture size; with a 305-wide picture and the selector at 76
        ' with width 120, X = 200 - lblResize.Width - 22.5, then rounded.
        lblResize.Location = New Point(CInt(lblSelector.Left + lblSelector.Width + 4 - (lblResize.Width + 0) + ((260 - picSelectPhoto.Width) / 2)), CInt(lblSelector.Top + lblSelector.Height - 8 - lblResize.Height + ((295 - picSelectPhoto.Height) / 2)))
    End Sub


    Private Sub lblSelector_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lblSelector.MouseDown
        dragging = True
        Me.lblSelector.BringToFront()
        ' Stores the grab point inside the selector; since e.X is relative to the moving selector,
        ' the delta stays the mouse travel since the last move.
        curX = e.X
        curY = e.Y
        lblSelector.Cursor = Cursors.SizeAll
    End Sub

    Private Sub lblSelector_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lblSelector.MouseMove
        Try
            If dragging Then
                ' A move that would put the left or top edge under 1 is dropped entirely rather
                ' than clamped, so a fast drag can stop short of the edge.
                If (lblSelector.Left + e.X - curX < 1) Or _
                   (lblSelector.Top + e.Y - curY < 1) Then
                    ' Stop lblSelector reaching left of pnlPhoto
                Else
                    ' The same all-or-nothing rule applies on the right and bottom against the
                    ' picture box size.
                    If (lblSelector.Left + e.X - curX + lblSelector.Width > picSelectPhoto.Width) Or _
                        (lblSelector.Top + e.Y - curY + lblSelector.Height > picSelectPhoto.Height) Then
                        'Stop lblSelector reaching right of pnlPhoto
                    Else
                        lblSelector.Left = lblSelector.Left + e.X - curX
                        lblSelector.Top = lblSelector.Top + e.Y - curY
                        SetResizeLocation()
                    End If
                End If
            End If
        Catch ex As Exception

        End Try

    End Sub

    Private Sub lblSelector_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lblSelector.MouseUp
        Try
            dragging = False
            resizing = False
            ' The crop is refreshed only on release, not during the drag.
            adjustResizePos(lblSelector.Location.X, lblSelector.Location.Y)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Also refreshes the crop when a drag leaves the handle.
    ''' </summary>
    Private Sub lblResize_DragLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblResize.DragLeave
        adjustResizePos(lblSelector.Location.X, lblSelector.Location.Y)
    End Sub

    Private Sub lblResize_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lblResize.MouseDown
        curX = e.X
        curY = e.Y
        resizing = True
        lblSelector.SuspendLayout()
        lblResize.Cursor = Cursors.SizeNWSE
    End Sub

    Private Sub lblResize_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblResize.MouseHover
        lblResize.Cursor = Cursors.SizeNWSE
    End Sub
    Private Sub lblResize_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lblResize.MouseMove
        'If dragging then change size
        Dim wid As Integer
        Dim ht As Integer
        Try
            If resizing Then

                lblSelector.Cursor = Cursors.SizeAll
                Dim c As Control = CType(sender, Control)
                ' New size is the current size plus the mouse travel from the point grabbed on the
                ' handle.
                wid = lblSelector.Width + e.X - curX
                ht = lblSelector.Height + e.Y - curY


                'Stop sizing before panel boundaries are reached.
                If (wid < 0) Or (ht < 0) Then
                Else
                    ' Growth is refused while the selector already overflows the bottom or right
                    ' edge; shrinking is still allowed.
                    If (lblSelector.Height + lblSelector.Top > picSelectPhoto.Height) And (ht > lblSelector.Height) Then
                    Else
                        If (lblSelector.Width + lblSelector.Left > picSelectPhoto.Width) And (wid > lblSelector.Width) Then
                        Else
                            'Otherwise, allow the resize.
                            lblSelector.Width = wid
                            ' Only the width drives the size; the height value is checked for
                            ' negatives but then replaced by the width.
                            lblSelector.Height = lblSelector.Width 'ensure the selector stays square.

                            'Stop sizing of lblSelector before it resizes anymore than the bottom right corner of the image.

                            If (lblSelector.Height + lblSelector.Top > picSelectPhoto.Height) Then
                                ' Trims an overflow at the bottom: top 200, height 150 and a
                                ' picture 329 high give 350, so height becomes 150 - 21 = 129 and
                                ' the width follows.
                                lblSelector.Height = lblSelector.Height - ((lblSelector.Height + lblSelector.Top) - picSelectPhoto.Height)
                                lblSelector.Width = lblSelector.Height
                            End If

                            ' Runs after the bottom trim, so the final square fits both edges.
                            If (lblSelector.Width + lblSelector.Left > picSelectPhoto.Width) Then
                                lblSelector.Width = lblSelector.Width - ((lblSelector.Width + lblSelector.Left) - picSelectPhoto.Width)
                                lblSelector.Height = lblSelector.Width
                            End If


                            SetResizeLocation()
                            'Show new position.
                            c.BringToFront()
                            c.Invalidate()
                        End If

                    End If
                End If
            End If
        Catch ex As Exception

        End Try

    End Sub

    Private Sub lblResize_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lblResize.MouseUp
        resizing = False
        dragging = False
        lblSelector.BorderStyle = BorderStyle.Fixed3D
        ' Ending a resize refreshes the crop as a drag release does.
        adjustResizePos(lblSelector.Location.X, lblSelector.Location.Y)
    End Sub

    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim Result As CreateParams = MyBase.CreateParams
            ' Adds the extended style bit &H2000000 while keeping every style the base form
            ' requests.
            Result.ExStyle = Result.ExStyle Or &H2000000
            Return Result
        End Get
    End Property

#End Region

#Region "Buttons"
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' m_CroppedBm holds the crop made at the last mouse release.
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
#End Region


End Class
