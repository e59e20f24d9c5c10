' Fetches every outlet from the Xilnex CompanyInfo API through SmartXilnexManager. It builds a
' single SQL script that deletes this company's AcXilnexOutlet rows and re-adds each outlet
' through a stored procedure, then passes the script to SmartXilnexDataManager to save and
' afterwards to apply. RunProcess only forwards to the base class, and DoSyncData does the work.
' DoSyncData shares AcCompanyID, the progress bar, the progress label and the task and error logs
' with the base class. The steps are strictly ordered: fetch, build the script, save, apply. The
' first failure skips the remaining steps and is only logged by the single Catch.
Imports System.Data.SqlClient
Imports System.Text

Public Class SmartXilnexTaskRun_Import_Outlet
    Inherits SmartXilnexTaskBase

    'mainly this is the own class for this specific Task.

    Private myConnection As SqlConnection = New SqlConnection

    ''' <summary>
    ''' Passes the trigger method to the base implementation unchanged; the outlet-specific work in
    ''' this class lives in the DoSyncData override.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)

        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    ''' <summary>
    ''' Sets the inherited task id so that this instance is tagged as the outlet import task before
    ''' any run.
    ''' </summary>
    Public Sub New()

        AcXilnexTaskMID = SmartXilnexTaskEnum.XILNEX_IMPORT_OUTLET

    End Sub

    ''' <summary>
    ''' The base step runs first. Errors raised anywhere below are caught locally, written to the
    ''' task log and SyncErrorLog, and never rethrown to the caller.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' The start time is captured once, with milliseconds, so the success log entry and the
        ' error log entry share the same start stamp.
        Dim startDT = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim currentCount = 0


        Dim mySmartXilnexStore As SmartXilnexStore = MySmartXilnexStore
        Dim myXilnexMgr As SmartXilnexManager = New SmartXilnexManager(mySmartXilnexStore)

        Dim paramInfo As SmartXilnexStore_CompanyInfoAPI_GetAllCompanyInfo_Params = New SmartXilnexStore_CompanyInfoAPI_GetAllCompanyInfo_Params()
        Dim results As SmartXilnexStore_CompanyInfoAPI_GetAllCompanyInfo_Response = Nothing
        Dim errMsg = String.Empty

        Dim tmpAcCompanyID = AcCompanyID
        ' This fixed user id is sent as AcUserID for every outlet row in the script.
        Dim tmpAcUserID = "PROCESS MANAGER" 'from process manager

        Dim sb As StringBuilder = New StringBuilder
        Dim maxProgressCount = 0

        ' If the API call returns False, its errMsg is thrown below and ends up in the Catch, so
        ' no script is built and the database is not touched.
        Try
            'Do here the rest process
            If myXilnexMgr.DoCompanyInfoAPI_GetAllCompanyInfo(paramInfo, results, errMsg) Then
                ' currentCount counts the API call, not rows, so it is 1 after a successful fetch
                ' and stays 1.
                currentCount = currentCount + 1
                ' A null data or list here throws and is caught. An empty list gives a script of
                ' only BEGIN TRAN, the DELETE and COMMIT, which removes this company's outlets and
                ' adds none.
                maxProgressCount = results.data.companyInfoList.Count
                AddToTaskLog(startDT, currentCount, maxProgressCount, maxProgressCount, 0, errMsg)

                ' The bar is reset to 0 with one step per outlet, so 40 outlets end at position 40
                ' of 40.
                pbarMaster.Position = 0
                pbarMaster.Properties.Maximum = maxProgressCount

                'Delete AcXilnexOutlet
                Dim cmdDelete As New SymeTra("DELETE AcXilnexOutlet WHERE AcCompanyID = @AcCompanyID#s")
                ' The company id is the same value used for every row's AcCompanyID below, so the
                ' delete clears exactly the set that the loop rebuilds.
                cmdDelete.SetParameter("AcCompanyID", tmpAcCompanyID, True)
                ' GenerateScript output is appended as text, and nothing executes yet. The delete
                ' and all the adds sit between one BEGIN TRAN and the COMMIT appended after the
                ' loop.
                sb.AppendLine("BEGIN TRAN")
                sb.AppendLine(cmdDelete.GenerateScript(False))

                'Do Insert New here
                For Each row In results.data.companyInfoList
                    ' The bar advances before the row is processed, and DoEvents lets the form
                    ' repaint during long lists.
                    pbarMaster.Position += 1
                    Application.DoEvents()

                    ' A new command is built per row. Its placeholders must match the SetParameter
                    ' names below one for one, including the two #n numeric ones.
                    Dim cmd As New SymeTra("EXEC pfAcXilnexOutletAddNewUpdateExists @AcXilnexOutletID#s, @AcXilnexOutletDesc#s, @AcCompanyID#s, @Xilnex_PrintedName#s, @Xilnex_PrintedAddress#s, @Xilnex_MainContactEmail#s, @Xilnex_MainContact#s, @Xilnex_MainContactTel#s, @Xilnex_RegistrationNumber#s, @Xilnex_GstRegistrationNumber#s, @Xilnex_OutletType#s, @Xilnex_LocationEntity#s, @Xilnex_OutletLocation#s, @Xilnex_Country#s, @Xilnex_Fax#s, @Xilnex_OutletOwnership#s, @Xilnex_BranchCode#s, @Xilnex_BranchCreatedDate#s, @Xilnex_BranchCompletionDate#s, @Xilnex_BranchCreatedBy#s, @Xilnex_BranchOpeningDate#s, @Xilnex_FinancialDimension#s, @Xilnex_BranchGroup#s, @Xilnex_OwnershipStatus#s, @Xilnex_BranchRental#s, @Xilnex_BranchSize#s, @Xilnex_LocationLatitude#s, @Xilnex_LocationLongitude#s, @Xilnex_WeatherLocation#s, @Xilnex_ProjetCode#s, @Xilnex_AreaCode#s, @Xilnex_IsOutletOperate#s, @Xilnex_DeliveryAddress#s, @Xilnex_DeliveryCity#s, @Xilnex_DeliveryState#s, @Xilnex_DeliveryPostcode#s, @Xilnex_DeliveryCountry#s, @Xilnex_BusinessHour#s, @Xilnex_ByodProfile#s, @Xilnex_CompanyDisplayName#s, @Xilnex_TimeZone#n, @Xilnex_LocationId#s, @Xilnex_LocationName#s, @Xilnex_BusinessOffday#s, @Xilnex_EnableSignalRServiceBus#s, @Xilnex_CompanyLogo#s, @Xilnex_KitchenPreparationTime#n, @AcUserID#s")
                    With cmd
                        'Insert AcXilnexOutlet
                        If row.locationId Is Nothing Then row.locationId = String.Empty
                        If row.locationName Is Nothing Then row.locationName = String.Empty
                        If row.printedName Is Nothing Then row.printedName = String.Empty
                        If row.printedAddress Is Nothing Then row.printedAddress = String.Empty
                        If row.mainContactEmail Is Nothing Then row.mainContactEmail = String.Empty
                        If row.mainContact Is Nothing Then row.mainContact = String.Empty
                        If row.mainContactTel Is Nothing Then row.mainContactTel = String.Empty
                        If row.registrationNumber Is Nothing Then row.registrationNumber = String.Empty
                        If row.gstRegistrationNumber Is Nothing Then row.gstRegistrationNumber = String.Empty
                        If row.outletType Is Nothing Then row.outletType = String.Empty
                        If row.locationEntity Is Nothing Then row.locationEntity = String.Empty
                        If row.outletLocation Is Nothing Then row.outletLocation = String.Empty
                        If row.country Is Nothing Then row.country = String.Empty
                        If row.fax Is Nothing Then row.fax = String.Empty
                        If row.outletOwnership Is Nothing Then row.outletOwnership = String.Empty
                        If row.branchCode Is Nothing Then row.branchCode = String.Empty
                        If row.branchCreatedDate Is Nothing Then row.branchCreatedDate = String.Empty
                        If row.branchCompletionDate Is Nothing Then row.branchCompletionDate = String.Empty
                        If row.branchCreatedBy Is Nothing Then row.branchCreatedBy = String.Empty
                        If row.branchOpeningDate Is Nothing Then row.branchOpeningDate = String.Empty
                        If row.financialDimension Is Nothing Then row.financialDimension = String.Empty
                        If row.branchGroup Is Nothing Then row.branchGroup = String.Empty
                        If row.ownershipStatus Is Nothing Then row.ownershipStatus = String.Empty
                        If row.branchRental Is Nothing Then row.branchRental = String.Empty
                        If row.branchSize Is Nothing Then row.branchSize = String.Empty
                        If row.locationLatitude Is Nothing Then row.locationLatitude = String.Empty
                        If row.locationLongitude Is Nothing Then row.locationLongitude = String.Empty
                        If row.weatherLocation Is Nothing Then row.weatherLocation = String.Empty
                        If row.projetCode Is Nothing Then row.projetCode = String.Empty
                        If row.areaCode Is Nothing Then row.areaCode = String.Empty
                        If row.deliveryAddress Is Nothing Then row.deliveryAddress = String.Empty
                        If row.deliveryCity Is Nothing Then row.deliveryCity = String.Empty
                        If row.deliveryState Is Nothing Then row.deliveryState = String.Empty
                        If row.deliveryPostcode Is Nothing Then row.deliveryPostcode = String.Empty
                        If row.deliveryCountry Is Nothing Then row.deliveryCountry = String.Empty
                        If row.businessHour Is Nothing Then row.businessHour = String.Empty
                        If row.byodProfile Is Nothing Then row.byodProfile = String.Empty
                        If row.companyDisplayName Is Nothing Then row.companyDisplayName = String.Empty
                        ' A missing time zone is sent as 8. Non-numeric text such as an empty
                        ' string would throw FormatException in the conversion below and abort the
                        ' whole run.
                        If row.timeZone Is Nothing Then row.timeZone = "8"
                        If row.locationId Is Nothing Then row.locationId = String.Empty
                        If row.locationName Is Nothing Then row.locationName = String.Empty
                        If row.businessOffday Is Nothing Then row.businessOffday = String.Empty
                        If row.companyLogo Is Nothing Then row.companyLogo = String.Empty
                        If row.isOutletOperate Is Nothing Then row.isOutletOperate = String.Empty
                        If row.enableSignalRServiceBus Is Nothing Then row.enableSignalRServiceBus = String.Empty
                        ' A missing preparation time is sent as 0, and the same numeric conversion
                        ' rule applies as for the time zone.
                        If row.kitchenPreparationTime Is Nothing Then row.kitchenPreparationTime = "0"

                        ' locationId and locationName are each sent twice: as the outlet id and
                        ' description here, and again as Xilnex_LocationId and Xilnex_LocationName
                        ' further down.
                        .SetParameter("AcXilnexOutletID", row.locationId, True)
                        .SetParameter("AcXilnexOutletDesc", row.locationName, True)
                        .SetParameter("AcCompanyID", tmpAcCompanyID, True)
                        .SetParameter("Xilnex_PrintedName", row.printedName, True)
                        .SetParameter("Xilnex_PrintedAddress", row.printedAddress, True)
                        .SetParameter("Xilnex_MainContactEmail", row.mainContactEmail, True)
                        .SetParameter("Xilnex_MainContact", row.mainContact, True)
                        .SetParameter("Xilnex_MainContactTel", row.mainContactTel, True)
                        .SetParameter("Xilnex_RegistrationNumber", row.registrationNumber, True)
                        .SetParameter("Xilnex_GstRegistrationNumber", row.gstRegistrationNumber, True)
                        .SetParameter("Xilnex_OutletType", row.outletType, True)
                        .SetParameter("Xilnex_LocationEntity", row.locationEntity, True)
                        .SetParameter("Xilnex_OutletLocation", row.outletLocation, True)
                        .SetParameter("Xilnex_Country", row.country, True)
                        .SetParameter("Xilnex_Fax", row.fax, True)
                        .SetParameter("Xilnex_OutletOwnership", row.outletOwnership, True)
                        .SetParameter("Xilnex_BranchCode", row.branchCode, True)
                        .SetParameter("Xilnex_BranchCreatedDate", row.branchCreatedDate, True)
                        .SetParameter("Xilnex_BranchCompletionDate", row.branchCompletionDate, True)
                        .SetParameter("Xilnex_BranchCreatedBy", row.branchCreatedBy, True)
                        .SetParameter("Xilnex_BranchOpeningDate", row.branchOpeningDate, True)
                        .SetParameter("Xilnex_FinancialDimension", row.financialDimension, True)
                        .SetParameter("Xilnex_BranchGroup", row.branchGroup, True)
                        .SetParameter("Xilnex_OwnershipStatus", row.ownershipStatus, True)
                        .SetParameter("Xilnex_BranchRental", row.branchRental, True)
                        .SetParameter("Xilnex_BranchSize", row.branchSize, True)
                        .SetParameter("Xilnex_LocationLatitude", row.locationLatitude, True)
                        .SetParameter("Xilnex_LocationLongitude", row.locationLongitude, True)
                        .SetParameter("Xilnex_WeatherLocation", row.weatherLocation, True)
                        .SetParameter("Xilnex_ProjetCode", row.projetCode, True)
                        .SetParameter("Xilnex_AreaCode", row.areaCode, True)
                        ' The check ignores case, so "TRUE" or "True" gives Y, while anything
                        ' else, including "yes", "1" or an empty string, gives N.
                        If row.isOutletOperate.ToLower.Equals("true") Then
                            .SetParameter("Xilnex_IsOutletOperate", "Y", True)
                        Else
                            .SetParameter("Xilnex_IsOutletOperate", "N", True)
                        End If
                        .SetParameter("Xilnex_DeliveryAddress", row.deliveryAddress, True)
                        .SetParameter("Xilnex_DeliveryCity", row.deliveryCity, True)
                        .SetParameter("Xilnex_DeliveryState", row.deliveryState, True)
                        .SetParameter("Xilnex_DeliveryPostcode", row.deliveryPostcode, True)
                        .SetParameter("Xilnex_DeliveryCountry", row.deliveryCountry, True)
                        .SetParameter("Xilnex_BusinessHour", row.businessHour, True)
                        .SetParameter("Xilnex_ByodProfile", row.byodProfile, True)
                        .SetParameter("Xilnex_CompanyDisplayName", row.companyDisplayName, True)
                        ' Text is parsed as Decimal with the current culture and then converted to
                        ' Int32, which rounds half to even. For example, "8" gives 8, "5.5" gives
                        ' 6 and "8.5" gives 8. This call and the preparation-time call are the
                        ' only two without the third argument.
                        .SetParameter("Xilnex_TimeZone", Convert.ToInt32(Convert.ToDecimal(row.timeZone)))
                        .SetParameter("Xilnex_LocationId", row.locationId, True)
                        .SetParameter("Xilnex_LocationName", row.locationName, True)
                        .SetParameter("Xilnex_BusinessOffday", row.businessOffday, True)
                        ' The same case-insensitive true-to-Y mapping as the operating flag; any
                        ' other value is sent as N.
                        If row.enableSignalRServiceBus.ToLower.Equals("true") Then
                            .SetParameter("Xilnex_EnableSignalRServiceBus", "Y", True)
                        Else
                            .SetParameter("Xilnex_EnableSignalRServiceBus", "N", True)
                        End If
                        .SetParameter("Xilnex_CompanyLogo", row.companyLogo, True)
                        ' Rounded the same way as the time zone, so "12.5" becomes 12 and "13.5"
                        ' becomes 14.
                        .SetParameter("Xilnex_KitchenPreparationTime", Convert.ToInt32(Convert.ToDecimal(row.kitchenPreparationTime)))
                        .SetParameter("AcUserID", tmpAcUserID, True)

                    End With
                    ' Only script text is collected inside the loop, so memory grows with the
                    ' number of outlets and no database round trip happens per row.
                    sb.AppendLine(cmd.GenerateScript(False))
                Next
                ' The COMMIT closes the transaction opened before the DELETE, which makes the
                ' script one unit from delete to last add.
                sb.AppendLine("COMMIT")

                ' The n0 format adds group separators according to the current culture, so 1234 is
                ' shown as "1,234" in an English culture.
                lblProgress.Text = $"Total records to be saved to database (AcXilnexOutlet): {maxProgressCount.ToString("n0")}"
                DoAddLog(lblProgress.Text)
                Application.DoEvents()

                Dim myErrMsg = String.Empty
                ' The data manager is built from the base connection's connection string and is
                ' reused for both the save step and the apply step below.
                Dim myXilnexDataModMgr As SmartXilnexDataManager = New SmartXilnexDataManager(myDBConnection.DBConnectionString)
                ' A failed save throws its message, so the apply step never runs against a partial
                ' or missing AcXilnexOutlet load.
                If myXilnexDataModMgr.DoSaveToDatabase_AcXilnexOutlet(sb.ToString, myErrMsg) = False Then
                    Throw New Exception(myErrMsg)
                End If

                lblProgress.Text = $"Applying new and changes of location: {maxProgressCount.ToString("n0")}"
                DoAddLog(lblProgress.Text)
                Application.DoEvents()

                Dim errMsg2 = String.Empty
                ' This step runs only after the saved script succeeded, and its own failure is
                ' also routed to the Catch.
                If myXilnexDataModMgr.DoSaveToDatabase_Apply_AcXilnexOutlet(errMsg2) = False Then
                    Throw New Exception(errMsg2)
                End If

                lblProgress.Text = "Process completed."
                Application.DoEvents()
            Else
                ' This is the API's own error text, so the log shows why the fetch failed rather
                ' than a generic message.
                Throw New Exception(errMsg)

            End If

        Catch ex As Exception
            ' currentCount and maxProgressCount keep the values reached before the failure. After
            ' a failed fetch both are 0; after a failed save or apply they are 1 and the outlet
            ' count.
            AddToTaskLog(startDT, currentCount, maxProgressCount, maxProgressCount, 0, ex.Message)
            lblProgress.Text = "Process completed with errors."
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try

    End Sub 'DoSyncData

End Class
