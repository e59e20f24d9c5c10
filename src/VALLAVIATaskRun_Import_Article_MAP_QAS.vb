' Imports article MAP values from the QAS web service into AcCARArticleMAP, one location at a
' time, using CaringSAPManager. For each location from GetLocationList, DoSyncData requests a FULL
' list for that single store. It converts the reply with ToDataTable, renames the columns to the
' table's names, merges them into dtAcCARArticleMAP, saves them, and adds a task log entry. Once
' every location has been handled, a single call applies the changes to AcStockLocation. Any error
' stops the whole run and is recorded in SyncErrorLog.
Imports SmartAccLibrary.ComboManager
Imports SmartAccLibrary.ParamManager
Imports System.Data.SqlClient
Imports System.Reflection
Public Class CARSAPTaskRun_Import_Article_MAP_QAS
    Inherits CARSAPTaskBase

    Private myConnection As New SqlConnection
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As CARSAPTaskBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Sub New()
        ' Sets this instance to the QAS article MAP member of CARSAPTaskEnum.
        AcCARSAPTaskMID = CARSAPTaskEnum.CARING_IMPORT_ARTICLE_MAP_QAS
    End Sub
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()
        ' Fixed at the start so all of this run's task log entries share one timestamp with
        ' millisecond precision.
        Dim strSyncDateTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        ' Counts locations starting at 1 and is passed to AddToTaskLog; the fifth location is
        ' logged with 5.
        Dim TaskLogCount As Integer = 0
        ' Kept outside the Try so the Catch block can name the location that failed.
        Dim strLocationID As String = String.Empty
        Try
            ' Shared by every iteration, and also by the AcStockLocation step after the loop.
            Dim myVALLAVIAManager As New CaringSAPManager(myDBConnection.DBConnectionString)

            Dim s As New WelviDex_QAS_Article_MAP.SI_MAP_Changes_Sync_OutService
            Dim t As New WelviDex_QAS_Article_MAP.DT_MAP_Changes
            Dim t1 As New WelviDex_QAS_Article_MAP.DT_MAP_ChangesTransaction
            Dim MinDate As DateTime = New Date(2021, 4, 24)
            Dim MaxDate As DateTime = New Date(2021, 4, 26, 23, 59, 0)

            Dim dtLoc As DataTable = GetLocationList()
            Dim ctrLoc As Integer = 0
            Dim maxLoc As Integer = dtLoc.Rows.Count
            ' One step per location: with 3 locations, Position reaches 3 on the last one.
            pbarMaster.Properties.Maximum = maxLoc
            pbarMaster.Position = 0

            For Each dr1 As DataRow In dtLoc.Rows
                ctrLoc += 1
                TaskLogCount += 1
                strLocationID = dr1("AcLocationID").ToString
                lblProgress.Text = $"Getting data for location: {strLocationID} [{ctrLoc.ToString("n0")}/{maxLoc.ToString("n0")} Locations]"
                DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1
                Application.DoEvents()

                Dim arrLoc(1) As String
                arrLoc(0) = strLocationID
                ' Reuses t and t1 on each iteration and limits the FULL request to the current
                ' store.
                t1.Operation = "FULL"
                t1.StoreList = arrLoc
                t.Transaction = t1

                Dim credCache As New System.Net.CredentialCache
                Dim netCred As New System.Net.NetworkCredential(ServiceUsername, ServicePassword_Decrypted)
                Dim strURLTarget As String = ServiceUrl
                ' Basic authentication is bound to the service URL and handed to the proxy before
                ' each request.
                credCache.Add(New Uri(strURLTarget), "Basic", netCred)

                s.Credentials = credCache
                Dim ressvr As WelviDex_QAS_Article_MAP.DT_MAP_Changes_ResponseResponse() = s.SI_MAP_Changes_Sync_Out(t)

                'Storing result to the datatable
                If Not ressvr Is Nothing AndAlso ressvr.Length > 0 Then
                    ' The columns are renamed after conversion because Merge matches columns by
                    ' name.
                    Dim objDT As DataTable = ToDataTable(Of WelviDex_QAS_Article_MAP.DT_MAP_Changes_ResponseResponse)(ressvr.ToList)

                    With objDT
                        .Columns("Article").ColumnName = "AcStockID"
                        .Columns("UOM").ColumnName = "AcStockUOMID"
                        .Columns("Store").ColumnName = "AcLocationID"
                        .Columns("MAP").DataType = GetType(Decimal)
                    End With

                    Dim TotalRowCount As Integer = ressvr.Length
                    ' Cleared and accepted so that each save handles only the current location's
                    ' rows.
                    myVALLAVIAManager.dtAcCARArticleMAP.Clear()
                    myVALLAVIAManager.dtAcCARArticleMAP.AcceptChanges()
                    'If no record. Message field will be returned by the api
                    If Not IsDBNull(objDT.Rows(0).Item("AcStockID")) Then
                        ' The rows keep their Unchanged state when they are merged.
                        objDT.AcceptChanges()

                        With myVALLAVIAManager.dtAcCARArticleMAP
                            ' Used only when a merged row supplies no value for that column.
                            .Columns("AcCompanyID").DefaultValue = AcCompanyID
                            .Columns("AcStockUOMID").DefaultValue = "EA"
                            ' Merge brings in the Message and ArticleInt columns from the source,
                            ' so the next two lines drop them; either Remove fails if that column
                            ' is not there.
                            .Merge(objDT)
                            .Columns.Remove("Message")
                            .Columns.Remove("ArticleInt")
                        End With
                        lblProgress.Text = $"Total records to be saved to database (AcCARArticleMAP): {TotalRowCount.ToString("n0")} (Location: {strLocationID}) [{ctrLoc.ToString("n0")}/{maxLoc.ToString("n0")} Locations]"
                        DoAddLog(lblProgress.Text)
                        Application.DoEvents()

                        Dim strErrorMessage As String = String.Empty
                        ' A failed save is raised as an exception, which ends the loop and also
                        ' skips the final AcStockLocation call.
                        If Not myVALLAVIAManager.DoSaveToDatabase_AcCARArticleMAP(strLocationID, strErrorMessage) Then
                            Throw New Exception(strErrorMessage)
                        End If

                        AddToTaskLog(strSyncDateTime, TaskLogCount, strLocationID, TotalRowCount, TotalRowCount, 0, String.Empty, String.Empty)
                    Else
                        lblProgress.Text = $"Total records to be saved to database (AcCARArticleMAP): {"0"} (Location: {strLocationID}) [{ctrLoc.ToString("n0")}/{maxLoc.ToString("n0")} Locations]"
                        ' Logs the service message that came back in place of data and records it
                        ' in the task log.
                        DoAddLog(ressvr(0).Message)
                        DoAddLog(lblProgress.Text)
                        Application.DoEvents()

                        AddToTaskLog(strSyncDateTime, TaskLogCount, strLocationID, 0, 0, 0, ressvr(0).Message, String.Empty)
                    End If
                Else
                    ' An empty or null reply is logged as zero records with no message.
                    AddToTaskLog(strSyncDateTime, TaskLogCount, strLocationID, 0, 0, 0, String.Empty, String.Empty)
                End If
            Next

            ' Runs a single time, after all locations are saved.
            lblProgress.Text = $"Applying new or changes to AcStockLocation.StockPosCost..."
            DoAddLog(lblProgress.Text)
            Application.DoEvents()
            Dim strError As String = String.Empty
            If Not myVALLAVIAManager.DoSaveToDatabase_ApplyNewOrChanges_AcStockLocation(True, strError) Then
                DoAddLog(strError)
                Throw New Exception(strError)
            End If

            lblProgress.Text = "Process completed."
            Application.DoEvents()
        Catch ex As Exception
            ' Catches failures from both the loop and the final step; the message and the last
            ' location go to SyncErrorLog, and nothing is rethrown.
            lblProgress.Text = "Process completed with errors."
            SyncErrorLog.AppendLine(ex.Message)
            SyncErrorLog.AppendLine($"Location ID: {strLocationID}")
            Application.DoEvents()
        End Try
    End Sub

    ''' <summary>
    ''' Uses reflection to make one column per public instance property of T and one row per item,
    ''' with the values in the same property order so each one matches its column. An empty list
    ''' gives a table with columns only.
    ''' </summary>
    Public Shared Function ToDataTable(Of T)(items As List(Of T)) As DataTable
        Dim dataTable As New DataTable(GetType(T).Name)

        Dim Props = GetType(T).GetProperties(BindingFlags.Instance Or BindingFlags.Public)
        For Each prop As PropertyInfo In Props
            ' Nullable property types are unwrapped because DataTable columns cannot be Nullable.
            Dim Type = If((prop.PropertyType.IsGenericType AndAlso prop.PropertyType.GetGenericTypeDefinition() Is GetType(Nullable(Of ))), Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType)
            ' MAP becomes a Decimal column whatever the property's type, and Rows.Add converts its
            ' value.
            If prop.Name = "MAP" Then
                dataTable.Columns.Add(prop.Name, GetType(Decimal))
            Else
                dataTable.Columns.Add(prop.Name, Type)
            End If
        Next

        For Each item As T In items
            Dim values = New Object(Props.Length - 1) {}

            For i As Integer = 0 To Props.Length - 1
                If Props(i).Name = "Article" Then
                    ' Trims Article, and a missing value stays Nothing and is stored as DBNull.
                    values(i) = CType(Props(i).GetValue(item, Nothing), String)?.Trim
                Else
                    values(i) = Props(i).GetValue(item, Nothing)
                End If
            Next

            dataTable.Rows.Add(values)
        Next

        Return dataTable
    End Function

End Class
