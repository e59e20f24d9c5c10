' Three import tasks each pull a distinct list of stock brands, categories or divisions from the
' Xilnex items API and replace the matching AcXilnexStock table with that list. Each class sets
' its task identifier in the constructor and overrides DoSyncData, which does its own work after
' the base DoSyncData call. DoSyncData fetches the list through SmartXilnexManager and logs the
' count. It then builds one SQL script in memory that opens a transaction, clears the table, adds
' one procedure call per value and commits, and hands the whole script to SmartXilnexDataManager.
' An API failure or a save failure is turned into an exception and handled in one Catch that logs
' it instead of letting it escape.
Option Strict On
Option Explicit On


Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports System.Data.SqlClient
Imports CsvHelper

''' <summary>
''' Imports the distinct brand names, and each trimmed name becomes both the ID and the description
''' of an AcXilnexStockBrand row.
''' </summary>
Public Class SmartXilnexTaskRun_Import_Stock_Brand
    Inherits SmartXilnexTaskBase

    Private myConnection As SqlConnection = New SqlConnection

    Public Overrides Sub RunProcess(ByVal paramSyncTriggerMethod As SyncTriggerMethodEnum)

        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    ''' <summary>
    ''' The task identifier set here tells the base class which Xilnex task this instance runs.
    ''' </summary>
    Public Sub New()

        AcXilnexTaskMID = SmartXilnexTaskEnum.XILNEX_IMPORT_STOCK_BRAND

    End Sub

    ''' <summary>
    ''' The whole list is fetched first and the full script is built before the database is touched,
    ''' so a failed fetch leaves the table as it was.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        'Begin Preparation
        '-----------------
        Dim vTaskCurrDateTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        ' Stays 0 if the API call fails, so the error entry then logs run number 0. The timestamp
        ' above is taken once and stamps both the success and the error entries of this run.
        Dim vTaskRunNo As Integer = 0

        Dim vSmartXilnexStore As SmartXilnexStore = Me.MySmartXilnexStore

        Dim vSmartXilnexManager As New SmartXilnexManager(vSmartXilnexStore)
        Dim vSmartXilnexStore_ItemsAPI_GetDistinctBrands_Params As New SmartXilnexStore_ItemsAPI_GetDistinctBrands_Params
        ' Set by the API call below and read only after that call returns True.
        Dim vSmartXilnexStore_ItemsAPI_GetDistinctBrands_Response As SmartXilnexStore_ItemsAPI_GetDistinctBrands_Response = Nothing

        ' Receives the API failure text, which becomes the exception message when the call returns
        ' False.
        Dim vErrorMessage As String = String.Empty

        Dim vAcCompanyID As String = Me.AcCompanyID
        ' Fixed user name passed as AcUserID to every procedure call in the script.
        Dim vAcUserID As String = "PROCESS MANAGER"

        Dim SQL As New System.Text.StringBuilder
        ' Also stays 0 on an API failure, so the error entry then logs zero counts.
        Dim vTotalCount As Integer = 0

        'End Preparation
        '---------------

        Try

            '1.) GET DATA FROM EXTERNAL API
            '---------------------------------
            If vSmartXilnexManager.DoItemsAPI_GetDistinctBrands(vSmartXilnexStore_ItemsAPI_GetDistinctBrands_Params,
                                                                 vSmartXilnexStore_ItemsAPI_GetDistinctBrands_Response,
                                                                 vErrorMessage) = True Then

                vTaskRunNo += 1
                ' If data or brands is Nothing, the resulting NullReferenceException drops to the
                ' Catch and is logged like any other failure.
                vTotalCount = vSmartXilnexStore_ItemsAPI_GetDistinctBrands_Response.data.brands.Count
                ' Logged before the save, so it reflects the fetched count even if the save later
                ' fails. A failed save then adds a second entry with the same count and the error
                ' text.
                Me.AddToTaskLog(vTaskCurrDateTime, vTaskRunNo, vTotalCount, vTotalCount, 0, vErrorMessage)

                '-------------------
                'Setup Progress Bar
                '-------------------
                pbarMaster.Position = 0
                ' Position starts at 0 and rises by one per brand, so it reaches Maximum at the
                ' end of the loop; with 3 brands it goes 1, 2, 3.
                pbarMaster.Properties.Maximum = vTotalCount

                ' The DELETE and every procedure call sit between BEGIN TRAN and COMMIT in one
                ' script, so the table is cleared and refilled as one batch. With an empty brand
                ' list the script is only BEGIN TRAN, DELETE, COMMIT, which leaves the table
                ' empty.
                SQL.AppendLine("BEGIN TRAN")
                SQL.AppendLine("DELETE AcXilnexStockBrand ")
                '-------------------------------
                'Importing Data into Database
                '-------------------------------
                For Each vData As String In vSmartXilnexStore_ItemsAPI_GetDistinctBrands_Response.data.brands
                    pbarMaster.Position += 1
                    ' Processes pending window messages so the progress bar and label repaint
                    ' while the loop runs.
                    System.Windows.Forms.Application.DoEvents()

                    ' " Nike " is stored as "Nike". Two API values that differ only in surrounding
                    ' spaces produce two calls with the same ID.
                    vData = vData.Trim()

                    ' Each SetParameter below fills one named placeholder, and the text
                    ' GenerateScript returns is appended as one line of the batch.
                    Dim vSC As New SymeTra("EXEC pfAcXilnexStockBrandAddNewUpdateExists " &
                        "@AcXilnexStockBrandID#s, @AcXilnexStockBrandDesc#s, @AcUserID#s")
                    ' The same trimmed value serves as both the ID and the description.
                    vSC.SetParameter("AcXilnexStockBrandID", vData, True)
                    vSC.SetParameter("AcXilnexStockBrandDesc", vData, True)
                    vSC.SetParameter("AcUserID", vAcUserID, True)
                    SQL.AppendLine(vSC.GenerateScript(False))

                Next vData

                ' Closes the transaction opened before the DELETE and is reached only after every
                ' brand has been appended.
                SQL.AppendLine("COMMIT")

                ' The n0 format adds group separators, so 1234 shows as "1,234" under an English
                ' culture.
                lblProgress.Text = String.Format("Total records to be saved to database (AcXilnexStockBrand): {0}", vTotalCount.ToString("n0"))
                Me.DoAddLog(lblProgress.Text)
                System.Windows.Forms.Application.DoEvents()

                Dim vErrorMsg As String = String.Empty

                Dim vSmartXilnexDataManager As New SmartXilnexDataManager(Me.myDBConnection.DBConnectionString)
                ' A False return carries its reason in vErrorMsg, which is rethrown so the shared
                ' Catch logs it.
                If vSmartXilnexDataManager.DoSaveToDatabase_AcXilnexStockBrand(SQL.ToString, vErrorMsg) = False Then
                    Throw New Exception(vErrorMsg)
                End If

                lblProgress.Text = "Process completed."
                System.Windows.Forms.Application.DoEvents()
            Else
                ' On API failure the manager's message becomes the exception, so it follows the
                ' same logging path as a failed save.
                Throw New Exception(vErrorMessage)
            End If


        Catch ex As Exception
            ' The run number and count are whatever they had reached: 0 and 0 if the fetch failed,
            ' or 1 and the fetched count if the save failed.
            Me.AddToTaskLog(vTaskCurrDateTime, vTaskRunNo, vTotalCount, vTotalCount, 0, ex.Message)
            lblProgress.Text = "Process completed with errors."
            ' The exception is not rethrown, so DoSyncData returns normally after a failure.
            SyncErrorLog.AppendLine(ex.Message)
            System.Windows.Forms.Application.DoEvents()
        End Try


    End Sub
