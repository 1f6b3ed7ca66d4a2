' Copies the user's stored profile photo to a freshly named file under TEMP_PATH for viewing, and
' keeps the photo label's hover state and cursor in step with whether a viewable photo exists.
' Mouse enter re-checks HasViewablePhoto into _hasFullPhoto and sets _photoHover; mouse leave
' clears it; both invalidate the label so it repaints with the new flag.
Imports System.Security.AccessControl
Imports OM.Controls
Imports OM.Packet.Protocol
Imports OM.Common

Partial Public Class UserProperties
    Inherits OM.Plugin.frmBorder

    Private Function ResolveViewablePhotoPath() As String
        Try
            If _user Is Nothing OrElse String.IsNullOrEmpty(_user.PhotoKey) Then Return String.Empty

            Dim sourcePath = GetProfileBigPath(_user.PhotoKey)
            ' The big-profile path is tried first; if no file is there, the raw key under
            ' PROFILE_PATH is the fallback.
            If Not IO.File.Exists(sourcePath) Then sourcePath = IO.Path.Combine(PROFILE_PATH, _user.PhotoKey)
            If Not IO.File.Exists(sourcePath) Then Return String.Empty

            Try
                ' Earlier view copies for this key are removed, and each failed delete is ignored
                ' so it cannot block the new copy.
                For Each path In IO.Directory.GetFiles(TEMP_PATH, _user.PhotoKey & "_view_*.jpg")
                    Try
                        IO.File.Delete(path)
                    Catch
                    End Try
                Next
            Catch
            End Try

            ' The tick count gives every copy a new name, so it never collides with an older copy
            ' that could not be deleted.
            Dim targetPath = IO.Path.Combine(TEMP_PATH, String.Format("{0}_view_{1}.jpg", _user.PhotoKey, DateTime.Now.Ticks))
            IO.File.Copy(sourcePath, targetPath, True)
            Return targetPath

        Catch ex As Exception
            LogData(ex)
        End Try
        Return String.Empty
    End Function

    Private Sub UpdatePhotoClickAffordance()
        Try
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
