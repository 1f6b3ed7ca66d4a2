' Loads and saves groups of user preferences through reflection. Each option class exposes
' properties tagged with a SettingsAttribute, and the attribute's Type string is the storage key.
' Each getter creates a fresh instance so that the property initializers act as defaults.
' GetSettings then collects every key, fetches the rows in one Modcommon.OMDB.GetSettingsValue
' call and copies the matching values onto the properties. Each setter passes its instance to
' SetSettings, which turns every property into an OM.OMDB.DTO.Settings row and saves all the rows
' in one call. InitMemorySettings preloads a fixed set of keys into OMRepository memory and
' schedules a task that clears them.
Imports System.Runtime.CompilerServices
Imports OM.OMDB

Friend NotInheritable Class UserSettings

  Public Shared Function GetDisplayOptions() As DisplayOptions
    Dim settingOption As DisplayOptions = New DisplayOptions()
    ' checkMemory True is passed through to GetSettingsValue; DisplayOptions keys are among those
    ' that InitMemorySettings loads into OMRepository memory.
    GetSettings(settingOption, True)
    Return settingOption
  End Function


  Public Shared Function SetDisplayOptions(ByVal displayOption As DisplayOptions) As Boolean
    Return SetSettings(displayOption)
  End Function
  Public Shared Function GetSettingsOptions() As SettingsOption
    Dim settingOption = New SettingsOption()
    GetSettings(settingOption)
    Return settingOption
  End Function

  Public Shared Function SetSettingsOptions(ByVal cOption As SettingsOption) As Boolean
    Return SetSettings(cOption)
  End Function

  Public Shared Function SetDisableNewChatActiveOptions(ByVal cOption As DisableNewChatActiveOptions) As Boolean
    Return SetSettings(cOption)
  End Function

  Public Shared Function GetToolOptions() As ToolOptions
    Dim settingOption = New ToolOptions()
    GetSettings(settingOption)
    Return settingOption
  End Function


  Public Shared Function SetToolOptions(ByVal tOption As ToolOptions) As Boolean
    Return SetSettings(tOption)
  End Function

  Public Shared Function GetChatToolRecentOption() As ChatToolOptions
    Dim settingOption = New ChatToolOptions()
    GetSettings(settingOption)
    Return settingOption
  End Function

  Public Shared Function SetChatToolRecentOption(ByVal cOptions As ChatToolOptions) As Boolean
    Return SetSettings(cOptions)
  End Function

  Public Shared Function GetRemoteDesktopOptions() As RemoteDesktopOptions
    Dim settingOption = New RemoteDesktopOptions()
    GetSettings(settingOption)
    Return settingOption
  End Function


  Public Shared Function SetRemoteDesktopOptions(ByVal remotedesktopOption As RemoteDesktopOptions) As Boolean
    Return SetSettings(remotedesktopOption)
  End Function

  Public Shared Function GetVoiceChatOptions() As VoiceChatOptions
    Dim settingOption = New VoiceChatOptions()
    GetSettings(settingOption)
    Return settingOption
  End Function

  Public Shared Function SetVoiceChatOptions(ByVal voicechatOption As VoiceChatOptions) As Boolean
    Return SetSettings(voicechatOption)
  End Function

  Public Shared Function GetVoiceChatSuccessDeviceOptions() As VoiceChatSuccessDeviceOptions
    Dim settingOption = New VoiceChatSuccessDeviceOptions()
    GetSettings(settingOption)
    Return settingOption
  End Function

  Public Shared Function SetSuccessVoiceChatOptions(ByVal successVoiceChatOption As VoiceChatSuccessDeviceOptions) As Boolean
    Return SetSettings(successVoiceChatOption)
  End Function

  Public Shared Function GetVideoChatOptions() As VideochatOptions
    Dim settingOption = New VideochatOptions()
    ' Reads with checkMemory True, like the other option types whose keys InitMemorySettings
    ' preloads.
    GetSettings(settingOption, True)
    Return settingOption
  End Function

  Public Shared Function SetvideochatOptions(ByVal videochatOption As VideochatOptions) As Boolean
    Return SetSettings(videochatOption)
  End Function

  Public Shared Function GetChatOptions() As ChatOptions
    Dim settingOption = New ChatOptions()
    GetSettings(settingOption)
    Return settingOption
  End Function

  Public Shared Function SetChatOptions(ByVal chatOption As ChatOptions) As Boolean
    Return SetSettings(chatOption)
  End Function

  Public Shared Function GetScreenClipperOptions() As ScreenClipperOptions
    Dim settingOption = New ScreenClipperOptions()
    GetSettings(settingOption, True)
    Return settingOption
  End Function

  Public Shared Function SetScreenClipperOptions(ByVal snipOption As ScreenClipperOptions) As Boolean
    Return SetSettings(snipOption)
  End Function

  Public Shared Function GetDefaultMainOptions() As DefaultMainOptions
    Dim settingOption = New DefaultMainOptions()
    GetSettings(settingOption, True)
    Return settingOption
  End Function

  Public Shared Function GetSortOptions() As SortOptions
    Dim settingOption = New SortOptions()
    GetSettings(settingOption)
    Return settingOption
  End Function

  Public Shared Function SetSortOptions(ByVal SortOption As SortOptions) As Boolean
    Return SetSettings(SortOption)
  End Function

  Public Shared Function GetFavouriteGroups() As FavouriteGroups
    Dim settingOption = New FavouriteGroups()
    GetSettings(settingOption)
    Return settingOption
  End Function

  Public Shared Function SetFavouriteGroups(ByVal favouritegroup As FavouriteGroups) As Boolean
    Return SetSettings(favouritegroup)
  End Function
  Public Shared Function GetFavouriteUsers() As FavouriteUsers
    Dim settingOption = New FavouriteUsers()
    GetSettings(settingOption)
    Return settingOption
  End Function
  Public Shared Function SetFavouriteUsers(ByVal favouriteuser As FavouriteUsers) As Boolean
    Return SetSettings(favouriteuser)
  End Function

  Public Shared Function GetChatTheme() As ChatThemeOptions
    Dim settingOption = New ChatThemeOptions()
    GetSettings(settingOption)
    Return settingOption
  End Function

  Public Shared Function SetChatTheme(ByVal cTheme As ChatThemeOptions) As Boolean
    Return SetSettings(cTheme)
  End Function
  Public Shared Function GetDefaultAttributes() As DefaultAttributes
    Dim settingOption = New DefaultAttributes()
    GetSettings(settingOption)
    Return settingOption
  End Function

  Public Shared Function SetDefaultAttributes(ByVal cOption As DefaultAttributes) As Boolean
    Return SetSettings(cOption)
  End Function

  Public Shared Function GetFavouriteChatRooms() As FavouriteChatRooms

    Dim settingOption = New FavouriteChatRooms()
    GetSettings(settingOption)
    Return settingOption
  End Function

  Public Shared Function SetFavouriteChatRooms(ByVal favouriteChatRoom As FavouriteChatRooms) As Boolean
    Return SetSettings(favouriteChatRoom)
  End Function

  Public Shared Function GetGeneralOptions() As GeneralOptions
    Dim settingOption = New GeneralOptions()
    GetSettings(settingOption)
    Return settingOption
  End Function

  Public Shared Function SetGeneralOptions(ByVal generalOption As GeneralOptions) As Boolean
    Return SetSettings(generalOption)
  End Function

  Public Shared Function GetSoundOptions() As SoundOptions
    Dim settingOption = New SoundOptions()
    GetSettings(settingOption)
    Return settingOption
  End Function

  Public Shared Function SetSoundOptions(ByVal soundOption As SoundOptions) As Boolean
    Return SetSettings(soundOption)
  End Function

  ''' <summary>
  ''' Gets the keys of every property, fetches their stored rows in one call and assigns the
  ''' matches. Every exception is swallowed, so the caller always gets its instance back. On failure
  ''' that instance holds defaults, or a mix if assignment stopped partway. No caller uses the
  ''' return value.
  ''' </summary>
  Private Shared Function GetSettings(ByVal settingObject As Object, Optional ByVal checkMemory As Boolean = False)
    Try
      Dim arr As String() = GetClassMemberVariables(settingObject)
      Dim settingValue = Modcommon.OMDB.GetSettingsValue(arr, checkMemory)
      SetValueToClassMemberVariables(settingObject, settingValue)
    Catch ex As Exception
    End Try
  End Function

  ''' <summary>
  ''' Writes every public property as one row, including unchanged ones. An exception returns
  ''' False; otherwise True.
  ''' </summary>
  Private Shared Function SetSettings(ByVal settingObject As Object) As Boolean
    Try
      Dim arr As String() = GetClassMemberVariables(settingObject)
      Dim settings = New List(Of OM.OMDB.DTO.Settings)()
      Dim memberVaraibleType As String
      Dim memberVariableValue As Object
      ' Each property produces one row: its current value, its key and its BigValue flag are read
      ' through the same attribute helpers that loading uses.
      For Each propertyInfo In settingObject.GetType().GetProperties()
        memberVariableValue = Nothing
        memberVaraibleType = String.Empty
        memberVariableValue = propertyInfo.GetValue(settingObject, Nothing)
        memberVaraibleType = GetMemberVariableType(propertyInfo)
        Dim memberVariableIsBigValue As Boolean = GetMemberVariableIsBigValue(propertyInfo)
        Dim setting = New OM.OMDB.DTO.Settings()
        setting.Type = memberVaraibleType

        ' The value goes into exactly one column, which matches the rule
        ' SetValueToClassMemberVariables uses to choose a column on read. For example, AutoCopy =
        ' True is written as Value "True", and ChangeType parses it back to True.
        If memberVariableIsBigValue = False Then
          setting.Value = CStr(memberVariableValue)
        Else
          setting.BigValue = CStr(memberVariableValue)
        End If


        settings.Add(setting)
      Next
      ' All rows are passed to SaveSettings together, after the loop. An exception while any
      ' property is read therefore means that nothing from this call is saved.
      Modcommon.OMDB.SaveSettings(settings)
    Catch ex As Exception
      ' Failures from reflection or from SaveSettings both end up here as False.
      Return False
    End Try
    Return True
  End Function

  ''' <summary>
  ''' Copies stored values onto the instance's properties. A property keeps its current value (the
  ''' initializer default on a fresh instance) when no row has its key or the chosen value is empty.
  ''' </summary>
  Private Shared Sub SetValueToClassMemberVariables(ByVal objInstance As Object, ByVal settings As List(Of OM.OMDB.DTO.Settings))
    Dim memberVaraibleType As String
    Dim memberVariableIsBigValue As Boolean
    Dim settingValue As Object
    Dim setting As OM.OMDB.DTO.Settings
    For Each propertyInfo In objInstance.GetType().GetProperties()
      settingValue = Nothing
      memberVaraibleType = String.Empty
      memberVariableIsBigValue = False
      setting = Nothing
      memberVaraibleType = GetMemberVariableType(propertyInfo)
      memberVariableIsBigValue = GetMemberVariableIsBigValue(propertyInfo)

      ' Rows are matched by key, and the first match wins. If two rows share a key, the later ones
      ' are ignored. No match leaves settingValue as Nothing.
      setting = settings.Where(Function(s) s.Type = memberVaraibleType).FirstOrDefault()

      If Not setting Is Nothing Then
        settingValue = setting.Value
        ' BigValue is used only when the attribute marks the property IsBigValue and that column
        ' is non-empty. Otherwise Value is used, even for big properties.
        If memberVariableIsBigValue AndAlso Not String.IsNullOrEmpty(setting.BigValue) Then
          settingValue = setting.BigValue
        End If

      End If

      ' An empty stored value counts as absent. For example, a stored Popup of "" leaves Popup at
      ' "In Minimized State".
      If Not String.IsNullOrEmpty(settingValue) Then
        ' ChangeType turns the stored text into the property's type, so "False" becomes a Boolean
        ' False. Text that cannot be parsed, such as "yes" for a Boolean, throws out of this Sub.
        ' Properties that were already assigned keep their loaded values, and the rest keep their
        ' defaults.
        propertyInfo.SetValue(objInstance, Convert.ChangeType(settingValue, propertyInfo.PropertyType), Nothing)
      End If

    Next
  End Sub

  ''' <summary>
  ''' Returns one key per public property, in GetProperties order. A property without the attribute
  ''' contributes an empty key.
  ''' </summary>
  Private Shared Function GetClassMemberVariables(ByVal objInstance As Object) As String()
    Dim settingArray = New List(Of String)()
    For Each propertyInfo In objInstance.GetType().GetProperties()
      settingArray.Add(GetMemberVariableType(propertyInfo))
    Next

    Return settingArray.ToArray()
  End Function
  Private Shared Function GetMemberVariableType(ByVal pInfo As System.Reflection.PropertyInfo) As String
    Dim type As String = String.Empty
    Try
      ' First() throws when the property has no SettingsAttribute. The Catch below turns that into
      ' an empty key, so the property is never matched on load and is saved under an empty Type.
      Dim attr As SettingsAttribute = DirectCast(pInfo.GetCustomAttributes(GetType(SettingsAttribute), False).First(), SettingsAttribute)
      If Not attr Is Nothing Then
        type = attr.Type
      End If
    Catch ex As Exception

    End Try

    Return type
  End Function
  ''' <summary>
  ''' Uses the same attribute lookup as GetMemberVariableType. A missing attribute yields False, so
  ''' that property's value is written to and read from the Value column.
  ''' </summary>
  Private Shared Function GetMemberVariableIsBigValue(ByVal pInfo As System.Reflection.PropertyInfo) As Boolean
    Dim Isbig As Boolean
    Try
      Dim attr As SettingsAttribute = DirectCast(pInfo.GetCustomAttributes(GetType(SettingsAttribute), False).First(), SettingsAttribute)
      If Not attr Is Nothing Then
        Isbig = attr.IsBigValue
      End If
    Catch ex As Exception

    End Try
    Return Isbig
  End Function

  Public Shared Function GetUpdateClientOptions() As UpdateClientOptions
    Dim settingOption = New UpdateClientOptions()
    GetSettings(settingOption)
    Return settingOption
  End Function

  Public Shared Function SetUpdateClientOptions(ByVal updateClient As UpdateClientOptions) As Boolean
    Return SetSettings(updateClient)
  End Function

  Public Shared Function GetServerOptions() As ServerAttributes
    Dim settingOption = New ServerAttributes()
    GetSettings(settingOption)
    Return settingOption
  End Function

  Public Shared Function SetServerOptions(ByVal options As ServerAttributes) As Boolean
    Return SetSettings(options)
  End Function

  Public Shared Function GetUpdatedDatesAttributes() As UpdatedDatesAttributes
    Dim settingOption = New UpdatedDatesAttributes()
    ' Reads with checkMemory True. No setter for this type appears in this class.
    GetSettings(settingOption, True)
    Return settingOption
  End Function

  Public Shared Function GetCustomGroupUpdatedDatesAttributes() As CustomGroupUpdatedDatesAttributes
    Dim settingOption = New CustomGroupUpdatedDatesAttributes()
    ' Reads with checkMemory True, although InitMemorySettings does not list this type among the
    ' ones it preloads.
    GetSettings(settingOption, True)
    Return settingOption
  End Function

  Public Shared Function SetCustomGroupUpdatedDatesAttributes(ByVal options As CustomGroupUpdatedDatesAttributes) As Boolean
    Return SetSettings(options)
  End Function

  Public Shared Function GetStandAloneOutputPlugins() As StandAloneOutputPlugins
    Dim settingOption = New StandAloneOutputPlugins()
    GetSettings(settingOption)
    Return settingOption
  End Function

