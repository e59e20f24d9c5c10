' Pushes area rows from the local SQL Server database into the accounting system's Area business
' object. DoSyncData fills a DataTable from a stored procedure, using the project, this task's ID,
' an update-only flag and the last sync date, and closes the connection in Finally. It then walks
' the rows and looks each area code up with FindKeyByRef. A DBNull key creates a new active Area,
' and any other key opens the existing one and changes only its description. Each record is saved
' and closed, and a failure in either phase is logged and marks the sync as failed.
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

Public Class SQLAccountingTaskRun_Upload_Area
    Inherits SQLAccountingTaskBase
#Region "Constructor"
    Public Overrides Sub RunProcess(ByRef paramComServer As Object, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramComServer, paramSyncTriggerMethod)

    End Sub
    Sub New()
        MyBase.New()
        AcSQLAccTaskID = SQLAccountingTaskEnum.SQLACC_UPLOAD_AREA
    End Sub
#End Region

    Protected Overrides Sub DoSyncData()

        MyBase.DoSyncData()

        Dim vAcAreaDataDetail As DataTable
        vAcAreaDataDetail = New DataTable

        ' Used only for the Fill and closed in Finally before any COM calls.
        Dim DBCon As New SqlConnection(myDBConnection.DBConnectionString)
        Try
            DBCon.Open()
            Using vDataAdapter = New SqlDataAdapter("pfSyncSQLAccAcAreaSelect", DBCon)
                With vDataAdapter
                    .SelectCommand.CommandType = CommandType.StoredProcedure
                    .SelectCommand.CommandTimeout = 600
                    With .SelectCommand.Parameters
                        .AddWithValue("AcSQLAccProjectMID", AcSQLAccProjectMID)
                        .AddWithValue("AcSQLAccTaskID", AcSQLAccTaskID)
                        .AddWithValue("IsUpdateOnly", "Y")
                        ' The last sync date and the "Y" flag go to the procedure, and the
                        ' procedure chooses which areas are returned.
                        .AddWithValue("LastSyncDate", GetLastSyncDateByType())
                    End With
                    .Fill(vAcAreaDataDetail)
                End With
            End Using

        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)

        Finally
            DBCon.Close()

        End Try

        ' If the Fill failed, the table is still the empty one created above, so the loop does
        ' nothing and the progress maximum is 0.
        Try
            SetProgressText("Upload Area...")

            Dim vCurRow As Integer = 0
            Dim vTotalNoOfRec As Integer
            vTotalNoOfRec = vAcAreaDataDetail.Rows.Count

            pbarMaster.Properties.Maximum = vTotalNoOfRec
            pbarMaster.Position = 0

            For Each vProjectDRDetail As DataRow In vAcAreaDataDetail.Rows

                vCurRow = vCurRow + 1

                SetProgressText(String.Format("Upload Area [{0} / {1}]...", vCurRow.ToString, vTotalNoOfRec.ToString))

                pbarMaster.Position += 1
                System.Windows.Forms.Application.DoEvents()

                ' The Area object and its MainDataSet are fetched again for every row.
                Dim AreaBizObj = MyComServer.BizObjects.Find("Area")
                Dim AreaDataSet = AreaBizObj.DataSets.Find("MainDataSet")

                Dim vCode As String = vProjectDRDetail.Item("AcAreaID").ToString
                Dim vDescription As String = vProjectDRDetail.Item("AcAreaDesc").ToString

                Dim vKey = AreaBizObj.FindKeyByRef("Code", vCode)

                ' A DBNull key means no Area has this Code, so a new record is created.
                If IsDBNull(vKey) Then
                    AreaBizObj.[New]()
                    AreaDataSet.FindField("Code").value = vCode
                    AreaDataSet.FindField("Description").value = vDescription
                    ' New areas are always marked active, because the select result gives no
                    ' active flag to copy here.
                    AreaDataSet.FindField("IsActive").value = "T"
                Else
                    ' Existing areas keep their Code and IsActive, and only Description is
                    ' overwritten.
                    AreaBizObj.Params.Find("Code").Value = vKey
                    AreaBizObj.Open
                    AreaBizObj.Edit
                    AreaDataSet.FindField("Description").value = vDescription
                End If

                ' Save and close run for both branches, one record at a time.
                AreaBizObj.Save
                AreaBizObj.close

            Next

        Catch ex As Exception
            ' An error on any row ends the loop, and the areas after it wait for a later run.
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)

        End Try

    End Sub
End Class
