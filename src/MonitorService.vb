#Region "Imports"

Imports System.Diagnostics
Imports System.ServiceProcess
Imports System.Timers
Imports System.IO
Imports usc_errorMail
Imports System.ComponentModel
Imports System.Runtime.InteropServices

#End Region


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class MonitorService
    Inherits System.ServiceProcess.ServiceBase
    Private components As System.ComponentModel.IContainer
#Region "Members"

    ''' <summary>
    ''' Custom command code sent with ServiceController.ExecuteCommand. The service control manager
    ''' passes only codes 128 to 255 to OnCustomCommand, and &amp;H82 is 130.
    ''' </summary>
    Private Const commandUpdateConfig As Integer = &H82

    ''' <summary>
    ''' This value is both the event log source and the service name. It must match
    ''' SrvInstaller.ServiceName in VELNEVIAServiceSetup, or commands sent by that name reach no
    ''' service.
    ''' </summary>
    Private Const evtLogSource As String = "VELNEVIAService"
    ''' <summary>
    ''' Limit of consecutive not-responding checks before IsAppRunning kills a matched process.
    ''' </summary>
    Private Const DefaultMaxNotRespondTimes As Integer = 7

    Private Const writeToLogFile As Boolean = False

    ''' <summary>
    ''' Shared fields are initialised before any instance exists, so pathToConfig is already set
    ''' here. AppendText creates log.txt but not the Logs folder.
    ''' </summary>
    Private ReadOnly logFile As String = pathToConfig & "Logs\log.txt"

    Dim evtLog As EventLog
    Dim txtStream As StreamWriter

    ''' <summary>
    ''' One timer per configured process. The timer is the key, so timerElapsed finds its entry from
    ''' sender. Ticks and a reload can use it at the same time, hence the concurrent dictionary.
    ''' </summary>
    Private timers As New ConcurrentDictionary(Of Timer, ConfigManager.ProcessConfig)()
#End Region

