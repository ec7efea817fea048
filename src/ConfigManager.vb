''' <summary>
''' Loads and saves the settings of monitored processes, kept in an XML file under the common
''' application data folder and held in one shared DataSet with a single "Processes" table.
''' refreshDataSet builds that table's columns, constraints and defaults, then fills it from the
''' file, or writes a new file when none exists. getConfig and readConfig both call refreshDataSet
''' first, so the shared DataSet exists before they use it. getConfig turns rows into ProcessConfig
''' values with their runtime counters reset, readConfig returns a detached copy, and saveServices
''' writes a caller's DataSet to disk and then reloads the shared one from that file.
''' </summary>
Public Class ConfigManager
    Public Const processesTable As String = "Processes"
    Public Const fieldProcessName As String = "ProcessName"
    Public Const fieldProcessPath As String = "ProcessPath"
    Public Const fieldTimerValue As String = "TimerValue"
    Public Const fieldMailNotification As String = "MailNotification"
    Public Const fieldRecipientMail As String = "RecipientMail"
    Public Const fieldRestartProcess As String = "RestartProcess"
    Public Const fieldUseFullPath As String = "UseFullPath"
    Public Const fieldMaxTries As String = "MaxTries"
    Public Const fieldProcessStatus As String = "ProcessStatus"
    Public Const fieldIsClickOnceApp As String = "IsClickOnceApp"
    ''' <summary>
    ''' The string value, not the constant's name, becomes the column and XML element name, so
    ''' changing it stops existing files from filling this column.
    ''' </summary>
    Public Const fieldProcessId As String = "fieldProcessId"
    ''' <summary>
    ''' Shared by all callers and Nothing until refreshDataSet first runs.
    ''' </summary>
    Private Shared configDataset As DataSet
    Private Const fileName As String = "Monitoring_config.xml"
    ''' <summary>
    ''' The trailing backslash is needed because settingsFile joins this path and fileName with no
    ''' separator.
    ''' </summary>
    Private Shared settingsPath As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\Sample Vendor\"

    Public Shared ReadOnly tString As Type = Type.GetType("System.String")
    Private Shared ReadOnly tBoolean As Type = Type.GetType("System.Boolean")
    Private Shared ReadOnly tInteger As Type = Type.GetType("System.Int32")

    ''' <summary>
    ''' The first nine fields mirror table columns, and the last four are runtime state that
    ''' getConfigAsStructure resets on every load.
    ''' </summary>
    Public Structure ProcessConfig
        Public name As String
        Public path As String
        Public timer As Integer
        Public isClickOnceApp As Boolean
        Public mailNotification As Boolean
        Public recipientMail As String
        Public restartProcess As Boolean
        Public compareFullPath As Boolean
        Public maxNotRespondTimes As Integer
        Public notRespondTimes As Integer
        Public isRunning As Boolean
        Public restartTried As Boolean
        Public enoughMailsSend As Boolean
    End Structure

    ''' <summary>
    ''' Both refreshDataSet and saveServices call this before touching the file, so reads and writes
    ''' never fail on a missing folder.
    ''' </summary>
    Private Shared Sub checkPathExists()
        If Not My.Computer.FileSystem.DirectoryExists(settingsPath) Then
            My.Computer.FileSystem.CreateDirectory(settingsPath)
        End If
    End Sub

    Private Shared Function settingsFile() As String
        Return settingsPath + fileName
    End Function

    ''' <summary>
    ''' Writes the caller's rows to the file, then clears and rereads the shared DataSet, so later
    ''' getConfig calls see the saved rows under the existing schema. Only ConstraintException is
    ''' caught, and any other exception reaches the caller.
    ''' </summary>
    Public Shared Sub saveServices(ByVal data As DataSet)
        checkPathExists()

        If Not String.IsNullOrEmpty(settingsFile) Then
            Try
                data.WriteXml(settingsFile)
                configDataset.Clear()
                configDataset.ReadXml(settingsFile)
            Catch e As ConstraintException
                MsgBox("Konnte nicht speichern, da das Datenformat nicht valide ist: " + e.Message)
            End Try
        Else
            MsgBox("Konnte nicht speichern, da der Pfad zur XML-Datei nicht gesetzt ist.")
        End If
    End Sub

    Public Shared Function getConfig() As List(Of ProcessConfig)
        refreshDataSet()
        Return getConfigAsStructure(configDataset.Tables(processesTable).Select)
    End Function

    ''' <summary>
    ''' A null cell falls back to a fixed value, and the others are converted implicitly to the
    ''' field type. For example, a null TimerValue gives timer 1200, but a null MaxTries gives 0,
    ''' not the column default of 5, which only applies to rows the table creates itself.
    ''' </summary>
    Private Shared Function getConfigAsStructure(ByRef selectedRows As DataRow()) As List(Of ProcessConfig)
        Dim setting As ProcessConfig
        Dim result As New List(Of ProcessConfig)

        For Each rowObject As DataRow In selectedRows
            setting = New ProcessConfig
            setting.name = If(IsDBNull(rowObject(fieldProcessName)), "", rowObject(fieldProcessName))
            setting.path = If(IsDBNull(rowObject(fieldProcessPath)), "", rowObject(fieldProcessPath))
            setting.timer = If(IsDBNull(rowObject(fieldTimerValue)), 1200, rowObject(fieldTimerValue))
            setting.isClickOnceApp = If(IsDBNull(rowObject(fieldIsClickOnceApp)), False, rowObject(fieldIsClickOnceApp))
            setting.mailNotification = If(IsDBNull(rowObject(fieldMailNotification)), False, rowObject(fieldMailNotification))
            setting.recipientMail = If(IsDBNull(rowObject(fieldRecipientMail)), "", rowObject(fieldRecipientMail))
            setting.restartProcess = If(IsDBNull(rowObject(fieldRestartProcess)), False, rowObject(fieldRestartProcess))
            setting.compareFullPath = If(IsDBNull(rowObject(fieldUseFullPath)), False, rowObject(fieldUseFullPath))
            setting.maxNotRespondTimes = If(IsDBNull(rowObject(fieldMaxTries)), 0, rowObject(fieldMaxTries))

            ' The counters restart on each call, so a caller that reloads through getConfig loses
            ' any counts it had built up.
            setting.notRespondTimes = 0
            setting.isRunning = True
            setting.enoughMailsSend = False
            setting.restartTried = False
            result.Add(setting)
        Next

        Return result
    End Function

    Private Shared Sub refreshDataSet()
        checkPathExists()


        ' Once the DataSet exists and the file is present, nothing is reread, so edits made to the
        ' file elsewhere are only seen after saveServices reloads it. If the file is deleted, the
        ' schema is rebuilt and a new file is written.
        If Not IsNothing(configDataset) AndAlso My.Computer.FileSystem.FileExists(settingsFile) Then
            Return
        End If

        Dim myTable As New DataTable(processesTable)
        myTable.Columns.Add(fieldProcessId, tInteger)
        myTable.Columns.Add(fieldProcessName, tString)
        myTable.Columns.Add(fieldProcessPath, tString)
        myTable.Columns.Add(fieldTimerValue, tInteger)
        myTable.Columns.Add(fieldMailNotification, tBoolean)
        myTable.Columns.Add(fieldRecipientMail, tString)
        myTable.Columns.Add(fieldRestartProcess, tBoolean)
        myTable.Columns.Add(fieldUseFullPath, tBoolean)
        myTable.Columns.Add(fieldMaxTries, tInteger)
        myTable.Columns.Add(fieldProcessStatus, tString)
        myTable.Columns.Add(fieldIsClickOnceApp, tBoolean)

        ' Replaces the previous DataSet, so copies already returned by readConfig stay unchanged.
        configDataset = New DataSet
        configDataset.Tables.Add(myTable)

        ' New rows get ids counting up from 1, and the id must be present and distinct across
        ' rows.
        myTable.Columns(fieldProcessId).Unique = True
        myTable.Columns(fieldProcessId).AutoIncrement = True
        myTable.Columns(fieldProcessId).AutoIncrementSeed = 1
        myTable.Columns(fieldProcessId).AllowDBNull = False

        myTable.Columns(fieldProcessName).Unique = False
        myTable.Columns(fieldProcessPath).Unique = False

        myTable.Columns(fieldProcessName).AllowDBNull = False
        myTable.Columns(fieldProcessPath).AllowDBNull = False

        myTable.Columns(fieldProcessName).DefaultValue = "Prozessname"
        myTable.Columns(fieldProcessPath).DefaultValue = ""
        myTable.Columns(fieldTimerValue).DefaultValue = 1200
        myTable.Columns(fieldMaxTries).DefaultValue = 5
        myTable.Columns(fieldMailNotification).DefaultValue = False
        myTable.Columns(fieldRecipientMail).DefaultValue = ""
        myTable.Columns(fieldRestartProcess).DefaultValue = False
        myTable.Columns(fieldUseFullPath).DefaultValue = False
        myTable.Columns(fieldProcessStatus).DefaultValue = ""
        myTable.Columns(fieldIsClickOnceApp).DefaultValue = False

        ' With no file, createDefaultData writes the still-empty table, so the next call finds the
        ' file and returns early.
        If Not My.Computer.FileSystem.FileExists(settingsFile) Then
            configDataset = createDefaultData(configDataset)
        Else
            Try
                ' ReadXml fills the table under the schema built above. A ConstraintException,
                ' such as a duplicate id or a missing name, is reported and the load stops there.
                configDataset.ReadXml(settingsFile)
            Catch e As ConstraintException
                MsgBox("System.Data.ConstraintException aufgetreten: " + Environment.NewLine + "Die Konfiguration konnte nicht geladen werden, da die Konfigurationsdatei '" + settingsFile + "' keine validen Daten enthält:" + e.Message)
            End Try
        End If

        For Each rowConfig As DataRow In myTable.Rows
            If IsDBNull(rowConfig(fieldProcessId)) Then
                rowConfig(fieldProcessId) = DateTime.Now.Ticks
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the same DataSet it was given. Unlike refreshDataSet, it reports any exception
    ''' thrown while reading, not just constraint errors.
    ''' </summary>
    Private Shared Function createDefaultData(ByRef Data As DataSet) As DataSet
        checkPathExists()

        If My.Computer.FileSystem.FileExists(settingsFile) Then
            Try
                Data.ReadXml(settingsFile)
            Catch e As Exception
                MsgBox(" Die XML-Datei " + settingsFile + " konnte nicht ausgewertet werden: " + Environment.NewLine + e.Message)
            End Try

        Else
            'Save settings file to disk  
            Data.WriteXml(settingsFile)
        End If

        Return Data
    End Function
    ''' <summary>
    ''' The copy carries both schema and rows, so callers can edit it freely, and the changes only
    ''' reach the shared state when passed to saveServices.
    ''' </summary>
    Public Shared Function readConfig() As DataSet
        refreshDataSet()

        Return configDataset.Copy
    End Function
End Class
