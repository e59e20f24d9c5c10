' Copies one task row's settings into an AcDBConnection kept in FAcDBConnection, then offers five
' DoProcess functions that each push one kind of finance data to MyWave PowerBI. Each function
' opens its own connection with FAcDBConnection.DBConnectionString and calls the same stored
' procedure, filtered by its task name, to list the active auto-task rows. For every row it builds
' API credentials and runs a fresh MyWavePowerBITaskManager task. The managers share the
' connection settings, the UI controls and SyncErrorLog. Construct the object first, then set the
' UI properties and SyncErrorLog before calling any DoProcess function, because the failure path
' writes to SyncErrorLog.
Imports System.Data.SqlClient
Imports DevExpress.XtraEditors

Partial Public Class SmartSyncManager

    ''' <summary>
    ''' Reads every setting from the task row by column name, so the row must carry all of these
    ''' columns or the DataRow indexer throws. Each value goes through ToString, so a DBNull column
    ''' arrives as an empty string and a flag column arrives as its text form, not as a Boolean.
    ''' </summary>
    Public Sub New(paramTaskRow As DataRow)
        FAcDBConnection = New AcDBConnection

        With FAcDBConnection
            .AcDBConnectionID = paramTaskRow("AcDBConnectionID").ToString
            .AcClientSocketSubCompID = paramTaskRow("AcClientSocketSubCompID").ToString
            .BranchAcCompanyID = paramTaskRow("BranchAcCompanyID").ToString
            ' This string is the one every DoProcess function below uses to open its SqlConnection
            ' and read the task list.
            .DBConnectionString = paramTaskRow("DBConnectionString").ToString
            .ParentDBConnectionString = paramTaskRow("ParentDBConnectionString").ToString
            .CopyIfNewStockCost = paramTaskRow("CopyIfNewStockCost").ToString
            .CopyIfNewStockReferenceCost = paramTaskRow("CopyIfNewStockReferenceCost").ToString
            .CopyIfNewStockCostingMethod = paramTaskRow("CopyIfNewStockCostingMethod").ToString
            .CopyIfNewStockPrice1 = paramTaskRow("CopyIfNewStockPrice1").ToString
            .CopyIfNewStockPrice2 = paramTaskRow("CopyIfNewStockPrice2").ToString
            .CopyIfNewStockPrice3 = paramTaskRow("CopyIfNewStockPrice3").ToString
            .CopyIfNewStockPrice4 = paramTaskRow("CopyIfNewStockPrice4").ToString
            .CopyIfNewStockPrice5 = paramTaskRow("CopyIfNewStockPrice5").ToString
            .CopyIfChangeStockCost = paramTaskRow("CopyIfChangeStockCost").ToString
            .CopyIfChangeStockReferenceCost = paramTaskRow("CopyIfChangeStockReferenceCost").ToString
            .CopyIfChangeStockCostingMethod = paramTaskRow("CopyIfChangeStockCostingMethod").ToString
            .CopyIfChangeStockPrice1 = paramTaskRow("CopyIfChangeStockPrice1").ToString
            .CopyIfChangeStockPrice2 = paramTaskRow("CopyIfChangeStockPrice2").ToString
            .CopyIfChangeStockPrice3 = paramTaskRow("CopyIfChangeStockPrice3").ToString
            .CopyIfChangeStockPrice4 = paramTaskRow("CopyIfChangeStockPrice4").ToString
            .CopyIfChangeStockPrice5 = paramTaskRow("CopyIfChangeStockPrice5").ToString
            .CopyIfChangeStockIsActive = paramTaskRow("CopyIfChangeStockIsActive").ToString
            .CopyIfChangeStockAlertLevel = paramTaskRow("CopyIfChangeStockAlertLevel").ToString
            .CopyIfChangeStockReorderLevel = paramTaskRow("CopyIfChangeStockReorderLevel").ToString
            .CopyIfChangeGLDistribution = paramTaskRow("CopyIfChangeGLDistribution").ToString
            .CopyIfChangeStockCommissionSetting = paramTaskRow("CopyIfChangeStockCommissionSetting").ToString
            .CopyIfChangeStockExtraRemark = paramTaskRow("CopyIfChangeStockExtraRemark").ToString
            .CopyIfChangeStockISBN = paramTaskRow("CopyIfChangeStockISBN").ToString
            .CopyIfChangeStockNotes = paramTaskRow("CopyIfChangeStockNotes").ToString
            .CopyIfChangeStockBrand = paramTaskRow("CopyIfChangeStockBrand").ToString
            .CopyIfChangeStockGroup = paramTaskRow("CopyIfChangeStockGroup").ToString
            .CopyIfChangeStockCategory = paramTaskRow("CopyIfChangeStockCategory").ToString
            .CopyIfChangeStockColor = paramTaskRow("CopyIfChangeStockColor").ToString
            .CopyIfChangeStockSize = paramTaskRow("CopyIfChangeStockSize").ToString
            .CopyIfChangeStockUDGroup1 = paramTaskRow("CopyIfChangeStockUDGroup1").ToString
            .CopyIfChangeStockUDGroup2 = paramTaskRow("CopyIfChangeStockUDGroup2").ToString
            .CopyIfChangeStockUDGroup3 = paramTaskRow("CopyIfChangeStockUDGroup3").ToString
            ' The customer script switch and its script text are copied as strings, just like the
            ' stock copy flags above.
            .IsEnableCustomizeCustomerSelectScript = paramTaskRow("IsEnableCustomizeCustomerSelectScript").ToString
            .CustomizeCustomerSelectScript = paramTaskRow("CustomizeCustomerSelectScript").ToString
            .IsEnableCustomizeCustomerInsertScript = paramTaskRow("IsEnableCustomizeCustomerInsertScript").ToString
            .CustomizeCustomerInsertScript = paramTaskRow("CustomizeCustomerInsertScript").ToString
        End With
    End Sub


    ''' <summary>
    ''' Defaults to Auto and is passed unchanged to every task manager that a DoProcess function
    ''' creates.
    ''' </summary>
    Public Property MySyncTriggerMethod As SmartSyncBase.SyncTriggerMethodEnum = SmartSyncBase.SyncTriggerMethodEnum.Auto

    ''' <summary>
    ''' The four properties below are not used by this class. They are handed by reference to each
    ''' task manager, so they must be set before a DoProcess call for progress and logging to reach
    ''' the screen.
    ''' </summary>
    Public Property pbarMaster As ProgressBarControl
    Public Property lblProgress As LabelControl
    ''' <summary>
    ''' The per-row failure handler appends to this builder, so it should hold a StringBuilder
    ''' before any DoProcess function runs.
    ''' </summary>
    Public Property SyncErrorLog As System.Text.StringBuilder
    Public Property mmProcessLog As DevExpress.XtraEditors.MemoEdit

    ''' <summary>
    ''' Returns True only when the task list was read and every row exported without an exception.
    ''' An empty task list also gives True. The first failing row stops the loop, and the function
    ''' returns False. Rows handled before that failure have already been exported and are not
    ''' undone.
    ''' </summary>
    Public Function DoProcess_MYWAVE_POWERBI_FINANCE_ACLOCATION() As Boolean
        Dim ret As Boolean = False
        ' A single DataTable collects the whole result of the stored procedure before any row is
        ' processed.
        Dim ds As New DataTable

        ' A new connection is made for each call and closed in the Finally block, so calls do not
        ' share an open connection.
        Dim MyConnection As SqlConnection = New SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            ' If the open fails, the outer Catch turns the failure into a False result, and no row
            ' is processed.
            MyConnection.Open()

            ' All five DoProcess functions call this same procedure. Only the task parameter below
            ' decides which rows come back.
            Dim cmd_GetWebSiteItem As String = "pfGetMyWavePowerBIProjectTaskAsForActiveAutoTask"

            Using da As New SqlDataAdapter(cmd_GetWebSiteItem, MyConnection)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                ' Allows up to 600 seconds for the procedure, well beyond the default command
                ' timeout.
                da.SelectCommand.CommandTimeout = 600
                ' The enum member's ToString yields its name, so the procedure receives the text
                ' "MYWAVE_POWERBI_FINANCE_ACLOCATION" as the task key.
                da.SelectCommand.Parameters.AddWithValue("AcMyWavePowerBITaskMID", MyWavePowerBITaskBase.IntegrationTaskEnum.MYWAVE_POWERBI_FINANCE_ACLOCATION.ToString)

                ' The connection is already open, so Fill leaves it open. The adapter is disposed
                ' at End Using, while the rows stay in ds.
                da.Fill(ds)
            End Using

            ' Each row carries its own company, project, store and API settings, so a single call
            ' can export to several targets one after another.
            For Each r As DataRow In ds.Rows
                Dim AcMyWavePowerBIProjectMID As String = r("AcMyWavePowerBIProjectMID").ToString
                Dim AcMyWavePowerBITaskMID As String = r("AcMyWavePowerBITaskMID").ToString
                Dim AcCompanyID As String = r("AcCompanyID").ToString
                ' Convert.ToDateTime throws when the column is DBNull. That exception is outside
                ' the inner Try, so the outer Catch ends the whole run with False.
                Dim EffectiveDate As Date = Convert.ToDateTime(r("EffectiveDate"))
                Dim AcMyWavePowerBIStoreID As String = r("AcMyWavePowerBIStoreID").ToString
                Dim ClientID As String = r("ClientID").ToString
                ' The password column is passed on as-is into Password_Encrypted. No decryption
                ' happens in this class.
                Dim ClientPassword As String = r("ClientPassword").ToString
                Dim HostName As String = r("HostName").ToString
                Dim CompanyUUID As String = r("CompanyUUID").ToString
                Dim BaseUrl As String = r("BaseUrl").ToString
                Dim MyWaveFinanceEndPoint As String = r("MyWaveFinanceEndPoint").ToString
                Dim ServiceUrl As String = r("ServiceUrl").ToString

                Dim MyMyWavePowerBI_API_Credentials As New MyWavePowerBI_API_Credentials
                With MyMyWavePowerBI_API_Credentials
                    .Username = ClientID
                    .Password_Encrypted = ClientPassword
                    .Host = HostName
                    .CompanyUUID = CompanyUUID
                    ' The base URL and the finance endpoint are joined with nothing between them,
                    ' and only a slash is added before the service part. For example, "api/" plus
                    ' "finance" plus "location" gives "api/finance/location", so any separator
                    ' between the first two must already be in the data.
                    .APIEndPoint = String.Format("{0}{1}/{2}", BaseUrl, MyWaveFinanceEndPoint, ServiceUrl)
                End With

                '---do work
                Try
                    ' A new manager is built for every row, so no state from the manager carries
                    ' over between rows. Only FAcDBConnection and the shared UI and log references
                    ' are common to all of them.
                    Dim MyMyWavePowerBITaskManager As New MyWavePowerBITaskManager(FAcDBConnection)
                    With MyMyWavePowerBITaskManager
                        .AcCompanyID = AcCompanyID
                        .AcMyWavePowerBIProjectMID = AcMyWavePowerBIProjectMID
                        .AcMyWavePowerBIStoreID = AcMyWavePowerBIStoreID
                        ' Passes on this object's trigger method, which is Auto unless the caller
                        ' changed it.
                        .MySyncTriggerMethod = MySyncTriggerMethod

                        .lblProgress = Me.lblProgress
                        .pbarMaster = Me.pbarMaster
                        .mmProcessLog = Me.mmProcessLog
                        ' Hands over the same StringBuilder reference, so any lines the manager
                        ' appends show up in this object's log.
                        .SyncErrorLog = Me.SyncErrorLog
                        ' Every export started from here is recorded with this fixed label,
                        ' whatever the trigger method is.
                        .SyncBy = "PROCESS MANAGER"

                        .MyMyWavePowerBI_API_Credentials = MyMyWavePowerBI_API_Credentials
                        ' Does the actual export for this row with the credentials and identifiers
                        ' set above. Any exception it throws goes to the Catch below.
                        .DoTask_MYWAVE_POWERBI_FINANCE_ACLOCATION()

                        ' Copies the log reference back, so a builder that the manager created or
                        ' replaced becomes this object's SyncErrorLog for the next rows and for
                        ' the caller.
                        Me.SyncErrorLog = .SyncErrorLog
                    End With
                    ' Only drops the local reference. The next row builds its own manager.
                    MyMyWavePowerBITaskManager = Nothing
                Catch ex As Exception
                    ' The original exception is replaced by this fixed message, so its details are
                    ' not written to SyncErrorLog here.
                    Dim errmsg = "Failed to export to MyWave PowerBI"
                    SyncErrorLog.AppendLine(errmsg)
                    ' Throwing again ends the For Each loop. The outer Catch then turns it into a
                    ' False result, and the remaining rows are skipped.
                    Throw New Exception(errmsg)
                End Try
            Next
            ' Reached only when every row completed, or when the procedure returned no rows.
            ret = True
        Catch ex As Exception
            ' Every exception ends here, whether it came from the open, the fill, reading a row or
            ' a rethrown task failure. The caller sees only False, and SyncErrorLog holds the
            ' message when a task itself failed.
            ret = False
        Finally
            ' Runs on both success and failure. Closing a connection whose Open failed is allowed
            ' by SqlConnection and does not throw.
            MyConnection.Close()
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Works the same way as the location export, from reading the task list to the True/False
    ''' result. Only the task key sent to the procedure and the manager method called for each row
    ''' differ.
    ''' </summary>
    Public Function DoProcess_MYWAVE_POWERBI_FINANCE_ACACCOUNTCHART() As Boolean
        Dim ret As Boolean = False
        Dim ds As New DataTable

        Dim MyConnection As SqlConnection = New SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            MyConnection.Open()

            Dim cmd_GetWebSiteItem As String = "pfGetMyWavePowerBIProjectTaskAsForActiveAutoTask"

            Using da As New SqlDataAdapter(cmd_GetWebSiteItem, MyConnection)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                ' Selects the rows set up for the account chart task, using the enum member name
                ' as the key.
                da.SelectCommand.Parameters.AddWithValue("AcMyWavePowerBITaskMID", MyWavePowerBITaskBase.IntegrationTaskEnum.MYWAVE_POWERBI_FINANCE_ACACCOUNTCHART.ToString)

                da.Fill(ds)
            End Using

            For Each r As DataRow In ds.Rows
                Dim AcMyWavePowerBIProjectMID As String = r("AcMyWavePowerBIProjectMID").ToString
                Dim AcMyWavePowerBITaskMID As String = r("AcMyWavePowerBITaskMID").ToString
                Dim AcCompanyID As String = r("AcCompanyID").ToString
                ' As in the other functions, a DBNull date here aborts the run with False before
                ' any manager is created for this row.
                Dim EffectiveDate As Date = Convert.ToDateTime(r("EffectiveDate"))
                Dim AcMyWavePowerBIStoreID As String = r("AcMyWavePowerBIStoreID").ToString
                Dim ClientID As String = r("ClientID").ToString
                Dim ClientPassword As String = r("ClientPassword").ToString
                Dim HostName As String = r("HostName").ToString
                Dim CompanyUUID As String = r("CompanyUUID").ToString
                Dim BaseUrl As String = r("BaseUrl").ToString
                Dim MyWaveFinanceEndPoint As String = r("MyWaveFinanceEndPoint").ToString
                Dim ServiceUrl As String = r("ServiceUrl").ToString

                Dim MyMyWavePowerBI_API_Credentials As New MyWavePowerBI_API_Credentials
                With MyMyWavePowerBI_API_Credentials
                    .Username = ClientID
                    .Password_Encrypted = ClientPassword
                    .Host = HostName
                    .CompanyUUID = CompanyUUID
                    ' The API endpoint is built the same way as in the location export: base and
                    ' endpoint joined directly, and a slash before the service part.
                    .APIEndPoint = String.Format("{0}{1}/{2}", BaseUrl, MyWaveFinanceEndPoint, ServiceUrl)
                End With

                '---do work
                Try
                    Dim MyMyWavePowerBITaskManager As New MyWavePowerBITaskManager(FAcDBConnection)
                    With MyMyWavePowerBITaskManager
                        .AcCompanyID = AcCompanyID
                        .AcMyWavePowerBIProjectMID = AcMyWavePowerBIProjectMID
                        .AcMyWavePowerBIStoreID = AcMyWavePowerBIStoreID
                        .MySyncTriggerMethod = MySyncTriggerMethod

                        .lblProgress = Me.lblProgress
                        .pbarMaster = Me.pbarMaster
                        .mmProcessLog = Me.mmProcessLog
                        .SyncErrorLog = Me.SyncErrorLog
                        .SyncBy = "PROCESS MANAGER"

                        .MyMyWavePowerBI_API_Credentials = MyMyWavePowerBI_API_Credentials
                        ' Runs the account chart export for this row. A failure rethrows through
                        ' the Catch below and ends the loop.
                        .DoTask_MYWAVE_POWERBI_FINANCE_ACACCOUNTCHART()

                        ' Keeps whatever log builder the manager ends with, so later rows and the
                        ' caller share it.
                        Me.SyncErrorLog = .SyncErrorLog
                    End With
                    MyMyWavePowerBITaskManager = Nothing
                Catch ex As Exception
                    Dim errmsg = "Failed to export to MyWave PowerBI"
                    SyncErrorLog.AppendLine(errmsg)
                    Throw New Exception(errmsg)
                End Try
            Next
            ' True here means every account chart row finished. An empty task list also counts as
            ' success.
            ret = True
        Catch ex As Exception
            ret = False
        Finally
            MyConnection.Close()
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Follows the same steps as the location export, but asks for the account type task rows and
    ''' calls the matching manager method.
    ''' </summary>
    Public Function DoProcess_MYWAVE_POWERBI_FINANCE_ACACCOUNTTYPE() As Boolean
        Dim ret As Boolean = False
        Dim ds As New DataTable

        Dim MyConnection As SqlConnection = New SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            MyConnection.Open()

            Dim cmd_GetWebSiteItem As String = "pfGetMyWavePowerBIProjectTaskAsForActiveAutoTask"

            Using da As New SqlDataAdapter(cmd_GetWebSiteItem, MyConnection)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                ' The account type enum name is the only input that changes which rows this call
                ' returns.
                da.SelectCommand.Parameters.AddWithValue("AcMyWavePowerBITaskMID", MyWavePowerBITaskBase.IntegrationTaskEnum.MYWAVE_POWERBI_FINANCE_ACACCOUNTTYPE.ToString)

                da.Fill(ds)
            End Using

            For Each r As DataRow In ds.Rows
                Dim AcMyWavePowerBIProjectMID As String = r("AcMyWavePowerBIProjectMID").ToString
                Dim AcMyWavePowerBITaskMID As String = r("AcMyWavePowerBITaskMID").ToString
                Dim AcCompanyID As String = r("AcCompanyID").ToString
                Dim EffectiveDate As Date = Convert.ToDateTime(r("EffectiveDate"))
                Dim AcMyWavePowerBIStoreID As String = r("AcMyWavePowerBIStoreID").ToString
                Dim ClientID As String = r("ClientID").ToString
                Dim ClientPassword As String = r("ClientPassword").ToString
                Dim HostName As String = r("HostName").ToString
                Dim CompanyUUID As String = r("CompanyUUID").ToString
                Dim BaseUrl As String = r("BaseUrl").ToString
                Dim MyWaveFinanceEndPoint As String = r("MyWaveFinanceEndPoint").ToString
                Dim ServiceUrl As String = r("ServiceUrl").ToString

                Dim MyMyWavePowerBI_API_Credentials As New MyWavePowerBI_API_Credentials
                With MyMyWavePowerBI_API_Credentials
                    .Username = ClientID
                    .Password_Encrypted = ClientPassword
                    .Host = HostName
                    .CompanyUUID = CompanyUUID
                    ' Same endpoint rule as above. ServiceUrl is the only part after the inserted
                    ' slash.
                    .APIEndPoint = String.Format("{0}{1}/{2}", BaseUrl, MyWaveFinanceEndPoint, ServiceUrl)
                End With

                '---do work
                Try
                    Dim MyMyWavePowerBITaskManager As New MyWavePowerBITaskManager(FAcDBConnection)
                    With MyMyWavePowerBITaskManager
                        .AcCompanyID = AcCompanyID
                        .AcMyWavePowerBIProjectMID = AcMyWavePowerBIProjectMID
                        .AcMyWavePowerBIStoreID = AcMyWavePowerBIStoreID
                        .MySyncTriggerMethod = MySyncTriggerMethod

                        .lblProgress = Me.lblProgress
                        .pbarMaster = Me.pbarMaster
                        .mmProcessLog = Me.mmProcessLog
                        .SyncErrorLog = Me.SyncErrorLog
                        .SyncBy = "PROCESS MANAGER"

                        .MyMyWavePowerBI_API_Credentials = MyMyWavePowerBI_API_Credentials
                        ' Exports account types for the current row. Rows already done stay
                        ' exported if a later row fails.
                        .DoTask_MYWAVE_POWERBI_FINANCE_ACACCOUNTTYPE()

                        Me.SyncErrorLog = .SyncErrorLog
                    End With
                    MyMyWavePowerBITaskManager = Nothing
                Catch ex As Exception
                    Dim errmsg = "Failed to export to MyWave PowerBI"
                    SyncErrorLog.AppendLine(errmsg)
                    Throw New Exception(errmsg)
                End Try
            Next
            ' Set only after the loop completes for every returned row.
            ret = True
        Catch ex As Exception
            ret = False
        Finally
            MyConnection.Close()
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Repeats the location export flow for the account special type task. Only the procedure
    ''' filter and the manager method differ.
    ''' </summary>
    Public Function DoProcess_MYWAVE_POWERBI_FINANCE_ACACCOUNTSPECIALTYPE() As Boolean
        Dim ret As Boolean = False
        Dim ds As New DataTable

        Dim MyConnection As SqlConnection = New SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            MyConnection.Open()

            Dim cmd_GetWebSiteItem As String = "pfGetMyWavePowerBIProjectTaskAsForActiveAutoTask"

            Using da As New SqlDataAdapter(cmd_GetWebSiteItem, MyConnection)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                ' Uses the special type enum name as the task key sent to the shared procedure.
                da.SelectCommand.Parameters.AddWithValue("AcMyWavePowerBITaskMID", MyWavePowerBITaskBase.IntegrationTaskEnum.MYWAVE_POWERBI_FINANCE_ACACCOUNTSPECIALTYPE.ToString)

                da.Fill(ds)
            End Using

            For Each r As DataRow In ds.Rows
                Dim AcMyWavePowerBIProjectMID As String = r("AcMyWavePowerBIProjectMID").ToString
                Dim AcMyWavePowerBITaskMID As String = r("AcMyWavePowerBITaskMID").ToString
                Dim AcCompanyID As String = r("AcCompanyID").ToString
                Dim EffectiveDate As Date = Convert.ToDateTime(r("EffectiveDate"))
                Dim AcMyWavePowerBIStoreID As String = r("AcMyWavePowerBIStoreID").ToString
                Dim ClientID As String = r("ClientID").ToString
                Dim ClientPassword As String = r("ClientPassword").ToString
                Dim HostName As String = r("HostName").ToString
                Dim CompanyUUID As String = r("CompanyUUID").ToString
                Dim BaseUrl As String = r("BaseUrl").ToString
                Dim MyWaveFinanceEndPoint As String = r("MyWaveFinanceEndPoint").ToString
                Dim ServiceUrl As String = r("ServiceUrl").ToString

                Dim MyMyWavePowerBI_API_Credentials As New MyWavePowerBI_API_Credentials
                With MyMyWavePowerBI_API_Credentials
                    .Username = ClientID
                    .Password_Encrypted = ClientPassword
                    .Host = HostName
                    .CompanyUUID = CompanyUUID
                    ' The three URL parts are combined as in every other function here, with a
                    ' single slash before the service part.
                    .APIEndPoint = String.Format("{0}{1}/{2}", BaseUrl, MyWaveFinanceEndPoint, ServiceUrl)
                End With

                '---do work
                Try
                    Dim MyMyWavePowerBITaskManager As New MyWavePowerBITaskManager(FAcDBConnection)
                    With MyMyWavePowerBITaskManager
                        .AcCompanyID = AcCompanyID
                        .AcMyWavePowerBIProjectMID = AcMyWavePowerBIProjectMID
                        .AcMyWavePowerBIStoreID = AcMyWavePowerBIStoreID
                        .MySyncTriggerMethod = MySyncTriggerMethod

                        .lblProgress = Me.lblProgress
                        .pbarMaster = Me.pbarMaster
                        .mmProcessLog = Me.mmProcessLog
                        .SyncErrorLog = Me.SyncErrorLog
                        .SyncBy = "PROCESS MANAGER"

                        .MyMyWavePowerBI_API_Credentials = MyMyWavePowerBI_API_Credentials
                        ' Exports the special types for this row through a fresh manager that uses
                        ' the same connection settings.
                        .DoTask_MYWAVE_POWERBI_FINANCE_ACACCOUNTSPECIALTYPE()

                        Me.SyncErrorLog = .SyncErrorLog
                    End With
                    MyMyWavePowerBITaskManager = Nothing
                Catch ex As Exception
                    ' The same fixed message as the other functions, so the log does not show
                    ' which of the five tasks failed.
                    Dim errmsg = "Failed to export to MyWave PowerBI"
                    SyncErrorLog.AppendLine(errmsg)
                    Throw New Exception(errmsg)
                End Try
            Next
            ' Reached only if no row threw.
            ret = True
        Catch ex As Exception
            ret = False
        Finally
            MyConnection.Close()
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' The last of the five exports, for account jobs. It runs the same steps from the task list
    ''' lookup to the True/False result.
    ''' </summary>
    Public Function DoProcess_MYWAVE_POWERBI_FINANCE_ACACCOUNTJOB() As Boolean
        Dim ret As Boolean = False
        Dim ds As New DataTable

        Dim MyConnection As SqlConnection = New SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            MyConnection.Open()

            Dim cmd_GetWebSiteItem As String = "pfGetMyWavePowerBIProjectTaskAsForActiveAutoTask"

            Using da As New SqlDataAdapter(cmd_GetWebSiteItem, MyConnection)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                ' Asks the procedure only for rows set up for the account job task.
                da.SelectCommand.Parameters.AddWithValue("AcMyWavePowerBITaskMID", MyWavePowerBITaskBase.IntegrationTaskEnum.MYWAVE_POWERBI_FINANCE_ACACCOUNTJOB.ToString)

                da.Fill(ds)
            End Using

            For Each r As DataRow In ds.Rows
                Dim AcMyWavePowerBIProjectMID As String = r("AcMyWavePowerBIProjectMID").ToString
                Dim AcMyWavePowerBITaskMID As String = r("AcMyWavePowerBITaskMID").ToString
                Dim AcCompanyID As String = r("AcCompanyID").ToString
                Dim EffectiveDate As Date = Convert.ToDateTime(r("EffectiveDate"))
                Dim AcMyWavePowerBIStoreID As String = r("AcMyWavePowerBIStoreID").ToString
                Dim ClientID As String = r("ClientID").ToString
                Dim ClientPassword As String = r("ClientPassword").ToString
                Dim HostName As String = r("HostName").ToString
                Dim CompanyUUID As String = r("CompanyUUID").ToString
                Dim BaseUrl As String = r("BaseUrl").ToString
                Dim MyWaveFinanceEndPoint As String = r("MyWaveFinanceEndPoint").ToString
                Dim ServiceUrl As String = r("ServiceUrl").ToString

                Dim MyMyWavePowerBI_API_Credentials As New MyWavePowerBI_API_Credentials
                With MyMyWavePowerBI_API_Credentials
                    .Username = ClientID
                    .Password_Encrypted = ClientPassword
                    .Host = HostName
                    .CompanyUUID = CompanyUUID
                    ' Built the same way as the other endpoints, so the data must supply any
                    ' separator between BaseUrl and the finance endpoint.
                    .APIEndPoint = String.Format("{0}{1}/{2}", BaseUrl, MyWaveFinanceEndPoint, ServiceUrl)
                End With

                '---do work
                Try
                    Dim MyMyWavePowerBITaskManager As New MyWavePowerBITaskManager(FAcDBConnection)
                    With MyMyWavePowerBITaskManager
                        .AcCompanyID = AcCompanyID
                        .AcMyWavePowerBIProjectMID = AcMyWavePowerBIProjectMID
                        .AcMyWavePowerBIStoreID = AcMyWavePowerBIStoreID
                        .MySyncTriggerMethod = MySyncTriggerMethod

                        .lblProgress = Me.lblProgress
                        .pbarMaster = Me.pbarMaster
                        .mmProcessLog = Me.mmProcessLog
                        .SyncErrorLog = Me.SyncErrorLog
                        .SyncBy = "PROCESS MANAGER"

                        .MyMyWavePowerBI_API_Credentials = MyMyWavePowerBI_API_Credentials
                        ' Exports account jobs for this row. An exception here goes through the
                        ' Catch below, which logs the fixed message and ends the loop.
                        .DoTask_MYWAVE_POWERBI_FINANCE_ACACCOUNTJOB()

                        Me.SyncErrorLog = .SyncErrorLog
                    End With
                    MyMyWavePowerBITaskManager = Nothing
                Catch ex As Exception
                    Dim errmsg = "Failed to export to MyWave PowerBI"
                    SyncErrorLog.AppendLine(errmsg)
                    Throw New Exception(errmsg)
                End Try
            Next
            ' All account job rows finished, or none were returned.
            ret = True
        Catch ex As Exception
            ret = False
        Finally
            ' Always closes the connection this call opened, whichever path led here.
            MyConnection.Close()
        End Try

        ' False covers any failure: connection, procedure, row data or export. Check SyncErrorLog
        ' to tell a task failure from the others.
        Return ret
    End Function

End Class
