Namespace Snip

    ''' <summary>
    ''' The window that shows a screen clip (Image) for the chat it was taken in (ChatKey); the clip
    ''' goes back to a chat through the host (IPluginHost.OpenChatForm).
    ''' </summary>
    Public Class ImageEditor
        Inherits Form

        Private ReadOnly _picture As New PictureBox With {.Dock = DockStyle.Fill, .SizeMode = PictureBoxSizeMode.Zoom}
        Private WithEvents _btnSend As New Button With {.Dock = DockStyle.Bottom, .Text = "Send"}

        Public Property ChatKey As String = String.Empty
        Public Property Host As Plugin.IPluginHost

        Public Sub New()
            Controls.Add(_picture)
            Controls.Add(_btnSend)
            StartPosition = FormStartPosition.CenterScreen
            Size = New Size(640, 480)
        End Sub

        Public Property Image As Image
            Get
                Return _picture.Image
            End Get
            Set(value As Image)
                _picture.Image = value
            End Set
        End Property

        ''' <summary>Opens the chat with chatKey (for a new clip) through the host.</summary>
        Public Sub OpenChat(chatKey As String)
            Try
                Me.ChatKey = chatKey
                Host?.OpenChatForm(chatKey, String.Empty, False)
            Catch ex As Exception
                Common.Func.LogData("ImageEditor-OpenChat", ex)
            End Try
        End Sub

        Private Sub _btnSend_Click(sender As Object, e As EventArgs) Handles _btnSend.Click
            SendClip()
        End Sub

        ''' <summary>Saves the clip as a picture in TEMP_PATH and hands it to its chat's file send (IPluginHost.OpenChatForm).</summary>
        Public Sub SendClip()
            Try
                If Image Is Nothing OrElse Host Is Nothing Then Exit Sub
                Dim filename As String = IO.Path.Combine(Common.Modcommon.TEMP_PATH, String.Format("Screenshot_{0:yyyyMMdd_HHmmss}.png", Now))
                Image.Save(filename, Imaging.ImageFormat.Png)
                Host.OpenChatForm(ChatKey, filename, True)
                Close()
            Catch ex As Exception
                Common.Func.LogData("ImageEditor-SendClip", ex)
            End Try
        End Sub

    End Class

End Namespace
