' Copies supplier master records from the parent database into the company database. RunProcess
' defers to SmartSyncBase, which calls the overridden DoSyncData. DoSyncData reads rows through a
' stored procedure on the parent connection, then sends each row's columns, one by one, as
' parameters to a second procedure on the target connection. The read and the write each catch
' their own errors, set SyncStatus to Failed and append to SyncErrorLog. The write still runs
' after a failed read, over whatever rows the table holds.
Imports System.Linq
Imports DevExpress.XtraEditors
Imports DevExpress.XtraSpreadsheet.Model
Imports FlexCel.Core
Imports Newtonsoft.Json
Imports DevExpress.XtraRichEdit

Public Class SyncAcSupplier
    Inherits SmartSyncBase

    Public Overrides Sub RunProcess(paramAcDBConnection As AcDBConnection, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        ' The constructor sets the sync ID so SmartSyncBase knows this sync type before RunProcess
        ' is called.
        AcClientSocketSyncID = AcClientSocketSyncIDEnum.Supplier
    End Sub

    Protected Overrides Sub DoSyncData()
        ' The inherited step runs before this override reads anything.
        MyBase.DoSyncData()

        'Get data from Smart Account Parent
        Dim mySyncDataTable As New DataTable
        ' The read uses the parent connection string; the write below uses the company connection
        ' string. The two connections are never open at once.
        Dim mySqlConn As New SqlClient.SqlConnection(myDBConnection.ParentDBConnectionString)
        Try
            mySqlConn.Open()
            Using mySqlDataAdapter As New SqlClient.SqlDataAdapter("pfSyncIMSAcSupplierSelect", mySqlConn)
                mySqlDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                ' Allows up to ten minutes for the supplier read.
                mySqlDataAdapter.SelectCommand.CommandTimeout = 600

                With mySqlDataAdapter.SelectCommand.Parameters
                    .AddWithValue("AcClientSocketID", myDBConnection.AcClientSocketSubCompID)
                    .AddWithValue("IsUpdateOnly", "Y")
                    ' The base class supplies this date per sync type. IsUpdateOnly and the client
                    ' socket ID are the same on every run.
                    .AddWithValue("LastSyncDate", Me.GetLastSyncDateByType)
                End With

                ' If this throws, the logged error leaves the table possibly empty, and the write
                ' loop then runs zero times.
                mySqlDataAdapter.Fill(mySyncDataTable)
            End Using
        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            ' The Finally closes the parent connection even when Open failed.
            mySqlConn.Close()
        End Try

        'Sync data into product Company DB 
        Dim mySqlTargetConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

        Try
            Me.SetProgressText("Sync Supplier...")

            Dim intRecNo As Integer = 0
            Dim intNumOfRec As Integer = mySyncDataTable.Rows.Count

            ' The bar's maximum matches the row count, and it reaches the end with the last
            ' supplier.
            pbarMaster.Properties.Maximum = intNumOfRec
            pbarMaster.Position = 0

            mySqlTargetConn.Open()
            For Each objRow As DataRow In mySyncDataTable.Rows
                intRecNo += 1
                ' With 250 suppliers the label moves from [1 / 250] to [250 / 250], one step per
                ' row.
                Me.SetProgressText(String.Format("Sync Supplier [{0} / {1}]...", intRecNo.ToString, intNumOfRec.ToString))
                pbarMaster.Position += 1
                ' Lets the window repaint and respond between suppliers, since the loop holds the
                ' calling thread.
                Application.DoEvents()

                ' A fresh command per supplier shares the one open target connection. There is no
                ' transaction, so suppliers already written stay written if a later one fails.
                Using mySqlCmd As New SqlClient.SqlCommand("pfSyncIMSAcSupplierAddNewUpdateExists", mySqlTargetConn)
                    mySqlCmd.CommandType = CommandType.StoredProcedure
                    mySqlCmd.CommandTimeout = 600

                    With mySqlCmd.Parameters
                        ' Every column except the two dates and Stamp is sent as its ToString
                        ' text, and DBNull becomes an empty string. The parameter names here must
                        ' match the target procedure's parameters, so adding a column means adding
                        ' a line here too.
                        .AddWithValue("AcSupplierID", objRow("AcSupplierID").ToString)
                        .AddWithValue("AcSupplierName", objRow("AcSupplierName").ToString)
                        .AddWithValue("AcTermID", objRow("AcTermID").ToString)
                        .AddWithValue("AcCurrencyID", objRow("AcCurrencyID").ToString)
                        .AddWithValue("AcSupGroupID", objRow("AcSupGroupID").ToString)
                        .AddWithValue("AcSupUDGroupID", objRow("AcSupUDGroupID").ToString)
                        .AddWithValue("BillingAddress1", objRow("BillingAddress1").ToString)
                        .AddWithValue("BillingAddress2", objRow("BillingAddress2").ToString)
                        .AddWithValue("BillingAddress3", objRow("BillingAddress3").ToString)
                        .AddWithValue("BillingAddress4", objRow("BillingAddress4").ToString)
                        .AddWithValue("BillingTel1", objRow("BillingTel1").ToString)
                        .AddWithValue("BillingTel2", objRow("BillingTel2").ToString)
                        .AddWithValue("BillingFax1", objRow("BillingFax1").ToString)
                        .AddWithValue("BillingFax2", objRow("BillingFax2").ToString)
                        .AddWithValue("BillingPostalCode", objRow("BillingPostalCode").ToString)
                        .AddWithValue("BillingContact1", objRow("BillingContact1").ToString)
                        .AddWithValue("BillingContact2", objRow("BillingContact2").ToString)
                        .AddWithValue("BillingEmail", objRow("BillingEmail").ToString)
                        .AddWithValue("BillingHomePage", objRow("BillingHomePage").ToString)
                        ' Flag columns such as IsActive go as their text form, whatever type the
                        ' DataTable holds them in.
                        .AddWithValue("IsActive", objRow("IsActive").ToString)
                        .AddWithValue("Notes", objRow("Notes").ToString)
                        .AddWithValue("CreateBy", objRow("CreateBy").ToString)
                        ' Convert.ToDateTime throws on DBNull, so a supplier with no CreateDate or
                        ' EditDate stops the loop.
                        .AddWithValue("CreateDate", Convert.ToDateTime(objRow("CreateDate")))
                        .AddWithValue("EditBy", objRow("EditBy").ToString)
                        .AddWithValue("EditDate", Convert.ToDateTime(objRow("EditDate")))
                        ' Convert.ToInt32 also throws on a null Stamp, with the same effect.
                        .AddWithValue("Stamp", Convert.ToInt32(objRow("Stamp")))
                        .AddWithValue("IsGSTRegister", objRow("IsGSTRegister").ToString)
                        .AddWithValue("GSTRegisterNumber", objRow("GSTRegisterNumber").ToString)
                        .AddWithValue("IsGSTSelfBilled", objRow("IsGSTSelfBilled").ToString)
                        .AddWithValue("GSTSelfBilledApprovalNumber", objRow("GSTSelfBilledApprovalNumber").ToString)
                        .AddWithValue("BusinessRegisterNumber", objRow("BusinessRegisterNumber").ToString)
                        .AddWithValue("AcTaxID", objRow("AcTaxID").ToString)
                        .AddWithValue("AcSupplierNickName", objRow("AcSupplierNickName").ToString)
                        .AddWithValue("PurchasePriceIsGSTInclusive", objRow("PurchasePriceIsGSTInclusive").ToString)
                        .AddWithValue("IsPurchaseStockBySKU", objRow("IsPurchaseStockBySKU").ToString)
                        .AddWithValue("BillingBankAccountInfo", objRow("BillingBankAccountInfo").ToString)
                        .AddWithValue("TaxSLTRegistrationNo", objRow("TaxSLTRegistrationNo").ToString)
                        .AddWithValue("TaxSVTRegistrationNo", objRow("TaxSVTRegistrationNo").ToString)
                        .AddWithValue("AcTaxIDSST", objRow("AcTaxIDSST").ToString)
                        .AddWithValue("SSTExemptionCertNumber", objRow("SSTExemptionCertNumber").ToString)
                        ' This is the last column read from the row. A column missing from the
                        ' read result makes the indexer throw for every row, so the read procedure
                        ' and this list must change together.
                        .AddWithValue("FastOrderDataSource", objRow("FastOrderDataSource").ToString)
                    End With
                    ' The procedure's result is not checked; only an exception marks a row as
                    ' failed.
                    mySqlCmd.ExecuteNonQuery()
                End Using
            Next
        Catch ex As Exception
            ' The whole loop sits inside this Try, so the first failing supplier stops all later
            ' ones and only its message is logged.
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            mySqlTargetConn.Close()
        End Try
    End Sub


End Class
