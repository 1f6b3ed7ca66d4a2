Namespace Common

    ''' <summary>
    ''' The colours of the light and dark themes. Init sets them for IS_DARK_THEME; forms read them in
    ''' SetTemplateColor and repaint on OnThemeChange.
    ''' </summary>
    Public Module Template

        Public Event OnThemeChange()
        Public Event OnChatBubbleChange(oldClass As String, newClass As String)

        Public IS_DARK_THEME As Boolean
        ''' <summary>The chat background picture (file in THEME_PATH); empty for none.</summary>
        Public TEMPLATE_FILE_NAME As String = String.Empty
        ''' <summary>The chosen accent palette: a row of TEMPLATE_COLORS.</summary>
        Public TEMPLATE_COLOR_INDEX As Short

        ''' <summary>Accent palettes: column 0 the main colour, 1 its light tint, 2 its dark shade.</summary>
        Public TEMPLATE_COLORS As Color(,) = {
            {ColorTranslator.FromHtml("#1A88CE"), ColorTranslator.FromHtml("#E3F1FB"), ColorTranslator.FromHtml("#0F5D8F")},
            {ColorTranslator.FromHtml("#2E9E5B"), ColorTranslator.FromHtml("#E4F5EA"), ColorTranslator.FromHtml("#1D6B3D")},
            {ColorTranslator.FromHtml("#7B4FC4"), ColorTranslator.FromHtml("#EFE8FA"), ColorTranslator.FromHtml("#52328A")},
            {ColorTranslator.FromHtml("#D9632B"), ColorTranslator.FromHtml("#FBEBE2"), ColorTranslator.FromHtml("#96401A")},
            {ColorTranslator.FromHtml("#C23A5A"), ColorTranslator.FromHtml("#F9E4E9"), ColorTranslator.FromHtml("#85253B")},
            {ColorTranslator.FromHtml("#4A5568"), ColorTranslator.FromHtml("#EDF0F4"), ColorTranslator.FromHtml("#2D3441")}}

        ''' <summary>The name colours of the people in a group chat, by order of their first message.</summary>
        Public USER_COLORS As Color() = {
            ColorTranslator.FromHtml("#1A88CE"), ColorTranslator.FromHtml("#2E9E5B"), ColorTranslator.FromHtml("#7B4FC4"),
            ColorTranslator.FromHtml("#D9632B"), ColorTranslator.FromHtml("#C23A5A"), ColorTranslator.FromHtml("#00897B"),
            ColorTranslator.FromHtml("#8D6E63"), ColorTranslator.FromHtml("#5C6BC0"), ColorTranslator.FromHtml("#F4511E"),
            ColorTranslator.FromHtml("#43A047")}

        Public USER_GROUP_FONT As New Font("Segoe UI", 9.0F, FontStyle.Bold)

        Public FORE_COLOR As Color
        Public BACKGROUND_COLOR As Color
        Public LEFT_BG_COLOR As Color
        Public RIGHT_BG_COLOR As Color
        Public LEFT_HEADER_COLOR As Color
        Public RIGHT_HEADER_COLOR As Color
        Public LEFT_MENU_COLOR As Color
        Public HEADER_FORE_COLOR As Color
        Public HEADER_FORE_COLOR2 As Color
        Public HEADER_FORE_COLOR3 As Color
        Public SELECT_BLUE_COLOR As Color
        Public USER_NAME_BG_COLOR As Color
        Public CHAT_BG_COLOR As Color
        Public CHAT_TOOLBAR_COLOR As Color
        Public CHAT_TOOLBAR_LINE_COLOR As Color
        Public CHAT_SENDBOX_COLOR As Color
        Public CHAT_NAME_HEADER As Color
        Public CHAT_TAB_FORE_COLOR As Color
        Public SEARCH_BOX_COLOR As Color
        Public ROW_SEL_FORE_COLOR As Color
        Public ROW_SEL_FORE_COLOR2 As Color
        Public ROW_SEL_FORE_DEACTIVE_COLOR As Color
        Public ROW_SEL_BG_COLOR As Color
        Public ROW_GROUP_FORE_COLOR As Color
        Public ROW_OFFINE_GROUP_FORE_COLOR As Color
        Public PLUGIN_FORE_COLOR As Color
        Public PLUGIN_FORE_COLOR2 As Color
        Public PLUGIN_FORE_COLOR3 As Color
        Public PLUGIN_SEARCH_BOX_ACTIVE_BORDER_COLOR As Color
        Public PLUGIN_SEARCH_BOX_FORE_COLOR As Color
        Public PLUGIN_SEARCH_BOX_WARTERMARK_COLOR As Color
        Public LINE_SEP_COLOR As Color
        Public CONTROL_SEP_COLOR As Color
        Public PANEL_SPLIT_COLOR As Color
        Public LINK_FORE_COLOR As Color
        Public ALERT_COLOR As Color
        Public ACTIVE_BG_COLOR As Color
        Public ACTIVE_BG_COLOR2 As Color
        Public INACTIVE_BG_COLOR As Color
        Public POPUP_INACTIVE_BG_COLOR As Color
        Public ACTIVE_BORDER_COLOR As Color
        Public REPLY_BG_COLOR As Color
        Public REPLY_LEFT_COLOR As Color
        Public FORWARD_LEFT_COLOR As Color
        Public STYLE_CONTROL_FORE_COLOR As Color
        Public STYLE_CONTROL_BG_COLOR As Color
        Public STYLE_CONTROL_LEFT_BG_COLOR As Color
        Public CONTROL_CAPTION_COLOR As Color
        Public EDIT_BG_COLOR As Color
        Public EDIT_BORDER_COLOR As Color
        Public PERSONAL_MESSAGE_FORE_COLOR As Color
        Public PERSONAL_MESSAGE_BG_COLOR As Color
        Public TYPING_COLOR As Color
        Public DATE_HEADER_COLOR As Color
        Public DISABLED_COLOR As Color
        Public LIGHT_COLOR As Color
        Public STATUS_COLOR As Color

        Sub New()
            Init()
        End Sub

        ''' <summary>Sets every colour for the current theme (IS_DARK_THEME) and accent (TEMPLATE_COLOR_INDEX).</summary>
        Public Sub Init()
            Dim accent As Color = TEMPLATE_COLORS(AccentIndex(), 0)
            If IS_DARK_THEME Then
                FORE_COLOR = ToColor("#E4E6EB")
                BACKGROUND_COLOR = ToColor("#1E1F22")
                LEFT_BG_COLOR = ToColor("#2B2D31")
                RIGHT_BG_COLOR = ToColor("#232428")
                LEFT_HEADER_COLOR = ToColor("#232428")
                RIGHT_HEADER_COLOR = ToColor("#2B2D31")
                LEFT_MENU_COLOR = ToColor("#1E1F22")
                HEADER_FORE_COLOR = ToColor("#F2F3F5")
                HEADER_FORE_COLOR2 = ToColor("#B5BAC1")
                HEADER_FORE_COLOR3 = ToColor("#949BA4")
                USER_NAME_BG_COLOR = ToColor("#35373C")
                CHAT_BG_COLOR = ToColor("#313338")
                CHAT_SENDBOX_COLOR = ToColor("#383A40")
                CHAT_NAME_HEADER = ToColor("#F2F3F5")
                CHAT_TAB_FORE_COLOR = ToColor("#DBDEE1")
                SEARCH_BOX_COLOR = ToColor("#1E1F22")
                ROW_SEL_FORE_COLOR = ToColor("#FFFFFF")
                ROW_SEL_FORE_COLOR2 = ToColor("#DBDEE1")
                ROW_SEL_FORE_DEACTIVE_COLOR = ToColor("#949BA4")
                ROW_SEL_BG_COLOR = ToColor("#404249")
                ROW_GROUP_FORE_COLOR = ToColor("#B5BAC1")
                ROW_OFFINE_GROUP_FORE_COLOR = ToColor("#80848E")
                PLUGIN_FORE_COLOR = ToColor("#DBDEE1")
                PLUGIN_FORE_COLOR2 = ToColor("#B5BAC1")
                PLUGIN_FORE_COLOR3 = ToColor("#949BA4")
                PLUGIN_SEARCH_BOX_FORE_COLOR = ToColor("#DBDEE1")
                PLUGIN_SEARCH_BOX_WARTERMARK_COLOR = ToColor("#80848E")
                LINE_SEP_COLOR = ToColor("#3F4147")
                CONTROL_SEP_COLOR = ToColor("#4E5058")
                PANEL_SPLIT_COLOR = ToColor("#1E1F22")
                ACTIVE_BG_COLOR = ToColor("#404249")
                INACTIVE_BG_COLOR = ToColor("#2B2D31")
                POPUP_INACTIVE_BG_COLOR = ToColor("#35373C")
                REPLY_BG_COLOR = ToColor("#2B2D31")
                STYLE_CONTROL_FORE_COLOR = ToColor("#DBDEE1")
                STYLE_CONTROL_BG_COLOR = ToColor("#1E1F22")
                STYLE_CONTROL_LEFT_BG_COLOR = ToColor("#2B2D31")
                CONTROL_CAPTION_COLOR = ToColor("#B5BAC1")
                EDIT_BG_COLOR = ToColor("#1E1F22")
                EDIT_BORDER_COLOR = ToColor("#4E5058")
                PERSONAL_MESSAGE_FORE_COLOR = ToColor("#B5BAC1")
                PERSONAL_MESSAGE_BG_COLOR = ToColor("#2B2D31")
                TYPING_COLOR = ToColor("#949BA4")
                DATE_HEADER_COLOR = ToColor("#949BA4")
                DISABLED_COLOR = ToColor("#6D6F78")
                LIGHT_COLOR = ToColor("#80848E")
                ALERT_COLOR = ToColor("#F23F43")
            Else
                FORE_COLOR = ToColor("#000000")
                BACKGROUND_COLOR = ToColor("#FFFFFF")
                LEFT_BG_COLOR = ToColor("#F7F8FA")
                RIGHT_BG_COLOR = ToColor("#FFFFFF")
                LEFT_HEADER_COLOR = ToColor("#EEF1F5")
                RIGHT_HEADER_COLOR = ToColor("#F7F8FA")
                LEFT_MENU_COLOR = ToColor("#E9EDF2")
                HEADER_FORE_COLOR = ToColor("#1F2937")
                HEADER_FORE_COLOR2 = ToColor("#4B5563")
                HEADER_FORE_COLOR3 = ToColor("#6B7280")
                USER_NAME_BG_COLOR = ToColor("#EEF1F5")
                CHAT_BG_COLOR = ToColor("#FFFFFF")
                CHAT_SENDBOX_COLOR = ToColor("#FFFFFF")
                CHAT_NAME_HEADER = ToColor("#1F2937")
                CHAT_TAB_FORE_COLOR = ToColor("#374151")
                SEARCH_BOX_COLOR = ToColor("#FFFFFF")
                ROW_SEL_FORE_COLOR = ToColor("#000000")
                ROW_SEL_FORE_COLOR2 = ToColor("#1F2937")
                ROW_SEL_FORE_DEACTIVE_COLOR = ToColor("#6B7280")
                ROW_SEL_BG_COLOR = ToColor("#E3F1FB")
                ROW_GROUP_FORE_COLOR = ToColor("#4B5563")
                ROW_OFFINE_GROUP_FORE_COLOR = ToColor("#9CA3AF")
                PLUGIN_FORE_COLOR = ToColor("#1F2937")
                PLUGIN_FORE_COLOR2 = ToColor("#4B5563")
                PLUGIN_FORE_COLOR3 = ToColor("#6B7280")
                PLUGIN_SEARCH_BOX_FORE_COLOR = ToColor("#1F2937")
                PLUGIN_SEARCH_BOX_WARTERMARK_COLOR = ToColor("#9CA3AF")
                LINE_SEP_COLOR = ToColor("#E5E7EB")
                CONTROL_SEP_COLOR = ToColor("#D1D5DB")
                PANEL_SPLIT_COLOR = ToColor("#E5E7EB")
                ACTIVE_BG_COLOR = ToColor("#E3F1FB")
                INACTIVE_BG_COLOR = ToColor("#F7F8FA")
                POPUP_INACTIVE_BG_COLOR = ToColor("#609ED5")
                REPLY_BG_COLOR = ToColor("#F3F4F6")
                STYLE_CONTROL_FORE_COLOR = ToColor("#1F2937")
                STYLE_CONTROL_BG_COLOR = ToColor("#FFFFFF")
                STYLE_CONTROL_LEFT_BG_COLOR = ToColor("#F7F8FA")
                CONTROL_CAPTION_COLOR = ToColor("#4B5563")
                EDIT_BG_COLOR = ToColor("#FFFFFF")
                EDIT_BORDER_COLOR = ToColor("#D1D5DB")
                PERSONAL_MESSAGE_FORE_COLOR = ToColor("#4B5563")
                PERSONAL_MESSAGE_BG_COLOR = ToColor("#FFFFFF")
                TYPING_COLOR = ToColor("#6B7280")
                DATE_HEADER_COLOR = ToColor("#6B7280")
                DISABLED_COLOR = ToColor("#9CA3AF")
                LIGHT_COLOR = ToColor("#9CA3AF")
                ALERT_COLOR = ToColor("#DC2626")
            End If
            SELECT_BLUE_COLOR = accent
            LINK_FORE_COLOR = accent
            ACTIVE_BG_COLOR2 = accent
            ACTIVE_BORDER_COLOR = accent
            PLUGIN_SEARCH_BOX_ACTIVE_BORDER_COLOR = accent
            REPLY_LEFT_COLOR = accent
            FORWARD_LEFT_COLOR = TEMPLATE_COLORS(AccentIndex(), 2)
            STATUS_COLOR = ToColor("#2E9E5B")
            SetChatToolbarColor()
        End Sub

        Private Function AccentIndex() As Integer
            If TEMPLATE_COLOR_INDEX < 0 OrElse TEMPLATE_COLOR_INDEX > TEMPLATE_COLORS.GetUpperBound(0) Then Return 0
            Return TEMPLATE_COLOR_INDEX
        End Function

        ''' <summary>The chat tool bar follows the chat background: the chat colour, or the accent tint under a background picture.</summary>
        Public Sub SetChatToolbarColor()
            If String.IsNullOrEmpty(TEMPLATE_FILE_NAME) OrElse IS_DARK_THEME Then
                CHAT_TOOLBAR_COLOR = CHAT_BG_COLOR
            Else
                CHAT_TOOLBAR_COLOR = TEMPLATE_COLORS(AccentIndex(), 1)
            End If
            CHAT_TOOLBAR_LINE_COLOR = LINE_SEP_COLOR
        End Sub

        Public Sub RaiseEvent_OnThemeChange()
            Init()
            RaiseEvent OnThemeChange()
        End Sub

        Public Sub RaiseEvent_OnChatBubbleChange(oldClass As String, newClass As String)
            RaiseEvent OnChatBubbleChange(oldClass, newClass)
        End Sub

        ''' <summary>A message colour equal to the theme's text colour is saved empty, so it follows the theme.</summary>
        Public Function ConvertTemplateForeColor(color As String) As String
            If String.IsNullOrEmpty(color) Then Return String.Empty
            If String.Equals(color, FromColor(FORE_COLOR), StringComparison.OrdinalIgnoreCase) OrElse
               color.Equals("#000000") OrElse color.Equals("black", StringComparison.OrdinalIgnoreCase) Then Return String.Empty
            Return color
        End Function

        ''' <summary>An empty (default) message colour shown in the theme's text colour.</summary>
        Public Function ConvertTemplateDefaultForeColor(color As String) As String
            If String.IsNullOrEmpty(color) OrElse color.Equals("default", StringComparison.OrdinalIgnoreCase) Then Return FromColor(FORE_COLOR)
            Return color
        End Function

    End Module

End Namespace
