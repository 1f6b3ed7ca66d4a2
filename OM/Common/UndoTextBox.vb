' Keeps a list of every text value so that Undo can step back one edit at a time. OnTextChanged
' appends each new value unless ignoreChange is set. Undo restores the second-to-last entry and
' drops the last. Exceptions are passed to LogData.
Imports System
Imports System.Windows.Forms
Imports OM.Common.Func

Namespace Common
Public Class UndoTextBox : Inherits TextBox
    Private ignoreChange As Boolean = False
    Private storage As List(Of String) = Nothing

    Protected Overrides Sub OnCreateControl()
        MyBase.OnCreateControl()

        If storage Is Nothing Then
            storage = New List(Of String)
        End If
    End Sub

    Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)
        MyBase.OnTextChanged(e)

        Try
            If ignoreChange = False Then
                storage.Add(Me.Text)
            End If

        Catch ex As Exception
            LogData(ex)

        End Try
    End Sub

    Public Sub ClearUndo()

        Try
            storage.Clear()

        Catch ex As Exception
            LogData(ex)

        End Try

    End Sub

    Public Sub Undo()

        Try
            If storage.Count > 1 Then
                ' ignoreChange stops the Text assignment from being appended again. For example,
                ' ["a","ab","abc"] becomes Text "ab" with history ["a","ab"].
                ignoreChange = True
                Me.Text = storage(storage.Count - 2)
                storage.RemoveAt(storage.Count - 1)

                Me.SelectionStart = Me.Text.Length
                ignoreChange = False
            Else
                ' When one or no entries remain, the box and the history are both emptied.
                ignoreChange = True
                Me.Text = ""
                storage.Clear()
                ignoreChange = False
            End If

        Catch ex As Exception
            LogData(ex)

        End Try
    End Sub

End Class
End Namespace
