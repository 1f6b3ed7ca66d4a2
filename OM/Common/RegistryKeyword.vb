Namespace Common

    ''' <summary>Names of the values the programs keep in the registry. PRIVORIO is the client's application name under "VB and VBA Program Settings".</summary>
    Public NotInheritable Class RegistryKeyword
        Public Const MainWidth As String = "MainWidth"
        Public Const MainHeight As String = "MainHeight"
        Public Const MainLocationX As String = "MainLocationX"
        Public Const MainLocationY As String = "MainLocationY"
        Public Const PRIVORIO As String = "PrivoRio"
        Public Const AccessKey As String = "AccessKey"
        Public Const CenterSplitterWidth As String = "CenterSplitterWidth"
        Public Const DarkTheme As String = "DarkTheme"
        Public Const DefaultViewWidth As String = "DefaultViewWidth"
        Public Const DisableSignout As String = "DisableSignout"
        Public Const IsSSLWebApi As String = "IsSSLWebApi"
        Public Const LinkserverIP As String = "LinkserverIP"
        Public Const LinkserverPassword As String = "LinkserverPassword"
        Public Const LinkserverUsername As String = "LinkserverUsername"
        Public Const LoadStartup As String = "LoadStartup"
        Public Const MainRightWidth As String = "MainRightWidth"
        Public Const Previous_PrivoRio As String = "Previous_PrivoRio"
        Public Const SavePassword As String = "SavePassword"
        Public Const ServerVersion As String = "ServerVersion"
        Public Const ShowForgotPassword As String = "ShowForgotPassword"
        Public Const ShowTools As String = "ShowTools"
        Public Const UserID As String = "UserID"
        Public Const WebApiPort As String = "WebApiPort"
        Public Const WinAuth As String = "WinAuth"
    End Class

End Namespace
