' Runs a full import of article MAP values. For each location returned by GetLocationList, it
' sends a FULL request to the SAP MAP service and converts the returned array to a DataTable with
' ToDataTable. It then renames the columns to match the manager's dtAcCARArticleMAP table, merges
' the rows in and saves them for that location. After the loop, a single manager call applies the
' imported values to AcStockLocation. Any exception skips the remaining locations and that final
' call, and is recorded in SyncErrorLog together with the location being processed.
Imports ValbeRo.WelviDex_DEV_Article_MAP
Imports SmartadminLibrary.SAPIntegration.Caring
Imports System.Data.SqlClient

Public Class CARSAPTaskRun_Import_Article_MAP_DEV
    Inherits CARSAPTaskBase

    Private myConnection As New SqlConnection

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        MyBase.New()

        ' Tags this task with its CARSAPTaskEnum value; nothing else is set up in the constructor.
        AcCARSAPTaskMID = CARSAPTaskBase.CARSAPTaskEnum.CARING_IMPORT_ARTICLE_MAP_DEV
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' A millisecond timestamp shared by every AddToTaskLog entry of this run, while myStep
        ' numbers the locations 1, 2, 3 and so on within it.
        Dim myLogKey As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim myStep As Integer = 0
        ' Declared outside the Try so the Catch block can report which location was being
        ' processed; it is still empty if the failure happens before the loop starts.
        Dim myLocationID As String = String.Empty

        Try

            Dim myManager As New CaringSAPManager(myDBConnection.DBConnectionString)
            Dim mySIService As New SI_MAP_Changes_Sync_OutService
            Dim myRequestPayload As New DT_MAP_Changes
            Dim myTransactionRequest As New DT_MAP_ChangesTransaction
            Dim myRequestResponseList() As DT_MAP_Changes_ResponseResponse
            Dim mySyncDateFrom As New Date(2021, 4, 24, 0, 0, 0)
            Dim mySyncDateTo As New Date(2021, 4, 26, 23, 59, 0) 'sync full up to this date
            Dim myLocationList As DataTable = GetLocationList()
            Dim myCtr As Integer = 0
            Dim myTotalRecords As Integer = myLocationList.Rows.Count
            ' The bar's maximum is the location count, and it advances by one as each location
            ' starts, so with 12 locations the fifth one shows 5 of 12.
            pbarMaster.Properties.Maximum = myTotalRecords
            pbarMaster.Position = 0

            For Each myRow As DataRow In myLocationList.Rows
                myCtr += 1
                myStep += 1
                myLocationID = myRow("AcLocationID").ToString

                lblProgress.Text = String.Format("Getting data for location: {0} [{1}/{2} Locations]", myLocationID, myCtr.ToString("n0"), myTotalRecords.ToString("n0"))
                Me.DoAddLog(lblProgress.Text)
                ' DoEvents lets the form repaint the label and bar during the long loop.
                With pbarMaster : .Position += 1 : Application.DoEvents() : End With

                ' FULL TIME FRAME
                Dim StoreList(1) As String
                ' Each request names only the current location as its store; the same request
                ' objects are reused and overwritten on every pass.
                StoreList(0) = myLocationID
                myTransactionRequest.Operation = "FULL" 'Operation enum: FULL,DELTA
                myTransactionRequest.StoreList = StoreList

                myRequestPayload.Transaction = myTransactionRequest

                ' Credentials are rebuilt for every request as Basic authentication registered for
                ' ServiceUrl, so the cache supplies them only to requests whose URI matches that
                ' prefix.
                Dim mySvcCredentials As New Net.CredentialCache()
                Dim mySvcNetCredentials As New Net.NetworkCredential(ServiceUsername, ServicePassword_Decrypted)
                mySvcCredentials.Add(New Uri(ServiceUrl), "Basic", mySvcNetCredentials)
                mySIService.Credentials = mySvcCredentials
                myRequestResponseList = mySIService.SI_MAP_Changes_Sync_Out(myRequestPayload)

                ' A null or empty reply skips conversion and logs zero records for the location.
                If myRequestResponseList IsNot Nothing AndAlso myRequestResponseList.Length > 0 Then
                    Dim myDataTable As DataTable = ToDataTable(Of WelviDex_DEV_Article_MAP.DT_MAP_Changes_ResponseResponse)(myRequestResponseList.ToList)
                    With myDataTable
                        ' Renaming to the manager's column names lets Merge line the incoming
                        ' columns up with dtAcCARArticleMAP; a response type without one of these
                        ' properties would fail here.
                        .Columns("Article").ColumnName = "AcStockID"
                        .Columns("UOM").ColumnName = "AcStockUOMID"
                        .Columns("Store").ColumnName = "AcLocationID"
                        .Columns("MAP").DataType = GetType(Decimal)
                    End With

                    Dim myTotalRows As Integer = myRequestResponseList.Length
                    ' Emptying the manager table makes each save hold only the current location's
                    ' rows, not rows left from earlier locations.
                    myManager.dtAcCARArticleMAP.Clear()
                    myManager.dtAcCARArticleMAP.AcceptChanges()

                    ' A first row with no Article is treated as a message-only reply. For example,
                    ' one element with Article Nothing and a Message becomes a row whose AcStockID
                    ' is DBNull, so the Else branch logs that message and records zero rows.
                    If IsDBNull(myDataTable.Rows(0).Item("AcStockID")) = False Then
                        ' Marks the converted rows Unchanged before Merge, which carries row
                        ' states into the target table.
                        myDataTable.AcceptChanges()
                        With myManager.dtAcCARArticleMAP
                            ' These defaults fill AcCompanyID and AcStockUOMID in merged rows that
                            ' bring no value for those columns.
                            .Columns("AcCompanyID").DefaultValue = AcCompanyID
                            .Columns("AcStockUOMID").DefaultValue = "EA"
                            ' Merge can bring in columns the target lacks; Message and ArticleInt
                            ' are removed right after so the table keeps its own columns for the
                            ' save.
                            .Merge(myDataTable)
                            .Columns.Remove("Message")
                            .Columns.Remove("ArticleInt")

                            lblProgress.Text = String.Format("Total records to be saved to database (AcCARArticleMAP): {0} (Location: {1}) [{2}/{3} Locations]", myTotalRows.ToString("n0"), myLocationID, myCtr.ToString("n0"), myTotalRecords.ToString("n0"))
                            Me.DoAddLog(lblProgress.Text)
                            Application.DoEvents()
                            Dim myResponseErr As String = String.Empty
                            ' A failed save throws with the manager's error text, which ends the
                            ' loop and goes to the Catch below.
                            If myManager.DoSaveToDatabase_AcCARArticleMAP(myLocationID, myResponseErr) = False Then
                                Throw New Exception(myResponseErr)
                            End If
                            AddToTaskLog(myLogKey, myStep, myLocationID, myTotalRows, myTotalRows, 0, String.Empty, String.Empty)
                        End With
                    Else
                        lblProgress.Text = String.Format("Total records to be saved to database (AcCARArticleMAP): {0} (Location: {1}) [{2}/{3} Locations]", "0", myLocationID, myCtr.ToString("n0"), myTotalRecords.ToString("n0"))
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
            ' Runs once after all locations; True is the only argument that differs from the delta
            ' import's call.
            If myManager.DoSaveToDatabase_ApplyNewOrChanges_AcStockLocation(True, myResponseErr2) = False Then
                Me.DoAddLog(myResponseErr2)
                Throw New Exception(myResponseErr2)
            End If

            lblProgress.Text = "Process completed."
            Application.DoEvents()
        Catch ex As Exception
            ' Failures from the service, the conversion or a save all land here.
            lblProgress.Text = "Process completed with errors."
            SyncErrorLog.AppendLine(ex.Message)
            SyncErrorLog.AppendLine(String.Format("Location ID: {0}", myLocationID))
            Application.DoEvents()
        End Try

    End Sub

    ''' <summary>
    ''' Builds a table named after T with one column per public instance property. Row values are
    ''' read in that same property order, so each values array lines up with the columns.
    ''' </summary>
    Public Shared Function ToDataTable(Of T)(items As List(Of T)) As DataTable
        Dim dataTable As DataTable = New DataTable(GetType(T).Name)
        Dim propInfos() As Reflection.PropertyInfo = GetType(T).GetProperties(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)

        For Each infoj As Reflection.PropertyInfo In propInfos
            ' DataColumn cannot hold Nullable types, so a property such as Decimal? gets a Decimal
            ' column.
            Dim typeJ As Type = If(infoj.PropertyType.IsGenericType AndAlso infoj.PropertyType.GetGenericTypeDefinition() Is GetType(Nullable(Of )), Nullable.GetUnderlyingType(infoj.PropertyType), infoj.PropertyType)

            If infoj.Name = "MAP" Then
                ' MAP always becomes a Decimal column whatever its property type, which matches
                ' the DataType the caller assigns once the table is filled.
                dataTable.Columns.Add(infoj.Name, GetType(Decimal))
            Else
                dataTable.Columns.Add(infoj.Name, typeJ)
            End If

        Next

        ' add items as rows
        For Each myItem As T In items
            Dim values(propInfos.Length - 1) As Object

            For myCtr = 0 To propInfos.Length - 1
                ' Article values are trimmed, so a padded ID such as " 100 " arrives as "100"; a
                ' null stays null and becomes DBNull when the row is added.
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

            dataTable.Rows.Add(values)
        Next

        Return dataTable
    End Function

End Class
