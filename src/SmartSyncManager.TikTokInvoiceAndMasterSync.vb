' Generates customer invoices from TikTok store orders and runs a set of master-data syncs against
' one database connection. The invoice routine loads active stores flagged for invoice generation
' and marks each store with DoLockGenerateInvoice while it works. It asks a stored procedure for
' the orders without invoices in a day window and calls a second procedure once per order,
' collecting failures as text rather than stopping. Each DoSync_ method builds one Sync object,
' gives it the shared progress bar, label and error log, runs RunProcess on FAcDBConnection, then
' takes back the error log.
Imports System.Text
Imports DevExpress.XtraEditors
Imports Newtonsoft.Json
Imports System.Net.Http
Imports Newtonsoft.Json.Linq

Partial Class SmartSyncManager

#Region "Marketplace"
    ''' <summary>
    ''' Fills a new table from the pending-quantity stored procedure for one company and store. It
    ''' returns an empty table when the procedure yields no rows. The adapter is disposed here but
    ''' the connection is not, so the caller keeps ownership of it.
    ''' </summary>
    Private Function GetTikTokPendingQuantity(ByVal paramCompanyID As String, ByVal paramStoreID As String, ByVal paramConnection As SqlClient.SqlConnection) As DataTable

        Dim ReturnDataTable As New DataTable
        Using da As New SqlClient.SqlDataAdapter("pfMarketplaceTikTokSyncQuantityGetPendingQuantity", paramConnection)
            da.SelectCommand.CommandType = CommandType.StoredProcedure
            ' A 600-second limit, because the procedure may scan many orders; the default 30
            ' seconds would raise a timeout on a large store.
            da.SelectCommand.CommandTimeout = 600

            With da.SelectCommand.Parameters
                .AddWithValue("AcCompanyID", paramCompanyID)
                .AddWithValue("AcTikTokStoreID", paramStoreID)
            End With

            ' Fill opens a closed connection itself and closes it again afterward, so this method
            ' works whether or not the caller opened the connection.
            da.Fill(ReturnDataTable)
        End Using
        Return ReturnDataTable
    End Function

    ''' <summary>
    ''' Returns the error text, one line per order that failed, or an empty string when every call
    ''' succeeded or nothing was selected. The connection must already be open, because the
    ''' ExecuteNonQuery calls below throw on a closed connection, unlike Fill. A failure in the
    ''' store, lock or order-list queries is not caught and leaves the method, so later stores are
    ''' not processed.
    ''' </summary>
    Public Function DoProcess_Generate_TikTok_CusInvoice(ByVal paramConnection As SqlClient.SqlConnection) As String
        Dim ConnectionObj As SqlClient.SqlConnection = paramConnection
        Dim CustomerID As String = String.Empty
        Dim OrderID As String = String.Empty
        Dim PrefixStr As String = String.Empty
        Dim dtTikTokStore As New DataTable
        ' Only stores that are active, have an ID and have invoice generation switched on are
        ' visited.
        Using da As New SqlClient.SqlDataAdapter("SELECT * FROM AcTikTokStore WHERE IsActive = 'Y' AND AcTikTokStoreID IS NOT NULL AND (IsGenerateCusInvoice = 'Y')", ConnectionObj)
            da.Fill(dtTikTokStore)
            ' Lets the UI handle pending messages between the long database steps, so the form
            ' stays responsive while this runs on the UI thread.
            Application.DoEvents()
        End Using
        Dim i As Integer = 0
        Dim ErrMsg As New StringBuilder
        Dim InvoiceSynCount As Integer = 0
        Dim dtInvoiceSynCount As New DataTable
        ' Counts selected orders across the whole table, not per store or company, so one selected
        ' order anywhere lets every eligible store run.
        Using daInvoiceSynCount As New SqlClient.SqlDataAdapter("SELECT ISNULL(COUNT(*),0) AS Result FROM AcTikTokOrderStatus WHERE IsSelectedForInvoice = 'Y'", ConnectionObj)
            daInvoiceSynCount.Fill(dtInvoiceSynCount)
            Application.DoEvents()
        End Using
        ' COUNT returns exactly one row, so this loop assigns once.
        For Each drSync As DataRow In dtInvoiceSynCount.Rows
            InvoiceSynCount = drSync("Result")
        Next
        ' Nothing is selected, so the method returns the empty builder's text without locking or
        ' querying any store.
        If InvoiceSynCount <= 0 Then
            Return ErrMsg.ToString
        End If
        ' The index advances by hand on both the skip path and the normal path; any new early
        ' Continue While must add 1 to i first, or the loop repeats the same store forever.
        While i < dtTikTokStore.Rows.Count
            Dim CurTikTokStoreRow As DataRow = dtTikTokStore.Rows(i)
            Dim clsTTStore As New SmartTikTokStoreV2(CurTikTokStoreRow)
            ' Turns the store's day count into a negative offset. With TT_InvoiceGeneratedFromDays
            ' set to 7, the window starts at midnight seven days before today.
            Dim tmpNoOfDateBefore As Integer = Convert.ToInt32(CurTikTokStoreRow("TT_InvoiceGeneratedFromDays") * -1)
            Dim tmOrderDateFrom As Date = Now.Date.AddDays(tmpNoOfDateBefore)
            Dim mLockTbl As New DataTable
            ' Checks the store's own flag; a row comes back only while that store and company are
            ' marked as already generating.
            Using cmd1 As New SqlClient.SqlCommand("SELECT 1 AS Result FROM AcTikTokStore WHERE IsLockGenerateCusInvoice = 'Y' AND AcTikTokStoreID = @AcTikTokStoreID AND AcCompanyID = @AcCompanyID", ConnectionObj)
                cmd1.CommandType = CommandType.Text
                cmd1.CommandTimeout = 600
                cmd1.Parameters.AddWithValue("@AcTikTokStoreID", clsTTStore.AcTikTokStoreID)
                cmd1.Parameters.AddWithValue("@AcCompanyID", CurTikTokStoreRow("AcCompanyID").ToString)
                cmd1.ExecuteNonQuery()
                Dim daLock As New SqlClient.SqlDataAdapter(cmd1)
                daLock.Fill(mLockTbl)
                Application.DoEvents()
            End Using
            ' Any row means the store is locked, so it is skipped without calling
            ' DoLockGenerateInvoice, and the Finally release never runs for it.
            If mLockTbl.Rows.Count > 0 Then
                i += 1
                Continue While
            End If
            ' Marks the store as generating before any order work. The Finally below calls the
            ' same method with N, so the mark is released even when the order query throws.
            DoLockGenerateInvoice("TIKTOK", "Y", clsTTStore.AcTikTokStoreID, CurTikTokStoreRow("AcCompanyID").ToString, ConnectionObj)
            ' Reset for each store so one store's prefix never carries over to the next.
            PrefixStr = String.Empty
            ' Prefix rules: an empty setting or ORDER_ID gives an empty prefix, and any other
            ' setting uses TT_CusInvoiceDocumentPrefix, which may itself be empty. A null column
            ' reads as an empty string after ToString, so it falls into the empty case.
            If Not IsDBNull(CurTikTokStoreRow("TT_CusInvoicePrefixSetting").ToString) Then
                If CurTikTokStoreRow("TT_CusInvoicePrefixSetting").ToString <> String.Empty Then
                    If CurTikTokStoreRow("TT_CusInvoicePrefixSetting").ToString <> "ORDER_ID" Then
                        If Not IsDBNull(CurTikTokStoreRow("TT_CusInvoiceDocumentPrefix").ToString) Then
                            If CurTikTokStoreRow("TT_CusInvoiceDocumentPrefix").ToString <> String.Empty Then
                                PrefixStr = CurTikTokStoreRow("TT_CusInvoiceDocumentPrefix").ToString
                            End If
                        End If
                    Else
                        PrefixStr = String.Empty
                    End If
                End If
            End If
            ' The Try has no Catch, so an error from the order-list query propagates to the caller
            ' after the Finally has released this store.
            Try
                Dim dt As New DataTable
                ' Asks the database for this store's orders that have no invoice yet, within the
                ' date window.
                Using cmd As New SqlClient.SqlCommand("pfMarketplaceTikTokGetUnmatchedOrders", ConnectionObj)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandTimeout = 600
                    cmd.Parameters.AddWithValue("@AcCompanyID", CurTikTokStoreRow("AcCompanyID").ToString)
                    cmd.Parameters.AddWithValue("@AcTikTokStoreID", clsTTStore.AcTikTokStoreID)
                    cmd.Parameters.AddWithValue("@OrderDateFrom", tmOrderDateFrom)
                    ' The window ends at 23:59:59 today, so orders from any time today are
                    ' included.
                    cmd.Parameters.AddWithValue("@OrderDateTo", New Date(Now.Year, Now.Month, Now.Day, 23, 59, 59))
                    cmd.ExecuteNonQuery()
                    Dim daGetData As New SqlClient.SqlDataAdapter(cmd)
                    daGetData.Fill(dt)
                    Application.DoEvents()
                End Using
                ' Each row gives one order to invoice, with the customer to invoice it against.
                For Each dr As DataRow In dt.Rows
                    ' Rows with an empty or null order ID or customer ID are skipped silently and
                    ' leave nothing in the error text. CustomerID and OrderID are method-level
                    ' variables and are overwritten only here.
                    If dr("TT_OrderID").ToString <> String.Empty And dr("CustomerID").ToString <> String.Empty Then
                        CustomerID = dr("CustomerID").ToString
                        OrderID = dr("TT_OrderID").ToString
                        ' A failure on one order is recorded and the loop goes on, so one bad
                        ' order does not block the rest of the store.
                        Try
                            Using cmd1 As New SqlClient.SqlCommand("pfMarketplaceTikTokOrderGenerateCustomerInvoice", ConnectionObj)
                                cmd1.CommandType = CommandType.StoredProcedure
                                cmd1.CommandTimeout = 600
                                With cmd1.Parameters
                                    .AddWithValue("@OrderID", OrderID)
                                    .AddWithValue("@AcCompanyID", CurTikTokStoreRow("AcCompanyID").ToString)
                                    .AddWithValue("@StoreID", clsTTStore.AcTikTokStoreID)
                                    .AddWithValue("@CustomerID", CustomerID)
                                    ' A fixed document ID value is passed on every call, whatever
                                    ' the store.
                                    .AddWithValue("@AcDocumentDID", "2060")
                                    ' Holds the prefix chosen above for this store; an empty value
                                    ' leaves numbering to the stored procedure.
                                    .AddWithValue("@Prefix", PrefixStr)
                                End With
                                cmd1.ExecuteNonQuery()
                            End Using
                        Catch ex As Exception
                            ' Produces one line such as "Store ID: S1,  TikTok Order: 1001,
                            ' Error: <message>." so the caller can tell which store and order
                            ' failed.
                            ErrMsg.AppendLine(String.Format("Store ID: {0},  TikTok Order: {1},  Error: {2}.", clsTTStore.AcTikTokStoreID, OrderID, ex.Message))
                        End Try
                    End If
                Next

            Finally
                ' Runs on every exit from the Try, both normal and exceptional, which is what
                ' releases the store's generating mark.
                DoLockGenerateInvoice("TIKTOK", "N", clsTTStore.AcTikTokStoreID, CurTikTokStoreRow("AcCompanyID").ToString, ConnectionObj)
            End Try
            ' Normal path advance; the skip path above advances separately.
            i += 1
        End While

        ' Returns only per-order failures; query-level failures surface as exceptions instead.
        Return ErrMsg.ToString
    End Function

