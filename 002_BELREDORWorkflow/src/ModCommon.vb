' Holds shared plugin state and small helpers that read it. The globals (host, database, temp
' path, calendar flag, main form) are set elsewhere. The helpers translate text through the host,
' pick a culture, match a name against the current user, choose light or dark theme values, and
' deserialize JSON.
Imports System.Globalization
Imports Newtonsoft.Json
Imports OM.Plugin
Imports OM.Common
Imports OM.User
Imports OM.OMDB

Module ModCommon
    Public PLUGIN_HOST As IPluginHost
    Public PLUGIN_ID As String
    Public OTDB As OTDatabase
    Public APP_TEMP_PATH As String
    Public IS_PERSIAN_CALENDAR As Boolean
    Public WORKFLOW_MAIN_FORM As WorkflowMain

    Public Function ChangeLanguageForText(msg As String) As String
        Try
            ' With no host set, the text is returned untranslated.
            If PLUGIN_HOST Is Nothing Then Return msg
            Return PLUGIN_HOST.ConvertTextLanguage(msg)
        Catch ex As Exception
            ' After logging, the caller gets the original msg.
            Func.LogData(ex)
            Return msg
        End Try
    End Function

    Public Function GetCultureInfo() As Globalization.CultureInfo
        ' The Persian calendar flag forces invariant culture instead of the user's current
        ' culture.
        If IS_PERSIAN_CALENDAR Then Return CultureInfo.InvariantCulture
        Return CultureInfo.CurrentCulture
    End Function

    Public Function IsMyOwnName(userName As String) As Boolean
        Try
            ' A null or empty name counts as the current user's own name. If an exception is
            ' logged, the function falls through and returns False.
            Return (String.IsNullOrEmpty(userName) OrElse userName.Equals(UserServices.GetCurrentUserDisplayName()))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Public Function GetResourceImage(imgName As String, darkImgName As String) As Image
        ' In dark theme the dark name replaces the light one, and the lookup then goes through the
        ' single-name overload.
        If Template.IS_DARK_THEME Then imgName = darkImgName
        Return GetResourceImage(imgName)
    End Function

    Public Function GetResourceImage(imgName As String) As Image
        Return DirectCast(My.Resources.ResourceManager.GetObject(imgName), Image)
    End Function

    ''' <summary>
    ''' val1 is the light-theme value and val2 the dark-theme value.
    ''' </summary>
    Public Function GetTemplateValue(val1 As String, val2 As String) As String
        If Template.IS_DARK_THEME Then
            Return val2
        Else
            Return val1
        End If
    End Function

    Public Function ToClassObject(Of T)(s As String) As T
        Return JsonConvert.DeserializeObject(Of T)(s)
    End Function

End Module
