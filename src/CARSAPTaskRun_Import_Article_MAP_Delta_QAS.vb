' Runs a delta import of article MAP values. It first fixes a time window from the last sync date
' up to now. For each location it sends a DELTA request for that window, converts and renames the
' returned rows, and saves them through the manager's dtAcCARArticleMAPDelta table. Once every
' location is done, one manager call applies the changes to AcStockLocation, passing False where
' the full import passes True. Each location gets a task-log entry under one run key, and the
' first exception ends the run and is written to SyncErrorLog along with the current location.
Imports ValbeRo.WelviDex_QAS_Article_MAP
Imports SmartadminLibrary.SAPIntegration.Caring
Imports System.Data.SqlClient

Public Class CARSAPTaskRun_Import_Article_MAP_Delta_QAS
    Inherits CARSAPTaskBase

    Private myConnection As New SqlConnection

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        MyBase.New()

        ' Tags this task with its CARSAPTaskEnum value so it is distinct from the full import.
        AcCARSAPTaskMID = CARSAPTaskBase.CARSAPTaskEnum.CARING_IMPORT_ARTICLE_MAP_DELTA_QAS
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' One key for every task-log entry of this run; myStep counts locations within it.
        Dim myLogKey As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim myStep As Integer = 0
        ' Kept outside the Try so the Catch can name the location that failed, or leave it empty
        ' if the failure comes before the loop.
        Dim myLocationID As String = String.Empty

        Try

            Dim myManager As New CaringSAPManager(myDBConnection.DBConnectionString)
            Dim mySIService As New SI_MAP_Changes_Sync_OutService
            Dim myRequestPayload As New DT_MAP_Changes
            Dim myTransactionRequest As New DT_MAP_ChangesTransaction
            Dim myRequestResponseList() As DT_MAP_Changes_ResponseResponse

            ' The window is fixed once before the loop, so every location asks for the same range
            ' even if the loop runs for minutes.
            Dim mySyncDateFrom As Date = GetLastSyncDateByType()
            Dim mySyncDateTo As Date = Now
            ' A value before the threshold, such as Date's default when no sync is on record,
            ' falls back to midnight today, giving a window from midnight until the run started.
            If mySyncDateFrom < New Date(2000, 1, 1) Then
                mySyncDateFrom = Today
            End If
            Dim myLocationList As DataTable = GetLocationList()
            Dim myCtr As Integer = 0
            Dim myTotalRecords As Integer = myLocationList.Rows.Count
            ' One bar step per location, advanced as each location starts.
            pbarMaster.Properties.Maximum = myTotalRecords
            pbarMaster.Position = 0

            For Each myRow As DataRow In myLocationList.Rows
                myCtr += 1
                myStep += 1
                myLocationID = myRow("AcLocationID").ToString

                lblProgress.Text = String.Format("Getting data for location: {0} [{1}/{2} Locations]", myLocationID, myCtr.ToString("n0"), myTotalRecords.ToString("n0"))
                Me.DoAddLog(lblProgress.Text)
                With pbarMaster : .Position += 1 : Application.DoEvents() : End With

                ' Only the current location goes in the store list, and the shared request object
                ' is overwritten each pass.
                Dim StoreList(1) As String
                StoreList(0) = myLocationID
                myTransactionRequest.Operation = "DELTA" 'Operation enum: FULL,DELTA
                ' Both bounds are sent as 14-digit, 24-hour strings, so a time of 3:05:09 PM ends
                ' in 150509.
                myTransactionRequest.DeltaTimeFrom = mySyncDateFrom.ToString("yyyyMMddHHmmss")
                myTransactionRequest.DeltaTimeTo = mySyncDateTo.ToString("yyyyMMddHHmmss")
                myTransactionRequest.StoreList = StoreList

                myRequestPayload.Transaction = myTransactionRequest

                ' Basic credentials are registered for ServiceUrl only and rebuilt on every pass.
                Dim mySvcCredentials As New Net.CredentialCache()
                Dim mySvcNetCredentials As New Net.NetworkCredential(ServiceUsername, ServicePassword_Decrypted)
                mySvcCredentials.Add(New Uri(ServiceUrl), "Basic", mySvcNetCredentials)
                mySIService.Credentials = mySvcCredentials
                myRequestResponseList = mySIService.SI_MAP_Changes_Sync_Out(myRequestPayload)

                ' With no reply rows, the location is logged with zero counts and nothing is
                ' saved.
                If myRequestResponseList IsNot Nothing AndAlso myRequestResponseList.Length > 0 Then
                    Dim myDataTable As DataTable = ToDataTable(Of WelviDex_QAS_Article_MAP.DT_MAP_Changes_ResponseResponse)(myRequestResponseList.ToList)
                    With myDataTable
                        ' These renames must match dtAcCARArticleMAPDelta's column names, or Merge
                        ' would add the values as extra columns instead of filling the table's
                        ' own.
                        .Columns("Article").ColumnName = "AcStockID"
                        .Columns("UOM").ColumnName = "AcStockUOMID"
                        .Columns("Store").ColumnName = "AcLocationID"
                        .Columns("MAP").DataType = GetType(Decimal)
                    End With

                    Dim myTotalRows As Integer = myRequestResponseList.Length
                    ' Clearing the delta table keeps each save limited to the current location's
                    ' rows.
                    myManager.dtAcCARArticleMAPDelta.Clear()
                    myManager.dtAcCARArticleMAPDelta.AcceptChanges()

                    ' A DBNull AcStockID in the first row means a message-only reply, so the first
                    ' element's Message is logged and zero rows are recorded.
                    If IsDBNull(myDataTable.Rows(0).Item("AcStockID")) = False Then
                        ' Rows are set to Unchanged before Merge, which keeps that state in the
                        ' target table.
                        myDataTable.AcceptChanges()
                        With myManager.dtAcCARArticleMAPDelta
                            ' The defaults supply AcCompanyID and a unit of EA to merged rows that
                            ' have no value for them.
                            .Columns("AcCompanyID").DefaultValue = AcCompanyID
                            .Columns("AcStockUOMID").DefaultValue = "EA"
                            .Merge(myDataTable)
                            ' Message and ArticleInt must be present after the merge, because
                            ' removing a column the table does not have would throw.
                            .Columns.Remove("Message")
                            .Columns.Remove("ArticleInt")

                            lblProgress.Text = String.Format("Total records to be saved to database (AcCARArticleMAPDelta): {0} (Location: {1}) [{2}/{3} Locations]", myTotalRows.ToString("n0"), myLocationID, myCtr.ToString("n0"), myTotalRecords.ToString("n0"))
                            Me.DoAddLog(lblProgress.Text)
                            Application.DoEvents()
                            Dim myResponseErr As String = String.Empty
                            ' A failed save throws with the manager's text, ending the loop and
                            ' skipping the final apply step.
                            If myManager.DoSaveToDatabase_AcCARArticleMAPDelta(myLocationID, myResponseErr) = False Then
                                Throw New Exception(myResponseErr)
                            End If
                            AddToTaskLog(myLogKey, myStep, myLocationID, myTotalRows, myTotalRows, 0, String.Empty, String.Empty)
                        End With
                    Else
                        lblProgress.Text = String.Format("Total records to be saved to database (AcCARArticleMAPDelta): {0} (Location: {1}) [{2}/{3} Locations]", "0", myLocationID, myCtr.ToString("n0"), myTotalRecords.ToString("n0"))
                        Me.DoAddLog(myRequestResponseList(0).Message)
                        Me.DoAddLog(lblProgress.Text)
                        Application.DoEvents()
                        AddToTaskLog(myLogKey, myStep, myLocationID, 0, 0, 0, myRequestResponseList(0).Message, String.Empty)
                    End If
                Else
                    AddToTaskLog(myLogKey, myStep, myLocationID, 0, 0, 0, String.Empty, String.Empty)
                End If

            Next

            lblProgress.Text = String.Format("Applying new or changes to AcStockLocation.StockPosCost...")
            Me.DoAddLog(lblProgress.Text)
            Application.DoEvents()

            Dim myResponseErr2 As String = String.Empty
            ' Runs once after the loop with False, the one argument that differs from the full
            ' import.
            If myManager.DoSaveToDatabase_ApplyNewOrChanges_AcStockLocation(False, myResponseErr2) = False Then
                Me.DoAddLog(myResponseErr2)
                Throw New Exception(myResponseErr2)
            End If

            lblProgress.Text = "Process completed."
            Application.DoEvents()
        Catch ex As Exception
            ' Whatever failed, the run ends here with the message and the current location in
            ' SyncErrorLog.
            lblProgress.Text = "Process completed with errors."
            SyncErrorLog.AppendLine(ex.Message)
            SyncErrorLog.AppendLine(String.Format("Location ID: {0}", myLocationID))
            Application.DoEvents()
        End Try

    End Sub

    ''' <summary>
    ''' Same conversion as the full import's ToDataTable: one column per public instance property,
    ''' with rows filled in matching property order.
    ''' </summary>
    Public Shared Function ToDataTable(Of T)(items As List(Of T)) As DataTable
        Dim dataTable As DataTable = New DataTable(GetType(T).Name)
        Dim propInfos() As Reflection.PropertyInfo = GetType(T).GetProperties(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)

        For Each infoj As Reflection.PropertyInfo In propInfos
            ' Nullable property types are unwrapped because DataColumn cannot hold them.
            Dim typeJ As Type = If(infoj.PropertyType.IsGenericType AndAlso infoj.PropertyType.GetGenericTypeDefinition() Is GetType(Nullable(Of )), Nullable.GetUnderlyingType(infoj.PropertyType), infoj.PropertyType)

            ' MAP is forced to Decimal regardless of its property type.
            If infoj.Name = "MAP" Then
                dataTable.Columns.Add(infoj.Name, GetType(Decimal))
            Else
                dataTable.Columns.Add(infoj.Name, typeJ)
            End If

        Next

        ' add items as rows
        For Each myItem As T In items
            Dim values(propInfos.Length - 1) As Object

            For myCtr = 0 To propInfos.Length - 1
                ' Article is trimmed so stored IDs carry no padding; a null Article is kept as
                ' null.
                If propInfos(myCtr).Name = "Article" Then
                    Dim myRes As String = propInfos(myCtr).GetValue(myItem, Nothing)
                    If myRes IsNot Nothing Then
                        values(myCtr) = myRes.Trim
                    Else
                        values(myCtr) = myRes
                    End If
                Else
                    values(myCtr) = propInfos(myCtr).GetValue(myItem, Nothing)
                End If

            Next

            ' Rows.Add stores the Nothing entries as DBNull, which is what the caller's IsDBNull
            ' check on AcStockID sees.
            dataTable.Rows.Add(values)
        Next

        Return dataTable
    End Function

End Class