#End Region

    ''' <summary>
    ''' Passed unchanged to every RunProcess call below, so set it before calling any DoSync_
    ''' method.
    ''' </summary>
    Public Property MySyncTriggerMethod As SmartSyncBase.SyncTriggerMethodEnum
    Public Property pbarMaster As DevExpress.XtraEditors.ProgressBarControl
    Public Property lblProgress As DevExpress.XtraEditors.LabelControl
    ''' <summary>
    ''' Shared error log. Each DoSync_ method hands it to its sync object and then adopts whatever
    ''' builder that object holds afterward.
    ''' </summary>
    Public Property SyncErrorLog As System.Text.StringBuilder
    Public Property mmProcessLog As DevExpress.XtraEditors.MemoEdit
    Public Property CustomScripts As String

#Region "AcTerm"
    ''' <summary>
    ''' Every DoSync_ method follows the same pattern. True only means RunProcess returned without
    ''' throwing. Any exception yields False, and its message is appended to SyncErrorLog here when
    ''' that log is set.
    ''' </summary>
    Public Function DoSync_AcTerm() As Boolean
        ' Stays False unless RunProcess returns normally.
        Dim returnValue As Boolean = False
        Try
            Dim mySync As New SyncAcTerm
            ' The progress bar and label are assigned by reference, so the sync object drives the
            ' same controls this manager exposes.
            mySync.pbarMaster = pbarMaster
            mySync.lblProgress = lblProgress
            mySync.SyncErrorLog = SyncErrorLog
            ' The sync object works on FAcDBConnection, not on a connection passed in, so all
            ' DoSync_ methods share this manager's connection.
            mySync.RunProcess(FAcDBConnection, MySyncTriggerMethod)
            ' Read back because RunProcess may replace the builder. This line is skipped when
            ' RunProcess throws, and the manager then keeps the builder it handed in.
            SyncErrorLog = mySync.SyncErrorLog

            returnValue = True
        Catch ex As Exception
            returnValue = False
            ' With no log set, the exception message is lost and only the False result reports the
            ' failure.
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine("AcTerm: " & ex.Message)
        End Try
        Return returnValue
    End Function

#End Region

#Region "AcSupGroup"
    ''' <summary>
    ''' Same pattern as DoSync_AcTerm: False means the sync threw and its message was logged.
    ''' </summary>
    Public Function DoSync_AcSupGroup() As Boolean
        Dim returnValue As Boolean = False
        Try
            Dim mySync As New SyncAcSupGroup
            mySync.pbarMaster = pbarMaster
            mySync.lblProgress = lblProgress
            mySync.SyncErrorLog = SyncErrorLog
            mySync.RunProcess(FAcDBConnection, MySyncTriggerMethod)
            SyncErrorLog = mySync.SyncErrorLog

            returnValue = True
        Catch ex As Exception
            returnValue = False
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine("AcSupGroup: " & ex.Message)
        End Try
        Return returnValue
    End Function