#Region "Methods"

    ''' <summary>
    ''' InitializeComponent sets ServiceName, which must be set before ServiceBase.Run gets this
    ''' instance.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso (components IsNot Nothing) Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    <MTAThread()> Public Shared Sub Main()

        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ServicesToRun = New System.ServiceProcess.ServiceBase() {New MonitorService}

        ' Run blocks until the service stops. It only works when the service control manager
        ' starts the executable.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        ' 
        ' MonitorService
        ' 
        Me.ServiceName = evtLogSource

    End Sub

    ''' <summary>
    ''' Shared so the instance field logFile can build on it. It ends with a backslash, so appended
    ''' names start without one.
    ''' </summary>
    Private Shared pathToConfig As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\VELNEVIA Software\"

    ''' <summary>
    ''' Reloads all timers on command 130. Every other code goes to the base class.
    ''' </summary>
    Protected Overrides Sub OnCustomCommand(customCommand As Integer)

        If customCommand = MonitorService.commandUpdateConfig Then
            'close all timer objects if running

            loadConfig()
        Else
            MyBase.OnCustomCommand(customCommand)
        End If

    End Sub


    ''' <summary>
    ''' Any exception ends the remaining steps here. It is written to the event log and thrown on,
    ''' so the service does not count as started.
    ''' </summary>
    Protected Overloads Overrides Sub OnStart(ByVal args() As String)
        Try
            ' CreateEventSource needs administrative rights. The installer runs the service as
            ' LocalSystem.
            If Not EventLog.SourceExists(evtLogSource) Then
                EventLog.CreateEventSource(evtLogSource, "Application")
            End If
            evtLog = New EventLog()

            evtLog.Source = evtLogSource
            evtLog.Log = "Application"

            evtLog.WriteEntry("Das Log wurde initialisiert", EventLogEntryType.Information)

            ' loadConfig writes to evtLog, so evtLog must be created before it runs.
            loadConfig()
            createLogfile()

        Catch ex As Exception
            EventLog.WriteEntry(evtLogSource, "Der Dienst konnte nicht gestartet werden: " & ex.Message, EventLogEntryType.Error)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Relies on evtLog created in OnStart.
    ''' </summary>
    Protected Overrides Sub OnStop()
        evtLog.WriteEntry("Der Dienst wird gestoppt", EventLogEntryType.Information)

        closeLog()
    End Sub

    Protected Overrides Sub OnShutdown()
        evtLog.WriteEntry("Der Dienst wird beendet", EventLogEntryType.Information)

        closeLog()
    End Sub

    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on thread-pool threads. Ticks of different processes can
    ''' run at the same time, and a slow check can overlap the next tick of the same timer.
    ''' </summary>
    Private Sub timerElapsed(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ' Hier kann festgelegt werden, was passieren soll, wenn der Timer abgelaufen ist

            Dim targetProcess As ConfigManager.ProcessConfig = timers(sender)
            ' The entry is updated through ByRef; the return value is not needed.
            IsAppRunning(targetProcess)

            If Not targetProcess.isRunning Then
                evtLog.WriteEntry("Beobachteter Prozess '" & targetProcess.name & "' läuft nicht", EventLogEntryType.Warning)

                ' handleBrokenProcess scans the process list again before it mails or restarts.
                handleBrokenProcess(targetProcess)

            Else
                ' The process is running again, so both flags are reset. The next outage then
                ' sends mail and tries a restart again.
                targetProcess.enoughMailsSend = False
                targetProcess.restartTried = False
            End If

            ' Stores the updated entry back so the next tick starts from these counters and flags.
            timers(sender) = targetProcess
        Catch ex As Exception
            evtLog.WriteEntry("Ein Fehler ist aufgetreten:" & ex.Message, EventLogEntryType.Error)

        End Try
    End Sub

    ''' <summary>
    ''' Optional action that IsAppRunning applies to the first matching process.
    ''' </summary>
    Public Enum eActionState
        DoNothing
        DoActivate
        DoClose
        DoKill
    End Enum

    ''' <summary>
    ''' Scans all processes for the first case-insensitive match by name or by full path, applies
    ''' nAction, counts not-responding checks and sets isRunning. ProcessName has no ".exe"
    ''' extension, so a configured name must omit it. The return value is the same entry updated
    ''' through ByRef.
    ''' </summary>
    Public Function IsAppRunning(ByRef targetService As ConfigManager.ProcessConfig, Optional ByVal nAction As eActionState = eActionState.DoNothing) As ConfigManager.ProcessConfig
        Dim bIsCompared As Boolean
        Dim sProcessToCompare As String

        Dim proc() As Process = Process.GetProcesses()
        ' The limit is the entry's maxNotRespondTimes (MaxTries) when above zero, otherwise
        ' DefaultMaxNotRespondTimes.
        Dim iMaxNotRespondTimes As Integer = DefaultMaxNotRespondTimes
        If targetService.maxNotRespondTimes > 0 Then
            iMaxNotRespondTimes = targetService.maxNotRespondTimes
        End If
        For Each anApp As Process In proc

            Try
                ' ProcessName throws for a process that ended after GetProcesses; the Catch below
                ' skips it.
                writeToLog("Process: " & anApp.ProcessName)

                ' MainModule throws for processes the service may not query and for 64-bit
                ' processes seen from a 32-bit process. The plain name is used then, so such a
                ' process cannot match by full path.
                Try
                    If targetService.compareFullPath Then
                        sProcessToCompare = anApp.MainModule.FileName.ToLower()
                    Else
                        sProcessToCompare = anApp.ProcessName.ToLower()
                    End If
                Catch ex As Exception
                    sProcessToCompare = anApp.ProcessName.ToLower()
                End Try

                If Not sProcessToCompare = anApp.ProcessName.ToLower() Then
                    writeToLog(" Mainprocess: " & sProcessToCompare)
                End If

                If targetService.compareFullPath Then
                    ' targetService.path must be the full executable path; case does not matter.
                    bIsCompared = (sProcessToCompare = targetService.path.ToLower())
                    writeToLog(" Compared to: " & targetService.path.ToLower() & " = " & bIsCompared.ToString())
                Else
                    bIsCompared = (sProcessToCompare = targetService.name.ToLower())
                    writeToLog(" Compared to: " & targetService.name.ToLower() & " = " & bIsCompared.ToString())
                End If


                ' Only the first match is handled, because the method returns from inside the
                ' loop.
                If bIsCompared Then

                    Try
                        If nAction = eActionState.DoActivate Then
                            AppActivate(anApp.MainWindowTitle)
                        ElseIf nAction = eActionState.DoClose Then
                            anApp.CloseMainWindow()
                        ElseIf nAction = eActionState.DoKill Then
                            anApp.Kill()
                        End If

                        ' Responding checks the main window's message loop. A process without a
                        ' main window always counts as responding.
                        If Not anApp.Responding Then
                            targetService.notRespondTimes += 1
                            If targetService.notRespondTimes >= iMaxNotRespondTimes Then
                                ' The killed process still counts as running for this tick; the
                                ' next tick finds it missing.
                                anApp.Kill()
                                targetService.notRespondTimes = 0
                            End If
                        Else
                            targetService.notRespondTimes = 0
                        End If

                        targetService.isRunning = True
                        Return targetService
                    Catch exc As Exception
                        ' An error while acting on a match does not end the scan. A later match
                        ' can still set isRunning.
                        targetService.isRunning = False
                        writeToLog(exc.Message)
                    End Try
                End If
            Catch ex As Exception
                writeToLog(ex.Message)
            End Try
        Next
        ' Reached when nothing matched, or when every match threw.
        targetService.isRunning = False
        Return targetService

    End Function

    ''' <summary>
    ''' Per outage with restart enabled, the first call mails "restarting" and launches the process.
    ''' A second call, if the process is still down, mails "could not restart" and sets
    ''' enoughMailsSend. Without restart, a single mail is sent. timerElapsed clears both flags once
    ''' the process runs again.
    ''' </summary>
    Public Sub handleBrokenProcess(ByRef targetService As ConfigManager.ProcessConfig)
        Try
            ' Checks again right away, so a process that came back since the tick triggers
            ' nothing.
            If Not IsAppRunning(targetService).isRunning Then
                'Send Mails
                If targetService.mailNotification And Not targetService.enoughMailsSend Then
                    Dim mailer As New usc_errorMail.usc_mail(pathToConfig)

                    ' restartTried is still False here, so this mail announces the launch
                    ' attempted below.
                    If targetService.restartProcess And Not targetService.restartTried Then
                        mailer.sendMail(usc_errorMail.usc_mail.MailType.Errormail, "Der Prozess '" & targetService.name & "' läuft nicht.", "Prozessname: " & targetService.name & " " & Environment.NewLine & "Prozesspfad: " & targetService.path & " " & Environment.NewLine & "Es wird versucht, den Prozess neuzustarten.", targetService.recipientMail)

                        evtLog.WriteEntry("Eine Mail wurde an " & targetService.recipientMail & " versendet.", EventLogEntryType.Information)

                    ElseIf targetService.restartProcess And targetService.restartTried Then
                        targetService.enoughMailsSend = True
                        mailer.sendMail(usc_errorMail.usc_mail.MailType.Errormail, "Der Prozess '" & targetService.name & "' konnte nicht neugestartet werden.", "Prozessname: " & targetService.name & " " & Environment.NewLine & "Prozesspfad: " & targetService.path & " ", targetService.recipientMail)

                        evtLog.WriteEntry("Eine Mail wurde an " & targetService.recipientMail & " versendet.", EventLogEntryType.Information)

                    ElseIf Not targetService.restartProcess Then
                        targetService.enoughMailsSend = True
                        mailer.sendMail(usc_errorMail.usc_mail.MailType.Errormail, "Der Prozess '" & targetService.name & "' läuft nicht.", "Prozessname: " & targetService.name & " " & Environment.NewLine & "Prozesspfad: " & targetService.path & " ", targetService.recipientMail)

                        evtLog.WriteEntry("Eine Mail wurde an " & targetService.recipientMail & " versendet.", EventLogEntryType.Information)

                    End If
                End If



                ' restartTried is set before the launch, so a failed launch is not repeated. The
                ' next tick sends the failure mail instead.
                If targetService.restartProcess And Not targetService.restartTried Then
                    targetService.restartTried = True
                    'Try starting process
                    Try
                        ' A ClickOnce entry's path is passed to Internet Explorer. The second form
                        ' relies on the search path and runs only when the first call throws. A
                        ' False result from Launch does not reach it.
                        If targetService.isClickOnceApp Then
                            Try
                                ProcessAsUser.Launch("C:\Program Files (x86)\Internet Explorer\iexplore.exe " & targetService.path)
                            Catch ex As Exception
                                ProcessAsUser.Launch("iexplore.exe " & targetService.path)
                            End Try
                        Else
                            ProcessAsUser.Launch(targetService.path)
                        End If


                        ' Written whenever Launch returns without an exception, whatever its
                        ' result.
                        evtLog.WriteEntry("Der Prozess '" & targetService.name & "' wird neugestartet", EventLogEntryType.Information)
                    Catch ex As Exception
                        evtLog.WriteEntry("Der Prozess '" & targetService.name & "' konnte nicht gestartet werden" & ex.Message, EventLogEntryType.Error)

                    End Try

                End If


            End If
        Catch ex As Exception
            evtLog.WriteEntry("Ein Fehler ist aufgetreten:" & ex.Message, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' AutoFlush writes each line to disk at once, so nothing is lost if closeLog never runs. A
    ''' missing Logs folder makes AppendText throw, and the error goes to the event log.
    ''' </summary>
    Private Sub createLogfile()
        Try
            txtStream = File.AppendText(logFile)
            txtStream.AutoFlush = True

            txtStream.WriteLine(" Programmstart")

        Catch ex As Exception
            evtLog.WriteEntry("In die Logdatei konnte nicht geschrieben werden." & ex.Message, EventLogEntryType.Error)
        End Try
    End Sub


    Private Sub writeToLog(ByRef text As String)
        If writeToLogFile AndAlso Not IsNothing(txtStream) Then txtStream.WriteLine(text)
    End Sub

    ''' <summary>
    ''' Old timers are stopped and disposed before new ones are built. A tick already running may
    ''' still finish.
    ''' </summary>
    Private Sub loadConfig()

        For Each timerEntry In timers
            timerEntry.Key.Stop()
            timerEntry.Key.Enabled = False

            timerEntry.Key.Dispose()
        Next

        timers.Clear()

        Dim targetApps = ConfigManager.getConfig()


        For Each targetConfig As ConfigManager.ProcessConfig In targetApps
            Dim newTimer As Timer = New Timer()


            ' The config value is in minutes, so 5 gives 300000 ms. An interval of zero or less
            ' makes the setter throw, and the remaining entries are not loaded.
            newTimer.Interval = targetConfig.timer * 60000 ' In Config schauen
            newTimer.Enabled = True
            newTimer.Start()

            ' Adding the handler after Start loses no tick, because the first Elapsed comes only
            ' after a full interval.
            AddHandler newTimer.Elapsed, AddressOf Me.timerElapsed

            timers.TryAdd(newTimer, targetConfig)

        Next


        evtLog.WriteEntry("Die Konfiguration wurde neu geladen.", EventLogEntryType.Information)

    End Sub

    Private Sub closeLog()
        Try

            ' Skipped when createLogfile failed before assigning txtStream.
            If Not IsNothing(txtStream) Then txtStream.Close()
        Catch ex As Exception
            evtLog.WriteEntry("Fehler beim Schließen der Logdatei: " & ex.Message, EventLogEntryType.Information)
        End Try
    End Sub

#Region "Structures"

    '/// The SECURITY_ATTRIBUTES structure contains the security descriptor for an object and specifies whether the handle retrieved by specifying this structure is inheritable.
    '/// This structure provides security settings for objects created by various functions, such as CreateFile, CreatePipe, CreateProcess, RegCreateKeyEx, or RegSaveKeyEx.
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure SECURITY_ATTRIBUTES
        ''' <summary>
        ''' The size, in bytes, of this structure. Set this value to the size of the SECURITY_ATTRIBUTES structure.
        ''' </summary>
        Public nLength As UInteger
        ''' <summary>
        ''' A pointer to a SECURITY_DESCRIPTOR structure that controls access to the object.
        ''' If the value of this member is NULL, the object is assigned the default security descriptor associated with the access token of the calling process.
        ''' This is not the same as granting access to everyone by assigning a NULL discretionary access control list (DACL).
        ''' By default, the default DACL in the access token of a process allows access only to the user represented by the access token.
        ''' In an application that runs with multiple threads that impersonate different clients, 
        ''' the handle returned by the CreateFile or RegCreateKeyEx function valid only in the 
        ''' thread which issued file can be use in other threads that impersonate the same user.
        ''' </summary>
        Public lpSecurityDescriptor As IntPtr
        ''' <summary>
        ''' A Boolean value that specifies whether the returned handle is inherited when a new process is created.
        ''' If this member is TRUE, the new process inherits the handle.
        ''' </summary>
        Public bInheritHandle As Boolean
    End Structure

    '    /// <summary>
    '    /// Contains information about a newly created process and its primary thread.
    '    /// It is used with the CreateProcess, CreateProcessAsUser, CreateProcessWithLogonW, or CreateProcessWithTokenW function.
    '    /// </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure PROCESS_INFORMATION
        ''' <summary>
        ''' A handle to the newly created process. The handle is used to specify the process in all functions that perform operations on the process object.
        ''' </summary>
        Public hProcess As IntPtr
        ''' <summary>
        ''' A handle to the primary thread of the newly created process. The handle is used to specify the thread in all functions that perform operations on the thread object.
        ''' </summary>
        Public hThread As IntPtr
        ''' <summary>
        ''' A value that can be used to identify a process. The value is valid from the time the process is created until all handles to the process are closed and the process object is freed; at this point, the identifier may be reused.
        ''' </summary>
        Public dwProcessId As UInteger
        ''' <summary>
        ''' A value that can be used to identify a thread. The value is valid from the time the thread is created until all handles to the thread are closed and the thread object is freed; at this point, the identifier may be reused.
        ''' </summary>
        Public dwThreadId As UInteger
    End Structure

    '                /// <summary>
    '    /// Specifies window station, desktop, standard handles, and appearance of the main window for a process at creation time.
    '    /// </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure STARTUPINFO
        ''' <summary>
        ''' The size, in bytes, of this structure. Set this value to the size of the SECURITY_ATTRIBUTES structure.
        ''' </summary>
        Public cb As UInteger
        ''' <summary>
        ''' This member is reserved for future use. It must be NULL.
        ''' </summary>
        Public lpReserved As String
        ''' <summary>
        ''' The name of the desktop or the name of both the window station and desktop for this process.
        ''' A backslash in the string indicates that the string includes both desktop and window station names.
        ''' If this member is NULL, the new process inherits the desktop and window station of its parent process.
        ''' If the member is an empty string, a new window station and desktop are created by using default attributes.
        ''' </summary>
        Public lpDesktop As String
        ''' <summary>
        ''' For console processes, this is the title displayed in the title bar if a new console window is created.
        ''' If lpTitle is NULL, the name of the executable file is used as the window title instead.
        ''' This parameter must be NULL for GUI or console processes that do not create a new console window.
        ''' </summary>
        Public lpTitle As String
        ''' <summary>
        ''' If dwFlags specifies STARTF_USEPOSITION, 
        ''' this member is the x offset of the upper left corner of a window if a new window is created, in pixels.
        ''' Otherwise, this member is ignored. The offset is from the upper left corner of the screen.
        ''' For GUI processes, the specified position is used the first time the new process calls CreateWindow to create an overlapped window 
        ''' if the x parameter of CreateWindow is CW_USEDEFAULT.
        ''' </summary>
        Public dwX As UInteger
        ''' <summary>
        ''' If dwFlags specifies STARTF_USEPOSITION, 
        ''' this member is the y offset of the upper left corner of a window if a new window is created, in pixels.
        ''' Otherwise, this member is ignored. The offset is from the upper left corner of the screen. 
        ''' For GUI processes, the y parameter of the CreateWindow function is CW_USEDEFAULT.
        ''' </summary>
        Public dwY As UInteger
        ''' <summary>
        ''' If dwFlags specifies STARTF_USESIZE, this member is the width of the window if a new window is created, in pixels. Otherwise, this member is ignored.
        ''' For GUI processes, the x parameter of CreateWindow is CW_USEDEFAULT.
        ''' </summary>
        Public dwXSize As UInteger
        ''' <summary>
        ''' If dwFlags specifies STARTF_USESIZE, this member is the height of the window if a new window is created, in pixels. Otherwise, this member is ignored.
        ''' For GUI processes, the y parameter of CreateWindow is CW_USEDEFAULT.
        ''' </summary>
        Public dwYSize As UInteger
        ''' <summary>
        ''' If dwFlags specifies STARTF_USECOUNTCHARS, if a new console window is created in a console process,
        '''                                  this member specifies the screen buffer width, in character columns. Otherwise, this member is ignored.
        ''' </summary>
        Public dwXCountChars As UInteger
        ''' <summary>
        ''' If dwFlags specifies STARTF_USECOUNTCHARS, 
        ''' if a new console window is created in a console process, this member specifies the screen buffer height,
        '''  in character rows. Otherwise, this member is ignored.
        ''' </summary>
        Public dwYCountChars As UInteger
        ''' <summary>
        ''' If dwFlags specifies STARTF_USEFILLATTRIBUTE, this member is the initial text and background colors 
        ''' if a new console window is created in a console application. These values are ignored for GUI applications.
        ''' </summary>
        Public dwFillAttribute As UInteger
        ''' <summary>
        ''' A bitfield that determines whether certain STARTUPINFO members are used when the process creates a window.
        ''' </summary>
        Public dwFlags As UInteger
        ''' <summary>
        ''' If dwFlags specifies STARTF_USESHOWWINDOW, this member can be any of the values that can be specified in the nCmdShow parameter for the ShowWindow function, 
        ''' except for SW_SHOWDEFAULT. Otherwise, this member is ignored.
        '''</summary>
        Public wShowWindow As Short
        ''' <summary>
        ''' Reserved for use by the C Run-time; must be zero.
        ''' </summary>
        Public cbReserved2 As Short
        ''' <summary>
        ''' Reserved for use by the C Run-time; must be NULL.
        ''' </summary>
        Public lpReserved2 As IntPtr
        ''' <summary>
        ''' If dwFlags specifies STARTF_USESTDHANDLES, 
        ''' this member is the standard input handle for the process. If STARTF_USESTDHANDLES is not specified, 
        ''' the default for standard input is the keyboard buffer.
        ''' </summary>
        Public hStdInput As IntPtr
        ''' <summary>
        ''' If dwFlags specifies STARTF_USESTDHANDLES, 
        ''' this member is the standard output handle for the process. Otherwise, 
        ''' this member is ignored and the default for standard output is the console window's buffer.
        ''' </summary>
        Public hStdOutput As IntPtr
        ''' <summary>
        ''' If dwFlags specifies STARTF_USESTDHANDLES, this member is the standard error handle for the process. 
        ''' Otherwise, this member is ignored and the default for standard error is the console window's buffer.
        ''' </summary>
        Public hStdError As IntPtr
    End Structure

#End Region

#Region "Enumerations"

    ''' <summary>
    ''' Values follow the native SECURITY_IMPERSONATION_LEVEL order, starting at 0.
    ''' </summary>
    Friend Enum SECURITY_IMPERSONATION_LEVEL As Integer
        SecurityAnonymous = 0
        SecurityIdentification = 1
        SecurityImpersonation = 2
        SecurityDelegation = 3
    End Enum

    ''' <summary>
    ''' Values follow the native TOKEN_TYPE, which starts at 1.
    ''' </summary>
    Friend Enum TOKEN_TYPE As Integer
        TokenPrimary = 1
        TokenImpersonation = 2
    End Enum

    ''' <summary>
    ''' Starts a program in the interactive user's session with the token of that user's explorer
    ''' process. A LocalSystem service runs in session 0, where a process started with Process.Start
    ''' has no window the user can see.
    ''' </summary>
    Public Class ProcessAsUser

        Private Const SW_SHOW As Short = 5
        Private Const SW_SHOWMAXIMIZED As Short = 7
        Private Const TOKEN_QUERY As Integer = &H8
        Private Const TOKEN_DUPLICATE As Integer = 2
        Private Const TOKEN_ASSIGN_PRIMARY As Integer = 1
        Private Const GENERIC_ALL_ACCESS As Integer = &H10000000
        Private Const STARTF_USESHOWWINDOW As Integer = &H1
        Private Const STARTF_FORCEONFEEDBACK As Integer = &H40
        Private Const CREATE_UNICODE_ENVIRONMENT As Integer = &H400

        ''' <summary>
        ''' Auto picks CreateProcessAsUserW on Unicode systems, matching String fields in
        ''' STARTUPINFO.
        ''' The two names passed as Nothing are plain strings: Mono's ByRef string marshalling
        ''' throws on Nothing.
        ''' </summary>
        Private Declare Auto Function CreateProcessAsUser Lib "advapi32" (ByVal hToken As IntPtr, _
                                            <MarshalAs(UnmanagedType.LPTStr)> ByVal strApplicationName As String, _
                                            ByVal strCommandLine As String, _
                                            ByRef lpProcessAttributes As SECURITY_ATTRIBUTES, _
                                            ByRef lpThreadAttributes As SECURITY_ATTRIBUTES, _
                                            ByVal bInheritHandles As Boolean, _
                                            ByVal dwCreationFlags As Integer, _
                                            ByVal lpEnvironment As IntPtr, _
                                            <MarshalAs(UnmanagedType.LPTStr)> ByVal lpCurrentDirectory As String, _
                                            ByRef lpStartupInfo As STARTUPINFO, _
                                            ByRef lpProcessInformation As PROCESS_INFORMATION) As Boolean


        ''' <summary>
        ''' These functions have no A/W variants, so ExactSpelling finds the one export.
        ''' </summary>
        <DllImport("advapi32.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
        Public Shared Function DuplicateTokenEx(ByVal hExistingToken As IntPtr, ByVal dwDesiredAccess As UInteger, ByRef lpThreadAttributes As SECURITY_ATTRIBUTES, ByVal ImpersonationLevel As Integer, ByVal dwTokenType As Integer, ByRef phNewToken As IntPtr) As <MarshalAs(UnmanagedType.Bool)> Boolean
        End Function

        <DllImport("advapi32.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
        Public Shared Function OpenProcessToken(ByVal ProcessHandle As IntPtr, ByVal DesiredAccess As Integer, ByRef TokenHandle As IntPtr) As <MarshalAs(UnmanagedType.Bool)> Boolean
        End Function

        ''' <summary>
        ''' bInherit False builds the block from the user's profile only, not from the service's
        ''' environment. The block is Unicode, matching CREATE_UNICODE_ENVIRONMENT.
        ''' </summary>
        <DllImport("userenv.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
        Public Shared Function CreateEnvironmentBlock(ByRef lpEnvironment As IntPtr, ByVal hToken As IntPtr, ByVal bInherit As Boolean) As <MarshalAs(UnmanagedType.Bool)> Boolean
        End Function

        ''' <summary>
        ''' Every block from CreateEnvironmentBlock must be released with this function.
        ''' </summary>
        <DllImport("userenv.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
        Public Shared Function DestroyEnvironmentBlock(ByVal lpEnvironment As IntPtr) As <MarshalAs(UnmanagedType.Bool)> Boolean
        End Function


        ''' <summary> 
        ''' Launches the given application with the given command line via the 
        ''' CreateProcessAsUser API. 
        ''' </summary> 
        ''' <param name="cmdLine">Fully qualified application path and any 
        ''' parameters.</param> 
        ''' <param name="token">A primary token to use for starting the process 
        ''' </param> 
        ''' <param name="envBlock">A pointer to an environment block for the new 
        ''' process</param> 
        ''' <returns>True if successful.</returns> 
        Private Shared Function LaunchProcessAsUser(ByVal cmdLine As String, _
          ByVal token As IntPtr, ByVal envBlock As IntPtr) As Boolean
            Dim result As Boolean = False

            Dim pi As PROCESS_INFORMATION = New PROCESS_INFORMATION()
            Dim saProcess As SECURITY_ATTRIBUTES = New SECURITY_ATTRIBUTES(), saThread As _
                SECURITY_ATTRIBUTES = New SECURITY_ATTRIBUTES()
            ' The native side reads these size fields, so each must hold Marshal.SizeOf of its own
            ' structure.
            saProcess.nLength = Convert.ToUInt32(Marshal.SizeOf(saProcess))
            saThread.nLength = Convert.ToUInt32(Marshal.SizeOf(saThread))

            Dim si As STARTUPINFO = New STARTUPINFO()
            ' The cb size depends on the field order and types of STARTUPINFO matching the native
            ' layout.
            si.cb = Convert.ToUInt32(Marshal.SizeOf(si))

            '***************************************************** 
            ' Set si.lpDesktop = "winsta0\\default" to cause the  
            ' child process to inherit your service process's Window Station and  
            ' Desktop, meaning you will see the child process's GUI on your screen. 
            ' 
            ' Set si.lpDesktop = "winsta0\\Winlogon" to launch a process which 
            ' can interact with the Winlogon screen (used to display the 
            ' "Press CTRL+ALT+DEL to login" screen).
            ' 
            '*****************************************************  

            si.lpDesktop = Nothing

            ' STARTF_USESHOWWINDOW makes wShowWindow apply. STARTF_FORCEONFEEDBACK shows the busy
            ' cursor while the program starts.
            si.dwFlags = Convert.ToUInt32(STARTF_USESHOWWINDOW Or STARTF_FORCEONFEEDBACK)
            si.wShowWindow = SW_SHOW
            ' Other fields of STARTUPINFO are not currently relevant'
            ' 

            ' Create the process 
            result = CreateProcessAsUser(token, _
                 Nothing, _
                 cmdLine, _
                 saProcess, _
                 saThread, _
                 True, _
                 CREATE_UNICODE_ENVIRONMENT, _
                 envBlock, _
                 Nothing, _
                 si, _
                 pi)

            ' GetLastWin32Error is read right after the call, before another call can overwrite
            ' it.
            If (result = False) Then
                Dim errorCode As Integer = Marshal.GetLastWin32Error()
                Dim message As String = String.Format("CreateProcessAsUser Error: {0}", errorCode)

            End If
            Return result
        End Function

        ''' <summary>  
        ''' Gets the user token from the currently active session 
        ''' </summary> 
        ''' <param name="processId"></param>
        ''' <returns></returns> 
        Private Shared Function GetPrimaryToken(ByVal processId As Integer) As System.IntPtr
            ' Returns IntPtr.Zero on any failure, and Launch checks for that value.
            Dim token As IntPtr = IntPtr.Zero
            Dim primaryToken As IntPtr = IntPtr.Zero
            Dim retVal As Boolean = False
            Dim p As Process = Nothing

            Try
                ' GetProcessById throws ArgumentException when the process has exited since it was
                ' listed.
                p = Process.GetProcessById(processId)
            Catch ex As ArgumentException
                Dim errorMessage As String = String.Format("ProcessID {0} Not Available", processId)

                Return primaryToken
            End Try

            ' Gets impersonation token 
            retVal = OpenProcessToken(p.Handle, TOKEN_DUPLICATE, token)
            If (retVal = True) Then

                ' CreateProcessAsUser accepts only a primary token that has TOKEN_QUERY,
                ' TOKEN_DUPLICATE and TOKEN_ASSIGN_PRIMARY, hence TokenPrimary and these rights.
                Dim sa As SECURITY_ATTRIBUTES = New SECURITY_ATTRIBUTES()
                sa.nLength = Convert.ToUInt32(Marshal.SizeOf(sa))

                ' Convert the impersonation token into Primary token 
                retVal = DuplicateTokenEx(token, _
                     Convert.ToUInt32(TOKEN_ASSIGN_PRIMARY Or TOKEN_DUPLICATE Or TOKEN_QUERY), _
                     sa, _
                     SECURITY_IMPERSONATION_LEVEL.SecurityIdentification, _
                     TOKEN_TYPE.TokenPrimary, _
                      primaryToken)

                If (retVal = False) Then
                    Dim errorMessage As String = String.Format("DuplicateTokenEx Error: {0}", Marshal.GetLastWin32Error())
                End If
            Else
                Dim errorMessage As String = String.Format("OpenProcessToken Error: {0}", Marshal.GetLastWin32Error())

            End If

            Return primaryToken
        End Function


        ''' <summary> 
        ''' Gets an environment block for the given user token 
        ''' </summary> 
        ''' <param name="token">A valid user token</param> 
        ''' <returns>A pointer to an environment block for the user</returns> 
        Private Shared Function GetEnvironmentBlock(ByVal token As IntPtr) As IntPtr
            ' Returns IntPtr.Zero on failure. Passing Zero to CreateProcessAsUser gives the child
            ' the service's own environment.
            Dim envBlock As IntPtr = IntPtr.Zero
            Dim retVal As Boolean = CreateEnvironmentBlock(envBlock, token, False)
            If (retVal = False) Then
                Dim errorMessage As String = String.Format("CreateEnvironmentBlock Error: {0}", Marshal.GetLastWin32Error())
            End If
            Return envBlock
        End Function

        ''' <summary> 
        ''' Launch the application 
        ''' </summary> 
        ''' <param name="appCmdLine">Fully qualified application path</param> 
        Public Shared Function Launch(ByVal appCmdLine As String) As Boolean
            ' Returns False when no explorer process exists, no token is obtained or
            ' CreateProcessAsUser fails. These cases do not throw.
            Dim result As Boolean = False

            ' Aquire a primary user token and then an environment block for the 
            ' user's context. 
            Dim currentAppProcs As System.Diagnostics.Process() = _
              Process.GetProcessesByName("explorer")
            ' -1 means no explorer was found.
            Dim processId As Integer = -1
            ' With several users logged on, the first explorer in the list decides the session.
            ' The list order is not defined.
            If currentAppProcs.Length > 0 Then

                'Windows Explorer is (always?) the first process which is assocated to an user
                processId = currentAppProcs(0).Id
            End If


            ' Only IDs above 1 pass, so the -1 marker stops the launch.
            If (processId > 1) Then
                Dim primaryToken As IntPtr = GetPrimaryToken(processId)

                If Not (primaryToken.Equals(IntPtr.Zero)) Then
                    Dim envBlock As IntPtr = GetEnvironmentBlock(primaryToken)
                    result = LaunchProcessAsUser(appCmdLine, primaryToken, envBlock)
                    ' CreateProcessAsUser copies the environment, so the block can be released
                    ' once the call returns.
                    If Not (envBlock.Equals(IntPtr.Zero)) Then
                        DestroyEnvironmentBlock(envBlock)
                    End If
                End If
            End If

            Return result
        End Function
    End Class

#End Region
#End Region
End Class
