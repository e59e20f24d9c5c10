' Imports the characteristics of articles edited since the last sync, one article per web-service
' call. It reads the distinct stock IDs from Acvw_AcStockCompany with a ten-minute overlap before
' the last sync date. For each article it sends a one-article request and turns the returned key
' and value pairs into rows. Those rows are saved through DBManager's delta table and
' DoSaveToDatabase_AcCARArticleCharacteristicDelta. myDatatable is reused for every article: it is
' cleared before each response and its columns are renamed to ZCAR_ names only while merging. Any
' query, call or save failure ends the whole run.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports DevExpress.XtraEditors


Public Class CARSAPTaskRun_Import_Article_Characteristic_Delta_PROD
    Inherits CARSAPTaskBase

    Dim myConnection As New SqlConnection


    Public Overrides Sub RunProcess(ByVal paramSyncTriggerMethod As CARSAPTaskBase.SyncTriggerMethodEnum)

        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    ''' <summary>
    ''' Sets the task identifier on the base class; all import work is in DoSyncData.
    ''' </summary>
    Public Sub New()

        Me.AcCARSAPTaskMID = CARSAPTaskBase.CARSAPTaskEnum.CARING_IMPORT_ARTICLE_CHARACTERISTIC_DELTA_PROD

    End Sub

    Protected Overrides Sub DoSyncData()

        MyBase.DoSyncData()


        ' A millisecond timestamp shared by every task-log entry of this run.
        Dim sSyncID As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")

        Dim iCount As Integer = 0
        Dim sStockCode As String = String.Empty

        Try

            ' Connect to SAP web service
            Dim DBManager As New CaringSAPManager(myDBConnection.DBConnectionString)
            ' The proxy and request objects are created once and reused; each article only
            ' replaces the Articles array.
            Dim ConnectorURL As New CaringSAP_PROD_Article_Characteristic.SI_Article_Characteristics_Sync_OutService

            ''INTERFACE CHANGE
            Dim RequestWrapper As New CaringSAP_PROD_Article_Characteristic.DT_Article_Characteristics_Request
            Dim RequestInner As New CaringSAP_PROD_Article_Characteristic.DT_Article_Characteristics_RequestInputs
            Dim ResponseWrapper() As CaringSAP_PROD_Article_Characteristic.DT_Article_Characteristics_ResponseArticle
            ''


            '' Get LastSync Date
            Dim dtLastSync As Date = Me.GetLastSyncDateByType()
            Dim dtCurrDate As Date = Now

            ' Working table filled from each response; its columns are renamed before the merge
            ' and back afterwards.
            Dim myDatatable As New DataTable

            myDatatable.Columns.Add("AcCARArticleCharacteristicID", GetType(String))
            myDatatable.Columns.Add("AcStockID", GetType(String))
            myDatatable.Columns.Add("ItemNo", GetType(Integer))
            myDatatable.Columns.Add("Key", GetType(String))
            myDatatable.Columns.Add("KeyDescription", GetType(String))
            myDatatable.Columns.Add("Value", GetType(String))
            myDatatable.Columns.Add("ValueDescription", GetType(String))

            ' Website Article Master
            Dim dtCARING_PROD_Article As New DataTable

            myConnection = New SqlConnection(myDBConnection.DBConnectionString)

            Try

                ' If this query fails, the error is passed to the outer catch and the run ends
                ' with errors.
                Using da As New SqlDataAdapter("SELECT DISTINCT AcStockID FROM Acvw_AcStockCompany WHERE EditDate >= @LastSyncDate ORDER BY AcStockID", myConnection)
                    da.SelectCommand.CommandType = CommandType.Text

                    '' Minus 10 minutes
                    da.SelectCommand.Parameters.AddWithValue("@LastSyncDate", dtLastSync.AddMinutes(-10))

                    ' With a last sync at 10:00 the query selects EditDate from 09:50, so an
                    ' article edited near the boundary can be processed again in the next run.
                    da.Fill(dtCARING_PROD_Article)
                End Using
            Catch ex As Exception
                ' Rethrows unchanged so the outer catch reports the error, while Finally still
                ' closes the connection.
                Throw
            Finally
                myConnection.Close()
            End Try

            Dim intTotalCount As Integer = dtCARING_PROD_Article.Rows.Count
            Dim intCurrCount As Integer = 0

            pbarMaster.Properties.Maximum = intTotalCount
            pbarMaster.Position = 0


            For Each drCARING_PROD_Article As DataRow In dtCARING_PROD_Article.Rows

                intCurrCount += 1
                iCount += 1
                sStockCode = drCARING_PROD_Article("AcStockID").ToString

                lblProgress.Text = String.Format("Getting characteristics for article: {0} [{1}/{2} Articles]", sStockCode, intCurrCount.ToString("n0"), intTotalCount.ToString("n0"))
                DoAddLog(lblProgress.Text)

                pbarMaster.Position += 1
                Application.DoEvents()

                ''INTERFACE CHANGE
                Dim listArticles As New List(Of String)()

                ' Each request carries exactly one article code.
                listArticles.Add(sStockCode)

                RequestInner.Articles = listArticles.ToArray

                RequestWrapper.Inputs = RequestInner

                ' Connect Web Service
                Dim myCreds As New Net.CredentialCache
                Dim myNetcred As New Net.NetworkCredential(Me.ServiceUsername, Me.ServicePassword_Decrypted)
                Dim myUri As String = Me.ServiceUrl
                myCreds.Add(New Uri(myUri), "Basic", myNetcred)
                ' Credentials for ServiceUrl under the Basic scheme are rebuilt for every article;
                ' unlike the upload task, no SOAP version is set here.
                ConnectorURL.Credentials = myCreds

                '
                ResponseWrapper = ConnectorURL.SI_Article_Characteristics_Sync_Out(RequestWrapper)


                ' Build Data Table
                myDatatable.Clear()
                ' A Nothing response leaves the table empty, which leads to the zero-count
                ' task-log entry below.
                If Not ResponseWrapper Is Nothing Then

                    For Each dataroworderheader In ResponseWrapper

                        ' Numbering restarts at 1 for each returned article, and blank keys are
                        ' skipped without using a number, so keys A, blank, B get ItemNo 1 and 2.
                        Dim iRowCounter As Integer = 1

                        ' If Characteristics is Nothing, this article entry is skipped.
                        If dataroworderheader.Characteristics Is Nothing Then Continue For
                        For Each dataroworderdetails In dataroworderheader.Characteristics
                            Dim datarow As DataRow

                            If Not dataroworderdetails.Key = String.Empty Then
                                datarow = myDatatable.NewRow
                                ' A fresh GUID for every row, so the same characteristic fetched
                                ' again gets a new identifier.
                                datarow("AcCARArticleCharacteristicID") = Guid.NewGuid.ToString
                                datarow("AcStockID") = dataroworderheader.ArticleNo
                                datarow("ItemNo") = iRowCounter
                                datarow("Key") = dataroworderdetails.Key
                                datarow("Value") = dataroworderdetails.Value
                                datarow("KeyDescription") = dataroworderdetails.KeyDescription
                                datarow("ValueDescription") = dataroworderdetails.ValueDescription
                                myDatatable.Rows.Add(datarow)
                                iRowCounter = iRowCounter + 1
                            End If

                        Next

                    Next
                End If

                If Not myDatatable Is Nothing AndAlso myDatatable.Rows.Count > 0 Then

                    With myDatatable

                        ' Merge matches columns by name, so these renames decide which delta-table
                        ' columns receive the keys, values and descriptions.
                        .Columns("Key").ColumnName = "ZCAR_Key"
                        .Columns("Value").ColumnName = "ZCAR_Value"

                        .Columns("KeyDescription").ColumnName = "ZCAR_KeyDescription"
                        .Columns("ValueDescription").ColumnName = "ZCAR_ValueDescription"


                        ' Emptied before each merge so every save covers only the current
                        ' article's rows.
                        DBManager.dtAcCARArticleCharacteristicDelta.Clear()
                        DBManager.dtAcCARArticleCharacteristicDelta.AcceptChanges()

                        Dim iCountDelta As Integer = myDatatable.Rows.Count

                        ' Only the first row's AcStockID is checked before deciding to save the
                        ' whole set.
                        If Not IsDBNull(myDatatable.Rows(0)("AcStockID")) Then

                            DBManager.dtAcCARArticleCharacteristicDelta.Merge(myDatatable)

                            Me.lblProgress.Text = String.Format("Total records to be saved to database (AcCARArticleCharacteristic): {0} ", iCountDelta.ToString("n0"))
                            DoAddLog(lblProgress.Text)
                            Application.DoEvents()

                            Dim errmsg As String = String.Empty

                            ' Start Save To database
                            If Not DBManager.DoSaveToDatabase_AcCARArticleCharacteristicDelta(errmsg) Then
                                ' A failed save becomes an exception that stops the run through
                                ' the outer catch.
                                Throw New Exception(errmsg)
                            End If
                        Else
                            DoAddLog(lblProgress.Text)
                            Application.DoEvents()
                        End If

                        ' The original names are restored because the next article's rows are
                        ' filled using "Key", "Value" and the description column names.
                        .Columns("ZCAR_Key").ColumnName = "Key"
                        .Columns("ZCAR_Value").ColumnName = "Value"

                        .Columns("ZCAR_KeyDescription").ColumnName = "KeyDescription"
                        .Columns("ZCAR_ValueDescription").ColumnName = "ValueDescription"

                    End With

                Else

                    ' Articles with no characteristics still get a task-log entry, with zero
                    ' counts and empty text.
                    AddToTaskLog(sSyncID, iCount, sStockCode, 0, 0, 0, String.Empty, String.Empty)

                End If

            Next

            ' Only updates the label and log; no further work follows before completion.
            Me.lblProgress.Text = String.Format("Applying new or changes to Article Ingredients...")
            DoAddLog(lblProgress.Text)
            Application.DoEvents()

            Me.lblProgress.Text = "Process completed."
            Application.DoEvents()

        Catch ex As Exception

            ' Any failure ends processing for the remaining articles, and only the exception
            ' message reaches SyncErrorLog.
            Me.lblProgress.Text = "Process completed with errors."
            Me.SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()

        End Try

    End Sub

End Class