#End Region

#Region "AcSupUDGroup"
    ''' <summary>
    ''' Runs SyncAcSupUDGroup with the shared controls and log; a thrown error is logged with the
    ''' prefix "AcSupUDGroup: " and returns False.
    ''' </summary>
    Public Function DoSync_AcSupUDGroup() As Boolean
        Dim returnValue As Boolean = False
        Try
            Dim mySync As New SyncAcSupUDGroup
            mySync.pbarMaster = pbarMaster
            mySync.lblProgress = lblProgress
            mySync.SyncErrorLog = SyncErrorLog
            mySync.RunProcess(FAcDBConnection, MySyncTriggerMethod)
            SyncErrorLog = mySync.SyncErrorLog

            returnValue = True
        Catch ex As Exception
            returnValue = False
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine("AcSupUDGroup: " & ex.Message)
        End Try
        Return returnValue
    End Function

#End Region

#Region "AcCurrency"
    ''' <summary>
    ''' Currency step of the same wrapper: True only when SyncAcCurrency.RunProcess returns without
    ''' throwing.
    ''' </summary>
    Public Function DoSync_AcCurrency() As Boolean
        Dim returnValue As Boolean = False
        Try
            Dim mySync As New SyncAcCurrency
            mySync.pbarMaster = pbarMaster
            mySync.lblProgress = lblProgress
            mySync.SyncErrorLog = SyncErrorLog
            mySync.RunProcess(FAcDBConnection, MySyncTriggerMethod)
            SyncErrorLog = mySync.SyncErrorLog

            returnValue = True
        Catch ex As Exception
            returnValue = False
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine("AcCurrency: " & ex.Message)
        End Try
        Return returnValue
    End Function

