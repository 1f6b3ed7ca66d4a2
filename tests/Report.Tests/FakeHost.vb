Imports System.Reflection
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies

''' <summary>
''' Test double for the client's host interfaces (IPluginHost, IUserHost): a call returns the
''' value set under the member's name (a Func(Of Object(), Object) is called with the arguments),
''' else the type's default; every call is recorded.
''' </summary>
Public Class FakeHost
    Inherits RealProxy

    Public ReadOnly Results As New Dictionary(Of String, Object)
    Public ReadOnly Calls As New List(Of IMethodCallMessage)

    Public Sub New(hostType As Type)
        MyBase.New(hostType)
    End Sub

    Public Function Proxy(Of T)() As T
        Return DirectCast(GetTransparentProxy(), T)
    End Function

    Public Overrides Function Invoke(msg As IMessage) As IMessage
        Dim callMsg = DirectCast(msg, IMethodCallMessage)
        SyncLock Calls
            Calls.Add(callMsg)
        End SyncLock
        Dim result As Object = Nothing
        If Results.TryGetValue(callMsg.MethodName, result) Then
            Dim f = TryCast(result, Func(Of Object(), Object))
            If f IsNot Nothing Then result = f(callMsg.Args)
        Else
            Dim rt As Type = DirectCast(callMsg.MethodBase, MethodInfo).ReturnType
            If rt.IsValueType AndAlso rt IsNot GetType(Void) Then result = Activator.CreateInstance(rt)
        End If
        Return New ReturnMessage(result, Nothing, 0, callMsg.LogicalCallContext, callMsg)
    End Function

    ''' <summary>The first argument of every call of the named member, in call order.</summary>
    Public Function Args(Of T)(methodName As String) As List(Of T)
        SyncLock Calls
            Return Calls.Where(Function(c) c.MethodName = methodName).Select(Function(c) DirectCast(c.Args(0), T)).ToList()
        End SyncLock
    End Function
End Class
