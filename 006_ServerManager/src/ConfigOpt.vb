Imports System.IO
Imports System.Xml

''' <summary>
''' The server's options, shared with the server beside it: ConfigOpt.xml in the application
''' folder, one element per option under the root ConfigOpt. Changes are kept in memory until Store.
''' </summary>
Public Module ConfigOpt

    Private _doc As XmlDocument

    Public ReadOnly Property FilePath As String
        Get
            Return Path.Combine(My.Application.Info.DirectoryPath, "ConfigOpt.xml")
        End Get
    End Property

    Public Sub Reload()
        Try
            Dim doc As New XmlDocument()
            If File.Exists(FilePath) Then
                doc.Load(FilePath)
            Else
                doc.AppendChild(doc.CreateElement("ConfigOpt"))
            End If
            _doc = doc
        Catch ex As Exception
            Func.AppendFile("ConfigOpt.Reload", ex)
            _doc = New XmlDocument()
            _doc.AppendChild(_doc.CreateElement("ConfigOpt"))
        End Try
    End Sub

    ''' <summary>The stored value, or defaultValue when the option is absent.</summary>
    Public Function GetOption(name As String, defaultValue As String) As String
        If _doc Is Nothing Then Reload()
        Dim node As XmlNode = _doc.DocumentElement.SelectSingleNode(name)
        If node Is Nothing Then Return defaultValue
        Return node.InnerText
    End Function

    Public Sub SetOption(name As String, value As String)
        If _doc Is Nothing Then Reload()
        Dim node As XmlNode = _doc.DocumentElement.SelectSingleNode(name)
        If node Is Nothing Then node = _doc.DocumentElement.AppendChild(_doc.CreateElement(name))
        If String.IsNullOrEmpty(value) Then
            node.RemoveAll()
        Else
            node.InnerText = value
        End If
    End Sub

    Public Sub Store()
        Try
            If _doc Is Nothing Then Reload()
            _doc.Save(FilePath)
        Catch ex As Exception
            Func.AppendFile("ConfigOpt.Store", ex)
        End Try
    End Sub

End Module