End Class

''' <summary>
''' Imports distinct category values. Unlike the brand and division tasks, it asks a generic
''' matching-field-values endpoint for the "category" field and receives objects whose value
''' property holds the text.
''' </summary>
Public Class SmartXilnexTaskRun_Import_Stock_Category
    Inherits SmartXilnexTaskBase

    Private myConnection As SqlConnection = New SqlConnection

    Public Overrides Sub RunProcess(ByVal paramSyncTriggerMethod As SyncTriggerMethodEnum)

        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    Public Sub New()

        AcXilnexTaskMID = SmartXilnexTaskEnum.XILNEX_IMPORT_STOCK_CATEGORY

    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        'Begin Preparation
        '-----------------
        Dim vTaskCurrDateTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim vTaskRunNo As Integer = 0

        Dim vSmartXilnexStore As SmartXilnexStore = Me.MySmartXilnexStore

        Dim vSmartXilnexManager As New SmartXilnexManager(vSmartXilnexStore)
        ' The field name "category" selects which item field the distinct values come from.
        Dim vSmartXilnexStore_ItemsAPI_GetDistinctMatchingFieldValues_Params As New SmartXilnexStore_ItemsAPI_GetDistinctMatchingFieldValues_Params("category")
        Dim vSmartXilnexStore_ItemsAPI_GetDistinctMatchingFieldValues_Response As SmartXilnexStore_ItemsAPI_GetDistinctMatchingFieldValues_Response = Nothing

        Dim vErrorMessage As String = String.Empty

        Dim vAcCompanyID As String = Me.AcCompanyID
        Dim vAcUserID As String = "PROCESS MANAGER"

        Dim SQL As New System.Text.StringBuilder
        Dim vTotalCount As Integer = 0

        'End Preparation
        '---------------

        Try

            '1.) GET DATA FROM EXTERNAL API
            '---------------------------------
            If vSmartXilnexManager.DoItemsAPI_GetDistinctCategories(vSmartXilnexStore_ItemsAPI_GetDistinctMatchingFieldValues_Params,
                                                                 vSmartXilnexStore_ItemsAPI_GetDistinctMatchingFieldValues_Response,
                                                                 vErrorMessage) = True Then

                vTaskRunNo += 1
                ' Counts the value objects. If data or values is Nothing, the exception drops into
                ' the Catch.
                vTotalCount = vSmartXilnexStore_ItemsAPI_GetDistinctMatchingFieldValues_Response.data.values.Count
                Me.AddToTaskLog(vTaskCurrDateTime, vTaskRunNo, vTotalCount, vTotalCount, 0, vErrorMessage)

                '-------------------
                'Setup Progress Bar
                '-------------------
                pbarMaster.Position = 0
                pbarMaster.Properties.Maximum = vTotalCount

                SQL.AppendLine("BEGIN TRAN")
                ' Same clear-and-refill pattern as the brand import in a single BEGIN TRAN and
                ' COMMIT script, and an empty list leaves the table empty.
                SQL.AppendLine("DELETE AcXilnexStockCategory ")
                '-------------------------------
                'Importing Data into Database
                '-------------------------------
                For Each vData As SmartXilnexStore_ItemsAPI_GetDistinctMatchingFieldValues_Data_Values In vSmartXilnexStore_ItemsAPI_GetDistinctMatchingFieldValues_Response.data.values
                    pbarMaster.Position += 1
                    System.Windows.Forms.Application.DoEvents()

                    Dim vSC As New SymeTra("EXEC pfAcXilnexStockCategoryAddNewUpdateExists " &
                        "@AcXilnexStockCategoryID#s, @AcXilnexStockCategoryDesc#s, @AcUserID#s")
                    ' value is trimmed separately for each parameter. If value is Nothing, Trim
                    ' throws and the run fails before any save.
                    vSC.SetParameter("AcXilnexStockCategoryID", vData.value.Trim, True)
                    vSC.SetParameter("AcXilnexStockCategoryDesc", vData.value.Trim, True)

                    vSC.SetParameter("AcUserID", vAcUserID, True)
                    SQL.AppendLine(vSC.GenerateScript(False))

                Next vData

                SQL.AppendLine("COMMIT")

                lblProgress.Text = String.Format("Total records to be saved to database (AcXilnexStockCategory): {0}", vTotalCount.ToString("n0"))
                Me.DoAddLog(lblProgress.Text)
                System.Windows.Forms.Application.DoEvents()

                Dim vErrorMsg As String = String.Empty

                Dim vSmartXilnexDataManager As New SmartXilnexDataManager(Me.myDBConnection.DBConnectionString)
                ' Reached only after the script is complete, and a False return is rethrown for
                ' the shared Catch.
                If vSmartXilnexDataManager.DoSaveToDatabase_AcXilnexStockCategory(SQL.ToString, vErrorMsg) = False Then
                    Throw New Exception(vErrorMsg)
                End If

                lblProgress.Text = "Process completed."
                System.Windows.Forms.Application.DoEvents()
            Else
                Throw New Exception(vErrorMessage)
            End If


        Catch ex As Exception
            ' Logs 0 and 0 after a failed fetch, or 1 and the category count after a failed save.
            Me.AddToTaskLog(vTaskCurrDateTime, vTaskRunNo, vTotalCount, vTotalCount, 0, ex.Message)
            lblProgress.Text = "Process completed with errors."
            SyncErrorLog.AppendLine(ex.Message)
            System.Windows.Forms.Application.DoEvents()
        End Try


    End Sub
End Class

''' <summary>
''' Imports distinct division names the same way as the brand task, filling AcXilnexStockDivision
''' with each trimmed name as both its ID and its description.
''' </summary>
Public Class SmartXilnexTaskRun_Import_Stock_Division
    Inherits SmartXilnexTaskBase

    Private myConnection As SqlConnection = New SqlConnection

    Public Overrides Sub RunProcess(ByVal paramSyncTriggerMethod As SyncTriggerMethodEnum)

        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    Public Sub New()

        AcXilnexTaskMID = SmartXilnexTaskEnum.XILNEX_IMPORT_STOCK_DIVISION

    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        'Begin Preparation
        '-----------------
        Dim vTaskCurrDateTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim vTaskRunNo As Integer = 0

        Dim vSmartXilnexStore As SmartXilnexStore = Me.MySmartXilnexStore

        Dim vSmartXilnexManager As New SmartXilnexManager(vSmartXilnexStore)
        Dim vSmartXilnexStore_ItemsAPI_GetDistinctDivisions_Params As New SmartXilnexStore_ItemsAPI_GetDistinctDivisions_Params
        Dim vSmartXilnexStore_ItemsAPI_GetDistinctDivisions_Response As SmartXilnexStore_ItemsAPI_GetDistinctDivisions_Response = Nothing

        Dim vErrorMessage As String = String.Empty

        Dim vAcCompanyID As String = Me.AcCompanyID
        Dim vAcUserID As String = "PROCESS MANAGER"

        Dim SQL As New System.Text.StringBuilder
        Dim vTotalCount As Integer = 0

        'End Preparation
        '---------------

        Try

            '1.) GET DATA FROM EXTERNAL API
            '---------------------------------
            If vSmartXilnexManager.DoItemsAPI_GetDistinctDivisions(vSmartXilnexStore_ItemsAPI_GetDistinctDivisions_Params,
                                                                 vSmartXilnexStore_ItemsAPI_GetDistinctDivisions_Response,
                                                                 vErrorMessage) = True Then

                vTaskRunNo += 1
                ' A Nothing data or divisions list throws here and is logged by the Catch.
                vTotalCount = vSmartXilnexStore_ItemsAPI_GetDistinctDivisions_Response.data.divisions.Count
                Me.AddToTaskLog(vTaskCurrDateTime, vTaskRunNo, vTotalCount, vTotalCount, 0, vErrorMessage)

                '-------------------
                'Setup Progress Bar
                '-------------------
                pbarMaster.Position = 0
                pbarMaster.Properties.Maximum = vTotalCount

                SQL.AppendLine("BEGIN TRAN")
                ' Clears the whole division table inside the same transaction script that refills
                ' it, so an empty list leaves the table empty.
                SQL.AppendLine("DELETE AcXilnexStockDivision ")
                '-------------------------------
                'Importing Data into Database
                '-------------------------------
                For Each vData As String In vSmartXilnexStore_ItemsAPI_GetDistinctDivisions_Response.data.divisions
                    pbarMaster.Position += 1
                    System.Windows.Forms.Application.DoEvents()

                    ' Trimming means names differing only in surrounding spaces map to the same
                    ' ID.
                    vData = vData.Trim()

                    Dim vSC As New SymeTra("EXEC pfAcXilnexStockDivisionAddNewUpdateExists " &
                        "@AcXilnexStockDivisionID#s, @AcXilnexStockDivisionDesc#s, @AcUserID#s")
                    vSC.SetParameter("AcXilnexStockDivisionID", vData, True)
                    vSC.SetParameter("AcXilnexStockDivisionDesc", vData, True)
                    vSC.SetParameter("AcUserID", vAcUserID, True)
                    SQL.AppendLine(vSC.GenerateScript(False))

                Next vData

                SQL.AppendLine("COMMIT")

                lblProgress.Text = String.Format("Total records to be saved to database (AcXilnexStockDivision): {0}", vTotalCount.ToString("n0"))
                Me.DoAddLog(lblProgress.Text)
                System.Windows.Forms.Application.DoEvents()

                Dim vErrorMsg As String = String.Empty

                Dim vSmartXilnexDataManager As New SmartXilnexDataManager(Me.myDBConnection.DBConnectionString)
                ' The script goes to the database in one call, and a False return is rethrown for
                ' the shared Catch.
                If vSmartXilnexDataManager.DoSaveToDatabase_AcXilnexStockDivision(SQL.ToString, vErrorMsg) = False Then
                    Throw New Exception(vErrorMsg)
                End If

                lblProgress.Text = "Process completed."
                System.Windows.Forms.Application.DoEvents()
            Else
                Throw New Exception(vErrorMessage)
            End If


        Catch ex As Exception
            ' Logs 0 and 0 after a failed fetch, or 1 and the division count after a failed save.
            ' The method then returns normally.
            Me.AddToTaskLog(vTaskCurrDateTime, vTaskRunNo, vTotalCount, vTotalCount, 0, ex.Message)
            lblProgress.Text = "Process completed with errors."
            SyncErrorLog.AppendLine(ex.Message)
            System.Windows.Forms.Application.DoEvents()
        End Try


    End Sub
End Class
