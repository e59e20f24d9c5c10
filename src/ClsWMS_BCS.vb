' Exports warehouse data to text files: two master-data tasks (customer, location) and three
' document tasks (customer credit note, customer invoice, purchase order), each a WMSBCSTaskBase
' subclass that sets its task ID in the constructor and overrides DoSyncData. Master-data tasks
' run one stored procedure and append every returned OutputRow line to a single file. Document
' tasks first fetch a list of document numbers, then, for each number, fetch that document's
' OutputRow lines, append them to a per-document file and record the export through
' pfAcWMSBCSExportAddNewUpdateExists. If a document fails, its record is removed through
' pfAcWMSBCSExportRemove. Every outcome is reported through AddToTaskLog, and failures also set
' SyncStatus and append to SyncErrorLog.
Imports System.Data.SqlClient
Imports System.Text

#Region "WMS BCS - Export Classes"

''' <summary>
''' Master-data export for customers, written as one file per run.
''' </summary>
Public Class WMSBCSTaskRun_Export_Customer : Inherits WMSBCSTaskBase

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        ' The enum value is later sent as its member name through ToString, so WMSBCS_EXP_CUSTOMER
        ' reaches the database as the text "WMSBCS_EXP_CUSTOMER". It is also used to look up which
        ' stored procedure to run.
        AcWMSBCSTaskMID = WMSBCSTaskEnum.WMSBCS_EXP_CUSTOMER
    End Sub

    ''' <summary>
    ''' Runs the base step first, then fills one table from the sync procedure and writes all of its
    ''' rows to one file in a single append.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim dtSync As New DataTable
        Dim syncBuilder As New StringBuilder

        ' The connection is created outside the Try so that Finally can close it. It is opened
        ' inside the Try, so a failure to connect is caught and logged like any other error.
        Dim sqlConn As New SqlConnection(myDBConnection.DBConnectionString)

        Try
            Dim strTaskLogType As String = "SyncData"

            Dim strStoredProc As String = "pfSyncWMSBCSAcCustomerSelect"
            ' The default procedure name, the task ID and the "SyncData" log type are passed to
            ' GetWMSTaskStoredProcName, and its result replaces the default name.
            strStoredProc = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString, strTaskLogType, strStoredProc)

            sqlConn.Open()

            Using sqlDtpSyncData As New SqlDataAdapter(strStoredProc, sqlConn)
                With sqlDtpSyncData
                    .SelectCommand.CommandType = 4    'StoredProcedure
                    ' The timeout is in seconds, so 600 gives the procedure ten minutes before the
                    ' command throws.
                    .SelectCommand.CommandTimeout = 600
                    ' The parameter names must match the procedure's parameters. AddWithValue
                    ' infers the SQL type from each .NET value, and IsUpdateOnly is always sent as
                    ' the literal "Y".
                    With .SelectCommand.Parameters
                        .AddWithValue("AcWMSBCSProjectMID", AcWMSBCSProjectMID)
                        .AddWithValue("AcWMSBCSTaskMID", AcWMSBCSTaskMID.ToString)
                        .AddWithValue("IsUpdateOnly", "Y")
                        .AddWithValue("LastSyncDate", GetLastSyncDateByType())
                    End With

                    ' The connection is already open, so Fill leaves it open and Finally is the
                    ' only place it gets closed.
                    .Fill(dtSync)
                End With
            End Using

            ' With no rows, no file is created or touched, and only a log entry with
            ' Err_Msg_Export is written.
            If dtSync.Rows.Count > 0 Then
                'Export data to text file
                Dim RecCount As Integer = 0

                For Each dr As DataRow In dtSync.Rows
                    ' Every row must have an OutputRow column. A DBNull value becomes an empty
                    ' string here, which still adds a blank line.
                    syncBuilder.AppendLine(dr("OutputRow").ToString)
                    RecCount += 1
                Next

                ' The two parts are joined with no separator, so ExportPath must already end in
                ' one. An empty document number is passed because this export has one file per
                ' task, not per document.
                Dim filePath As String = String.Format("{0}{1}", ExportPath, GetFileName(""))

                ' Create or append to the file
                Using writer As New IO.StreamWriter(filePath, True)
                    ' AppendLine leaves a trailing newline, and TrimEnd removes it. For example,
                    ' rows A, B and C become "A\r\nB\r\nC" in the file. The True argument opens
                    ' the file in append mode, so an existing file of the same name grows instead
                    ' of being replaced.
                    writer.Write(syncBuilder.ToString.TrimEnd)
                    writer.Close()
                End Using

                ' RecCount is incremented once per row, so it always equals dtSync.Rows.Count when
                ' it is logged.
                AddToTaskLog(filePath, dtSync.Rows.Count, RecCount, 0, String.Empty, syncBuilder.ToString)
            Else
                ' Both the path and the record count are logged as empty, with Err_Msg_Export as
                ' the message.
                AddToTaskLog(String.Empty, dtSync.Rows.Count, 0, 0, Err_Msg_Export, syncBuilder.ToString)
            End If
        Catch ex As Exception
            ' Any failure, whether connecting, resolving the procedure name, filling or writing
            ' the file, marks the whole task as failed. The row count and text gathered up to that
            ' point are still logged.
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)

            AddToTaskLog(String.Empty, dtSync.Rows.Count, 0, 0, ex.Message, syncBuilder.ToString)
        Finally
            ' The connection is closed whether or not an error occurred.
            sqlConn.Close()
        End Try
    End Sub

