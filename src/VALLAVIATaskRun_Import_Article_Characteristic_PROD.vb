' Imports every distinct AcStockID from Acvw_AcStockCompany, asks the article characteristics web
' service for each one in turn, and collects the returned key/value pairs into a local DataTable.
' After the loop, the collected rows are renamed to the ZCAR_ column names, merged into the
' manager's emptied characteristic table and saved through the manager, and a task log entry is
' written. The progress label, progress bar and log are updated per article, with
' Application.DoEvents letting the window repaint while the work runs on the calling thread. Any
' exception stops the whole run, so nothing collected is saved, and its message plus the last
' article number go to SyncErrorLog. A generic reflection helper that turns a list of objects into
' a DataTable sits alongside.
Imports System.Reflection

Public Class CARSAPTaskRun_Import_Article_Characteristic_PROD
    Inherits CARSAPTaskBase

    Dim myConnection As New SqlClient.SqlConnection

    ''' <summary>
    ''' Passes the trigger method straight to the base class and adds no behavior of its own.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        ' Tags the instance with its task identifier before any run starts.
        Me.AcCARSAPTaskMID = CARSAPTaskEnum.PELDERIXIMPORT_ARTICLE_CHARACTERISTIC_PROD
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' Captured once, with milliseconds, so that every AddToTaskLog call in this run reports
        ' the same start time.
        Dim strThisProcessStartDateTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim intSyncCount As Integer = 0
        ' Holds the article currently being requested; after the loop it is the last article, and
        ' on failure the Catch block reports it as the stock ID.
        Dim strSyncFilename As String = String.Empty


        Try
            ' One manager, proxy, request and inputs object are built once and reused for every
            ' article; only Articles and Credentials are replaced on each pass.
            Dim myWelviDexManager As New CaringSAPManager(myDBConnection.DBConnectionString)
            Dim WS As New WelviDex_PROD_Article_Characteristic.SI_Article_Characteristics_Sync_OutService() '// AT3097, AT2 article characteristic
            Dim WS_Request As New WelviDex_PROD_Article_Characteristic.DT_Article_Characteristics_Request
            Dim WS_Request_Inputs As New WelviDex_PROD_Article_Characteristic.DT_Article_Characteristics_RequestInputs()

            Dim dtUpdatedArticles As DataTable
            Dim dtLastSyncDate As DateTime = Me.GetLastSyncDateByType()
            Dim dtThisSyncDate As DateTime = Now

            ' A last sync date before the fixed cutoff, such as DateTime.MinValue, is replaced
            ' with today's date.
            If dtLastSyncDate < #1/1/2000# Then
                dtLastSyncDate = Today
            End If

            ' Columns use the response field names here and are renamed to the ZCAR_ names only
            ' after all articles are collected; ItemNo is the 1-based position of a characteristic
            ' within its article.
            dtUpdatedArticles = New DataTable
            dtUpdatedArticles.Columns.Add("AcCARArticleCharacteristicID", GetType(String))
            dtUpdatedArticles.Columns.Add("AcStockID", GetType(String))
            dtUpdatedArticles.Columns.Add("ItemNo", GetType(Integer))
            dtUpdatedArticles.Columns.Add("Key", GetType(String))
            dtUpdatedArticles.Columns.Add("KeyDescription", GetType(String))
            dtUpdatedArticles.Columns.Add("Value", GetType(String))
            dtUpdatedArticles.Columns.Add("ValueDescription", GetType(String))

            Dim dtValidArticles As New DataTable
            ' DISTINCT collapses articles listed for several companies, so each article is
            ' requested once, and ORDER BY makes progress and log lines run in article order.
            Using myDA As New SqlClient.SqlDataAdapter("SELECT DISTINCT AcStockID FROM Acvw_AcStockCompany ORDER BY AcStockID", myDBConnection.DBConnectionString)
                myDA.Fill(dtValidArticles)
                Application.DoEvents()
            End Using
            Dim intTotalRecordsSynced As Integer = dtValidArticles.Rows.Count
            Dim intArticleRecordsSynced As Integer = 0
            ' The bar has one step per article; with 250 articles, Maximum is 250 and Position
            ' reaches 250 after the last pass.
            pbarMaster.Properties.Maximum = intTotalRecordsSynced
            pbarMaster.Position = 0
            For Each dr As DataRow In dtValidArticles.Rows
                ' Both counters advance once per article and stay equal; intSyncCount is the one
                ' handed to the task log.
                intArticleRecordsSynced += 1
                intSyncCount += 1
                Dim strArticleNo As String = dr("AcStockID").ToString()
                strSyncFilename = strArticleNo
                ' n0 adds the current culture's group separators, e.g. "[1,204/3,500 Articles]",
                ' and the same text is copied to the log.
                lblProgress.Text = String.Format("Getting characteristics for article: {0} [{1}/{2} Articles]", strArticleNo, intArticleRecordsSynced.ToString("n0"), intTotalRecordsSynced.ToString("n0"))
                DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1
                Application.DoEvents()

                ' Build list of product IDs to be updated
                Dim lsArticlesToProcess As New List(Of String)
                ' The request carries exactly one article, so there is one web service round trip
                ' per article.
                lsArticlesToProcess.Add(strArticleNo)

                WS_Request_Inputs.Articles = lsArticlesToProcess.ToArray
                WS_Request.Inputs = WS_Request_Inputs

                '********************************************************************************************************
                'Pass credential to service
                '********************************************************************************************************
                Dim networkCredential As New System.Net.CredentialCache()
                ' The credential cache is rebuilt on every pass and pairs ServiceUrl with the
                ' Basic scheme, so the credential is offered only for request URIs matching that
                ' prefix.
                networkCredential.Add(New System.Uri(ServiceUrl), "Basic", New System.Net.NetworkCredential(ServiceUsername, ServicePassword_Decrypted))
                WS.Credentials = networkCredential

                '********************************************************************************************************
                'Call Web Service
                '********************************************************************************************************
                Dim WS_Response() As WelviDex_PROD_Article_Characteristic.DT_Article_Characteristics_ResponseArticle
                ' A blocking call; a SOAP fault or network error throws here and ends the whole
                ' import through the Catch block.
                WS_Response = WS.SI_Article_Characteristics_Sync_Out(WS_Request)

                ' A Nothing response adds no rows and moves on to the next article.
                If WS_Response Is Nothing = False Then
                    '********************************************************************************************************
                    'Get response data from web service
                    '********************************************************************************************************
                    For Each itemResponseArticle As WelviDex_PROD_Article_Characteristic.DT_Article_Characteristics_ResponseArticle In WS_Response
                        ' ItemNo restarts at 1 for each response article.
                        Dim idxItem As Int32 = 1
                        ' Articles without a Characteristics element add no rows.
                        If itemResponseArticle.Characteristics Is Nothing Then Continue For
                        For Each detail As WelviDex_PROD_Article_Characteristic.DT_Article_Characteristics_ResponseArticleCharacteristic In itemResponseArticle.Characteristics
                            Dim drNew As DataRow

                            'Only add data not empty in 'key'.
                            If detail.Key = String.Empty Then GoTo Continue_Foreach

                            drNew = dtUpdatedArticles.NewRow
                            ' A new GUID string per row serves as its ID, so rows from repeated
                            ' imports get different IDs.
                            drNew("AcCARArticleCharacteristicID") = Guid.NewGuid.ToString
                            ' AcStockID is taken from the article number in the response, not from
                            ' the requested strArticleNo.
                            drNew("AcStockID") = itemResponseArticle.ArticleNo
                            drNew("ItemNo") = idxItem
                            drNew("Key") = detail.Key
                            drNew("Value") = detail.Value
                            drNew("KeyDescription") = detail.KeyDescription
                            drNew("ValueDescription") = detail.ValueDescription

                            dtUpdatedArticles.Rows.Add(drNew)

                            idxItem += 1

