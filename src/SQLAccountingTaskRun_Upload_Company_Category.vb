' Reads customer groups from the local SQL database and writes each one into the accounting
' server's CompanyCategory business object. A group whose code is not found there is created, and
' an existing one has its description updated. DoSyncData first fills a DataTable through a stored
' procedure, then walks the rows while updating a progress bar and text. An error in either phase
' sets SyncStatus to Failed and appends the message to SyncErrorLog instead of being rethrown.
Imports System.Data.SqlClient
Imports GalsarobDLL
Imports DevExpress.XtraEditors

Public Class SQLAccountingTaskRun_Upload_Company_Category
    Inherits SQLAccountingTaskBase
    Public Overrides Sub RunProcess(ByRef paramComServer As Object, ByVal paramSyncTriggerMethod As SQLAccountingTaskBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramComServer, paramSyncTriggerMethod)
    End Sub
    Sub New()
        ' The task ID set here is later passed to the stored procedure as AcSQLAccTaskID.
        Me.AcSQLAccTaskID = SQLAccountingTaskEnum.SQLACC_UPLOAD_COMPANY_CATEGORY
    End Sub
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim DT_Item As New DataTable
        Dim Conn As New SqlConnection(myDBConnection.DBConnectionString)
        Try
            Conn.Open()

            Using da As New SqlDataAdapter("pfSyncSQLAccAcCusGroupSelect", Conn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                ' The timeout is in seconds, so the query may run for up to ten minutes.
                da.SelectCommand.CommandTimeout = 600

                With da.SelectCommand.Parameters
                    .AddWithValue("AcSQLAccProjectMID", Me.AcSQLAccProjectMID)
                    .AddWithValue("AcSQLAccTaskID", Me.AcSQLAccTaskID)
                    .AddWithValue("IsUpdateOnly", "Y")
                    .AddWithValue("LastSyncDate", Me.GetLastSyncDateByType)
                End With
                ' If opening or filling fails, DT_Item stays empty, so the upload loop below runs
                ' zero times and the progress bar maximum becomes 0.
                da.Fill(DT_Item)
            End Using
        Catch ex As Exception
            Me.SyncStatus = SyncStatusEnum.Failed
            Me.SyncErrorLog.AppendLine(ex.Message)
        Finally
            Conn.Close()
        End Try


        Try
            SetProgressText("Upload Company Category...")

            Dim runningNo As Integer = 0
            Dim max As Integer = DT_Item.Rows.Count

            Me.pbarMaster.Properties.Maximum = max
            Me.pbarMaster.Position = 0


            For Each r As DataRow In DT_Item.Rows
                runningNo += 1

                SetProgressText(String.Format("Upload Company Category [{0} / {1}]...", runningNo.ToString, max.ToString))
                Me.pbarMaster.Position += 1
                Application.DoEvents()


                Dim BizObjects = MyComServer.BizObjects
                Dim BizObj = BizObjects.Find("CompanyCategory")
                Dim BizDataSet = BizObj.DataSets.Find("MainDataSet")

                Dim AcCusGroupID As String = r("AcCusGroupID").ToString
                Dim AcCusGroupDesc As String = r("AcCusGroupDesc").ToString

                ' A DBNull result is taken to mean that no category with this code exists yet.
                Dim valObj As Object = BizObj.FindKeyByRef("Code", AcCusGroupID)

                If IsDBNull(valObj) Then
                    BizObj.[New]()
                    BizDataSet.FindField("Code").value = AcCusGroupID
                    BizDataSet.FindField("Description").value = AcCusGroupDesc
                    BizDataSet.FindField("IsActive").value = "T"
                Else
                    ' For an existing record, the key is loaded through the Code parameter, then
                    ' opened and put into edit mode. Only Description is overwritten, so Code and
                    ' IsActive keep their stored values.
                    BizObj.Params.Find("Code").Value = valObj
                    BizObj.Open()
                    BizObj.Edit()

                    BizDataSet.FindField("Description").value = AcCusGroupDesc
                End If

                BizObj.Save()
                BizObj.close()


            Next

            '/// End : Upload 
        Catch ex As Exception
            ' Because the loop sits inside this Try, an exception on one row stops all remaining
            ' rows, while rows already saved stay saved.
            Me.SyncStatus = SyncStatusEnum.Failed
            Me.SyncErrorLog.AppendLine(ex.Message)
        End Try

    End Sub

End Class
