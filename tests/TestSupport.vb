' Settings and the event log are shared state, so no two tests run at the same time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives the service as its host does, and reads what it leaves in the settings file and the event log.
''' </summary>
Module TestSupport

    Public Function CallService(ByVal service As MonitorService, ByVal name As String, ParamArray args() As Object) As Object
        Return GetType(MonitorService).GetMethod(name, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic).Invoke(service, args)
    End Function

    Public Function ServiceTimers(ByVal service As MonitorService) As Concurrent.ConcurrentDictionary(Of Timers.Timer, ConfigManager.ProcessConfig)
        Return GetType(MonitorService).GetField("timers", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(service)
    End Function

    ''' <summary>
    ''' Starts the service on an empty event log, with the given entries saved to the settings file
    ''' first, or with the settings file as it is.
    ''' </summary>
    Public Function StartService(Optional ByVal settings As DataSet = Nothing) As MonitorService
        If Not IsNothing(settings) Then ConfigManager.saveServices(settings)
        If EventLog.Exists("Application") Then EventLog.Delete("Application")
        Dim service As New MonitorService()
        CallService(service, "OnStart", New Object() {New String() {}})
        Return service
    End Function

    ''' <summary>
    ''' The current settings with no entries; Entry adds one that the test fills in.
    ''' </summary>
    Public Function EmptySettings() As DataSet
        Dim settings As DataSet = ConfigManager.readConfig()
        settings.Tables(ConfigManager.processesTable).Rows.Clear()
        Return settings
    End Function

    Public Function Entry(ByVal settings As DataSet, ByVal name As String, Optional ByVal path As String = "") As DataRow
        Dim row As DataRow = settings.Tables(ConfigManager.processesTable).Rows.Add()
        row(ConfigManager.fieldProcessName) = name
        row(ConfigManager.fieldProcessPath) = path
        row(ConfigManager.fieldTimerValue) = 1000
        Return row
    End Function

    Public Function EventMessages() As List(Of String)
        Return New EventLog("Application").Entries.Cast(Of EventLogEntry)().Select(Function(e) e.Message).ToList()
    End Function

    ''' <summary>
    ''' A sleeping process whose executable, and so its ProcessName, has the given name.
    ''' </summary>
    Public Function StartWatched(ByVal name As String) As Process
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), name)
        File.Copy("/bin/sleep", path, True)
        Return Process.Start(path, "600")
    End Function
End Module
