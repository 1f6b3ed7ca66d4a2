''' <summary>
'''     This class store search info.
''' </summary>
Public Class OboDataDetails

    ''' <summary>
    '''     This store the type of topic.
    ''' </summary>
    Public Property type As String
    ''' <summary>
    '''     This store the message Id.
    ''' </summary>
    Public Property id As String
    ''' <summary>
    '''     This store the message text.
    ''' </summary>
    Public Property message As String
    ''' <summary>
    '''     This is the key.
    ''' </summary>
    Public Property key As String
    ''' <summary>
    '''     This is plugin id.
    ''' </summary>
    Public Property plugin_id As String
    ''' <summary>
    '''     This store the agent name.
    ''' </summary>
    Public Property agent As String
    ''' <summary>
    '''     This store the search string. 
    ''' </summary>
    Public Property search As String
    ''' <summary>
    '''     This is the additional parameters.
    ''' </summary>
    Public Property s As Boolean
    ''' <summary>
    '''     This also additional parameters.
    ''' </summary>
    Public Property d As Boolean = True
End Class
