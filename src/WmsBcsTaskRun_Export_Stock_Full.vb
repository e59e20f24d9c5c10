' Runs the full stock export. It calls the same default stored procedure as the incremental stock
' task, but with IsUpdateOnly set to "N" and its own task ID. The returned OutputRow lines are
' grouped into files of at least iSplitter rows, and a file is cut only where AcStockID changes
' between neighbouring rows. DoExportData writes each group under a zero-padded sequence number
' and logs it. The connection opens inside the Try and is closed in Finally whether or not an
' error occurs.
Imports System.Text

Public Class WMSBCSTaskRun_Export_Stock_Full
    Inherits WMSBCSTaskBase

    ''' <summary>
    ''' A file is closed off only after this many rows and at a stock ID boundary, so it can exceed
    ''' this size.
    ''' </summary>
    Private iSplitter As Integer = 1000
    ''' <summary>
    ''' The pad width for the sequence number passed to GetFileName, so 12 is written as "0012".
    ''' </summary>
    Private iPrefixNum As Integer = 4

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        AcWMSBCSTaskMID = WMSBCSTaskEnum.WMSBCS_EXP_STOCK_FULL
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim dtData As DataTable = New DataTable
        Dim sbData As StringBuilder = New StringBuilder
        Dim SQLConn As SqlClient.SqlConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

        Try

            Dim SyncName, SyncProcName As String
            SyncName = "SyncData"
            SyncProcName = "pfSyncWMSBCSAcStockCompanySelect"
            SyncProcName = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString, SyncName, SyncProcName)

            SQLConn.Open()
            Using da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(SyncProcName, SQLConn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                With da.SelectCommand.Parameters
                    .AddWithValue("AcWMSBCSProjectMID", AcWMSBCSProjectMID)
                    .AddWithValue("AcWMSBCSTaskMID", AcWMSBCSTaskMID.ToString)
                    ' "N" is sent here, where the incremental stock task sends "Y"; the other
                    ' parameters match.
                    .AddWithValue("IsUpdateOnly", "N")
                    .AddWithValue("LastSyncDate", GetLastSyncDateByType)
                End With
                da.Fill(dtData)
            End Using

            If dtData.Rows.Count > 0 Then

                Dim iRowCount As Integer
                Dim iCounter As Integer = 0
                Dim iCounterPrefix As Integer = 0
                Dim iNextID As Integer = 1
                Dim strAcStockID As String = String.Empty

                iRowCount = dtData.Rows.Count

                For Each dr As DataRow In dtData.Rows
                    iCounter += 1
                    sbData.AppendLine(dr.Item("OutputRow").ToString)

                    ' Looks one row ahead by index. Past the end, the next ID is treated as empty.
                    If iNextID < dtData.Rows.Count Then
                        strAcStockID = dtData.Rows(iNextID).Item("AcStockID").ToString
                    Else
                        strAcStockID = String.Empty
                    End If

                    If iCounter >= iSplitter And strAcStockID <> dr.Item("AcStockID").ToString Then
                        iCounterPrefix += 1
                        DoExportData(sbData, iCounter, iCounterPrefix)
                        ' This keeps iRowCount equal to the rows still buffered, so after the loop
                        ' it matches iCounter.
                        iRowCount = iRowCount - iCounter
                        sbData.Clear()
                        iCounter = 0
                    End If
                    iNextID += 1
                Next

                ' Writes the tail chunk when it holds between 1 and 1000 rows. With 1200 rows all
                ' of one ID, the cut happens on the last row inside the loop instead, since its
                ' empty look-ahead differs, and this block is skipped.
                If iRowCount <> 0 Then
                    If iRowCount <= iSplitter Then
                        iCounterPrefix += 1
                        DoExportData(sbData, iCounter, iCounterPrefix)
                    End If
                End If
            Else
                ' With no rows, one log entry is written with Err_Msg_Export and zero counts, and
                ' no file is created.
                AddToTaskLog(String.Empty, dtData.Rows.Count, 0, 0, Err_Msg_Export, sbData.ToString)
            End If


        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
            AddToTaskLog(String.Empty, dtData.Rows.Count, 0, 0, ex.Message, sbData.ToString)
        Finally
            SQLConn.Close()
        End Try
    End Sub

    Private Sub DoExportData(ByVal sbData As StringBuilder, ByVal iCounter As Integer, ByVal paramPrefix As Integer)
        Dim strCurrDateTime As String = paramPrefix.ToString(String.Format("D{0}", iPrefixNum))
        Dim strFilename As String = String.Format("{0}{1}", ExportPath, GetFileName(strCurrDateTime))

        ' The file is opened for append, so if GetFileName yields a name that already exists, this
        ' chunk is added to its end.
        Dim writer As System.IO.StreamWriter = New System.IO.StreamWriter(strFilename, True)

        Using (writer)
            writer.Write(sbData.ToString.TrimEnd)
            writer.Close()
        End Using

        AddToTaskLog(strFilename, iCounter, iCounter, 0, String.Empty, sbData.ToString)
    End Sub


End Class
