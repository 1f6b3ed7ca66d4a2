Namespace Common

    ''' <summary>The icon the system shows for a file (its associated icon), large or small.</summary>
    Public NotInheritable Class IconHelper

        Public Enum IconSize
            Large = 0
            Small = 1
        End Enum

        ''' <summary>Nothing when the file has no icon to be had; linkOverlay (the shortcut arrow) has no managed source and is not drawn.</summary>
        Public Shared Function GetFileIcon(name As String, size As IconSize, linkOverlay As Boolean) As Icon
            Try
                If Not IO.File.Exists(name) Then Return Nothing
                Using ico As Icon = Icon.ExtractAssociatedIcon(name)
                    If ico Is Nothing Then Return Nothing
                    Return If(size = IconSize.Small, New Icon(ico, SystemInformation.SmallIconSize), CType(ico.Clone(), Icon))
                End Using
            Catch ex As Exception
                LogData(name, ex)
                Return Nothing
            End Try
        End Function

    End Class

End Namespace
