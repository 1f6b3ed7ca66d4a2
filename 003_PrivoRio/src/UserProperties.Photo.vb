' Manages the profile photo label on the user properties form: hover cursor, hover flag and
' click-to-open. On mouse enter, the code checks whether a photo file exists for _user.PhotoKey.
' It looks first at GetProfileBigPath, then under PROFILE_PATH, and shows a hand cursor only if
' one is found. On click, it copies that file to a new timestamped file in TEMP_PATH and opens the
' copy through the shell on a thread-pool thread. Earlier copies for the same key are deleted
' first.
Imports OM
Imports OM.Structure
Imports OM.Packet
Imports OM.Common.Func
Imports System.Threading
Imports System.Drawing.Text
Imports System.Drawing.Drawing2D
Imports OM.User
Imports OM.Client
Imports System.IO
Partial Public Class UserProperties
    Inherits OM.Plugin.frmBorder

    Dim _user As LUser
    Dim _hasFullPhoto As Boolean
    Dim _photoHover As Boolean

    Private Sub ToolTipTimer_Tick(sender As Object, e As EventArgs) Handles ToolTipTimer.Tick
        Try
            ' Stopping the timer first means the tooltips are cleared once per timer start.
            Me.ToolTipTimer.Stop()
            Me.ToolTip1.RemoveAll()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub lblPhoto_Click(sender As Object, e As EventArgs) Handles lblPhoto.Click
        Try
            Dim imagePath As String = ResolveViewablePhotoPath()
            If String.IsNullOrEmpty(imagePath) Then
                Return
            End If

            OpenFileInBackground(imagePath)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The shell launch runs on the thread pool so it does not block the UI thread, and its
    ''' exceptions are logged there because they cannot reach the caller's Try.
    ''' </summary>
    Private Sub OpenFileInBackground(path As String)
        ThreadPool.QueueUserWorkItem(Sub()
                                         Try
                                             Process.Start(New ProcessStartInfo With {
                                                           .FileName = path,
                                                           .UseShellExecute = True
                                                           })
                                         Catch ex As Exception
                                             LogData(ex)
                                         End Try
                                     End Sub)
    End Sub
    ''' <summary>
    ''' Uses the same lookup order as ResolveViewablePhotoPath and returns False when there is no
    ''' user or the key is empty.
    ''' </summary>
    Private Function HasViewablePhoto() As Boolean
        If _user Is Nothing OrElse String.IsNullOrEmpty(_user.PhotoKey) Then
            Return False
        End If

        If File.Exists(GetProfileBigPath(_user.PhotoKey)) Then
            Return True
        End If

        Return File.Exists(Path.Combine(PROFILE_PATH, _user.PhotoKey))
    End Function
    Private Function ResolveViewablePhotoPath() As String
        Try
            If _user Is Nothing OrElse String.IsNullOrEmpty(_user.PhotoKey) Then
                Return String.Empty
            End If

            Dim sourcePath As String = GetProfileBigPath(_user.PhotoKey)
            If Not File.Exists(sourcePath) Then
                sourcePath = Path.Combine(PROFILE_PATH, _user.PhotoKey)
            End If

            If Not File.Exists(sourcePath) Then
                Return String.Empty
            End If

            Try
                ' Failures are swallowed both per file and for the whole listing, so a copy that
                ' cannot be deleted never stops the new copy.
                For Each tempPath As String In Directory.GetFiles(TEMP_PATH, String.Concat(_user.PhotoKey, "_view_*.jpg"))
                    Try
                        File.Delete(tempPath)
                    Catch
                    End Try
                Next
            Catch
            End Try

            ' The tick count gives each click a distinct name, for example key "ab12" gives
            ' "ab12_view_<ticks>.jpg".
            Dim targetPath As String = Path.Combine(TEMP_PATH, String.Format("{0}_view_{1}.jpg", _user.PhotoKey, DateTime.Now.Ticks))
            File.Copy(sourcePath, targetPath, True)
            Return targetPath
        Catch ex As Exception
            LogData(ex)
        End Try
        ' This line is reached only after an exception has been logged.
        Return String.Empty
    End Function
    Private Sub UpdatePhotoClickAffordance()
        Try
            ' The check runs again on every mouse enter, so a photo that appears later is picked
            ' up.
            _hasFullPhoto = HasViewablePhoto()
            lblPhoto.Cursor = If(_hasFullPhoto, Cursors.Hand, Cursors.Default)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub lblPhoto_MouseEnter(sender As Object, e As EventArgs) Handles lblPhoto.MouseEnter
        Try
            UpdatePhotoClickAffordance()
            _photoHover = True
            lblPhoto.Invalidate()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblPhoto_MouseLeave(sender As Object, e As EventArgs) Handles lblPhoto.MouseLeave
        _photoHover = False
        lblPhoto.Invalidate()
    End Sub

End Class
