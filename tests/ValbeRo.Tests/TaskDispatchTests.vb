Imports System.Collections.Generic
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports System.Threading

''' <summary>
''' Every task type that the setup offers reaches its code: a queued task runs from the processor's
''' queue to its SmartSyncManager.DoProcess_* code, by timer and by Execute Selected Task, and no two
''' task types share the string that the setup list stores.
''' </summary>
Public Class TaskDispatchTests

    ''' <summary>
    ''' Setup strings with no task code in this version (README, offered but not implemented).
    ''' </summary>
    Private Shared ReadOnly FNotImplemented As String() = {"Sync Customer Shipping Address", "EINVOICE_DOCUMENTS_CANCEL"}

    Private Shared Sub DoInvoke(paramProcessor As SmartTaskProcessor, paramMethod As String, ParamArray paramArgs As Object())
        GetType(SmartTaskProcessor).GetMethod(paramMethod, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(paramProcessor, paramArgs)
    End Sub

    <Fact>
    Public Sub JoinedTaskType_RunsFromQueueToItsDoProcess_ByTimerAndByExecuteSelectedTask()
        ' A fresh loopback server per test gives the processor a database whose every query fails
        ' with a message naming the query, so the log text shows which procedure the task code
        ' reached.
        Using myServer As New LoopbackDatabaseServer()
            ' Pooling=false makes each open use its own socket to this server, and Connect
            ' Timeout=5 bounds the wait if the handshake stalls.
            Dim strConnection As String = String.Format("Data Source=127.0.0.1,{0};User ID=test;Password=test;Connect Timeout=5;Pooling=false", myServer.Port)
            Using myProcessor As New SmartTaskProcessor()
                ' With the timer off, tasks run only when the test invokes DoTask or
                ' DoTaskByManual, so the log holds just those runs.
                myProcessor.tmrTaskExecutor.Enabled = False

                Dim drConnection As DataRow = myProcessor.dsMaster.Tables("AcDBConnection").NewRow()
                drConnection("AcDBConnectionID") = "C1"
                drConnection("IsActive") = "Y"
                drConnection("DBConnectionString") = strConnection
                drConnection("DBDatabaseName") = "TESTDB"
                myProcessor.dsMaster.Tables("AcDBConnection").Rows.Add(drConnection)
                Dim drTask As DataRow = myProcessor.dsMaster.Tables("AcTask").NewRow()
                drTask("AcDBConnectionID") = "C1"
                drTask("AcTaskID") = "T1"
                ' TaskType holds the string form, the same text the setup list stores, so dispatch
                ' is tested from the stored string back to the task code.
                drTask("TaskType") = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.AUTO_VOID_ALL_EXPIRED_PO)
                drTask("ExecuteRecurringInMinutes") = 0
                myProcessor.dsMaster.Tables("AcTask").Rows.Add(drTask)
                ' The queue is built for this one connection row; only T1 exists, so row 0 is T1's
                ' queue entry.
                myProcessor.DoBuildTaskQueue(drConnection)
                Dim drQueue As DataRow = myProcessor.dsTaskQueue.Tables("TaskQueue").Rows(0)

                ' The procedure name reaches the log only through DoProcess_Void_All_Expired_Purchase_Order.
                Dim strExpected As String = "Task: AUTO_VOID_ALL_EXPIRED_PO error: Could not find stored procedure 'pfAcDocumentMatchHVoidAllExpiredPurchaseOrder'."

                ' DoTask takes the task ID, the path the timer uses; afterwards the queue row must
                ' be marked processed and the error log must name the database.
                DoInvoke(myProcessor, "DoTask", "T1")
                Assert.Contains("Task: AUTO_VOID_ALL_EXPIRED_PO begin", myProcessor.mmProcessLog.Text)
                Assert.Contains(strExpected, myProcessor.mmProcessLog.Text)
                Assert.Contains("Database: TESTDB", myProcessor.mmErrorLog.Text)
                Assert.Equal("Y", drQueue("IsProcessed"))

                ' Clearing the process log first means the next assertion can only pass on text
                ' written by the manual run.
                myProcessor.mmProcessLog.Text = String.Empty
                ' The manual path is keyed by the queue row's TaskRecordID plus the connection
                ' string, not by the task ID.
                DoInvoke(myProcessor, "DoTaskByManual", drQueue("TaskRecordID").ToString, strConnection)
                Assert.Contains(strExpected, myProcessor.mmProcessLog.Text)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub FailedTaskLookup_ReachesTheErrorLog_ForSQLAccountingAndIntegrationTasks()
        Using myServer As New LoopbackDatabaseServer()
            Dim strConnection As String = String.Format("Data Source=127.0.0.1,{0};User ID=test;Password=test;Connect Timeout=5;Pooling=false", myServer.Port)
            Using myProcessor As New SmartTaskProcessor()
                myProcessor.tmrTaskExecutor.Enabled = False

                Dim drConnection As DataRow = myProcessor.dsMaster.Tables("AcDBConnection").NewRow()
                drConnection("AcDBConnectionID") = "C1"
                drConnection("IsActive") = "Y"
                drConnection("DBConnectionString") = strConnection
                drConnection("DBDatabaseName") = "TESTDB"
                myProcessor.dsMaster.Tables("AcDBConnection").Rows.Add(drConnection)
                ' One task from the SQL Accounting family and one from the integration family,
                ' each run by its own ID below.
                Dim myTasks As New Dictionary(Of String, SmartLib.SystemTaskType) From {
                    {"T1", SmartLib.SystemTaskType.SQLACC_UPLOAD_COMPANY_CATEGORY},
                    {"T2", SmartLib.SystemTaskType.LANRONEX_IMPORT_STOCK}}
                For Each myTask As KeyValuePair(Of String, SmartLib.SystemTaskType) In myTasks
                    Dim drTask As DataRow = myProcessor.dsMaster.Tables("AcTask").NewRow()
                    drTask("AcDBConnectionID") = "C1"
                    drTask("AcTaskID") = myTask.Key
                    drTask("TaskType") = SmartLib.SystemTaskTypeToString(myTask.Value)
                    drTask("ExecuteRecurringInMinutes") = 0
                    myProcessor.dsMaster.Tables("AcTask").Rows.Add(drTask)
                Next
                myProcessor.DoBuildTaskQueue(drConnection)

                ' The database answers the task lookup with an error; the run must say so.
                DoInvoke(myProcessor, "DoTask", "T1")
                ' Each family first looks up its project tasks by procedure; the loopback server's
                ' error for that lookup must surface in the error log.
                Assert.Contains("Task: SQLACC_UPLOAD_COMPANY_CATEGORY error: Could not find stored procedure 'pfGetAcSQLAccProjectTaskAsForActiveAutoTask'.", myProcessor.mmErrorLog.Text)
                DoInvoke(myProcessor, "DoTask", "T2")
                Assert.Contains("Task: LANRONEX_IMPORT_STOCK error: Could not find stored procedure 'pfGetIntegrationProjectTaskAsForActiveAutoTask'.", myProcessor.mmErrorLog.Text)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub EveryTaskTypeHasItsOwnString_AndEverySetupStringMapsToOne()
        ' Keyed by string, so a second task type mapping to the same text is caught by ContainsKey
        ' before Add would throw.
        Dim myTypes As New Dictionary(Of String, SmartLib.SystemTaskType)
        ' Enum.GetValues covers every member of SystemTaskType, including any added later.
        For Each myType As SmartLib.SystemTaskType In [Enum].GetValues(GetType(SmartLib.SystemTaskType))
            Dim strType As String = SmartLib.SystemTaskTypeToString(myType)
            Assert.False(myTypes.ContainsKey(strType), String.Format("{0} shares the string ""{1}""", myType, strType))
            myTypes.Add(strType, myType)
        Next

        Using myForm As New dpm20010DatabaseAndTaskSetup()
            ' Without this guard an empty combo box would let the loop pass without checking
            ' anything.
            Assert.NotEmpty(myForm.cboTaskType.Items)
            For Each strItem As Object In myForm.cboTaskType.Items
                ' Array.IndexOf returns -1 for items not in FNotImplemented; only those items must
                ' map to a task type.
                If Array.IndexOf(FNotImplemented, strItem.ToString) < 0 Then
                    Assert.True(myTypes.ContainsKey(strItem.ToString), String.Format("The setup offers ""{0}"", which no task type has", strItem))
                End If
            Next
        End Using
    End Sub

    <Fact>
    Public Sub FailedTaskLookup_ReachesTheErrorLog_ForBiEtlProjectTasks()
        Using myServer As New LoopbackDatabaseServer()
            Dim strConnection As String = String.Format("Data Source=127.0.0.1,{0};User ID=test;Password=test;Connect Timeout=5;Pooling=false", myServer.Port)
            Using myProcessor As New SmartTaskProcessor()
                myProcessor.tmrTaskExecutor.Enabled = False

                Dim drConnection As DataRow = myProcessor.dsMaster.Tables("AcDBConnection").NewRow()
                drConnection("AcDBConnectionID") = "C1"
                drConnection("IsActive") = "Y"
                drConnection("DBConnectionString") = strConnection
                drConnection("DBDatabaseName") = "TESTDB"
                myProcessor.dsMaster.Tables("AcDBConnection").Rows.Add(drConnection)
                Dim drTask As DataRow = myProcessor.dsMaster.Tables("AcTask").NewRow()
                drTask("AcDBConnectionID") = "C1"
                drTask("AcTaskID") = "T1"
                drTask("TaskType") = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.BI_ETL_PROJECT)
                ' CustomScripts carries the project ID, which the BI ETL task passes to its
                ' project lookup.
                drTask("CustomScripts") = "P1"
                drTask("ExecuteRecurringInMinutes") = 0
                myProcessor.dsMaster.Tables("AcTask").Rows.Add(drTask)
                myProcessor.DoBuildTaskQueue(drConnection)

                ' The database answers the project's task lookup with an error; the run must say so.
                DoInvoke(myProcessor, "DoTask", "T1")
                ' Two separate checks, so text between the task prefix and the procedure message
                ' does not break the test.
                Assert.Contains("Task: BI_ETL_PROJECT error: ", myProcessor.mmErrorLog.Text)
                Assert.Contains("Could not find stored procedure 'pfGetAcBIETLProjectTaskAsForActiveAutoTaskByProjectID'.", myProcessor.mmErrorLog.Text)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub FailedOutletLookup_ReachesTheErrorLog_ForXilnexCashSalesTasks()
        ' ScriptedDatabase replaces the loopback server here because this task needs some queries
        ' answered with rows and others to fail.
        Using myDb As New ScriptedDatabase(), myProcessor As New SmartTaskProcessor()
            myProcessor.tmrTaskExecutor.Enabled = False
            ' Queries containing this fragment are scripted to fail with the given message, while
            ' the store query below gets one active store row, so the download reaches the outlet
            ' lookup.
            myDb.Fail("FROM AcXilnexOutletMapping", "Invalid object name 'AcXilnexOutletMapping'.")
            myDb.Answer("FROM AcXilnexStore", JobTestData.NewTable("AcXilnexStoreID,AcXilnexStoreDesc,AcCompanyID,IsActive,XilnexAPIUrl,XilnexAPIKeyAppID,XilnexAPIKeyToken,XilnexAPIKeyAuth,XilnexAPIKeyIdempotencyKey",
                                                                   {"X1", "KL Outlet 1", "HQ", "Y", "", "APPID", "XTOKEN", "5", ""}))

            Dim drConnection As DataRow = myProcessor.dsMaster.Tables("AcDBConnection").NewRow()
            drConnection("AcDBConnectionID") = "C1"
            drConnection("IsActive") = "Y"
            drConnection("DBConnectionString") = myDb.ConnectionString
            drConnection("DBDatabaseName") = "TESTDB"
            myProcessor.dsMaster.Tables("AcDBConnection").Rows.Add(drConnection)
            Dim drTask As DataRow = myProcessor.dsMaster.Tables("AcTask").NewRow()
            drTask("AcDBConnectionID") = "C1"
            drTask("AcTaskID") = "T1"
            drTask("TaskType") = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.XILNEX_SYNC_CASHSALES)
            drTask("ExecuteRecurringInMinutes") = 0
            myProcessor.dsMaster.Tables("AcTask").Rows.Add(drTask)
            myProcessor.DoBuildTaskQueue(drConnection)

            ' The store's sales download fails on its outlet lookup; the run must say so.
            DoInvoke(myProcessor, "DoTask", "T1")
            ' The summary line goes to the error log, while the database's own message is expected
            ' in the process log.
            Assert.Contains("Failed to download sales for Xilnex Store", myProcessor.mmErrorLog.Text)
            Assert.Contains("Invalid object name 'AcXilnexOutletMapping'.", myProcessor.mmProcessLog.Text)
        End Using
    End Sub

    ''' <summary>
    ''' Stands in for the company database on a loopback port. It answers the client's pre-login and
    ''' login (TDS 7.4, no encryption), so the processor's connection opens, and answers every
    ''' statement or procedure call with SQL Server's error 2812 naming what was asked for, so every
    ''' query of the task's code fails with a message that names the query.
    ''' </summary>
    Private NotInheritable Class LoopbackDatabaseServer
        Implements IDisposable

        ''' <summary>
        ''' Port 0 lets the operating system pick a free loopback port; Port reads it back after
        ''' Start.
        ''' </summary>
        Private ReadOnly FListener As New TcpListener(IPAddress.Loopback, 0)

        ''' <summary>
        ''' The listener starts before the accept thread, so Port is valid as soon as the
        ''' constructor returns.
        ''' </summary>
        Public Sub New()
            FListener.Start()
            Dim myThread As New Thread(AddressOf DoAccept)
            ' Background threads do not keep the test process alive after Dispose.
            myThread.IsBackground = True
            myThread.Start()
        End Sub

        Public ReadOnly Property Port As Integer
            Get
                Return DirectCast(FListener.LocalEndpoint, IPEndPoint).Port
            End Get
        End Property

        ''' <summary>
        ''' Each accepted client gets its own serving thread; AcceptTcpClient throws once Dispose
        ''' stops the listener, which ends the loop.
        ''' </summary>
        Private Sub DoAccept()
            Try
                Do
                    Dim myThread As New Thread(AddressOf DoServe)
                    myThread.IsBackground = True
                    myThread.Start(FListener.AcceptTcpClient())
                Loop
            Catch ex As Exception
                ' The listener was stopped.
            End Try
        End Sub

        ''' <summary>
        ''' Serves one connection: each complete request message gets exactly one reply, until the
        ''' client closes the stream or an error ends the loop.
        ''' </summary>
        Private Sub DoServe(paramClient As Object)
            Dim myClient As TcpClient = DirectCast(paramClient, TcpClient)
            Try
                Dim myStream As NetworkStream = myClient.GetStream()
                Do
                    Dim myType As Byte
                    ' myType comes from the last packet header of the message; Nothing means the
                    ' client closed the stream.
                    Dim myMessage As Byte() = DoReadMessage(myStream, myType)
                    If myMessage Is Nothing Then Exit Do
                    Dim myReply As New List(Of Byte)
                    ' Only the message type picks the reply; the request's content is read only
                    ' for batches and procedure calls.
                    If myType = &H12 Then
                        ' Pre-login: version 15.0.2000 and encryption not supported.
                        myReply.AddRange(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2})
                    ElseIf myType = &H10 Then
                        ' Login: the default collation, the acknowledgement for TDS 7.4, then DONE.
                        DoAddToken(myReply, &HE3, New Byte() {7, 5, 9, 4, &HD0, 0, &H34, 0})
                        ' The acknowledgement body carries the server name "Loopback" as a
                        ' length-prefixed UTF-16 string between fixed bytes.
                        Dim myAck As New List(Of Byte) From {1, &H74, 0, 0, 4}
                        DoAddBVarChar(myAck, "Loopback")
                        myAck.AddRange(New Byte() {15, 0, 7, &HD0})
                        DoAddToken(myReply, &HAD, myAck.ToArray())
                        DoAddDone(myReply, 0)
                    ElseIf myType = 6 Then
                        ' Attention: acknowledge the cancel.
                        DoAddDone(myReply, &H20)
                    Else
                        ' SQL batch (1) or procedure call (3), each after its ALL_HEADERS block.
                        Dim intHeaders As Integer = BitConverter.ToInt32(myMessage, 0)
                        ' For a batch, strAsked is all the remaining text; for a procedure call,
                        ' it is the name, or "#" plus the numeric ID when the first UInt16 is
                        ' &HFFFF.
                        Dim strAsked As String
                        If myType <> 3 Then
                            strAsked = Encoding.Unicode.GetString(myMessage, intHeaders, myMessage.Length - intHeaders)
                        ElseIf BitConverter.ToUInt16(myMessage, intHeaders) = &HFFFF Then
                            strAsked = "#" & BitConverter.ToUInt16(myMessage, intHeaders + 2).ToString
                        Else
                            ' The name is prefixed by its length in UTF-16 characters, so 5
                            ' characters means 10 bytes read from intHeaders + 2.
                            strAsked = Encoding.Unicode.GetString(myMessage, intHeaders + 2, BitConverter.ToUInt16(myMessage, intHeaders) * 2)
                        End If
                        ' This text is what the tests assert; for a batch the whole SQL statement
                        ' would appear inside the quotes.
                        Dim strError As String = String.Format("Could not find stored procedure '{0}'.", strAsked)
                        ' The error token body is built in order: number, two fixed bytes, message
                        ' length and text, server name, empty procedure name, then a final Int32.
                        Dim myError As New List(Of Byte)
                        myError.AddRange(BitConverter.GetBytes(2812))
                        myError.AddRange(New Byte() {62, 16})
                        ' The length counts characters, not bytes: "Could not find stored
                        ' procedure 'X'." is 36 characters, followed by 72 bytes of text.
                        myError.AddRange(BitConverter.GetBytes(CUShort(strError.Length)))
                        myError.AddRange(Encoding.Unicode.GetBytes(strError))
                        DoAddBVarChar(myError, "Loopback")
                        DoAddBVarChar(myError, String.Empty)
                        myError.AddRange(BitConverter.GetBytes(1))
                        DoAddToken(myReply, &HAA, myError.ToArray())
                        DoAddDone(myReply, 2)
                    End If
                    ' The length written into the header includes the 8 header bytes, e.g. a
                    ' 100-byte reply gives 108, written as high byte 0 and low byte 108.
                    Dim intLength As Integer = myReply.Count + 8
                    ' Byte 1 is 1, the same bit DoReadMessage treats as ending a message, so the
                    ' whole reply goes out as one packet.
                    myReply.InsertRange(0, New Byte() {4, 1, CByte(intLength >> 8), CByte(intLength And &HFF), 0, 0, 1, 0})
                    myStream.Write(myReply.ToArray(), 0, myReply.Count)
                Loop
            Catch ex As Exception
                ' The client went away.
            Finally
                ' Closing in Finally releases the socket whether the client left or a reply
                ' failed.
                myClient.Close()
            End Try
        End Sub

        ''' <summary>
        ''' Joins packets into one message: each 8-byte header gives a big-endian total length in
        ''' bytes 2 and 3, and reading goes on while bit 0 of byte 1 is clear.
        ''' </summary>
        Private Shared Function DoReadMessage(paramStream As NetworkStream, ByRef paramType As Byte) As Byte()
            Dim myMessage As New List(Of Byte)
            Dim myHeader As Byte()
            Do
                myHeader = DoRead(paramStream, 8)
                If myHeader Is Nothing Then Return Nothing
                paramType = myHeader(0)
                ' The header's length includes the header itself, so 0x00,0x30 gives 48 and 40
                ' payload bytes are read.
                Dim myPayload As Byte() = DoRead(paramStream, ((CInt(myHeader(2)) << 8) Or myHeader(3)) - 8)
                If myPayload Is Nothing Then Return Nothing
                myMessage.AddRange(myPayload)
            Loop While (myHeader(1) And 1) = 0
            Return myMessage.ToArray()
        End Function

        ''' <summary>
        ''' Stream.Read may return fewer bytes than asked, so the loop keeps reading until the count
        ''' is met; a zero read means the peer closed and yields Nothing.
        ''' </summary>
        Private Shared Function DoRead(paramStream As NetworkStream, paramCount As Integer) As Byte()
            ' A count of 0 makes an empty array, and the loop is skipped, so an empty payload is
            ' returned rather than Nothing.
            Dim myBytes(paramCount - 1) As Byte
            Dim intRead As Integer = 0
            While intRead < paramCount
                Dim intGot As Integer = paramStream.Read(myBytes, intRead, paramCount - intRead)
                If intGot <= 0 Then Return Nothing
                intRead += intGot
            End While
            Return myBytes
        End Function

        ''' <summary>
        ''' Writes a token byte, the body length as a UInt16, then the body; CUShort throws for
        ''' bodies over 65535 bytes.
        ''' </summary>
        Private Shared Sub DoAddToken(paramReply As List(Of Byte), paramToken As Byte, paramBody As Byte())
            paramReply.Add(paramToken)
            paramReply.AddRange(BitConverter.GetBytes(CUShort(paramBody.Length)))
            paramReply.AddRange(paramBody)
        End Sub

        ''' <summary>
        ''' A one-byte length in characters, then UTF-16 text; CByte throws for strings longer than
        ''' 255 characters.
        ''' </summary>
        Private Shared Sub DoAddBVarChar(paramReply As List(Of Byte), paramText As String)
            paramReply.Add(CByte(paramText.Length))
            paramReply.AddRange(Encoding.Unicode.GetBytes(paramText))
        End Sub

        ''' <summary>
        ''' One token byte, the two-byte status, then ten zero bytes complete the fixed-size token.
        ''' </summary>
        Private Shared Sub DoAddDone(paramReply As List(Of Byte), paramStatus As UShort)
            paramReply.Add(&HFD)
            paramReply.AddRange(BitConverter.GetBytes(paramStatus))
            paramReply.AddRange(New Byte(9) {})
        End Sub

        ''' <summary>
        ''' Stopping the listener ends DoAccept; serving threads end when their clients close.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            FListener.Stop()
        End Sub
    End Class

End Class
