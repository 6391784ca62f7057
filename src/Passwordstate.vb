' What the service's steps share. GlobalSettings carries the API URL, site ID, install folder and
' OkayToProccess flag between the timers; Common writes the log files under the install folder,
' reads the installed .NET Framework version from the registry and logs failed calls.
Imports System.Configuration
Imports System.IO
Imports Microsoft.Win32

Namespace Passwordstate

    Public Class GlobalSettings
        Public Shared PasswordstateURL As String = ""
        ' Sent in both API calls; read from the SiteID key of PasswordstateGatewayMaintenance.exe.config.
        Public Shared SiteID As String = ConfigurationManager.AppSettings("SiteID")
        Public Shared GatewayFolder As String = ""
        ' Starts True; the .NET check and each API check set it afterwards.
        Public Shared OkayToProccess As Boolean = True
    End Class

    Public Class Common

        Private Shared ReadOnly logLock As New Object

        ''' <summary>
        ''' Appends a timestamped line to GatewayFolder\logs\{category}_{yyyyMMdd}.log, creating the
        ''' folder when it is missing. A failure to write is dropped, so logging never stops the
        ''' service.
        ''' </summary>
        Shared Sub AddLogging(ByVal category As String, ByVal message As String)
            Try
                Dim logFolder As String = GlobalSettings.GatewayFolder + "\logs\"
                SyncLock logLock
                    Directory.CreateDirectory(logFolder)
                    File.AppendAllText(logFolder + category + "_" + Now().ToString("yyyyMMdd") + ".log", Now().ToString("yyyy-MM-dd HH:mm:ss") & " - " & message & Environment.NewLine)
                End SyncLock
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Maps the Release value under HKLM\SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full to
        ''' the .NET Framework version it stands for. A missing key or value means no 4.5 or later.
        ''' </summary>
        Shared Function GetDotNetVersion() As String
            Using ndpKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full")
                If ndpKey Is Nothing OrElse ndpKey.GetValue("Release") Is Nothing Then Return "No 4.5 or later version detected"

                Select Case CInt(ndpKey.GetValue("Release"))
                    Case Is >= 533320 : Return "4.8.1"
                    Case Is >= 528040 : Return "4.8"
                    Case Is >= 461808 : Return "4.7.2"
                    Case Is >= 461308 : Return "4.7.1"
                    Case Is >= 460798 : Return "4.7"
                    Case Is >= 394802 : Return "4.6.2"
                    Case Is >= 394254 : Return "4.6.1"
                    Case Is >= 393295 : Return "4.6"
                    Case Is >= 379893 : Return "4.5.2"
                    Case Is >= 378675 : Return "4.5.1"
                    Case Is >= 378389 : Return "4.5"
                    Case Else : Return "No 4.5 or later version detected"
                End Select
            End Using
        End Function

        Shared Sub LogHTTPException(ByVal callName As String, ByVal ex As Exception, ByVal includeStackTrace As Boolean)
            AddLogging("General", "An error has occurred executing the call '" & callName & "' - " & ex.Message & If(includeStackTrace, "&stacktrace=" & ex.StackTrace, ""))
        End Sub

    End Class

End Namespace
