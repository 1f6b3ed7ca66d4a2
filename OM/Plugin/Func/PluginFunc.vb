Namespace Plugin.Func
    ''' <summary>
    ''' The helpers plug-ins reach as OM.Plugin.Func.X. Func is a namespace here, not a module, so
    ''' a bare Func.X in a file that imports both OM.Common and OM.Plugin still means
    ''' OM.Common.Func; the work is done there.
    ''' </summary>
    Public Module PluginFunc

        Public Function GetPluginGroupChatKey(pluginName As String, Optional id As String = "") As String
            Return Common.Func.GetPluginGroupChatKey(pluginName, id)
        End Function

        Public Function GetKeyFromPluginGroupChatKey(pluginName As String, key As String) As String
            Return Common.Func.GetKeyFromPluginGroupChatKey(pluginName, key)
        End Function

        Public Function IsOboChat(key As String) As Boolean
            Return Common.Func.IsOboChat(key)
        End Function

        ''' <summary>ServerManager's error log (its files importing OM.Plugin reach it as Func.AppendFile).</summary>
        Public Sub AppendFile(source As String, ex As Exception)
            OMCommon.Func.AppendFile(source, ex)
        End Sub

        Public Sub AppendFile(source As String, message As String)
            OMCommon.Func.AppendFile(source, message)
        End Sub

        Public Function ConvertDateString(value As String) As Date
            Return Common.Modcommon.ConvertDateString(value)
        End Function

        Public Function ToShortDateTimeFormat(dt As Date) As String
            Return Common.Modcommon.ToShortDateTimeFormat(dt)
        End Function

        Public Function CreateJID(key As String, resource As String) As Packet.Jid
            Return Common.Modcommon.CreateJID(key, resource)
        End Function

        Public Sub FlushMemory()
            Common.Func.FlushMemory()
        End Sub

        Public Function HaveMultiScreen() As Boolean
            Return Common.Func.HaveMultiScreen()
        End Function
    End Module
End Namespace
