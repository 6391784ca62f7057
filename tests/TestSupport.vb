' Helpers for the tests: the install folder the service finds under the console runner, the URL
' and registry settings it reads, a service whose timers the test drives, and the API stand-in.
Imports System.Configuration
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports Microsoft.Win32
Imports PasswordstateGatewayMaintenance.Passwordstate

Module TestSupport

    ' The folder of xunit.console.exe, which InitialiseService takes as GatewayFolder.
    Public ReadOnly Folder As String = Path.GetDirectoryName(Assembly.GetEntryAssembly().Location)

    ' Sets the URL key of the runner's .config (Nothing removes it), as a user edits the .exe.config.
    Sub SetUrl(ByVal value As String)
        Dim config As Configuration = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
        config.AppSettings.Settings.Remove("URL")
        If value IsNot Nothing Then config.AppSettings.Settings.Add("URL", value)
        config.Save()
        ConfigurationManager.RefreshSection("appSettings")
        ' Mono's RefreshSection keeps its cached copy of the file; dropping it makes the next read reopen it.
        Dim system As Object = GetType(ConfigurationManager).GetField("configSystem", BindingFlags.Static Or BindingFlags.NonPublic).GetValue(Nothing)
        Dim cached As FieldInfo = system.GetType().GetField("cfg", BindingFlags.Instance Or BindingFlags.NonPublic)
        If cached IsNot Nothing Then cached.SetValue(system, Nothing)
    End Sub

    ' Writes the Release value of a .NET 4.8 install to Mono's file registry, or removes the key.
    Sub SetDotNetInstalled(ByVal installed As Boolean)
        Const ndp As String = "SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full"
        If installed Then
            Registry.LocalMachine.CreateSubKey(ndp).SetValue("Release", 528040)
        Else
            Registry.LocalMachine.DeleteSubKeyTree(ndp, False)
        End If
    End Sub

    ' A service as Main builds it, with its Initialise_Timer stopped so the test runs each step.
    Function NewService() As GatewayMaintenance
        NewService = New GatewayMaintenance()
        NewService.Initialise_Timer.Stop()
        GlobalSettings.GatewayFolder = Folder
        GlobalSettings.OkayToProccess = True
        SetDotNetInstalled(True)
    End Function

    Sub StopTimers(ByVal service As GatewayMaintenance)
        service.Initialise_Timer.Stop()
        service.Process_Timer.Stop()
        service.PollRetryTimer.Stop()
    End Sub

    Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    Function WaitFor(ByVal condition As Func(Of Boolean)) As Boolean
        Dim deadline As DateTime = Now().AddSeconds(15)
        Do Until condition() OrElse Now() > deadline
            Threading.Thread.Sleep(50)
        Loop
        Return condition()
    End Function

    ' Today's General log under GatewayFolder\logs\.
    Function GeneralLog() As String
        Dim logFile As String = Path.Combine(GlobalSettings.GatewayFolder, "logs", "General_" & Now().ToString("yyyyMMdd") & ".log")
        Return If(File.Exists(logFile), File.ReadAllText(logFile), "")
    End Function

End Module

' Runs stubs/api.py on 127.0.0.1 with a data file of the sites it knows and their recordings.
Class ApiStub
    Implements IDisposable

    Public ReadOnly Url As String
    Private ReadOnly server As Process

    Sub New(ByVal sitesJson As String, Optional ByVal port As Integer = 0)
        If port = 0 Then port = FreePort()
        Url = "http://127.0.0.1:" & port & "/"
        Dim dataFile As String = Path.Combine(Folder, "sites.json")
        File.WriteAllText(dataFile, sitesJson)
        Dim script As String = Path.GetFullPath(Path.Combine(Folder, "..", "..", "..", "..", "stubs", "api.py"))
        server = Process.Start(New ProcessStartInfo("python3", """" & script & """ " & port & " """ & dataFile & """") With {.UseShellExecute = False})
        WaitFor(Function()
                    Try
                        Using client As New TcpClient("127.0.0.1", port)
                            Return True
                        End Using
                    Catch ex As SocketException
                        Return False
                    End Try
                End Function)
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
        server.WaitForExit()
    End Sub

End Class
