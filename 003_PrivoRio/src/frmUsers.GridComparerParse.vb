' Splits strings on a multi-character separator and caches each resulting array by its source
' string, so repeated comparisons reuse earlier splits.
Option Explicit On
Option Strict On
Imports OM.Packet
Imports OM.User
Imports OM.OMDB

Partial Public Class frmUsers
    Inherits System.Windows.Forms.Form


#Region "Nested Type: CDataGridViewComparer"


    Partial Public Class CDataGridViewComparer
        Inherits Comparer(Of String)

        ''' <summary>
        ''' Stays False unless the Boolean constructor sets it.
        ''' </summary>
        Private filter As Boolean = False

#Region "Comma Separated Parser"
        ''' <summary>
        ''' The whole three-character sequence is one delimiter, so "a|^|b" yields {"a", "b"}.
        ''' </summary>
        Dim TXTSEPARATOR As String = "|^|"

        Private _parseCache As New Dictionary(Of String, String())
#End Region

        Public Sub New()
        End Sub


        Public Sub New(ByVal filtter As Boolean)
            filter = filtter
        End Sub


        Private Function GetParsed(ByVal val As String) As String()
            ' Try to get the split values from the cache
            Dim ret As String() = Nothing
            ' A cache hit returns the same array instance each time, so callers must not modify
            ' it. A Nothing key throws here.
            If _parseCache.TryGetValue(val, ret) Then
                Return ret
            End If

            ' If the value was not cached, parse it
            ret = Split(val, TXTSEPARATOR)
            _parseCache(val) = ret
            Return ret
        End Function

    End Class
#End Region

End Class
