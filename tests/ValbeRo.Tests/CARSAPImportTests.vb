Imports System.Collections.Generic
Imports System.Text

''' <summary>
''' The SAP import runs that need no SOAP service: the article delta and site master imports through their task
''' manager, and the characteristic delta import with no edited article, against a scripted
''' database.
''' </summary>
Public Class CARSAPImportTests

    Private Shared Function NewManager(paramDb As ScriptedDatabase, paramImportPath As String) As CARSAPTaskManager
        Return New CARSAPTaskManager(JobTestData.NewConnection(paramDb)) With {
            .AcCompanyID = "C1", .AcCARSAPProjectMID = "P1", .SyncBy = "PROCESS MANAGER", .ImportPath = paramImportPath,
            .SyncErrorLog = New StringBuilder, .pbarMaster = New DevExpress.XtraEditors.ProgressBarControl,
            .lblProgress = New DevExpress.XtraEditors.LabelControl}
    End Function

    <Fact>
    Public Sub ArticleDelta_RunsTheDeltaImport()
        Using myDb As New ScriptedDatabase()
            Assert.True(NewManager(myDb, JobTestData.NewFolder()).DoTask_CARING_IMPORT_ARTICLE_DELTA())

            Dim strLog As String = myDb.Requests.Last(Function(r) r.StartsWith("pfSetAcCARSAPProjectTaskAsProcessLog"))
            Assert.Equal("CARING_IMPORT_ARTICLE_DELTA", JobTestData.ValueOf(strLog, "AcCARSAPTaskMID"))
        End Using
    End Sub

    <Fact>
    Public Sub SiteMaster_LogsItsRunUnderTheSiteMasterTask()
        Using myDb As New ScriptedDatabase()
            Assert.True(NewManager(myDb, JobTestData.NewFolder()).DoTask_CARING_IMPORT_SITE_MASTER())

            Dim strLog As String = myDb.Requests.Last(Function(r) r.StartsWith("pfSetAcCARSAPProjectTaskAsProcessLog"))
            Assert.Equal("CARING_IMPORT_SITE_MASTER", JobTestData.ValueOf(strLog, "AcCARSAPTaskMID"))
        End Using
    End Sub

    <Fact>
    Public Sub CharacteristicDelta_FailsWhenTheLastSyncDateOrTheEditedArticlesCannotBeRead()
        Using myDb As New ScriptedDatabase()
            myDb.Fail("pfGetAcCARSAPProjectTaskAsLastSyncDateByID", "Last sync date unreadable")
            myDb.Fail("FROM Acvw_AcStockCompany", "Edited articles unreadable")
            Dim myTask As New CARSAPTaskRun_Import_Article_Characteristic_Delta_QAS With {
                .myDBConnection = JobTestData.NewConnection(myDb), .AcCompanyID = "C1", .AcCARSAPProjectMID = "P1", .SyncBy = "PROCESS MANAGER",
                .pbarMaster = New DevExpress.XtraEditors.ProgressBarControl, .lblProgress = New DevExpress.XtraEditors.LabelControl}

            myTask.RunProcess(CARSAPTaskBase.SyncTriggerMethodEnum.Manual)

            Dim strLog As String = myDb.Requests.Last(Function(r) r.StartsWith("pfSetAcCARSAPProjectTaskAsProcessLog"))
            Assert.Equal("Failed", JobTestData.ValueOf(strLog, "SyncStatus"))
            Assert.Contains("Last sync date unreadable", JobTestData.ValueOf(strLog, "SyncLog"))
            Assert.Contains("Edited articles unreadable", JobTestData.ValueOf(strLog, "SyncLog"))
        End Using
    End Sub

    <Fact>
    Public Sub LazadaSalesUpload_AnOrderWithoutADateFailsAndTheNextIsStillSent()
        Using myDb As New ScriptedDatabase()
            Dim strHeader As String = "AcCARLazadaSalesMID,AcLocationID,AcLazadaStoreID,OrderDate,LZD_OrderId,Operation,AcCustomerID,Reference,OrderDateTime,HeaderDiscount,ShippingFee,CommissionAmount,Courier,CourierTracking"
            myDb.Answer("pfGetAcCARLazadaSalesMReadyUpload", JobTestData.NewTable(strHeader,
                New Object() {"L1", "S01", "LZ1", DBNull.Value, "LZD-1", "C", "CUST1", "REF-1", "2026-01-15", 0D, 5D, 1D, "J&T", "T1"},
                New Object() {"L2", "S01", "LZ1", "2026-01-15", "LZD-2", "C", "CUST1", "REF-2", "2026-01-15", 0D, 5D, 1D, "J&T", "T2"}))
            myDb.Answer("pfGetAcCARLazadaSalesDetailsReadyUploadByDocumentNo", JobTestData.NewTable("ItemNo,AcStockID,AcStockUOMID,Quantity,AcLocationID,TotalBeforeDiscount,TotalAfterDiscount,TaxAmount,AcTaxID,CancelReason",
                New Object() {"1", "A1", "EA", 2D, "S01", 20D, 18D, 1D, "SR", ""}))
            Dim myManager As CARSAPTaskManager = NewManager(myDb, JobTestData.NewFolder())
            myManager.ServiceUrl = "http://localhost:" & JobTestData.FreePort() & "/"
            myManager.ServiceUsername = "user1"
            myManager.ServicePassword = New CARSAPTaskRun_Upload_ESTORE_Sales_Lazada_QAS().EncryptData("pw1")

            Assert.True(myManager.DoTask_CARING_UPLOAD_ESTORE_SALES_LAZADA_QAS())

            Dim strStatuses As List(Of String) = myDb.Requests.Where(Function(r) r.StartsWith("pfAcCARLazadaSalesMUpdateSyncStatus")).ToList()
            Assert.Equal("FAILED", JobTestData.ValueOf(strStatuses.Single(Function(r) JobTestData.ValueOf(r, "AcCARLazadaSalesMID") = "L1"), "SyncStatus"))
            Assert.Contains("REF-2", JobTestData.ValueOf(strStatuses.Single(Function(r) JobTestData.ValueOf(r, "AcCARLazadaSalesMID") = "L2"), "RequestMessageJson"))
        End Using
    End Sub

End Class
