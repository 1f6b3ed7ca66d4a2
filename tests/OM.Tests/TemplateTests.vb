Imports OM.Common
Imports Xunit

<Collection("Modcommon globals")>
Public Class TemplateTests

    ''' <summary>Switching the theme re-colours the template and tells the open forms (OnThemeChange).</summary>
    <Fact>
    Public Sub ThemeChangeRecoloursAndNotifies()
        Dim dark As Boolean = Template.IS_DARK_THEME
        Dim raised As Integer = 0
        Dim handler As Template.OnThemeChangeEventHandler = Sub() raised += 1
        AddHandler Template.OnThemeChange, handler
        Try
            Template.IS_DARK_THEME = False
            Template.RaiseEvent_OnThemeChange()
            Dim lightBack As Color = Template.BACKGROUND_COLOR
            Template.IS_DARK_THEME = True
            Template.RaiseEvent_OnThemeChange()
            Assert.NotEqual(lightBack, Template.BACKGROUND_COLOR)
            Assert.Equal(2, raised)
            Assert.Equal("dark.png", Modcommon.GetTemplateValue("light.png", "dark.png"))
        Finally
            RemoveHandler Template.OnThemeChange, handler
            Template.IS_DARK_THEME = dark
            Template.Init()
        End Try
    End Sub

    ''' <summary>A message colour equal to the theme's text colour is stored empty and shown in the theme colour.</summary>
    <Fact>
    Public Sub DefaultForeColourFollowsTheTheme()
        Template.Init()
        Assert.Equal("", Template.ConvertTemplateForeColor(Modcommon.FromColor(Template.FORE_COLOR)))
        Assert.Equal("#FF0000", Template.ConvertTemplateForeColor("#FF0000"))
        Assert.Equal(Modcommon.FromColor(Template.FORE_COLOR), Template.ConvertTemplateDefaultForeColor(""))
    End Sub

End Class
