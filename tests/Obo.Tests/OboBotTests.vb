Imports System.Threading
Imports BELREDOR.Obo
Imports Newtonsoft.Json
Imports OM.OMSockets
Imports Xunit

Public Class OboBotTests
    Implements IClassFixture(Of OboServerFixture)

    Private ReadOnly _port As Integer

    Public Sub New(fixture As OboServerFixture)
        _port = fixture.Port
    End Sub

    ''' <summary>The bot link as OboClient opens it: TLS socket, framed OboDataDetails, JsonParser.</summary>
    Private Class BotLink
        Public ReadOnly Socket As New FullSSLClientSocket()
        Public ReadOnly Parser As New JsonParser()
        Public ReadOnly Got As New List(Of OboDataDetails)()
        Public ReadOnly Connected As New ManualResetEvent(False)
        Public Sub New(port As Integer)
            AddHandler Socket.Connected, Sub(s) Connected.Set()
            AddHandler Socket.Received_Anonymous, Sub(s, b) Parser.AddMessage(OM.Common.Func.BytesToString(b))
            AddHandler Socket.Received, Sub(s, b) Parser.AddMessage(OM.Common.Func.BytesToString(b))
            AddHandler Parser.PMessage, Sub(r)
                                            SyncLock Got
                                                Got.Add(r)
                                            End SyncLock
                                        End Sub
            Socket.Connect("127.0.0.1", port, Nothing, False, False)
        End Sub
        Public Sub Send(type As Integer, Optional message As String = "", Optional id As String = "", Optional key As String = "")
            Dim data = Actions.FormOboDataDetails(CStr(type), message, key, "", "", id, "")
            Socket.Send(Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(data) & OboConstants.MSG_SEP))
        End Sub
        Public Function WaitFor(match As Func(Of OboDataDetails, Boolean)) As OboDataDetails
            Dim until = DateTime.UtcNow.AddSeconds(10)
            While DateTime.UtcNow < until
                SyncLock Got
                    Dim hit = Got.FirstOrDefault(match)
                    If hit IsNot Nothing Then Return hit
                End SyncLock
                Thread.Sleep(50)
            End While
            Return Nothing
        End Function
    End Class

    <Fact>
    Public Sub SignIn_ThenAQuestionGetsAStreamedAnswerAndLaterLogMatches()
        Dim link As New BotLink(_port)
        Try
            Assert.True(link.Connected.WaitOne(10000))
            link.Send(OboCAD.AUTHENTICATE, "auth-message", "session-1")
            Assert.NotNull(link.WaitFor(Function(r) r.type = CStr(OboCAD.AUTHENTICATE)))
            link.Socket.Authenticated = True

            link.Send(OboCAD.SEARCHMSG, "where is the budget sheet", "q1")
            ' the answer streams under an id of its own, so it doesn't take the question's place in the log
            Dim last = link.WaitFor(Function(r) r.type = "3" AndAlso r.d)
            Assert.NotNull(last)
            Assert.True(last.s)
            Assert.NotEqual("q1", last.id)

            link.Send(OboCAD.SEARCHMSG, "budget numbers please", "q2")
            Dim matches = link.WaitFor(Function(r) r.type = CStr(OboCAD.CHATLOG))
            Assert.NotNull(matches)
            Dim logs = JsonConvert.DeserializeObject(Of OM.Plugin.OboMatchLogDetails)(matches.message)
            Assert.Contains(logs.r, Function(l) l.i = "q1")
        Finally
            link.Socket.CloseConnection()
        End Try
    End Sub
End Class
