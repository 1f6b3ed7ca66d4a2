''' <summary>
''' Keeps a grey hint in TBox while the box is empty and unfocused. The property stores the hint and
''' writes it into the box, and the focus handlers compare against it to clear or restore it.
''' </summary>
Public Class WaterMarkText
    Private _waterMarkText As String

    <System.ComponentModel.Category("Appearance")>
    Public Property WaterMarkText As String
        Get
            Return _waterMarkText
        End Get
        Set(value As String)
            ' Setting the hint overwrites any typed text, even with an empty value, but only a
            ' non-empty hint turns the text grey.
            TBox.Text = value
            _waterMarkText = value
            If Not String.IsNullOrEmpty(value) Then
                TBox.ForeColor = Color.Gray
            End If
        End Set
    End Property

    Private Sub TBox_LostFocus(sender As Object, e As EventArgs) Handles TBox.LostFocus
        ' The hint returns only when the user left the box empty.
        If Not String.IsNullOrEmpty(Me.WaterMarkText) AndAlso String.IsNullOrEmpty(TBox.Text) Then
            TBox.Text = Me.WaterMarkText
            TBox.ForeColor = Color.Gray
        End If
    End Sub

    Private Sub TBox_GotFocus(sender As Object, e As EventArgs) Handles TBox.GotFocus
        ' Hint is detected by exact text match in the grey hint colour; only then is the box emptied for typing.
        If Not String.IsNullOrEmpty(Me.WaterMarkText) AndAlso TBox.ForeColor = Color.Gray AndAlso TBox.Text.Equals(Me.WaterMarkText) Then
            TBox.Text = String.Empty
            ' Typed text must differ from grey so that the focus check does not erase it.
            TBox.ForeColor = Color.Black
        End If
    End Sub
End Class
