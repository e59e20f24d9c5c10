''' <summary>
''' Copies currencies and their rates from the accounting system's Currency table, read through the
''' late-bound COM server, into the local SQL Server database. DoSyncData reads all currencies
''' ordered by Code over one shared SqlConnection, converts the two rates to Decimal, and for each
''' row calls pfSyncSQLAccAcCurrencyAddNewUpdateExists with code, description, symbol, rates and a
''' fixed user ID. Progress text and pbarMaster count rows, and any error sets SyncStatus to Failed
''' and is appended to SyncErrorLog rather than thrown.
''' </summary>
Public Class SQLAccountingTaskRun_Download_Currency
    Inherits SQLAccountingTaskBase

    Public Overrides Sub RunProcess(ByRef paramComServer As Object,
                                    ByVal paramSyncTriggerMethod As SQLAccountingTaskBase.SyncTriggerMethodEnum)

        MyBase.RunProcess(paramComServer, paramSyncTriggerMethod)

    End Sub

    Public Sub New()
        ' Tags the instance with its task enum member; each download class sets a different member
        ' here.
        AcSQLAccTaskID = SQLAccountingTaskEnum.SQLACC_DOWNLOAD_CURRENCY

    End Sub

    Protected Overrides Sub DoSyncData()
        ' The base step runs before the connection is opened or any currency is read.
        MyBase.DoSyncData()

        Dim strSQLAccountingSQL As String
        strSQLAccountingSQL = "SELECT Code, Description, Symbol, BuyingRate, SellingRate FROM Currency ORDER BY Code"
        Dim xRecordSet As Object = Nothing

        SetProgressText("Download Currency...")

        Dim dbConnection As New System.Data.SqlClient.SqlConnection(myDBConnection.DBConnectionString)


        Try
            dbConnection.Open()

            xRecordSet = MyComServer.DBManager.NewDataSet(strSQLAccountingSQL)

            Dim lRecNo As Integer = 0
            ' With 3 currencies the bar maximum is 3 and Position ends at 3.
            Dim lRecTotal As Integer = xRecordSet.RecordCount
            pbarMaster.Properties.Maximum = lRecTotal
            pbarMaster.Position = 0

            ' Re-enabled in Finally, as long as NewDataSet returned a data set.
            xRecordSet.DisableControls()

            xRecordSet.First()
            Do While Not xRecordSet.eof
                lRecNo = lRecNo + 1
                SetProgressText(String.Format("Download Currency [{0} / {1}]...", lRecNo.ToString, lRecTotal.ToString))
                pbarMaster.Position += 1
                Application.DoEvents()

                Dim strAcID As String = xRecordSet.FindField("Code").AsString
                Dim strAcName As String = xRecordSet.FindField("Description").AsString
                Dim strAcSymbol As String = xRecordSet.FindField("Symbol").AsString
                ' These conversions sit outside the inner Try, so a value that cannot become
                ' Decimal ends the whole loop through the outer handler instead of skipping one
                ' row.
                Dim decBuyingRate As Decimal = xRecordSet.FindField("BuyingRate").Value 'This should be Bank Buy Rate in DynaMod
                Dim decSellingRate As Decimal = xRecordSet.FindField("SellingRate").Value 'This should be Bank Sell Rate in DynaMod

                ' A failed call marks the sync Failed and logs the message, but later currencies
                ' are still sent.
                Try
                    Using objCmd As New System.Data.SqlClient.SqlCommand("pfSyncSQLAccAcCurrencyAddNewUpdateExists", dbConnection)
                        With objCmd
                            .CommandType = CommandType.StoredProcedure
                            ' 600 seconds per procedure call.
                            .CommandTimeout = 10 * 60
                            With .Parameters
                                .AddWithValue("AcCurrencyID", strAcID)
                                .AddWithValue("AcCurrencyDesc", strAcName)
                                .AddWithValue("CurrencySymbol", strAcSymbol)
                                ' The buying rate is sent twice, as CurrencyRate and as
                                ' BankBuyRate: BuyingRate 4.2 and SellingRate 4.4 give
                                ' CurrencyRate 4.2, BankBuyRate 4.2 and BankSellRate 4.4.
                                .AddWithValue("CurrencyRate", decBuyingRate)
                                .AddWithValue("BankBuyRate", decBuyingRate)
                                .AddWithValue("BankSellRate", decSellingRate)
                                .AddWithValue("AcUserID", "SMART")
                            End With
                            .ExecuteNonQuery()
                        End With
                    End Using 'objCmd

                Catch ex As Exception
                    SyncStatus = SyncStatusEnum.Failed
                    SyncErrorLog.AppendLine(ex.Message)
                End Try

                ' Runs after a failed call too, because it is outside the inner Try.
                xRecordSet.Next()
            Loop

        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)

        Finally
            ' Closing the connection first does not affect the data set, which comes from the COM
            ' server.
            dbConnection.Close()
            If xRecordSet IsNot Nothing Then
                xRecordSet.EnableControls()
            End If

        End Try

    End Sub

End Class
