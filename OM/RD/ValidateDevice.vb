Namespace RD

    ''' <summary>The sound devices and options chosen in the settings, used by the next voice call.</summary>
    Public NotInheritable Class ValidateDevice

        Public Shared Property Duplex As Boolean
        Public Shared Property EchoCancel As Boolean
        Public Shared Property InputDeviceID As Short = -1
        Public Shared Property OutputDeviceID As Short = -1

        ''' <summary>Keeps the choice; a device that is not on the machine (-1 or unknown) falls back to the default one.</summary>
        Public Shared Sub SetValidDevice(duplex As Boolean, echoCancel As Boolean, inputDeviceID As Short, outputDeviceID As Short)
            ValidateDevice.Duplex = duplex
            ValidateDevice.EchoCancel = echoCancel
            ValidateDevice.InputDeviceID = If(RemoteDesktop.SoundinputDev1.ContainsKey(inputDeviceID), inputDeviceID, -1S)
            ValidateDevice.OutputDeviceID = If(RemoteDesktop.SoundoutputDev1.ContainsKey(outputDeviceID), outputDeviceID, -1S)
        End Sub

    End Class

End Namespace
