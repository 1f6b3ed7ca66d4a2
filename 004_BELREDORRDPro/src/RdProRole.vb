''' <summary>세션 안에서의 역할.</summary>
Public Enum RdProRole
    ''' <summary>
    ''' As the first member, None is the default value of an RdProRole.
    ''' </summary>
    None
    Host
    Viewer
End Enum
