' Extends Label with a selected state that switches the border, a fixed blue background and the
' selected or normal image. Hover and leave handlers swap the background either between
' OpacityColor and OrgBackColor, or between the chip colour and transparent. In the second case,
' selected labels are skipped.
Imports OM.Common.Func
Imports OM.Common.Modcommon
Namespace Common
Public Class LabelEx
    Inherits System.Windows.Forms.Label
    Private _isSelected As Boolean
    Public Property NormalImg As Image
    Public Property SelectedImg As Image
    ''' <summary>When set, hovering shows OpacityColor and leaving restores OrgBackColor.</summary>
    Public Property NeedOpacity As Boolean
    Public Property OpacityColor As Color = Color.Transparent
    Public Property OrgBackColor As Color = Color.Transparent

    Public Property IsSelected() As Boolean
        Get
            Return Me._isSelected
        End Get
        Set(value As Boolean)
            ' Selecting always assigns SelectedImg, even when it is Nothing. Deselecting keeps the
            ' current image when NormalImg is Nothing.
            Me._isSelected = value
            If value Then
                Me.BorderStyle = BorderStyle.FixedSingle
                Me.BackColor = "#3a86ff".ToColor
                Me.Image = Me.SelectedImg
            Else
                Me.BorderStyle = BorderStyle.None
                Me.BackColor = Color.Transparent
                If Me.NormalImg IsNot Nothing Then Me.Image = Me.NormalImg
            End If
        End Set
    End Property
    ''' <summary>
    ''' Calls OnClick, so Click handlers run as if the user had clicked the label.
    ''' </summary>
    Public Sub RaiseClick()
        Me.OnClick(EventArgs.Empty)
    End Sub
    ''' <summary>
    ''' NeedOpacity is checked first, so even a selected label's background changes on hover and is
    ''' replaced by OrgBackColor on leave.
    ''' </summary>
    Private Sub LabelEx_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseHover
        If Me.NeedOpacity Then
            Me.BackColor = Me.OpacityColor
        ElseIf Not Me._isSelected Then
            Me.BackColor = CommonCardStyle.ChipBackColor
        End If
    End Sub
    Private Sub LabelEx_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseLeave
        If Me.NeedOpacity Then
            Me.BackColor = Me.OrgBackColor
        ElseIf Not Me._isSelected Then
            Me.BackColor = Color.Transparent
        End If
    End Sub
End Class
End Namespace
