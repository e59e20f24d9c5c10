' Copies supplier creditor control account settings for the parent company from the parent
' database into the company database. DoSyncData looks up the parent company ID and uses it to
' filter the read procedure on the parent connection. Each returned row is then written through a
' second procedure on the target connection, with the company ID replaced by the branch's own ID.
' Errors in the read and write phases are logged to SyncErrorLog with SyncStatus set to Failed,
' and the write phase runs regardless.
Imports System.Linq
Imports DevExpress.XtraEditors
Imports DevExpress.XtraSpreadsheet.Model
Imports FlexCel.Core
Imports Newtonsoft.Json
Imports DevExpress.XtraRichEdit

Public Class SyncAcSupCompanySetting
    Inherits SmartSyncBase

    Public Overrides Sub RunProcess(paramAcDBConnection As AcDBConnection, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        ' Gives SmartSyncBase this sync type's ID before any run.
        AcClientSocketSyncID = AcClientSocketSyncIDEnum.AcSupCompanySetting
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        'Get data from Smart Account Parent
        Dim mySyncDataTable As New DataTable
        ' This call sits outside both Try blocks. An exception from it leaves DoSyncData before
        ' any connection is opened and is not added to SyncErrorLog here.
        Dim strAcCompanyID As String = GetParentCompanyID()

        Dim mySqlConn As New SqlClient.SqlConnection(myDBConnection.ParentDBConnectionString)
        Try
            mySqlConn.Open()
            Using mySqlDataAdapter As New SqlClient.SqlDataAdapter("pfSyncIMSAcSupCompanySettingSelect", mySqlConn)
                mySqlDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                mySqlDataAdapter.SelectCommand.CommandTimeout = 600

                With mySqlDataAdapter.SelectCommand.Parameters
                    .AddWithValue("AcClientSocketID", myDBConnection.AcClientSocketSubCompID)
                    ' Limits the read to settings of the parent company found above.
                    .AddWithValue("AcCompanyID", strAcCompanyID)
                    .AddWithValue("IsUpdateOnly", "Y")
                    .AddWithValue("LastSyncDate", Me.GetLastSyncDateByType)
                End With

                ' If Fill fails, the error is logged and the write phase still runs over whatever
                ' the table holds.
                mySqlDataAdapter.Fill(mySyncDataTable)
            End Using
        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            ' Releases the parent connection before the target connection is opened.
            mySqlConn.Close()
        End Try

        'Sync data into product Company DB 
        Dim mySqlTargetConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

        Try
            ' The opening label and the per-row label below use different wording for the same
            ' work.
            Me.SetProgressText("Sync Supplier Creditor Control Account...")

            Dim intRecNo As Integer = 0
            Dim intNumOfRec As Integer = mySyncDataTable.Rows.Count

            ' The bar maximum is the row count, so each written row fills one step.
            pbarMaster.Properties.Maximum = intNumOfRec
            pbarMaster.Position = 0

            mySqlTargetConn.Open()
            For Each objRow As DataRow In mySyncDataTable.Rows
                intRecNo += 1
                ' With 2 rows the label shows [1 / 2] and then [2 / 2].
                Me.SetProgressText(String.Format("Sync Supplier Trade Creditor Control Account [{0} / {1}]...", intRecNo.ToString, intNumOfRec.ToString))
                pbarMaster.Position += 1
                Application.DoEvents()

                ' Each row gets its own command on the single open target connection and no
                ' transaction, so earlier rows persist if a later one fails.
                Using mySqlCmd As New SqlClient.SqlCommand("pfSyncIMSAcSupCompanySettingAddNewUpdateExists", mySqlTargetConn)
                    mySqlCmd.CommandType = CommandType.StoredProcedure
                    mySqlCmd.CommandTimeout = 600

                    With mySqlCmd.Parameters
                        .AddWithValue("AcSupCompanySettingID", objRow("AcSupCompanySettingID").ToString)
                        .AddWithValue("AcSupplierID", objRow("AcSupplierID").ToString)
                        ' The row's own AcCompanyID is not used. Every written row gets
                        ' myDBConnection.BranchAcCompanyID, so a setting read under the parent
                        ' company is stored under the branch.
                        .AddWithValue("AcCompanyID", myDBConnection.BranchAcCompanyID)
                        .AddWithValue("AccountNoTradeCreditorControl", objRow("AccountNoTradeCreditorControl").ToString)
                        ' Null account numbers are sent as empty strings, because ToString maps
                        ' DBNull to empty.
                        .AddWithValue("AccountNoTradeCreditorBadDebtControl", objRow("AccountNoTradeCreditorBadDebtControl").ToString)
                        .AddWithValue("CreateBy", objRow("CreateBy").ToString)
                        ' A DBNull in either date or in Stamp makes Convert throw, which ends the
                        ' loop at that row.
                        .AddWithValue("CreateDate", Convert.ToDateTime(objRow("CreateDate")))
                        .AddWithValue("EditBy", objRow("EditBy").ToString)
                        .AddWithValue("EditDate", Convert.ToDateTime(objRow("EditDate")))
                        .AddWithValue("Stamp", Convert.ToInt32(objRow("Stamp")))
                    End With
                    mySqlCmd.ExecuteNonQuery()
                End Using
            Next
        Catch ex As Exception
            ' Because the Try covers the whole loop, the rows after a failing one are not written.
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            mySqlTargetConn.Close()
        End Try
    End Sub

End Class
