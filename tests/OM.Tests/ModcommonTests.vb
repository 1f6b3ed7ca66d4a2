Imports OM.Common
Imports Xunit

<Collection("Modcommon globals")>
Public Class ModcommonTests

    ''' <summary>Today shows only the time, yesterday with "Yesterday", other days with the month.</summary>
    <Fact>
    Public Sub FullDateTimeFormatFollowsTheDay()
        Dim today As Date = Now.Date.AddHours(9)
        Assert.Equal(today.ToShortTimeString(), today.ToFullDateTimeFormat())
        Assert.StartsWith("Yesterday", today.AddDays(-1).ToFullDateTimeFormat())
        Assert.Contains(today.AddDays(-40).ToString("MMM"), today.AddDays(-40).ToFullDateTimeFormat())
    End Sub

    ''' <summary>Texts are translated from the language table unless the language is English.</summary>
    <Fact>
    Public Sub LanguageTableTranslatesUnlessEnglish()
        Dim lang As String = Modcommon.OM_LANGUAGE
        OM.File.Util.LanguageText("Open Folder") = "Ordner öffnen"
        Try
            Modcommon.OM_LANGUAGE = "Deutsch"
            Assert.Equal("Ordner öffnen", Modcommon.ChangeLanguageForText("Open Folder"))
            Assert.Equal("Open Folder", Modcommon.ChangeEnglishText("Ordner öffnen"))
            Assert.Equal("Not in the table", Modcommon.ChangeLanguageForText("Not in the table"))
            Modcommon.OM_LANGUAGE = "English"
            Assert.Equal("Open Folder", Modcommon.ChangeLanguageForText("Open Folder"))
        Finally
            Modcommon.OM_LANGUAGE = lang
            OM.File.Util.LanguageText.Remove("Open Folder")
        End Try
    End Sub

    ''' <summary>Start-up puts the data and log folders (the databases' places) under AppData\PRODUCT_FOLDER_NAME and creates them.</summary>
    <Fact>
    Public Sub DefaultValuesMakeTheDataFolders()
        Dim folder As String = Modcommon.PRODUCT_FOLDER_NAME
        Modcommon.PRODUCT_FOLDER_NAME = "OMTests-" & Guid.NewGuid().ToString("N")
        Try
            Modcommon.SetDefaultValues()
            Dim appData As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), Modcommon.PRODUCT_FOLDER_NAME)
            Assert.Equal(appData, Modcommon.FILE_PATH)
            Assert.StartsWith(appData, Modcommon.LOG_PATH)
            Assert.True(IO.Directory.Exists(Modcommon.LOG_PATH))
            Assert.True(IO.Directory.Exists(Modcommon.PROFILE_PATH))
            Assert.True(IO.Directory.Exists(Modcommon.TEMP_PATH))
            Assert.True(IO.Directory.Exists(IO.Path.Combine(Modcommon.FILE_PATH, "Audios")))
            IO.Directory.Delete(appData, True)
            IO.Directory.Delete(Modcommon.TEMP_APPDATA_PATH, True)
        Finally
            Modcommon.PRODUCT_FOLDER_NAME = folder
        End Try
    End Sub

    ''' <summary>A default text format (Segoe UI, 10, theme colour, no flags) is not sent; Arabic text turns the box right-to-left.</summary>
    <Fact>
    Public Sub TextFormatAndDirectionRules()
        Template.Init()
        Assert.True(Modcommon.IsDefaultFontStyle("Segoe UI|10||"))
        Assert.True(Modcommon.IsDefaultFontStyle("Segoe UI|10|" & Modcommon.FromColor(Template.FORE_COLOR) & "|"))
        Assert.False(Modcommon.IsDefaultFontStyle("Segoe UI|10||B"))
        Assert.False(Modcommon.IsDefaultFontStyle("Arial|12|#FF0000|"))
        Assert.Equal(RightToLeft.Yes, Modcommon.CheckRTL("مرحبا hello", False))
        Assert.Equal(RightToLeft.No, Modcommon.CheckRTL("مرحبا hello", True))
        Assert.Equal(RightToLeft.No, Modcommon.CheckRTL("hello", False))
    End Sub

End Class
