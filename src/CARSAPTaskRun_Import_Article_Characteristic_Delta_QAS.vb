' Imports the ingredient characteristics of articles edited since the last sync into the database.
' DoSyncData reads the distinct stock IDs whose EditDate is recent and calls the
' article-characteristics SOAP service once per ID. It keeps only the four ZCAR_INGREDIENT keys
' and gathers them in a local DataTable. That table is then renamed to the target column names,
' merged into the manager's delta table and saved in one call. Progress goes to the inherited
' label, bar and log; any exception ends the run and is recorded in SyncErrorLog. ToDataTable is a
' separate reflection helper that DoSyncData does not call.
Imports System.Data.SqlClient
Imports ValbeRo.WelviDex_QAS_Article_Characteristic

Public Class CARSAPTaskRun_Import_Article_Characteristic_Delta_QAS
    Inherits CARSAPTaskBase

    ''' <summary>
    ''' Connection for the article query only; DoSyncData replaces this first instance with one
    ''' built from the configured connection string before it is used.
    ''' </summary>
    Private myConnection As New SqlConnection()

    ''' <summary>
    ''' Adds no behaviour of its own and only forwards the trigger method to the base class.
    ''' </summary>
    Public Overrides Sub RunProcess(ByVal paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    Public Sub New()
        ' Sets the task identifier the inherited members work with; the full import sets a
        ' different value of the same enum.
        AcCARSAPTaskMID = CARSAPTaskEnum.CARING_IMPORT_ARTICLE_CHARACTERISTIC_DELTA_QAS
    End Sub

    Protected Overrides Sub DoSyncData()
        ' The base step runs first, before any timestamp is taken or any query is made here.
        MyBase.DoSyncData()

        ' Taken once at the start, so the task-log entry carries the run's start time to the
        ' millisecond.
        Dim LogDate As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim LogCounter As Integer = 0
        ' Holds the last article handled, so the task log after the loop names the final article,
        ' or stays empty if the query found none.
        Dim StockID As String = String.Empty
        Try


            Dim oDB As New CaringSAPManager(myDBConnection.DBConnectionString)
            Dim _svcServiceReference As New SI_Article_Characteristics_Sync_OutService()
            Dim MT_Article_Characteristics_Request As New DT_Article_Characteristics_Request()
            Dim MT_Article_Characteristics_Request_Inputs As New DT_Article_Characteristics_RequestInputs()

            Dim LastSyncDate As Date = GetLastSyncDateByType()
            Dim SyncEndDate As Date = Now

            ' A last-sync date before 2000, such as the default Date value, falls back to midnight
            ' today, so the delta covers only today's edits instead of the whole history.
            If LastSyncDate < DateTime.Parse("01 Jan 2000") Then
                LastSyncDate = Today
            End If

            ' Create an empty table.
            Dim table As New DataTable()

            ' Defining Columns
            table.Columns.Add("AcStockID", GetType(String))
            ' Working columns use short names; they are renamed to the ZCAR_ names only after all
            ' rows are collected.
            table.Columns.Add("Key", GetType(String))
            table.Columns.Add("Value", GetType(String))
            table.Columns.Add("KeyDescription", GetType(String))
            table.Columns.Add("ValueDescription", GetType(String))

            ' Getting Articles
            Dim dtTemp As New DataTable()
            myConnection = New SqlConnection(myDBConnection.DBConnectionString)
            Try
                ' DISTINCT makes each article get one service call, even when the view holds
                ' several rows for it.
                Using daTemp As New SqlDataAdapter("SELECT DISTINCT AcStockID FROM Acvw_AcStockCompany WHERE EditDate >= @LastSyncDate", myConnection)
                    daTemp.SelectCommand.CommandType = CommandType.Text
                    ' The ten-minute margin re-reads edits made just before the recorded sync
                    ' time; for example, a last sync at 08:00 selects EditDate >= 07:50.
                    daTemp.SelectCommand.Parameters.AddWithValue("@LastSyncDate", LastSyncDate.AddMinutes(-10))
                    daTemp.Fill(dtTemp)
                End Using
            Catch ex As Exception
                Throw
            Finally
                myConnection.Close()
            End Try

            ' If the query failed, the error passes to the outer Catch and the run ends
            ' there.
            Dim MaxRows As Integer = dtTemp.Rows.Count
            Dim CurrentRow As Integer = 0

            ' The bar's maximum is the article count, and it moves one step per article, so it is
            ' full after the last one.
            pbarMaster.Properties.Maximum = MaxRows
            pbarMaster.Position = 0

            ' Loop over the selected rows in the table.
            For Each row As DataRow In dtTemp.Rows
                CurrentRow = CurrentRow + 1
                LogCounter = LogCounter + 1
                StockID = row("AcStockID").ToString()

                lblProgress.Text = String.Format("Getting characteristics for article: {0} [{1}/{2} Articles]", StockID, CurrentRow.ToString("n0"), MaxRows.ToString("n0"))
                DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1
                ' Lets the form repaint and handle input during this long synchronous loop.
                Application.DoEvents()

                ' Each request carries exactly one article; the two request objects are reused and
                ' overwritten on every pass.
                Dim Component_Set_List As New List(Of String)
                Component_Set_List.Add(StockID)
                MT_Article_Characteristics_Request_Inputs.Articles = Component_Set_List.ToArray

                MT_Article_Characteristics_Request.Inputs = MT_Article_Characteristics_Request_Inputs

                ' Invoke the process and send values for process inputs
                Dim returnValue As DT_Article_Characteristics_ResponseArticle()
                ' Credentials are rebuilt on every pass from the inherited user name and password
                ' and registered for ServiceUrl with Basic authentication; a malformed ServiceUrl
                ' makes New Uri throw, which ends the run.
                Dim NCredential As System.Net.CredentialCache = New System.Net.CredentialCache
                Dim netCredential As System.Net.NetworkCredential = New System.Net.NetworkCredential(ServiceUsername, ServicePassword_Decrypted)
                Dim sURL As String = ServiceUrl
                Dim sUri As New Uri(sURL)
                NCredential.Add(sUri, "Basic", netCredential)
                _svcServiceReference.Credentials = NCredential
                ' A blocking call; a network error or SOAP fault throws and ends the whole run
                ' through the outer Catch, so rows gathered so far are never saved.
                returnValue = _svcServiceReference.SI_Article_Characteristics_Sync_Out(MT_Article_Characteristics_Request)

                If returnValue IsNot Nothing Then
                    For Each objRes As DT_Article_Characteristics_ResponseArticle In returnValue
                        ' A Nothing Characteristics array is replaced by an empty one, so an
                        ' article without characteristics just adds no rows.
                        For Each objCar As DT_Article_Characteristics_ResponseArticleCharacteristic In If(objRes.Characteristics, New DT_Article_Characteristics_ResponseArticleCharacteristic() {})
                            ' The key must equal one of the four strings exactly, case included;
                            ' every other characteristic is dropped.
                            If {"ZCAR_INGREDIENT1", "ZCAR_INGREDIENT2", "ZCAR_INGREDIENT3", "ZCAR_INGREDIENT4"}.Contains(objCar.Key) Then

                                Dim rowTemp As DataRow = table.NewRow()
                                ' The row takes the article number from the response, not the
                                ' StockID that was sent.
                                rowTemp("AcStockID") = objRes.ArticleNo
                                rowTemp("Key") = objCar.Key
                                rowTemp("Value") = objCar.Value
                                rowTemp("KeyDescription") = objCar.KeyDescription
                                rowTemp("ValueDescription") = objCar.ValueDescription
                                table.Rows.Add(rowTemp)

                            End If
                        Next
                    Next
                End If

            Next

            '' Save To DB
            If table Is Nothing = False AndAlso table.Rows.Count > 0 Then
                ' The new names match the manager's delta table, so Merge maps values by column
                ' name; a name that does not match would be added as an extra column instead.
                With table
                    .Columns("Key").ColumnName = "ZCAR_Key"
                    .Columns("Value").ColumnName = "ZCAR_Value"
                    .Columns("KeyDescription").ColumnName = "ZCAR_KeyDescription"
                    .Columns("ValueDescription").ColumnName = "ZCAR_ValueDescription"

                    ' Clear and then AcceptChanges leave the target table empty, so only this
                    ' run's rows reach the save.
                    oDB.dtAcCARArticleIngredientDelta.Clear()
                    oDB.dtAcCARArticleIngredientDelta.AcceptChanges()

                    Dim MaxRow As Int32 = table.Rows.Count

                    ' Only the first row is checked; if its AcStockID is DBNull, nothing is saved
                    ' and no task-log entry is written.
                    If IsDBNull(table.Rows(0)("AcStockID")) = False Then
                        oDB.dtAcCARArticleIngredientDelta.Merge(table)

                        lblProgress.Text = String.Format("Total records to be saved to database (AcCARArticleIngredient): {0} ", MaxRow.ToString("n0"))
                        DoAddLog(lblProgress.Text)
                        Application.DoEvents()

                        Dim ErrorMessage As String = String.Empty
                        ' A failed save becomes an exception, so its message reaches SyncErrorLog
                        ' and AddToTaskLog is skipped.
                        If oDB.DoSaveToDatabase_AcCARArticleIngredientDelta(ErrorMessage) = False Then Throw New Exception(ErrorMessage)

                        ' Both counts are the article count MaxRows, not the saved row count; for
                        ' example, 120 articles giving 300 rows logs 120.
                        AddToTaskLog(LogDate, LogCounter, StockID, MaxRows, MaxRows, 0, String.Empty, String.Empty)
                    Else
                        DoAddLog(lblProgress.Text)
                        Application.DoEvents()
                    End If
                End With
            Else
                ' Even with no ingredient rows, a task-log entry with zero counts is written.
                AddToTaskLog(LogDate, LogCounter, StockID, 0, 0, 0, String.Empty, String.Empty)
            End If

            lblProgress.Text = String.Format("Applying new or changes to Article Ingredients...")
            DoAddLog(lblProgress.Text)
            Application.DoEvents()

            lblProgress.Text = "Process completed."
            Application.DoEvents()

        Catch ex As Exception
            ' Errors are recorded rather than rethrown, so the caller sees a normal return.
            lblProgress.Text = "Process completed with errors."
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try
    End Sub

    ''' <summary>
    ''' Makes one column per public instance property of T and unwraps Nullable(Of X) to X, since a
    ''' DataColumn cannot hold a Nullable type; a property named AvaiStockQty always gets a Decimal
    ''' column.
    ''' </summary>
    Public Shared Function ToDataTable(Of T)(ByVal items As List(Of T)) As DataTable
        Dim resultTable As New DataTable(GetType(T).Name)
        Dim Props As System.Reflection.PropertyInfo() = GetType(T).GetProperties(System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.Instance)
        For Each prop As System.Reflection.PropertyInfo In Props
            Dim propType As Type = If((prop.PropertyType.IsGenericType AndAlso prop.PropertyType.GetGenericTypeDefinition() = GetType(Nullable(Of ))), Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType)
            If prop.Name = "AvaiStockQty" Then
                resultTable.Columns.Add(prop.Name, GetType(Decimal))
            Else
                resultTable.Columns.Add(prop.Name, propType)
            End If
        Next

        For Each item As T In items
            ' The values array follows the order of Props, so each entry lines up with its column.
            Dim values(Props.Length - 1) As Object
            For i As Integer = 0 To Props.Length - 1
                If Props(i).Name = "ArticleCode" Then

                    ' ArticleCode keeps only its last 8 characters; for example,
                    ' "0000000012345678" becomes "12345678", while shorter values and Nothing pass
                    ' through unchanged.
                    Dim tempValue As String = CType(Props(i).GetValue(item, Nothing), String)

                    If tempValue IsNot Nothing Then
                        If tempValue.Length >= 8 Then
                            tempValue = Strings.Right(tempValue, 8)
                        End If
                    End If

                    values(i) = tempValue

                Else
                    values(i) = Props(i).GetValue(item, Nothing)
                End If
            Next
            resultTable.Rows.Add(values)
        Next

        Return resultTable
    End Function
End Class
