' Static helpers for caret work on a WinForms TextBox: reading and setting the selection,
' splitting text at the caret and estimating the pixel point just after the typed text, where a
' popup can be placed. Several helpers select a range to read it and then restore a zero-length
' selection at the original caret, so callers see the caret unchanged but any earlier selection
' length is lost. Pixel estimates combine GDI+ MeasureString on a 1x1 bitmap with a hidden
' RichTextBox for multi-line text. Failures are logged and the function's default value returned.
Imports System.Runtime.InteropServices
Imports OM

Public Class ChatCommandStringHelper

#Region "Windows APIs"

    <DllImport("user32", EntryPoint:="GetCaretPos")>
    Private Shared Function GetCaretPos(ByRef p As Point) As Integer
    End Function

    <DllImport("user32", EntryPoint:="SetCaretPos")>
    Private Shared Function SetCaretPos(ByVal x As Integer, ByVal y As Integer) As Integer
    End Function

#End Region


#Region "Methods"

    Public Shared Function GetCurLocation() As Point
        Try
            Dim pointCur As New Point

            ' GetCaretPos fills the point with client coordinates of the focused window's caret.
            GetCaretPos(pointCur)

            Return pointCur
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Return text before the current cursor position
    ''' </summary>
    Public Shared Function BeforeCurPosition(text As String, curPos As Short) As String
        Try
            ' Short caps the position at 32767; a position past the end makes Substring throw,
            ' which is logged.
            Return text.Substring(0, curPos)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Return text after the current cursor position
    ''' </summary>
    Public Shared Function AfterCurPosition(text As String, curPos As Short) As String
        Try
            Return text.Substring(curPos, text.Length - curPos)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Return before the current cursor position
    ''' </summary>
    Public Shared Function BeforeCurPosition(tBox As TextBox) As String
        Try
            Dim curPosition As Short = ChatCommandStringHelper.GetCurPosition(tBox)
            ' The last argument reaches TextBox.Select as a length, so 0 and curPosition select
            ' the first curPosition characters.
            Dim text As String = ChatCommandStringHelper.GetSelectionText(tBox, 0, curPosition)
            ' Restores the caret, since reading the text required changing the selection.
            ChatCommandStringHelper.SetCurPosition(tBox, curPosition, 0)
            Return text
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Return after the current cursor position
    ''' </summary>
    Public Shared Function AfterCurPosition(tBox As TextBox) As String
        Try
            Dim curPosition As Short = ChatCommandStringHelper.GetCurPosition(tBox)
            ' The length TextLength - curPosition runs the selection to the end of the text.
            Dim text As String = ChatCommandStringHelper.GetSelectionText(tBox, curPosition, tBox.TextLength - curPosition)
            ChatCommandStringHelper.SetCurPosition(tBox, curPosition, 0)
            Return text
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Get the SelectionStart of the TextBox control
    ''' </summary>
    Public Shared Function GetCurPosition(tBox As TextBox) As Short
        Try
            ' SelectionStart above 32767 throws OverflowException in this conversion; it is logged
            ' and 0 returned.
            Return CType(tBox.SelectionStart, Short)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Get the Selection Text of the TextBox control
    ''' </summary>
    Public Shared Function GetSelectionText(tBox As TextBox, startPos As Short, endPos As Short) As String
        Try
            ChatCommandStringHelper.SetCurPosition(tBox, startPos, endPos)
            Return tBox.SelectedText
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Set Cursor position in TextBox control
    ''' </summary>
    Public Shared Sub SetCurPosition(tBox As TextBox, startPos As Short, endPos As Short)
        Try
            tBox.Select(startPos, endPos)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Function CurrentCharacterPosition(tBox As TextBox) As Point
        Try
            ' Uses the whole box text and a 5 px gap to the right of it.
            Return ChatCommandStringHelper.CurrentCharacterPosition(tBox, tBox.Text, 5)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Return the current character's position
    ''' </summary>
    Public Shared Function CurrentCharacterPosition(tBox As TextBox, text As String, addWidth As Short) As Point
        ' X is box Left plus measured text width plus addWidth; Y is box Top plus text height.
        ' Left and Top are in the parent's coordinates, so the point suits a sibling control.
        Try
            Dim selStart As Integer = tBox.SelectionStart
            Dim line As Integer = tBox.GetLineFromCharIndex(selStart)
            Dim column As Integer = selStart - tBox.GetFirstCharIndexFromLine(line)
            Dim measuredSize As SizeF = ChatCommandStringHelper.MeasureString(tBox.Font, text)
            ' Splitting on CR alone leaves the LF at the start of each later piece.
            Dim eachLine As String() = text.Split(New Char() {vbCr})
            Dim mHeight As Short = measuredSize.Height

            ' For multiple lines, height comes from the caret's line in a hidden RichTextBox and
            ' width from the last line only, so X follows the last line's end.
            If eachLine.Length > 1 Then
                mHeight = ChatCommandStringHelper.GetLocationOfCurPosition(tBox, eachLine).Y
                measuredSize = ChatCommandStringHelper.MeasureString(tBox.Font, eachLine(eachLine.Length - 1))
            End If

            Dim pt As New Point((tBox.Left + measuredSize.Width + addWidth), (tBox.Top + mHeight))
            Return pt
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function

    Public Shared Function GetTextUntilCurPosition(tBox As TextBox) As String
        ' Left returns the first SelectionStart characters, or the whole text if shorter.
        Return Left(tBox.Text, tBox.SelectionStart)
    End Function

    Private Shared Function GetLocationOfCurPosition(tBox As TextBox, aText As String()) As Point
        Try
            Dim rtBox As New RichTextBox
            Dim rows As Short = aText.Length
            rtBox.Visible = False
            rtBox.Text = ChatCommandStringHelper.GetTextUntilCurPosition(tBox)
            rtBox.Size = tBox.Size
            rtBox.Font = tBox.Font
            ' Reads the pixel position of the last character before the caret in a box matching
            ' the real one's size and font.
            Dim pt As Point = rtBox.GetPositionFromCharIndex(rtBox.Text.Length - 1)
            ' A blank last line means the caret sits on a new empty line, so the point drops 35 px
            ' instead of the 20 px used to go below a line with text.
            If String.IsNullOrEmpty(aText(rows - 1).Trim()) Then
                pt.Y = pt.Y + 35
            Else
                pt.Y = pt.Y + 20
            End If
            rtBox.Dispose()

            Return pt
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function

    Public Shared Function MeasureString(tBox As TextBox) As SizeF
        Try
            Return ChatCommandStringHelper.MeasureString(tBox.Font, tBox.Text)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function

    Public Shared Function MeasureString(f As Font, t As String) As SizeF
        Try
            ' The bitmap exists only to supply a Graphics for measuring; both objects are disposed
            ' even on the early Return.
            Using img As New Bitmap(1, 1)
                Using drawing As Graphics = Graphics.FromImage(img)

                    Return drawing.MeasureString(t, f)
                End Using
            End Using
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function

#End Region

End Class
