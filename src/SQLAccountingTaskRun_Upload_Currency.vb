' Reads currencies from the local SQL database and pushes each one into the accounting server's
' Currency business object, inserting unknown codes and updating known ones. DoSyncData loads the
' rows through a stored procedure into a DataTable, then loops over them with progress feedback.
' Each row's description, symbol and bank buy and sell rates are mapped onto the server fields. A
' failure in either phase sets SyncStatus to Failed and appends the message to SyncErrorLog
' instead of propagating.
Imports System.Data.SqlClient
Imports GalsarobDLL
Imports DevExpress.XtraEditors

Public Class SQLAccountingTaskRun_Upload_Currency
    Inherits SQLAccountingTaskBase
    Public Overrides Sub RunProcess(ByRef paramComServer As Object, ByVal paramSyncTriggerMethod As SQLAccountingTaskBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramComServer, paramSyncTriggerMethod)
    End Sub
    Sub New()
        ' This ID is passed to the stored procedure below as AcSQLAccTaskID.
        Me.AcSQLAccTaskID = SQLAccountingTaskEnum.SQLACC_UPLOAD_CURRENCY
    End Sub
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim DT_Item As New DataTable
        Dim Conn As New SqlConnection(myDBConnection.DBConnectionString)
        Try
            Conn.Open()

            Using da As New SqlDataAdapter("pfSyncSQLAccAcCurrencySelect", Conn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600

                With da.SelectCommand.Parameters
                    .AddWithValue("AcSQLAccProjectMID", Me.AcSQLAccProjectMID)
                    .AddWithValue("AcSQLAccTaskID", Me.AcSQLAccTaskID)
                    .AddWithValue("IsUpdateOnly", "Y")
                    .AddWithValue("LastSyncDate", Me.GetLastSyncDateByType)
                End With
                ' A failure here leaves DT_Item empty, so the upload loop makes no calls to the
                ' server.
                da.Fill(DT_Item)
            End Using
        Catch ex As Exception
            Me.SyncStatus = SyncStatusEnum.Failed
            Me.SyncErrorLog.AppendLine(ex.Message)
        Finally
            Conn.Close()
        End Try


        Try
            SetProgressText("Upload Currency...")

            Dim runningNo As Integer = 0
            Dim max As Integer = DT_Item.Rows.Count

            Me.pbarMaster.Properties.Maximum = max
            Me.pbarMaster.Position = 0


            For Each r As DataRow In DT_Item.Rows
                runningNo += 1

                ' The position advances before the row is saved, so with 3 rows the text reads [1
                ' / 3], [2 / 3] and [3 / 3] as each row starts.
                SetProgressText(String.Format("Upload Currency [{0} / {1}]...", runningNo.ToString, max.ToString))
                Me.pbarMaster.Position += 1
                Application.DoEvents()


                Dim BizObjects = MyComServer.BizObjects
                ' The business object and its MainDataSet are looked up again on every row. Field
                ' writes go through the dataset, while New, Open, Edit and Save are called on the
                ' object.
                Dim BizObj = BizObjects.Find("Currency")
                Dim BizDataSet = BizObj.DataSets.Find("MainDataSet")

                Dim AcCurrencyID As String = r("AcCurrencyID").ToString
                Dim AcCurrencyDesc As String = r("AcCurrencyDesc").ToString
                Dim AcCurrencySymbol As String = r("CurrencySymbol").ToString
                ' A DBNull rate is not converted; the matching field is left unset on a new record.
                Dim AcCurrencyBuyingRate As Decimal = If(IsDBNull(r("BankBuyRate")), 0D, Convert.ToDecimal(r("BankBuyRate")))
                Dim AcCurrencySellingRate As Decimal = If(IsDBNull(r("BankSellRate")), 0D, Convert.ToDecimal(r("BankSellRate")))

                ' A DBNull key means the code is not on the server yet, which selects the insert
                ' branch.
                Dim valObj As Object = BizObj.FindKeyByRef("Code", AcCurrencyID)

                If IsDBNull(valObj) Then
                    BizObj.[New]()
                    BizDataSet.FindField("Code").value = AcCurrencyID
                    BizDataSet.FindField("Description").value = AcCurrencyDesc
                    BizDataSet.FindField("Symbol").value = AcCurrencySymbol
                    If Not IsDBNull(r("BankBuyRate")) Then BizDataSet.FindField("BuyingRate").value = AcCurrencyBuyingRate
                    If Not IsDBNull(r("BankSellRate")) Then BizDataSet.FindField("SellingRate").value = AcCurrencySellingRate
                    ' Color is set to 0 only when a currency is created.
                    BizDataSet.FindField("Color").value = 0
                Else
                    ' For an existing currency, only Description and Symbol are overwritten. The
                    ' buying rate, selling rate and Color keep their stored values.
                    BizObj.Params.Find("Code").Value = valObj
                    BizObj.Open()
                    BizObj.Edit()

                    BizDataSet.FindField("Description").value = AcCurrencyDesc
                    BizDataSet.FindField("Symbol").value = AcCurrencySymbol
                End If

                BizObj.Save()
                BizObj.close()


            Next

            '/// End : Upload 
        Catch ex As Exception
            ' An exception on any row ends the loop, so later rows are not sent while earlier
            ' saves remain in place.
            Me.SyncStatus = SyncStatusEnum.Failed
            Me.SyncErrorLog.AppendLine(ex.Message)
        End Try

    End Sub

End Class
