' Downloads the distinct item types through SmartXilnexManager and turns them into one SQL script
' that empties AcXilnexStockType and re-adds each trimmed type through
' pfAcXilnexStockTypeAddNewUpdateExists between BEGIN TRAN and COMMIT. SmartXilnexDataManager then
' runs the whole script in one call. The progress bar and label are updated, with DoEvents after
' each change so the form can repaint. A failed API call or save is thrown and caught, then
' written to the task log and SyncErrorLog.
Imports System.Text

Public Class SmartXilnexTaskRun_Import_Stock_Type
    Inherits SmartXilnexTaskBase

    Dim myConnection As New SqlClient.SqlConnection()

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SmartXilnexTaskBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        AcXilnexTaskMID = SmartXilnexTaskEnum.XILNEX_IMPORT_STOCK_TYPE
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' The same millisecond timestamp keys the task log entry on both the success path and the
        ' error path.
        Dim curTaskDateTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim curTaskTopLevel As Integer = 0

        Dim SmartXilnexStore As SmartXilnexStore
        SmartXilnexStore = Me.MySmartXilnexStore

        Dim manager As New SmartXilnexManager(SmartXilnexStore)

        'Construction parameter for connecting to API 
        Dim para As New SmartXilnexStore_ItemsAPI_GetDistinctItemTypes_Params()
        Dim APIResult As SmartXilnexStore_ItemsAPI_GetDistinctItemTypes_Response = Nothing
        Dim result As Boolean
        Dim errMessage As String = String.Empty

        Dim myAcCompanyID As String = AcCompanyID
        Dim AcUserID = "PROCESS MANAGER"

        Dim SQL As New StringBuilder
        Dim totalRowsCount As Integer = 0

        Try
            result = manager.DoItemsAPI_GetDistinctItemTypes(para, APIResult, errMessage)

            If result = True Then


                ' On an API failure this stays 0, so the error entry is logged at level 0. After a
                ' successful fetch it is 1.
                curTaskTopLevel += 1
                ' An empty list still produces a script that only deletes, which leaves the table
                ' empty.
                totalRowsCount = APIResult.data.itemTypes.Count
                Me.AddToTaskLog(curTaskDateTime, curTaskTopLevel, totalRowsCount, totalRowsCount, 0, errMessage)

                pbarMaster.Position = 0
                pbarMaster.Properties.Maximum = totalRowsCount
                SQL.AppendLine("BEGIN TRAN")

                ' The table is cleared first, so types that are no longer returned are removed and
                ' the rest are re-added below.
                SQL.AppendLine("DELETE AcXilnexStockType ")

                For Each stockType As String In APIResult.data.itemTypes
                    pbarMaster.Position += 1
                    System.Windows.Forms.Application.DoEvents()

                    ' After trimming, the same value is used as both the ID and the description,
                    ' so the two columns hold identical text.
                    stockType = stockType.Trim

                    Dim sqlCmd As New SymeTra("EXEC pfAcXilnexStockTypeAddNewUpdateExists @AcXilnexStockTypeID#s, @AcXilnexStockTypeDesc#s, @AcUserID#s")
                    sqlCmd.SetParameter("AcXilnexStockTypeID", stockType, True)
                    sqlCmd.SetParameter("AcXilnexStockTypeDesc", stockType, True)
                    sqlCmd.SetParameter("AcUserID", AcUserID, True)
                    ' Each call renders only the statement text into the batch. Nothing runs
                    ' against the database until the whole script is saved.
                    SQL.AppendLine(sqlCmd.GenerateScript(False))

                Next
                SQL.AppendLine("COMMIT")

                'Save all the records, include the deletion of those is in the database but not in the list
                lblProgress.Text = String.Format("Total records to be saved to database (AcXilnexStockType): {0}", totalRowsCount.ToString("n0"))

                DoAddLog(lblProgress.Text)
                System.Windows.Forms.Application.DoEvents()

                Dim saveErrMessage As String = String.Empty
                Dim dm As SmartXilnexDataManager = New SmartXilnexDataManager(myDBConnection.DBConnectionString)
                Dim saveResult As Boolean = dm.DoSaveToDatabase_AcXilnexStockType(SQL.ToString, saveErrMessage)
                ' Turning a failed save into an exception sends it to the shared catch, which logs
                ' it and sets the error label.
                If saveResult = False Then
                    Throw New Exception(saveErrMessage)
                End If

                lblProgress.Text = "Process completed."
                System.Windows.Forms.Application.DoEvents()
                Exit Sub
            Else
                ' The manager's error text becomes the exception message, which the catch writes
                ' to both logs.
                Throw New Exception(errMessage)
            End If
        Catch ex As Exception
            Me.AddToTaskLog(curTaskDateTime, curTaskTopLevel, totalRowsCount, totalRowsCount, 0, ex.Message)
            lblProgress.Text = "Process completed with errors."
            Me.SyncErrorLog.AppendLine(ex.Message)
            System.Windows.Forms.Application.DoEvents()
        End Try

    End Sub

End Class
