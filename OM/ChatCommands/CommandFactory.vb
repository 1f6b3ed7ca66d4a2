Namespace ChatCommands

    ''' <summary>The chat commands the client knows (SystemCommands.Init and the plug-ins register them).</summary>
    Public NotInheritable Class CommandFactory

        Private Shared ReadOnly _commands As New List(Of CommandInfo)
        Private Shared ReadOnly _lock As New Object

        ''' <summary>Registers a command; a command of the same name is replaced.</summary>
        Public Shared Sub Add(name As String, help As String, showInHelp As Boolean, handler As ChatCommandHandler, ParamArray args As ChatCommandArgs())
            SyncLock _lock
                _commands.RemoveAll(Function(c) c.Name.Equals(name, StringComparison.OrdinalIgnoreCase))
                _commands.Add(New CommandInfo With {.Name = name, .Help = help, .ShowInHelp = showInHelp, .Handler = handler, .Args = args})
            End SyncLock
        End Sub

        Public Shared Sub Remove(name As String)
            SyncLock _lock
                _commands.RemoveAll(Function(c) c.Name.Equals(name, StringComparison.OrdinalIgnoreCase))
            End SyncLock
        End Sub

        Public Shared ReadOnly Property Count As Integer
            Get
                SyncLock _lock
                    Return _commands.Count
                End SyncLock
            End Get
        End Property

        ''' <summary>The command whose name is name (case-insensitive), or Nothing.</summary>
        Public Shared Function GetCommand(name As String) As CommandInfo
            SyncLock _lock
                Return _commands.FirstOrDefault(Function(c) c.Name.Equals(name, StringComparison.OrdinalIgnoreCase))
            End SyncLock
        End Function

        Public Shared Function GetCommands() As CommandInfo()
            SyncLock _lock
                Return _commands.ToArray()
            End SyncLock
        End Function

    End Class

End Namespace