#End Region

#Region "AcSupplier"
    ''' <summary>
    ''' Supplier step; its errors appear in SyncErrorLog prefixed "AcSupplier: ", which is how a
    ''' reader of the log finds which step failed.
    ''' </summary>
    Public Function DoSync_AcSupplier() As Boolean
        Dim returnValue As Boolean = False
        Try
            Dim mySync As New SyncAcSupplier
            mySync.pbarMaster = pbarMaster
            mySync.lblProgress = lblProgress
            mySync.SyncErrorLog = SyncErrorLog
            mySync.RunProcess(FAcDBConnection, MySyncTriggerMethod)
            SyncErrorLog = mySync.SyncErrorLog

            returnValue = True
        Catch ex As Exception
            returnValue = False
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine("AcSupplier: " & ex.Message)
        End Try
        Return returnValue
    End Function

#End Region

#Region "AcSupCompanySetting"
    ''' <summary>
    ''' Runs SyncAcSupCompanySetting the same way, adopting its error log only on success.
    ''' </summary>
    Public Function DoSync_AcSupCompanySetting() As Boolean
        Dim returnValue As Boolean = False
        Try
            Dim mySync As New SyncAcSupCompanySetting
            mySync.pbarMaster = pbarMaster
            mySync.lblProgress = lblProgress
            mySync.SyncErrorLog = SyncErrorLog
            mySync.RunProcess(FAcDBConnection, MySyncTriggerMethod)
            SyncErrorLog = mySync.SyncErrorLog

            returnValue = True
        Catch ex As Exception
            returnValue = False
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine("AcSupCompanySetting: " & ex.Message)
        End Try
        Return returnValue
    End Function

#End Region

#Region "AcArea"
    ''' <summary>
    ''' Area step; a failure here returns False but does not stop the caller from running later
    ''' DoSync_ methods.
    ''' </summary>
    Public Function DoSync_AcArea() As Boolean
        Dim returnValue As Boolean = False
        Try
            Dim mySync As New SyncAcArea
            mySync.pbarMaster = pbarMaster
            mySync.lblProgress = lblProgress
            mySync.SyncErrorLog = SyncErrorLog
            mySync.RunProcess(FAcDBConnection, MySyncTriggerMethod)
            SyncErrorLog = mySync.SyncErrorLog

            returnValue = True
        Catch ex As Exception
            returnValue = False
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine("AcArea: " & ex.Message)
        End Try
        Return returnValue
    End Function

#End Region

#Region "AcCusGroup"
    ''' <summary>
    ''' Runs SyncAcCusGroup with the shared progress controls; exceptions become False plus an
    ''' "AcCusGroup: " log line.
    ''' </summary>
    Public Function DoSync_AcCusGroup() As Boolean
        Dim returnValue As Boolean = False
        Try
            Dim mySync As New SyncAcCusGroup
            mySync.pbarMaster = pbarMaster
            mySync.lblProgress = lblProgress
            mySync.SyncErrorLog = SyncErrorLog
            mySync.RunProcess(FAcDBConnection, MySyncTriggerMethod)
            SyncErrorLog = mySync.SyncErrorLog

            returnValue = True
        Catch ex As Exception
            returnValue = False
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine("AcCusGroup: " & ex.Message)
        End Try
        Return returnValue
    End Function

#End Region

#Region "AcCusUDGroup"
    ''' <summary>
    ''' Customer user-defined group step, built on the same hand-over, run and read-back sequence.
    ''' </summary>
    Public Function DoSync_AcCusUDGroup() As Boolean
        Dim returnValue As Boolean = False
        Try
            Dim mySync As New SyncAcCusUDGroup
            mySync.pbarMaster = pbarMaster
            mySync.lblProgress = lblProgress
            mySync.SyncErrorLog = SyncErrorLog
            mySync.RunProcess(FAcDBConnection, MySyncTriggerMethod)
            SyncErrorLog = mySync.SyncErrorLog

            returnValue = True
        Catch ex As Exception
            returnValue = False
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine("AcCusUDGroup: " & ex.Message)
        End Try
        Return returnValue
    End Function

