' Exports all supplier rows returned by one stored procedure into a single file. The OutputRow
' values are joined line by line, written under ExportPath with the name GetFileName gives for an
' empty argument, and logged with the row count. An empty result is logged with Err_Msg_Export.
' Any exception marks the task failed and is logged, and the connection is closed in Finally.
Imports System.Text

Public Class WMSBCSTaskRun_Export_Supplier
    Inherits WMSBCSTaskBase

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        AcWMSBCSTaskMID = WMSBCSTaskEnum.WMSBCS_EXP_SUPPLIER
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim dtData As DataTable = New DataTable
        Dim sbData As StringBuilder = New StringBuilder
        Dim SQLConn As SqlClient.SqlConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

        Try

            Dim SyncName, SyncProcName As String
            SyncName = "SyncData"
            SyncProcName = "pfSyncWMSBCSAcSupplierSelect"
            SyncProcName = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString, SyncName, SyncProcName)

            SQLConn.Open()
            Using da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(SyncProcName, SQLConn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                With da.SelectCommand.Parameters
                    .AddWithValue("AcWMSBCSProjectMID", AcWMSBCSProjectMID)
                    .AddWithValue("AcWMSBCSTaskMID", AcWMSBCSTaskMID.ToString)
                    .AddWithValue("IsUpdateOnly", "Y")
                    .AddWithValue("LastSyncDate", GetLastSyncDateByType)
                End With
                da.Fill(dtData)
            End Using

            ' Unlike the document exports, every row goes into one file with no per-document or
            ' size split.
            If dtData.Rows.Count > 0 Then

                Dim iCounter As Integer = 0

                For Each dr As DataRow In dtData.Rows
                    sbData.AppendLine(dr.Item("OutputRow").ToString)
                    ' iCounter ends equal to dtData.Rows.Count, so both count arguments in the log
                    ' below are the same.
                    iCounter += 1
                Next
                ' GetFileName gets an empty string because there is no document number or sequence
                ' number for this export.
                Dim strFilename As String = String.Format("{0}{1}", ExportPath, GetFileName(String.Empty))

                ' Append mode: an existing file with that name keeps its content, and this text is
                ' added after it.
                Dim writer As System.IO.StreamWriter = New System.IO.StreamWriter(strFilename, True)

                Using (writer)
                    writer.Write(sbData.ToString.TrimEnd)
                    writer.Close()
                End Using

                AddToTaskLog(strFilename, dtData.Rows.Count, iCounter, 0, String.Empty, sbData.ToString)
            Else
                AddToTaskLog(String.Empty, dtData.Rows.Count, 0, 0, Err_Msg_Export, sbData.ToString)
            End If


        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
            ' sbData may hold rows already joined before the failure, and those are logged with
            ' the message.
            AddToTaskLog(String.Empty, dtData.Rows.Count, 0, 0, ex.Message, sbData.ToString)
        Finally
            SQLConn.Close()
        End Try
    End Sub

End Class
