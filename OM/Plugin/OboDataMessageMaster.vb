Namespace Plugin
    ''' <summary>
    ''' One answer of the Obo assistant as its service sends it (short JSON names): the reply text,
    ''' whether more is available, an error flag and where the answer came from.
    ''' </summary>
    Public Class OboDataMessageMaster
        ''' <summary>Reply text (HTML or markdown).</summary>
        Public Property r As String
        ''' <summary>"True" when more results can be shown.</summary>
        Public Property m As String
        ''' <summary>"True" when the reply is an error message.</summary>
        Public Property e As String
        ''' <summary>Source kind of a single-source answer ("drive", "log", ...).</summary>
        Public Property s As String
        ''' <summary>Title of the source file.</summary>
        Public Property f As String
        ''' <summary>The drive file to open for a drive source.</summary>
        Public Property o As String
        ''' <summary>The message id to show for a chat-log source.</summary>
        Public Property i As String
        ''' <summary>Date of that message.</summary>
        Public Property d As String
        ''' <summary>Title of a note source.</summary>
        Public Property t As String
        ''' <summary>The sources of a multi-source answer, each with s, f, o, i and d.</summary>
        Public Property x As List(Of OboDataMessageMaster)
    End Class
End Namespace
