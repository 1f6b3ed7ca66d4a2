' Gathers account, application and machine details into a UserAndSystemInfoDetail and reports
' whether the Windows version is 6.2 or later. Read fills the fields in a fixed order inside one
' Try. If a step throws, the fields set before it keep their values and the partly filled object
' is still returned.
Imports System.Management
Imports OM.Common

Public Class UserAndSystemInfo

    Public Shared Function Read() As UserAndSystemInfoDetail
        Dim usrAndSystemInfo As New UserAndSystemInfoDetail
        Try
            usrAndSystemInfo.UserDomainname = Environment.UserDomainName
            usrAndSystemInfo.Username = Environment.UserName
            usrAndSystemInfo.Version = My.Application.Info.Version.ToString

            Dim myCI As New Microsoft.VisualBasic.Devices.ComputerInfo

            ' Divides the byte count by 1073741824 (2^30) and keeps two decimals; for example,
            ' 8589934592 bytes gives "8.00 GB".
            usrAndSystemInfo.RAM = String.Format("{0:0.00} GB", myCI.TotalPhysicalMemory / 1073741824)
            usrAndSystemInfo.OS = myCI.OSFullName

            usrAndSystemInfo.OSBit = IIf(Environment.Is64BitOperatingSystem, "64-bit", "32-bit")
            Dim myprocessor As ManagementObject
            Using searcher As New ManagementObjectSearcher("select * from Win32_Processor")
                Using processors As ManagementObjectCollection = searcher.Get()
                    ' Only the first processor reported is used; if none is reported, First throws
                    ' and Processor stays unset.
                    myprocessor = processors.Cast(Of ManagementObject)().First()
                    usrAndSystemInfo.Processor = DirectCast(myprocessor("Name"), String)
                End Using
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try

        Return usrAndSystemInfo
    End Function


    ''' <summary>
    ''' True for major version 6 with minor 2 or higher, or for any major version of 10 or more; an
    ''' exception is logged and the function returns its default False.
    ''' </summary>
    Public Shared Function IsLatestOS() As Boolean
        Try
            Dim isNewOSVersion As Boolean = False
            ' Assume not.
            Dim osi As OperatingSystem = Environment.OSVersion
            Select Case osi.Version.Major
                Case 6
                    If osi.Version.Minor >= 2 Then
                        isNewOSVersion = True
                    End If
                Case Is >= 10
                    isNewOSVersion = True
            End Select

            Return isNewOSVersion
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Private Shared Function GetRamMemory() As String
        Dim res As String
        Try
            Dim scope As New ManagementScope()
            Dim query As New ObjectQuery("SELECT * FROM Win32_PhysicalMemory")
            Dim info As New ManagementObjectSearcher(scope, query)
            Dim infoCollection As ManagementObjectCollection = info.Get()

            ' Each memory module overwrites res, so the result is the last module's capacity in
            ' GB, or Nothing when there are no modules.
            For Each data As ManagementObject In infoCollection
                res = (data.Properties("Capacity").Value / 1073741824) & " GB"
            Next

        Catch ex As Exception
            LogData(ex)
        End Try
        Return res
    End Function
End Class

Public Class UserAndSystemInfoDetail

    Public UserDomainname As String
    Public Username As String
    Public HostIP As String
    Public OS As String
    Public RAM As String
    Public Processor As String
    Public SystemDrive As String
    Public NoOfRunningProcess As String
    Public Version As String
    Public OSBit As String

End Class
