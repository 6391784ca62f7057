' Runs the maintenance work as a Windows service driven by three timers. OnStart enables
' Initialise_Timer, and its first tick stops it and runs InitialiseService once. That step sets
' TLS and certificate checks, finds the install folder, reads the API URL from config and pings
' the API. A reachable API starts Process_Timer; otherwise PollRetryTimer pings again on each tick
' and starts Process_Timer once the API answers. Each Process_Timer tick deletes the recordings
' the API lists, under the folder named in gateway.conf, and at set hours also prunes old log
' files. GlobalSettings carries the URL, site ID, folder and OkayToProccess flag between these
' steps.
Imports System.Configuration
Imports System.Data
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Security
Imports System.Reflection
Imports System.ServiceProcess
Imports Newtonsoft.Json
Imports PasswordstateGatewayMaintenance.Passwordstate

Public Class GatewayMaintenance

    ''' <summary>
    ''' Only starts the initialisation timer, so OnStart returns without waiting on any network
    ''' call.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        Try
            Initialise_Timer.Enabled = True
            Initialise_Timer.Start()
        Catch ex As Exception
            EventLog.WriteEntry("An error has occurred executing the call 'OnStart' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try
    End Sub

    Protected Overrides Sub OnStop()
    End Sub

    Private Sub Initialise_Timer_Elapsed(ByVal sender As Object, ByVal e As EventArgs) Handles Initialise_Timer.Elapsed
        Try
            InitialiseService()
        Catch ex As Exception
            EventLog.WriteEntry("An error has occurred executing the call 'Initialise_Timer_Elapsed' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try
    End Sub

    Sub InitialiseService()
        ' Stopping the timer first makes initialisation run once; every later step, retries
        ' included, comes from the other two timers.
        Initialise_Timer.Stop()

        Try
            '******************************************************************
            ' When running under Windows 10, apparently TLS 1.2 is not default
            ' From the docs: https://msdn.microsoft.com/en-us/library/system.net.securityprotocoltype(v=vs.110).aspx
            '******************************************************************
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            ' The callback accepts a server certificate only when no policy errors were reported,
            ' so HttpClient calls in this process keep the default chain and name checks.
            ServicePointManager.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(Function(sender As Object, certificate As System.Security.Cryptography.X509Certificates.X509Certificate, chain As System.Security.Cryptography.X509Certificates.X509Chain, policyErrors As System.Net.Security.SslPolicyErrors) policyErrors = System.Net.Security.SslPolicyErrors.None)

            ' The install folder is the one that holds the entry assembly, e.g.
            ' C:\Gateway\PasswordstateGatewayMaintenance.exe gives C:\Gateway; the logs
            ' folder and gateway.conf are found relative to it.
            GlobalSettings.GatewayFolder = Path.GetDirectoryName(Assembly.GetEntryAssembly().Location)

            Common.AddLogging("General", "Passwordstate Gateway Maintenance Service Started")

            ' Without a URL nothing else can run, and returning here leaves all three timers
            ' stopped until the service is restarted.
            If Not GetAppSettings() Then
                EventLog.WriteEntry("An error has occurred executing the call 'GetAppSettings' - it appears either the URL key could not be found in the PasswordstateGatewayMaintenance.exe.config file.", EventLogEntryType.Error)
                Return
            End If
            ' Compares against the exact text Common.GetDotNetVersion returns when no suitable
            ' framework is found; any other text lets processing continue.
            If Common.GetDotNetVersion() = "No 4.5 or later version detected" Then
                Common.AddLogging("General", ".NET 4.5 or Greater not Detected. Please install and restart the Passwordstate Gateway Maintenance Windows Service.")
                GlobalSettings.OkayToProccess = False
            End If

            If GlobalSettings.OkayToProccess Then
                Common.AddLogging("General", "Started checking if communication with Passwordstate API is possible.")

                '******************************************************************************
                ' Need to check if the API is up before going any further
                '******************************************************************************
                If APIAlive() Then
                    Process_Timer.Enabled = True
                    Process_Timer.Start()
                    Common.AddLogging("General", "Finished successful check of communication with Passwordstate API.")
                    GlobalSettings.OkayToProccess = True
                Else
                    Common.AddLogging("General", "It appears the Passwordstate API is not currently contactable. Starting retry timer.")
                    PollRetryTimer.Enabled = True
                    PollRetryTimer.Start()
                End If
            End If

        Catch ex As Exception
            EventLog.WriteEntry("An error has occurred executing the call 'InitialiseService' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Shared so that both start-up and the retry timer can call it. It blocks on .Result for up to
    ''' the 30-second timeout and sets OkayToProccess to match the result: True only on HTTP 200,
    ''' False on any other status or on an exception.
    ''' </summary>
    Shared Function APIAlive() As Boolean
        APIAlive = False
        Dim client As HttpClient = New HttpClient With {
            .Timeout = TimeSpan.FromSeconds(30)
        }
        Dim response As HttpResponseMessage = Nothing
        Try
            Dim strCall As String = (GlobalSettings.PasswordstateURL & "/gatewaymaintenance/apialive/" & GlobalSettings.SiteID)

            response = client.GetAsync(strCall).Result

            If response.StatusCode = HttpStatusCode.OK Then
                APIAlive = True
                GlobalSettings.OkayToProccess = True
            Else
                Common.AddLogging("General", "Error executing call APIAlive(). Error = " & response.StatusCode.ToString & " - " & response.ReasonPhrase.ToString)
                GlobalSettings.OkayToProccess = False
            End If

        Catch ex As Exception
            GlobalSettings.OkayToProccess = False
            Common.AddLogging("General", "Error exception executing call APIAlive(). Error = " & ex.Message & " - " & If(ex.InnerException Is Nothing, "", ex.InnerException.ToString))
        Finally
            If response IsNot Nothing Then response.Dispose()
            client.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns False when the URL key is missing or empty; otherwise it stores a normalised base
    ''' URL. A missing key makes AppSettings return Nothing, so ToString throws, and the catch
    ''' recognises that case by its message text.
    ''' </summary>
    Function GetAppSettings() As Boolean
        GetAppSettings = True

        Try
            Dim strPasswordstateURL As String = ConfigurationManager.AppSettings("URL").ToString()

            If strPasswordstateURL = "" Then
                GetAppSettings = False
                Common.AddLogging("General", "URL value was not found in PasswordstateGatewayMaintenance.exe.config file.")
                EventLog.WriteEntry("URL value was not found in PasswordstateGatewayMaintenance.exe.config file.", EventLogEntryType.Error)
            Else
                ' URLs on the hosted API domain are used as given, minus trailing slashes; all
                ' others get /api added, so a value ending '/passwordstate/' becomes
                ' '.../passwordstate/api'.
                If strPasswordstateURL.ToLower.Contains("api.hostedvault.example") Then
                    strPasswordstateURL = strPasswordstateURL.TrimEnd("/"c)
                Else
                    strPasswordstateURL = strPasswordstateURL.TrimEnd("/"c) + "/api"
                End If

                GlobalSettings.PasswordstateURL = strPasswordstateURL
            End If

        Catch ex As Exception
            GetAppSettings = False
            If ex.Message.Contains("Object reference not set to an instance of an object") Then
                Common.AddLogging("General", "An error has occurred executing the call 'GetAppSettings' - it appears either the URL key could not be found in the PasswordstateGatewayMaintenance.exe.config file.")
                EventLog.WriteEntry("An error has occurred executing the call 'GetAppSettings' - it appearsthe URL key could not be found in the PasswordstateGatewayMaintenance.exe.config file.", EventLogEntryType.Error)
            Else
                Common.AddLogging("General", "An error has occurred executing the call 'GetAppSettings' - " & ex.Message & "&stacktrace=" & ex.StackTrace)
                EventLog.WriteEntry("An error has occurred executing the call 'GetAppSettings' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Fires every five minutes. Recordings are checked on every tick, but log pruning runs only
    ''' when the tick's hour is 00, 06, 12 or 18 and its minute is below 5, so one tick in each
    ''' such hour qualifies whatever minute the service started at. For example, 12:03:40
    ''' qualifies and 12:05 does not.
    ''' </summary>
    Private Sub Process_Timer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles Process_Timer.Elapsed
        Try
            ' Capturing the time once keeps the hour and minute tests tied to the tick, even if
            ' deleting recordings takes a while.
            Dim dateForProcessing As DateTime = Now()

            DeleteSessionRecordingFiles()

            '*******************************************************************
            ' OK now do a few checks of dates/times to see if the processes in this if statement
            ' are to be executed or not
            '*******************************************************************
            If Not ((DatePart("h", dateForProcessing) = 0 Or DatePart("h", dateForProcessing) = 6 Or DatePart("h", dateForProcessing) = 12 Or DatePart("h", dateForProcessing) = 18) And
                    DatePart("n", dateForProcessing) < 5) Then
            Else
                ' Reached only through the Else of the negated test, that is when both the hour
                ' and the minute conditions hold.
                DeleteOldLogFiles()
            End If

        Catch ex As Exception
            Common.AddLogging("General", "An error has occurred executing the call 'Process_Timer_Elapsed' - " & ex.Message & "&stacktrace=" & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes files directly inside GatewayFolder\logs whose last write is more than 14 days
    ''' before now; subfolders are not visited. An exception, such as a locked file, ends the loop
    ''' and leaves the remaining files for the next qualifying run.
    ''' </summary>
    Sub DeleteOldLogFiles()
        Try
            For Each fi In Directory.GetFiles(GlobalSettings.GatewayFolder + "\logs\")
                Dim f As New IO.FileInfo(fi)
                If f.LastWriteTime < DateTime.Now().AddDays(-14) Then f.Delete()
            Next
        Catch ex As Exception
            Common.LogHTTPException("DeleteOldLogFiles", ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Asks the API for this site's recordings marked for deletion, expecting a JSON array of rows
    ''' with a FileName column, and deletes each matching file under the recording folder. A non-200
    ''' status is logged and nothing is deleted.
    ''' </summary>
    Sub DeleteSessionRecordingFiles()
        Dim client As HttpClient = New HttpClient()
        Dim response As HttpResponseMessage = Nothing
        Try
            Dim strCall As String = (GlobalSettings.PasswordstateURL & "/gatewaymaintenance/recordedsessions/" & GlobalSettings.SiteID)
            response = client.GetAsync(strCall).Result

            If response.StatusCode = HttpStatusCode.OK Then
                Dim jsonResponse As String = response.Content.ReadAsStringAsync().Result
                Dim dt As DataTable = JsonConvert.DeserializeObject(Of DataTable)(jsonResponse)
                Dim recordingFolder As String = ""
                Dim recordingFileNameWithPath As String
                Dim recordingFileNameToDelete As String = ""

                ' Reads recdir from gateway.conf; an empty result skips all deletions without
                ' logging.
                recordingFolder = QueryGatewayRecordingFolder()

                If recordingFolder <> "" Then

                    If dt.Rows.Count > 0 Then
                        Common.AddLogging("General", dt.Rows.Count.ToString + " session recordings found which are marked for deletion. Processing...")

                        For Each sessionRec As DataRow In dt.Rows
                            recordingFileNameToDelete = sessionRec.Item("FileName").ToString

                            ' A drive-qualified recdir is used as it is; anything else is taken
                            ' relative to GatewayFolder\gateway\.
                            If recordingFolder.Contains(":\") Then
                                recordingFileNameWithPath = recordingFolder
                            Else
                                recordingFileNameWithPath = (GlobalSettings.GatewayFolder & "\gateway\") + recordingFolder
                            End If
                            ' Folder and file name are joined with no separator added, and forward
                            ' slashes become backslashes. recdir 'recordings\' with FileName
                            ' 'site1/a.rec' gives GatewayFolder\gateway\recordings\site1\a.rec.
                            Dim FileToDelete As String = (recordingFileNameWithPath + recordingFileNameToDelete.Replace("/", "\"))

                            ' Deletes only when the resolved path stays under the recording folder
                            ' and the file exists; missing files are skipped without logging.
                            If IsPathInsideFolder(FileToDelete, recordingFileNameWithPath) AndAlso File.Exists(FileToDelete) Then
                                File.Delete(FileToDelete)
                            End If

                        Next

                        Common.AddLogging("General", "Finished deleting session recordings marked for deletion.")
                    Else
                        Common.AddLogging("General", "No session recordings where found which were marked for deletion.")
                    End If
                End If

                dt.Dispose()

            Else
                Common.AddLogging("General", "API Call error for DeleteSessionRecordingFiles = " & response.StatusCode.ToString() & ", " & response.ReasonPhrase.ToString())
            End If


        Catch ex As Exception
            Common.LogHTTPException("DeleteSessionRecordingFiles", ex, False)
        Finally
            If response IsNot Nothing Then response.Dispose()
            client.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Resolves both paths with GetFullPath, which collapses '..' segments, then compares prefixes
    ''' ignoring case. The added trailing separator stops sibling folders from matching:
    ''' C:\rec2\x.rec is not inside C:\rec, because C:\rec\ is not its prefix. Any path error
    ''' returns False, so the file is left in place.
    ''' </summary>
    Private Shared Function IsPathInsideFolder(ByVal filePath As String, ByVal folderPath As String) As Boolean
        Try
            Dim folderFull As String = Path.GetFullPath(folderPath).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim fileFull As String = Path.GetFullPath(filePath)
            Return fileFull.StartsWith(folderFull, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the value of the last line containing 'recdir =' with that exact spacing, or empty
    ''' if there is none. Lines are lowercased before matching and doubled backslashes are
    ''' collapsed, so 'RecDir = C:\\Rec\\' gives 'c:\rec\'. A missing file makes StreamReader throw
    ''' to the caller's catch.
    ''' </summary>
    Function QueryGatewayRecordingFolder() As String
        QueryGatewayRecordingFolder = ""
        Dim confFile As String = (GlobalSettings.GatewayFolder + "\gateway\gateway.conf")
        Dim objReader As New StreamReader(confFile)

        Do While objReader.Peek() >= 0
            Dim line As String = objReader.ReadLine().ToLower
            If line.Contains("recdir =") Then
                QueryGatewayRecordingFolder = line.Replace("\\", "\")

                QueryGatewayRecordingFolder = QueryGatewayRecordingFolder.Replace("recdir =", "").Trim
            End If
        Loop
        objReader.Close()
    End Function

    ''' <summary>
    ''' Walks depth-first and deletes each folder that is empty once its children have been handled,
    ''' so a chain of empty folders goes in one call. Any folder whose full path contains
    ''' '.disposable' or 'temp', in any case, is neither entered nor deleted, and neither is
    ''' anything beneath it.
    ''' </summary>
    Sub DeleteEmptyFolders(ByVal startLocation As String)
        For Each folder In Directory.GetDirectories(startLocation)
            If folder.ToLower.Contains(".disposable") Or folder.ToLower.Contains("temp") Then
                '******************************************************************************************
                ' This will ensure that the .Disposable directories or any folders with Temp in the path
                ' are not accidently deleted if they are empty.
                ' They will be deleted when we check the parent folder and it is empty
                '******************************************************************************************
            Else
                DeleteEmptyFolders(folder)
                If Directory.GetFiles(folder).Length = 0 AndAlso Directory.GetDirectories(folder).Length = 0 Then
                    Directory.Delete(folder, False)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each retry also resets OkayToProccess through APIAlive, so the flag reflects the latest
    ''' check.
    ''' </summary>
    Private Sub PollRetryTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles PollRetryTimer.Elapsed
        '**************************************************
        ' We get to here if the API is not contactable
        ' So let's just try it again every 5 minutes
        ' Hopefully an update will be deployed and the API will be live soon! :)
        '**************************************************
        If APIAlive() Then
            Common.AddLogging("General", "It appears the Passwordstate API is now contactable. Starting other timers and normal processing.")
            Process_Timer.Enabled = True
            Process_Timer.Start()
        Else
            Common.AddLogging("General", "It appears the Passwordstate API is still not contactable. Will try again in 5 minutes.")
        End If
    End Sub


End Class
