' Rebuilds one stock adjustment document per location from the accounting system's stock
' transactions, as a balance snapshot up to the run date. DoSyncData runs three steps in order on
' one SqlConnection, which is opened and closed around each step. It first clears earlier
' downloaded adjustments, then runs an as-at-date adjustment procedure. It then reads each
' location through MyComServer and writes that location's header, item lines and post call in a
' single batch. An error in any step marks the sync Failed and is appended to SyncErrorLog, and
' the later steps still run.
Imports System.Data.SqlClient
Imports SmartAccLibrary

Public Class SQLAccountingTaskRun_Download_Stock_Balance_Custom_01
    Inherits SQLAccountingTaskBase

    Public Overrides Sub RunProcess(ByRef paramComServer As Object, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramComServer, paramSyncTriggerMethod)
    End Sub

    ''' <summary>
    ''' Only the task ID is set here; all other state comes from the base class.
    ''' </summary>
    Public Sub New()
        Me.AcSQLAccTaskID = SQLAccountingTaskEnum.SQLACC_DOWNLOAD_STOCK_BALANCE_CUSTOM_01
    End Sub

    ''' <summary>
    ''' Base setup runs first. The fixed user ID and the date are captured once, so every query and
    ''' procedure below uses the same as-at date even if the run crosses midnight.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim strAcUserID As String = "PROCESS MANAGER"
        Dim dtAsAtDate As Date = Today

        ' Lists each location that has a transaction posted on or before the as-at date for an
        ' item with a base UOM row. The per-location query repeats these joins and filters, so
        ' each listed location normally yields at least one line.
        Dim strSQL As New System.Text.StringBuilder
        With strSQL
            .AppendLine("SELECT DISTINCT trx.Location")
            .AppendLine("FROM ST_ITEM s")
            .AppendLine("INNER JOIN ST_ITEM_UOM u")
            .AppendLine("ON s.CODE = u.CODE")
            .AppendLine("INNER JOIN ST_TR trx")
            .AppendLine("ON s.CODE = trx.ItemCode")
            .AppendLine("WHERE u.IsBase = '1' ")
            .AppendLine(" AND trx.PostDate <= @AsAtDate#d")
            .AppendLine("ORDER BY trx.Location")
        End With
        ' The script is rendered to one string up front, since the COM data set call below takes
        ' only SQL text.
        Dim scmdMaster As New SymeTra(strSQL.ToString)
        scmdMaster.SetParameter("AsAtDate", dtAsAtDate)
        Dim strMasterSQL As String = scmdMaster.GenerateScript(False)

        Dim objMasterRecordSet As Object = Nothing

        Me.SetProgressText("Sync Stock Balance...")
        Dim strAcCompanyID As String = AcCompanyID
        ' Each step reopens this same connection object. Close in every Finally leaves it closed
        ' even when Open or the command fails, so the next step can open it again.
        Dim sqlconn As New SqlConnection(myDBConnection.DBConnectionString)
        '1. Clear All Stock Balance
        Try
            Me.SetProgressText("Clearing Earlier Downloaded Stock Balance...")
            sqlconn.Open()
            ' Step 1 passes only the fixed user ID. A failure here is logged, but step 2 still
            ' runs.
            Dim scmd1 As New SymeTra("EXEC dbo.pfSyncSQLAccAcStockAdjustmentMDeleteAll @AcUserID#s")
            scmd1.SetParameter("AcUserID", strAcUserID, True)
            Using sqlcmd As New SqlCommand(scmd1.GenerateScript(False), sqlconn)
                sqlcmd.CommandType = CommandType.Text
                sqlcmd.CommandTimeout = 600
                sqlcmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            Me.SyncStatus = SyncStatusEnum.Failed
            Me.SyncErrorLog.AppendLine(ex.Message)
        Finally
            sqlconn.Close()
        End Try

        '2. Adjust Stock According to As At Date
        Try
            Me.SetProgressText("Adjust As At Date Stock Balance (Cash Sales, Invoice, Stock Transfer)...")
            sqlconn.Open()
            ' Step 2 passes the same as-at date and user ID. The progress text names cash sales,
            ' invoices and stock transfers, but the procedure itself decides which documents are
            ' adjusted.
            Dim scmd1 As New SymeTra("EXEC dbo.pfSyncSQLAccAcStockAdjustmentMAdjustByDate @AsAtDate#d, @AcUserID#s")
            scmd1.SetParameter("AsAtDate", dtAsAtDate)
            scmd1.SetParameter("AcUserID", strAcUserID, True)
            Using sqlcmd As New SqlCommand(scmd1.GenerateScript(False), sqlconn)
                sqlcmd.CommandType = CommandType.Text
                sqlcmd.CommandTimeout = 600
                sqlcmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            Me.SyncStatus = SyncStatusEnum.Failed
            Me.SyncErrorLog.AppendLine(ex.Message)
        Finally
            sqlconn.Close()
        End Try

        Try
            sqlconn.Open()

            ' The location list is read from the accounting system through the COM server, while
            ' every write goes through sqlconn. nCount sizes the progress bar, so Position reaches
            ' Maximum after the last location.
            objMasterRecordSet = MyComServer.DBManager.NewDataSet(strMasterSQL)
            Dim n As Integer = 0
            Dim nCount As Integer = objMasterRecordSet.RecordCount
            pbarMaster.Properties.Maximum = nCount
            pbarMaster.Position = 0

            objMasterRecordSet.DisableControls()
            objMasterRecordSet.First()
            While Not objMasterRecordSet.eof
                Dim strLocation As String = objMasterRecordSet.FindField("Location").AsString

                n = n + 1
                Me.SetProgressText($"Sync Stock Balance Location: {strLocation} As At Date: {dtAsAtDate.ToString("yyyy-MM-dd")} [{n.ToString} / {nCount.ToString}]...")
                pbarMaster.Position += 1

                ' Pumps pending window messages so the progress text and bar repaint between
                ' locations.
                Application.DoEvents()

                Dim strAcStockAdjustmentMID As String = String.Empty
                ' The ID keeps at most the first 11 location characters, then an underscore and
                ' eight date digits, so it never exceeds 20 characters. For example, the
                ' 13-character location LOCATIONABCDE becomes LOCATIONABC_ followed by the date.
                ' Two locations that share their first 11 characters get the same ID.
                If strLocation.Length > 11 Then
                    strAcStockAdjustmentMID = $"{strLocation.Substring(0, 11)}_{dtAsAtDate.ToString("yyyyMMdd")}"
                Else
                    strAcStockAdjustmentMID = $"{strLocation}_{dtAsAtDate.ToString("yyyyMMdd")}"
                End If

                ' This batch collects the header, every item line and the post call, which are
                ' sent together in one ExecuteNonQuery. The header's totals and reference fields
                ' are sent as zero or empty; only the line quantities carry values.
                Dim sbAcStockAdjustment As New System.Text.StringBuilder
                Dim scmdM As New SymeTra("EXEC pfSyncSQLAccAcStockAdjustmentMAddNewUpdateExists @AcStockAdjustmentMID#s, @AcLocationID#s, @DocumentDate#d, @DocumentTotalCost#n, @DocumentTotalPrice#n, @RefDocumentNo#s, @DocumentRemark#s, @ExtraRemark1#s, @AcUserID#s")
                scmdM.SetParameter("AcStockAdjustmentMID", strAcStockAdjustmentMID, True)
                scmdM.SetParameter("AcLocationID", strLocation, True)
                scmdM.SetParameter("DocumentDate", dtAsAtDate)
                scmdM.SetParameter("DocumentTotalCost", 0)
                scmdM.SetParameter("DocumentTotalPrice", 0)
                scmdM.SetParameter("RefDocumentNo", "", True)
                scmdM.SetParameter("DocumentRemark", "", True)
                scmdM.SetParameter("ExtraRemark1", "", True)
                scmdM.SetParameter("AcUserID", strAcUserID, True)
                sbAcStockAdjustment.AppendLine(scmdM.GenerateScript(False))

                Dim strDetailSQL As New System.Text.StringBuilder
                With strDetailSQL
                    ' Sums the transaction quantities per item for this location up to the as-at
                    ' date, using the item's base UOM row. BalanceQuantity is therefore the net
                    ' quantity in base units.
                    .AppendLine("SELECT trx.Location, s.Code, s.Description, u.UOM, SUM(trx.Qty) AS BalanceQuantity ")
                    .AppendLine("FROM ST_ITEM s")
                    .AppendLine("INNER JOIN ST_ITEM_UOM u")
                    .AppendLine("ON s.CODE = u.CODE")
                    .AppendLine("INNER JOIN ST_TR trx")
                    .AppendLine("ON s.CODE = trx.ItemCode")
                    .AppendLine("WHERE u.IsBase = '1' ")
                    .AppendLine(" AND trx.PostDate <= @AsAtDate#d ")
                    .AppendLine(" AND trx.Location = @Location#s ")
                    .AppendLine("GROUP BY trx.Location, s.Code, s.Description, u.UOM")
                    .AppendLine("ORDER BY trx.Location, s.Code, s.Description, u.UOM")
                End With

                Dim scmd As New SymeTra(strDetailSQL.ToString)
                scmd.SetParameter("AsAtDate", dtAsAtDate)
                scmd.SetParameter("Location", strLocation, True)
                Dim strItemSQL As String = scmd.GenerateScript(False)

                Dim objRecordSet As Object = Nothing
                ' The counter starts at 0 and is incremented before use, so lines are numbered
                ' from 1 in the ORDER BY sequence. The same number feeds both ItemNo and
                ' ItemDisplaySeq.
                Dim nItemNumber As Integer = 0
                objRecordSet = MyComServer.DBManager.NewDataSet(strItemSQL)
                objRecordSet.DisableControls()
                objRecordSet.First()
                While Not objRecordSet.eof
                    nItemNumber = nItemNumber + 1

                    Dim strAcStockID As String = objRecordSet.FindField("Code").AsString
                    Dim strAcStockUOMID As String = objRecordSet.FindField("UOM").AsString
                    Dim strItemRemark1 As String = objRecordSet.FindField("Description").AsString
                    Dim dcBalanceQty As Decimal = objRecordSet.FindField("BalanceQuantity").Value

                    ' Each line carries the balance as its quantity, with zero unit and total cost
                    ' and price. It is appended to the location's batch rather than executed
                    ' alone.
                    Dim scmdD As New SymeTra("EXEC pfSyncSQLAccAcStockAdjustmentDAddNewUpdateExists @AcStockAdjustmentMID#s, @ItemNo#n, @ItemDisplaySeq#n, @AcCompanyID#s, @AcStockID#s, @AcStockUOMID#s, @ItemUnitCost#n, @ItemUnitPrice#n, @ItemQuantity#n, @ItemTotalCost#n, @ItemTotalPrice#n, @ItemRemark1#s, @AcUserID#s")
                    scmdD.SetParameter("AcStockAdjustmentMID", strAcStockAdjustmentMID, True)
                    scmdD.SetParameter("ItemNo", nItemNumber)
                    scmdD.SetParameter("ItemDisplaySeq", nItemNumber)
                    scmdD.SetParameter("AcCompanyID", strAcCompanyID, True)
                    scmdD.SetParameter("AcStockID", strAcStockID, True)
                    scmdD.SetParameter("AcStockUOMID", strAcStockUOMID, True)
                    scmdD.SetParameter("ItemUnitCost", 0)
                    scmdD.SetParameter("ItemUnitPrice", 0)
                    scmdD.SetParameter("ItemQuantity", dcBalanceQty)
                    scmdD.SetParameter("ItemTotalCost", 0)
                    scmdD.SetParameter("ItemTotalPrice", 0)
                    scmdD.SetParameter("ItemRemark1", strItemRemark1, True)
                    scmdD.SetParameter("AcUserID", strAcUserID, True)
                    sbAcStockAdjustment.AppendLine(scmdD.GenerateScript(False))

                    objRecordSet.Next()
                End While

                ' The post call is written by hand rather than through SymeTra, so single
                ' quotes in the ID are doubled here. It runs in the same batch as the header
                ' and detail inserts, so a location is posted only after its lines are
                ' written.
                sbAcStockAdjustment.AppendLine($"EXEC pfPostStockAdjustment '{strAcStockAdjustmentMID.Replace("'", "''")}'")
                ' This inner catch logs a failed batch and moves on, so one location's failure
                ' does not end the loop.
                Try
                    Using sqlcmd As New SqlCommand(sbAcStockAdjustment.ToString, sqlconn)
                        sqlcmd.CommandType = CommandType.Text
                        sqlcmd.CommandTimeout = 600
                        sqlcmd.ExecuteNonQuery()
                    End Using
                Catch ex As Exception
                    Me.SyncStatus = SyncStatusEnum.Failed
                    Me.SyncErrorLog.AppendLine(ex.Message)
                End Try

                objMasterRecordSet.Next()
            End While
        Catch ex As Exception
            Me.SyncStatus = SyncStatusEnum.Failed
            Me.SyncErrorLog.AppendLine(ex.Message)
        Finally
            ' Closing here also covers a failure while reading the location list. EnableControls
            ' runs only if the master data set was created, and it reverses the DisableControls
            ' called before the loop.
            sqlconn.Close()
            If objMasterRecordSet IsNot Nothing Then
                objMasterRecordSet.EnableControls()
            End If
        End Try
    End Sub

End Class
