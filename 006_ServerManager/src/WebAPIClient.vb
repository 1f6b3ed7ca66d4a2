' Calls manager endpoints of a web API on localhost and keeps the sign-in token in a shared field.
' Each public wrapper passes a request type, COMPANY_ID and its own arguments to AccessApi.
' AccessApi either queues ResponseAccessApi on the thread pool and returns at once or, for
' GetServerStatus, runs it inline and returns the body. ResponseAccessApi signs in through Init
' when no token is held and clears the token on a 401, so the next request signs in again.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Web.Script.Serialization
Imports System.IO
Imports System.Runtime.Serialization.Json
Imports System.Threading

Public Class WebAPIClient

    Private Shared Token As String
    Public Shared UserName As String
    Public Shared Password As String

    Public Shared Sub Init()
        WepApiConnect(UserName, Password)
    End Sub

    Private Shared Function GetWebApiURL() As String
        ' The port comes from the WebAPIPort option, 14125 when unset. The host is always
        ' localhost.
        Dim portNumber As String = ConfigOpt.GetOption("WebAPIPort", 14125)
        Return String.Format("http://localhost:{0}/", portNumber)
    End Function

    ''' <summary>
    ''' Returns True whenever the request completes without throwing, even if sign-in was refused.
    ''' On an exception the catch falls through and the result is False. Blocks the caller on
    ''' .Result.
    ''' </summary>
    Private Shared Function WepApiConnect(loginName As String, loginPassword As String) As Boolean
        Try
            Using http As HttpClient = New HttpClient()
                http.BaseAddress = New Uri(GetWebApiURL())
                http.DefaultRequestHeaders.Accept.Clear()
                http.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))

                Dim am As AuthenticationMember = New AuthenticationMember()
                am.UserName = loginName
                am.Password = loginPassword

                ' The credentials are written as JSON and read back as a string to form the UTF-8
                ' request body.
                Dim serializer As DataContractJsonSerializer = New DataContractJsonSerializer(GetType(AuthenticationMember))
                Dim stream As MemoryStream = New MemoryStream()
                serializer.WriteObject(stream, am)
                stream.Position = 0
                Dim sr As StreamReader = New StreamReader(stream)

                Dim instr = sr.ReadToEnd()
                Dim stringContent As StringContent = New StringContent(instr, System.Text.Encoding.UTF8, "application/json")

                Dim response As String = String.Empty
                Dim content As HttpContent = stringContent
                Dim result = http.PostAsync("ntapi/auth/signin", content).Result

                If result.IsSuccessStatusCode Then
                    response = result.Content.ReadAsStringAsync().Result
                    Dim serializerb = New JavaScriptSerializer()
                    ' Token is replaced only when Successeded is true, so a refused sign-in leaves
                    ' the previous value.
                    Dim authResult As AuthStatus = serializerb.Deserialize(response, New AuthStatus().[GetType]())
                    If authResult.Successeded Then
                        Token = authResult.Token
                    End If
                End If
            End Using
            Return True
        Catch ex As Exception
        End Try
    End Function


    Public Shared Sub UpdateClient(ByVal filename As String)
        Try
            ' The try blocks in these wrappers cover only queueing. Errors from the request itself
            ' are swallowed inside ResponseAccessApi.
            AccessApi("updateclient", COMPANY_ID, filename)
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Sub DeleteClientSettings()
        Try
            AccessApi("clientsettings", COMPANY_ID)
        Catch ex As Exception
        End Try
    End Sub


    Public Shared Sub UpdateChatRoom(ByVal roomKey As String, ByVal romovingUsers As String)
        Try
            AccessApi("chatroomupdate", COMPANY_ID, roomKey, romovingUsers)
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Sub DeleteChatRoom(ByVal roomKey As String, ByVal users As String)
        Try
            AccessApi("chatroomdelete", COMPANY_ID, roomKey, users)
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Sub UpdateUser(ByVal details As String)
        Try
            AccessApi("updateuser", COMPANY_ID, details)
        Catch ex As Exception
            Func.AppendFile("UpdateUser", ex)
        End Try
    End Sub

    Public Shared Sub DeleteUser(ByVal userIDs As String)
        Try
            AccessApi("deleteuser", COMPANY_ID, userIDs)
        Catch ex As Exception
            Func.AppendFile("DeleteUser", ex)
        End Try
    End Sub

    Public Shared Sub RequestUserInformation()
        Try
            AccessApi("userinfo", COMPANY_ID)
        Catch ex As Exception
            Func.AppendFile("UpdateUser", ex)
        End Try
    End Sub
    Public Shared Sub SyncNotes(ByVal sharedUsers As String)
        Try
            AccessApi("syncnotes", COMPANY_ID, sharedUsers)
        Catch ex As Exception
            Func.AppendFile("UpdateGroup", ex)
        End Try
    End Sub
    Public Shared Sub UpdateGroup(ByVal details As String)
        Try
            AccessApi("updategroup", COMPANY_ID, details)
        Catch ex As Exception
            Func.AppendFile("UpdateGroup", ex)
        End Try
    End Sub

    Public Shared Sub ReconnectToPlugin(ByVal details As String)
        Try
            AccessApi("reconnectplugin", COMPANY_ID, details)
        Catch ex As Exception
            Func.AppendFile("UpdateUser", ex)
        End Try
    End Sub

    Public Shared Sub ClientScreenshot(ByVal pluginID As String, ByVal users() As Long)
        Try
            ' Example: users {5, 9} with plugin "p" give arg2=5%2C9&arg3=p once escaped.
            AccessApi("clientscreenshot", COMPANY_ID, String.Join(",", users), pluginID)
        Catch ex As Exception
            Func.AppendFile("ClientScreenshot", ex)
        End Try
    End Sub

    Public Shared Function GetServerStatus() As String
        ' The only synchronous call: it returns the response body, or an empty string on any
        ' failure.
        Return AccessApi("serverstatus", COMPANY_ID, , , False)
    End Function

    Private Shared Sub ThreadAccessApi(ByVal apiArgs As AccessApiArgs)
        ' The function's String result is discarded when it runs as a queued work item.
        ThreadPool.QueueUserWorkItem(AddressOf ResponseAccessApi, apiArgs)
    End Sub
    Private Shared Function ResponseAccessApi(ByVal apiArgs As AccessApiArgs) As String
        Dim response = String.Empty
        Try
            If String.IsNullOrEmpty(Token) Then
                Init()
            End If
            ' The token is copied once, so a reset by another request cannot change it between the
            ' check and the header.
            Dim currentToken As String = Token
            If String.IsNullOrEmpty(currentToken) Then Return ""
            Using http As HttpClient = New HttpClient()
                http.BaseAddress = New Uri(GetWebApiURL())
                http.DefaultRequestHeaders.Accept.Clear()
                http.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                http.DefaultRequestHeaders.Add("X-Token", currentToken)
                Dim serializerb = New JavaScriptSerializer()
                ' Arguments are URI-escaped and Nothing becomes empty, while type is inserted as
                ' is. Example: DeleteUser("3,4") requests
                ' type=deleteuser&arg1=<COMPANY_ID>&arg2=3%2C4&arg3=.
                Dim getUrl As String = String.Format("mtapi/admin/getmanagerrequesttype?type={0}&arg1={1}&arg2={2}&arg3={3}", apiArgs.Type, Uri.EscapeDataString(If(apiArgs.Arg1, "")), Uri.EscapeDataString(If(apiArgs.Arg2, "")), Uri.EscapeDataString(If(apiArgs.Arg3, "")))
                Dim result = http.GetAsync(getUrl).Result
                If result.IsSuccessStatusCode Then
                    response = result.Content.ReadAsStringAsync().Result
                Else
                    Select Case result.StatusCode
                        Case Net.HttpStatusCode.Unauthorized
                            Token = String.Empty
                    End Select
                End If
                ' Throws for any non-success status. The catch swallows it and the empty response
                ' is returned.
                result.EnsureSuccessStatusCode()
            End Using
        Catch ex As Exception
        End Try
        Return response
    End Function

    ''' <summary>
    ''' With threadCall True the request is queued and the function returns Nothing at once.
    ''' </summary>
    Private Shared Function AccessApi(type As String, Optional arg1 As String = "", Optional arg2 As String = "", Optional arg3 As String = "", Optional threadCall As [Boolean] = True) As String
        Dim aArgs = New AccessApiArgs() With {
                 .Type = type,
                 .Arg1 = arg1,
                 .Arg2 = arg2,
                 .Arg3 = arg3
             }
        If threadCall Then
            ThreadAccessApi(aArgs)
        Else
            Return ResponseAccessApi(aArgs)
        End If
    End Function
End Class