#Region " Plugin Settings "
  Public Shared Function GetOutputPluginOptions() As OutputPluginAttributes
    Dim settingOption = New OutputPluginAttributes()
    GetSettings(settingOption)
    Return settingOption
  End Function

  Public Shared Function SetOutputPluginOptions(ByVal pluginOptions As OutputPluginAttributes) As Boolean
    Return SetSettings(pluginOptions)
  End Function
#End Region

  Public Shared Function GetServerPluginAttributes() As ServerPluginAttributes
    Dim settingOption = New ServerPluginAttributes()
    GetSettings(settingOption)
    Return settingOption
  End Function

  Public Shared Function SetServerPluginAttributes(ByVal attr As ServerPluginAttributes) As Boolean
    Return SetSettings(attr)
  End Function

#Region "ActivityLogAttributes"
  Public Shared Function GetActivityLogAttributes() As ActivityLogAttributes
    Dim settingOption = New ActivityLogAttributes()
    GetSettings(settingOption, True)
    Return settingOption
  End Function

  Public Shared Function SetActivityLogAttributes(ByVal attr As ActivityLogAttributes) As Boolean
    Return SetSettings(attr)
  End Function
#End Region


  ''' <summary>
  ''' Builds one key list from seven option types plus named extra keys, reads them all in a single
  ''' query and gives the result to OMRepository to keep in memory. The instances are created only
  ''' for their property keys; their values are never read.
  ''' </summary>
  Public Shared Sub InitMemorySettings()
    Try
      Dim updAttr As New UpdatedDatesAttributes()
      Dim defAttr As New DefaultMainOptions()
      Dim disAttr As New DisplayOptions()
      Dim vcAttr As New VideochatOptions()
      Dim actAttr As New ActivityLogAttributes()
      Dim clipAttr As New ScreenClipperOptions()
      Dim chatAttr As New ChatFontStyle()

      Dim settingsList As New List(Of String)()
      settingsList.AddRange(GetClassMemberVariables(updAttr))
      settingsList.AddRange(GetClassMemberVariables(defAttr))
      settingsList.AddRange(GetClassMemberVariables(disAttr))
      settingsList.AddRange(GetClassMemberVariables(vcAttr))
      settingsList.AddRange(GetClassMemberVariables(actAttr))
      settingsList.AddRange(GetClassMemberVariables(clipAttr))
      settingsList.AddRange(GetClassMemberVariables(chatAttr))
      ' These keys have no option class here, so they are added by name in order to be fetched in
      ' the same call.
      settingsList.AddRange(New String() {"IsDockRight", "IPRange", "LastSyncActivityMessageID ", "LastSyncMessageID ", "ReadMessageUpdatedDate", "ismailpopup"})
      ' Calls GetSettingsValue with checkMemory False, so these values are fetched fresh before
      ' they are placed in memory.
      OMRepository.SetSettingsToMemory(Modcommon.OMDB.GetSettingsValue(settingsList.ToArray(), False))

      ToDoIntervalTask.Add("ClearMemorySettings", AddressOf OMRepository.ClearSettingsFromMemory, 120)
    Catch ex As Exception
      ' Exceptions are logged, not rethrown. A failure before SetSettingsToMemory caches nothing.
      ' A failure in the Add call leaves the cache filled but with no clearing task.
      OM.Common.Func.LogData(ex)
    End Try
  End Sub

End Class
