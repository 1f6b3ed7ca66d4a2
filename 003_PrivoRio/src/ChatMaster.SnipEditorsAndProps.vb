' Tracks image editors by key in two dictionaries kept in step, one holding the editor and one its
' owner, and exposes a status icon string and a loaded flag.
Imports OM.Common
Imports OM.Snip

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

    Private WithEvents txtCmdArgTooltip As TextBox
    Public WithEvents mnuFiles As ContextMenuStrip

    Public Property MessageStatusIcon() As String
        Get
            Return _messageStatusIcon
        End Get
        Set(ByVal value As String)
            _messageStatusIcon = value
        End Set
    End Property

    Public ReadOnly Property IsLoaded As Boolean
        Get
            Return _loaded
        End Get
    End Property

    Private Function GetSnipEditor(key As String) As ImageEditor
        If String.IsNullOrEmpty(key) Then Return Nothing

        Dim editor As ImageEditor = Nothing
        ' A stored editor that is null or disposed is pruned from both maps, so callers see
        ' Nothing instead.
        If _snipEditors.TryGetValue(key, editor) AndAlso (editor Is Nothing OrElse editor.IsDisposed) Then
            _snipEditors.Remove(key)
            _snipEditorOwners.Remove(key)
            Return Nothing
        End If
        Return editor
    End Function

    Private Sub SetSnipEditor(key As String, editor As ImageEditor)
        If String.IsNullOrEmpty(key) Then Return
        ' Passing Nothing clears the key; otherwise the editor is stored with this instance as its
        ' owner.
        If editor Is Nothing Then
            _snipEditors.Remove(key)
            _snipEditorOwners.Remove(key)
        Else
            _snipEditors(key) = editor
            _snipEditorOwners(key) = Me
        End If
    End Sub

    ''' <summary>
    ''' True lets the window show without taking focus.
    ''' </summary>
    Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
        Get
            Return True
        End Get
    End Property

End Class
