''' <summary>
''' Tests for Service1, which reads a schedule from ES_Shutdown_Scheduler\time.ezi and makes a power
''' request when the current minute matches. SetUp points ESSS_POWER_LOG at power.log in a fresh
''' temp directory, and Requests reads that file to see which requests were made. StartService
''' redirects the service's path field, runs OnStart, and then disposes the service's own timer.
''' Each test therefore calls OnTimedEvent itself, after Schedule has written time.ezi. Failures are
''' checked in onerror\error.txt.
''' </summary>
<TestFixture>
Public Class Service1Tests
    Private dir As String
    Private folder As String
    Private powerLog As String

    <SetUp>
    Public Sub SetUp()
        dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        folder = Path.Combine(dir, "ES_Shutdown_Scheduler")
        powerLog = Path.Combine(dir, "power.log")
        Directory.CreateDirectory(dir)
        ' This is a process-wide variable, set before any service starts in the test.
        Environment.SetEnvironmentVariable("ESSS_POWER_LOG", powerLog)
        ' Do not run the scheduled check while the clock turns to the next minute.
        If Date.Now.Second >= 58 Then Threading.Thread.Sleep(3000)
    End Sub

    <TearDown>
    Public Sub TearDown()
        Directory.Delete(dir, True)
    End Sub

    ' Starts the service as the service host does, with ProgramData at dir; the test calls the timed check itself.
    Private Function StartService() As Service1
        Dim service As New Service1()
        ' Set before OnStart, so the folder and its files are made under dir.
        GetType(Service1).GetField("path", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(service, dir)
        ' OnStart receives an empty argument array.
        CallMember(service, "OnStart", New Object() {New String() {}})
        ' Disposing oTimer stops background ticks from racing the test's own OnTimedEvent calls.
        CType(GetType(Service1).GetField("oTimer", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(service), Threading.Timer).Dispose()
        Return service
    End Function

    Private Sub CallMember(ByVal service As Service1, ByVal name As String, ByVal args As Object())
        GetType(Service1).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(service, args)
    End Sub

    Private Sub Schedule(ByVal minutes As Integer, ByVal kind As String, ByVal mode As String)
        ' Writes three CRLF-ended lines: minute of day, kind letter and mode. At 14:05 a one-shot
        ' shutdown is "845", "s", "1".
        File.WriteAllText(Path.Combine(folder, "time.ezi"), minutes & vbCrLf & kind & vbCrLf & mode & vbCrLf)
    End Sub

    Private Function Now() As Integer
        ' Gives the minute of the day, from 0 to 1439. For example, 14:05 gives 14*60+5 = 845.
        Return Date.Now.Hour * 60 + Date.Now.Minute
    End Function

    Private Function Requests() As String
        ' Returns an empty string when no request was ever written.
        Return If(File.Exists(powerLog), File.ReadAllText(powerLog), "")
    End Function

    Private Sub WriteLicence(ByVal licence As String)
        Directory.CreateDirectory(Path.Combine(folder, "config"))
        File.WriteAllText(Path.Combine(folder, "config", "licence.ezi"), licence)
        ' user.ezi holds a name line and then an email line.
        File.WriteAllText(Path.Combine(folder, "config", "user.ezi"), "name" & vbCrLf & "me@mail")
    End Sub

    <Test>
    Public Sub StartCreatesTheFolderAndAnEmptyLog()
        StartService()
        ' OnStart creates the folder and leaves log.txt present but empty.
        Assert.That(File.ReadAllText(Path.Combine(folder, "log.txt")), [Is].Empty)
    End Sub

    ''' <summary>
    ''' Each kind letter maps to the word logged on success and to the single request line written
    ''' to power.log.
    ''' </summary>
    <TestCase("s", "Shutdown", "ExitWindowsEx 5 0")>
    <TestCase("r", "Restart", "ExitWindowsEx 6 0")>
    <TestCase("h", "Hibernate", "SetSuspendState 1 1 0")>
    Public Sub OneShotScheduleRunsOnceAtItsMinute(ByVal kind As String, ByVal word As String, ByVal request As String)
        Dim service = StartService()
        ' Mode "1" is a one-shot schedule, so the file is deleted once it has run.
        Schedule(Now(), kind, "1")
        CallMember(service, "OnTimedEvent", New Object() {Nothing})
        Assert.That(File.Exists(Path.Combine(folder, "time.ezi")), [Is].False)
        Assert.That(File.ReadAllText(Path.Combine(folder, "log.txt")), Does.StartWith("- " & word & " Successful @ "))
        ' The request ends with LF only, not CRLF.
        Assert.That(Requests(), [Is].EqualTo(request & vbLf))
    End Sub

    <Test>
    Public Sub RepeatingScheduleOfAnUnregisteredUserIsDeletedAndRunsOnce()
        ' This licence does not register the user, so even the repeating mode "p" is deleted after
        ' running.
        WriteLicence("EnotThisMachine")
        Dim service = StartService()
        Schedule(Now(), "s", "p")
        CallMember(service, "OnTimedEvent", New Object() {Nothing})
        Assert.That(File.Exists(Path.Combine(folder, "time.ezi")), [Is].False)
        ' Writing the same schedule again within the minute adds no second request and creates no
        ' onerror folder.
        Schedule(Now(), "s", "p")
        CallMember(service, "OnTimedEvent", New Object() {Nothing})
        Assert.That(Requests(), [Is].EqualTo("ExitWindowsEx 5 0" & vbLf))
        Assert.That(Directory.Exists(Path.Combine(folder, "onerror")), [Is].False)
    End Sub

    <Test>
    Public Sub NothingHappensOutsideTheMinuteOrAfterStop()
        Dim service = StartService()
        ' One minute ahead does not match. At 23:59 it gives 1440, which never matches.
        Schedule(Now() + 1, "s", "1")
        CallMember(service, "OnTimedEvent", New Object() {Nothing})
        Schedule(Now(), "s", "1")
        ' After OnStop, even a matching minute is ignored and time.ezi is left in place.
        CallMember(service, "OnStop", New Object() {})
        CallMember(service, "OnTimedEvent", New Object() {Nothing})
        Assert.That(File.Exists(Path.Combine(folder, "time.ezi")), [Is].True)
        Assert.That(Requests(), [Is].Empty)
    End Sub

    <Test>
    Public Sub UnreadableScheduleIsLoggedAsAnError()
        Dim service = StartService()
        ' Six lines instead of three are logged as an IndexOutOfRangeException tagged "Service
        ' (1)", and no request is made.
        File.WriteAllText(Path.Combine(folder, "time.ezi"), "1" & vbCrLf & "2" & vbCrLf & "3" & vbCrLf & "4" & vbCrLf & "5" & vbCrLf & "6")
        CallMember(service, "OnTimedEvent", New Object() {Nothing})
        Assert.That(File.ReadAllText(Path.Combine(folder, "onerror", "error.txt")), Does.Contain("Service (1) - System.IndexOutOfRangeException"))
        Assert.That(Requests(), [Is].Empty)
    End Sub

    <Test>
    Public Sub FaultAtStartIsLogged()
        ' A one-character licence makes OnStart fail. StartService still returns normally, so
        ' OnStart catches the error and logs it as "Service (start)".
        WriteLicence("E")
        StartService()
        Assert.That(File.ReadAllText(Path.Combine(folder, "onerror", "error.txt")), Does.Contain("Service (start) - System.IndexOutOfRangeException"))
    End Sub
End Class
