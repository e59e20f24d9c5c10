Imports System.Collections.Generic
Imports System.Text

''' <summary>
''' The SAP import runs that need no SOAP service: the article delta and site master imports through their task
''' manager, and the characteristic delta import with no edited article, against a scripted
''' database.
''' </summary>
Public Class CARSAPImportTests

    ''' <summary>
    ''' Gives every test the same manager: company C1, project P1 and the PROCESS MANAGER sync user,
    ''' with a fresh error log and real progress controls. Logged requests can then be matched on
    ''' those values. Only the import folder varies by caller.
    ''' </summary>
    Private Shared Function NewManager(paramDb As ScriptedDatabase, paramImportPath As String) As CARSAPTaskManager
        Return New CARSAPTaskManager(JobTestData.NewConnection(paramDb)) With {
            .AcCompanyID = "C1", .AcCARSAPProjectMID = "P1", .SyncBy = "PROCESS MANAGER", .ImportPath = paramImportPath,
            .SyncErrorLog = New StringBuilder, .pbarMaster = New DevExpress.XtraEditors.ProgressBarControl,
            .lblProgress = New DevExpress.XtraEditors.LabelControl}
    End Function

    <Fact>
    Public Sub ArticleDelta_RunsTheDeltaImport()
        Using myDb As New ScriptedDatabase()
            ' With an empty scripted database and a new empty folder, the delta import must still
            ' report success. Only its return value and its process-log request are checked.
            Assert.True(NewManager(myDb, JobTestData.NewFolder()).DoTask_CARING_IMPORT_ARTICLE_DELTA())

            ' Last takes the most recent process-log request, so the check holds even if the run
            ' also logged earlier steps.
            Dim strLog As String = myDb.Requests.Last(Function(r) r.StartsWith("pfSetAcCARSAPProjectTaskAsProcessLog"))
            ' The task ID written with the log ties the run to the article delta task, so a run
            ' logged under another task's ID fails here.
            Assert.Equal("CARING_IMPORT_ARTICLE_DELTA", JobTestData.ValueOf(strLog, "AcCARSAPTaskMID"))
        End Using
    End Sub

    <Fact>
    Public Sub SiteMaster_LogsItsRunUnderTheSiteMasterTask()
        Using myDb As New ScriptedDatabase()
            ' The site master import is given the same empty database and folder and must still
            ' return True.
            Assert.True(NewManager(myDb, JobTestData.NewFolder()).DoTask_CARING_IMPORT_SITE_MASTER())

            Dim strLog As String = myDb.Requests.Last(Function(r) r.StartsWith("pfSetAcCARSAPProjectTaskAsProcessLog"))
            ' The logged task ID must be the site master's own, not a shared or default one.
            Assert.Equal("CARING_IMPORT_SITE_MASTER", JobTestData.ValueOf(strLog, "AcCARSAPTaskMID"))
        End Using
    End Sub

    <Fact>
    Public Sub CharacteristicDelta_FailsWhenTheLastSyncDateOrTheEditedArticlesCannotBeRead()
        Using myDb As New ScriptedDatabase()
            ' Both reads the characteristic delta import makes are scripted to fail, each with its
            ' own message. The log can then show whether the run collected both errors or stopped
            ' at the first.
            myDb.Fail("pfGetAcCARSAPProjectTaskAsLastSyncDateByID", "Last sync date unreadable")
            myDb.Fail("FROM Acvw_AcStockCompany", "Edited articles unreadable")
            ' The task is built directly rather than through NewManager, with the same fixed
            ' company, project and user and its own connection over the scripted database.
            Dim myTask As New CARSAPTaskRun_Import_Article_Characteristic_Delta_QAS With {
                .myDBConnection = JobTestData.NewConnection(myDb), .AcCompanyID = "C1", .AcCARSAPProjectMID = "P1", .SyncBy = "PROCESS MANAGER",
                .pbarMaster = New DevExpress.XtraEditors.ProgressBarControl, .lblProgress = New DevExpress.XtraEditors.LabelControl}

            ' RunProcess gives nothing back to check, so its outcome is read from the last
            ' process-log request.
            myTask.RunProcess(CARSAPTaskBase.SyncTriggerMethodEnum.Manual)

            Dim strLog As String = myDb.Requests.Last(Function(r) r.StartsWith("pfSetAcCARSAPProjectTaskAsProcessLog"))
            ' A run whose reads fail is recorded as Failed, not as a run that found nothing to
            ' import.
            Assert.Equal("Failed", JobTestData.ValueOf(strLog, "SyncStatus"))
            Assert.Contains("Last sync date unreadable", JobTestData.ValueOf(strLog, "SyncLog"))
            ' Both messages must be in SyncLog, so neither failure hides the other.
            Assert.Contains("Edited articles unreadable", JobTestData.ValueOf(strLog, "SyncLog"))
        End Using
    End Sub

    ''' <summary>
    ''' A table of one row with a column for each property of paramType (text, a number, or a
    ''' date by the property's type), then the given name/value pairs set or added.
    ''' </summary>
    Private Shared Function NewRowOf(paramType As Type, ParamArray paramValues As Object()) As DataTable
        ' Every public property of paramType gets a column. Dates get a fixed date, strings empty
        ' text, and any other type the Integer 1 through Convert.ChangeType. So a Decimal property
        ' holds 1D and a Boolean holds True, and each property type must be one Convert can make
        ' from an Integer.
        Dim dtTable As New DataTable
        Dim myRow As New List(Of Object)
        For Each myProperty As Reflection.PropertyInfo In paramType.GetProperties()
            ' For example, a Decimal property gets 1D here, while a String property gets
            ' String.Empty rather than "1".
            Dim myValue As Object = If(myProperty.PropertyType Is GetType(Date), New Date(2026, 1, 15),
                                       If(myProperty.PropertyType Is GetType(String), CObj(String.Empty), Convert.ChangeType(1, myProperty.PropertyType)))
            ' The column's type comes from the value's runtime type, so the value always fits its
            ' column.
            dtTable.Columns.Add(myProperty.Name, myValue.GetType())
            myRow.Add(myValue)
        Next
        ' The single row is added before the overrides, which then write into row 0.
        dtTable.Rows.Add(myRow.ToArray())
        ' paramValues is read as name, value, name, value, and so must have an even length.
        ' ("Operation", "NEW", "AcCARMagentoSalesMID", "S1") makes two assignments.
        For intPair As Integer = 0 To paramValues.Length - 1 Step 2
            ' A name that is not a property gets a new column typed by its value. A name that is a
            ' property keeps its column and is overwritten below.
            If Not dtTable.Columns.Contains(CStr(paramValues(intPair))) Then dtTable.Columns.Add(CStr(paramValues(intPair)), paramValues(intPair + 1).GetType())
            dtTable.Rows(0)(CStr(paramValues(intPair))) = paramValues(intPair + 1)
        Next
        Return dtTable
    End Function

    <Fact>
    Public Sub MagentoSalesPushToPOS_SendsALinesInvoicedRowAmountWithItsCents()
        ' Every request to the local POS endpoint gets the same reply: a document with an empty
        ' DocumentHeader.
        Using myServer As New LocalHttpServer(Function(r) LocalHttpServer.Ok("{""DocumentHeader"":{}}"))
            Using myDb As New ScriptedDatabase()
                ' One new order for the store POS at the local server, its one line invoiced at 12.50.
                myDb.Answer("pfGetAcCARMagentoSalesMReadyPushToPOS", NewRowOf(GetType(SmartPosO2OAPI_CustomerMagentoOrder_DocumentHeader),
                    "Operation", "NEW", "AcCARMagentoSalesMID", "S1", "AcLocationID", "L1", "Reference", "R1", "PosAPIUrl", myServer.BaseUrl, "PosAPIKey", "K1"))
                ' The details call is answered with two tables: the invoiced line and a voucher
                ' table. Clone copies only the voucher table's schema, so it has no rows.
                myDb.Answer("pfGetAcCARMagentoSalesDetailsReadyPushToPOSByDocumentNo",
                            NewRowOf(GetType(SmartPosO2OAPI_CustomerMagentoOrder_DocumentDetails), "MG_Base_Row_Invoiced", 12.5D, "MG_Row_Invoiced", 12.5D),
                            NewRowOf(GetType(SmartPosO2OAPI_CustomerMagentoOrder_DocumentVouchers)).Clone())

                ' The upload task must report success for the one order.
                Assert.True(NewManager(myDb, JobTestData.NewFolder()).DoTask_CARING_UPLOAD_ESTORE_SALES_MAGENTO_QAS())

                ' Single asserts that exactly one request reached the server; the first document
                ' line is taken from its JSON body.
                Dim myLine As Newtonsoft.Json.Linq.JToken = Newtonsoft.Json.Linq.JObject.Parse(myServer.Requests.Single().Body).SelectToken("CustomerMagentoOrder.DocumentDetails[0]")
                ' 12.5 must come back as 12.5, so an amount with cents is not rounded to a whole
                ' number on the way out.
                Assert.Equal(12.5D, myLine.Value(Of Decimal)("MG_Base_Row_Invoiced"))
                Assert.Equal(12.5D, myLine.Value(Of Decimal)("MG_Row_Invoiced"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub LazadaSalesUpload_AnOrderWithoutADateFailsAndTheNextIsStillSent()
        Using myDb As New ScriptedDatabase()
            ' Both orders share these columns. L1 has DBNull as OrderDate and L2 has a date, which
            ' is the only difference that matters.
            Dim strHeader As String = "AcCARLazadaSalesMID,AcLocationID,AcLazadaStoreID,OrderDate,LZD_OrderId,Operation,AcCustomerID,Reference,OrderDateTime,HeaderDiscount,ShippingFee,CommissionAmount,Courier,CourierTracking"
            myDb.Answer("pfGetAcCARLazadaSalesMReadyUpload", JobTestData.NewTable(strHeader,
                New Object() {"L1", "S01", "LZ1", DBNull.Value, "LZD-1", "C", "CUST1", "REF-1", "2026-01-15", 0D, 5D, 1D, "J&T", "T1"},
                New Object() {"L2", "S01", "LZ1", "2026-01-15", "LZD-2", "C", "CUST1", "REF-2", "2026-01-15", 0D, 5D, 1D, "J&T", "T2"}))
            ' Every order reads the same one-line detail table.
            myDb.Answer("pfGetAcCARLazadaSalesDetailsReadyUploadByDocumentNo", JobTestData.NewTable("ItemNo,AcStockID,AcStockUOMID,Quantity,AcLocationID,TotalBeforeDiscount,TotalAfterDiscount,TaxAmount,AcTaxID,CancelReason",
                New Object() {"1", "A1", "EA", 2D, "S01", 20D, 18D, 1D, "SR", ""}))
            Dim myManager As CARSAPTaskManager = NewManager(myDb, JobTestData.NewFolder())
            ' The service is addressed on a local port from JobTestData.FreePort.
            myManager.ServiceUrl = "http://localhost:" & JobTestData.FreePort() & "/"
            myManager.ServiceUsername = "user1"
            ' The password is given in the form the Lazada upload task's own EncryptData produces.
            myManager.ServicePassword = New CARSAPTaskRun_Upload_ESTORE_Sales_Lazada_QAS().EncryptData("pw1")

            ' The run as a whole still returns True although one order fails.
            Assert.True(myManager.DoTask_CARING_UPLOAD_ESTORE_SALES_LAZADA_QAS())

            ' One status update per order is expected, each found by its order ID.
            Dim strStatuses As List(Of String) = myDb.Requests.Where(Function(r) r.StartsWith("pfAcCARLazadaSalesMUpdateSyncStatus")).ToList()
            ' The order without a date is marked FAILED.
            Assert.Equal("FAILED", JobTestData.ValueOf(strStatuses.Single(Function(r) JobTestData.ValueOf(r, "AcCARLazadaSalesMID") = "L1"), "SyncStatus"))
            ' L2 still gets a status update whose request message names its reference, so the
            ' failure of L1 did not end the loop.
            Assert.Contains("REF-2", JobTestData.ValueOf(strStatuses.Single(Function(r) JobTestData.ValueOf(r, "AcCARLazadaSalesMID") = "L2"), "RequestMessageJson"))
        End Using
    End Sub

End Class
