Imports BELREDOR.Obo
Imports Xunit

Public Class JsonParserTests
    <Fact>
    Public Sub MessagesSplitAcrossReads_AreJoinedAtTheSeparator()
        Dim parser As New JsonParser()
        Dim got As New List(Of OboDataDetails)()
        AddHandler parser.PMessage, Sub(r) got.Add(r)
        parser.AddMessage("{""type"":""1"",""message"":""ok""};EOL;{""type"":""3"",""mess")
        parser.AddMessage("age"":""hi"",""s"":true,""d"":false};EOL;")
        Assert.Equal(2, got.Count)
        Assert.Equal("1", got(0).type)
        Assert.Equal("hi", got(1).message)
        Assert.True(got(1).s)
    End Sub
End Class
