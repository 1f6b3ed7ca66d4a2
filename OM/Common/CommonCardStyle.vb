Namespace Common
''' <summary>
''' Every colour is derived from the Template values each time it is read, so a theme switch shows
''' up on the next read without any reset.
''' </summary>
Public Class CommonCardStyle
    Public Shared ReadOnly Property CardBackColor As Color
        Get
            ' Shade adds the same offset to R, G and B. Dark themes lighten and light themes
            ' darken. For example, a background of (30,30,30) on a dark theme gives (42,42,42).
            Return Shade(Template.LEFT_BG_COLOR, If(Template.IS_DARK_THEME, 12, -8))
        End Get
    End Property

    Public Shared ReadOnly Property CardBorderColor As Color
        Get
            Return Shade(Template.LEFT_BG_COLOR, If(Template.IS_DARK_THEME, 22, -20))
        End Get
    End Property

    Public Shared ReadOnly Property CardHoverBackColor As Color
        Get
            Return Shade(Template.LEFT_BG_COLOR, If(Template.IS_DARK_THEME, 20, -14))
        End Get
    End Property

    Public Shared ReadOnly Property CardHoverBorderColor As Color
        Get
            Return Shade(Template.LEFT_BG_COLOR, If(Template.IS_DARK_THEME, 34, -34))
        End Get
    End Property

    Public Shared ReadOnly Property CardSelectedBackColor As Color
        Get
            Return Blend(Template.LEFT_BG_COLOR, Template.SELECT_BLUE_COLOR, If(Template.IS_DARK_THEME, 0.26F, 0.12F))
        End Get
    End Property

    Public Shared ReadOnly Property CardSelectedBorderColor As Color
        Get
            Return Template.SELECT_BLUE_COLOR
        End Get
    End Property

    Public Shared ReadOnly Property RowRuleColor As Color
        Get
            Return Shade(Template.LEFT_BG_COLOR, If(Template.IS_DARK_THEME, 13, -13))
        End Get
    End Property

    Public Shared ReadOnly Property HeadRuleColor As Color
        Get
            Return Shade(Template.LEFT_BG_COLOR, If(Template.IS_DARK_THEME, 24, -24))
        End Get
    End Property

    Public Shared ReadOnly Property RowHoverBackColor As Color
        Get
            Return Blend(Template.LEFT_BG_COLOR, Template.SELECT_BLUE_COLOR, If(Template.IS_DARK_THEME, 0.14F, 0.06F))
        End Get
    End Property

    Public Shared ReadOnly Property RowSelectedBackColor As Color
        Get
            ' Rows reuse the card selection colour, so a selected row and a selected card stay the
            ' same shade.
            Return CardSelectedBackColor
        End Get
    End Property

    Public Shared ReadOnly Property TitleColor As Color
        Get
            Return Template.FORE_COLOR
        End Get
    End Property

    Public Shared ReadOnly Property SubColor As Color
        Get
            If Template.IS_DARK_THEME Then
                Return Template.PLUGIN_FORE_COLOR3
            Else
                ' On the light theme each channel is lowered by 30. The dark theme uses the colour
                ' unchanged.
                Return Shade(Template.PLUGIN_FORE_COLOR3, -30)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property FigureColor As Color
        Get
            Return Template.PLUGIN_FORE_COLOR2
        End Get
    End Property

    Public Shared ReadOnly Property CaptionColor As Color
        Get
            Return Shade(Template.PLUGIN_FORE_COLOR3, If(Template.IS_DARK_THEME, -18, -6))
        End Get
    End Property

    Public Shared ReadOnly Property ChildColor As Color
        Get
            Return Blend(Template.PLUGIN_FORE_COLOR2, Template.PLUGIN_FORE_COLOR3, 0.45F)
        End Get
    End Property

    Public Shared ReadOnly Property LiveColor As Color
        Get
            If Template.IS_DARK_THEME Then
                Return OM.Common.Modcommon.ToColor("#7FD3A1")
            Else
                Return OM.Common.Modcommon.ToColor("#1F7A46")
            End If
        End Get
    End Property

    Public Shared ReadOnly Property ChipBackColor As Color
        Get
            Return Shade(Template.LEFT_BG_COLOR, If(Template.IS_DARK_THEME, 20, -16))
        End Get
    End Property

    Public Shared ReadOnly Property RailColor As Color
        Get
            Return Shade(Template.LEFT_BG_COLOR, If(Template.IS_DARK_THEME, 26, -26))
        End Get
    End Property

    Public Shared ReadOnly Property TrackColor As Color
        Get
            Return Shade(Template.LEFT_BG_COLOR, If(Template.IS_DARK_THEME, 26, -22))
        End Get
    End Property

    Public Shared ReadOnly Property TickColor As Color
        Get
            Return Shade(Template.LEFT_BG_COLOR, If(Template.IS_DARK_THEME, 36, -34))
        End Get
    End Property

    Public Shared ReadOnly Property TickMajorColor As Color
        Get
            Return Shade(Template.LEFT_BG_COLOR, If(Template.IS_DARK_THEME, 52, -58))
        End Get
    End Property

    Public Shared ReadOnly Property SpanColor As Color
        Get
            Return Template.SELECT_BLUE_COLOR
        End Get
    End Property

    Public Shared ReadOnly Property SpanOpenColor As Color
        Get
            ' This follows LiveColor, so changing LiveColor also changes open spans.
            Return LiveColor
        End Get
    End Property

    Public Shared ReadOnly Property SentColor As Color
        Get
            If Not Template.IS_DARK_THEME Then
                Return OM.Common.Modcommon.ToColor("#2A78D6")
            Else
                Return OM.Common.Modcommon.ToColor("#3987E5")
            End If
        End Get
    End Property

    Public Shared ReadOnly Property ReceivedColor As Color
        Get
            If Not Template.IS_DARK_THEME Then
                Return OM.Common.Modcommon.ToColor("#EB6834")
            Else
                Return OM.Common.Modcommon.ToColor("#D95926")
            End If
        End Get
    End Property

    Public Shared ReadOnly Property FilesColor As Color
        Get
            If Not Template.IS_DARK_THEME Then
                Return OM.Common.Modcommon.ToColor("#1BAF7A")
            Else
                Return OM.Common.Modcommon.ToColor("#199E70")
            End If
        End Get
    End Property

    Public Shared ReadOnly Property TabColor As Color
        Get
            Return Template.PLUGIN_FORE_COLOR
        End Get
    End Property

    Public Shared ReadOnly Property TabHoverColor As Color
        Get
            Return Template.FORE_COLOR
        End Get
    End Property

    Public Shared ReadOnly Property TabSelectedColor As Color
        Get
            Return Template.SELECT_BLUE_COLOR
        End Get
    End Property

    Public Shared ReadOnly Property TabRuleColor As Color
        Get
            Return Shade(Template.LEFT_BG_COLOR, If(Template.IS_DARK_THEME, 22, -18))
        End Get
    End Property

    Public Shared Function Shade(ByVal c As Color, ByVal amount As Integer) As Color
        ' Channels are summed as Integer so a negative or over-255 result reaches Clamp instead of
        ' overflowing Byte. Alpha is kept. For example, (250,250,250) shaded +12 gives
        ' (255,255,255).
        Return Color.FromArgb(CInt(c.A), Clamp(CInt(c.R) + amount), Clamp(CInt(c.G) + amount), Clamp(CInt(c.B) + amount))
    End Function

    ''' <summary>
    ''' Ratio is clamped to 0..1, so 0 gives the from channels and 1 gives the towards channels.
    ''' Alpha always comes from the from colour.
    ''' </summary>
    Public Shared Function Blend(ByVal from As Color, ByVal towards As Color, ByVal ratio As Single) As Color
        If ratio < 0 Then ratio = 0
        If ratio > 1 Then ratio = 1
        ' The difference is taken in Integer because Byte minus Byte overflows when the target
        ' channel is lower. With a ratio of 0.26, a channel going from 30 towards 0 gives 30 - 7.8
        ' = 22.2, which CInt rounds to 22.
        Return Color.FromArgb(CInt(from.A), Clamp(CInt(from.R + (CInt(towards.R) - CInt(from.R)) * ratio)), Clamp(CInt(from.G + (CInt(towards.G) - CInt(from.G)) * ratio)), Clamp(CInt(from.B + (CInt(towards.B) - CInt(from.B)) * ratio)))
    End Function

    Private Shared Function Clamp(ByVal value As Integer) As Integer
        If value < 0 Then Return 0
        If value > 255 Then Return 255
        Return value
    End Function
End Class
End Namespace
