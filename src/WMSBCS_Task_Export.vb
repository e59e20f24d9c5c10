' Exports voided purchase orders, purchase requisitions, voided purchase requisitions and sales
' orders from SQL Server to text files, with one WMSBCSTaskBase subclass per document type. Each
' constructor fixes the task id. Each DoSyncData override opens one connection and calls a list
' procedure to get the document numbers to export. For each number it calls a detail procedure
' whose OutputRow column supplies the file lines. Once the file is written, an export record is
' added or updated; if any step fails for that document, the record is removed instead and the
' task is marked failed.
Imports System.IO
Imports Newtonsoft.Json.Linq
Imports System.Text

''' <summary>
''' Task for voided purchase orders. The four classes differ only in task id, default procedure
''' names, DocumentType text and comments, so a change to the flow normally has to be repeated in
''' all four.
''' </summary>
Public Class WMSBCSTaskRun_Export_Purchase_Order_Void
    Inherits WMSBCSTaskBase
    ''' <summary>
    ''' Adds nothing of its own and passes the trigger method straight to the base implementation.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    ''' <summary>
    ''' The task id set here is used as the key for procedure name lookups and is also sent to both
    ''' data procedures, so it must be in place before DoSyncData runs.
    ''' </summary>
    Public Sub New()
        AcWMSBCSTaskMID = WMSBCSTaskEnum.WMSBCS_EXP_PURCHASE_ORDER_VOID
    End Sub

    ''' <summary>
    ''' Runs the base step first, then does the whole export over a single connection shared by
    ''' every adapter and command below.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' The connection is opened outside the Try, so a failure to connect is not logged by this
        ' method and goes to the caller.
        Dim lcConnection As New System.Data.SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        lcConnection.Open()

        Dim dt As New DataTable()
        Try
            ' GetData and SyncData name the two procedure roles: GetData lists the documents to
            ' export, and SyncData returns the output lines of one document.
            Dim GetDataSPName As String = "GetData"
            Dim GetDataDefaultSPName As String = "pfGetWMSBCSAcSupPurchaseOrderVoidSelect"
            Dim SyncDataSPName As String = "SyncData"
            Dim SyncDataDefaultSPName As String = "pfSyncWMSBCSAcSupPurchaseOrderVoidSelect"

            ' GetWMSTaskStoredProcName receives the task id, the role key and the default name,
            ' and its return value overwrites the default, so the procedure actually executed is
            ' whatever that call returns.
            GetDataDefaultSPName = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString, GetDataSPName, GetDataDefaultSPName)
            SyncDataDefaultSPName = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString, SyncDataSPName, SyncDataDefaultSPName)

            '1) Query Purchase Order Void Data from SQL WMSBCS
            Using cmd As New SqlClient.SqlDataAdapter(GetDataDefaultSPName, lcConnection)
                With cmd
                    .SelectCommand.CommandType = CommandType.StoredProcedure
                    ' CommandTimeout is in seconds, so 10 * 60 allows each call up to 600 seconds
                    ' (ten minutes); every command in this class uses the same limit.
                    .SelectCommand.CommandTimeout = 10 * 60
                    With .SelectCommand.Parameters
                        .AddWithValue("AcWMSBCSProjectMID", AcWMSBCSProjectMID)
                        .AddWithValue("AcWMSBCSTaskMID", AcWMSBCSTaskMID.ToString)
                        ' IsUpdateOnly is sent as the string Y, and LastSyncDate is whatever
                        ' GetLastSyncDateByType yields at this point; it is read again for each
                        ' detail call.
                        .AddWithValue("IsUpdateOnly", "Y")
                        .AddWithValue("LastSyncDate", GetLastSyncDateByType)
                    End With

                    ' Because the connection is already open, Fill runs on it and leaves it open,
                    ' so the later adapters and commands can reuse it. Each returned row must have
                    ' a DocumentNo column.
                    .Fill(dt)
                End With
            End Using

            ' With no rows, the task log gets a single entry with zero counts and the
            ' Err_Msg_Export message. The loop below then does nothing, so no file is written and
            ' no export record is touched.
            If dt.Rows.Count = 0 Then
                AddToTaskLog(String.Empty, dt.Rows.Count, 0, 0, Err_Msg_Export, String.Empty)
            End If

            ' Documents are processed in the order the list procedure returned them. Each has its
            ' own Try, so a failure on one document is logged and the loop moves on to the next.
            For Each row As DataRow In dt.Rows

                ' A DBNull DocumentNo becomes an empty string through ToString and is still passed
                ' to the detail procedure, the file name and the export record calls.
                Dim strDocumentNo As String = row.Item("DocumentNo").ToString

                ' Created fresh for each document, so the counts and text logged in either branch
                ' belong to this document only. If the failure comes before the detail fill, both
                ' are empty and the log shows zero rows.
                Dim dtHeader As New DataTable
                Dim lcOutputRows As New StringBuilder

                If dt.Rows.Count = 0 Then
                    AddToTaskLog(String.Empty, dt.Rows.Count, 0, 0, Err_Msg_Export, String.Empty)
                    Continue For
                End If

                Try

                    ' The detail call sends the same four values as the list call plus DocumentNo,
                    ' so it applies the same filter as the list that produced this number.
                    Using cmd2 As New SqlClient.SqlDataAdapter(SyncDataDefaultSPName, lcConnection)
                        With cmd2
                            .SelectCommand.CommandType = CommandType.StoredProcedure
                            .SelectCommand.CommandTimeout = 10 * 60
                            With .SelectCommand.Parameters
                                .AddWithValue("AcWMSBCSProjectMID", AcWMSBCSProjectMID)
                                .AddWithValue("AcWMSBCSTaskMID", AcWMSBCSTaskMID.ToString)
                                .AddWithValue("IsUpdateOnly", "Y")
                                .AddWithValue("LastSyncDate", GetLastSyncDateByType)
                                .AddWithValue("DocumentNo", strDocumentNo)
                            End With
                            .Fill(dtHeader)
                        End With
                    End Using

                    ' Each row adds its OutputRow value as one line, in the order returned.
                    ' AppendLine ends every line with Environment.NewLine, including the last one,
                    ' so rows A and B give A, newline, B, newline.
                    For Each rowHeader As DataRow In dtHeader.Rows
                        '2) Output Purchase Order Void Data to Dyna txt file
                        lcOutputRows.AppendLine(rowHeader.Item("OutputRow").ToString)
                    Next

                    ' ExportPath and the GetFileName result are joined with no separator added, so
                    ' ExportPath must already end with a path separator for the file to land
                    ' inside that folder.
                    Dim strFilepath = $"{ExportPath}{GetFileName(strDocumentNo)}"

                    'Export text File
                    Using outfile As New StreamWriter(strFilepath, True)
                        ' TrimEnd removes the final newline and any other trailing whitespace, so
                        ' the A and B example is written as A, newline, B. The writer opens in
                        ' append mode: a missing file is created, and an existing one gets this
                        ' text right after its last character. With no detail rows an empty string
                        ' is written, and the file is still created.
                        outfile.Write(lcOutputRows.ToString.TrimEnd())
                        outfile.Close()
                    End Using

                    '3) Update Sync Success
                    Using cmd As New SqlClient.SqlCommand("pfAcWMSBCSExportAddNewUpdateExists", lcConnection)
                        ' Runs only after the file write has succeeded, so a record is added or
                        ' updated only for documents that reached disk. The user id is the fixed
                        ' string SMART.
                        With cmd
                            .CommandType = CommandType.StoredProcedure
                            .CommandTimeout = 10 * 60
                            With .Parameters
                                ' This DocumentType text must match the one in the remove call
                                ' below, so that the remove reaches the record this call creates.
                                .AddWithValue("DocumentType", "Purchase Order Void")
                                .AddWithValue("DocumentNo", strDocumentNo)
                                .AddWithValue("AcWMSBCSProjectMID", AcWMSBCSProjectMID)
                                .AddWithValue("AcUserID", "SMART")
                            End With
                            ' If this call throws, the file already written stays on disk while
                            ' the catch below removes the export record.
                            .ExecuteNonQuery()
                        End With
                    End Using

                    'Log to tasklog
                    AddToTaskLog(strFilepath, dtHeader.Rows.Count, dtHeader.Rows.Count, 0, String.Empty, lcOutputRows.ToString)

                Catch ex As Exception
                    ' Any failure in the detail fill, file write or record update ends up here.
                    ' Nothing in this method resets the status, so one failed document leaves the
                    ' whole run marked Failed.
                    SyncStatus = SyncStatusEnum.Failed

                    ' Messages build up across documents, so the error log holds one line per
                    ' failed document.
                    SyncErrorLog.AppendLine(ex.Message)
                    ' Removes the export record for this document. If this call throws, the
                    ' exception leaves the loop and goes to the outer catch, and the remaining
                    ' documents are skipped.
                    Using cmd As New SqlClient.SqlCommand("pfAcWMSBCSExportRemove", lcConnection)
                        With cmd
                            .CommandType = CommandType.StoredProcedure
                            .CommandTimeout = 10 * 60
                            With .Parameters
                                .AddWithValue("DocumentType", "Purchase Order Void")
                                .AddWithValue("DocumentNo", strDocumentNo)
                            End With
                            .ExecuteNonQuery()
                        End With
                    End Using

                    'Log to tasklog
                    AddToTaskLog(String.Empty, dtHeader.Rows.Count, 0, 0, ex.Message, lcOutputRows.ToString)

                End Try
            Next


        Catch ex As Exception
            ' Reached when the procedure name lookup or the list query fails, or when the remove
            ' call in the inner catch throws. The logged count is dt's row count, which is zero if
            ' the list query returned nothing before failing.
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
            AddToTaskLog(String.Empty, dt.Rows.Count, 0, 0, ex.Message, String.Empty)
        End Try

        ' Reached both after normal completion and after an exception caught above, so the
        ' connection opened at the start is closed in either case.
        lcConnection.Close()

    End Sub
