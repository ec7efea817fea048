''' <summary>
''' Checks what OnStart and OnStop leave behind at fixed paths under the common application data
''' folder. After the settings file is deleted, starting the service recreates it and writes exactly
''' two event entries. Stopping adds one more entry, and the last line of log.txt must be "
''' Programmstart". The second test moves the log folder aside so the log write fails, and it
''' expects the newest event entry to be an error. The folder is moved back in Finally even when an
''' assertion fails.
''' </summary>
Public Class ServiceTests
    Private ReadOnly settingsFile As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Sample Vendor\Monitoring_config.xml"
    Private ReadOnly logFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\VELNEVIA Software\Logs"

    <Fact>
    Public Sub StartWritesItsEntriesTheSettingsFileAndTheLogFileAndStopWritesItsEntry()
        File.Delete(settingsFile)
        Directory.CreateDirectory(logFolder)
        Dim service As MonitorService = StartService()

        Assert.True(File.Exists(settingsFile))
        Assert.Equal({"Das Log wurde initialisiert", "Die Konfiguration wurde neu geladen."}, EventMessages())
        CallService(service, "OnStop")
        Assert.Equal("Der Dienst wird gestoppt", EventMessages().Last())
        Assert.Equal(" Programmstart", File.ReadAllLines(logFolder & "\log.txt").Last())
    End Sub

    <Fact>
    Public Sub StartWithoutLogsFolderWritesAnErrorEntry()
        Dim moved As String = logFolder & ".moved"
        If Directory.Exists(logFolder) Then Directory.Move(logFolder, moved)
        Try
            StartService()

            Dim last As EventLogEntry = New EventLog("Application").Entries.Cast(Of EventLogEntry)().Last()
            Assert.Equal(EventLogEntryType.Error, last.EntryType)
            Assert.StartsWith("In die Logdatei konnte nicht geschrieben werden.", last.Message)
        Finally
            If Directory.Exists(moved) Then Directory.Move(moved, logFolder)
        End Try
    End Sub
End Class