End Class

''' <summary>
''' Document export for customer credit notes, producing one file and one export record per document
''' number.
''' </summary>
Public Class WMSBCSTaskRun_Export_Customer_Credit_Note : Inherits WMSBCSTaskBase

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        AcWMSBCSTaskMID = WMSBCSTaskEnum.WMSBCS_EXP_CUSTOMER_CREDIT_NOTE
    End Sub

    ''' <summary>
    ''' Works in two phases on a single open connection. The Get procedure lists the document
    ''' numbers; then, for each number, the Sync procedure returns that document's lines, which are
    ''' written to a file and recorded as exported.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim sqlConn As New SqlConnection(myDBConnection.DBConnectionString)
        ' The connection is opened before the Try and shared by every adapter and command in the
        ' loop, including the removal command inside the inner Catch.
        sqlConn.Open()

        Dim dtSync As New DataTable
        Try
            Dim strTaskLogTypeGet As String = "GetData"
            Dim strStoredProcGet As String = "pfGetWMSBCSAcCusCreditNoteSelect"

            Dim strTaskLogTypeSync As String = "SyncData"
            Dim strStoredProcSync As String = "pfSyncWMSBCSAcCusCreditNoteSelect"
            ' The two procedure names are resolved separately under the log types "GetData" and
            ' "SyncData", so each phase can be redirected on its own.
            strStoredProcGet = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString, strTaskLogTypeGet, strStoredProcGet)
            strStoredProcSync = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString, strTaskLogTypeSync, strStoredProcSync)

            Using sqlDtpSyncData As New SqlDataAdapter(strStoredProcGet, sqlConn)
                With sqlDtpSyncData
                    .SelectCommand.CommandType = 4    'StoredProcedure
                    .SelectCommand.CommandTimeout = 600
                    With .SelectCommand.Parameters
                        .AddWithValue("AcWMSBCSProjectMID", AcWMSBCSProjectMID)
                        .AddWithValue("AcWMSBCSTaskMID", AcWMSBCSTaskMID.ToString)
                        .AddWithValue("IsUpdateOnly", "Y")
                        ' These are the same four parameters the Sync phase sends. The Sync phase
                        ' adds DocumentNo as a fifth.
                        .AddWithValue("LastSyncDate", GetLastSyncDateByType)
                    End With

                    ' The Get procedure's result must include a DocumentNo column, which the loop
                    ' reads.
                    .Fill(dtSync)
                End With
            End Using

            ' An empty document list is logged once here, and the loop below then has nothing to
            ' iterate.
            If dtSync.Rows.Count = 0 Then
                AddToTaskLog(String.Empty, dtSync.Rows.Count, 0, 0, Err_Msg_Export, String.Empty)
            End If

            ' Each document is processed inside its own Try, so a failure on one document is
            ' logged and the loop moves on to the next.
            For Each dr As DataRow In dtSync.Rows
                Dim DocumentNoString As String = dr("DocumentNo").ToString

                ' A fresh table and builder for each document keep one document's lines out of
                ' another document's file and log.
                Dim dtDocumentData As New DataTable
                Dim syncBuilderDocumentData As New StringBuilder

                If dtSync.Rows.Count = 0 Then
                    AddToTaskLog(String.Empty, dtSync.Rows.Count, 0, 0, Err_Msg_Export, String.Empty)
                Else
                    Try
                        Using sqlDtpSyncData As New SqlDataAdapter(strStoredProcSync, sqlConn)
                            With sqlDtpSyncData
                                .SelectCommand.CommandType = 4    'StoredProcedure
                                .SelectCommand.CommandTimeout = 600
                                With .SelectCommand.Parameters
                                    .AddWithValue("AcWMSBCSProjectMID", AcWMSBCSProjectMID)
                                    .AddWithValue("AcWMSBCSTaskMID", AcWMSBCSTaskMID.ToString)
                                    .AddWithValue("IsUpdateOnly", "Y")
                                    .AddWithValue("LastSyncDate", GetLastSyncDateByType)
                                    ' DocumentNo narrows the Sync procedure to the document
                                    ' currently being processed.
                                    .AddWithValue("DocumentNo", DocumentNoString)
                                End With

                                .Fill(dtDocumentData)
                            End With
                        End Using

                        For Each dataDr As DataRow In dtDocumentData.Rows
                            syncBuilderDocumentData.AppendLine(dataDr("OutputRow").ToString)
                        Next

                        ' The file name comes from GetFileName with the document number. If the
                        ' same number comes back in a later run, its lines are appended to the
                        ' existing file.
                        Dim filePath As String = String.Format("{0}{1}", ExportPath, GetFileName(DocumentNoString))

                        ' Create or append to the file
                        Using writer As New IO.StreamWriter(filePath, True)
                            ' TrimEnd removes the final newline and any other trailing whitespace
                            ' from the last line before the file is appended.
                            writer.Write(syncBuilderDocumentData.ToString.TrimEnd)
                            writer.Close()
                        End Using

                        ' The export is recorded only after the file write succeeds. The record
                        ' carries a fixed document-type label, the document number, the project ID
                        ' and a fixed user ID.
                        Dim sqlcmdAddNew As New SqlCommand("pfAcWMSBCSExportAddNewUpdateExists", sqlConn)
                        Using sqlcmdAddNew
                            With sqlcmdAddNew
                                .CommandType = 4
                                .CommandTimeout = 600
                                With .Parameters
                                    .AddWithValue("DocumentType", "Customer Credit Note")
                                    .AddWithValue("DocumentNo", DocumentNoString)
                                    .AddWithValue("AcWMSBCSProjectMID", AcWMSBCSProjectMID)
                                    .AddWithValue("AcUserID", "SMART")
                                End With

                                .ExecuteNonQuery()
                            End With
                        End Using

                        ' The fetched row count is passed for both count arguments, because every
                        ' fetched line is written.
                        AddToTaskLog(filePath, dtDocumentData.Rows.Count, dtDocumentData.Rows.Count, 0, String.Empty, syncBuilderDocumentData.ToString)
                    Catch ex As Exception
                        ' One failed document marks the whole run as failed, even if other
                        ' documents export successfully.
                        SyncStatus = SyncStatusEnum.Failed
                        SyncErrorLog.AppendLine(ex.Message)

                        ' Removes the export record for this document type and number. A file that
                        ' was already written is left on disk. If this command itself throws, the
                        ' exception escapes to the outer Catch and no further documents are
                        ' processed.
                        Dim sqlcmdAddNew As New SqlCommand("pfAcWMSBCSExportRemove", sqlConn)
                        Using sqlcmdAddNew
                            With sqlcmdAddNew
                                .CommandType = 4
                                .CommandTimeout = 600
                                With .Parameters
                                    .AddWithValue("DocumentType", "Customer Credit Note")
                                    .AddWithValue("DocumentNo", DocumentNoString)
                                End With

                                .ExecuteNonQuery()
                            End With
                        End Using

                        ' The log receives the lines built before the failure, which may be all of
                        ' them if only the record step failed.
                        AddToTaskLog(String.Empty, dtDocumentData.Rows.Count, 0, 0, ex.Message, syncBuilderDocumentData.ToString)
                    End Try
                End If
            Next
        Catch ex As Exception
            ' This catches failures while resolving procedure names or fetching the document list,
            ' and errors thrown from the inner Catch.
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)

            AddToTaskLog(String.Empty, dtSync.Rows.Count, 0, 0, ex.Message, String.Empty)
        End Try

        ' The connection is closed after the Try rather than in a Finally.
        sqlConn.Close()
    End Sub