End Class

''' <summary>
''' Task for purchase requisitions, using the same flow with its own task id, procedure defaults and
''' the DocumentType text Purchase Requisition.
''' </summary>
Public Class WMSBCSTaskRun_Export_Purchase_Requisition
    Inherits WMSBCSTaskBase
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        ' This task id selects the requisition procedure names and is sent to both data
        ' procedures.
        AcWMSBCSTaskMID = WMSBCSTaskEnum.WMSBCS_EXP_PURCHASE_REQUISITION
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim lcConnection As New System.Data.SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        lcConnection.Open()

        Dim dt As New DataTable()
        Try
            Dim GetDataSPName As String = "GetData"
            ' These names are only fallbacks passed to GetWMSTaskStoredProcName; the procedures
            ' run are the names it returns.
            Dim GetDataDefaultSPName As String = "pfGetWMSBCSAcSupPurchaseOrderReqSelect"
            Dim SyncDataSPName As String = "SyncData"
            Dim SyncDataDefaultSPName As String = "pfSyncWMSBCSAcSupPurchaseOrderReqSelect"

            GetDataDefaultSPName = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString, GetDataSPName, GetDataDefaultSPName)
            SyncDataDefaultSPName = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString, SyncDataSPName, SyncDataDefaultSPName)

            '1) Query Purchase Requisition Data from SQL WMSBCS
            Using cmd As New SqlClient.SqlDataAdapter(GetDataDefaultSPName, lcConnection)
                With cmd
                    .SelectCommand.CommandType = CommandType.StoredProcedure
                    .SelectCommand.CommandTimeout = 10 * 60
                    With .SelectCommand.Parameters
                        .AddWithValue("AcWMSBCSProjectMID", AcWMSBCSProjectMID)
                        .AddWithValue("AcWMSBCSTaskMID", AcWMSBCSTaskMID.ToString)
                        .AddWithValue("IsUpdateOnly", "Y")
                        .AddWithValue("LastSyncDate", GetLastSyncDateByType)
                    End With

                    .Fill(dt)
                End With
            End Using

            If dt.Rows.Count = 0 Then
                AddToTaskLog(String.Empty, dt.Rows.Count, 0, 0, Err_Msg_Export, String.Empty)
            End If

            ' Each requisition number from the list query gets its own detail query, file and
            ' export record.
            For Each row As DataRow In dt.Rows

                Dim strDocumentNo As String = row.Item("DocumentNo").ToString

                Dim dtHeader As New DataTable
                Dim lcOutputRows As New StringBuilder

                If dt.Rows.Count = 0 Then
                    AddToTaskLog(String.Empty, dt.Rows.Count, 0, 0, Err_Msg_Export, String.Empty)
                    Continue For
                End If

                Try

                    Using cmd2 As New SqlClient.SqlDataAdapter(SyncDataDefaultSPName, lcConnection)
                        With cmd2
                            .SelectCommand.CommandType = CommandType.StoredProcedure
                            .SelectCommand.CommandTimeout = 10 * 60
                            With .SelectCommand.Parameters
                                .AddWithValue("AcWMSBCSProjectMID", AcWMSBCSProjectMID)
                                .AddWithValue("AcWMSBCSTaskMID", AcWMSBCSTaskMID.ToString)
                                .AddWithValue("IsUpdateOnly", "Y")
                                .AddWithValue("LastSyncDate", GetLastSyncDateByType)
                                .AddWithValue("DocumentNo", strDocumentNo)
                            End With
                            .Fill(dtHeader)
                        End With
                    End Using

                    For Each rowHeader As DataRow In dtHeader.Rows
                        '2) Output Purchase Requisition Data to Dyna txt file
                        lcOutputRows.AppendLine(rowHeader.Item("OutputRow").ToString)
                    Next

                    ' Because the writer appends, two requisitions that GetFileName maps to the
                    ' same path end up sharing that file.
                    Dim strFilepath = $"{ExportPath}{GetFileName(strDocumentNo)}"

                    'Export text File
                    Using outfile As New StreamWriter(strFilepath, True)
                        outfile.Write(lcOutputRows.ToString.TrimEnd())
                        outfile.Close()
                    End Using

                    '3) Update Sync Success
                    Using cmd As New SqlClient.SqlCommand("pfAcWMSBCSExportAddNewUpdateExists", lcConnection)
                        With cmd
                            .CommandType = CommandType.StoredProcedure
                            .CommandTimeout = 10 * 60
                            With .Parameters
                                ' Purchase Requisition here and in the remove call must stay
                                ' identical for the remove to reach this record.
                                .AddWithValue("DocumentType", "Purchase Requisition")
                                .AddWithValue("DocumentNo", strDocumentNo)
                                .AddWithValue("AcWMSBCSProjectMID", AcWMSBCSProjectMID)
                                .AddWithValue("AcUserID", "SMART")
                            End With
                            .ExecuteNonQuery()
                        End With
                    End Using

                    'Log to tasklog
                    AddToTaskLog(strFilepath, dtHeader.Rows.Count, dtHeader.Rows.Count, 0, String.Empty, lcOutputRows.ToString)

                Catch ex As Exception
                    ' A failed requisition marks the whole task Failed, but the loop still
                    ' continues with the next requisition.
                    SyncStatus = SyncStatusEnum.Failed

                    SyncErrorLog.AppendLine(ex.Message)
                    Using cmd As New SqlClient.SqlCommand("pfAcWMSBCSExportRemove", lcConnection)
                        With cmd
                            .CommandType = CommandType.StoredProcedure
                            .CommandTimeout = 10 * 60
                            With .Parameters
                                .AddWithValue("DocumentType", "Purchase Requisition")
                                .AddWithValue("DocumentNo", strDocumentNo)
                            End With
                            .ExecuteNonQuery()
                        End With
                    End Using

                    'Log to tasklog
                    AddToTaskLog(String.Empty, dtHeader.Rows.Count, 0, 0, ex.Message, lcOutputRows.ToString)

                End Try
            Next


        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
            AddToTaskLog(String.Empty, dt.Rows.Count, 0, 0, ex.Message, String.Empty)
        End Try

        lcConnection.Close()

    End Sub
