Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

'! RdPro P2P 음성 통화가 쓰는 오디오 설정 제공원과, 실행 중인 에이전트에 설정을 적용하는 훅 목록.
Public NotInheritable Class RdProAudio

    '! 현재 오디오 설정을 돌려주는 함수.
    Public Shared Property Provider As Func(Of JObject)

    '! 실행 중인 에이전트의 적용 훅. 키는 그 보유자(방) 객체다.
    Private Shared ReadOnly _live As New Dictionary(Of Object, Action)

    ''' <summary>
    ''' Only shared members are used, so no instances are made.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function Current() As JObject
        Try
            ' Read once into a local so the null check and the call use the same provider even if
            ' Provider changes.
            Dim source As Func(Of JObject) = RdProAudio.Provider
            If source IsNot Nothing Then Return source()
        Catch ex As Exception
            RdProLog.Write("VOICE P2P audio settings", ex)
        End Try
        Return Nothing
    End Function

    '! 오디오 설정을 call.listen / call.connect 매개변수에 넣는다. 오디오 설정이 없으면 생략한다.
    Friend Shared Sub AddTo(ByVal params As JObject)
        Dim audio As JObject = RdProAudio.Current()
        If audio IsNot Nothing Then params.Item("audio") = CType(audio, JToken)
    End Sub

    '! 설정을 call.setAudio로 에이전트에 보낸다. 실패는 로그만 남긴다.
    Friend Shared Sub Send(ByVal agent As RdAgentClient, ByVal what As String)
        Dim audio As JObject = RdProAudio.Current()
        ' Without settings, call.setAudio is not sent at all.
        If audio Is Nothing Then Return
        Try
            Dim params As New JObject()
            params.Item("audio") = CType(audio, JToken)
            Dim response As JToken = agent.Invoke("call.setAudio", params, 15000)
            Dim reply As String = If(response Is Nothing, "", response.ToString(Formatting.None))
            RdProLog.Write("VOICE P2P audio settings applied to " & what & ": " & audio.ToString(Formatting.None) & " -> " & reply)
        Catch ex As Exception
            RdProLog.Write("VOICE P2P audio settings not applied to " & what & " (" & ex.Message & ")")
        End Try
    End Sub

    Friend Shared Sub Track(ByVal apply As Action, ByVal owner As Object)
        SyncLock RdProAudio._live
            ' One hook per owner: tracking the same owner again replaces its hook.
            RdProAudio._live(owner) = apply
        End SyncLock
    End Sub

    Friend Shared Sub Untrack(ByVal owner As Object)
        SyncLock RdProAudio._live
            RdProAudio._live.Remove(owner)
        End SyncLock
    End Sub

    '! 실행 중인 모든 에이전트에 현재 오디오 설정을 비동기로 적용한다.
    Public Shared Sub ApplyToRunningCalls()
        Dim hooks As List(Of Action)
        SyncLock RdProAudio._live
            ' Copied under the lock and run outside it, so a slow Send never holds the lock and
            ' Track or Untrack can run meanwhile.
            hooks = New List(Of Action)(RdProAudio._live.Values)
        End SyncLock
        For Each apply As Action In hooks
            ' Each hook runs as its own work item, so one failing or slow agent does not delay the
            ' rest.
            ThreadPool.QueueUserWorkItem(Sub(s As Object)
                                             Try
                                                 apply()
                                             Catch ex As Exception
                                                 RdProLog.Write("VOICE P2P audio settings apply", ex)
                                             End Try
                                         End Sub)
        Next
    End Sub

End Class