End Class

''' <summary>
''' Document export for customer invoices. It follows the same flow as the credit note task, with
''' its own procedures and document-type label.
''' </summary>
Public Class WMSBCSTaskRun_Export_Customer_Invoice : Inherits WMSBCSTaskBase

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        AcWMSBCSTaskMID = WMSBCSTaskEnum.WMSBCS_EXP_CUSTOMER_INVOICE
    End Sub

    ''' <summary>
    ''' Fetches the invoice numbers, then exports and records each one separately on the shared
    ''' connection.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim sqlConn As New SqlConnection(myDBConnection.DBConnectionString)
        sqlConn.Open()

        Dim dtSync As New DataTable
        Try
            Dim strTaskLogTypeGet As String = "GetData"
            Dim strStoredProcGet As String = "pfGetWMSBCSAcCusInvoiceSelect"

            Dim strTaskLogTypeSync As String = "SyncData"
            Dim strStoredProcSync As String = "pfSyncWMSBCSAcCusInvoiceSelect"
            strStoredProcGet = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString, strTaskLogTypeGet, strStoredProcGet)
            ' As with credit notes, the list and detail procedures are resolved separately under
            ' "GetData" and "SyncData".
            strStoredProcSync = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString, strTaskLogTypeSync, strStoredProcSync)

            Using sqlDtpSyncData As New SqlDataAdapter(strStoredProcGet, sqlConn)
                With sqlDtpSyncData
                    .SelectCommand.CommandType = 4    'StoredProcedure
                    .SelectCommand.CommandTimeout = 600
                    With .SelectCommand.Parameters
                        .AddWithValue("AcWMSBCSProjectMID", AcWMSBCSProjectMID)
                        .AddWithValue("AcWMSBCSTaskMID", AcWMSBCSTaskMID.ToString)
                        .AddWithValue("IsUpdateOnly", "Y")
                        .AddWithValue("LastSyncDate", GetLastSyncDateByType)
                    End With

                    .Fill(dtSync)
                End With
            End Using

            If dtSync.Rows.Count = 0 Then
                AddToTaskLog(String.Empty, dtSync.Rows.Count, 0, 0, Err_Msg_Export, String.Empty)
            End If

            For Each dr As DataRow In dtSync.Rows
                ' The DocumentNo value is reused in the file name, the Sync parameters and both
                ' record procedures, so all of them refer to the same document.
                Dim DocumentNoString As String = dr("DocumentNo").ToString

                Dim dtDocumentData As New DataTable
                Dim syncBuilderDocumentData As New StringBuilder

                If dtSync.Rows.Count = 0 Then
                    AddToTaskLog(String.Empty, dtSync.Rows.Count, 0, 0, Err_Msg_Export, String.Empty)
                Else
                    Try
                        Using sqlDtpSyncData As New SqlDataAdapter(strStoredProcSync, sqlConn)
                            With sqlDtpSyncData
                                .SelectCommand.CommandType = 4    'StoredProcedure
                                .SelectCommand.CommandTimeout = 600
                                With .SelectCommand.Parameters
                                    .AddWithValue("AcWMSBCSProjectMID", AcWMSBCSProjectMID)
                                    .AddWithValue("AcWMSBCSTaskMID", AcWMSBCSTaskMID.ToString)
                                    .AddWithValue("IsUpdateOnly", "Y")
                                    .AddWithValue("LastSyncDate", GetLastSyncDateByType)
                                    .AddWithValue("DocumentNo", DocumentNoString)
                                End With

                                .Fill(dtDocumentData)
                            End With
                        End Using

                        For Each dataDr As DataRow In dtDocumentData.Rows
                            syncBuilderDocumentData.AppendLine(dataDr("OutputRow").ToString)
                        Next

                        ' Each invoice number gets its own file from GetFileName, opened in append
                        ' mode.
                        Dim filePath As String = String.Format("{0}{1}", ExportPath, GetFileName(DocumentNoString))

                        ' Create or append to the file
                        Using writer As New IO.StreamWriter(filePath, True)
                            writer.Write(syncBuilderDocumentData.ToString.TrimEnd)
                            writer.Close()
                        End Using

                        ' The export record uses the label "Customer Invoice".
                        ' pfAcWMSBCSExportRemove must receive the same label to find the record
                        ' again.
                        Dim sqlcmdAddNew As New SqlCommand("pfAcWMSBCSExportAddNewUpdateExists", sqlConn)
                        Using sqlcmdAddNew
                            With sqlcmdAddNew
                                .CommandType = 4
                                .CommandTimeout = 600
                                With .Parameters
                                    .AddWithValue("DocumentType", "Customer Invoice")
                                    .AddWithValue("DocumentNo", DocumentNoString)
                                    .AddWithValue("AcWMSBCSProjectMID", AcWMSBCSProjectMID)
                                    .AddWithValue("AcUserID", "SMART")
                                End With

                                .ExecuteNonQuery()
                            End With
                        End Using

                        AddToTaskLog(filePath, dtDocumentData.Rows.Count, dtDocumentData.Rows.Count, 0, String.Empty, syncBuilderDocumentData.ToString)
                    Catch ex As Exception
                        ' A failed invoice sets the run status to failed, and processing continues
                        ' with the next number.
                        SyncStatus = SyncStatusEnum.Failed
                        SyncErrorLog.AppendLine(ex.Message)

                        ' Undoes the export record under the same label and number. The written
                        ' file is not deleted.
                        Dim sqlcmdAddNew As New SqlCommand("pfAcWMSBCSExportRemove", sqlConn)
                        Using sqlcmdAddNew
                            With sqlcmdAddNew
                                .CommandType = 4
                                .CommandTimeout = 600
                                With .Parameters
                                    .AddWithValue("DocumentType", "Customer Invoice")
                                    .AddWithValue("DocumentNo", DocumentNoString)
                                End With

                                .ExecuteNonQuery()
                            End With
                        End Using

                        AddToTaskLog(String.Empty, dtDocumentData.Rows.Count, 0, 0, ex.Message, syncBuilderDocumentData.ToString)
                    End Try
                End If
            Next
        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)

            AddToTaskLog(String.Empty, dtSync.Rows.Count, 0, 0, ex.Message, String.Empty)
        End Try

        ' Closes the connection shared by every invoice processed in this run.
        sqlConn.Close()
    End Sub

End Class

''' <summary>
''' Master-data export for locations, following the same single-file flow as the customer task but
''' using the location procedure.
''' </summary>
Public Class WMSBCSTaskRun_Export_Location : Inherits WMSBCSTaskBase

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        AcWMSBCSTaskMID = WMSBCSTaskEnum.WMSBCS_EXP_LOCATION
    End Sub

    ''' <summary>
    ''' Fills one table from the resolved location procedure and appends every OutputRow to one file
    ''' named with an empty document number.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim dtSync As New DataTable
        Dim syncBuilder As New StringBuilder

        Dim sqlConn As New SqlConnection(myDBConnection.DBConnectionString)

        Try
            Dim strTaskLogType As String = "SyncData"

            Dim strStoredProc As String = "pfSyncWMSBCSAcLocationSelect"
            strStoredProc = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString, strTaskLogType, strStoredProc)

            ' Opening inside the Try lets a connection failure reach the Catch, which logs it and
            ' marks the task failed.
            sqlConn.Open()

            Using sqlDtpSyncData As New SqlDataAdapter(strStoredProc, sqlConn)
                With sqlDtpSyncData
                    .SelectCommand.CommandType = 4    'StoredProcedure
                    .SelectCommand.CommandTimeout = 600
                    With .SelectCommand.Parameters
                        .AddWithValue("AcWMSBCSProjectMID", AcWMSBCSProjectMID)
                        .AddWithValue("AcWMSBCSTaskMID", AcWMSBCSTaskMID.ToString)
                        .AddWithValue("IsUpdateOnly", "Y")
                        .AddWithValue("LastSyncDate", GetLastSyncDateByType())
                    End With

                    .Fill(dtSync)
                End With
            End Using

            If dtSync.Rows.Count > 0 Then
                'Export data to text file
                Dim RecCount As Integer = 0

                For Each dr As DataRow In dtSync.Rows
                    syncBuilder.AppendLine(dr("OutputRow").ToString)
                    RecCount += 1
                Next

                ' As in the customer export, ExportPath must end with a separator, because nothing
                ' is inserted between it and the file name.
                Dim filePath As String = String.Format("{0}{1}", ExportPath, GetFileName(""))

                ' Create or append to the file
                Using writer As New IO.StreamWriter(filePath, True)
                    ' The file is opened in append mode, and trailing whitespace is trimmed before
                    ' the single write.
                    writer.Write(syncBuilder.ToString.TrimEnd)
                    writer.Close()
                End Using

                AddToTaskLog(filePath, dtSync.Rows.Count, RecCount, 0, String.Empty, syncBuilder.ToString)
            Else
                ' An empty result is logged with Err_Msg_Export, and no file is touched.
                AddToTaskLog(String.Empty, dtSync.Rows.Count, 0, 0, Err_Msg_Export, syncBuilder.ToString)
            End If
        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)

            AddToTaskLog(String.Empty, dtSync.Rows.Count, 0, 0, ex.Message, syncBuilder.ToString)
        Finally
            ' Finally closes the connection whether the export succeeded, found no rows or threw.
            sqlConn.Close()
        End Try
    End Sub

