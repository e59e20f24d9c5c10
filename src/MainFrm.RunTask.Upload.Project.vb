''' <summary>
''' Copies location rows from the local SQL Server database into Project records of the accounting
''' system, using the COM server's business objects. DoSyncData first fills a table from a stored
''' procedure, filtered by project, task ID and the last sync date. It then looks up each row's
''' Project by Code: a missing one is created as active with its code and description, and an
''' existing one gets only its description changed. A failure in either stage sets SyncStatus to
''' Failed and appends the message to SyncErrorLog. A failure inside the loop stops the rows that
''' remain, while rows already saved stay saved.
''' </summary>
Public Class SQLAccountingTaskRun_Upload_Project
    Inherits SQLAccountingTaskBase
    Public Overrides Sub RunProcess(ByRef paramComServer As Object, ByVal paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramComServer, paramSyncTriggerMethod)
    End Sub
    Public Sub New()
        ' The select below sends this ID as AcSQLAccTaskID, so it has to be set before DoSyncData
        ' runs.
        Me.AcSQLAccTaskID = SQLAccountingTaskEnum.SQLACC_UPLOAD_PROJECT
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim dtSelect As New DataTable
        ' This connection serves only the select, and the Finally block closes it whether or not
        ' the fill succeeds.
        Dim Con As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Try
            Con.Open()
            Using da As New SqlClient.SqlDataAdapter("pfSyncSQLAccAcLocationSelect", Con)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                With da.SelectCommand.Parameters
                    .AddWithValue("AcSQLAccProjectMID", Me.AcSQLAccProjectMID)
                    .AddWithValue("AcSQLAccTaskID", Me.AcSQLAccTaskID)
                    .AddWithValue("IsUpdateOnly", "Y")
                    ' The rows returned depend on the last sync date for this task type, so a run
                    ' picks up only what that date lets the procedure select.
                    .AddWithValue("LastSyncDate", Me.GetLastSyncDateByType())
                End With
                da.Fill(dtSelect)
            End Using
        Catch ex As Exception
            ' After a failed select dtSelect stays empty, so the loop below runs zero times and
            ' the progress bar maximum becomes 0.
            Me.SyncStatus = SyncStatusEnum.Failed
            Me.SyncErrorLog.AppendLine(ex.Message)
        Finally
            Con.Close()
        End Try

        Try
            Call SetProgressText("Upload Project...")
            Dim counter As Integer = 0
            Dim count As Integer = dtSelect.Rows.Count
            pbarMaster.Properties.Maximum = count
            pbarMaster.Position = 0
            For Each dr As DataRow In dtSelect.Rows
                counter += 1
                Me.SetProgressText(String.Format("Upload Project [{0} / {1}]...", counter.ToString(), count.ToString()))
                pbarMaster.Position += 1
                ' Lets the form repaint the progress text and bar during a long loop.
                Application.DoEvents()

                Dim BO = MyComServer.BizObjects.Find("Project")
                Dim cds = BO.DataSets.Find("MainDataSet")

                Dim strCode As String = dr("AcLocationID").ToString
                Dim strLocationDesc As String = dr("AcLocationDesc").ToString()

                ' FindKeyByRef returns DBNull when no Project has this code, which chooses between
                ' creating and editing.
                Dim key As Object = BO.FindKeyByRef("Code", strCode)
                If IsDBNull(key) Then
                    BO.[New]()
                    cds.FindField("Code").value = strCode
                    cds.FindField("Description").value = strLocationDesc
                    cds.FindField("IsActive").value = "T"
                Else
                    ' Loading by key and then calling Edit changes only Description, so IsActive
                    ' keeps its current value.
                    BO.Params.Find("Code").Value = key

                    BO.Open()
                    BO.Edit
                    cds.FindField("Description").value = strLocationDesc
                End If

                ' Save commits either the new record or the edit, and close releases the object
                ' before the next row.
                BO.Save()
                BO.close()

            Next
        Catch ex As Exception
            Me.SyncStatus = SyncStatusEnum.Failed
            Me.SyncErrorLog.AppendLine(ex.Message)
        End Try
    End Sub

End Class
