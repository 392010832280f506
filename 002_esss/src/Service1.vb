' Runs as a Windows service that checks a schedule file in the ProgramData folder every 20
' seconds. When the current minute matches, it forces a shutdown, restart or hibernate through
' Win32 calls. OnStart starts the timer, sets the registered flag from licence.ezi and user.ezi,
' and makes sure the ES_Shutdown_Scheduler folder and its log.txt exist. OnTimedEvent then reads
' time.ezi, appends a line to log.txt, and calls AdjustToken so the process holds the shutdown
' privilege before the power call. The registered and done fields carry state from OnStart into
' each tick, and OnStop only clears isRunning, which every tick checks first.
Imports System.IO

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Public Class Service1
    Inherits System.ServiceProcess.ServiceBase
    Private components As System.ComponentModel.IContainer
    Private path As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) 'This is how we query for the path to the ProgramData. It allows the program to work for any user on different computers
    ''' <summary>
    ''' Minutes since midnight, worked out again on each tick and compared with the first line of
    ''' time.ezi.
    ''' </summary>
    Private ctime As Integer
    ''' <summary>
    ''' Cleared by OnStop. The timer keeps firing, but each tick skips all work while this is False.
    ''' </summary>
    Private isRunning As Boolean = True
    Private oTimer As System.Threading.Timer
    ''' <summary>
    ''' Set only in OnStart when every licence check passes. OnTimedEvent reads it to decide whether
    ''' a repeating schedule file is kept after it fires.
    ''' </summary>
    Private registered As Boolean = False
    Private mahname As String
    ''' <summary>
    ''' mafind and mawrite are Byte indexes into the decoded licence text, so they hold values from
    ''' 0 to 255.
    ''' </summary>
    Private mafind As Byte = 0
    Private mawrite As Byte = 0
    Private uname As String
    Private uemail As String
    Private namechar As String
    Private emailchar As String
    Private manamelenght As String
    Private encrypted As String
    Private foundmahname As String
    ''' <summary>
    ''' New String(1) gives two slots, indexes 0 and 1, for the first two lines of user.ezi: the
    ''' user name, then the e-mail.
    ''' </summary>
    Private uarray As String() = New String(1) {}
    ''' <summary>
    ''' Guards the repeating ("p") schedule so it acts once. It is reset to False at the end of
    ''' OnStart and set to True after a power action in OnTimedEvent.
    ''' </summary>
    Private done As Boolean

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' The designer container is disposed only on an explicit Dispose. The base class is
            ' disposed in every case through Finally.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Me.ServiceName = "Service1"
    End Sub


#Region " Adjust Privilege "
    ' Application-defined type that holds the LUID
    Private Structure LUID
        ''' <summary>
        ''' The low and high 32-bit halves of the 64-bit LUID that LookupPrivilegeValue fills in.
        ''' The field order must match the native layout.
        ''' </summary>
        Dim UsedPart As Integer
        Dim IgnoredForNowHigh32BitPart As Integer
    End Structure
    ' API-defined type that holds privilege-information
    Private Structure TOKEN_PRIVILEGES
        ''' <summary>
        ''' Matches the native layout holding a single LUID-and-attributes entry, which is why
        ''' AdjustToken sets PrivilegeCount to 1.
        ''' </summary>
        Dim PrivilegeCount As Integer
        Dim TheLuid As LUID
        Dim Attributes As Integer
    End Structure

    ' Used by ExitWindowsEx()
    Private Const EWX_LogOff As Long = 0
    ''' <summary>
    ''' These flags combine with Or. EWX_FORCE is added to the shutdown and reboot calls so other
    ''' processes are closed without being asked to save.
    ''' </summary>
    Private Const EWX_SHUTDOWN As Long = 1
    Private Const EWX_REBOOT As Long = 2
    Private Const EWX_FORCE As Long = 4
    Private Const EWX_POWEROFF As Long = 8

    ''' <summary>
    ''' The token handle comes back ByRef as an Integer, and AdjustTokenPrivileges takes that same
    ''' Integer handle.
    ''' </summary>
    Private Declare Function OpenProcessToken Lib "advapi32" (ByVal ProcessHandle As IntPtr, ByVal DesiredAccess As Integer, ByRef TokenHandle As Integer) As Integer
    Private Declare Function LookupPrivilegeValue Lib "advapi32" Alias "LookupPrivilegeValueA" (ByVal lpSystemName As String, ByVal lpName As String, ByRef lpLuid As LUID) As Integer
    Private Declare Function AdjustTokenPrivileges Lib "advapi32" (ByVal TokenHandle As Integer, ByVal DisableAllPrivileges As Boolean, ByRef NewState As TOKEN_PRIVILEGES, ByVal BufferLength As Integer, ByRef PreviousState As TOKEN_PRIVILEGES, ByRef ReturnLength As Integer) As Integer
    Private Declare Function ExitWindowsEx Lib "user32" (ByVal shutdownType As Integer, ByVal dwReserved As Integer) As Integer
    ''' <summary>
    ''' With hibernate True this hibernates rather than sleeps. Every caller here passes
    ''' forceCritical as True.
    ''' </summary>
    Private Declare Function SetSuspendState Lib "powrprof" (ByVal hibernate As Boolean, ByVal forceCritical As Boolean, ByVal disableWakeEvent As Boolean) As Boolean
    '// Sub that adjusts the current application's privilege
    Private Sub AdjustToken()
        Dim thisProcessTokenHandle As Integer
        Dim previousState As TOKEN_PRIVILEGES, t As TOKEN_PRIVILEGES, returnLength As Integer
        ' Handle of this service's own process, so the privilege change applies only to this
        ' process.
        Dim thisProcess As IntPtr = Diagnostics.Process.GetCurrentProcess().Handle
        ' &H28 in the next call combines TOKEN_ADJUST_PRIVILEGES (&H20) and TOKEN_QUERY (&H8),
        ' which are the rights needed to read and change the token's privileges.
        Dim thisLUID As New LUID
        'Get a process token for our process
        OpenProcessToken(thisProcess, &H28, thisProcessTokenHandle)
        'Get the LUID of the selected privilege
        LookupPrivilegeValue("", "SeShutdownPrivilege", thisLUID)
        ' Setup our token-privilege array
        t.PrivilegeCount = 1
        t.TheLuid = thisLUID
        ' &H2 is SE_PRIVILEGE_ENABLED and turns SeShutdownPrivilege on. ExitWindowsEx and
        ' SetSuspendState both need it enabled in the caller's token.
        t.Attributes = &H2
        'Take the shutdown privilege
        AdjustTokenPrivileges(thisProcessTokenHandle, False, t, Len(previousState), previousState, returnLength)
    End Sub
#End Region


    ''' <summary>
    ''' Moves each character across code 128: codes below 128 gain 128 and codes above it lose 128.
    ''' For example, "A" (65) becomes Chr(193), and Chr(193) becomes "A" again, so the same call
    ''' both encodes and decodes. The Mid$ assignment replaces characters in place in the ByVal copy
    ''' of Text.
    ''' </summary>
    Public Function SimpleCrypt(ByVal Text As String) As String
        Dim i As Integer
        Dim charCode As String = ""
        For i = 1 To Len(Text)
            If Asc(Mid$(Text, i, 1)) < 128 Then
                charCode = Asc(Mid$(Text, i, 1)) + 128
            ElseIf Asc(Mid$(Text, i, 1)) > 128 Then
                charCode = Asc(Mid$(Text, i, 1)) - 128
            End If
            Mid$(Text, i, 1) = Chr(charCode)
        Next
        Return Text
    End Function

    Protected Overrides Sub OnStart(ByVal args() As String)
        Try
            ' The timer created next waits 20000 ms before its first tick and then repeats every
            ' 20000 ms, so a scheduled minute is usually seen by about three ticks.
            isRunning = True
            'Create the callback for OnTimedEvent
            Dim TimerCallback As New Threading.TimerCallback(AddressOf OnTimedEvent)
            'Call the threading timer
            oTimer = New Threading.Timer(TimerCallback, Nothing, 20000, 20000)

            '=========================================================================
            '                         LICENSE INFORMATION
            '=========================================================================
            Dim licenceExists As Boolean = My.Computer.FileSystem.FileExists(path & "\ES_Shutdown_Scheduler\config\licence.ezi")
            ' Registration is considered only when both licence.ezi and user.ezi exist. Otherwise
            ' registered stays False.
            If licenceExists = True Then
                Dim usersExists As Boolean = My.Computer.FileSystem.FileExists(path & "\ES_Shutdown_Scheduler\config\user.ezi")
                If usersExists = True Then
                    Dim file As System.IO.StreamReader = System.IO.File.OpenText(path & "\ES_Shutdown_Scheduler\config\user.ezi")
                    Dim cntr As Byte = 0
                    ' Reads until the end of the stream. A third line in user.ezi raises an index
                    ' error on uarray, which the outer Catch logs.
                    While file.Peek() <> -1
                        uarray(cntr) = file.ReadLine()
                        cntr = cntr + 1
                    End While
                    file.Close()
                    uname = uarray(0)
                    uemail = uarray(1)
                    ' Compared exactly, case included, with the machine name recovered from the
                    ' licence.
                    mahname = Environment.MachineName.ToString
                    Dim fileReader As String
                    fileReader = My.Computer.FileSystem.ReadAllText(path & "\ES_Shutdown_Scheduler\config\licence.ezi")
                    encrypted = fileReader
                    ' Decodes the licence with the same character flip that encodes it.
                    encrypted = SimpleCrypt(encrypted)
                    ' Finds the index of the first Å marker; the text before it is the licence's
                    ' machine name. If there is no marker, the index runs past the end, throws,
                    ' and the outer Catch logs it.
                    While encrypted(mafind) <> "Å"
                        mafind = mafind + 1
                    End While
                    ' Copies characters 0 to mafind-1 into foundmahname, which leaves mawrite
                    ' equal to the marker index for the offsets below.
                    While mawrite <> mafind
                        foundmahname = foundmahname + encrypted(mawrite)
                        mawrite = mawrite + 1
                    End While
                    ' Fields sit at fixed offsets after the marker: the e-mail check character at
                    ' +2, the name character at +5, and a one- or two-digit length at +9 and +10.
                    emailchar = encrypted(mawrite + 2)
                    namechar = encrypted(mawrite + 5)
                    Try
                        ' If the text ends right after offset +9, reading +10 throws, and the
                        ' Catch keeps just the single digit.
                        Dim lent As String = encrypted(mawrite + 9) + encrypted(mawrite + 10)
                        manamelenght = Val(lent)
                    Catch ex As Exception
                        manamelenght = encrypted(mawrite + 9)
                    End Try
                    If mahname = foundmahname Then
                        ' Int(name length * 1.3) must equal the stored number. For example, a
                        ' 7-character machine name gives Int(9.1) = 9, so the licence must hold 9.
                        If Int(Val(mahname.Length) * 1.3) = Val(manamelenght) Then
                            ' The first character of the user name and the third character of the
                            ' e-mail must match the licence. A shorter name or e-mail throws, and
                            ' the outer Catch logs it.
                            If uname(0) = namechar Then
                                If uemail(2) = emailchar Then
                                    registered = True
                                End If
                            End If
                        End If
                    End If
                End If
            End If


            '=========================================================================
            '                         Properly check if the user is registered
            '=========================================================================
            If registered = True Then
                '#####################################################################
                '                         USER IS REGISTERED
                '#####################################################################

            Else
                '#####################################################################
                '                         USER IS NOT REGISTERED
                '#####################################################################

            End If


            '=========================================================================
            '                         Service/Log File Detection
            '=========================================================================
            Dim fsExists As Boolean = My.Computer.FileSystem.DirectoryExists(path & "\ES_Shutdown_Scheduler")
            ' Makes sure the data folder and log.txt exist so the appends in OnTimedEvent find
            ' them. WriteAllText of an empty string with append False creates an empty file.
            If fsExists = True Then
                Dim logFileExists As Boolean = My.Computer.FileSystem.FileExists(path & "\ES_Shutdown_Scheduler\log.txt")
                If logFileExists = True Then
                    '#####################################################################
                    '                         Everything exists
                    '#####################################################################
                Else
                    '#####################################################################
                    '                         Log file has been deleted
                    '#####################################################################
                    My.Computer.FileSystem.WriteAllText(path & "\ES_Shutdown_Scheduler\log.txt", String.Empty, False) 'This creates the log file
                End If
            End If
            ' Covers a first run, where the folder and the log are both created.
            If fsExists = False Then
                '#####################################################################
                '                         Program data folder does not exist
                '#####################################################################
                My.Computer.FileSystem.CreateDirectory(path & "\ES_Shutdown_Scheduler")
                My.Computer.FileSystem.WriteAllText(path & "\ES_Shutdown_Scheduler\log.txt", String.Empty, False)
            End If
        Catch ex As Exception
            ' CreateDirectory does not fail when the folder already exists, so this works whether
            ' or not onerror was there.
            My.Computer.FileSystem.CreateDirectory(path & "\ES_Shutdown_Scheduler\onerror")
            My.Computer.FileSystem.WriteAllText(path & "\ES_Shutdown_Scheduler\onerror\error.txt", vbNewLine & "Service (start) - " & ex.ToString, True)
            ' A message box is shown only when the process runs in an interactive session.
            If Environment.UserInteractive Then MsgBox("Exception Handled - Please contact me to fix this problem")
        End Try

        'Set done to false so that the program can shutdown properly
        done = False
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread for each timer tick.
    ''' </summary>
    Private Sub OnTimedEvent(ByVal state As Object)
        Try
            '=========================================================================
            '                         sleep and resume to verify inteneded behaviour
            '=========================================================================
            If isRunning = True Then

                '=========================================================================
                '                         Main code
                '=========================================================================
                Dim scheduleExists As Boolean = My.Computer.FileSystem.FileExists(path & "\ES_Shutdown_Scheduler\time.ezi")
                ' Without time.ezi nothing is scheduled, and the tick does nothing.
                If scheduleExists = True Then
                    Try
                        Dim array(4) As String 'Create the array.
                        Dim file As System.IO.StreamReader = System.IO.File.OpenText(path & "\ES_Shutdown_Scheduler\time.ezi")
                        Dim counter As Byte = 0
                        While file.Peek() <> -1
                            array(counter) = file.ReadLine()
                            counter = counter + 1 'Increment counter byte.
                        End While
                        file.Close()
                        ' For example, 22:30 gives 22 * 60 + 30 = 1350, so time.ezi must hold 1350
                        ' to fire at that minute.
                        ctime = (DateTime.Now.Hour * 60) + (DateTime.Now.Minute) 'This is the current time as of when this is being compared
                        ' Val turns a non-numeric line into 0, which matches only at midnight.
                        If Val(array(0)) = ctime Then 'If the current time in minutes is equal to the scheduled time in minutes
                            If Val(array(2)) = 1 Then 'If something needs to be killed
                                ' One-time mode deletes the schedule before acting, so later ticks
                                ' in the same minute find no file.
                                My.Computer.FileSystem.DeleteFile((path & "\ES_Shutdown_Scheduler\time.ezi"), Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.DeletePermanently)
                                If array(1) = "s" Then
                                    ' Uptime is TickCount in milliseconds divided by 3,600,000,
                                    ' cut to its first five characters. For example, 10,000,000 ms
                                    ' gives 2.7777…, logged as "2.777".
                                    My.Computer.FileSystem.WriteAllText(path & "\ES_Shutdown_Scheduler\log.txt", "- Shutdown Successful @ " & TimeOfDay & " on the " & Date.Today.Date & ", Uptime: " & Mid(Environment.TickCount / 3600000, 1, 5) & " hrs" & vbNewLine, True)
                                    Try
                                        ' Privilege errors are swallowed so the power call is
                                        ' still attempted.
                                        AdjustToken()
                                    Catch ex As Exception
                                        'Silently ignore this one.
                                    End Try
                                    ExitWindowsEx(EWX_SHUTDOWN Or EWX_FORCE, 0)
                                End If
                                If array(1) = "r" Then
                                    My.Computer.FileSystem.WriteAllText(path & "\ES_Shutdown_Scheduler\log.txt", "- Restart Successful @ " & TimeOfDay & " on the " & Date.Today.Date & ", Uptime: " & Mid(Environment.TickCount / 3600000, 1, 5) & " hrs" & vbNewLine, True)
                                    Try
                                        AdjustToken()
                                    Catch ex As Exception
                                        'Silently ignore this one.
                                    End Try
                                    ExitWindowsEx(EWX_REBOOT Or EWX_FORCE, 0)
                                End If
                                If array(1) = "h" Then
                                    My.Computer.FileSystem.WriteAllText(path & "\ES_Shutdown_Scheduler\log.txt", "- Hibernate Successful @ " & TimeOfDay & " on the " & Date.Today.Date & ", Uptime: " & Mid(Environment.TickCount / 3600000, 1, 5) & " hrs" & vbNewLine, True)
                                    Try
                                        AdjustToken()
                                    Catch ex As Exception
                                        'Silently ignore this one.
                                    End Try
                                    ' The arguments ask for hibernation rather than sleep, after
                                    ' the shutdown privilege has been taken.
                                    SetSuspendState(True, True, False)
                                End If
                            Else
                                ' A mode that is neither 1 nor p does nothing at the matched
                                ' minute.
                                If array(2) = "p" Then
                                    ' done stops the repeating schedule from acting again on the
                                    ' remaining ticks of the same minute. Only OnStart clears it.
                                    If done = True Then
                                    Else
                                        ' Only a registered install keeps time.ezi, so the same
                                        ' time can fire again later. An unregistered install gets
                                        ' a single run, as in mode 1.
                                        If registered = True Then
                                            'Do not delete the file so that it stores information between usage 
                                        Else
                                            My.Computer.FileSystem.DeleteFile((path & "\ES_Shutdown_Scheduler\time.ezi"), Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.DeletePermanently) 'Delete the current file because the user isnt registered
                                        End If
                                        If array(1) = "s" Then
                                            My.Computer.FileSystem.WriteAllText(path & "\ES_Shutdown_Scheduler\log.txt", "- Shutdown Successful @ " & TimeOfDay & " on the " & Date.Today.Date & ", Uptime: " & Mid(Environment.TickCount / 3600000, 1, 5) & " hrs" & vbNewLine, True)
                                            Try
                                                AdjustToken()
                                            Catch ex As Exception
                                                'Silently ignore this one.
                                            End Try
                                            ExitWindowsEx(EWX_SHUTDOWN Or EWX_FORCE, 0)
                                            ' done is set after ExitWindowsEx returns, because
                                            ' that call only starts the shutdown and the service
                                            ' keeps ticking meanwhile.
                                            done = True
                                        End If
                                        If array(1) = "r" Then
                                            My.Computer.FileSystem.WriteAllText(path & "\ES_Shutdown_Scheduler\log.txt", "- Restart Successful @ " & TimeOfDay & " on the " & Date.Today.Date & ", Uptime: " & Mid(Environment.TickCount / 3600000, 1, 5) & " hrs" & vbNewLine, True)
                                            Try
                                                AdjustToken()
                                            Catch ex As Exception
                                                'Silently ignore this one.
                                            End Try
                                            ExitWindowsEx(EWX_REBOOT Or EWX_FORCE, 0)
                                            done = True
                                        End If
                                        If array(1) = "h" Then
                                            My.Computer.FileSystem.WriteAllText(path & "\ES_Shutdown_Scheduler\log.txt", "- Hibernate Successful @ " & TimeOfDay & " on the " & Date.Today.Date & ", Uptime: " & Mid(Environment.TickCount / 3600000, 1, 5) & " hrs" & vbNewLine, True)
                                            Try
                                                AdjustToken()
                                            Catch ex As Exception
                                                'Silently ignore this one.
                                            End Try
                                            SetSuspendState(True, True, False)
                                            done = True
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        ' Writes the failure to onerror\error.txt, appending when the file exists
                        ' and otherwise creating the folder and file. Any error while logging is
                        ' dropped so the tick ends quietly.
                        Try
                            Dim fsExists As Boolean = My.Computer.FileSystem.DirectoryExists(path & "\ES_Shutdown_Scheduler\onerror")
                            If fsExists = True Then
                                Dim errorExists As Boolean = My.Computer.FileSystem.FileExists(path & "\ES_Shutdown_Scheduler\onerror\error.txt")
                                If errorExists = True Then
                                    My.Computer.FileSystem.WriteAllText(path & "\ES_Shutdown_Scheduler\onerror\error.txt", vbNewLine & "Service (1) - " & ex.ToString, True)
                                Else
                                    My.Computer.FileSystem.WriteAllText(path & "\ES_Shutdown_Scheduler\onerror\error.txt", vbNewLine & "Service (1) - " & ex.ToString, False)
                                End If
                            End If
                            If fsExists = False Then
                                My.Computer.FileSystem.CreateDirectory(path & "\ES_Shutdown_Scheduler\onerror")
                                My.Computer.FileSystem.WriteAllText(path & "\ES_Shutdown_Scheduler\onerror\error.txt", vbNewLine & "Service (1) - " & ex.ToString, False)
                            End If
                        Catch ex2 As Exception
                            'Ignore this one
                        End Try
                    End Try
                End If
                '=========================================================================
                '                         end sleep and resume check
                '=========================================================================
            End If

        Catch ex As Exception
            ' Catches errors outside the inner handler, such as a failure while checking for
            ' time.ezi, and appends them under the "timed event" tag.
            My.Computer.FileSystem.WriteAllText(path & "\ES_Shutdown_Scheduler\onerror\error.txt", vbNewLine & "Service (timed event) - " & ex.ToString, True)
            MsgBox("Exception Handled - Please contact me to fix this problem")
        End Try
    End Sub


    Protected Overrides Sub OnStop()
        ' Only clears the flag. The timer keeps ticking, and each tick returns without doing any
        ' work.
        isRunning = False
    End Sub

    ' The main entry point for the process
    <MTAThread()>
    <System.Diagnostics.DebuggerNonUserCode()>
    Public Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service1}

        ' Run blocks, giving this thread to the Service Control Manager until the service stops.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

End Class