End Class

''' <summary>
''' Document export for purchase orders. It follows the document flow of the credit note and invoice
''' tasks, using the supplier purchase order procedures.
''' </summary>
Public Class WMSBCSTaskRun_Export_Purchase_Order : Inherits WMSBCSTaskBase

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        AcWMSBCSTaskMID = WMSBCSTaskEnum.WMSBCS_EXP_PURCHASE_ORDER
    End Sub

    ''' <summary>
    ''' Lists purchase order numbers, then writes, records and logs each order separately on one
    ''' open connection.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim sqlConn As New SqlConnection(myDBConnection.DBConnectionString)
        ' Opened before the Try, so a failure to connect is thrown to the caller instead of being
        ' logged here.
        sqlConn.Open()

        Dim dtSync As New DataTable
        Try
            Dim strTaskLogTypeGet As String = "GetData"
            Dim strStoredProcGet As String = "pfGetWMSBCSAcSupPurchaseOrderSelect"

            Dim strTaskLogTypeSync As String = "SyncData"
            Dim strStoredProcSync As String = "pfSyncWMSBCSAcSupPurchaseOrderSelect"
            strStoredProcGet = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString, strTaskLogTypeGet, strStoredProcGet)
            strStoredProcSync = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString, strTaskLogTypeSync, strStoredProcSync)

            Using sqlDtpSyncData As New SqlDataAdapter(strStoredProcGet, sqlConn)
                With sqlDtpSyncData
                    .SelectCommand.CommandType = 4    'StoredProcedure
                    .SelectCommand.CommandTimeout = 600
                    With .SelectCommand.Parameters
                        .AddWithValue("AcWMSBCSProjectMID", AcWMSBCSProjectMID)
                        .AddWithValue("AcWMSBCSTaskMID", AcWMSBCSTaskMID.ToString)
                        .AddWithValue("IsUpdateOnly", "Y")
                        .AddWithValue("LastSyncDate", GetLastSyncDateByType)
                    End With

                    .Fill(dtSync)
                End With
            End Using

            If dtSync.Rows.Count = 0 Then
                AddToTaskLog(String.Empty, dtSync.Rows.Count, 0, 0, Err_Msg_Export, String.Empty)
            End If

            For Each dr As DataRow In dtSync.Rows
                ' The DocumentNo column from the Get result drives the file name, the Sync filter
                ' and both record procedures.
                Dim DocumentNoString As String = dr("DocumentNo").ToString

                Dim dtDocumentData As New DataTable
                Dim syncBuilderDocumentData As New StringBuilder

                If dtSync.Rows.Count = 0 Then
                    AddToTaskLog(String.Empty, dtSync.Rows.Count, 0, 0, Err_Msg_Export, String.Empty)
                Else
                    Try
                        Using sqlDtpSyncData As New SqlDataAdapter(strStoredProcSync, sqlConn)
                            With sqlDtpSyncData
                                .SelectCommand.CommandType = 4    'StoredProcedure
                                .SelectCommand.CommandTimeout = 600
                                With .SelectCommand.Parameters
                                    .AddWithValue("AcWMSBCSProjectMID", AcWMSBCSProjectMID)
                                    .AddWithValue("AcWMSBCSTaskMID", AcWMSBCSTaskMID.ToString)
                                    .AddWithValue("IsUpdateOnly", "Y")
                                    .AddWithValue("LastSyncDate", GetLastSyncDateByType)
                                    .AddWithValue("DocumentNo", DocumentNoString)
                                End With

                                .Fill(dtDocumentData)
                            End With
                        End Using

                        For Each dataDr As DataRow In dtDocumentData.Rows
                            syncBuilderDocumentData.AppendLine(dataDr("OutputRow").ToString)
                        Next

                        ' Each purchase order is appended to the file that GetFileName returns for
                        ' its number.
                        Dim filePath As String = String.Format("{0}{1}", ExportPath, GetFileName(DocumentNoString))

                        ' Create or append to the file
                        Using writer As New IO.StreamWriter(filePath, True)
                            writer.Write(syncBuilderDocumentData.ToString.TrimEnd)
                            writer.Close()
                        End Using

                        ' The export is recorded under "Purchase Order" only after the order's
                        ' file is written.
                        Dim sqlcmdAddNew As New SqlCommand("pfAcWMSBCSExportAddNewUpdateExists", sqlConn)
                        Using sqlcmdAddNew
                            With sqlcmdAddNew
                                .CommandType = 4
                                .CommandTimeout = 600
                                With .Parameters
                                    .AddWithValue("DocumentType", "Purchase Order")
                                    .AddWithValue("DocumentNo", DocumentNoString)
                                    .AddWithValue("AcWMSBCSProjectMID", AcWMSBCSProjectMID)
                                    .AddWithValue("AcUserID", "SMART")
                                End With

                                .ExecuteNonQuery()
                            End With
                        End Using

                        AddToTaskLog(filePath, dtDocumentData.Rows.Count, dtDocumentData.Rows.Count, 0, String.Empty, syncBuilderDocumentData.ToString)
                    Catch ex As Exception
                        ' The failure is recorded at run level, and the loop continues with the
                        ' next order.
                        SyncStatus = SyncStatusEnum.Failed
                        SyncErrorLog.AppendLine(ex.Message)

                        ' Removes the record under "Purchase Order" for this number. An exception
                        ' here ends the whole loop through the outer Catch.
                        Dim sqlcmdAddNew As New SqlCommand("pfAcWMSBCSExportRemove", sqlConn)
                        Using sqlcmdAddNew
                            With sqlcmdAddNew
                                .CommandType = 4
                                .CommandTimeout = 600
                                With .Parameters
                                    .AddWithValue("DocumentType", "Purchase Order")
                                    .AddWithValue("DocumentNo", DocumentNoString)
                                End With

                                .ExecuteNonQuery()
                            End With
                        End Using

                        AddToTaskLog(String.Empty, dtDocumentData.Rows.Count, 0, 0, ex.Message, syncBuilderDocumentData.ToString)
                    End Try
                End If
            Next
        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)

            AddToTaskLog(String.Empty, dtSync.Rows.Count, 0, 0, ex.Message, String.Empty)
        End Try

        ' Closes the shared connection once every order has been processed or the outer Catch has
        ' run.
        sqlConn.Close()
    End Sub

End Class

#End Region