#End Region

#Region "AcSalesmanGroup"
    ''' <summary>
    ''' Salesman group step; its result depends only on whether SyncAcSalesmanGroup.RunProcess
    ''' throws.
    ''' </summary>
    Public Function DoSync_AcSalesmanGroup() As Boolean
        Dim returnValue As Boolean = False
        Try
            Dim mySync As New SyncAcSalesmanGroup
            mySync.pbarMaster = pbarMaster
            mySync.lblProgress = lblProgress
            mySync.SyncErrorLog = SyncErrorLog
            mySync.RunProcess(FAcDBConnection, MySyncTriggerMethod)
            SyncErrorLog = mySync.SyncErrorLog

            returnValue = True
        Catch ex As Exception
            returnValue = False
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine("AcSalesmanGroup: " & ex.Message)
        End Try
        Return returnValue
    End Function

#End Region

#Region "AcSalesman"
    ''' <summary>
    ''' Salesman step; errors are logged under "AcSalesman: " when SyncErrorLog is set.
    ''' </summary>
    Public Function DoSync_AcSalesman() As Boolean
        Dim returnValue As Boolean = False
        Try
            Dim mySync As New SyncAcSalesman
            mySync.pbarMaster = pbarMaster
            mySync.lblProgress = lblProgress
            mySync.SyncErrorLog = SyncErrorLog
            mySync.RunProcess(FAcDBConnection, MySyncTriggerMethod)
            SyncErrorLog = mySync.SyncErrorLog

            returnValue = True
        Catch ex As Exception
            returnValue = False
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine("AcSalesman: " & ex.Message)
        End Try
        Return returnValue
    End Function

#End Region

#Region "AcMemberEthnic"
    ''' <summary>
    ''' Runs SyncAcMemberEthnic with the same shared state; the trigger method comes from
    ''' MySyncTriggerMethod.
    ''' </summary>
    Public Function DoSync_AcMemberEthnic() As Boolean
        Dim returnValue As Boolean = False
        Try
            Dim mySync As New SyncAcMemberEthnic
            mySync.pbarMaster = pbarMaster
            mySync.lblProgress = lblProgress
            mySync.SyncErrorLog = SyncErrorLog
            mySync.RunProcess(FAcDBConnection, MySyncTriggerMethod)
            SyncErrorLog = mySync.SyncErrorLog

            returnValue = True
        Catch ex As Exception
            returnValue = False
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine("AcMemberEthnic: " & ex.Message)
        End Try
        Return returnValue
    End Function

#End Region

#Region "AcMemberIncome"
    ''' <summary>
    ''' Member income step, same wrapper; False means an exception was caught here.
    ''' </summary>
    Public Function DoSync_AcMemberIncome() As Boolean
        Dim returnValue As Boolean = False
        Try
            Dim mySync As New SyncAcMemberIncome
            mySync.pbarMaster = pbarMaster
            mySync.lblProgress = lblProgress
            mySync.SyncErrorLog = SyncErrorLog
            mySync.RunProcess(FAcDBConnection, MySyncTriggerMethod)
            SyncErrorLog = mySync.SyncErrorLog

            returnValue = True
        Catch ex As Exception
            returnValue = False
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine("AcMemberIncome: " & ex.Message)
        End Try
        Return returnValue
    End Function

