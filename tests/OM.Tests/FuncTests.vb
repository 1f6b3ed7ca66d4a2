Imports System.IO
Imports OM.Common
Imports Xunit

<Collection("Modcommon globals")>
Public Class FuncTests

    ''' <summary>LogData writes the log the Information screen's View Log opens: AppData\PRODUCT_FOLDER_NAME\(product).log.</summary>
    <Fact>
    Public Sub LogDataWritesTheLogTheViewLogScreenReads()
        Dim folder As String = Modcommon.PRODUCT_FOLDER_NAME
        Modcommon.PRODUCT_FOLDER_NAME = "OMTests-" & Guid.NewGuid().ToString("N")
        Try
            Dim logFile As String = Func.GetLogFilePath()
            Assert.StartsWith(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), Modcommon.PRODUCT_FOLDER_NAME), logFile)
            Assert.EndsWith(".log", logFile)
            Call New InvalidOperationException("boom").LogData()
            Func.LogData("FuncTests", New ArgumentException("bang"))
            Dim lines As String() = IO.File.ReadAllLines(logFile)
            Assert.Contains(lines, Function(l) l.Contains("boom"))
            Assert.Contains(lines, Function(l) l.Contains("FuncTests") AndAlso l.Contains("bang"))
            Directory.Delete(Path.GetDirectoryName(logFile), True)
        Finally
            Modcommon.PRODUCT_FOLDER_NAME = folder
        End Try
    End Sub

    ''' <summary>Saved passwords are stored encrypted and read back with the same key; another key does not open them.</summary>
    <Fact>
    Public Sub EncryptedPasswordDecryptsOnlyWithItsKey()
        Dim stored As String = Func.Encrypt("s3cret pässword", "KEY1")
        Assert.NotEqual("s3cret pässword", stored)
        Assert.Equal("s3cret pässword", Func.Decrypt(stored, "KEY1"))
        Assert.NotEqual("s3cret pässword", Func.Decrypt(stored, "KEY2"))
    End Sub

    ''' <summary>A received copy "a (2).txt" trims to the name of the first file, and copy n gets " (n)".</summary>
    <Fact>
    Public Sub TrimFileNameDropsAndAddsTheCopyMark()
        Assert.Equal("report.pdf", Func.GetTrimFileName("report (2).pdf"))
        Assert.Equal("report (3).pdf", Func.GetTrimFileName("report.pdf", 3))
        Assert.Equal(" (2)", Func.GetPostAppendOfTrimFileName("report (2).pdf"))
        Assert.Equal("", Func.GetPostAppendOfTrimFileName("report.pdf"))
    End Sub

    ''' <summary>A plug-in chat key carries the plug-in name and the item id, and gives the id back; only Obo's own key is the Obo chat.</summary>
    <Fact>
    Public Sub PluginGroupChatKeyRoundTrips()
        Dim key As String = Func.GetPluginGroupChatKey("Obo", "42")
        Assert.Equal("42", Func.GetKeyFromPluginGroupChatKey("Obo", key))
        Assert.False(Func.IsOboChat(key))
        Assert.True(Func.IsOboChat(Func.GetPluginGroupChatKey("Obo")))
        Assert.False(Func.IsOboChat(Func.GetPluginGroupChatKey("Task", "42")))
    End Sub

End Class
