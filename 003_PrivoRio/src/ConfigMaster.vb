Imports System.IO
Imports System.Xml

''' <summary>
''' Where the client's settings file lives (ConfigOpt.xml beside the program, root element
''' ConfigOpt) and a plain read of one of its values.
''' </summary>
Friend Class ConfigMaster

    Public Const CONFIG_FILE_NAME As String = "ConfigOpt.xml"

    ''' <summary>ConfigOpt.xml in the program's folder (the application base: PrivoRio.exe's folder, or a test run's output folder).</summary>
    Public Shared Function GetPath() As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, CONFIG_FILE_NAME)
    End Function

    ''' <summary>
    ''' The text of the node under ConfigOpt, or defaultValue when the file or the node is missing
    ''' or empty.
    ''' </summary>
    Public Shared Function ReadByName(name As String, defaultValue As String) As String
        Try
            If Not File.Exists(GetPath) Then Return defaultValue
            Dim doc As New XmlDocument()
            doc.Load(GetPath)
            Dim node = doc.SelectSingleNode("ConfigOpt/" & name)
            If node IsNot Nothing AndAlso Not String.IsNullOrEmpty(node.InnerText) Then Return node.InnerText
        Catch ex As Exception
            LogData("ConfigMaster-ReadByName", ex)
        End Try
        Return defaultValue
    End Function

End Class
