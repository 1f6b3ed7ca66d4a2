Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Namespace OMCommon

    ''' <summary>Helpers of the server-side programs: the error log, protocol bytes, text checks.</summary>
    Public Module Func

        Private ReadOnly _logLock As New Object()

        ''' <summary>Appends "time source: error" to Error.log in the program's folder.</summary>
        Public Sub AppendFile(source As String, ex As Exception)
            AppendFile(source, If(ex Is Nothing, "", ex.ToString()))
        End Sub

        Public Sub AppendFile(source As String, message As String)
            Try
                SyncLock _logLock
                    System.IO.File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Error.log"),
                                       String.Format("{0:yyyy-MM-dd HH:mm:ss} {1}: {2}{3}", Now, source, message, Environment.NewLine))
                End SyncLock
            Catch
            End Try
        End Sub

        Public Function StringToBytes(text As String) As Byte()
            Return Encoding.UTF8.GetBytes(text)
        End Function

        Public Function BytesToString(bytes As Byte()) As String
            Return Encoding.UTF8.GetString(bytes)
        End Function

        ''' <summary>True when the text holds an Arabic or Hebrew character.</summary>
        Public Function IsRTL(content As String) As Boolean
            If String.IsNullOrEmpty(content) Then Return False
            Return Regex.IsMatch(content, "[\u0600-\u06ff]|[\u0750-\u077f]|[\ufb50-\ufc3f]|[\ufe70-\ufefc]|[\u05d0-\u05ea]")
        End Function

        ''' <summary>Reads a Base64 (URL-safe or plain) text back to a string; the input when it is not Base64.</summary>
        Public Function Base64String(value As String) As String
            Try
                Dim s As String = value.Replace("-"c, "+"c).Replace("_"c, "/"c)
                s = s.PadRight(s.Length + (4 - s.Length Mod 4) Mod 4, "="c)
                Return Encoding.UTF8.GetString(Convert.FromBase64String(s))
            Catch ex As Exception
                Return value
            End Try
        End Function

    End Module

End Namespace
