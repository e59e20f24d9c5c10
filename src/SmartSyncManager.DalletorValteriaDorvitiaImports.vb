Imports System.IO
Imports DevExpress.Spreadsheet
Imports System.Data.SqlClient
Imports System.Text
Imports Newtonsoft.Json
Imports System.Net.Http
Imports System.Net.Http.Headers


Partial Public Class SmartSyncManager
    ''' <summary>
    ''' Passed unchanged to each task manager.
    ''' </summary>
    ''' <summary>
    ''' These UI controls are handed to every task manager, so progress from consecutive rows
    ''' appears in the same controls.
    ''' </summary>
    ''' <summary>
    ''' Shared by all task managers and read back after each task. Failure text is appended here, so
    ''' it must not be Nothing when a DoProcess method starts.
    ''' </summary>
    ''' <summary>
    ''' Handed to every task manager as its process log target.
    ''' </summary>

    ''' <summary>
    ''' Runs the stock hierarchy import once for each active automatic task row returned for
    ''' DALLETOR_IMPORT_STOCK_HIERARCHY. Returns True when every row finished, including when there
    ''' are none. Returns False when the lookup fails or a row's task throws.
    ''' </summary>
    Function DoProcess_DALLETOR_IMPORT_STOCK_HIERARCHY() As Boolean
        Dim dt As New DataTable
        ' This line runs before the Try. If FAcDBConnection is Nothing, the NullReferenceException
        ' goes to the caller instead of becoming a False return.
        Dim acConnection As New SqlConnection(FAcDBConnection.DBConnectionString) '25/03/2016
        Try
            acConnection.Open()
            Dim strSQL As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"

            Using da As New SqlDataAdapter(strSQL, acConnection)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                ' CommandTimeout is in seconds, so the lookup may take up to ten minutes instead
                ' of the 30-second default.
                da.SelectCommand.CommandTimeout = 600
                ' The stored procedure is filtered by the enum member's name as text, so renaming
                ' that member changes which task rows come back.
                da.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.DALLETOR_IMPORT_STOCK_HIERARCHY.ToString)
                da.Fill(dt)
            End Using

            ' Zero rows means no active automatic task of this kind. The loop is skipped and the
            ' method still returns True.
            For Each drTask As DataRow In dt.Rows
                ' DBNull.ToString returns an empty string, so NULL columns reach the manager as ""
                ' and not Nothing. A column missing from the result set throws here, outside the
                ' inner Try, so the outer Catch logs it and the method returns False.
                Dim AcIntegrationProjectMID As String = drTask("AcIntegrationProjectMID").ToString
                Dim AcIntegrationTaskMID As String = drTask("AcIntegrationTaskMID").ToString
                Dim AcCompanyID As String = drTask("AcCompanyID").ToString
                Dim FileImportDirectory As String = drTask("FileImportDirectory").ToString
                Dim ServiceUrl As String = drTask("ServiceUrl").ToString
                Dim ServiceUsername As String = drTask("ServiceUsername").ToString
                Dim ServicePassword As String = drTask("ServicePassword").ToString
                Dim TaskMethod As String = drTask("TaskMethod").ToString
                Dim TaskType As String = drTask("TaskType").ToString
                Dim FileFormatFileName As String = drTask("FileFormatFileName").ToString
                Dim FileFormatType As String = drTask("FileFormatType").ToString
                Dim CSVDelimiter As String = drTask("CSVDelimiter").ToString

                Try
                    ' A new manager is built for each task row. Company, project, path, service
                    ' and file-format settings come from the row. The UI controls, trigger method
                    ' and error log are the same for every row.
                    Dim oManager As New SmartIntegrationTaskManager(FAcDBConnection)
                    oManager.AcCompanyID = AcCompanyID
                    oManager.AcIntegrationProjectMID = AcIntegrationProjectMID
                    oManager.MySyncTriggerMethod = MySyncTriggerMethod
                    oManager.lblProgress = lblProgress
                    oManager.pbarMaster = pbarMaster
                    oManager.mmProcessLog = mmProcessLog
                    oManager.SyncErrorLog = SyncErrorLog
                    oManager.SyncBy = "PROCESS MANAGER"
                    oManager.ImportPath = FileImportDirectory
                    oManager.ServiceUrl = ServiceUrl
                    oManager.ServiceUsername = ServiceUsername
                    oManager.ServicePassword = ServicePassword
                    oManager.TaskMethod = TaskMethod
                    oManager.TaskType = TaskType
                    oManager.FileFormatFileName = FileFormatFileName
                    oManager.FileFormatType = FileFormatType
                    oManager.CSVDelimiter = CSVDelimiter
                    oManager.DoTask_DALLETOR_IMPORT_STOCK_HIERARCHY() 'Note: If FileFormatType is EXCEL, the .ImportPath value must set to xlsx file path. If FileFormatType is CSV, the .ImportPath value must set to csv file path
                    ' The manager may replace the log object it was given. Reading it back keeps
                    ' this class's SyncErrorLog pointing at the log that later rows and the caller
                    ' use.
                    SyncErrorLog = oManager.SyncErrorLog
                    oManager = Nothing

                Catch ex As Exception
                    Dim strError = "Failed to import from DALLETOR Bookstore Location Excel files"
                    ' Rethrowing here leaves the For Each, so any rows after a failed one are not
                    ' run in this call. The outer Catch appends the fixed message, with the caught
                    ' exception's message, to SyncErrorLog and turns this into a False return.
                    Throw New Exception(strError & ": " & ex.Message, ex)
                End Try
            Next

            Return True

        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            Return False
        Finally
            ' Runs on success, on an empty result and on failure. acConnection is used only for
            ' the task lookup; each task manager gets FAcDBConnection instead.
            acConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same flow as DoProcess_DALLETOR_IMPORT_STOCK_HIERARCHY, applied to
    ''' DALLETOR_IMPORT_CASH_SALES_IVENDPOS rows. The enum member, the task call and the error text
    ''' are the only differences.
    ''' </summary>
    Function DoProcess_DALLETOR_IMPORT_CASH_SALES_IVENDPOS() As Boolean
        Dim dt As New DataTable
        Dim acConnection As New SqlConnection(FAcDBConnection.DBConnectionString) '25/03/2016
        Try
            acConnection.Open()
            Dim strSQL As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"

            Using da As New SqlDataAdapter(strSQL, acConnection)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                ' This enum name must match the task rows stored for this import, or the loop
                ' finds nothing and returns True.
                da.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.DALLETOR_IMPORT_CASH_SALES_IVENDPOS.ToString)
                da.Fill(dt)
            End Using

            For Each drTask As DataRow In dt.Rows
                Dim AcIntegrationProjectMID As String = drTask("AcIntegrationProjectMID").ToString
                Dim AcIntegrationTaskMID As String = drTask("AcIntegrationTaskMID").ToString
                Dim AcCompanyID As String = drTask("AcCompanyID").ToString
                Dim FileImportDirectory As String = drTask("FileImportDirectory").ToString
                Dim ServiceUrl As String = drTask("ServiceUrl").ToString
                Dim ServiceUsername As String = drTask("ServiceUsername").ToString
                Dim ServicePassword As String = drTask("ServicePassword").ToString
                Dim TaskMethod As String = drTask("TaskMethod").ToString
                Dim TaskType As String = drTask("TaskType").ToString
                Dim FileFormatFileName As String = drTask("FileFormatFileName").ToString
                Dim FileFormatType As String = drTask("FileFormatType").ToString
                Dim CSVDelimiter As String = drTask("CSVDelimiter").ToString

                Try
                    Dim oManager As New SmartIntegrationTaskManager(FAcDBConnection)
                    oManager.AcCompanyID = AcCompanyID
                    oManager.AcIntegrationProjectMID = AcIntegrationProjectMID
                    oManager.MySyncTriggerMethod = MySyncTriggerMethod
                    oManager.lblProgress = lblProgress
                    oManager.pbarMaster = pbarMaster
                    oManager.mmProcessLog = mmProcessLog
                    oManager.SyncErrorLog = SyncErrorLog
                    oManager.SyncBy = "PROCESS MANAGER"
                    oManager.ImportPath = FileImportDirectory
                    oManager.ServiceUrl = ServiceUrl
                    oManager.ServiceUsername = ServiceUsername
                    oManager.ServicePassword = ServicePassword
                    oManager.TaskMethod = TaskMethod
                    oManager.TaskType = TaskType
                    oManager.FileFormatFileName = FileFormatFileName
                    oManager.FileFormatType = FileFormatType
                    oManager.CSVDelimiter = CSVDelimiter
                    ' The first failing row stops the rest of the rows for this task type, as in
                    ' the other DoProcess methods.
                    oManager.DoTask_DALLETOR_IMPORT_CASH_SALES_IVENDPOS() 'Note: If FileFormatType is EXCEL, the .ImportPath value must set to xlsx file path. If FileFormatType is CSV, the .ImportPath value must set to csv file path
                    SyncErrorLog = oManager.SyncErrorLog
                    oManager = Nothing

                Catch ex As Exception
                    Dim strError = "Failed to import from DALLETOR Bookstore Location Excel files"

                    Throw New Exception(strError & ": " & ex.Message, ex)
                End Try
            Next

            Return True

        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            Return False
        Finally
            acConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same flow as DoProcess_DALLETOR_IMPORT_STOCK_HIERARCHY, applied to
    ''' DALLETOR_IMPORT_CASH_SALES_SHOPIFY rows.
    ''' </summary>
    Function DoProcess_DALLETOR_IMPORT_CASH_SALES_SHOPIFY() As Boolean
        Dim dt As New DataTable
        Dim acConnection As New SqlConnection(FAcDBConnection.DBConnectionString) '25/03/2016
        Try
            acConnection.Open()
            Dim strSQL As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"

            Using da As New SqlDataAdapter(strSQL, acConnection)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                ' The stored procedure receives the enum member name as text, so this must stay in
                ' step with the rows for this task.
                da.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.DALLETOR_IMPORT_CASH_SALES_SHOPIFY.ToString)
                da.Fill(dt)
            End Using

            For Each drTask As DataRow In dt.Rows
                Dim AcIntegrationProjectMID As String = drTask("AcIntegrationProjectMID").ToString
                Dim AcIntegrationTaskMID As String = drTask("AcIntegrationTaskMID").ToString
                Dim AcCompanyID As String = drTask("AcCompanyID").ToString
                Dim FileImportDirectory As String = drTask("FileImportDirectory").ToString
                Dim ServiceUrl As String = drTask("ServiceUrl").ToString
                Dim ServiceUsername As String = drTask("ServiceUsername").ToString
                Dim ServicePassword As String = drTask("ServicePassword").ToString
                Dim TaskMethod As String = drTask("TaskMethod").ToString
                Dim TaskType As String = drTask("TaskType").ToString
                Dim FileFormatFileName As String = drTask("FileFormatFileName").ToString
                Dim FileFormatType As String = drTask("FileFormatType").ToString
                Dim CSVDelimiter As String = drTask("CSVDelimiter").ToString

                Try
                    Dim oManager As New SmartIntegrationTaskManager(FAcDBConnection)
                    oManager.AcCompanyID = AcCompanyID
                    oManager.AcIntegrationProjectMID = AcIntegrationProjectMID
                    oManager.MySyncTriggerMethod = MySyncTriggerMethod
                    oManager.lblProgress = lblProgress
                    oManager.pbarMaster = pbarMaster
                    oManager.mmProcessLog = mmProcessLog
                    oManager.SyncErrorLog = SyncErrorLog
                    oManager.SyncBy = "PROCESS MANAGER"
                    oManager.ImportPath = FileImportDirectory
                    oManager.ServiceUrl = ServiceUrl
                    oManager.ServiceUsername = ServiceUsername
                    oManager.ServicePassword = ServicePassword
                    oManager.TaskMethod = TaskMethod
                    oManager.TaskType = TaskType
                    oManager.FileFormatFileName = FileFormatFileName
                    oManager.FileFormatType = FileFormatType
                    oManager.CSVDelimiter = CSVDelimiter
                    oManager.DoTask_DALLETOR_IMPORT_CASH_SALES_SHOPIFY() 'Note: If FileFormatType is EXCEL, the .ImportPath value must set to xlsx file path. If FileFormatType is CSV, the .ImportPath value must set to csv file path
                    SyncErrorLog = oManager.SyncErrorLog
                    oManager = Nothing

                Catch ex As Exception
                    Dim strError = "Failed to import from DALLETOR Bookstore Location Excel files"

                    Throw New Exception(strError & ": " & ex.Message, ex)
                End Try
            Next

            Return True

        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            Return False
        Finally
            acConnection.Close()
        End Try
    End Function

    '------- START VALTERIA - ENTERPRISE -------
    Function DoProcess_VALTERIA_IMPORT_CUS_INVOICE() As Boolean
        ' Runs the customer invoice import for each active automatic VALTERIA_IMPORT_CUS_INVOICE
        ' task row. Return values follow DoProcess_DALLETOR_IMPORT_STOCK_HIERARCHY: True after all
        ' rows or none, False on a lookup error or the first failing row.
        Dim dt As New DataTable
        Dim acConnection As New SqlConnection(FAcDBConnection.DBConnectionString) '25/03/2016
        Try
            acConnection.Open()
            Dim strSQL As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"

            Using da As New SqlDataAdapter(strSQL, acConnection)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                da.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.VALTERIA_IMPORT_CUS_INVOICE.ToString)
                da.Fill(dt)
            End Using

            For Each drTask As DataRow In dt.Rows
                Dim AcIntegrationProjectMID As String = drTask("AcIntegrationProjectMID").ToString
                Dim AcIntegrationTaskMID As String = drTask("AcIntegrationTaskMID").ToString
                Dim AcCompanyID As String = drTask("AcCompanyID").ToString
                Dim FileImportDirectory As String = drTask("FileImportDirectory").ToString
                Dim ServiceUrl As String = drTask("ServiceUrl").ToString
                Dim ServiceUsername As String = drTask("ServiceUsername").ToString
                Dim ServicePassword As String = drTask("ServicePassword").ToString
                Dim TaskMethod As String = drTask("TaskMethod").ToString
                Dim TaskType As String = drTask("TaskType").ToString
                Dim FileFormatFileName As String = drTask("FileFormatFileName").ToString
                Dim FileFormatType As String = drTask("FileFormatType").ToString
                Dim CSVDelimiter As String = drTask("CSVDelimiter").ToString

                Try
                    Dim oManager As New SmartIntegrationTaskManager(FAcDBConnection)
                    oManager.AcCompanyID = AcCompanyID
                    oManager.AcIntegrationProjectMID = AcIntegrationProjectMID
                    oManager.MySyncTriggerMethod = MySyncTriggerMethod
                    oManager.lblProgress = lblProgress
                    oManager.pbarMaster = pbarMaster
                    oManager.mmProcessLog = mmProcessLog
                    oManager.SyncErrorLog = SyncErrorLog
                    oManager.SyncBy = "PROCESS MANAGER"
                    oManager.ImportPath = FileImportDirectory
                    oManager.ServiceUrl = ServiceUrl
                    oManager.ServiceUsername = ServiceUsername
                    oManager.ServicePassword = ServicePassword
                    oManager.TaskMethod = TaskMethod
                    oManager.TaskType = TaskType
                    oManager.FileFormatFileName = FileFormatFileName
                    oManager.FileFormatType = FileFormatType
                    oManager.CSVDelimiter = CSVDelimiter
                    oManager.DoTask_VALTERIA_IMPORT_CUS_INVOICE() 'Note: If FileFormatType is EXCEL, the .ImportPath value must set to xlsx file path. If FileFormatType is CSV, the .ImportPath value must set to csv file path
                    SyncErrorLog = oManager.SyncErrorLog
                    oManager = Nothing

                Catch ex As Exception
                    Dim strError = "Failed to import from Synero University Customer Invoice Excel files"

                    ' The fixed message is rethrown with the caught exception's message, and the
                    ' outer Catch logs it and turns it into a False return.
                    Throw New Exception(strError & ": " & ex.Message, ex)
                End Try
            Next

            Return True

        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            Return False
        Finally
            acConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs the customer credit note import for each active automatic
    ''' VALTERIA_IMPORT_CUS_CREDIT_NOTE task row. Return values match the other DoProcess methods.
    ''' </summary>
    Function DoProcess_VALTERIA_IMPORT_CUS_CREDIT_NOTE() As Boolean
        Dim dt As New DataTable
        Dim acConnection As New SqlConnection(FAcDBConnection.DBConnectionString) '25/03/2016
        Try
            acConnection.Open()
            Dim strSQL As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"

            Using da As New SqlDataAdapter(strSQL, acConnection)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                da.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.VALTERIA_IMPORT_CUS_CREDIT_NOTE.ToString)
                da.Fill(dt)
            End Using

            For Each drTask As DataRow In dt.Rows
                Dim AcIntegrationProjectMID As String = drTask("AcIntegrationProjectMID").ToString
                Dim AcIntegrationTaskMID As String = drTask("AcIntegrationTaskMID").ToString
                Dim AcCompanyID As String = drTask("AcCompanyID").ToString
                Dim FileImportDirectory As String = drTask("FileImportDirectory").ToString
                Dim ServiceUrl As String = drTask("ServiceUrl").ToString
                Dim ServiceUsername As String = drTask("ServiceUsername").ToString
                Dim ServicePassword As String = drTask("ServicePassword").ToString
                Dim TaskMethod As String = drTask("TaskMethod").ToString
                Dim TaskType As String = drTask("TaskType").ToString
                Dim FileFormatFileName As String = drTask("FileFormatFileName").ToString
                Dim FileFormatType As String = drTask("FileFormatType").ToString
                Dim CSVDelimiter As String = drTask("CSVDelimiter").ToString

                Try
                    Dim oManager As New SmartIntegrationTaskManager(FAcDBConnection)
                    oManager.AcCompanyID = AcCompanyID
                    oManager.AcIntegrationProjectMID = AcIntegrationProjectMID
                    oManager.MySyncTriggerMethod = MySyncTriggerMethod
                    oManager.lblProgress = lblProgress
                    oManager.pbarMaster = pbarMaster
                    oManager.mmProcessLog = mmProcessLog
                    oManager.SyncErrorLog = SyncErrorLog
                    oManager.SyncBy = "PROCESS MANAGER"
                    oManager.ImportPath = FileImportDirectory
                    oManager.ServiceUrl = ServiceUrl
                    oManager.ServiceUsername = ServiceUsername
                    oManager.ServicePassword = ServicePassword
                    oManager.TaskMethod = TaskMethod
                    oManager.TaskType = TaskType
                    oManager.FileFormatFileName = FileFormatFileName
                    oManager.FileFormatType = FileFormatType
                    oManager.CSVDelimiter = CSVDelimiter
                    ' The task method name ends in _CN while the enum member ends in _CREDIT_NOTE.
                    ' The pairing exists only here, so renaming either one means updating both
                    ' places.
                    oManager.DoTask_VALTERIA_IMPORT_CUS_CN() 'Note: If FileFormatType is EXCEL, the .ImportPath value must set to xlsx file path. If FileFormatType is CSV, the .ImportPath value must set to csv file path
                    SyncErrorLog = oManager.SyncErrorLog
                    oManager = Nothing

                Catch ex As Exception
                    Dim strError = "Failed to import from Synero University Customer Credit Note Excel files"

                    Throw New Exception(strError & ": " & ex.Message, ex)
                End Try
            Next

            Return True

        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            Return False
        Finally
            acConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs the customer debit note import for each active automatic
    ''' VALTERIA_IMPORT_CUS_DEBIT_NOTE task row. Return values match the other DoProcess methods.
    ''' </summary>
    Function DoProcess_VALTERIA_IMPORT_CUS_DEBIT_NOTE() As Boolean
        Dim dt As New DataTable
        Dim acConnection As New SqlConnection(FAcDBConnection.DBConnectionString) '25/03/2016
        Try
            acConnection.Open()
            Dim strSQL As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"

            Using da As New SqlDataAdapter(strSQL, acConnection)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                da.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.VALTERIA_IMPORT_CUS_DEBIT_NOTE.ToString)
                da.Fill(dt)
            End Using

            For Each drTask As DataRow In dt.Rows
                Dim AcIntegrationProjectMID As String = drTask("AcIntegrationProjectMID").ToString
                Dim AcIntegrationTaskMID As String = drTask("AcIntegrationTaskMID").ToString
                Dim AcCompanyID As String = drTask("AcCompanyID").ToString
                Dim FileImportDirectory As String = drTask("FileImportDirectory").ToString
                Dim ServiceUrl As String = drTask("ServiceUrl").ToString
                Dim ServiceUsername As String = drTask("ServiceUsername").ToString
                Dim ServicePassword As String = drTask("ServicePassword").ToString
                Dim TaskMethod As String = drTask("TaskMethod").ToString
                Dim TaskType As String = drTask("TaskType").ToString
                Dim FileFormatFileName As String = drTask("FileFormatFileName").ToString
                Dim FileFormatType As String = drTask("FileFormatType").ToString
                Dim CSVDelimiter As String = drTask("CSVDelimiter").ToString

                Try
                    Dim oManager As New SmartIntegrationTaskManager(FAcDBConnection)
                    oManager.AcCompanyID = AcCompanyID
                    oManager.AcIntegrationProjectMID = AcIntegrationProjectMID
                    oManager.MySyncTriggerMethod = MySyncTriggerMethod
                    oManager.lblProgress = lblProgress
                    oManager.pbarMaster = pbarMaster
                    oManager.mmProcessLog = mmProcessLog
                    oManager.SyncErrorLog = SyncErrorLog
                    oManager.SyncBy = "PROCESS MANAGER"
                    oManager.ImportPath = FileImportDirectory
                    oManager.ServiceUrl = ServiceUrl
                    oManager.ServiceUsername = ServiceUsername
                    oManager.ServicePassword = ServicePassword
                    oManager.TaskMethod = TaskMethod
                    oManager.TaskType = TaskType
                    oManager.FileFormatFileName = FileFormatFileName
                    oManager.FileFormatType = FileFormatType
                    oManager.CSVDelimiter = CSVDelimiter
                    ' The task method name ends in _DN while the enum member ends in _DEBIT_NOTE.
                    ' The pairing exists only here, so renaming either one means updating both
                    ' places.
                    oManager.DoTask_VALTERIA_IMPORT_CUS_DN() 'Note: If FileFormatType is EXCEL, the .ImportPath value must set to xlsx file path. If FileFormatType is CSV, the .ImportPath value must set to csv file path
                    SyncErrorLog = oManager.SyncErrorLog
                    oManager = Nothing

                Catch ex As Exception
                    Dim strError = "Failed to import from Synero University Customer Debit Note Excel files"

                    Throw New Exception(strError & ": " & ex.Message, ex)
                End Try
            Next

            Return True

        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            Return False
        Finally
            acConnection.Close()
        End Try
    End Function
    '------- END VALTERIA - ENTERPRISE -------

    '-------------------------------------22/02/2023 START DORVITIA - CONSUMER---------------------------------------------
    Function DoProcess_DORVITIA_IMPORT_STOCK() As Boolean
        ' Runs the stock import for each active automatic DORVITIA_IMPORT_STOCK task row. Return
        ' values match the other DoProcess methods.
        Dim dt As New DataTable
        Dim acConnection As New SqlConnection(FAcDBConnection.DBConnectionString) '25/03/2016
        Try
            acConnection.Open()
            Dim strSQL As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"

            Using da As New SqlDataAdapter(strSQL, acConnection)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                da.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.DORVITIA_IMPORT_STOCK.ToString)
                da.Fill(dt)
            End Using

            For Each drTask As DataRow In dt.Rows
                Dim AcIntegrationProjectMID As String = drTask("AcIntegrationProjectMID").ToString
                Dim AcIntegrationTaskMID As String = drTask("AcIntegrationTaskMID").ToString
                Dim AcCompanyID As String = drTask("AcCompanyID").ToString
                Dim FileImportDirectory As String = drTask("FileImportDirectory").ToString
                Dim ServiceUrl As String = drTask("ServiceUrl").ToString
                Dim ServiceUsername As String = drTask("ServiceUsername").ToString
                Dim ServicePassword As String = drTask("ServicePassword").ToString
                Dim TaskMethod As String = drTask("TaskMethod").ToString
                Dim TaskType As String = drTask("TaskType").ToString
                Dim FileFormatFileName As String = drTask("FileFormatFileName").ToString
                Dim FileFormatType As String = drTask("FileFormatType").ToString
                Dim CSVDelimiter As String = drTask("CSVDelimiter").ToString

                Try
                    Dim oManager As New SmartIntegrationTaskManager(FAcDBConnection)
                    oManager.AcCompanyID = AcCompanyID
                    oManager.AcIntegrationProjectMID = AcIntegrationProjectMID
                    oManager.MySyncTriggerMethod = MySyncTriggerMethod
                    oManager.lblProgress = lblProgress
                    oManager.pbarMaster = pbarMaster
                    oManager.mmProcessLog = mmProcessLog
                    oManager.SyncErrorLog = SyncErrorLog
                    oManager.SyncBy = "PROCESS MANAGER"
                    oManager.ImportPath = FileImportDirectory
                    oManager.ServiceUrl = ServiceUrl
                    oManager.ServiceUsername = ServiceUsername
                    oManager.ServicePassword = ServicePassword
                    oManager.TaskMethod = TaskMethod
                    oManager.TaskType = TaskType
                    oManager.FileFormatFileName = FileFormatFileName
                    oManager.FileFormatType = FileFormatType
                    oManager.CSVDelimiter = CSVDelimiter
                    ' ImportPath receives the row's FileImportDirectory value unchanged. Whatever
                    ' the task needs there, as described in the note, has to come from the task
                    ' row.
                    oManager.DoTask_DORVITIA_IMPORT_STOCK() 'Note: If FileFormatType is EXCEL, the .ImportPath value must set to xlsx file path. If FileFormatType is CSV, the .ImportPath value must set to csv file path
                    SyncErrorLog = oManager.SyncErrorLog
                    oManager = Nothing

                Catch ex As Exception
                    Dim strError = "Failed to import from DORVITIA Stock Excel files"

                    Throw New Exception(strError & ": " & ex.Message, ex)
                End Try
            Next

            Return True

        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            Return False
        Finally
            acConnection.Close()
        End Try
    End Function

    Function DoProcess_DORVITIA_IMPORT_CUS_INVOICE() As Boolean
        ' Runs the customer invoice import for each active automatic DORVITIA_IMPORT_CUS_INVOICE
        ' task row. Return values match the other DoProcess methods.
        Dim dt As New DataTable
        Dim acConnection As New SqlConnection(FAcDBConnection.DBConnectionString) '25/03/2016
        Try
            acConnection.Open()
            Dim strSQL As String = "pfGetIntegrationProjectTaskAsForActiveAutoTask"

            Using da As New SqlDataAdapter(strSQL, acConnection)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                da.SelectCommand.Parameters.AddWithValue("AcIntegrationTaskMID", SmartIntegrationTaskBase.IntegrationTaskEnum.DORVITIA_IMPORT_CUS_INVOICE.ToString)
                da.Fill(dt)
            End Using

            For Each drTask As DataRow In dt.Rows
                Dim AcIntegrationProjectMID As String = drTask("AcIntegrationProjectMID").ToString
                Dim AcIntegrationTaskMID As String = drTask("AcIntegrationTaskMID").ToString
                Dim AcCompanyID As String = drTask("AcCompanyID").ToString
                Dim FileImportDirectory As String = drTask("FileImportDirectory").ToString
                Dim ServiceUrl As String = drTask("ServiceUrl").ToString
                Dim ServiceUsername As String = drTask("ServiceUsername").ToString
                Dim ServicePassword As String = drTask("ServicePassword").ToString
                Dim TaskMethod As String = drTask("TaskMethod").ToString
                Dim TaskType As String = drTask("TaskType").ToString
                Dim FileFormatFileName As String = drTask("FileFormatFileName").ToString
                Dim FileFormatType As String = drTask("FileFormatType").ToString
                Dim CSVDelimiter As String = drTask("CSVDelimiter").ToString

                Try
                    Dim oManager As New SmartIntegrationTaskManager(FAcDBConnection)
                    oManager.AcCompanyID = AcCompanyID
                    oManager.AcIntegrationProjectMID = AcIntegrationProjectMID
                    oManager.MySyncTriggerMethod = MySyncTriggerMethod
                    oManager.lblProgress = lblProgress
                    oManager.pbarMaster = pbarMaster
                    oManager.mmProcessLog = mmProcessLog
                    oManager.SyncErrorLog = SyncErrorLog
                    oManager.SyncBy = "PROCESS MANAGER"
                    oManager.ImportPath = FileImportDirectory
                    oManager.ServiceUrl = ServiceUrl
                    oManager.ServiceUsername = ServiceUsername
                    oManager.ServicePassword = ServicePassword
                    oManager.TaskMethod = TaskMethod
                    oManager.TaskType = TaskType
                    oManager.FileFormatFileName = FileFormatFileName
                    oManager.FileFormatType = FileFormatType
                    oManager.CSVDelimiter = CSVDelimiter
                    oManager.DoTask_DORVITIA_IMPORT_CUS_INVOICE() 'Note: If FileFormatType is EXCEL, the .ImportPath value must set to xlsx file path. If FileFormatType is CSV, the .ImportPath value must set to csv file path
                    SyncErrorLog = oManager.SyncErrorLog
                    oManager = Nothing
                Catch ex As Exception
                    Dim strError = "Failed to import from Dorvitia Customer Invoice Excel files"

                    ' The fixed message is rethrown with the caught exception's message, and the
                    ' outer Catch logs it and turns it into a False return. Rows after this one
                    ' are not run in this call.
                    Throw New Exception(strError & ": " & ex.Message, ex)
                End Try
            Next

            Return True

        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            Return False
        Finally
            acConnection.Close()
        End Try
    End Function

    '--------------------------------------------------22/02/2023 END DORVITIA - CONSUMER---------------------------------------------
End Class