#End Region

#Region "AcMemberOccupation"
    ''' <summary>
    ''' Member occupation step; the sync object reports progress through the shared bar and label.
    ''' </summary>
    Public Function DoSync_AcMemberOccupation() As Boolean
        Dim returnValue As Boolean = False
        Try
            Dim mySync As New SyncAcMemberOccupation
            mySync.pbarMaster = pbarMaster
            mySync.lblProgress = lblProgress
            mySync.SyncErrorLog = SyncErrorLog
            mySync.RunProcess(FAcDBConnection, MySyncTriggerMethod)
            SyncErrorLog = mySync.SyncErrorLog

            returnValue = True
        Catch ex As Exception
            returnValue = False
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine("AcMemberOccupation: " & ex.Message)
        End Try
        Return returnValue
    End Function

#End Region

#Region "AcINCardPackage"
    ''' <summary>
    ''' Runs SyncAcINCardPackage and logs any exception with the prefix "AcINCardPackage: ".
    ''' </summary>
    Public Function DoSync_AcINCardPackage() As Boolean
        Dim returnValue As Boolean = False
        Try
            Dim mySync As New SyncAcINCardPackage
            mySync.pbarMaster = pbarMaster
            mySync.lblProgress = lblProgress
            mySync.SyncErrorLog = SyncErrorLog
            mySync.RunProcess(FAcDBConnection, MySyncTriggerMethod)
            SyncErrorLog = mySync.SyncErrorLog

            returnValue = True
        Catch ex As Exception
            returnValue = False
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine("AcINCardPackage: " & ex.Message)
        End Try
        Return returnValue
    End Function

#End Region

#Region "AcCustomer"
    ''' <summary>
    ''' Customer step; the error log is read back from the sync object only after a normal return.
    ''' </summary>
    Public Function DoSync_AcCustomer() As Boolean
        Dim returnValue As Boolean = False
        Try
            Dim mySync As New SyncAcCustomer
            mySync.pbarMaster = pbarMaster
            mySync.lblProgress = lblProgress
            mySync.SyncErrorLog = SyncErrorLog
            mySync.RunProcess(FAcDBConnection, MySyncTriggerMethod)
            SyncErrorLog = mySync.SyncErrorLog

            returnValue = True
        Catch ex As Exception
            returnValue = False
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine("AcCustomer: " & ex.Message)
        End Try
        Return returnValue
    End Function

#End Region

#Region "AcCusShipToAddress"
    ''' <summary>
    ''' Ship-to address step of the customer data, run through the same wrapper on FAcDBConnection.
    ''' </summary>
    Public Function DoSync_AcCusShipToAddress() As Boolean
        Dim returnValue As Boolean = False
        Try
            Dim mySync As New SyncAcCusShipToAddress
            mySync.pbarMaster = pbarMaster
            mySync.lblProgress = lblProgress
            mySync.SyncErrorLog = SyncErrorLog
            mySync.RunProcess(FAcDBConnection, MySyncTriggerMethod)
            SyncErrorLog = mySync.SyncErrorLog

            returnValue = True
        Catch ex As Exception
            returnValue = False
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine("AcCusShipToAddress: " & ex.Message)
        End Try
        Return returnValue
    End Function

#End Region

#Region "AcCusCompanySetting"
    ''' <summary>
    ''' Customer company setting step; True only when RunProcess returns without throwing.
    ''' </summary>
    Public Function DoSync_AcCusCompanySetting() As Boolean
        Dim returnValue As Boolean = False
        Try
            Dim mySync As New SyncAcCusCompanySetting
            mySync.pbarMaster = pbarMaster
            mySync.lblProgress = lblProgress
            mySync.SyncErrorLog = SyncErrorLog
            mySync.RunProcess(FAcDBConnection, MySyncTriggerMethod)
            SyncErrorLog = mySync.SyncErrorLog

            returnValue = True
        Catch ex As Exception
            returnValue = False
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine("AcCusCompanySetting: " & ex.Message)
        End Try
        Return returnValue
    End Function

#End Region

#Region "AcStockBrand"
    ''' <summary>
    ''' Same pattern as DoSync_AcTerm: False means the sync threw and its message was logged.
    ''' </summary>
    Public Function DoSync_AcStockBrand() As Boolean
        Dim returnValue As Boolean = False
        Try
            Dim mySync As New SyncAcStockBrand
            mySync.pbarMaster = pbarMaster
            mySync.lblProgress = lblProgress
            mySync.SyncErrorLog = SyncErrorLog
            mySync.RunProcess(FAcDBConnection, MySyncTriggerMethod)
            SyncErrorLog = mySync.SyncErrorLog

            returnValue = True
        Catch ex As Exception
            returnValue = False
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine("AcStockBrand: " & ex.Message)
        End Try
        Return returnValue
    End Function