End Class

''' <summary>
''' Task for voided purchase requisitions, using the same flow with the DocumentType text Purchase
''' Requisition Void.
''' </summary>
Public Class WMSBCSTaskRun_Export_Purchase_Requisition_Void
    Inherits WMSBCSTaskBase
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        ' The void task id keeps this task's procedure lookups and parameters apart from the plain
        ' requisition task.
        AcWMSBCSTaskMID = WMSBCSTaskEnum.WMSBCS_EXP_PURCHASE_REQUISITION_VOID
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim lcConnection As New System.Data.SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        lcConnection.Open()

        Dim dt As New DataTable()
        Try
            Dim GetDataSPName As String = "GetData"
            ' Defaults for the void variant; the names actually run come from
            ' GetWMSTaskStoredProcName below.
            Dim GetDataDefaultSPName As String = "pfGetWMSBCSAcSupPurchaseOrderReqVoidSelect"
            Dim SyncDataSPName As String = "SyncData"
            Dim SyncDataDefaultSPName As String = "pfSyncWMSBCSAcSupPurchaseOrderReqVoidSelect"

            GetDataDefaultSPName = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString, GetDataSPName, GetDataDefaultSPName)
            SyncDataDefaultSPName = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString, SyncDataSPName, SyncDataDefaultSPName)

            '1) Query Purchase Requisition Void Data from SQL WMSBCS
            Using cmd As New SqlClient.SqlDataAdapter(GetDataDefaultSPName, lcConnection)
                With cmd
                    .SelectCommand.CommandType = CommandType.StoredProcedure
                    .SelectCommand.CommandTimeout = 10 * 60
                    With .SelectCommand.Parameters
                        .AddWithValue("AcWMSBCSProjectMID", AcWMSBCSProjectMID)
                        .AddWithValue("AcWMSBCSTaskMID", AcWMSBCSTaskMID.ToString)
                        .AddWithValue("IsUpdateOnly", "Y")
                        .AddWithValue("LastSyncDate", GetLastSyncDateByType)
                    End With

                    .Fill(dt)
                End With
            End Using

            If dt.Rows.Count = 0 Then
                AddToTaskLog(String.Empty, dt.Rows.Count, 0, 0, Err_Msg_Export, String.Empty)
            End If

            For Each row As DataRow In dt.Rows

                Dim strDocumentNo As String = row.Item("DocumentNo").ToString

                Dim dtHeader As New DataTable
                Dim lcOutputRows As New StringBuilder

                ' Only a row count of zero would skip the document here; the outer check has
                ' already logged the empty case.
                If dt.Rows.Count = 0 Then
                    AddToTaskLog(String.Empty, dt.Rows.Count, 0, 0, Err_Msg_Export, String.Empty)
                    Continue For
                End If

                Try

                    Using cmd2 As New SqlClient.SqlDataAdapter(SyncDataDefaultSPName, lcConnection)
                        With cmd2
                            .SelectCommand.CommandType = CommandType.StoredProcedure
                            .SelectCommand.CommandTimeout = 10 * 60
                            With .SelectCommand.Parameters
                                .AddWithValue("AcWMSBCSProjectMID", AcWMSBCSProjectMID)
                                .AddWithValue("AcWMSBCSTaskMID", AcWMSBCSTaskMID.ToString)
                                .AddWithValue("IsUpdateOnly", "Y")
                                .AddWithValue("LastSyncDate", GetLastSyncDateByType)
                                .AddWithValue("DocumentNo", strDocumentNo)
                            End With
                            .Fill(dtHeader)
                        End With
                    End Using

                    For Each rowHeader As DataRow In dtHeader.Rows
                        '2) Output Purchase Requisition Void Data to Dyna txt file
                        lcOutputRows.AppendLine(rowHeader.Item("OutputRow").ToString)
                    Next

                    Dim strFilepath = $"{ExportPath}{GetFileName(strDocumentNo)}"

                    'Export text File
                    Using outfile As New StreamWriter(strFilepath, True)
                        ' Trailing whitespace is removed before the append-mode write, so the file
                        ' does not end with a line break.
                        outfile.Write(lcOutputRows.ToString.TrimEnd())
                        outfile.Close()
                    End Using

                    '3) Update Sync Success
                    Using cmd As New SqlClient.SqlCommand("pfAcWMSBCSExportAddNewUpdateExists", lcConnection)
                        With cmd
                            .CommandType = CommandType.StoredProcedure
                            .CommandTimeout = 10 * 60
                            With .Parameters
                                ' Purchase Requisition Void must match the remove call's text, or
                                ' a failure would leave this document's record in place.
                                .AddWithValue("DocumentType", "Purchase Requisition Void")
                                .AddWithValue("DocumentNo", strDocumentNo)
                                .AddWithValue("AcWMSBCSProjectMID", AcWMSBCSProjectMID)
                                .AddWithValue("AcUserID", "SMART")
                            End With
                            .ExecuteNonQuery()
                        End With
                    End Using

                    'Log to tasklog
                    AddToTaskLog(strFilepath, dtHeader.Rows.Count, dtHeader.Rows.Count, 0, String.Empty, lcOutputRows.ToString)

                Catch ex As Exception
                    SyncStatus = SyncStatusEnum.Failed

                    SyncErrorLog.AppendLine(ex.Message)
                    Using cmd As New SqlClient.SqlCommand("pfAcWMSBCSExportRemove", lcConnection)
                        With cmd
                            .CommandType = CommandType.StoredProcedure
                            .CommandTimeout = 10 * 60
                            With .Parameters
                                ' Same DocumentType and number as the success call, so only this
                                ' document's record is removed.
                                .AddWithValue("DocumentType", "Purchase Requisition Void")
                                .AddWithValue("DocumentNo", strDocumentNo)
                            End With
                            .ExecuteNonQuery()
                        End With
                    End Using

                    'Log to tasklog
                    AddToTaskLog(String.Empty, dtHeader.Rows.Count, 0, 0, ex.Message, lcOutputRows.ToString)

                End Try
            Next


        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
            AddToTaskLog(String.Empty, dt.Rows.Count, 0, 0, ex.Message, String.Empty)
        End Try

        lcConnection.Close()

    End Sub
