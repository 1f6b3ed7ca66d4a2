' A notification whose left status strip turns silver when its message contains the translated
' "Logged Off" text and green otherwise, and is recolored on every message change.
Imports OM.Common

Public Class StatusNotification

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(text__1 As String)
        MyBase.New(text__1, 100)
        InitializeComponent()
        Me.DoubleBuffered = True
        Moddoublebuffer.DoubleBufferedToAllControls(Me)
        ApplyLeftColor(text__1)
        IsStatusNotification = True
    End Sub

    Private Sub ApplyLeftColor(msg As String)
        ' Matching on the translated phrase lets localized messages be recognized.
        If msg.Contains(Modcommon.ChangeLanguageForText("Logged Off")) Then
            pnlStatus.BackColor = Color.Silver
        Else
            pnlStatus.BackColor = Color.FromArgb(0, 192, 0)
        End If
    End Sub

    Public Overrides Sub ChangeNotificationMessage(msg As String)
        Try
            MyBase.ChangeNotificationMessage(msg)
            ApplyLeftColor(msg)
            ' Repaints the strip at once so the new color shows with the new text.
            pnlStatus.Refresh()
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

End Class
