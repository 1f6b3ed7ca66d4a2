Imports System.IO

''' <summary>
''' Resolves the location of the external RDAgent executable. The agent is
''' looked up in an 'RDAgent' directory next to the application, in its
''' architecture subfolder and in the application directory itself. Resolution
''' is best-effort and intentionally permissive so developers can override the
''' search through the OM_RDAGENT_PATH environment variable.
''' </summary>
Public NotInheritable Class RdAgentLocator
    Private Sub New()
    End Sub

    Private Const SubFolder As String = "RDAgent"

    ' Returns the first existing agent executable, or Nothing when none of the
    ' expected locations contain one.
    Public Shared Function FindAgent() As String
        For Each candidate In Candidates()
            Try
                If File.Exists(candidate) Then Return candidate
            Catch ex As Exception
                ' Ignore malformed paths
            End Try
        Next

        Return Nothing
    End Function

    ' Summary of every path that was probed. Used to produce a meaningful
    ' error message to the end user when no agent binary is available.
    Public Shared Function ExpectedLocationsText() As String
        ' Rebuilt on every call, so it lists the same paths FindAgent checks.
        Return String.Join(Environment.NewLine, Candidates().ToArray())
    End Function

    Private Shared Function Candidates() As List(Of String)
        Dim names As New List(Of String)()
        ' Each folder is probed for the x64 name before the plain name; 32-bit systems only look
        ' for the x86 build.
        If Environment.Is64BitOperatingSystem Then
            names.Add("RDAgent-x64.exe")
            names.Add("RDAgent.exe")
        Else
            names.Add("RDAgent-x86.exe")
        End If

        Dim archDir = If(Environment.Is64BitOperatingSystem, "x64", "x86")

        Dim folders As New List(Of String)()
        Try
            ' If the executable path cannot be resolved, only the override folder, if any, is
            ' searched.
            Dim baseDir = Path.GetDirectoryName(Application.ExecutablePath)
            folders.Add(Path.Combine(baseDir, SubFolder))
            folders.Add(Path.Combine(baseDir, SubFolder, archDir))
            folders.Add(baseDir)
        Catch ex As Exception
        End Try

        Dim envOverride As String
        Try
            envOverride = Environment.GetEnvironmentVariable("OM_RDAGENT_PATH")
            If Not String.IsNullOrEmpty(envOverride) Then
                ' Index 0 puts the override folder ahead of every application folder.
                folders.Insert(0, envOverride)
            End If
        Catch ex As Exception
        End Try

        Dim results As New List(Of String)()
        ' Folder order outranks name order: 64-bit without override gives 3 folders × 2 names = 6
        ' paths, 8 with one.
        For Each folder In folders
            If String.IsNullOrEmpty(folder) Then Continue For
            For Each name In names
                results.Add(Path.Combine(folder, name))
            Next
        Next
        Return results
    End Function
End Class
