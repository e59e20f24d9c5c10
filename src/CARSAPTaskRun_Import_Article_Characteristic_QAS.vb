' Imports the ingredient characteristics of every article in the stock view, not only recently
' edited ones, into the database. It follows the same path as the delta import: one SOAP call per
' distinct stock ID, filtering to the four ZCAR_INGREDIENT keys, renaming the columns, then one
' merge and save. Unlike the delta task, it writes to dtAcCARArticleIngredient and still logs a
' zero-count task entry when the first row lacks a stock ID. It also adds the current stock ID to
' SyncErrorLog on failure. ToDataTable is a reflection helper that DoSyncData does not use.
Imports System.Data.SqlClient
Imports ValbeRo.WelviDex_QAS_Article_Characteristic

Public Class CARSAPTaskRun_Import_Article_Characteristic_QAS
    Inherits CARSAPTaskBase

    Private myConnection As New SqlConnection()

    ''' <summary>
    ''' Only forwards the trigger method to the base class.
    ''' </summary>
    Public Overrides Sub RunProcess(ByVal paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    Public Sub New()
        ' Sets the task identifier for the full import, distinct from the delta task's value.
        AcCARSAPTaskMID = CARSAPTaskEnum.CARING_IMPORT_ARTICLE_CHARACTERISTIC_QAS
    End Sub

    Protected Overrides Sub DoSyncData()
        ' The base step runs before the timestamp and the article query.
        MyBase.DoSyncData()

        ' Fixed once, so the task-log entry records when the run began.
        Dim LogDate As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim LogCounter As Integer = 0
        ' Updated for each article, so on failure SyncErrorLog names the article being processed,
        ' or the last one if the failure came during the save.
        Dim StockID As String = String.Empty
        Try
            Dim oDB As New CaringSAPManager(myDBConnection.DBConnectionString)
            Dim _svcServiceReference As New SI_Article_Characteristics_Sync_OutService()
            Dim MT_Article_Characteristics_Request As New DT_Article_Characteristics_Request()
            Dim MT_Article_Characteristics_Request_Inputs As New DT_Article_Characteristics_RequestInputs()

            Dim LastSyncDate As Date = GetLastSyncDateByType()
            Dim SyncEndDate As Date = Now

            If LastSyncDate < DateTime.Parse("01 Jan 2000") Then
                LastSyncDate = Today
            End If


            ' Create an empty table.
            Dim table As New DataTable()

            ' Defining Columns
            table.Columns.Add("AcStockID", GetType(String))
            ' Short working names; they become the ZCAR_ names before the merge.
            table.Columns.Add("Key", GetType(String))
            table.Columns.Add("Value", GetType(String))
            table.Columns.Add("KeyDescription", GetType(String))
            table.Columns.Add("ValueDescription", GetType(String))

            ' Getting Articles
            Dim dtTemp As New DataTable()
            ' No date filter, so every distinct stock ID is fetched and run time grows with the
            ' whole catalogue; this adapter overload builds its own connection from the string and
            ' opens and closes it itself.
            Using daTemp As New SqlDataAdapter("SELECT DISTINCT AcStockID FROM Acvw_AcStockCompany", myDBConnection.DBConnectionString)
                daTemp.Fill(dtTemp)
                Application.DoEvents()
            End Using

            Dim MaxRows As Integer = dtTemp.Rows.Count
            Dim CurrentRow As Integer = 0

            ' One bar step per article, so the bar is full after the last one.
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
                ' Keeps the form responsive during the long synchronous loop.
                Application.DoEvents()

                ' One article per request, which means one service call per stock ID; the request
                ' objects are reused and overwritten each pass.
                Dim Component_Set_List As New List(Of String)
                Component_Set_List.Add(StockID)
                MT_Article_Characteristics_Request_Inputs.Articles = Component_Set_List.ToArray

                MT_Article_Characteristics_Request.Inputs = MT_Article_Characteristics_Request_Inputs

                ' Invoke the process and send values for process inputs
                Dim returnValue As DT_Article_Characteristics_ResponseArticle()
                ' Credentials are rebuilt each pass from the inherited user name and password and
                ' tied to ServiceUrl with Basic authentication.
                Dim NCredential As System.Net.CredentialCache = New System.Net.CredentialCache
                Dim netCredential As System.Net.NetworkCredential = New System.Net.NetworkCredential(ServiceUsername, ServicePassword_Decrypted)
                Dim sURL As String = ServiceUrl
                Dim sUri As New Uri(sURL)
                NCredential.Add(sUri, "Basic", netCredential)
                _svcServiceReference.Credentials = NCredential
                ' A blocking call; any exception here ends the run and discards every row
                ' collected so far.
                returnValue = _svcServiceReference.SI_Article_Characteristics_Sync_Out(MT_Article_Characteristics_Request)

                If returnValue IsNot Nothing Then
                    For Each objRes As DT_Article_Characteristics_ResponseArticle In returnValue
                        ' A Nothing Characteristics array is treated as empty, so such an article
                        ' adds no rows.
                        For Each objCar As DT_Article_Characteristics_ResponseArticleCharacteristic In If(objRes.Characteristics, New DT_Article_Characteristics_ResponseArticleCharacteristic() {})
                            ' Exact, case-sensitive match against the four ingredient keys; all
                            ' other characteristics are skipped.
                            If {"ZCAR_INGREDIENT1", "ZCAR_INGREDIENT2", "ZCAR_INGREDIENT3", "ZCAR_INGREDIENT4"}.Contains(objCar.Key) Then

                                Dim rowTemp As DataRow = table.NewRow()
                                ' The stock ID comes from the response's ArticleNo, not from the
                                ' ID that was requested.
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
                With table
                    ' The renames match the manager table's columns, so Merge fills them by name
                    ' instead of adding new columns.
                    .Columns("Key").ColumnName = "ZCAR_Key"
                    .Columns("Value").ColumnName = "ZCAR_Value"
                    .Columns("KeyDescription").ColumnName = "ZCAR_KeyDescription"
                    .Columns("ValueDescription").ColumnName = "ZCAR_ValueDescription"

                    ' Empties the target table and clears its change state, so only this run's
                    ' rows are saved.
                    oDB.dtAcCARArticleIngredient.Clear()
                    oDB.dtAcCARArticleIngredient.AcceptChanges()

                    Dim MaxRow As Int32 = table.Rows.Count

                    ' Only the first row's AcStockID is checked; if it is DBNull, the Else branch
                    ' reports the count and logs zero counts without saving.
                    If IsDBNull(table.Rows(0)("AcStockID")) = False Then
                        oDB.dtAcCARArticleIngredient.Merge(table)

                        lblProgress.Text = String.Format("Total records to be saved to database (AcCARArticleIngredient): {0} ", MaxRow.ToString("n0"))
                        DoAddLog(lblProgress.Text)
                        Application.DoEvents()

                        Dim ErrorMessage As String = String.Empty
                        ' A failed save throws, so its message and the last stock ID go to
                        ' SyncErrorLog, and the task log below is skipped.
                        If oDB.DoSaveToDatabase_AcCARArticleIngredient(ErrorMessage) = False Then Throw New Exception(ErrorMessage)

                        ' Both logged counts are the number of articles, not the number of saved
                        ' rows; for example, 50 articles giving 140 rows logs 50.
                        AddToTaskLog(LogDate, LogCounter, StockID, MaxRows, MaxRows, 0, String.Empty, String.Empty)
                    Else
                        lblProgress.Text = String.Format("Total records to be saved to database (AcCARArticleIngredient): {0} ", MaxRow)
                        DoAddLog(lblProgress.Text)
                        Application.DoEvents()

                        AddToTaskLog(LogDate, LogCounter, StockID, 0, 0, 0, String.Empty, String.Empty)
                    End If
                End With
            Else
                ' When no ingredient rows were collected at all, a zero-count task entry is still
                ' written.
                AddToTaskLog(LogDate, LogCounter, StockID, 0, 0, 0, String.Empty, String.Empty)
            End If

            lblProgress.Text = "Process completed."
            Application.DoEvents()


        Catch ex As Exception
            ' Failures are recorded, not rethrown, so the caller returns normally.
            lblProgress.Text = "Process completed with errors."
            SyncErrorLog.AppendLine(ex.Message)
            SyncErrorLog.AppendLine(String.Format("Stock ID: {0}", StockID))
            Application.DoEvents()
        End Try
    End Sub

    ''' <summary>
    ''' Builds one column per public instance property of T and unwraps Nullable(Of X) to X, since a
    ''' DataColumn cannot hold a Nullable type; unlike the delta task's copy, no property is forced
    ''' to Decimal.
    ''' </summary>
    Public Shared Function ToDataTable(Of T)(ByVal items As List(Of T)) As DataTable
        Dim resultTable As New DataTable(GetType(T).Name)
        Dim Props As System.Reflection.PropertyInfo() = GetType(T).GetProperties(System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.Instance)
        For Each prop As System.Reflection.PropertyInfo In Props
            Dim propType As Type = If((prop.PropertyType.IsGenericType AndAlso prop.PropertyType.GetGenericTypeDefinition() = GetType(Nullable(Of ))), Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType)
            resultTable.Columns.Add(prop.Name, propType)
        Next

        For Each item As T In items
            ' Values are filled in Props order, so each one matches its column.
            Dim values(Props.Length - 1) As Object
            For i As Integer = 0 To Props.Length - 1
                If Props(i).Name = "ArticleCode" Then

                    ' ArticleCode is cut to its last 8 characters; for example, "ABC0012345678"
                    ' becomes "12345678", and shorter values or Nothing are kept as they are.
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
