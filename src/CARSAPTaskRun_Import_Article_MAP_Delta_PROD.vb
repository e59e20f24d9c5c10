' Fetches change records for each location from the PROD web service proxy, over a window from the
' last sync until now. Each response array is converted to a DataTable by reflection, renamed to
' the delta table's column names, and saved per location through CaringSAPManager. After the loop,
' one call runs the AcStockLocation apply step. An exception anywhere stops the loop, skips that
' step, and records the message and current location in SyncErrorLog. A label, a progress bar and
' the log show progress, and DoEvents keeps the form painting during blocking calls.
Imports ValbeRo.WelviDex_PROD_Article_MAP
Public Class CARSAPTaskRun_Import_Article_MAP_Delta_PROD
    Inherits CARSAPTaskBase

    Dim myConnection As New SqlClient.SqlConnection

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        MyBase.New()
        ' Marks this instance as the PROD map-delta task, the only difference from the DEV class
        ' apart from the proxy namespace.
        Me.AcCARSAPTaskMID = CARSAPTaskEnum.PELDERIX_IMPORT_ARTICLE_MAP_DELTA_PROD

    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' One stamp, to the millisecond, shared by every task-log entry of this run.
        Dim dtStartProcess As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        ' i mirrors iCtr and is what AddToTaskLog receives; loc is declared before the Try so the
        ' Catch can report it.
        Dim i As Integer = 0
        Dim loc As String = String.Empty


        Try
            Dim oCARSAPMgr As New CaringSAPManager(myDBConnection.DBConnectionString)


            Dim oWS As PelderixSAP_PROD_Article_MAP.SI_MAP_Changes_Sync_OutService = New PelderixSAP_PROD_Article_MAP.SI_MAP_Changes_Sync_OutService()
            Dim oReq As PelderixSAP_PROD_Article_MAP.DT_MAP_Changes = New PelderixSAP_PROD_Article_MAP.DT_MAP_Changes
            ' These objects are reused for all locations; every pass resets each transaction
            ' field.
            Dim oReqTrans As PelderixSAP_PROD_Article_MAP.DT_MAP_ChangesTransaction = New PelderixSAP_PROD_Article_MAP.DT_MAP_ChangesTransaction

            Dim dtFrom As Date = GetLastSyncDateByType()
            ' Fixed before the loop, so all locations share the same window end.
            Dim dtTo As Date = Now
            ' A stored date earlier than the year 2000, such as the Date minimum, is replaced by
            ' midnight today, so the window then spans only today.
            If dtFrom < New Date(2000, 1, 1) Then
                dtFrom = Today
            End If

            Dim dtLocation As DataTable = GetLocationList()
            Dim iCtr As Integer = 0
            Dim iTotal As Integer = dtLocation.Rows.Count

            pbarMaster.Properties.Maximum = iTotal
            pbarMaster.Position = 0

            For Each rowLoc As DataRow In dtLocation.Rows
                iCtr += 1
                i += 1
                loc = rowLoc("AcLocationID").ToString

                lblProgress.Text = $"Getting data for location: {loc} [{iCtr.ToString("n0")}/{iTotal.ToString("n0")} Locations]"
                DoAddLog(lblProgress.Text)

                pbarMaster.Position += 1
                Application.DoEvents()

                ' Two slots are declared and only the first is filled.
                Dim strStoreList(1) As String
                strStoreList(0) = loc

                oReqTrans.Operation = "DELTA"
                ' Window ends go out as 14-digit year-to-second strings.
                oReqTrans.DeltaTimeFrom = dtFrom.ToString("yyyyMMddHHmmss")
                oReqTrans.DeltaTimeTo = dtTo.ToString("yyyyMMddHHmmss")
                oReqTrans.StoreList = strStoreList
                oReq.Transaction = oReqTrans

                '--- Update credentials --'
                Dim wsCredCache As New System.Net.CredentialCache
                Dim toEncode As String
                Dim wsCred As System.Net.NetworkCredential

                wsCred = New System.Net.NetworkCredential(ServiceUsername, ServicePassword_Decrypted)
                toEncode = ServiceUrl
                ' Basic credentials are registered only for ServiceUrl and rebuilt on each pass.
                wsCredCache.Add(New Uri(toEncode), "Basic", wsCred)
                oWS.Credentials = wsCredCache

                Dim oRes As PelderixSAP_PROD_Article_MAP.DT_MAP_Changes_ResponseResponse() = oWS.SI_MAP_Changes_Sync_Out(oReq)

                ' A Nothing or empty reply is logged with zero counts and nothing is saved.
                If Not oRes Is Nothing AndAlso oRes.Length > 0 Then
                    Dim dtReceived As DataTable = ToDataTable(oRes.ToList)
                    With dtReceived
                        ' Merge matches by column name, so the received names are renamed to the
                        ' delta table's names.
                        .Columns("Article").ColumnName = "AcStockID"
                        .Columns("UOM").ColumnName = "AcStockUOMID"
                        .Columns("Store").ColumnName = "AcLocationID"

                        .Columns("MAP").DataType = GetType(Decimal)
                    End With

                    Dim iReceived As Integer = oRes.Length

                    ' The table is shared across passes, so it is emptied and each save holds only
                    ' this location.
                    oCARSAPMgr.dtAcCARArticleMAPDelta.Clear()
                    oCARSAPMgr.dtAcCARArticleMAPDelta.AcceptChanges()
                    ' Only the first row decides the branch: a DBNull AcStockID, from a null
                    ' Article, means a message-only reply.
                    If Not IsDBNull(dtReceived.Rows(0)("AcStockID")) Then
                        dtReceived.AcceptChanges()
                        With oCARSAPMgr.dtAcCARArticleMAPDelta
                            .Columns("AcCompanyID").DefaultValue = AcCompanyID
                            .Columns("AcStockUOMID").DefaultValue = "EA"
                            .Merge(dtReceived)
                            ' Merge adds missing source columns and Remove throws if a column is
                            ' absent, so both columns must have come in through the merge.
                            .Columns.Remove("Message")
                            .Columns.Remove("ArticleInt")
                        End With
                        lblProgress.Text = $"Total records to be saved to database (AcCARArticleMAPDelta): {iReceived.ToString("n0")} (Location: {loc}) [{iCtr.ToString("n0")}/{iTotal.ToString("n0")} Locations]"
                        DoAddLog(lblProgress.Text)
                        Application.DoEvents()

                        Dim strErr2 As String = String.Empty
                        ' Throwing here ends the loop and also skips the AcStockLocation step.
                        If Not oCARSAPMgr.DoSaveToDatabase_AcCARArticleMAPDelta(loc, strErr2) Then
                            Throw New Exception(strErr2)
                        End If

                        '-- log success
                        AddToTaskLog(dtStartProcess, i, loc, iReceived, iReceived, 0, String.Empty, String.Empty)
                    Else
                        lblProgress.Text = $"Total records to be saved to database (AcCARArticleMAPDelta): {"0"} (Location: {loc}) [{iCtr.ToString("n0")}/{iTotal.ToString("n0")} Locations]"
                        DoAddLog(oRes(0).Message)
                        DoAddLog(lblProgress.Text)
                        Application.DoEvents()

                        '-- log with no data
                        AddToTaskLog(dtStartProcess, i, loc, 0, 0, 0, oRes(0).Message, String.Empty)
                    End If
                Else
                    '-- log with no data
                    AddToTaskLog(dtStartProcess, i, loc, 0, 0, 0, String.Empty, String.Empty)
                End If
            Next

            lblProgress.Text = $"Applying new or changes to AcStockLocation.StockPosCost..."
            DoAddLog(lblProgress.Text)
            Application.DoEvents()

            Dim strErr As String = String.Empty
            ' Runs only after all locations finished without an exception; a failure is logged and
            ' rethrown.
            If Not oCARSAPMgr.DoSaveToDatabase_ApplyNewOrChanges_AcStockLocation(False, strErr) Then
                DoAddLog(strErr)
                Throw New Exception(strErr)
            End If

            lblProgress.Text = "Process completed."
            Application.DoEvents()

        Catch ex As Exception
            lblProgress.Text = "Process completed with errors."
            ' loc names the location in progress, or the last one if the failure came after the
            ' loop.
            Me.SyncErrorLog.AppendLine(ex.Message)
            Me.SyncErrorLog.AppendLine($"Location ID: {loc}")
            Application.DoEvents()
        End Try


    End Sub

    ''' <summary>
    ''' Creates one column per public instance property of T, then one row per item, filling values
    ''' by the same index as the columns.
    ''' </summary>
    Public Shared Function ToDataTable(Of T)(items As List(Of T)) As DataTable
        Dim resultTable As New DataTable(GetType(T).Name)
        Dim Props() As System.Reflection.PropertyInfo = GetType(T).GetProperties(System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.Instance)

        For Each prop As System.Reflection.PropertyInfo In Props
            ' Nullable property types are unwrapped because DataColumn rejects Nullable(Of X).
            Dim propType As Type = If(prop.PropertyType.IsGenericType AndAlso prop.PropertyType.GetGenericTypeDefinition() = GetType(Nullable(Of )), Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType)
            ' MAP is forced to Decimal; Rows.Add converts other value types and throws when a
            ' value does not convert.
            If prop.Name = "MAP" Then
                resultTable.Columns.Add(prop.Name, GetType(Decimal))
            Else
                resultTable.Columns.Add(prop.Name, propType)
            End If
        Next

        For Each item In items
            Dim values(Props.Length - 1) As Object
            For i As Integer = 0 To Props.Length - 1


                If Props(i).Name = "Article" Then
                    '-- Deal with removing unnecessary space at the left of Article string
                    Dim tmpArt As String = CStr(Props(i).GetValue(item, Nothing))
                    ' Trim removes whitespace from both ends; Nothing is kept and stored as
                    ' DBNull.
                    If Not tmpArt Is Nothing Then
                        values(i) = tmpArt.Trim
                    Else
                        values(i) = tmpArt
                    End If
                Else
                    values(i) = Props(i).GetValue(item, Nothing)
                End If
            Next
            ' Values are added positionally in column order.
            resultTable.Rows.Add(values)
        Next
        Return resultTable
    End Function

End Class
