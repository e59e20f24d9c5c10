' Fetches delta stock-on-hand quantities per e-commerce store location from the QAS SAP web
' service, saves them as article location balances, and finally applies the changes to the Magento
' product balance data. DoSyncData sets the time window, loops over GetLocationECOMMStoreList and
' calls the service once per location. It converts each returned array with ToDataTable, renames
' and normalises the columns, and passes the rows to one CaringSAPManager for saving. That
' manager's dtAcCARArticleLocationBalance is a staging table shared across iterations and reset
' for every location. Any exception aborts the rest of the run, including the Magento step, and is
' appended to SyncErrorLog.
Imports System
Imports System.Configuration
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class CARSAPTaskRun_Import_Article_Quantity_ECOMM_Delta_QAS
    Inherits CARSAPTaskBase
    Dim myConnection As New SqlConnection

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    Sub New()
        AcCARSAPTaskMID = CARSAPTaskEnum.CARING_IMPORT_ARTICLE_QUANTITY_ECOMM_DELTA_QAS
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' Set once so all task-log entries of this run share one timestamp; SeqNo counts locations
        ' from 1 within it.
        Dim TaskLogTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim SeqNo As Integer = 0
        Dim AcLocationID As String = String.Empty
#Region "Declaration"

#End Region
        Dim ZOMS_S_STOCKONHAND_ECOMMs As CaringSAP_QAS_Quantity_ECOMM_EStore.ZOMS_S_STOCKONHAND_ECOMM()
        Dim BAPIRETURNs As CaringSAP_QAS_Quantity_ECOMM_EStore.BAPIRETURN()


        Try
            ' Created once; its staging table is reused for every location and cleared before each
            ' merge.
            Dim oSAP As New CaringSAPManager(myDBConnection.DBConnectionString)
            Dim oWS As New CaringSAP_QAS_Quantity_ECOMM_EStore.SI_SOH_ECOMM_Sync_OutService
            Dim DateFrom As Date = GetLastSyncDateByType()
            Dim DateTo As Date = Now
            ' A last-sync value before the year 2000, such as Date.MinValue, is replaced by
            ' midnight today, limiting a first run to today's changes; the upper bound is the
            ' current time.
            If DateFrom < #01/01/2000# Then DateFrom = Today


            Dim dt As DataTable = GetLocationECOMMStoreList()
            Dim rowCount As Integer = 0
            Dim TotalCount As Integer = dt.Rows.Count
            pbarMaster.Properties.Maximum = TotalCount
            pbarMaster.Position = 0

            For Each dr As DataRow In dt.Rows
                rowCount += 1
                SeqNo += 1
                AcLocationID = dr("AcLocationID").ToString
                lblProgress.Text = String.Format("Getting data for location: {0} [{1}/{2} Locations]", AcLocationID, rowCount.ToString("n0"), TotalCount.ToString("n0"))
                DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1
                ' Keeps the label and progress bar responsive while this loop runs on the UI
                ' thread.
                Application.DoEvents()

                Dim myparam(1) As String
                myparam(0) = AcLocationID
                Dim myCred As System.Net.CredentialCache = New System.Net.CredentialCache()
                ' Fresh Basic credentials for ServiceUrl are attached to the proxy ahead of every
                ' location's call.
                Dim myNetCred As System.Net.NetworkCredential = New System.Net.NetworkCredential(ServiceUsername, ServicePassword_Decrypted)
                myCred.Add(New System.Uri(ServiceUrl), "Basic", myNetCred)
                oWS.Credentials = myCred
                ' Dates go out as 14-digit yyyyMMddHHmmss strings with mode "DELTA"; the BAPI
                ' messages and stock rows are returned through the last two arguments.
                oWS.SI_SOH_ECOMM_Sync_Out(DateFrom.ToString("yyyyMMddHHmmss"), DateTo.ToString("yyyyMMddHHmmss"), "DELTA", AcLocationID, BAPIRETURNs, ZOMS_S_STOCKONHAND_ECOMMs)
                If Not ZOMS_S_STOCKONHAND_ECOMMs Is Nothing Then
                    Dim dtItems As DataTable = ToDataTable(ZOMS_S_STOCKONHAND_ECOMMs.ToList())

                    Dim ResI As Integer

                    With dtItems
                        ' Column lookup by name falls back to case-insensitive matching, so these
                        ' names reach the columns made from the proxy properties even where casing
                        ' differs.
                        .Columns("ArticleCode").ColumnName = "AcStockID"
                        .Columns("UOM").ColumnName = "AcStockUOMID"
                        .Columns("MMSTA").ColumnName = "Status"
                        .Columns("QUANTITY").ColumnName = "Quantity"
                        Dim c3 As New DataColumn("AcLocationID", GetType(String))
                        ' The default value stamps the current location onto the returned rows.
                        c3.DefaultValue = AcLocationID
                        .Columns.Add(c3)
                        If .Columns.IndexOf("ARTICLECODE_EXT") >= 0 Then
                            .Columns.Remove("ARTICLECODE_EXT")
                        End If
                    End With

                    ' Same as the dtItems row count, because ToDataTable makes one row per item.
                    ResI = ZOMS_S_STOCKONHAND_ECOMMs.Length

                    ' Resetting the shared staging table keeps rows from the prior location out of
                    ' this location's save.
                    oSAP.dtAcCARArticleLocationBalance.Clear()
                    oSAP.dtAcCARArticleLocationBalance.AcceptChanges()

                    ' When the service returns an empty array, nothing is saved or task-logged for
                    ' the location.
                    If dtItems.Rows.Count > 0 Then
                        '31/01/2023 : BEGIN Change : Add empty or null also as statusnot('')
                        If Not IsDBNull(dtItems.Rows(0)("AcStockID")) Then
                            ' Statuses other than 01–05, blanks and nulls alike, are set to "05":
                            ' "09" becomes "05", while "01" is left alone.
                            For Each dr1 As DataRow In dtItems.Select("Status NOT IN ('01','02','03','04','05') OR Status IS NULL")
                                dr1("Status") = "05"
                            Next
                            dtItems.AcceptChanges()
                            '31/01/2023 : END
                            With oSAP.dtAcCARArticleLocationBalance
                                ' Company, UOM "EA" and location defaults are set before Merge
                                ' copies dtItems into the staging table by column name;
                                ' QuantitySpecified is then dropped from the staging table so it
                                ' is not saved.
                                .Columns("AcCompanyID").DefaultValue = AcCompanyID
                                .Columns("AcStockUOMID").DefaultValue = "EA"
                                .Columns("AcLocationID").DefaultValue = AcLocationID
                                .Merge(dtItems)
                                .Columns.Remove("QuantitySpecified")
                            End With

                            '****save to database*****
                            lblProgress.Text = String.Format("Total records to be saved to database (AcCARArticleLocationBalance): {0} (Location: {1}) [{2}/{3} Locations]", ResI.ToString("n0"), AcLocationID, rowCount.ToString("n0"), TotalCount.ToString("n0"))
                            DoAddLog(lblProgress.Text)
                            Application.DoEvents()
                            Dim ErrMessage As String = String.Empty

                            ' Throwing here stops every remaining location and the Magento step;
                            ' the catch records this location with the error.
                            If oSAP.DoSaveToDatabase_AcCARArticleLocationBalance(AcLocationID, ErrMessage) = False Then
                                Throw New Exception(ErrMessage)
                            End If

                            ' Fetched and saved counts are both the array length.
                            AddToTaskLog(TaskLogTime, SeqNo, AcLocationID, ResI, ResI)

                        Else

                            ' A first row without a stock ID counts as a no-data reply: the first
                            ' BAPIRETURN message is logged and written to the task log with zero
                            ' counts.
                            lblProgress.Text = String.Format("Total records to be saved to database (AcCARArticleLocationBalance): {0} (Location: {1}) [{2}/{3} Locations]", "0", AcLocationID, rowCount.ToString("n0"), TotalCount.ToString("n0"))

                            DoAddLog(BAPIRETURNs(0).MESSAGE)
                            DoAddLog(lblProgress.Text)
                            Application.DoEvents()

                            AddToTaskLog(TaskLogTime, SeqNo, AcLocationID, 0, 0, 0, BAPIRETURNs(0).MESSAGE)

                        End If

                    End If
                Else
                    ' Null result: a bare task-log entry with time, sequence and location only.
                    AddToTaskLog(TaskLogTime, SeqNo, AcLocationID)


                End If
            Next

            lblProgress.Text = String.Format("Applying new or changes to AcMagentoProductBalanceLocation...")
            DoAddLog(lblProgress.Text)
            Application.DoEvents()
            Dim ErrMessage2 As String = String.Empty

            ' Executes once the loop finishes without error; on failure the message is logged
            ' before being thrown to the catch.
            If oSAP.DoSaveToDatabase_ApplyNewOrChanges_Magento_Quantity(True, ErrMessage2) = False Then
                DoAddLog(ErrMessage2)
                Throw New Exception(ErrMessage2)
            End If

            lblProgress.Text = "Process completed."
            Application.DoEvents()

        Catch ex As Exception
            lblProgress.Text = "Process completed with errors."
            SyncErrorLog.AppendLine(ex.Message)
            ' Holds the location in progress at the failure, empty before the loop starts, or the
            ' final location when the Magento step failed.
            SyncErrorLog.AppendLine(String.Format("Location ID: {0}", AcLocationID))

            Application.DoEvents()
        End Try

    End Sub

    ''' <summary>
    ''' Creates a DataTable named after T, with columns taken from T's public instance properties
    ''' and one row per item. Values are gathered in that same property order, so each array lines
    ''' up with the columns. Nullable properties are unwrapped because DataColumn cannot hold
    ''' Nullable types. A property named exactly "Quantity" becomes Decimal. No items gives an empty
    ''' table with columns.
    ''' </summary>
    Public Shared Function ToDataTable(Of T)(items As List(Of T)) As DataTable
        Dim dataTable As New DataTable(GetType(T).Name)
        Dim Props As System.Reflection.PropertyInfo() = GetType(T).GetProperties(System.Reflection.BindingFlags.[Public] Or System.Reflection.BindingFlags.Instance)
        For Each prop As System.Reflection.PropertyInfo In Props
            'Setting column names as Property names 
            Dim columnType As Type = If(prop.PropertyType.IsGenericType AndAlso prop.PropertyType.GetGenericTypeDefinition() = GetType(Nullable(Of )), Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType)
            If prop.Name = "Quantity" Then
                dataTable.Columns.Add(prop.Name, GetType(Decimal))
            Else
                dataTable.Columns.Add(prop.Name, columnType)
            End If

        Next

        For Each item As T In items

            Dim values As Object() = New Object(Props.Length - 1) {}
            For i As Integer = 0 To Props.Length - 1

                'inserting property values to datatable rows
                '23.08.2018 : destination article code values start with 00, keep the last 8 characters
                If Props(i).Name = "ARTICLECODE" Then
                    ' When the code has 8 or more characters only its last 8 survive, e.g.
                    ' "0000000000ABCD1234" becomes "ABCD1234". Shorter values are stored as is,
                    ' and Nothing ends up as DBNull, the case DoSyncData checks on the first row.
                    Dim LocalStockID As String = Props(i).GetValue(item, Nothing)
                    If Not LocalStockID Is Nothing Then
                        If LocalStockID.Length >= 8 Then
                            LocalStockID = Right(LocalStockID, 8)
                        End If
                    End If
                    values(i) = LocalStockID
                Else
                    values(i) = Props(i).GetValue(item, Nothing)
                End If

            Next
            dataTable.Rows.Add(values)
        Next

        Return dataTable
    End Function

End Class
