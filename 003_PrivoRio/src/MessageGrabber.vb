''' <summary>
''' Routes elements to plugin handlers by their "pluginid" attribute.
''' </summary>
Friend Class MessageGrabber

    Public Delegate Sub ElementDelegate(ByVal msg As OM.Packet.protocol.Element)

    Friend Shared m_grabbing As New Hashtable

    ''' <summary>
    ''' A key already registered keeps its first handler, and later Adds are ignored.
    ''' </summary>
    Shared Sub Add(ByVal key As String, ByVal funDelegate As ElementDelegate)
        SyncLock m_grabbing
            If m_grabbing.ContainsKey(key) Then
                Exit Sub
            End If
        End SyncLock
        SyncLock m_grabbing
            m_grabbing.Add(key, funDelegate)
        End SyncLock
    End Sub

    Shared Sub Remove(ByVal key As String)
        If m_grabbing Is Nothing Then
            Exit Sub
        End If
        SyncLock m_grabbing
            If m_grabbing.ContainsKey(key) Then
                m_grabbing.Remove(key)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' After this, the table is Nothing, so Remove and OnElement return without doing anything.
    ''' </summary>
    Shared Sub RemoveAll()
        If m_grabbing Is Nothing Then
            Exit Sub
        End If
        SyncLock m_grabbing
            m_grabbing.Clear()
            m_grabbing = Nothing
        End SyncLock
    End Sub

    Shared Sub OnElement(ByVal msg As OM.Packet.protocol.Element)
        Try
            If msg Is Nothing Then
                Exit Sub
            End If
            If m_grabbing Is Nothing Then
                Exit Sub
            End If
            SyncLock m_grabbing
                If msg.HasAttribute("pluginid") Then
                    ' The Hashtable indexer gives Nothing for an unknown id, so such elements are
                    ' ignored. Handlers run under the lock and block other threads' registrations
                    ' until they return.
                    Dim funDelegate As ElementDelegate = m_grabbing(CType(msg.GetAttribute("pluginid"), String))
                    If funDelegate IsNot Nothing Then
                        funDelegate.Invoke(msg)
                    End If
                End If
            End SyncLock
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

End Class
