Namespace Packet.protocol

    ''' <summary>Makes the typed packet class for a tag read from the stream (message, x event, roster item...), else a plain Element.</summary>
    Public Class ElementFactory

        Public Shared Function Create(tagName As String, ns As String, parent As Element) As Element
            Dim parentNs As String = If(parent Is Nothing, "", parent.EffectiveNamespace)
            Select Case tagName
                Case "message" : If IsClientNs(ns) Then Return New client.Message()
                Case "presence" : If IsClientNs(ns) Then Return New client.Presence()
                Case "iq" : If IsClientNs(ns) Then Return New client.IQ() With {.Id = Nothing}
                Case "error" : If parent IsNot Nothing AndAlso TypeOf parent Is XElement Then Return New client.Error()
                Case "features" : If ns = "http://etherx.jabber.org/streams" Then Return New stream.Features()
                Case "x"
                    Select Case ns
                        Case x.Event.Uri : Return New x.Event()
                        Case x.Data.Uri : Return New x.Data()
                        Case x.VcardUpdate.Uri : Return New x.VcardUpdate()
                    End Select
                Case "field" : If ns = x.Data.Uri Then Return New x.Field()
                Case "value" : If ns = x.Data.Uri Then Return New x.Value()
                Case "delay" : If ns = x.Delay.Uri Then Return New x.Delay()
                Case "query"
                    Select Case ns
                        Case iq.Roster.Uri : Return New iq.Roster()
                        Case iq.Version.Uri : Return New iq.Version()
                        Case iq.Admin.Uri : Return New iq.Admin()
                        Case advanced.ByteStream.Uri : Return New advanced.ByteStream()
                    End Select
                Case "item"
                    If ns = iq.Roster.Uri Then Return New iq.RosterItem()
                    If ns.StartsWith("http://jabber.org/protocol/muc") Then Return New iq.AdminItem()
                Case "group" : If ns = iq.Roster.Uri Then Return New iq.Group()
                Case "actor" : If ns.StartsWith("http://jabber.org/protocol/muc") Then Return New iq.RoomActor()
                Case "invite" : If ns.StartsWith("http://jabber.org/protocol/muc") Then Return New iq.Invite()
                Case "vCard" : If ns = iq.Vcard.Uri Then Return New iq.Vcard()
                Case "PHOTO" : If ns = iq.Vcard.Uri Then Return New iq.Photo()
                Case "pubsub" : If ns = iq.Pubsub.Uri Then Return New iq.Pubsub()
                Case "replace" : If ns = advanced.MessageReplace.Uri Then Return New advanced.MessageReplace()
                Case "si" : If ns = advanced.SI.Uri Then Return New advanced.SI()
                Case "file" : If ns = advanced.SiFile.Uri Then Return New advanced.SiFile()
            End Select
            Return New Element(tagName)
        End Function

        Private Shared Function IsClientNs(ns As String) As Boolean
            Return String.IsNullOrEmpty(ns) OrElse ns = "jabber:client" OrElse ns = "jabber:server"
        End Function

    End Class

End Namespace