#End Region

#Region "AcStockGroup"
    ''' <summary>
    ''' Stock group step; exceptions are caught here and turned into False plus a log line.
    ''' </summary>
    Public Function DoSync_AcStockGroup() As Boolean
        Dim returnValue As Boolean = False
        Try
            Dim mySync As New SyncAcStockGroup
            mySync.pbarMaster = pbarMaster
            mySync.lblProgress = lblProgress
            mySync.SyncErrorLog = SyncErrorLog
            mySync.RunProcess(FAcDBConnection, MySyncTriggerMethod)
            SyncErrorLog = mySync.SyncErrorLog

            returnValue = True
        Catch ex As Exception
            returnValue = False
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine("AcStockGroup: " & ex.Message)
        End Try
        Return returnValue
    End Function

#End Region

#Region "AcStockCategory"
    ''' <summary>
    ''' Runs SyncAcStockCategory with the shared controls; failures are logged under
    ''' "AcStockCategory: ".
    ''' </summary>
    Public Function DoSync_AcStockCategory() As Boolean
        Dim returnValue As Boolean = False
        Try
            Dim mySync As New SyncAcStockCategory
            mySync.pbarMaster = pbarMaster
            mySync.lblProgress = lblProgress
            mySync.SyncErrorLog = SyncErrorLog
            mySync.RunProcess(FAcDBConnection, MySyncTriggerMethod)
            SyncErrorLog = mySync.SyncErrorLog

            returnValue = True
        Catch ex As Exception
            returnValue = False
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine("AcStockCategory: " & ex.Message)
        End Try
        Return returnValue
    End Function

#End Region

#Region "AcStockColor"
    ''' <summary>
    ''' Stock colour step, same hand-over and read-back of SyncErrorLog.
    ''' </summary>
    Public Function DoSync_AcStockColor() As Boolean
        Dim returnValue As Boolean = False
        Try
            Dim mySync As New SyncAcStockColor
            mySync.pbarMaster = pbarMaster
            mySync.lblProgress = lblProgress
            mySync.SyncErrorLog = SyncErrorLog
            mySync.RunProcess(FAcDBConnection, MySyncTriggerMethod)
            SyncErrorLog = mySync.SyncErrorLog

            returnValue = True
        Catch ex As Exception
            returnValue = False
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine("AcStockColor: " & ex.Message)
        End Try
        Return returnValue
    End Function

#End Region

#Region "AcStockSize"
    ''' <summary>
    ''' Stock size step; a missing log leaves the failure visible only through the False result.
    ''' </summary>
    Public Function DoSync_AcStockSize() As Boolean
        Dim returnValue As Boolean = False
        Try
            Dim mySync As New SyncAcStockSize
            mySync.pbarMaster = pbarMaster
            mySync.lblProgress = lblProgress
            mySync.SyncErrorLog = SyncErrorLog
            mySync.RunProcess(FAcDBConnection, MySyncTriggerMethod)
            SyncErrorLog = mySync.SyncErrorLog

            returnValue = True
        Catch ex As Exception
            returnValue = False
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine("AcStockSize: " & ex.Message)
        End Try
        Return returnValue
    End Function

#End Region

#Region "AcStockUDGroup1"
    ''' <summary>
    ''' First stock user-defined group; the numbered variants 2 and 3 below follow the same wrapper
    ''' with their own classes.
    ''' </summary>
    Public Function DoSync_AcStockUDGroup1() As Boolean
        Dim returnValue As Boolean = False
        Try
            Dim mySync As New SyncAcStockUDGroup1
            mySync.pbarMaster = pbarMaster
            mySync.lblProgress = lblProgress
            mySync.SyncErrorLog = SyncErrorLog
            mySync.RunProcess(FAcDBConnection, MySyncTriggerMethod)
            SyncErrorLog = mySync.SyncErrorLog

            returnValue = True
        Catch ex As Exception
            returnValue = False
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine("AcStockUDGroup1: " & ex.Message)
        End Try
        Return returnValue
    End Function

#End Region

#Region "AcStockUDGroup2"
    ''' <summary>
    ''' Second stock user-defined group step, run through SyncAcStockUDGroup2.
    ''' </summary>
    Public Function DoSync_AcStockUDGroup2() As Boolean
        Dim returnValue As Boolean = False
        Try
            Dim mySync As New SyncAcStockUDGroup2
            mySync.pbarMaster = pbarMaster
            mySync.lblProgress = lblProgress
            mySync.SyncErrorLog = SyncErrorLog
            mySync.RunProcess(FAcDBConnection, MySyncTriggerMethod)
            SyncErrorLog = mySync.SyncErrorLog

            returnValue = True
        Catch ex As Exception
            returnValue = False
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine("AcStockUDGroup2: " & ex.Message)
        End Try
        Return returnValue
    End Function

