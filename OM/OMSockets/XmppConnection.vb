Imports System.Threading
Imports OM.Packet.protocol

Namespace OMSockets
    ''' <summary>
    ''' A ClientSocket that, after StartPushStream, reads what the server pushes as an XML stream and hands its
    ''' start, elements and end to the XUser that owns the connection.
    ''' </summary>
    Public Class XmppConnection
        Inherits ClientSocket

        Private _push As BlockingStream
        Private _lastAnonymous As Byte()

        ''' <summary>The owner that gets the stream's parts (set by XUser.setConnection).</summary>
        Public Property User As OMLS.XUser

        Public Sub New()
            AddHandler Received, AddressOf OnData
            AddHandler Received_Anonymous, AddressOf OnData
            AddHandler Disconnected, Sub(s, e) If _push IsNot Nothing Then _push.Finish()
        End Sub

        ''' <summary>From the next received block on, the data is read as an XML stream.</summary>
        Public Sub StartPushStream()
            If _push IsNot Nothing Then Return
            _push = New BlockingStream()
            ' the stream may follow the greeting in the same block: it starts at the first "<"
            Dim last = _lastAnonymous
            Dim start = If(last Is Nothing, -1, Array.IndexOf(last, CByte(AscW("<"c))))
            If start >= 0 Then _push.Add(last.Skip(start).ToArray())
            Dim t As New Thread(AddressOf ParsePush) With {.IsBackground = True, .Name = "XmppConnection.Push"}
            t.Start()
        End Sub

        Private Sub OnData(s As OMConnection, b As Byte())
            If _push IsNot Nothing Then
                _push.Add(b)
            Else
                _lastAnonymous = b
            End If
        End Sub

        Private Sub ParsePush()
            Dim parser As New StreamParser()
            AddHandler parser.OnStreamStart, Sub(s, e) If User IsNot Nothing Then User.StreamStart(Me, e)
            AddHandler parser.OnStreamElement, Sub(s, e) If User IsNot Nothing Then User.StreamElement(Me, e)
            AddHandler parser.OnStreamEnd, Sub(s, e) If User IsNot Nothing Then User.StreamEnd(Me, e)
            Try
                parser.Parse(_push)
            Catch ex As Exception
                If User IsNot Nothing Then User.StreamError(Me, ex)
            End Try
        End Sub

        Public Overrides Sub CloseConnection()
            MyBase.CloseConnection()
            If _push IsNot Nothing Then _push.Finish()
        End Sub
    End Class
End Namespace