End Class

''' <summary>
''' Task for sales orders, using the same flow with the DocumentType text Sales Order.
''' </summary>
Public Class WMSBCSTaskRun_Export_Sales_Order
    Inherits WMSBCSTaskBase
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        ' The sales order task id is the lookup key for the procedure names and is sent to both
        ' data procedures.
        AcWMSBCSTaskMID = WMSBCSTaskEnum.WMSBCS_EXP_SALES_ORDER
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim lcConnection As New System.Data.SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        lcConnection.Open()

        Dim dt As New DataTable()
        Try
            Dim GetDataSPName As String = "GetData"
            ' Sales order defaults; GetWMSTaskStoredProcName may return other names, which are the
            ' ones executed.
            Dim GetDataDefaultSPName As String = "pfGetWMSBCSAcCusSalesOrderSelect"
            Dim SyncDataSPName As String = "SyncData"
            Dim SyncDataDefaultSPName As String = "pfSyncWMSBCSAcCusSalesOrderSelect"

            GetDataDefaultSPName = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString, GetDataSPName, GetDataDefaultSPName)
            SyncDataDefaultSPName = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString, SyncDataSPName, SyncDataDefaultSPName)

            '1) Query Sales Order Data from SQL WMSBCS
            Using cmd As New SqlClient.SqlDataAdapter(GetDataDefaultSPName, lcConnection)
                With cmd
                    .SelectCommand.CommandType = CommandType.StoredProcedure
                    .SelectCommand.CommandTimeout = 10 * 60
                    With .SelectCommand.Parameters
                        .AddWithValue("AcWMSBCSProjectMID", AcWMSBCSProjectMID)
                        .AddWithValue("AcWMSBCSTaskMID", AcWMSBCSTaskMID.ToString)
                        .AddWithValue("IsUpdateOnly", "Y")
                        .AddWithValue("LastSyncDate", GetLastSyncDateByType)
                    End With

                    .Fill(dt)
                End With
            End Using

            If dt.Rows.Count = 0 Then
                AddToTaskLog(String.Empty, dt.Rows.Count, 0, 0, Err_Msg_Export, String.Empty)
            End If

            ' Each sales order number is exported separately, and its success or failure is logged
            ' under its own entry.
            For Each row As DataRow In dt.Rows

                Dim strDocumentNo As String = row.Item("DocumentNo").ToString

                Dim dtHeader As New DataTable
                Dim lcOutputRows As New StringBuilder

                If dt.Rows.Count = 0 Then
                    AddToTaskLog(String.Empty, dt.Rows.Count, 0, 0, Err_Msg_Export, String.Empty)
                    Continue For
                End If

                Try

                    Using cmd2 As New SqlClient.SqlDataAdapter(SyncDataDefaultSPName, lcConnection)
                        With cmd2
                            .SelectCommand.CommandType = CommandType.StoredProcedure
                            .SelectCommand.CommandTimeout = 10 * 60
                            With .SelectCommand.Parameters
                                .AddWithValue("AcWMSBCSProjectMID", AcWMSBCSProjectMID)
                                .AddWithValue("AcWMSBCSTaskMID", AcWMSBCSTaskMID.ToString)
                                .AddWithValue("IsUpdateOnly", "Y")
                                .AddWithValue("LastSyncDate", GetLastSyncDateByType)
                                .AddWithValue("DocumentNo", strDocumentNo)
                            End With
                            .Fill(dtHeader)
                        End With
                    End Using

                    ' Only the OutputRow column of each row is written; any other columns the
                    ' detail procedure returns are ignored.
                    For Each rowHeader As DataRow In dtHeader.Rows
                        '2) Output Sales Order Data to Dyna txt file
                        lcOutputRows.AppendLine(rowHeader.Item("OutputRow").ToString)
                    Next

                    Dim strFilepath = $"{ExportPath}{GetFileName(strDocumentNo)}"

                    'Export text File
                    Using outfile As New StreamWriter(strFilepath, True)
                        outfile.Write(lcOutputRows.ToString.TrimEnd())
                        outfile.Close()
                    End Using

                    '3) Update Sync Success
                    Using cmd As New SqlClient.SqlCommand("pfAcWMSBCSExportAddNewUpdateExists", lcConnection)
                        With cmd
                            .CommandType = CommandType.StoredProcedure
                            .CommandTimeout = 10 * 60
                            With .Parameters
                                ' Sales Order must match the DocumentType in the remove call
                                ' below.
                                .AddWithValue("DocumentType", "Sales Order")
                                .AddWithValue("DocumentNo", strDocumentNo)
                                .AddWithValue("AcWMSBCSProjectMID", AcWMSBCSProjectMID)
                                .AddWithValue("AcUserID", "SMART")
                            End With
                            .ExecuteNonQuery()
                        End With
                    End Using

                    'Log to tasklog
                    AddToTaskLog(strFilepath, dtHeader.Rows.Count, dtHeader.Rows.Count, 0, String.Empty, lcOutputRows.ToString)

                Catch ex As Exception
                    SyncStatus = SyncStatusEnum.Failed

                    SyncErrorLog.AppendLine(ex.Message)
                    Using cmd As New SqlClient.SqlCommand("pfAcWMSBCSExportRemove", lcConnection)
                        With cmd
                            .CommandType = CommandType.StoredProcedure
                            .CommandTimeout = 10 * 60
                            With .Parameters
                                ' Removes only the record with this DocumentType and document
                                ' number.
                                .AddWithValue("DocumentType", "Sales Order")
                                .AddWithValue("DocumentNo", strDocumentNo)
                            End With
                            .ExecuteNonQuery()
                        End With
                    End Using

                    'Log to tasklog
                    AddToTaskLog(String.Empty, dtHeader.Rows.Count, 0, 0, ex.Message, lcOutputRows.ToString)

                End Try
            Next


        Catch ex As Exception
            ' Failures outside a single document's handling land here and skip any sales orders
            ' not yet processed.
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
            AddToTaskLog(String.Empty, dt.Rows.Count, 0, 0, ex.Message, String.Empty)
        End Try

        ' Closes the shared connection once all sales orders have been handled or the outer catch
        ' has logged the failure.
        lcConnection.Close()

    End Sub
End Class
