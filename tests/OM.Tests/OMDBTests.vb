Imports System.IO
Imports OM.OMDB
Imports OM.OMDB.DTO
Imports Xunit

Public Class OMDBTests

    Private Shared Function NewDir() As String
        Dim dir = Path.Combine(Path.GetTempPath(), "omdb-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    <Fact>
    Public Sub SettingsCustomGroupAndChatLogAreReadBackAfterReopening()
        Dim dir = NewDir()
        Dim sent = New Date(2026, 12, 14, 10, 30, 0)
        Dim db = New OMRepository(Path.Combine(dir, "OM.db3"))
        Dim logDb = New OMLogRepository(Path.Combine(dir, "OMLog.db3"))
        db.SaveSettingstoDB("ChatWidth", "640")
        Dim groupID = db.AddCustomGroup(New CustomGroup With {.ServerCustomGroupID = 7, .CustomGroupName = "Team", .IsDefault = False, .SortOrder = 1})
        db.AddCusGroupUsers(groupID, New List(Of CustomGroupUser) From {New CustomGroupUser With {.ServerUserID = 42, .IsActive = True}})
        logDb.InsertUserLogTable(logDb.CTableName(sent), New UserLog With {.MessageID = "m1", .UserID = 42, .Type = "S", .FromName = "me", .ToName = "bob",
                                 .Message = "hello", .CreatedTime = OM.OMDB.Common.ConvertFullDate(sent)})

        OMRepository.ClearSettingsFromMemory()
        db = New OMRepository(Path.Combine(dir, "OM.db3"))
        logDb = New OMLogRepository(Path.Combine(dir, "OMLog.db3"))

        Assert.Equal("640", db.GetSettingsValue("ChatWidth", "", False))
        Dim group = db.GetCustomGroups().Single()
        Assert.Equal("Team", group.CustomGroupName)
        Assert.Equal(42L, db.GetCustomGroupUsers().Single(Function(u) u.CustomGroupID = group.CustomGroupID).ServerUserID)
        Assert.Equal("M202612", logDb.GetAllMonthTablesDescendingOrder().Single().MonthTableName)
        Dim m = logDb.GetLogMessage(logDb.CTableName(sent), 42, "m1")
        Assert.Equal("hello", m.Message)
        Assert.Equal(sent, CDate(m.CreatedTime))
    End Sub

    <Fact>
    Public Sub SyncedEditReplacesTheTextAndAReactionIsAddedToTheMessage()
        Dim logDb = New OMLogRepository(Path.Combine(NewDir(), "OMLog.db3"))
        Dim sent = New Date(2026, 11, 2, 9, 0, 0)
        Dim msg = Function(text As String, isEdit As Boolean) New UserLog With {.MessageID = "m1", .UserID = 5, .Type = "R", .Message = text, .IsEdit = isEdit,
                                                                           .CreatedTime = OM.OMDB.Common.ConvertFullDate(sent)}
        Dim updated As List(Of String) = Nothing
        logDb.InsertUserLogTable(New List(Of UserLog) From {msg("first", False)}, True, updated, "me")
        logDb.InsertUserLogTable(New List(Of UserLog) From {msg("again", False)}, True, updated, "me")
        Assert.Empty(updated)
        Assert.Equal("first", logDb.GetLogMessage(logDb.CTableName(sent), 5, "m1").Message)

        logDb.InsertUserLogTable(New List(Of UserLog) From {msg("edited", True)}, True, updated, "me")
        Assert.Equal({"m1"}, updated)
        Assert.Equal("edited", logDb.GetLogMessage(logDb.CTableName(sent), 5, "m1").Message)

        Dim react = msg("+1", False)
        react.IsReactMessage = True
        react.FromName = "bob"
        logDb.InsertUserLogTable(New List(Of UserLog) From {react}, True, updated, "me")
        Dim stored = logDb.GetLogMessage(logDb.CTableName(sent), 5, "m1")
        Assert.Equal("edited", stored.Message)
        Assert.StartsWith("bob||+1||2026-11-02", stored.ReactedUsers)
    End Sub

End Class
