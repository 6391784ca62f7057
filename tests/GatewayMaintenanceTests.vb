' Tests of the service's jobs through GatewayMaintenance as Main builds it: start-up, the retry
' timer, the recordings deletion on the process timer, log pruning, empty-folder removal and the
' installer.
Imports System.ServiceProcess
Imports PasswordstateGatewayMaintenance.Passwordstate

''' <summary>
''' Covers how the service starts: reading the URL, checking the API, the .NET check and the retry
''' path when the API is down. Dispose stops the timers after each test, so no tick can run into the
''' next one.
''' </summary>
Public Class StartupTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own service, and NewService
    ''' resets GatewayFolder, OkayToProccess and the registry value.
    ''' </summary>
    Private ReadOnly service As GatewayMaintenance = NewService()

    Sub Dispose() Implements IDisposable.Dispose
        StopTimers(service)
    End Sub

    <Fact>
    Sub InitialiseTimer_ReadsUrlChecksApiAndStartsProcessing()
        ' The stub knows site1 with no recordings, so the API check succeeds and nothing is
        ' deleted.
        Using api As New ApiStub("{""site1"": []}")
            SetUrl(api.Url)
            ' NewService stops this timer, so the test sets a short interval and starts it to run
            ' start-up as a tick would.
            service.Initialise_Timer.Interval = 100
            service.Initialise_Timer.Start()

            Assert.True(WaitFor(Function() service.Process_Timer.Enabled))
            Assert.False(service.PollRetryTimer.Enabled)
            Assert.Equal(api.Url & "api", GlobalSettings.PasswordstateURL)
            Assert.Contains("Passwordstate Gateway Maintenance Service Started", GeneralLog())
            Assert.Contains("Finished successful check of communication with Passwordstate API.", GeneralLog())
        End Using
    End Sub

    <Fact>
    Sub GetAppSettings_KeepsHostedApiUrlAsGiven()
        SetUrl("https://API.hostedvault.example/api//")

        ' The expected URL has its trailing slashes removed but keeps its case, and no second
        ' "api" is added because it already ends in /api.
        Assert.True(service.GetAppSettings())
        Assert.Equal("https://API.hostedvault.example/api", GlobalSettings.PasswordstateURL)
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData(Nothing)>
    Sub InitialiseService_WithoutUrl_ReportsToEventLogAndStartsNoTimer(ByVal url As String)
        SetUrl(url)
        ' Counted before the call because the log may not exist yet, so the later count check
        ' proves a new entry was written.
        Dim entries As Integer = If(EventLog.Exists(service.EventLog.Log), service.EventLog.Entries.Count, 0)

        service.InitialiseService()

        Assert.False(service.Process_Timer.Enabled Or service.PollRetryTimer.Enabled)
        ' The newest event-log entry is the one the missing URL produced.
        Assert.Contains("URL", service.EventLog.Entries(service.EventLog.Entries.Count - 1).Message)
        Assert.True(service.EventLog.Entries.Count > entries)
    End Sub

    <Fact>
    Sub InitialiseService_WithoutDotNet45_StopsBeforeApiCheck()
        Using api As New ApiStub("{""site1"": []}")
            SetUrl(api.Url)
            SetDotNetInstalled(False)

            ' Confirms the registry key really went away before InitialiseService reads it.
            Assert.Equal("No 4.5 or later version detected", Common.GetDotNetVersion())
            service.InitialiseService()

            Assert.False(GlobalSettings.OkayToProccess)
            Assert.False(service.Process_Timer.Enabled Or service.PollRetryTimer.Enabled)
            Assert.Contains(".NET 4.5 or Greater not Detected", GeneralLog())
        End Using
    End Sub

    <Fact>
    Sub ApiDown_StartsRetryTimer_WhichStartsProcessingOnceApiAnswers()
        ' Nothing listens on this port yet, so the API check fails and the retry timer must take
        ' over.
        Dim port As Integer = FreePort()
        SetUrl("http://127.0.0.1:" & port)

        service.InitialiseService()

        Assert.True(service.PollRetryTimer.Enabled)
        Assert.False(service.Process_Timer.Enabled)
        ' The stub starts on the same port that failed earlier, so the next retry tick reaches it.
        Using api As New ApiStub("{""site1"": []}", port)
            ' The retry timer is already running, and a short interval makes the next tick come
            ' quickly.
            service.PollRetryTimer.Interval = 100
            Assert.True(WaitFor(Function() service.Process_Timer.Enabled))
            Assert.Contains("now contactable", GeneralLog())
        End Using
    End Sub

End Class

''' <summary>
''' Sets up a gateway folder whose gateway.conf points recdir at recordings, with one recording
''' inside it and one outside it.
''' </summary>
Public Class RecordingTests
    Implements IDisposable

    Private ReadOnly service As GatewayMaintenance = NewService()
    Private ReadOnly recordings As String = Path.Combine(Folder, "gateway", "recordings")

    Sub New()
        ' Clears the gateway folder left by earlier runs, so the only files present are the ones
        ' created here.
        If Directory.Exists(Path.Combine(Folder, "gateway")) Then Directory.Delete(Path.Combine(Folder, "gateway"), True)
        Directory.CreateDirectory(Path.Combine(recordings, "site1"))
        ' The last recdir line counts, lowercased and with doubled backslashes collapsed.
        File.WriteAllLines(Path.Combine(Folder, "gateway", "gateway.conf"), {"recdir = elsewhere\", "RecDir = Recordings\\"})
        File.WriteAllText(Path.Combine(recordings, "site1", "a.rec"), "")
        ' x.rec sits next to gateway.conf, outside recordings, and the API lists it as ../x.rec.
        File.WriteAllText(Path.Combine(Folder, "gateway", "x.rec"), "")
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        StopTimers(service)
    End Sub

    <Fact>
    Sub ProcessTimer_DeletesListedRecordingsUnderRecdirOnly()
        Dim oldLog As String = Path.Combine(Folder, "logs", "tick.log")
        Directory.CreateDirectory(Path.GetDirectoryName(oldLog))
        File.WriteAllText(oldLog, "")
        ' Fifteen days is past the fourteen-day limit that DeleteOldLogFiles enforces.
        File.SetLastWriteTime(oldLog, Now().AddDays(-15))
        ' The missing file comes first: were it not skipped, the loop would end before a.rec.
        Using api As New ApiStub("{""site1"": [""site2/missing.rec"", ""../x.rec"", ""site1/a.rec""]}")
            SetUrl(api.Url)
            service.InitialiseService()
            service.Process_Timer.Interval = 100

            Assert.True(WaitFor(Function() Not File.Exists(Path.Combine(recordings, "site1", "a.rec"))))
            ' The ../x.rec entry would leave the recordings folder, so the test expects it to be
            ' left alone.
            Assert.True(File.Exists(Path.Combine(Folder, "gateway", "x.rec")))
            ' The count covers every listed entry, including the missing file and the one outside
            ' recdir.
            Assert.Contains("3 session recordings found", GeneralLog())
            ' Ticks in the first five minutes of 00, 06, 12 and 18 o'clock also prune old logs; the
            ' README's test command starts the clock at 06:02, whatever minute the timer started.
            Assert.Equal({0, 6, 12, 18}.Contains(Now().Hour) AndAlso Now().Minute < 5, WaitFor(Function() Not File.Exists(oldLog)))
        End Using
    End Sub

    <Fact>
    Sub DeleteSessionRecordingFiles_OnErrorStatus_DeletesNothing()
        Using api As New ApiStub("{}")
            ' Set directly, without GetAppSettings, because only the API call is under test.
            GlobalSettings.PasswordstateURL = api.Url & "api"

            service.DeleteSessionRecordingFiles()

            Assert.True(File.Exists(Path.Combine(recordings, "site1", "a.rec")))
            ' The stub does not know site1 and answers NotFound, which is logged by name and leads
            ' to no deletion.
            Assert.Contains("API Call error for DeleteSessionRecordingFiles = NotFound", GeneralLog())
        End Using
    End Sub

End Class

''' <summary>
''' These tests call the service's methods directly, so the constructor stops all three timers at
''' once.
''' </summary>
Public Class FolderTests

    Private ReadOnly service As GatewayMaintenance = NewService()

    Sub New()
        StopTimers(service)
    End Sub

    <Fact>
    Sub DeleteOldLogFiles_DeletesOnlyFilesOlderThan14Days()
        Dim logs As String = Path.Combine(Folder, "logs")
        Directory.CreateDirectory(logs)
        File.WriteAllText(Path.Combine(logs, "old.log"), "")
        File.WriteAllText(Path.Combine(logs, "recent.log"), "")
        ' Fifteen and thirteen days sit on either side of the fourteen-day limit.
        File.SetLastWriteTime(Path.Combine(logs, "old.log"), Now().AddDays(-15))
        File.SetLastWriteTime(Path.Combine(logs, "recent.log"), Now().AddDays(-13))

        service.DeleteOldLogFiles()

        Assert.False(File.Exists(Path.Combine(logs, "old.log")))
        Assert.True(File.Exists(Path.Combine(logs, "recent.log")))
    End Sub

    <Fact>
    Sub DeleteEmptyFolders_RemovesEmptyChainsOnly()
        Dim root As String = Path.Combine(Folder, "folders")
        If Directory.Exists(root) Then Directory.Delete(root, True)
        Directory.CreateDirectory(Path.Combine(root, "empty", "chain"))
        Directory.CreateDirectory(Path.Combine(root, "withfile"))
        File.WriteAllText(Path.Combine(root, "withfile", "f.rec"), "")
        Directory.CreateDirectory(Path.Combine(root, "parent", "MyTemp"))
        Directory.CreateDirectory(Path.Combine(root, "x.Disposable"))

        service.DeleteEmptyFolders(root)

        ' The empty/chain pair goes entirely. Folders named MyTemp or ending in .Disposable are
        ' expected to stay even when empty, and parent stays because it still holds MyTemp.
        Assert.Equal({"parent", "withfile", "x.Disposable"}, Directory.GetDirectories(root).Select(Function(d) Path.GetFileName(d)).OrderBy(Function(d) d))
        Assert.True(Directory.Exists(Path.Combine(root, "parent", "MyTemp")))
    End Sub

    <Fact>
    Sub ProjectInstaller_InstallsTheServiceByItsName()
        Dim installers = New ProjectInstaller().Installers

        ' Order matters here: the account installer comes first, and then the service installer,
        ' which must use the service's own name.
        Assert.IsType(Of ServiceProcessInstaller)(installers(0))
        Assert.Equal(service.ServiceName, Assert.IsType(Of ServiceInstaller)(installers(1)).ServiceName)
    End Sub

    <Fact>
    Sub AddLogging_CreatesLogsFolderAndFile()
        GlobalSettings.GatewayFolder = Path.Combine(Folder, "fresh")
        ' Deleted first so that AddLogging has to create both the folder and the logs subfolder
        ' itself.
        If Directory.Exists(GlobalSettings.GatewayFolder) Then Directory.Delete(GlobalSettings.GatewayFolder, True)

        Common.AddLogging("General", "written")

        Assert.EndsWith(" - written" & Environment.NewLine, GeneralLog())
    End Sub

    <Fact>
    Sub GetDotNetVersion_MapsReleaseValue()
        ' NewService writes Release 528040, which meets the 4.8 threshold of 528040 but is below
        ' 533320, so the result is 4.8.
        Assert.Equal("4.8", Common.GetDotNetVersion())
    End Sub

End Class
