' Pushes salesman rows from the local SQL Server database into the accounting system's Agent
' business object. DoSyncData first fills a DataTable from a stored procedure, using the project,
' this task's ID, an update-only flag and the base class's last sync date. It closes the
' connection before any COM work starts. It then looks each salesman code up with FindKeyByRef: a
' DBNull key creates a new Agent, and any other key opens and edits the existing one. Both paths
' end in Save and close. A failure in either phase is logged and marks the sync as failed.
Imports Atp.Smtp
Imports SmartEInvoiceRestClient.EinvoiceMSICService
Imports SmartEInvoiceRestClient.EinvoiceCountryService
Imports SmartEInvoiceRestClient.EinvoiceStateService
Imports SmartEInvoiceRestClient.EinvoiceClassificationCodeService
Imports SmartEInvoiceRestClient.EinvoiceExportSubmissionCsvService
Imports SmartEInvoiceRestClient.Enums
Imports mshtml
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Net.Mail
Imports System.Web.UI
Imports CsvHelper
Imports Newtonsoft.Json
Imports SmartEInvoiceRestClient
Imports DevExpress.Office.PInvoke.NativeMethods

Public Class SQLAccountingTaskRun_Upload_Agent
    Inherits SQLAccountingTaskBase
#Region "Constructor"
    Public Overrides Sub RunProcess(ByRef paramComServer As Object, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramComServer, paramSyncTriggerMethod)

    End Sub
    Sub New()
        MyBase.New()
        ' Passed as AcSQLAccTaskID to the select procedure below, next to AcSQLAccProjectMID.
        AcSQLAccTaskID = SQLAccountingTaskEnum.SQLACC_UPLOAD_AGENT
    End Sub
#End Region

    Protected Overrides Sub DoSyncData()

        MyBase.DoSyncData()

        Dim vProjectDataDetail As DataTable
        vProjectDataDetail = New DataTable

        ' The connection lives only for the Fill and is closed in Finally, so the COM loop below
        ' runs without it.
        Dim DBCon As New SqlConnection(myDBConnection.DBConnectionString)
        Try
            DBCon.Open()
            Using vDataAdapter = New SqlDataAdapter("pfSyncSQLAccAcSalesmanSelect", DBCon)
                With vDataAdapter
                    .SelectCommand.CommandType = CommandType.StoredProcedure
                    .SelectCommand.CommandTimeout = 600
                    With .SelectCommand.Parameters
                        .AddWithValue("AcSQLAccProjectMID", AcSQLAccProjectMID)
                        .AddWithValue("AcSQLAccTaskID", AcSQLAccTaskID)
                        .AddWithValue("IsUpdateOnly", "Y")
                        ' The procedure receives the update-only flag and the cutoff from
                        ' GetLastSyncDateByType, and the procedure decides which rows come back.
                        .AddWithValue("LastSyncDate", GetLastSyncDateByType())
                    End With
                    .Fill(vProjectDataDetail)
                End With
            End Using

        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)

        Finally
            DBCon.Close()

        End Try

        ' This phase runs even if the Fill failed; the table is then empty, Maximum is 0 and
        ' nothing is uploaded.
        Try
            SetProgressText("Upload Salesman...")

            Dim vCurRow As Integer = 0
            Dim vTotalNoOfRec As Integer
            vTotalNoOfRec = vProjectDataDetail.Rows.Count

            pbarMaster.Properties.Maximum = vTotalNoOfRec
            pbarMaster.Position = 0

            For Each vProjectDRDetail As DataRow In vProjectDataDetail.Rows

                vCurRow = vCurRow + 1

                SetProgressText(String.Format("Upload Salesman [{0} / {1}]...", vCurRow.ToString, vTotalNoOfRec.ToString))

                pbarMaster.Position += 1
                System.Windows.Forms.Application.DoEvents()

                ' The Agent object and its MainDataSet are looked up again on every row.
                Dim AgentBizObj = MyComServer.BizObjects.Find("Agent")
                Dim AgentDataSet = AgentBizObj.DataSets.Find("MainDataSet")

                Dim vCode As String = vProjectDRDetail.Item("AcSalesmanID").ToString
                Dim vDescription As String = vProjectDRDetail.Item("AcSalesmanName").ToString
                Dim vActive As String = vProjectDRDetail.Item("Active").ToString

                Dim vKey = AgentBizObj.FindKeyByRef("Code", vCode)

                ' The code treats a DBNull key as "no agent with this Code", so it creates the
                ' record instead of editing one.
                If IsDBNull(vKey) Then
                    AgentBizObj.[New]()
                    AgentDataSet.FindField("Code").value = vCode
                    AgentDataSet.FindField("Description").value = vDescription
                    ' Equals is case-sensitive, so only "Y" gives "T"; "y", "N" or an empty string
                    ' from a DBNull column all give "F".
                    If vActive.Equals("Y") Then
                        AgentDataSet.FindField("IsActive").value = "T"
                    Else
                        AgentDataSet.FindField("IsActive").value = "F"
                    End If
                Else
                    ' The found key goes into the Code parameter before Open and Edit, and Code
                    ' itself is not rewritten, only Description and IsActive.
                    AgentBizObj.Params.Find("Code").Value = vKey
                    AgentBizObj.Open
                    AgentBizObj.Edit
                    AgentDataSet.FindField("Description").value = vDescription
                    If vActive.Equals("Y") Then
                        AgentDataSet.FindField("IsActive").value = "T"
                    Else
                        AgentDataSet.FindField("IsActive").value = "F"
                    End If
                End If

                ' Save and close run for both new and edited agents before the next row is read.
                AgentBizObj.Save
                AgentBizObj.close

            Next

        Catch ex As Exception
            ' An error on any row leaves the For Each, so the rows after it are not uploaded in
            ' this run.
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)

        End Try

    End Sub
End Class
