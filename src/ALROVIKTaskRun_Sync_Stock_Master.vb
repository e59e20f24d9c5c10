' Pulls stock master data from a parent database into the local database, changing only records
' edited since this task's last recorded sync date. DoSyncData reads that date once into
' LastSyncDate, then runs one method per lookup table (brand, category, group, department UD1,
' division UD2) and finally SyncStockCompany, which sends stock rows and then barcode rows. Each
' method opens its own parent and local connections in the two shared fields, reads the parent
' rows into a DataTable, calls one local stored procedure per row, and closes both connections in
' its Finally block. Failures are logged, appended to SyncErrorLog and mark SyncStatus as Failed
' without stopping the later steps.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports DevExpress.XtraBars

Public Class ALROVIKTaskRun_Sync_Stock_Master
    Inherits ALROVIKTaskBase

    ''' <summary>
    ''' Local database connection, replaced with a new instance by DoSyncData and by each sync
    ''' method; every Finally block closes whichever instance the field holds at that moment.
    ''' </summary>
    Private myConnection As New SqlConnection
    ''' <summary>
    ''' Parent database connection, replaced with a new instance by each sync method and closed in
    ''' that method's Finally block.
    ''' </summary>
    Private myParentConnection As New SqlConnection
    ''' <summary>
    ''' Lower bound on EditDate for every parent query; the string converts to a Date on assignment.
    ''' It keeps this value if the task table has no row for this project, so the filter then
    ''' reaches back to 1900.
    ''' </summary>
    Private LastSyncDate As Date = "1900-01-01"

    ''' <summary>
    ''' Adds nothing to the base behaviour; the sync work is in the DoSyncData override.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As ALROVIKTaskBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    ''' <summary>
    ''' Tags the instance with the stock master integration task ID.
    ''' </summary>
    Public Sub New()
        AcALROVIKTaskMID = ALROVIKTaskBase.ALROVIKTaskEnum.ALROVIK_STOCK_MASTER_INTEGRATION
    End Sub
    ''' <summary>
    ''' Runs the base step first, then reads the last sync date and calls the six sync steps in a
    ''' fixed order.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Try
            ' This connection is used only for the LastSyncDate lookup and is closed again before
            ' the sync steps run.
            myConnection = New SqlConnection(myDBConnection.DBConnectionString)
            myConnection.Open()

            'Get Last Sync Date
            Using TaskDT As New DataTable
                ' Reads the date for this task and the current project only; the task ID is fixed
                ' in the SQL text, while the project ID is passed as a parameter.
                Using TaskDA As New SqlDataAdapter("SELECT LastSyncDate FROM AcALROVIKProjectTaskAs WHERE AcALROVIKTaskMID='ALROVIK_STOCK_MASTER_INTEGRATION' AND AcALROVIKProjectMID = @AcALROVIKProjectMID", myConnection)
                    TaskDA.SelectCommand.CommandType = CommandType.Text
                    TaskDA.SelectCommand.CommandTimeout = 600
                    TaskDA.SelectCommand.Parameters.Add("@AcALROVIKProjectMID", SqlDbType.NVarChar).Value = AcALROVIKProjectMID.ToString
                    TaskDA.Fill(TaskDT)
                End Using

                ' Only the first row is used. An empty result leaves LastSyncDate at its initial
                ' value.
                If TaskDT.Rows.Count > 0 Then LastSyncDate = TaskDT.Rows(0)(0)
            End Using

            ' The connection is closed here because each step opens its own. The lookup tables run
            ' before stock, whose rows pass brand, category, group, UD1 and UD2 IDs. Each step
            ' catches its own exceptions, so the Catch below handles only failures in opening the
            ' connection or reading the date.
            myConnection.Close()

            'Sync Brand
            SyncBrand()
            'Sync Category
            SyncCategory()
            'Sync Group
            SyncGroup()
            'Sync UD1(Department)
            SyncDepartment_UD1()
            'Sync UD2(Division)
            SyncDivision_UD2()
            'Sync Stock
            SyncStockCompany()

        Catch ex As Exception
            ' If this Catch runs, none of the sync steps run, because the failure happened before
            ' they were called.
            lblProgress.Text = String.Format("Failed to sync stock. {0}", ex.Message)
            DoAddLog(lblProgress.Text)
            SyncErrorLog.AppendLine(lblProgress.Text)
            SyncStatus = SyncStatusEnum.Failed

        Finally
            ' Closing an already closed SqlConnection does nothing, so this is harmless when the
            ' Try reached its own Close.
            myConnection.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Copies changed brands from the parent to the local database, one stored procedure call per
    ''' row. The same pattern is repeated for category, group, UD1 and UD2.
    ''' </summary>
    Private Sub SyncBrand()
        Try
            lblProgress.Text = "Synchronizing brand..."
            pbarMaster.Position = 0
            ' Lets the form repaint the label and progress bar, because the whole sync runs on the
            ' UI thread.
            Application.DoEvents()

            myParentConnection = New SqlConnection(myDBConnection.ParentDBConnectionString)
            myParentConnection.Open()

            Using ParentDT As New DataTable
                ' The >= comparison is inclusive, so rows whose EditDate equals LastSyncDate are
                ' read again on the next run.
                Using ParentDA As New SqlDataAdapter("SELECT AcStockBrandID,AcStockBrandDesc FROM AcStockBrand WHERE EditDate >= @EditDate", myParentConnection)
                    ParentDA.SelectCommand.CommandType = CommandType.Text
                    ParentDA.SelectCommand.CommandTimeout = 600
                    ParentDA.SelectCommand.Parameters.Add("@EditDate", SqlDbType.DateTime).Value = LastSyncDate
                    ParentDA.Fill(ParentDT)
                End Using

                ' The local connection is opened only after the parent rows are in memory. It
                ' stays open for the whole loop and is shared by every per-row command.
                myConnection = New SqlConnection(myDBConnection.DBConnectionString)
                myConnection.Open()

                ' Maximum equals the row count, and Position rises by one per row, so the bar is
                ' full after the last row. For example, with 3 rows it reads "1 of 3", then "2 of
                ' 3", then "3 of 3".
                pbarMaster.Properties.Maximum = ParentDT.Rows.Count
                pbarMaster.Position = 0
                Dim TotalRow As Integer = ParentDT.Rows.Count
                Dim TotalRowIndex As Integer = 0
                For Each ParentDR As DataRow In ParentDT.Rows
                    TotalRowIndex += 1

                    lblProgress.Text = "Synchronizing brand..." & TotalRowIndex.ToString & " of " & TotalRow.ToString()
                    pbarMaster.Position += 1
                    Application.DoEvents()

                    ' The per-row Try lets a failing brand be logged while the loop carries on
                    ' with the next brand. SyncStatus still ends as Failed.
                    Try
                        Dim cmd As New SqlCommand("pfALROVIK_IntegrateStockBrandAddNewUpdateExists", myConnection)
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.CommandTimeout = 600
                        ' Parameter names have no "@" prefix; the values are the parent columns as
                        ' strings, with no trimming.
                        cmd.Parameters.Add("AcStockBrandID", SqlDbType.NVarChar).Value = ParentDR("AcStockBrandID").ToString()
                        cmd.Parameters.Add("AcStockBrandDesc", SqlDbType.NVarChar).Value = ParentDR("AcStockBrandDesc").ToString()
                        cmd.ExecuteNonQuery()

                    Catch ex As Exception
                        lblProgress.Text = String.Format("Failed to sync brand. {0}", ex.Message)
                        DoAddLog(lblProgress.Text)
                        SyncErrorLog.AppendLine(lblProgress.Text)
                        SyncStatus = SyncStatusEnum.Failed
                    End Try
                Next
            End Using

        Catch ex As Exception
            ' Reached when the parent connection, the query or the local connection fails. In that
            ' case no brand in this run is sent.
            lblProgress.Text = String.Format("Failed to sync brand. {0}", ex.Message)
            DoAddLog(lblProgress.Text)
            SyncErrorLog.AppendLine(lblProgress.Text)
            SyncStatus = SyncStatusEnum.Failed

        Finally
            ' Runs even when opening the parent connection failed. myConnection may then still
            ' hold the earlier instance, which is already closed, so closing it again is harmless.
            myConnection.Close()
            myParentConnection.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Follows the SyncBrand pattern for AcStockCategory, sending each changed category through its
    ''' own local stored procedure.
    ''' </summary>
    Private Sub SyncCategory()
        Try
            lblProgress.Text = "Synchronizing category..."
            pbarMaster.Position = 0
            Application.DoEvents()

            myParentConnection = New SqlConnection(myDBConnection.ParentDBConnectionString)
            myParentConnection.Open()

            Using ParentDT As New DataTable
                Using ParentDA As New SqlDataAdapter("SELECT AcStockCategoryID,AcStockCategoryDesc FROM AcStockCategory WHERE EditDate >= @EditDate", myParentConnection)
                    ParentDA.SelectCommand.CommandType = CommandType.Text
                    ParentDA.SelectCommand.CommandTimeout = 600
                    ParentDA.SelectCommand.Parameters.Add("@EditDate", SqlDbType.DateTime).Value = LastSyncDate
                    ParentDA.Fill(ParentDT)
                End Using

                myConnection = New SqlConnection(myDBConnection.DBConnectionString)
                myConnection.Open()

                pbarMaster.Properties.Maximum = ParentDT.Rows.Count
                pbarMaster.Position = 0
                Dim TotalRow As Integer = ParentDT.Rows.Count
                Dim TotalRowIndex As Integer = 0
                For Each ParentDR As DataRow In ParentDT.Rows
                    TotalRowIndex += 1

                    lblProgress.Text = "Synchronizing category..." & TotalRowIndex.ToString & " of " & TotalRow.ToString()
                    pbarMaster.Position += 1
                    Application.DoEvents()

                    Try
                        Dim cmd As New SqlCommand("pfALROVIK_IntegrateStockCategoryAddNewUpdateExists", myConnection)
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.CommandTimeout = 600
                        cmd.Parameters.Add("AcStockCategoryID", SqlDbType.NVarChar).Value = ParentDR("AcStockCategoryID").ToString()
                        cmd.Parameters.Add("AcStockCategoryDesc", SqlDbType.NVarChar).Value = ParentDR("AcStockCategoryDesc").ToString()
                        cmd.ExecuteNonQuery()

                    Catch ex As Exception
                        lblProgress.Text = String.Format("Failed to sync category. {0}", ex.Message)
                        DoAddLog(lblProgress.Text)
                        SyncErrorLog.AppendLine(lblProgress.Text)
                        SyncStatus = SyncStatusEnum.Failed
                    End Try
                Next
            End Using

        Catch ex As Exception
            lblProgress.Text = String.Format("Failed to sync category. {0}", ex.Message)
            DoAddLog(lblProgress.Text)
            SyncErrorLog.AppendLine(lblProgress.Text)
            SyncStatus = SyncStatusEnum.Failed

        Finally
            myConnection.Close()
            myParentConnection.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Follows the SyncBrand pattern for AcStockGroup, sending each changed group through its own
    ''' local stored procedure.
    ''' </summary>
    Private Sub SyncGroup()
        Try
            lblProgress.Text = "Synchronizing group..."
            pbarMaster.Position = 0
            Application.DoEvents()

            myParentConnection = New SqlConnection(myDBConnection.ParentDBConnectionString)
            myParentConnection.Open()

            Using ParentDT As New DataTable
                Using ParentDA As New SqlDataAdapter("SELECT AcStockGroupID,AcStockGroupDesc FROM AcStockGroup WHERE EditDate >= @EditDate", myParentConnection)
                    ParentDA.SelectCommand.CommandType = CommandType.Text
                    ParentDA.SelectCommand.CommandTimeout = 600
                    ParentDA.SelectCommand.Parameters.Add("@EditDate", SqlDbType.DateTime).Value = LastSyncDate
                    ParentDA.Fill(ParentDT)
                End Using

                myConnection = New SqlConnection(myDBConnection.DBConnectionString)
                myConnection.Open()

                pbarMaster.Properties.Maximum = ParentDT.Rows.Count
                pbarMaster.Position = 0
                Dim TotalRow As Integer = ParentDT.Rows.Count
                Dim TotalRowIndex As Integer = 0
                For Each ParentDR As DataRow In ParentDT.Rows
                    TotalRowIndex += 1

                    lblProgress.Text = "Synchronizing group..." & TotalRowIndex.ToString & " of " & TotalRow.ToString()
                    pbarMaster.Position += 1
                    Application.DoEvents()

                    Try
                        Dim cmd As New SqlCommand("pfALROVIK_IntegrateStockGroupAddNewUpdateExists", myConnection)
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.CommandTimeout = 600
                        cmd.Parameters.Add("AcStockGroupID", SqlDbType.NVarChar).Value = ParentDR("AcStockGroupID").ToString()
                        cmd.Parameters.Add("AcStockGroupDesc", SqlDbType.NVarChar).Value = ParentDR("AcStockGroupDesc").ToString()
                        cmd.ExecuteNonQuery()

                    Catch ex As Exception
                        lblProgress.Text = String.Format("Failed to sync group. {0}", ex.Message)
                        DoAddLog(lblProgress.Text)
                        SyncErrorLog.AppendLine(lblProgress.Text)
                        SyncStatus = SyncStatusEnum.Failed
                    End Try
                Next
            End Using

        Catch ex As Exception
            lblProgress.Text = String.Format("Failed to sync group. {0}", ex.Message)
            DoAddLog(lblProgress.Text)
            SyncErrorLog.AppendLine(lblProgress.Text)
            SyncStatus = SyncStatusEnum.Failed

        Finally
            myConnection.Close()
            myParentConnection.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Follows the SyncBrand pattern for the UDGroup2 (division) table. DoSyncData calls it after
    ''' SyncDepartment_UD1, even though it appears first in this class.
    ''' </summary>
    Private Sub SyncDivision_UD2()
        Try
            lblProgress.Text = "Synchronizing division(UD2)..."
            pbarMaster.Position = 0
            Application.DoEvents()

            myParentConnection = New SqlConnection(myDBConnection.ParentDBConnectionString)
            myParentConnection.Open()

            Using ParentDT As New DataTable
                Using ParentDA As New SqlDataAdapter("SELECT AcStockUDGroup2ID,AcStockUDGroup2Desc FROM AcStockUDGroup2 WHERE EditDate >= @EditDate", myParentConnection)
                    ParentDA.SelectCommand.CommandType = CommandType.Text
                    ParentDA.SelectCommand.CommandTimeout = 600
                    ParentDA.SelectCommand.Parameters.Add("@EditDate", SqlDbType.DateTime).Value = LastSyncDate
                    ParentDA.Fill(ParentDT)
                End Using

                myConnection = New SqlConnection(myDBConnection.DBConnectionString)
                myConnection.Open()

                pbarMaster.Properties.Maximum = ParentDT.Rows.Count
                pbarMaster.Position = 0
                Dim TotalRow As Integer = ParentDT.Rows.Count
                Dim TotalRowIndex As Integer = 0
                For Each ParentDR As DataRow In ParentDT.Rows
                    TotalRowIndex += 1

                    lblProgress.Text = "Synchronizing division(UD2)..." & TotalRowIndex.ToString & " of " & TotalRow.ToString()
                    pbarMaster.Position += 1
                    Application.DoEvents()

                    Try
                        Dim cmd As New SqlCommand("pfALROVIK_IntegrateStockUDGroup2AddNewUpdateExists", myConnection)
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.CommandTimeout = 600
                        cmd.Parameters.Add("AcStockUDGroup2ID", SqlDbType.NVarChar).Value = ParentDR("AcStockUDGroup2ID").ToString()
                        cmd.Parameters.Add("AcStockUDGroup2Desc", SqlDbType.NVarChar).Value = ParentDR("AcStockUDGroup2Desc").ToString()
                        cmd.ExecuteNonQuery()

                    Catch ex As Exception
                        lblProgress.Text = String.Format("Failed to sync division(UD2). {0}", ex.Message)
                        DoAddLog(lblProgress.Text)
                        SyncErrorLog.AppendLine(lblProgress.Text)
                        SyncStatus = SyncStatusEnum.Failed
                    End Try
                Next
            End Using

        Catch ex As Exception
            lblProgress.Text = String.Format("Failed to sync division(UD2). {0}", ex.Message)
            DoAddLog(lblProgress.Text)
            SyncErrorLog.AppendLine(lblProgress.Text)
            SyncStatus = SyncStatusEnum.Failed

        Finally
            myConnection.Close()
            myParentConnection.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Follows the SyncBrand pattern for the UDGroup1 (department) table.
    ''' </summary>
    Private Sub SyncDepartment_UD1()
        Try
            lblProgress.Text = "Synchronizing department(UD1)..."
            pbarMaster.Position = 0
            Application.DoEvents()

            myParentConnection = New SqlConnection(myDBConnection.ParentDBConnectionString)
            myParentConnection.Open()

            Using ParentDT As New DataTable
                Using ParentDA As New SqlDataAdapter("SELECT AcStockUDGroup1ID,AcStockUDGroup1Desc FROM AcStockUDGroup1 WHERE EditDate >= @EditDate", myParentConnection)
                    ParentDA.SelectCommand.CommandType = CommandType.Text
                    ParentDA.SelectCommand.CommandTimeout = 600
                    ParentDA.SelectCommand.Parameters.Add("@EditDate", SqlDbType.DateTime).Value = LastSyncDate
                    ParentDA.Fill(ParentDT)
                End Using

                myConnection = New SqlConnection(myDBConnection.DBConnectionString)
                myConnection.Open()

                pbarMaster.Properties.Maximum = ParentDT.Rows.Count
                pbarMaster.Position = 0
                Dim TotalRow As Integer = ParentDT.Rows.Count
                Dim TotalRowIndex As Integer = 0
                For Each ParentDR As DataRow In ParentDT.Rows
                    TotalRowIndex += 1

                    lblProgress.Text = "Synchronizing department(UD1)..." & TotalRowIndex.ToString & " of " & TotalRow.ToString()
                    pbarMaster.Position += 1
                    Application.DoEvents()

                    Try
                        Dim cmd As New SqlCommand("pfALROVIK_IntegrateStockUDGroup1AddNewUpdateExists", myConnection)
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.CommandTimeout = 600
                        cmd.Parameters.Add("AcStockUDGroup1ID", SqlDbType.NVarChar).Value = ParentDR("AcStockUDGroup1ID").ToString()
                        cmd.Parameters.Add("AcStockUDGroup1Desc", SqlDbType.NVarChar).Value = ParentDR("AcStockUDGroup1Desc").ToString()
                        cmd.ExecuteNonQuery()

                    Catch ex As Exception
                        lblProgress.Text = String.Format("Failed to sync department(UD1). {0}", ex.Message)
                        DoAddLog(lblProgress.Text)
                        SyncErrorLog.AppendLine(lblProgress.Text)
                        SyncStatus = SyncStatusEnum.Failed
                    End Try
                Next
            End Using

        Catch ex As Exception
            lblProgress.Text = String.Format("Failed to sync department(UD1). {0}", ex.Message)
            DoAddLog(lblProgress.Text)
            SyncErrorLog.AppendLine(lblProgress.Text)
            SyncStatus = SyncStatusEnum.Failed

        Finally
            myConnection.Close()
            myParentConnection.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Sends changed stock items and then barcodes to the local database. The parent selections are
    ''' limited to the locations that exist locally.
    ''' </summary>
    Private Sub SyncStockCompany()
        Try
            lblProgress.Text = "Synchronizing stock..."
            pbarMaster.Position = 0
            Application.DoEvents()

            ' Built from the local AcLocation table as a batch of SQL statements, one per
            ' location, then passed as text to both parent select procedures.
            Dim LocationFilter As String = String.Empty
            Using dt As New DataTable
                myConnection = New SqlConnection(myDBConnection.DBConnectionString)
                myConnection.Open()

                Using da As New SqlDataAdapter("Select AcLocationID From AcLocation", myConnection)
                    da.SelectCommand.CommandType = CommandType.Text
                    da.SelectCommand.CommandTimeout = 600
                    da.Fill(dt)
                End Using

                For Each LocationDR As DataRow In dt.Rows
                    ' Single quotes in the ID are doubled so it stays inside the SQL literal. For
                    ' example, ID A'1 gives "INSERT INTO #Location SELECT 'A''1';". With two
                    ' locations the statements are simply joined one after another.
                    LocationFilter += "INSERT INTO #Location SELECT '" & LocationDR(0).ToString.Replace("'", "''") & "';"
                Next LocationDR
            End Using

            ' The local connection opened above stays open while the parent data is read, and the
            ' stock loop reuses it.
            myParentConnection = New SqlConnection(myDBConnection.ParentDBConnectionString)
            myParentConnection.Open()

            'Get Barcode
            Using BarcodeDT As New DataTable
                Using BarcodeDA As New SqlDataAdapter("pfALROVIK_AcStockBarcodeSelect", myParentConnection)
                    BarcodeDA.SelectCommand.CommandType = CommandType.StoredProcedure
                    BarcodeDA.SelectCommand.CommandTimeout = 600
                    ' Barcodes are read first so that each stock row can look up its barcode in
                    ' memory instead of making another parent query.
                    BarcodeDA.SelectCommand.Parameters.Add("@FilterValue", SqlDbType.NVarChar).Value = LocationFilter
                    BarcodeDA.SelectCommand.Parameters.Add("@LastSyncDate", SqlDbType.DateTime).Value = LastSyncDate
                    BarcodeDA.Fill(BarcodeDT)

                    'Get Stock
                    Using ParentDT As New DataTable
                        ' Fill leaves an already open connection open, so this only reopens the
                        ' connection if something closed it.
                        If myParentConnection.State = ConnectionState.Closed Then myParentConnection.Open()

                        Using ParentDA As New SqlDataAdapter("pfALROVIK_AcStockCompanySelect", myParentConnection)
                            ParentDA.SelectCommand.CommandType = CommandType.StoredProcedure
                            ParentDA.SelectCommand.CommandTimeout = 600
                            ParentDA.SelectCommand.Parameters.Add("@FilterValue", SqlDbType.NVarChar).Value = LocationFilter
                            ParentDA.SelectCommand.Parameters.Add("@LastSyncDate", SqlDbType.DateTime).Value = LastSyncDate
                            ParentDA.Fill(ParentDT)

                            ' The stock loop below has no per-row Try. An exception on any row
                            ' goes to the outer Catch, and the remaining stock rows and all
                            ' barcode rows are not sent in that run.
                            If myConnection.State = ConnectionState.Closed Then myConnection.Open()

                            pbarMaster.Properties.Maximum = ParentDT.Rows.Count
                            pbarMaster.Position = 0
                            Dim TotalRow As Integer = ParentDT.Rows.Count
                            Dim TotalRowIndex As Integer = 0
                            ' Each parent row becomes one local stored procedure call. Text fields
                            ' go through FormatCSVDelimeter, and lookup IDs go through
                            ' FormatCSVSubstring.
                            For Each ParentDR As DataRow In ParentDT.Rows
                                TotalRowIndex += 1

                                lblProgress.Text = "Synchronizing stock..." & TotalRowIndex.ToString & " of " & TotalRow.ToString()
                                pbarMaster.Position += 1
                                Application.DoEvents()

                                Dim cmd As SqlCommand
                                cmd = New SqlCommand("pfALROVIK_IntegrateStockCompanyAddNewUpdateExists", myConnection)
                                cmd.CommandType = CommandType.StoredProcedure
                                cmd.CommandTimeout = 600

                                ' The company-level ID is always the parent ItemCode, even when
                                ' the row describes a package sub-item.
                                cmd.Parameters.Add("AcStockCompanyID", SqlDbType.NVarChar).Value = FormatCSVDelimeter(ParentDR("ItemCode").ToString())

                                ' A package row is keyed by its sub-item code. For example,
                                ' ItemCode A100 with PackageSubItemCode B200 sends AcStockID B200,
                                ' while AcStockCompanyID stays A100.
                                If ParentDR("PackageSubItemCode").ToString() = String.Empty Then
                                    cmd.Parameters.Add("AcStockID", SqlDbType.NVarChar).Value = FormatCSVDelimeter(ParentDR("ItemCode").ToString())
                                Else
                                    cmd.Parameters.Add("AcStockID", SqlDbType.NVarChar).Value = FormatCSVDelimeter(ParentDR("PackageSubItemCode").ToString())
                                End If

                                cmd.Parameters.Add("StockDescription1", SqlDbType.NVarChar).Value = FormatCSVDelimeter(ParentDR("ItemName").ToString())
                                cmd.Parameters.Add("StockNotes", SqlDbType.NVarChar).Value = FormatCSVDelimeter(ParentDR("Description").ToString())
                                ' The lookup columns hold text whose ID comes before the first
                                ' hyphen. For example, "D01 - Food" is sent as "D01".
                                cmd.Parameters.Add("AcStockUDGroup1ID", SqlDbType.NVarChar).Value = FormatCSVSubstring(ParentDR("Department").ToString())
                                cmd.Parameters.Add("AcStockUDGroup2ID", SqlDbType.NVarChar).Value = FormatCSVSubstring(ParentDR("Division").ToString())
                                cmd.Parameters.Add("AcStockGroupID", SqlDbType.NVarChar).Value = FormatCSVSubstring(ParentDR("Group").ToString())
                                cmd.Parameters.Add("AcStockCategoryID", SqlDbType.NVarChar).Value = FormatCSVSubstring(ParentDR("Category").ToString())
                                cmd.Parameters.Add("AcStockBrandID", SqlDbType.NVarChar).Value = FormatCSVSubstring(ParentDR("Brand").ToString())
                                ' The same unit of measure is sent as both the unit and the base
                                ' unit.
                                cmd.Parameters.Add("AcStockUOMID", SqlDbType.NVarChar).Value = FormatCSVDelimeter(ParentDR("UnitOfMeasurement").ToString())
                                cmd.Parameters.Add("AcStockUOMIDBaseID", SqlDbType.NVarChar).Value = FormatCSVDelimeter(ParentDR("UnitOfMeasurement").ToString())
                                cmd.Parameters.Add("StockNotesPurchase", SqlDbType.NVarChar).Value = FormatCSVDelimeter(ParentDR("CustomField14").ToString())
                                cmd.Parameters.Add("AcTaxIDSupply", SqlDbType.NVarChar).Value = FormatCSVDelimeter(ParentDR("TaxCodeSupply").ToString())
                                ' Non-package rows get a rate of 1. Package rows use the sub-item
                                ' quantity after FormatCSVNumeric, so ".5" is sent as "0.5". The
                                ' string is converted to decimal when the command runs.
                                If ParentDR("PackageSubItemCode").ToString() = String.Empty Then
                                    cmd.Parameters.Add("StockUOMRate", SqlDbType.Decimal).Value = "1"
                                Else
                                    cmd.Parameters.Add("StockUOMRate", SqlDbType.Decimal).Value = FormatCSVNumeric(ParentDR("PackageSubItemQuantity").ToString())
                                End If

                                ' Only a trimmed value of exactly "1" counts as active. For
                                ' example, " 1" gives "Y", while "0", "True" or an empty value
                                ' gives "N".
                                If FormatCSVDelimeter(ParentDR("Active").ToString()) = "1" Then
                                    cmd.Parameters.Add("StockIsActive", SqlDbType.NVarChar).Value = "Y"
                                Else
                                    cmd.Parameters.Add("StockIsActive", SqlDbType.NVarChar).Value = "N"
                                End If

                                'Set barcode
                                Dim BarcodeRows() As DataRow = BarcodeDT.Select("ItemCode='" & FormatCSVDelimeter(ParentDR("ItemCode").ToString()).Replace("'", "''") & "'")
                                ' The barcode comes from the first BarcodeDT row whose ItemCode
                                ' matches; quotes in the code are doubled for the DataTable filter
                                ' syntax. When there is no match, the ItemCode itself is sent as
                                ' the barcode.
                                If BarcodeRows.Length = 0 Then
                                    cmd.Parameters.Add("StockBarcode", SqlDbType.NVarChar).Value = FormatCSVDelimeter(ParentDR("ItemCode").ToString())
                                Else
                                    cmd.Parameters.Add("StockBarcode", SqlDbType.NVarChar).Value = FormatCSVDelimeter(BarcodeRows(0)("Barcode").ToString())
                                End If

                                ' Any non-blank CustomField3 sets the flag to "Y". Its content
                                ' does not matter, only whether it is blank after trimming.
                                If ParentDR("CustomField3").ToString().Trim() <> String.Empty Then
                                    cmd.Parameters.Add("IsStockBindToSalesmanCustomer", SqlDbType.NVarChar).Value = "Y"
                                Else
                                    cmd.Parameters.Add("IsStockBindToSalesmanCustomer", SqlDbType.NVarChar).Value = "N"
                                End If

                                ' CustomField1 is passed as the e-invoice classification, and
                                ' CustomField14 above as the purchase notes.
                                cmd.Parameters.Add("AcEInvoiceItemClassificationID", SqlDbType.NVarChar).Value = FormatCSVDelimeter(ParentDR("CustomField1").ToString())

                                ' Any non-blank CustomField7 marks the stock as not allowing
                                ' discount.
                                If ParentDR("CustomField7").ToString().Trim() <> String.Empty Then
                                    cmd.Parameters.Add("StockIsNotAllowDiscount", SqlDbType.NVarChar).Value = "Y"
                                Else
                                    cmd.Parameters.Add("StockIsNotAllowDiscount", SqlDbType.NVarChar).Value = "N"
                                End If


                                cmd.ExecuteNonQuery()
                            Next

                            ' This second pass sends every barcode row read from the parent, after
                            ' all stock rows have been sent. An item with several barcodes gets
                            ' one call per barcode.
                            If myConnection.State = ConnectionState.Closed Then myConnection.Open()

                            pbarMaster.Properties.Maximum = BarcodeDT.Rows.Count
                            pbarMaster.Position = 0
                            Dim TotalRow1 As Integer = BarcodeDT.Rows.Count
                            Dim TotalRowIndex1 As Integer = 0
                            ' The progress bar is reset and reused for barcodes, with its maximum
                            ' set to the barcode row count.
                            For Each BarcodeDR As DataRow In BarcodeDT.Rows
                                TotalRowIndex1 += 1

                                lblProgress.Text = "Synchronizing barcode..." & TotalRowIndex1.ToString & " of " & TotalRow1.ToString()
                                pbarMaster.Position += 1
                                Application.DoEvents()

                                ' Each barcode row calls the local barcode procedure with its
                                ' ItemCode and Barcode, both passed through FormatCSVDelimeter.
                                Dim cmd1 As New SqlCommand("pfALROVIK_IntegrateStockBarcodeAddNewUpdateExists", myConnection)
                                cmd1.CommandType = CommandType.StoredProcedure
                                cmd1.CommandTimeout = 600

                                cmd1.Parameters.Add("ItemCode", SqlDbType.NVarChar).Value = FormatCSVDelimeter(BarcodeDR("ItemCode").ToString())
                                cmd1.Parameters.Add("StockBarcode", SqlDbType.NVarChar).Value = FormatCSVDelimeter(BarcodeDR("Barcode").ToString())
                                cmd1.ExecuteNonQuery()
                            Next
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' Covers every failure in this method, including a single failing stock or barcode
            ' row, and uses the same "Failed to sync stock" message as DoSyncData.
            lblProgress.Text = String.Format("Failed to sync stock. {0}", ex.Message)
            DoAddLog(lblProgress.Text)
            SyncErrorLog.AppendLine(lblProgress.Text)
            SyncStatus = SyncStatusEnum.Failed

        Finally
            ' Both connections are closed whether the method finished or failed.
            myConnection.Close()
            myParentConnection.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Turns each "**#" token back into a comma and trims the result. For example, "A**#B " becomes
    ''' "A,B".
    ''' </summary>
    Private Function FormatCSVDelimeter(strValue As String) As String
        strValue = strValue.ToString().Replace("**#", ",")

        Return strValue.Trim()
    End Function
    ''' <summary>
    ''' Gives an empty value "0" and adds a leading zero to a value that starts with a dot, so ""
    ''' becomes "0" and ".25" becomes "0.25". Any other text is returned unchanged.
    ''' </summary>
    Private Function FormatCSVNumeric(strValue As String) As String
        If strValue.ToString() = String.Empty Then
            strValue = "0"
        ElseIf strValue(0).ToString() = "." Then
            strValue = "0" + strValue
        End If

        Return strValue
    End Function
    ''' <summary>
    ''' Keeps the text before the first hyphen, then applies FormatCSVDelimeter. For example,
    ''' "G1-Beverage" becomes "G1", and a value with no hyphen is kept whole and only trimmed.
    ''' </summary>
    Private Function FormatCSVSubstring(strValue As String) As String
        Dim words As String() = strValue.ToString().Split(New Char() {CChar("-")})

        Return FormatCSVDelimeter(words(0))
    End Function

End Class
