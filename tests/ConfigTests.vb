''' <summary>
''' Checks how ConfigManager turns the settings file into process entries. The first test saves one
''' entry and then adds a row to a fresh readConfig result without saving it, so getConfig returning
''' only the saved row shows that readConfig's DataSet is not the live settings. The second test
''' saves a row whose fields are DBNull and checks each fallback: a timer of 1200, an empty
''' recipient, zero tries, and every flag false.
''' </summary>
Public Class ConfigTests

    <Fact>
    Public Sub ReadConfigGivesACopyAndSaveServicesIsWhatGetConfigReturns()
        Dim settings As DataSet = EmptySettings()
        Entry(settings, "montest-saved", "/tmp/montest-saved")
        ConfigManager.saveServices(settings)

        Entry(ConfigManager.readConfig(), "montest-unsaved")
        Dim entries As List(Of ConfigManager.ProcessConfig) = ConfigManager.getConfig()
        Assert.Equal("montest-saved", entries.Single().name)
        Assert.Equal("/tmp/montest-saved", entries.Single().path)
        Assert.Equal(1000, entries.Single().timer)
    End Sub

    <Fact>
    Public Sub EmptyFieldsComeBackWithTheirFallbacks()
        Dim settings As DataSet = EmptySettings()
        Dim row As DataRow = Entry(settings, "montest-empty")
        For Each field As String In {ConfigManager.fieldTimerValue, ConfigManager.fieldMailNotification, ConfigManager.fieldRecipientMail, ConfigManager.fieldRestartProcess, ConfigManager.fieldUseFullPath, ConfigManager.fieldMaxTries, ConfigManager.fieldIsClickOnceApp}
            row(field) = DBNull.Value
        Next
        ConfigManager.saveServices(settings)

        Dim config As ConfigManager.ProcessConfig = ConfigManager.getConfig().Single()
        Assert.Equal(1200, config.timer)
        Assert.Equal("", config.recipientMail)
        Assert.Equal(0, config.maxNotRespondTimes)
        Assert.False(config.mailNotification Or config.restartProcess Or config.compareFullPath Or config.isClickOnceApp)
    End Sub
End Class
