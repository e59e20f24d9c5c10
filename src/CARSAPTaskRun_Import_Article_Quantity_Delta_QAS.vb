' Requests changed inventory status from a web service proxy for each non-ECOMM store, one
' location per DELTA request, and saves the replies into a delta working table through a manager
' object. DoSyncData builds the window from the last sync time to now, calls the service with
' Basic credentials, converts each reply array through ToDataTable, renames and normalises
' columns, then merges and saves the rows per location. Once every location is done, a single
' apply call runs with False. An exception at any point stops the loop and the apply step, and its
' message and the current location go into SyncErrorLog.
Imports ValbeRo.WelviDex_QAS_Quantity_EStore
Imports System.Net
Imports System.Data.SqlClient

Public Class CARSAPTaskRun_Import_Article_Quantity_Delta_QAS
    Inherits CARSAPTaskBase

    ''' <summary>
    ''' Hands control to the base class; the actual sync is in the DoSyncData override.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    Dim myConnection As New SqlConnection
    Public Sub New()
        ' Gives the base class the delta QAS quantity task ID that identifies this task.
        AcCARSAPTaskMID = CARSAPTaskBase.CARSAPTaskEnum.CARING_IMPORT_ARTICLE_QUANTITY_DELTA_QAS
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' Fixed once per run, so all task-log rows from this run share it; LogCounter numbers them
        ' per location in order.
        Dim LogTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim LogCounter As Integer = 0
        ' Kept outside the Try so the Catch can report the location in progress, or an empty value
        ' if the failure comes earlier.
        Dim CurrentLocation As String = String.Empty


        Dim thisCARSAPMgr As CaringSAPManager

        Try

            thisCARSAPMgr = New CaringSAPManager(myDBConnection.DBConnectionString)
            Dim proxy As New ValbeRo.WelviDex_QAS_Quantity_EStore.SI_Inventory_Status_Sync_OutService
            Dim req As New ValbeRo.WelviDex_QAS_Quantity_EStore.DT_Inventory_Status
            ' Created once and refilled for each location, so every assignment in the loop
            ' replaces the previous location's value.
            Dim transaction As New ValbeRo.WelviDex_QAS_Quantity_EStore.DT_Inventory_StatusTransaction

            '===============================================================
            ' SETUP ARTICLE_CODE
            '===============================================================
            Dim SyncDeltaTimeFrom As Date = GetLastSyncDateByType()
            Dim SyncDeltaTimeTo As Date = Now
            ' A last-sync date before 2000 is treated as missing and becomes midnight today, so a
            ' first run covers only today 00:00 until now.
            If SyncDeltaTimeFrom < #1/1/2000# Then
                SyncDeltaTimeFrom = Today
            End If

            ' Unlike the full import, only the locations this list returns are queried.
            Dim dtLocationList As DataTable = GetLocationNonECOMMStoreList()

            '===============================================================
            ' SETUP Progress Var
            '===============================================================
            Dim ProcessedLoc As Integer = 0
            Dim TotalLoc As Integer = dtLocationList.Rows.Count
            ' One step per location, taken before its request, so the bar is full once the last
            ' location starts.
            pbarMaster.Properties.Maximum = TotalLoc
            pbarMaster.Position = 0


            For Each drLoc As DataRow In dtLocationList.Rows
                ProcessedLoc += 1

                '===============================================================
                ' LOG
                '===============================================================
                LogCounter += 1
                CurrentLocation = drLoc("AcLocationID").ToString()

                lblProgress.Text = String.Format("Getting data for location: {0} [{1}/{2} Locations]", CurrentLocation, ProcessedLoc.ToString("n0"), TotalLoc.ToString("n0"))
                DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1
                ' Keeps the form responsive and repainted during this UI-thread loop.
                Application.DoEvents()

                '===============================================================
                ' Get Data
                '===============================================================
                Dim locationList(1) As String
                ' One store per request, held in the first slot of the list.
                locationList(0) = CurrentLocation
                ' DELTA asks for changes inside the window, whose bounds are sent as 14-digit
                ' year-to-second strings.
                transaction.Operation = "DELTA"
                transaction.DeltaTimeFrom = SyncDeltaTimeFrom.ToString("yyyyMMddHHmmss")
                transaction.DeltaTimeTo = SyncDeltaTimeTo.ToString("yyyyMMddHHmmss")
                transaction.StoreList = locationList
                req.Transaction = transaction
                ' The credentials are rebuilt per location and registered only for ServiceUrl with
                ' the Basic scheme, using the decrypted password.
                Dim credCache = New CredentialCache()


                Dim networkCredential As New NetworkCredential(ServiceUsername, ServicePassword_Decrypted)
                credCache.Add(New Uri(ServiceUrl), "Basic", networkCredential)
                proxy.Credentials = credCache

                ' Blocks until the service replies; any exception goes to the Catch and skips the
                ' remaining locations and the apply step.
                Dim response() As ValbeRo.WelviDex_QAS_Quantity_EStore.DT_Inventory_Status_ResponseResponse = proxy.SI_Inventory_Status_Sync_Out(req)

                ' A Nothing or empty response is logged as zero records, and the loop moves on to
                ' the next location.
                If Not response Is Nothing AndAlso response.Length > 0 Then

                    ' Convert the entire object to Datatable
                    Dim dt As DataTable = ToDataTable(Of ValbeRo.WelviDex_QAS_Quantity_EStore.DT_Inventory_Status_ResponseResponse)(response.ToList)
                    With dt
                        ' The renamed columns match the delta working table by name so that Merge
                        ' aligns them; Quantity arrives already typed as Decimal by ToDataTable.
                        .Columns("ArticleCode").ColumnName = "AcStockID"
                        .Columns("Store").ColumnName = "AcLocationID"
                        .Columns("AvaiStockQty").ColumnName = "Quantity"

                    End With


                    '==============================================================
                    ' SAVE TO DATABASE 
                    '==============================================================
                    Dim TotalRecords As Integer = response.Length
                    With thisCARSAPMgr

                        '==============================================================
                        ' Empty working table
                        '==============================================================
                        .dtAcCARArticleLocationBalanceDelta.Clear()
                        .dtAcCARArticleLocationBalanceDelta.AcceptChanges()

                        ' ToDataTable stores a Nothing article code as DBNull, so a null first row
                        ' is read as a message-only reply whose Message is logged.
                        If Not IsDBNull(dt.Rows(0).Item("AcStockID")) Then
                            '==============================================================
                            '  SET ALL STATUS FOR OTHER THAN 01,02,03,04,05 TO 05
                            '==============================================================
                            Dim drArr() As DataRow = dt.Select("Status NOT IN ('01','02','03','04','05') OR Status IS NULL")
                            For Each dr As DataRow In drArr
                                dr.Item("Status") = "05"
                            Next
                            dt.AcceptChanges()

                            '==============================================================
                            ' MERGE INTO WORKING TABLE
                            '==============================================================
                            With .dtAcCARArticleLocationBalanceDelta
                                ' These defaults are set ahead of Merge so they already apply when
                                ' the reply rows are added.
                                .Columns("AcCompanyID").DefaultValue = AcCompanyID
                                .Columns("AcStockUOMID").DefaultValue = "EA"
                                ' Columns present only in the reply are added by Merge by default,
                                ' and the five removals strip them afterwards; a missing column
                                ' makes Remove throw and ends the run through the Catch.
                                .Merge(dt)
                                .Columns.Remove("Message")
                                .Columns.Remove("ArticleInt")
                                .Columns.Remove("OpenSOQty")
                                .Columns.Remove("UnresUseQty")
                                .Columns.Remove("UnprocSalesQty")
                            End With

                            lblProgress.Text = $"Total records to be saved to database (AcCARArticleLocationBalanceDelta): {TotalRecords.ToString("n0")} (Location: {CurrentLocation}) [{ProcessedLoc.ToString("n0")}/{TotalLoc.ToString("n0")} Locations]"
                            DoAddLog(lblProgress.Text)
                            Application.DoEvents()

                            ' save to database
                            Dim ErrMsg As String = String.Empty
                            ' A False result from the manager's save carries its reason in ErrMsg,
                            ' and rethrowing it stops the loop and records the error.
                            If Not .DoSaveToDatabase_AcCARArticleLocationBalanceDelta(CurrentLocation, ErrMsg) Then
                                Throw New Exception(ErrMsg)
                            End If
                            ' Counts read and saved as the reply length, with zero failures.
                            AddToTaskLog(LogTime, LogCounter, CurrentLocation, TotalRecords, TotalRecords, 0, String.Empty, String.Empty)
                        Else
                            lblProgress.Text = $"Total records to be saved to database (AcCARArticleLocationBalanceDelta): {"0"} (Location: {CurrentLocation}) [{ProcessedLoc.ToString("n0")}/{TotalLoc.ToString("n0")} Locations]"
                            ' The first element of a message-only reply holds its explanation,
                            ' which is logged and stored in place of a record count.
                            DoAddLog(response(0).Message)
                            DoAddLog(lblProgress.Text)
                            Application.DoEvents()

                            AddToTaskLog(LogTime, LogCounter, CurrentLocation, 0, 0, 0, response(0).Message, String.Empty)
                        End If

                    End With
                Else
                    ' Still writes a zero-count task-log row, so every location is accounted for.
                    AddToTaskLog(LogTime, LogCounter, CurrentLocation, 0, 0, 0, String.Empty, String.Empty)
                End If

            Next

            '================================================================================
            ' Trigger merging
            '================================================================================
            lblProgress.Text = $"Applying new or changes to AcMagentoProductBalanceLocation..."
            DoAddLog(lblProgress.Text)
            Application.DoEvents()

            Dim retString As String = String.Empty
            ' Runs once for all saved locations; this delta task passes False where the full
            ' import passes True.
            If Not thisCARSAPMgr.DoSaveToDatabase_ApplyNewOrChanges_Magento_Quantity(False, retString) Then
                DoAddLog(retString)
                Throw New Exception(retString)
            End If

            lblProgress.Text = "Process completed."
            Application.DoEvents()


        Catch ex As Exception
            lblProgress.Text = "Process completed with errors."
            ' If the apply step fails, the location reported is the last one the loop processed.
            SyncErrorLog.AppendLine(ex.Message)
            SyncErrorLog.AppendLine(String.Format("Location ID: {0}", CurrentLocation))
            Application.DoEvents()
        End Try

    End Sub

    ''' <summary>
    ''' Turns each item into a row whose values come from T's public instance properties in the same
    ''' order as the columns. Nullable(Of X) properties are unwrapped to X for the column type, and
    ''' AvaiStockQty is always typed Decimal, so its values are converted when each row is added.
    ''' </summary>
    Public Shared Function ToDataTable(Of T)(items As List(Of T)) As DataTable
        'Create the data table instance
        Dim dataTable As DataTable = New DataTable(GetType(T).Name)

        'Get all the properties
        Dim infoArray As Reflection.PropertyInfo() = GetType(T).GetProperties(System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public)
        Dim info As Reflection.PropertyInfo
        For Each info In infoArray
            'Add the property as column to the array 
            Dim Ptype As Type
            Ptype = If(info.PropertyType.IsGenericType AndAlso info.PropertyType.GetGenericTypeDefinition() = GetType(Nullable(Of )), Nullable.GetUnderlyingType(info.PropertyType), info.PropertyType)
            If info.Name = "AvaiStockQty" Then
                dataTable.Columns.Add(info.Name, GetType(System.Decimal))
            Else
                dataTable.Columns.Add(info.Name, Ptype)
            End If
        Next
        For Each item As T In items
            ' Sized to the property count; a Nothing value becomes DBNull in the row, which is the
            ' null that DoSyncData tests for.
            Dim Array((infoArray.Length) - 1) As Object

            For i As Integer = 0 To infoArray.Length - 1
                If infoArray(i).Name = "ArticleCode" Then
                    Dim ArticleCode As String = infoArray(i).GetValue(item)
                    ' Article codes of length eight or more are cut to their last eight
                    ' characters, so ABCD12345678 becomes 12345678, while shorter codes and
                    ' Nothing are kept as they are.
                    If Not ArticleCode Is Nothing AndAlso ArticleCode.Length >= 8 Then
                        ArticleCode = Microsoft.VisualBasic.Right(ArticleCode, 8)
                    End If
                    Array(i) = ArticleCode
                Else
                    Array(i) = infoArray(i).GetValue(item)
                End If
            Next
            dataTable.Rows.Add(Array)
        Next
        Return dataTable
    End Function
End Class
