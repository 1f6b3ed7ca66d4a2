Namespace Snip

    ''' <summary>
    ''' The window that shows a screen clip (Image) for the chat it was taken in (ChatKey); the clip
    ''' goes back to a chat through the host (IPluginHost.OpenChatForm).
    ''' </summary>
    Public Class ImageEditor
        Inherits Form

        Private ReadOnly _picture As New PictureBox With {.Dock = DockStyle.Fill, .SizeMode = PictureBoxSizeMode.Zoom}

        Public Property ChatKey As String = String.Empty
        Public Property Host As Plugin.IPluginHost

        Public Sub New()
            Controls.Add(_picture)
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

    End Class

End Namespace
