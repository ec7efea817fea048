''' <summary>
''' Checks that custom command 131 leaves the service's timers alone, since the very same timer
''' object stays, while 130 stops the old timer and builds one timer per entry from the newly saved
''' file. Each interval is the timer value times 60000 ms, so a value of 2 gives 120000. The reload
''' message must appear twice, once from OnStart and once from the reload.
''' </summary>
Public Class ReloadTests

    <Fact>
    Public Sub Command130RebuildsTheTimersFromTheSavedFile()
        Dim settings As DataSet = EmptySettings()
        Entry(settings, "montest-old")
        Dim service As MonitorService = StartService(settings)
        Try
            Dim oldTimer As Timers.Timer = ServiceTimers(service).Keys.Single()

            settings = EmptySettings()
            Entry(settings, "montest-a")(ConfigManager.fieldTimerValue) = 2
            Entry(settings, "montest-b")(ConfigManager.fieldTimerValue) = 3
            ConfigManager.saveServices(settings)
            CallService(service, "OnCustomCommand", 131)
            Assert.Same(oldTimer, ServiceTimers(service).Keys.Single())

            CallService(service, "OnCustomCommand", 130)
            Assert.False(oldTimer.Enabled)
            Assert.Equal({"montest-a 120000", "montest-b 180000"}, ServiceTimers(service).Select(Function(timer) timer.Value.name & " " & timer.Key.Interval).OrderBy(Function(line) line))
            Assert.Equal(2, EventMessages().Where(Function(message) message = "Die Konfiguration wurde neu geladen.").Count())
        Finally
            CallService(service, "OnStop")
        End Try
    End Sub
End Class