#End Region

#Region "AcStockUDGroup3"
    ''' <summary>
    ''' Third stock user-defined group step; errors are logged under "AcStockUDGroup3: ".
    ''' </summary>
    Public Function DoSync_AcStockUDGroup3() As Boolean
        Dim returnValue As Boolean = False
        Try
            Dim mySync As New SyncAcStockUDGroup3
            mySync.pbarMaster = pbarMaster
            mySync.lblProgress = lblProgress
            mySync.SyncErrorLog = SyncErrorLog
            mySync.RunProcess(FAcDBConnection, MySyncTriggerMethod)
            SyncErrorLog = mySync.SyncErrorLog

            returnValue = True
        Catch ex As Exception
            returnValue = False
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine("AcStockUDGroup3: " & ex.Message)
        End Try
        Return returnValue
    End Function

#End Region

#Region "AcStockUOM"
    ''' <summary>
    ''' Unit-of-measure step; True means SyncAcStockUOM.RunProcess returned normally.
    ''' </summary>
    Public Function DoSync_AcStockUOM() As Boolean
        Dim returnValue As Boolean = False
        Try
            Dim mySync As New SyncAcStockUOM
            mySync.pbarMaster = pbarMaster
            mySync.lblProgress = lblProgress
            mySync.SyncErrorLog = SyncErrorLog
            mySync.RunProcess(FAcDBConnection, MySyncTriggerMethod)
            SyncErrorLog = mySync.SyncErrorLog

            returnValue = True
        Catch ex As Exception
            returnValue = False
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine("AcStockUOM: " & ex.Message)
        End Try
        Return returnValue
    End Function

#End Region

#Region "AcStockGLPosting"
    ''' <summary>
    ''' Same pattern as DoSync_AcTerm: False means the sync threw and its message was logged.
    ''' </summary>
    Public Function DoSync_AcStockGLPosting() As Boolean
        Dim returnValue As Boolean = False
        Try
            Dim mySync As New SyncAcStockGLPosting
            mySync.pbarMaster = pbarMaster
            mySync.lblProgress = lblProgress
            mySync.SyncErrorLog = SyncErrorLog
            mySync.RunProcess(FAcDBConnection, MySyncTriggerMethod)
            SyncErrorLog = mySync.SyncErrorLog

            returnValue = True
        Catch ex As Exception
            returnValue = False
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine("AcStockGLPosting: " & ex.Message)
        End Try
        Return returnValue
    End Function

#End Region

#Region "AcStockCompany"
    ''' <summary>
    ''' Stock company step; shares FAcDBConnection and the trigger method with every other DoSync_
    ''' method.
    ''' </summary>
    Public Function DoSync_AcStockCompany() As Boolean
        Dim returnValue As Boolean = False
        Try
            Dim mySync As New SyncAcStockCompany
            mySync.pbarMaster = pbarMaster
            mySync.lblProgress = lblProgress
            mySync.SyncErrorLog = SyncErrorLog
            mySync.RunProcess(FAcDBConnection, MySyncTriggerMethod)
            SyncErrorLog = mySync.SyncErrorLog

            returnValue = True
        Catch ex As Exception
            returnValue = False
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine("AcStockCompany: " & ex.Message)
        End Try
        Return returnValue
    End Function

#End Region

#Region "AcStockDepartment"
    ''' <summary>
    ''' Stock department step; as with the others, the caller decides the order in which these
    ''' methods run.
    ''' </summary>
    Public Function DoSync_AcStockDepartment() As Boolean
        Dim returnValue As Boolean = False
        Try
            Dim mySync As New SyncAcStockDepartment
            mySync.pbarMaster = pbarMaster
            mySync.lblProgress = lblProgress
            mySync.SyncErrorLog = SyncErrorLog
            mySync.RunProcess(FAcDBConnection, MySyncTriggerMethod)
            SyncErrorLog = mySync.SyncErrorLog

            returnValue = True
        Catch ex As Exception
            returnValue = False
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine("AcStockDepartment: " & ex.Message)
        End Try
        Return returnValue
    End Function

#End Region

End Class
