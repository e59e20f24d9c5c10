Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' The process manager's task queue: what it queues from ValbeRo.dat (recurring minutes, fixed
''' times, weekday flags, inactive tasks and connections left out), the next run queued after a
''' timer run, and Clear Log.
''' </summary>
<Xunit.Collection("SettingsFile")>
Public Class TaskQueueTests

    ''' <summary>
    ''' The ExecuteTimeOption values that AddTask stores for recurring and fixed-time tasks.
    ''' </summary>
    Private Const FRecurring As String = "Recurring"
    Private Const FFixedTime As String = "Fixed Time"

    ''' <summary>
    ''' Adds a row, and any column it lacks, to the named table of the settings data set.
    ''' </summary>
    Private Shared Sub AddRow(paramDataSet As DataSet, paramTable As String, ParamArray paramPairs As Object())
        ' The table is created on first use; each column takes the type of the first value written
        ' to it.
        Dim dtTable As DataTable = If(paramDataSet.Tables(paramTable), paramDataSet.Tables.Add(paramTable))
        ' Pairs are name then value, so an odd count throws, and a Nothing value throws on
        ' GetType.
        For i As Integer = 0 To paramPairs.Length - 1 Step 2
            If Not dtTable.Columns.Contains(CStr(paramPairs(i))) Then dtTable.Columns.Add(CStr(paramPairs(i)), paramPairs(i + 1).GetType())
        Next
        Dim drNew As DataRow = dtTable.NewRow()
        For i As Integer = 0 To paramPairs.Length - 1 Step 2
            drNew(CStr(paramPairs(i))) = paramPairs(i + 1)
        Next
        dtTable.Rows.Add(drNew)
    End Sub

    ''' <summary>
    ''' A task as the setup screen stores it; paramDays Nothing means ExecuteDaily.
    ''' </summary>
    Private Shared Sub AddTask(paramDataSet As DataSet, paramConnectionID As String, paramTaskID As String, paramTaskType As String, paramOption As String,
                               paramMinutes As Integer, paramDays As DayOfWeek(), Optional paramActive As String = "Y")
        ' Every flag is written as "Y" or "N"; ExecuteDaily is "Y" only when paramDays is Nothing.
        Dim myPairs As New List(Of Object) From {"AcDBConnectionID", paramConnectionID, "AcTaskID", paramTaskID, "TaskType", paramTaskType, "TaskDescription", paramTaskID,
            "CustomScripts", String.Empty, "IsActiveTask", paramActive, "ExecuteTimeOption", paramOption, "ExecuteRecurringInMinutes", paramMinutes,
            "ExecuteDaily", If(paramDays Is Nothing, "Y", "N")}
        ' One column per weekday, named from DayOfWeek, e.g. {Monday} gives ExecuteMonday "Y" and
        ' the six others "N".
        For Each myDay As DayOfWeek In [Enum].GetValues(GetType(DayOfWeek))
            myPairs.Add("Execute" & myDay.ToString())
            myPairs.Add(If(paramDays IsNot Nothing AndAlso paramDays.Contains(myDay), "Y", "N"))
        Next
        AddRow(paramDataSet, "AcTask", myPairs.ToArray())
    End Sub

    Private Shared Sub AddFixTime(paramDataSet As DataSet, paramConnectionID As String, paramTaskID As String, paramTime As TimeSpan, Optional paramActive As String = "Y")
        ' A new GUID keeps several fix times of one task distinct; the date 2000-01-01 only
        ' carries the time of day.
        AddRow(paramDataSet, "AcTaskFixTime", "AcDBConnectionID", paramConnectionID, "AcTaskID", paramTaskID, "AcTaskFixTimeID", Guid.NewGuid().ToString(),
               "FixTime", New Date(2000, 1, 1).Add(paramTime), "IsActiveFixTime", paramActive)
    End Sub

    Private Shared Function NewSettings(paramConnectionString As String) As DataSet
        Dim dsSettings As New DataSet("dsMaster")
        ' C1 is active and C2 inactive; different database names show which connection a queue row
        ' came from.
        AddRow(dsSettings, "AcDBConnection", "AcDBConnectionID", "C1", "AcDBConnectionName", "Main", "IsActive", "Y", "DBConnectionString", paramConnectionString, "DBDatabaseName", "DB1")
        AddRow(dsSettings, "AcDBConnection", "AcDBConnectionID", "C2", "AcDBConnectionName", "Old", "IsActive", "N", "DBConnectionString", paramConnectionString, "DBDatabaseName", "DB2")
        Return dsSettings
    End Function

    ''' <summary>
    ''' Opens the Process Manager on the settings file, as the ribbon's Process Manager does, and
    ''' returns its task processor.
    ''' </summary>
    Private Shared Function OpenProcessManager(paramSettings As DataSet, paramFile As String) As dpm20030ProcessManager
        ' Writing the schema keeps the column types when the file is read back.
        paramSettings.WriteXml(paramFile, XmlWriteMode.WriteSchema)
        ' The file is set on the shared instance before the form is constructed, so the manager
        ' loads these settings.
        SmartClientEmbeddedDB.Instance().DatasetFile = paramFile
        Dim frmManager As New dpm20030ProcessManager()
        ' Showing the form builds the queue; the caller owns the returned form and disposes it.
        frmManager.Show()
        Return frmManager
    End Function

    Private Shared Function GetProcessor(paramManager As dpm20030ProcessManager) As SmartTaskProcessor
        ' Single throws unless exactly one task processor sits across all tab pages.
        Return paramManager.xtcMaster.TabPages.Cast(Of TabPage)().SelectMany(Function(p) p.Controls.OfType(Of SmartTaskProcessor)()).Single()
    End Function

    Private Shared Function QueueRows(paramProcessor As SmartTaskProcessor, paramTaskID As String, Optional paramProcessed As String = "N") As DataRow()
        ' Rows are sorted by TaskTime; IsProcessed defaults to "N", the pending rows.
        Return paramProcessor.dsTaskQueue.Tables("TaskQueue").Select(String.Format("AcTaskID = '{0}' AND IsProcessed = '{1}'", paramTaskID, paramProcessed), "TaskTime")
    End Function

    ''' <summary>
    ''' A fixed time is queued at its next occurrence: today if still to come, else tomorrow.
    ''' </summary>
    Private Shared Sub AssertNextOccurrence(paramTime As TimeSpan, paramQueued As Object, paramFrom As DateTime)
        Dim dtQueued As DateTime = CDate(paramQueued)
        Assert.Equal(paramTime, dtQueued.TimeOfDay)
        ' The queued time must fall within one day after paramFrom.
        Assert.InRange(dtQueued, paramFrom, paramFrom.AddDays(1))
    End Sub

    ''' <summary>
    ''' Keeps only hours, minutes and seconds, so the date is dropped and no fractional seconds
    ''' remain.
    ''' </summary>
    Private Shared Function TimeOfDayIn(paramMinutes As Double) As TimeSpan
        Dim dtAt As DateTime = Now.AddMinutes(paramMinutes)
        Return New TimeSpan(dtAt.Hour, dtAt.Minute, dtAt.Second)
    End Function

    ''' <summary>
    ''' Once the listener stops, nothing listens on the port, so connecting there fails quickly.
    ''' </summary>
    Private Shared Function ClosedLocalPort() As Integer
        Dim myListener As New TcpListener(IPAddress.Loopback, 0)
        myListener.Start()
        Dim intPort As Integer = DirectCast(myListener.LocalEndpoint, IPEndPoint).Port
        myListener.Stop()
        Return intPort
    End Function

    <Fact>
    Public Sub ProcessManager_QueuesActiveTasksOfActiveConnections_ByRecurringMinutesFixedTimesAndWeekdays()
        Dim myToday As DayOfWeek = Today.DayOfWeek
        Dim myOtherDays As DayOfWeek() = [Enum].GetValues(GetType(DayOfWeek)).Cast(Of DayOfWeek)().Where(Function(d) d <> myToday).ToArray()
        ' Times one hour ahead and one hour back give one fix time still to come today and one
        ' already past.
        Dim tsLater As TimeSpan = TimeOfDayIn(60), tsEarlier As TimeSpan = TimeOfDayIn(-60)
        Dim dsSettings As DataSet = NewSettings("Data Source=localhost;Initial Catalog=DB1")
        AddTask(dsSettings, "C1", "R30", "Post Pending Cash Sales", FRecurring, 30, Nothing)
        AddTask(dsSettings, "C1", "RToday", "Post Pending Cash Sales", FRecurring, 15, {myToday})
        AddTask(dsSettings, "C1", "ROtherDays", "Post Pending Cash Sales", FRecurring, 15, myOtherDays)
        AddTask(dsSettings, "C1", "RInactive", "Post Pending Cash Sales", FRecurring, 15, Nothing, "N")
        AddTask(dsSettings, "C2", "RInactiveConnection", "Post Pending Cash Sales", FRecurring, 15, Nothing)
        AddTask(dsSettings, "C1", "FDaily", "Post Pending Cash Sales", FFixedTime, 0, Nothing)
        AddFixTime(dsSettings, "C1", "FDaily", tsLater)
        AddFixTime(dsSettings, "C1", "FDaily", tsEarlier)
        ' An inactive fix time must add no queue row.
        AddFixTime(dsSettings, "C1", "FDaily", TimeOfDayIn(90), "N")
        AddTask(dsSettings, "C1", "FToday", "Post Pending Cash Sales", FFixedTime, 0, {myToday})
        AddFixTime(dsSettings, "C1", "FToday", tsEarlier)
        AddTask(dsSettings, "C1", "FOtherDays", "Post Pending Cash Sales", FFixedTime, 0, myOtherDays)
        AddFixTime(dsSettings, "C1", "FOtherDays", tsLater)
        Dim strFile As String = Path.Combine(Path.GetTempPath(), "ValbeRo-" & Guid.NewGuid().ToString("N") & ".dat")

        Dim dtFrom As DateTime = Now
        Using frmManager As dpm20030ProcessManager = OpenProcessManager(dsSettings, strFile)
            Dim dtTo As DateTime = Now
            Dim myProcessor As SmartTaskProcessor = GetProcessor(frmManager)
            myProcessor.tmrTaskExecutor.Enabled = False

            ' R30 1 + RToday 1 + FDaily 2 (its inactive time left out) + FToday 1 = 5 rows.
            Assert.Equal(5, myProcessor.dsTaskQueue.Tables("TaskQueue").Rows.Count)
            Dim drR30 As DataRow = Assert.Single(QueueRows(myProcessor, "R30"))
            ' The queue is built while the form opens, so the time lies 30 minutes after a moment
            ' between dtFrom and dtTo.
            Assert.InRange(CDate(drR30("TaskTime")), dtFrom.AddMinutes(30), dtTo.AddMinutes(30))
            Assert.Equal("Data Source=localhost;Initial Catalog=DB1", drR30("DBConnectionString"))
            Assert.Equal("DB1", drR30("DBDatabaseName"))
            Assert.InRange(CDate(Assert.Single(QueueRows(myProcessor, "RToday"))("TaskTime")), dtFrom.AddMinutes(15), dtTo.AddMinutes(15))
            Assert.Empty(QueueRows(myProcessor, "ROtherDays"))
            Assert.Empty(QueueRows(myProcessor, "RInactive"))
            Assert.Empty(QueueRows(myProcessor, "RInactiveConnection"))

            Dim drFDaily As DataRow() = QueueRows(myProcessor, "FDaily")
            Assert.Equal(2, drFDaily.Length)
            ' tsLater is queued today and tsEarlier tomorrow, both within a day of dtFrom.
            AssertNextOccurrence(tsLater, drFDaily.Single(Function(r) CDate(r("TaskTime")).TimeOfDay = tsLater)("TaskTime"), dtFrom)
            AssertNextOccurrence(tsEarlier, drFDaily.Single(Function(r) CDate(r("TaskTime")).TimeOfDay = tsEarlier)("TaskTime"), dtFrom)
            ' Only today is selected, so a time already past today waits a week.
            Assert.Equal(Today.AddDays(7).Add(tsEarlier), CDate(Assert.Single(QueueRows(myProcessor, "FToday"))("TaskTime")))
            ' Today's flag is off, so this task gets no row even though its time is still to come
            ' today.
            Assert.Empty(QueueRows(myProcessor, "FOtherDays"))
        End Using
        File.Delete(strFile)
    End Sub

    <Fact>
    Public Sub TimerRun_QueuesTheNextRun_AndClearLogDropsTheFinishedRows()
        ' 0.05 minutes is 3 seconds, so F's first fix time comes due shortly after the form opens.
        Dim tsDue As TimeSpan = TimeOfDayIn(0.05), tsLater As TimeSpan = TimeOfDayIn(60)
        ' With nothing on that port, each task's database work fails fast and is logged.
        Dim dsSettings As DataSet = NewSettings(String.Format("Data Source=localhost,{0};Initial Catalog=DB1;User ID=u;Password=p;Connect Timeout=3", ClosedLocalPort()))
        AddTask(dsSettings, "C1", "R", SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Post_Pending_Cash_Sales), FRecurring, 30, Nothing)
        ' An asynchronous task type, run through DoTaskAsync.
        AddTask(dsSettings, "C1", "F", SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SSP_FILE_SYNC), FFixedTime, 0, Nothing)
        AddFixTime(dsSettings, "C1", "F", tsDue)
        AddFixTime(dsSettings, "C1", "F", tsLater)
        Dim strFile As String = Path.Combine(Path.GetTempPath(), "ValbeRo-" & Guid.NewGuid().ToString("N") & ".dat")
        ' Creating the form installs a Windows Forms synchronization context on this thread;
        ' restoring it in Finally keeps it from leaking into later tests.
        Dim mySavedContext As SynchronizationContext = SynchronizationContext.Current

        Try
            Using frmManager As dpm20030ProcessManager = OpenProcessManager(dsSettings, strFile)
                Dim myProcessor As SmartTaskProcessor = GetProcessor(frmManager)
                ' R has one row, and F has one for each of its two fix times.
                Assert.Equal(3, myProcessor.dsTaskQueue.Tables("TaskQueue").Rows.Count)
                ' The recurring task's time has come.
                QueueRows(myProcessor, "R")(0)("TaskTime") = Now.AddMinutes(-1)

                Dim dtDeadline As DateTime = Now.AddSeconds(40)
                ' DoEvents lets the form's timer and queued UI work run on this thread; the
                ' 40-second deadline stops a hang if a task never finishes.
                Do While (QueueRows(myProcessor, "R", "Y").Length = 0 OrElse QueueRows(myProcessor, "F", "Y").Length = 0) AndAlso Now < dtDeadline
                    Application.DoEvents()
                    Thread.Sleep(20)
                Loop
                Dim dtRun As DateTime = Now
                ' Stopping the timer keeps further runs from changing the queue during the checks.
                myProcessor.tmrTaskExecutor.Enabled = False

                Assert.Single(QueueRows(myProcessor, "R", "Y"))
                ' The next run is queued 30 minutes after R ran, and it ran shortly before dtRun.
                Assert.InRange(CDate(Assert.Single(QueueRows(myProcessor, "R"))("TaskTime")), dtRun.AddMinutes(29), dtRun.AddMinutes(30))
                Assert.Equal(tsDue, CDate(Assert.Single(QueueRows(myProcessor, "F", "Y"))("TaskTime")).TimeOfDay)
                ' The later fixed time waits for its own time; the one that ran is queued for tomorrow.
                Dim drFPending As DataRow() = QueueRows(myProcessor, "F")
                Assert.Equal(2, drFPending.Length)
                AssertNextOccurrence(tsLater, drFPending.Single(Function(r) CDate(r("TaskTime")).TimeOfDay = tsLater)("TaskTime"), dtRun)
                ' The fix time that ran is queued again at the same time tomorrow.
                Assert.Equal(Today.AddDays(1).Add(tsDue), CDate(drFPending.Single(Function(r) CDate(r("TaskTime")).TimeOfDay = tsDue)("TaskTime")))
                Assert.Contains("Database: DB1", myProcessor.mmErrorLog.Text)
                Assert.Contains("Task: Post Pending Cash Sales end", myProcessor.mmProcessLog.Text)

                ' Clear Log empties both logs and drops only processed rows; the three pending
                ' rows stay (R's next run, F's later time, F's time tomorrow).
                myProcessor.btnClearLog.PerformClick()
                Assert.Equal(String.Empty, myProcessor.mmProcessLog.Text)
                Assert.Equal(String.Empty, myProcessor.mmErrorLog.Text)
                Assert.Empty(myProcessor.dsTaskQueue.Tables("TaskQueue").Select("IsProcessed = 'Y'"))
                Assert.Equal(3, myProcessor.dsTaskQueue.Tables("TaskQueue").Rows.Count)
            End Using
        Finally
            SynchronizationContext.SetSynchronizationContext(mySavedContext)
            File.Delete(strFile)
        End Try
    End Sub

End Class
