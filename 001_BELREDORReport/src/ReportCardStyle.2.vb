Imports OM.Common

''' <summary>
''' Colour palette of the Report Card look.
''' Every colour is derived from the Template colours so it follows the
''' current light or dark theme.
''' </summary>
Public Class ReportCardStyle
    ''' slightly elevated card surface in both modes
    Public Shared ReadOnly Property CardBackColor As Color
        Get
            ' Each colour is recomputed from Template on every read, so this class caches no
            ' theme. Dark themes lighten and light themes darken, moving the card away from the
            ' list background in both modes. Example: a (30,30,30) background gives a (42,42,42)
            ' card in dark mode.
            Return Shade(Template.LEFT_BG_COLOR, If(Template.IS_DARK_THEME, 12, -8))
        End Get
    End Property

    Public Shared ReadOnly Property CardBorderColor As Color
        Get
            ' The border offsets exceed the fill's (22 vs 12, −20 vs −8), so the edge stays
            ' visible against the card.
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

    ''' Selected card (or selected flat row) — blue tint
    Public Shared ReadOnly Property CardSelectedBackColor As Color
        Get
            ' Example: blending (30,30,30) toward (0,120,215) at 0.26 gives (22,53,78).
            Return Blend(Template.LEFT_BG_COLOR, Template.SELECT_BLUE_COLOR, If(Template.IS_DARK_THEME, 0.26F, 0.12F))
        End Get
    End Property

    Public Shared ReadOnly Property CardSelectedBorderColor As Color
        Get
            Return Template.SELECT_BLUE_COLOR
        End Get
    End Property

    ''' Thin separator rules between flat rows
    Public Shared ReadOnly Property RowRuleColor As Color
        Get
            Return Shade(Template.LEFT_BG_COLOR, If(Template.IS_DARK_THEME, 13, -13))
        End Get
    End Property

    ''' header strip bottom rule
    Public Shared ReadOnly Property HeadRuleColor As Color
        Get
            Return Shade(Template.LEFT_BG_COLOR, If(Template.IS_DARK_THEME, 24, -24))
        End Get
    End Property

    ''' flat-row hover tint (lighter than the selection tint)
    Public Shared ReadOnly Property RowHoverBackColor As Color
        Get
            ' These ratios are about half the selection's (0.14 vs 0.26, 0.06 vs 0.12), so hover
            ' always sits closer to the background than selection does.
            Return Blend(Template.LEFT_BG_COLOR, Template.SELECT_BLUE_COLOR, If(Template.IS_DARK_THEME, 0.14F, 0.06F))
        End Get
    End Property

    Public Shared ReadOnly Property RowSelectedBackColor As Color
        Get
            ' Flat rows and cards share one selected fill.
            Return CardSelectedBackColor
        End Get
    End Property

    ''' primary row text
    Public Shared ReadOnly Property TitleColor As Color
        Get
            Return Template.FORE_COLOR
        End Get
    End Property

    ''' secondary caption / status / channel line
    Public Shared ReadOnly Property SubColor As Color
        Get
            Return If(Template.IS_DARK_THEME, Template.PLUGIN_FORE_COLOR3, Shade(Template.PLUGIN_FORE_COLOR3, -30))
        End Get
    End Property

    ''' headline figure at the right hand
    Public Shared ReadOnly Property FigureColor As Color
        Get
            Return Template.PLUGIN_FORE_COLOR2
        End Get
    End Property

    ''' small caps group caption and table-head label
    Public Shared ReadOnly Property CaptionColor As Color
        Get
            ' Used for table-head labels, caption bands and the text of muted chips.
            Return Shade(Template.PLUGIN_FORE_COLOR3, If(Template.IS_DARK_THEME, -18, -6))
        End Get
    End Property

    ''' expanded child row qualifier
    Public Shared ReadOnly Property ChildColor As Color
        Get
            Return Blend(Template.PLUGIN_FORE_COLOR2, Template.PLUGIN_FORE_COLOR3, 0.45F)
        End Get
    End Property

    ''' live accent (open session span)
    Public Shared ReadOnly Property LiveColor As Color
        Get
            Return If(Template.IS_DARK_THEME, Modcommon.ToColor("#7FD3A1"), Modcommon.ToColor("#1F7A46"))
        End Get
    End Property

    ''' status / category chip fill
    Public Shared ReadOnly Property ChipBackColor As Color
        Get
            Return Shade(Template.LEFT_BG_COLOR, If(Template.IS_DARK_THEME, 20, -16))
        End Get
    End Property

    ''' rail lines beside expanded child rows
    Public Shared ReadOnly Property RailColor As Color
        Get
            Return Shade(Template.LEFT_BG_COLOR, If(Template.IS_DARK_THEME, 26, -26))
        End Get
    End Property

    ''' timeline track
    Public Shared ReadOnly Property TrackColor As Color
        Get
            Return Shade(Template.LEFT_BG_COLOR, If(Template.IS_DARK_THEME, 26, -22))
        End Get
    End Property

    ''' hairline colour of the hourly ticks
    Public Shared ReadOnly Property TickColor As Color
        Get
            ' The offsets grow from track (26/−22) to tick (36/−34) to major tick (52/−58), so
            ' ticks stand out from the track and majors stand out from minors.
            Return Shade(Template.LEFT_BG_COLOR, If(Template.IS_DARK_THEME, 36, -34))
        End Get
    End Property

    ''' major tick — stronger than TickColor
    Public Shared ReadOnly Property TickMajorColor As Color
        Get
            Return Shade(Template.LEFT_BG_COLOR, If(Template.IS_DARK_THEME, 52, -58))
        End Get
    End Property

    ''' timeline span
    Public Shared ReadOnly Property SpanColor As Color
        Get
            Return Template.SELECT_BLUE_COLOR
        End Get
    End Property

    ''' open (still-running) span — live green
    Public Shared ReadOnly Property SpanOpenColor As Color
        Get
            Return LiveColor
        End Get
    End Property

    ''' sent / received / files accents
    Public Shared ReadOnly Property SentColor As Color
        Get
            Return If(Template.IS_DARK_THEME, Modcommon.ToColor("#3987E5"), Modcommon.ToColor("#2A78D6"))
        End Get
    End Property

    Public Shared ReadOnly Property ReceivedColor As Color
        Get
            Return If(Template.IS_DARK_THEME, Modcommon.ToColor("#D95926"), Modcommon.ToColor("#EB6834"))
        End Get
    End Property

    Public Shared ReadOnly Property FilesColor As Color
        Get
            Return If(Template.IS_DARK_THEME, Modcommon.ToColor("#199E70"), Modcommon.ToColor("#1BAF7A"))
        End Get
    End Property

    ''' toolbar tab text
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


    ''' uniformly lighten (+) or darken (−) a colour
    Public Shared Function Shade(c As Color, amount As Integer) As Color
        ' Alpha is kept, and each channel is clamped, so 250 + 12 gives 255 rather than wrapping.
        Return Color.FromArgb(c.A, Clamp(CInt(c.R) + amount),
                                   Clamp(CInt(c.G) + amount),
                                   Clamp(CInt(c.B) + amount))
    End Function

    ''' mix two colours; ratio 0 = from, 1 = towards
    Public Shared Function Blend(from As Color, towards As Color, ratio As Single) As Color
        ' The ratio is clamped to 0..1, so the result never overshoots either colour. Alpha comes
        ' from the first colour.
        If ratio < 0 Then ratio = 0
        If ratio > 1 Then ratio = 1
        Return Color.FromArgb(from.A,
                              Clamp(CInt(from.R + (CInt(towards.R) - CInt(from.R)) * ratio)),
                              Clamp(CInt(from.G + (CInt(towards.G) - CInt(from.G)) * ratio)),
                              Clamp(CInt(from.B + (CInt(towards.B) - CInt(from.B)) * ratio)))
    End Function

    Private Shared Function Clamp(value As Integer) As Integer
        If value < 0 Then Return 0
        If value > 255 Then Return 255
        Return value
    End Function

End Class
