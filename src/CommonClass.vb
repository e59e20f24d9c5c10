' Imports stock-on-hand quantities for e-commerce store locations from a SOAP service into the
' database. Two task classes do this, each bound to its own service proxy and task code. For each
' location, DoSyncData builds basic-auth credentials, calls the service for the window from the
' last sync to now, and reshapes the returned rows with ToDataTable. It then merges them into the
' manager's location-balance table and saves that one location. After the loop, one final call
' applies new or changed quantities to the Magento balance table, and any exception ends the whole
' run.
Imports System.Net

''' <summary>
''' Task that pulls article quantities per e-commerce location from the production stock-on-hand
''' service, using the run flow and logging inherited from CARSAPTaskBase.
''' </summary>
Public Class CARSAPTaskRun_Import_Article_Quantity_ECOMM_PROD
    Inherits CARSAPTaskBase

    Dim myConnection As New SqlClient.SqlConnection

    Sub New()
        AcCARSAPTaskMID = CARSAPTaskEnum.CARING_IMPORT_ARTICLE_QUANTITY_ECOMM_PROD
    End Sub

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As CARSAPTaskBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    ''' <summary>
    ''' Any exception stops the remaining locations and skips the final Magento step. The message
    ''' and the last location reached are written to SyncErrorLog.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' One timestamp string is shared by every AddToTaskLog entry of this run, so all locations
        ' are grouped under the same run time.
        Dim dtnow_str As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim cnt As Integer = 0
        Dim currentLoc As String = String.Empty

        Try
            ' One manager instance serves every location; its balance table is cleared and
            ' refilled on each pass.
            Dim myCaringSAPManager = New CaringSAPManager(myDBConnection.DBConnectionString)

            Dim svc As New CaringSAP_PROD_Quantity_ECOMM_EStore.SI_SOH_ECOMM_Sync_OutService
            Dim dateFrom As DateTime = GetLastSyncDateByType()
            Dim dateTo As DateTime = Now

            ' A last-sync date before 2000, such as an unset minimum date, falls back to midnight
            ' today, so the first run asks only for today's changes.
            If dateFrom < New Date(2000, 1, 1) Then
                dateFrom = Today
            End If

            Dim dtLoc As DataTable = GetLocationECOMMStoreList()
            Dim rcnt As Integer = 0
            Dim rtotal As Integer = dtLoc.Rows.Count

            ' The progress bar takes one step per location row, so its maximum equals the location
            ' count.
            pbarMaster.Properties.Maximum = rtotal
            pbarMaster.Position = 0

            For Each drloc As DataRow In dtLoc.Rows
                rcnt += 1
                cnt += 1
                currentLoc = drloc("AcLocationID").ToString

                lblProgress.Text = String.Format("Getting data for location: {0} [{1}/{2} Locations]", currentLoc, rcnt.ToString("n0"), rtotal.ToString("n0"))
                DoAddLog(lblProgress.Text)

                pbarMaster.Position += 1

                ' Lets the form repaint its label and bar between blocking service calls.
                Application.DoEvents()

                Dim BAPIRETURN1() As CaringSAP_PROD_Quantity_ECOMM_EStore.BAPIRETURN
                Dim ET_DATA1() As CaringSAP_PROD_Quantity_ECOMM_EStore.ZOMS_S_STOCKONHAND_ECOMM

                Dim myArray(1) As String
                myArray(0) = currentLoc

                ' The credentials are rebuilt for every location and are sent only for ServiceUrl
                ' under the Basic scheme.
                Dim myCache As CredentialCache = New CredentialCache()
                myCache.Add(New Uri(ServiceUrl), "Basic", New System.Net.NetworkCredential(ServiceUsername, ServicePassword_Decrypted))
                svc.Credentials = myCache

                ' Both dates are sent as 14-digit yyyyMMddHHmmss strings. The service fills
                ' BAPIRETURN1 with status messages and ET_DATA1 with stock rows through the ByRef
                ' arguments.
                svc.SI_SOH_ECOMM_Sync_Out(dateFrom.ToString("yyyyMMddHHmmss"), dateTo.ToString("yyyyMMddHHmmss"), "FULL", currentLoc, BAPIRETURN1, ET_DATA1)

                If Not ET_DATA1 Is Nothing Then

                    ' The column names come from the proxy's property names. The renames below
                    ' work because DataColumnCollection lookups fall back to a case-insensitive
                    ' match, so "ArticleCode" finds "ARTICLECODE".
                    Dim dtImp1 As DataTable = ToDataTable(Of CaringSAP_PROD_Quantity_ECOMM_EStore.ZOMS_S_STOCKONHAND_ECOMM)(ET_DATA1.ToList)

                    With dtImp1
                        .Columns("ArticleCode").ColumnName = "AcStockID"
                        .Columns("UOM").ColumnName = "AcStockUOMID"
                        .Columns("MMSTA").ColumnName = "Status"
                        .Columns("QUANTITY").ColumnName = "Quantity"
                        ' The new column fills each existing row with its DefaultValue, which tags
                        ' every imported row with the current location.
                        Dim colLoc As New DataColumn("AcLocationID", GetType(String))
                        colLoc.DefaultValue = currentLoc
                        .Columns.Add(colLoc)

                        If .Columns.IndexOf("ARTICLECODE_EXT") >= 0 Then
                            .Columns.Remove("ARTICLECODE_EXT")
                        End If
                    End With

                    ' The count is taken from the raw service array, before any status rewrite,
                    ' and is used for both logged totals.
                    Dim intTotal As Integer = ET_DATA1.Length

                    ' The previous location's rows are cleared and their row states reset, so the
                    ' next save sends only this location.
                    myCaringSAPManager.dtAcCARArticleLocationBalance.Clear()
                    myCaringSAPManager.dtAcCARArticleLocationBalance.AcceptChanges()

                    ' An empty array passes here but skips both branches, so that location gets no
                    ' task-log entry.
                    If dtImp1.Rows.Count > 0 Then

                        ' A null article code in the first row is read as a no-data reply. In that
                        ' case the first service message is logged in place of rows.
                        If Not IsDBNull(dtImp1.Rows(0)("AcStockID")) Then

                            ' Any status outside 01–05, or a missing status, is normalised to 05.
                            ' For example, a row with status "07" is saved as "05".
                            Dim drStatus() As DataRow = dtImp1.Select("Status NOT IN ('01','02','03','04','05') OR Status IS NULL")

                            For Each drStat As DataRow In drStatus
                                drStat("Status") = "05"
                            Next

                            dtImp1.AcceptChanges()

                            ' Defaults are set before Merge so that merged rows lacking company or
                            ' unit get them: the company ID, "EA" and this location.
                            With myCaringSAPManager.dtAcCARArticleLocationBalance
                                .Columns("AcCompanyID").DefaultValue = AcCompanyID
                                .Columns("AcStockUOMID").DefaultValue = "EA"
                                .Columns("AcLocationID").DefaultValue = currentLoc
                                .Merge(dtImp1)
                                ' Merge adds source columns the target lacks, such as
                                ' QuantitySpecified, so that column is dropped again before
                                ' saving. The next merge adds it back.
                                .Columns.Remove("QuantitySpecified")
                            End With

                            lblProgress.Text = String.Format("Total records to be saved to database (AcCARArticleLocationBalance): {0} (Location: {1}) [{2}/{3} Locations]",
                                                             intTotal.ToString("n0"), currentLoc, rcnt.ToString("n0"), rtotal.ToString("n0"))
                            DoAddLog(lblProgress.Text)
                            Application.DoEvents()

                            Dim StringResult As String = String.Empty

                            ' A failed save aborts the whole run through the catch below, with the
                            ' manager's message as the error text.
                            If Not myCaringSAPManager.DoSaveToDatabase_AcCARArticleLocationBalance(currentLoc, StringResult) Then
                                Throw New Exception(StringResult)
                            End If

                            AddToTaskLog(dtnow_str, cnt, currentLoc, intTotal, intTotal, 0, String.Empty, String.Empty)

                        Else

                            lblProgress.Text = String.Format("Total records to be saved to database (AcCARArticleLocationBalance): {0} (Location: {1}) [{2}/{3} Locations]",
                                                             "0", currentLoc, rcnt.ToString("n0"), rtotal.ToString("n0"))
                            DoAddLog(BAPIRETURN1(0).MESSAGE)
                            DoAddLog(lblProgress.Text)
                            Application.DoEvents()

                            AddToTaskLog(dtnow_str, cnt, currentLoc, 0, 0, 0, BAPIRETURN1(0).MESSAGE, String.Empty)

                        End If

                    End If

                Else

                    ' A null data array still records a zero-count entry, so every location
                    ' reached appears in the task log.
                    AddToTaskLog(dtnow_str, cnt, currentLoc, 0, 0, 0, String.Empty, String.Empty)

                End If

            Next

            lblProgress.Text = String.Format("Applying new or changes to AcMagentoProductBalanceLocation...")
            DoAddLog(lblProgress.Text)
            Application.DoEvents()

            Dim StringResult2 As String = String.Empty

            ' Runs once after all locations have been saved. The True argument is passed straight
            ' through to the manager, and a failure is both logged and raised.
            If Not myCaringSAPManager.DoSaveToDatabase_ApplyNewOrChanges_Magento_Quantity(True, StringResult2) Then
                DoAddLog(StringResult2)
                Throw New Exception(StringResult2)
            End If

            lblProgress.Text = "Process completed."
            Application.DoEvents()

        Catch ex As Exception
            ' The catch does not rethrow, so the caller sees a normal return, and errors show only
            ' through the label and SyncErrorLog.
            lblProgress.Text = "Process completed with errors."
            SyncErrorLog.AppendLine(ex.Message)
            SyncErrorLog.AppendLine(String.Format("Location ID: {0}", currentLoc))
            Application.DoEvents()
        End Try

    End Sub

    ''' <summary>
    ''' Builds a DataTable with one column per public instance property of T, in the order
    ''' GetProperties returns them, then one row per item with the values in that same order.
    ''' Nullable property types are unwrapped because a DataColumn cannot take a Nullable type. A
    ''' property named exactly "Quantity" is forced to Decimal whatever its declared type.
    ''' </summary>
    Public Shared Function ToDataTable(Of T)(ByVal items As List(Of T)) As DataTable
        Dim dtResult As DataTable = New DataTable(GetType(T).Name)
        Dim Props As Reflection.PropertyInfo() = GetType(T).GetProperties(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
        For Each prop As System.Reflection.PropertyInfo In Props

            Dim underlyingType = If(prop.PropertyType.IsGenericType AndAlso prop.PropertyType.GetGenericTypeDefinition() = GetType(Nullable(Of )),
                                    Nullable.GetUnderlyingType(prop.PropertyType),
                                    prop.PropertyType)

            If prop.Name = "Quantity" Then
                dtResult.Columns.Add(prop.Name, GetType(Decimal))
            Else
                dtResult.Columns.Add(prop.Name, underlyingType)
            End If

        Next

        For Each item As T In items
            ' The array is indexed like Props, which matches the column order built above, so
            ' Rows.Add lines each value up with its column.
            Dim values As Object() = New Object(Props.Length - 1) {}

            For i As Integer = 0 To Props.Length - 1
                ' Article codes keep only their last eight characters. For example,
                ' "000000000012345678" (18 chars) becomes "12345678", while a code shorter than
                ' eight, or a null one, passes through unchanged.
                If Props(i).Name = "ARTICLECODE" Then
                    Dim strVal As String = Props(i).GetValue(item, Nothing)
                    If Not strVal Is Nothing Then
                        If strVal.Length >= 8 Then
                            strVal = Right(strVal, 8)
                        End If
                    End If
                    values(i) = strVal
                Else
                    values(i) = Props(i).GetValue(item, Nothing)
                End If
            Next

            dtResult.Rows.Add(values)
        Next

        Return dtResult
    End Function

End Class

''' <summary>
''' Same flow as the production task but bound to the QAS service proxy and its own task code. Any
''' change made to one class has to be repeated here to keep the two in step.
''' </summary>
Public Class CARSAPTaskRun_Import_Article_Quantity_ECOMM_QAS
    Inherits CARSAPTaskBase

    Dim myConnection As New SqlClient.SqlConnection

    Sub New()
        AcCARSAPTaskMID = CARSAPTaskEnum.CARING_IMPORT_ARTICLE_QUANTITY_ECOMM_QAS
    End Sub

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As CARSAPTaskBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    ''' <summary>
    ''' Same per-location loop: fetch, reshape, normalise status, merge, save, then one Magento
    ''' apply at the end, with any exception ending the run.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim dtnow_str As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim cnt As Integer = 0
        Dim currentLoc As String = String.Empty

        Try
            Dim myCaringSAPManager = New CaringSAPManager(myDBConnection.DBConnectionString)

            ' Only the proxy namespace differs. ServiceUrl and the credentials still come from the
            ' base class properties.
            Dim svc As New CaringSAP_QAS_Quantity_ECOMM_EStore.SI_SOH_ECOMM_Sync_OutService
            Dim dateFrom As DateTime = GetLastSyncDateByType()
            Dim dateTo As DateTime = Now

            ' Same pre-2000 fallback to midnight today as the production task.
            If dateFrom < New Date(2000, 1, 1) Then
                dateFrom = Today
            End If

            Dim dtLoc As DataTable = GetLocationECOMMStoreList()
            Dim rcnt As Integer = 0
            Dim rtotal As Integer = dtLoc.Rows.Count

            pbarMaster.Properties.Maximum = rtotal
            pbarMaster.Position = 0

            For Each drloc As DataRow In dtLoc.Rows
                rcnt += 1
                cnt += 1
                currentLoc = drloc("AcLocationID").ToString

                lblProgress.Text = String.Format("Getting data for location: {0} [{1}/{2} Locations]", currentLoc, rcnt.ToString("n0"), rtotal.ToString("n0"))
                DoAddLog(lblProgress.Text)

                pbarMaster.Position += 1

                Application.DoEvents()

                Dim BAPIRETURN1() As CaringSAP_QAS_Quantity_ECOMM_EStore.BAPIRETURN
                Dim ET_DATA1() As CaringSAP_QAS_Quantity_ECOMM_EStore.ZOMS_S_STOCKONHAND_ECOMM

                Dim myArray(1) As String
                myArray(0) = currentLoc

                Dim myCache As CredentialCache = New CredentialCache()
                myCache.Add(New Uri(ServiceUrl), "Basic", New System.Net.NetworkCredential(ServiceUsername, ServicePassword_Decrypted))
                svc.Credentials = myCache

                ' The same "FULL" mode argument and 14-digit date window are sent for each
                ' location.
                svc.SI_SOH_ECOMM_Sync_Out(dateFrom.ToString("yyyyMMddHHmmss"), dateTo.ToString("yyyyMMddHHmmss"), "FULL", currentLoc, BAPIRETURN1, ET_DATA1)

                If Not ET_DATA1 Is Nothing Then

                    ' The typed QAS rows pass through this class's own copy of ToDataTable.
                    Dim dtImp1 As DataTable = ToDataTable(Of CaringSAP_QAS_Quantity_ECOMM_EStore.ZOMS_S_STOCKONHAND_ECOMM)(ET_DATA1.ToList)

                    With dtImp1
                        .Columns("ArticleCode").ColumnName = "AcStockID"
                        .Columns("UOM").ColumnName = "AcStockUOMID"
                        .Columns("MMSTA").ColumnName = "Status"
                        .Columns("QUANTITY").ColumnName = "Quantity"
                        Dim colLoc As New DataColumn("AcLocationID", GetType(String))
                        colLoc.DefaultValue = currentLoc
                        .Columns.Add(colLoc)

                        If .Columns.IndexOf("ARTICLECODE_EXT") >= 0 Then
                            .Columns.Remove("ARTICLECODE_EXT")
                        End If
                    End With

                    Dim intTotal As Integer = ET_DATA1.Length

                    ' Clearing per location keeps each save limited to the current location's
                    ' rows.
                    myCaringSAPManager.dtAcCARArticleLocationBalance.Clear()
                    myCaringSAPManager.dtAcCARArticleLocationBalance.AcceptChanges()

                    If dtImp1.Rows.Count > 0 Then

                        If Not IsDBNull(dtImp1.Rows(0)("AcStockID")) Then

                            ' Out-of-range or missing statuses become "05", exactly as in the
                            ' production task.
                            Dim drStatus() As DataRow = dtImp1.Select("Status NOT IN ('01','02','03','04','05') OR Status IS NULL")

                            For Each drStat As DataRow In drStatus
                                drStat("Status") = "05"
                            Next

                            dtImp1.AcceptChanges()

                            With myCaringSAPManager.dtAcCARArticleLocationBalance
                                .Columns("AcCompanyID").DefaultValue = AcCompanyID
                                .Columns("AcStockUOMID").DefaultValue = "EA"
                                .Columns("AcLocationID").DefaultValue = currentLoc
                                ' Merged rows take the defaults set just above, and the proxy-only
                                ' QuantitySpecified column is removed straight after.
                                .Merge(dtImp1)
                                .Columns.Remove("QuantitySpecified")
                            End With

                            lblProgress.Text = String.Format("Total records to be saved to database (AcCARArticleLocationBalance): {0} (Location: {1}) [{2}/{3} Locations]",
                                                             intTotal.ToString("n0"), currentLoc, rcnt.ToString("n0"), rtotal.ToString("n0"))
                            DoAddLog(lblProgress.Text)
                            Application.DoEvents()

                            Dim StringResult As String = String.Empty

                            ' A save failure raises, which skips every later location and the
                            ' Magento apply step.
                            If Not myCaringSAPManager.DoSaveToDatabase_AcCARArticleLocationBalance(currentLoc, StringResult) Then
                                Throw New Exception(StringResult)
                            End If

                            AddToTaskLog(dtnow_str, cnt, currentLoc, intTotal, intTotal, 0, String.Empty, String.Empty)

                        Else

                            lblProgress.Text = String.Format("Total records to be saved to database (AcCARArticleLocationBalance): {0} (Location: {1}) [{2}/{3} Locations]",
                                                             "0", currentLoc, rcnt.ToString("n0"), rtotal.ToString("n0"))
                            ' The first return message explains why the service gave no article
                            ' code for this location.
                            DoAddLog(BAPIRETURN1(0).MESSAGE)
                            DoAddLog(lblProgress.Text)
                            Application.DoEvents()

                            AddToTaskLog(dtnow_str, cnt, currentLoc, 0, 0, 0, BAPIRETURN1(0).MESSAGE, String.Empty)

                        End If

                    End If

                Else

                    AddToTaskLog(dtnow_str, cnt, currentLoc, 0, 0, 0, String.Empty, String.Empty)

                End If

            Next

            lblProgress.Text = String.Format("Applying new or changes to AcMagentoProductBalanceLocation...")
            DoAddLog(lblProgress.Text)
            Application.DoEvents()

            Dim StringResult2 As String = String.Empty

            ' Applies quantities to the Magento balance table once, after the loop over all QAS
            ' locations has finished.
            If Not myCaringSAPManager.DoSaveToDatabase_ApplyNewOrChanges_Magento_Quantity(True, StringResult2) Then
                DoAddLog(StringResult2)
                Throw New Exception(StringResult2)
            End If

            lblProgress.Text = "Process completed."
            Application.DoEvents()

        Catch ex As Exception
            ' Errors are recorded, not rethrown, together with the location being processed when
            ' the failure happened.
            lblProgress.Text = "Process completed with errors."
            SyncErrorLog.AppendLine(ex.Message)
            SyncErrorLog.AppendLine(String.Format("Location ID: {0}", currentLoc))
            Application.DoEvents()
        End Try

    End Sub

    ''' <summary>
    ''' Same reflection-based conversion as the production class, including the Decimal override for
    ''' "Quantity" and the eight-character trim of ARTICLECODE.
    ''' </summary>
    Public Shared Function ToDataTable(Of T)(ByVal items As List(Of T)) As DataTable
        Dim dtResult As DataTable = New DataTable(GetType(T).Name)
        Dim Props As Reflection.PropertyInfo() = GetType(T).GetProperties(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
        For Each prop As System.Reflection.PropertyInfo In Props

            Dim underlyingType = If(prop.PropertyType.IsGenericType AndAlso prop.PropertyType.GetGenericTypeDefinition() = GetType(Nullable(Of )),
                                    Nullable.GetUnderlyingType(prop.PropertyType),
                                    prop.PropertyType)

            If prop.Name = "Quantity" Then
                dtResult.Columns.Add(prop.Name, GetType(Decimal))
            Else
                dtResult.Columns.Add(prop.Name, underlyingType)
            End If

        Next

        For Each item As T In items
            Dim values As Object() = New Object(Props.Length - 1) {}

            For i As Integer = 0 To Props.Length - 1
                If Props(i).Name = "ARTICLECODE" Then
                    Dim strVal As String = Props(i).GetValue(item, Nothing)
                    If Not strVal Is Nothing Then
                        ' Codes of exactly eight characters are left unchanged by Right, so the
                        ' trim matters only for longer codes.
                        If strVal.Length >= 8 Then
                            strVal = Right(strVal, 8)
                        End If
                    End If
                    values(i) = strVal
                Else
                    values(i) = Props(i).GetValue(item, Nothing)
                End If
            Next

            dtResult.Rows.Add(values)
        Next

        Return dtResult
    End Function

End Class
