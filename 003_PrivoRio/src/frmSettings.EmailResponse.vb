' Handles the reply to an IQ sent when email settings are saved: an error reply shows its message
' and keeps the form open, otherwise the email is saved locally and the form closes.
Imports System.Collections.Generic
Imports System.Deployment.Internal.CodeSigning
Imports System.Security.Cryptography
Imports OM.Common.HunspellInterop
Imports OM.Client
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.server
Imports OM.Common.SpellChecking
Imports OM.Packet.protocol
Imports OM.User
Imports Element = OM.Packet.protocol.Element
Imports Timer = System.Windows.Forms.Timer
Imports System.Net.Mail

Partial Public Class frmSettings
    Inherits OM.Plugin.frmBorder

    ''' <summary>
    ''' Iq and Owner must both be set before HandleResponse runs, since it uses both without checks.
    ''' </summary>
    Friend NotInheritable Class EmailSaveResponse
        Public Iq As OM.Packet.protocol.client.IQ
        Public Owner As frmSettings

        Public Sub New()
        End Sub

        Friend Sub HandleResponse()
            ' Unregisters this IQ's Id first, so the removal happens on both the error and the
            ' success path.
            ExClient.Client().IqGrabber.Remove(Iq.Id)
            Dim err As OM.Packet.protocol.client.Error = Iq.SelectSingleElement(Of OM.Packet.protocol.client.Error)()
            If err IsNot Nothing Then
                ' On error, the tag is set to "1", nothing is saved and the form stays open.
                Owner.pnldisplayoptions.Tag = "1"
                MessageBox.Show(Owner, err.Message, Modcommon.PRODUCT_NAME)
                Return
            End If
            Owner.SaveEmailToDB()
            Owner.Close()
        End Sub
    End Class

    Enum SoundSystem
        SOUNDSYSTEM_NONE
        SOUNDSYSTEM_WINMM
        SOUNDSYSTEM_DSOUND
        SOUNDSYSTEM_ALSA
        SOUNDSYSTEM_COREAUDIO
        SOUNDSYSTEM_WASAPI
    End Enum

End Class
