''' <summary>
''' Calls IsAppRunning on a fresh MonitorService for each check, so any count between checks lives
''' only in the returned ProcessConfig, which the tests feed back in. Watched processes are copies
''' of sleep, named so that ProcessName matches the entry. A name match or, with the full-path flag,
''' a path match counts as running. Because every check under Mono counts as not responding, a
''' max-tries value of 3 lets the process survive two checks and ends it on the third. An empty
''' value ends it on the seventh, and the counter then returns to 0. DoKill ends a matched process
''' at once.
''' </summary>
Public Class WatchTests

    Private Function Watch(ByVal entry As ConfigManager.ProcessConfig, Optional ByVal action As MonitorService.eActionState = MonitorService.eActionState.DoNothing) As ConfigManager.ProcessConfig
        Return New MonitorService().IsAppRunning(entry, action)
    End Function

    <Fact>
    Public Sub FindsARunningProcessByNameAndByFullPathAndMissesAMissingOne()
        Dim watched As Process = StartWatched("montest-found")
        Try
            Dim settings As DataSet = EmptySettings()
            Entry(settings, "montest-found")
            Entry(settings, "other-name", watched.StartInfo.FileName)(ConfigManager.fieldUseFullPath) = True
            Entry(settings, "montest-missing")
            ConfigManager.saveServices(settings)
            Dim entries As List(Of ConfigManager.ProcessConfig) = ConfigManager.getConfig()

            Assert.True(Watch(entries(0)).isRunning)
            Assert.True(Watch(entries(1)).isRunning)
            Assert.False(Watch(entries(2)).isRunning)
        Finally
            watched.Kill()
        End Try
    End Sub

    ''' <summary>
    ''' Under Mono every check of a matched process counts as not responding.
    ''' </summary>
    <Fact>
    Public Sub KillsAtMaxTriesOrAtSevenWhenMaxTriesIsEmpty()
        Dim settings As DataSet = EmptySettings()
        Entry(settings, "montest-three")(ConfigManager.fieldMaxTries) = 3
        Entry(settings, "montest-seven")(ConfigManager.fieldMaxTries) = DBNull.Value
        ConfigManager.saveServices(settings)

        For Each entry As ConfigManager.ProcessConfig In ConfigManager.getConfig()
            Dim watched As Process = StartWatched(entry.name)
            Dim limit As Integer = If(entry.name = "montest-three", 3, 7)
            For check As Integer = 1 To limit - 1
                entry = Watch(entry)
                Assert.False(watched.WaitForExit(200))
            Next
            entry = Watch(entry)
            Assert.True(watched.WaitForExit(5000))
            Assert.Equal(0, entry.notRespondTimes)
        Next
    End Sub

    <Fact>
    Public Sub DoKillEndsTheMatchedProcess()
        Dim watched As Process = StartWatched("montest-kill")
        Dim entry As New ConfigManager.ProcessConfig With {.name = "montest-kill"}

        Assert.True(Watch(entry, MonitorService.eActionState.DoKill).isRunning)
        Assert.True(watched.WaitForExit(5000))
    End Sub
End Class
