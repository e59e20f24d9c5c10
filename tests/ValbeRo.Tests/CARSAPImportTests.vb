Imports System.Collections.Generic
Imports System.Text

''' <summary>
''' The SAP import runs that need no SOAP service: the article delta import through its task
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

End Class