' Jump target for skipped characteristics; it falls straight through to Next.
Continue_Foreach:

                        Next
                    Next
                End If

            Next

            ' Rows are saved only when at least one characteristic was collected across all
            ' articles; otherwise only a zero-count log entry is written.
            If dtUpdatedArticles Is Nothing = False AndAlso dtUpdatedArticles.Rows.Count > 0 Then
                With dtUpdatedArticles
                    ' Merge matches columns by name, so these renames decide which columns of the
                    ' manager's table receive the values; under Merge's default schema action, a
                    ' name absent there is added as a new column.
                    .Columns("Key").ColumnName = "ZCAR_Key"
                    .Columns("Value").ColumnName = "ZCAR_Value"
                    .Columns("KeyDescription").ColumnName = "ZCAR_KeyDescription"
                    .Columns("ValueDescription").ColumnName = "ZCAR_ValueDescription"
                End With

                ' Clear drops existing rows without marking them deleted, and AcceptChanges
                ' commits that empty state, so afterwards the only pending changes are the merged
                ' rows, which keep their Added state.
                myWelviDexManager.dtAcCARArticleCharacteristic.Clear()
                myWelviDexManager.dtAcCARArticleCharacteristic.AcceptChanges()

                Dim intRecordsUpdated = dtUpdatedArticles.Rows.Count
                ' Only the first row's AcStockID is checked; when it is DBNull, nothing is merged
                ' or saved and a zero-count log entry is written.
                If IsDBNull(dtUpdatedArticles.Rows(0).Item("AcStockID")) = False Then
                    myWelviDexManager.dtAcCARArticleCharacteristic.Merge(dtUpdatedArticles)

                    lblProgress.Text = String.Format("Total records to be saved to database (AcCARArticleCharacteristic): {0} ", intRecordsUpdated.ToString("n0"))
                    DoAddLog(lblProgress.Text)
                    Application.DoEvents()

                    Dim strErrMsg As String = String.Empty

                    ' A False return turns the manager's error text into an exception, so a failed
                    ' save is reported through the Catch block like any other error.
                    If myWelviDexManager.DoSaveToDatabase_AcCARArticleCharacteristic(strErrMsg) = False Then
                        Throw New Exception(strErrMsg)
                    Else
                        ' Reports intTotalRecordsSynced, the number of articles read, as both
                        ' counts.
                        Me.AddToTaskLog(strThisProcessStartDateTime, intSyncCount, strSyncFilename, intTotalRecordsSynced, intTotalRecordsSynced, 0, String.Empty, String.Empty)

                    End If
                Else
                    lblProgress.Text = String.Format("Total records to be saved to database (AcCARArticleCharacteristic): {0} ", intRecordsUpdated)
                    DoAddLog(lblProgress.Text)
                    Application.DoEvents()

                    Me.AddToTaskLog(strThisProcessStartDateTime, intSyncCount, strSyncFilename, 0, 0, 0, String.Empty, String.Empty)
                End If

            Else
                Me.AddToTaskLog(strThisProcessStartDateTime, intSyncCount, strSyncFilename, 0, 0, 0, String.Empty, String.Empty)
            End If

            lblProgress.Text = "Process completed."
            Application.DoEvents()

        Catch ex As Exception
            ' Errors are recorded rather than rethrown, so the caller sees a normal return and has
            ' to read SyncErrorLog to learn of a failure.
            lblProgress.Text = "Process completed with errors."
            SyncErrorLog.AppendLine(ex.Message)
            SyncErrorLog.AppendLine(String.Format("Stock ID: {0}", strSyncFilename))
            Application.DoEvents()

        End Try

    End Sub

    ''' <summary>
    ''' Builds a DataTable named after T, with one column per public instance property in
    ''' GetProperties order and one row per item.
    ''' </summary>
    Public Shared Function ToDataTable(Of T)(items As List(Of T)) As DataTable
        Dim dtResult As New DataTable(GetType(T).Name)
        Dim arrProperties As PropertyInfo() = GetType(T).GetProperties(BindingFlags.Public Or BindingFlags.Instance)

        For Each prop As PropertyInfo In arrProperties
            ' DataTable columns cannot use Nullable(Of X), so such properties get a column of X
            ' instead; for example, Nullable(Of Integer) becomes Integer.
            Dim propType As Type = If(prop.PropertyType.IsGenericType AndAlso prop.PropertyType.GetGenericTypeDefinition() = GetType(Nullable(Of )), Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType)
            dtResult.Columns.Add(prop.Name, propType)
        Next

        For Each item As T In items
            ' Values are filled in arrProperties order, which is the same order the columns were
            ' created in, so each value lands in its own column.
            Dim values(arrProperties.Length - 1) As Object
            For i As Integer = 0 To arrProperties.Length - 1
                ' A property named ArticleCode is cut to its last 8 characters, so
                ' "0000000012345678" becomes "12345678"; values of 8 characters or fewer, and
                ' Nothing, pass through unchanged.
                If arrProperties(i).Name = "ArticleCode" Then
                    Dim strValue As String = CStr(arrProperties(i).GetValue(item, Nothing))
                    If strValue IsNot Nothing AndAlso strValue.Length >= 8 Then
                        strValue = Strings.Right(strValue, 8)
                    End If
                    values(i) = strValue
                Else
                    values(i) = arrProperties(i).GetValue(item, Nothing)
                End If
            Next
            dtResult.Rows.Add(values)
        Next

        Return dtResult
    End Function

End Class
