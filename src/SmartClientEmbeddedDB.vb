''' <summary>
''' Keeps one in-memory DataSet loaded from and saved to an XML file beside the executable, holding
''' tables of database connections, tasks and an optional settings row. Callers reach it through the
''' shared lazily created Instance. UpgradeSchema reads the file, adds any missing columns and the
''' settings table with default values, and writes the file back only when it changed something.
''' RefreshProperty reloads the file and caches the notification label, and DoSaveXML writes the
''' current set and then reloads it through RefreshProperty. Columns that RefreshProperty does not
''' add itself exist after a load only if UpgradeSchema has already written them into the file.
''' </summary>
Public Class SmartClientEmbeddedDB
    ''' <summary>
    ''' Holds the one object that Instance hands out; it stays Nothing until the first call to
    ''' Instance.
    ''' </summary>
    Private Shared FInstance As SmartClientEmbeddedDB
    ''' <summary>
    ''' Full path of the XML file that every load and save in this class uses; the constructor fills
    ''' it with a default beside the executable.
    ''' </summary>
    Private FDatasetFile As String
    ''' <summary>
    ''' Starts as "N"; this class only stores and returns it and never reads it itself.
    ''' </summary>
    Private FEnableLogFile As String = "N"
    ''' <summary>
    ''' Each load replaces this with a brand-new DataSet, so a reference taken earlier through
    ''' MyDataset still points at the old set after RefreshProperty or UpgradeSchema runs.
    ''' </summary>
    Private FMyDataset As DataSet

    Private Const FTableDBConnection As String = "AcDBConnection"
    Private Const FTableTask As String = "AcTask"
    Private Const FTableFixTime As String = "AcTaskFixTime"

    ''' <summary>
    ''' The settings table can be absent from older files; UpgradeSchema creates it with a single
    ''' row, and RefreshProperty reads that row by index 0.
    ''' </summary>
    Private Const FTableSetting As String = "AcSetting"

    ''' <summary>
    ''' Cached copy of the settings row's NotificationLabel; it stays empty when the file has no
    ''' settings table.
    ''' </summary>
    Private FNotificationLabel As String = String.Empty

    ''' <summary>
    ''' Changing this redirects every later read and write, including the separate read done by
    ''' retrieveSmartUpdaterPath.
    ''' </summary>
    Public Property DatasetFile() As String
        Get
            Return FDatasetFile
        End Get
        Set(value As String)
            FDatasetFile = value
        End Set
    End Property
    Public Property EnableLogFile() As String
        Get
            Return FEnableLogFile
        End Get
        Set(value As String)
            FEnableLogFile = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the live set, so a caller's edits to its tables are exactly what
    ''' DoSaveXML will write; the setter swaps in a whole set that the next save writes out.
    ''' </summary>
    Public Property MyDataset As DataSet
        Get
            Return FMyDataset
        End Get
        Set(value As DataSet)
            FMyDataset = value
        End Set
    End Property

    ''' <summary>
    ''' Setting this changes only the cached string and not the settings row, so the next
    ''' RefreshProperty overwrites it with the value from the file.
    ''' </summary>
    Public Property NotificationLabel As String
        Get
            Return FNotificationLabel
        End Get
        Set(value As String)
            FNotificationLabel = value
        End Set
    End Property

    ''' <summary>
    ''' Being Protected stops other classes from calling New directly, so they have to go through
    ''' Instance; the set starts empty and nothing is read until RefreshProperty or UpgradeSchema
    ''' runs.
    ''' </summary>
    Protected Sub New()
        FDatasetFile = My.Application.Info.DirectoryPath + "\" + "ValbeRo" + ".dat"
        FMyDataset = New DataSet
    End Sub

    ''' <summary>
    ''' Creates the object on first use and returns the same object on every later call.
    ''' </summary>
    Public Shared Function Instance() As SmartClientEmbeddedDB
        If FInstance Is Nothing Then
            FInstance = New SmartClientEmbeddedDB()
        End If
        Return FInstance
    End Function

    ''' <summary>
    ''' Reloads the whole file into a fresh DataSet, adds TaskDescription in memory only, and picks
    ''' up the notification label; it never writes to the file.
    ''' </summary>
    Public Sub RefreshProperty()
        Try
            ' A new set is needed because ReadXml into a populated set would add the file's rows
            ' to those already loaded.
            FMyDataset = New DataSet
            ' ReadSchema applies the schema written alongside the data, so typed columns such as
            ' the Integer ones added by UpgradeSchema keep their types; a missing file or a
            ' missing AcTask table throws here and ends up in the Catch.
            FMyDataset.ReadXml(DatasetFile, XmlReadMode.ReadSchema)

            ' The column is added only to the loaded set; it reaches the file only when something
            ' later writes the set out.
            If FMyDataset.Tables(FTableTask).Columns.IndexOf("TaskDescription") < 0 Then
                FMyDataset.Tables(FTableTask).Columns.Add("TaskDescription", GetType(String))
            End If

            If Not FMyDataset.Tables.Contains(FTableSetting) Then
                FNotificationLabel = String.Empty
            Else
                ' Reads only row 0; a settings table with no rows throws, the label keeps its
                ' previous value, and FMyDataset has already been replaced by then.
                FNotificationLabel = FMyDataset.Tables(FTableSetting).Rows(0)("NotificationLabel").ToString
            End If
        Catch ex As Exception
            ' Errors are shown to the user and not rethrown, so the caller cannot tell that the
            ' load failed and FMyDataset may be empty or only partly read.
            MessageBox.Show(ex.ToString, "RefreshProperty Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a filter such as AcDBConnectionID = 'C01' for the ID "C01" and returns the first
    ''' match; the ID must not contain a single quote, and an ID with no match throws because
    ''' indexing the empty array that Select returns fails.
    ''' </summary>
    Public Function GetDataRow_TableDBConnection(paramAcDBConnectionID As String) As DataRow
        Return FMyDataset.Tables(FTableDBConnection).Select(String.Format("AcDBConnectionID = '{0}'", paramAcDBConnectionID))(0)
    End Function

    ''' <summary>
    ''' Saves MyDataset to the file together with its schema and then reloads it; after the reload
    ''' FMyDataset is a different object, so rows that callers still hold no longer belong to the
    ''' current set.
    ''' </summary>
    Public Sub DoSaveXML()
        Try
            MyDataset.WriteXml(Instance.DatasetFile, XmlWriteMode.WriteSchema)
            ' Any failure during the reload is caught inside RefreshProperty and shown there, so
            ' it never reaches this method's Catch.
            Instance.RefreshProperty()
        Catch ex As Exception
            ' Only errors from the write itself get here, and they pass to the caller unchanged.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Brings an existing file up to the current set of columns; running it a second time finds
    ''' every column already present and writes nothing.
    ''' </summary>
    Public Sub UpgradeSchema()
        Try
            FMyDataset = New DataSet
            FMyDataset.ReadXml(DatasetFile, XmlReadMode.ReadSchema)

            ' Set by every branch that changes the set, so the file is rewritten only when at
            ' least one column or table was added.
            Dim lHaveDoUpgrade As Boolean = False

            ' Same check as in RefreshProperty, but here the new column is written into the file.
            If FMyDataset.Tables(FTableTask).Columns.IndexOf("TaskDescription") < 0 Then
                FMyDataset.Tables(FTableTask).Columns.Add("TaskDescription", GetType(String))
                lHaveDoUpgrade = True
            End If

            ' A plain added column leaves every existing row at DBNull, because Columns.Add sets
            ' no DefaultValue; the same holds for rows added to the table later.
            If FMyDataset.Tables(FTableDBConnection).Columns.IndexOf("ParentDBInstanceName") < 0 Then
                FMyDataset.Tables(FTableDBConnection).Columns.Add("ParentDBInstanceName", GetType(String))
                lHaveDoUpgrade = True
            End If

            If FMyDataset.Tables(FTableDBConnection).Columns.IndexOf("ParentDBUserName") < 0 Then
                FMyDataset.Tables(FTableDBConnection).Columns.Add("ParentDBUserName", GetType(String))
                lHaveDoUpgrade = True
            End If

            If FMyDataset.Tables(FTableDBConnection).Columns.IndexOf("ParentDBPassword") < 0 Then
                FMyDataset.Tables(FTableDBConnection).Columns.Add("ParentDBPassword", GetType(String))
                lHaveDoUpgrade = True
            End If

            If FMyDataset.Tables(FTableDBConnection).Columns.IndexOf("ParentDBIsIntegratedSecurity") < 0 Then
                FMyDataset.Tables(FTableDBConnection).Columns.Add("ParentDBIsIntegratedSecurity", GetType(String))
                lHaveDoUpgrade = True
            End If

            If FMyDataset.Tables(FTableDBConnection).Columns.IndexOf("ParentDBConnectionString") < 0 Then
                FMyDataset.Tables(FTableDBConnection).Columns.Add("ParentDBConnectionString", GetType(String))
                lHaveDoUpgrade = True
            End If

            If FMyDataset.Tables(FTableDBConnection).Columns.IndexOf("ParentDBDatabaseName") < 0 Then
                FMyDataset.Tables(FTableDBConnection).Columns.Add("ParentDBDatabaseName", GetType(String))
                lHaveDoUpgrade = True
            End If

            If FMyDataset.Tables(FTableDBConnection).Columns.IndexOf("BranchAcCompanyID") < 0 Then
                FMyDataset.Tables(FTableDBConnection).Columns.Add("BranchAcCompanyID", GetType(String))
                lHaveDoUpgrade = True
            End If

            If FMyDataset.Tables(FTableDBConnection).Columns.IndexOf("AcClientSocketSubCompID") < 0 Then
                FMyDataset.Tables(FTableDBConnection).Columns.Add("AcClientSocketSubCompID", GetType(String))
                lHaveDoUpgrade = True
            End If

            ' This check runs before the two below that copy from CopyIfNewStockCost, so the
            ' column is sure to exist when they read it.
            If FMyDataset.Tables(FTableDBConnection).Columns.IndexOf("CopyIfNewStockCost") < 0 Then
                FMyDataset.Tables(FTableDBConnection).Columns.Add("CopyIfNewStockCost", GetType(String))
                lHaveDoUpgrade = True
            End If

            ' Existing connections take their CopyIfNewStockCost value, so a row holding "Y" gets
            ' "Y"; if CopyIfNewStockCost was itself added in this same run, the copied value is
            ' DBNull.
            If FMyDataset.Tables(FTableDBConnection).Columns.IndexOf("CopyIfNewStockReferenceCost") < 0 Then
                FMyDataset.Tables(FTableDBConnection).Columns.Add("CopyIfNewStockReferenceCost", GetType(String))

                For Each lDataRow As DataRow In FMyDataset.Tables(FTableDBConnection).Rows
                    ' BeginEdit and EndEdit wrap each single-field change; the loop does nothing
                    ' when the table has no rows.
                    lDataRow.BeginEdit()
                    lDataRow("CopyIfNewStockReferenceCost") = lDataRow("CopyIfNewStockCost")
                    lDataRow.EndEdit()
                Next

                lHaveDoUpgrade = True
            End If

            ' Also seeded from CopyIfNewStockCost, in the same way as the reference-cost column
            ' above.
            If FMyDataset.Tables(FTableDBConnection).Columns.IndexOf("CopyIfNewStockCostingMethod") < 0 Then
                FMyDataset.Tables(FTableDBConnection).Columns.Add("CopyIfNewStockCostingMethod", GetType(String))

                For Each lDataRow As DataRow In FMyDataset.Tables(FTableDBConnection).Rows
                    lDataRow.BeginEdit()
                    lDataRow("CopyIfNewStockCostingMethod") = lDataRow("CopyIfNewStockCost")
                    lDataRow.EndEdit()
                Next

                lHaveDoUpgrade = True
            End If

            If FMyDataset.Tables(FTableDBConnection).Columns.IndexOf("CopyIfNewStockPrice1") < 0 Then
                FMyDataset.Tables(FTableDBConnection).Columns.Add("CopyIfNewStockPrice1", GetType(String))
                lHaveDoUpgrade = True
            End If

            If FMyDataset.Tables(FTableDBConnection).Columns.IndexOf("CopyIfNewStockPrice2") < 0 Then
                FMyDataset.Tables(FTableDBConnection).Columns.Add("CopyIfNewStockPrice2", GetType(String))
                lHaveDoUpgrade = True
            End If

            If FMyDataset.Tables(FTableDBConnection).Columns.IndexOf("CopyIfNewStockPrice3") < 0 Then
                FMyDataset.Tables(FTableDBConnection).Columns.Add("CopyIfNewStockPrice3", GetType(String))
                lHaveDoUpgrade = True
            End If

            If FMyDataset.Tables(FTableDBConnection).Columns.IndexOf("CopyIfNewStockPrice4") < 0 Then
                FMyDataset.Tables(FTableDBConnection).Columns.Add("CopyIfNewStockPrice4", GetType(String))
                lHaveDoUpgrade = True
            End If

            If FMyDataset.Tables(FTableDBConnection).Columns.IndexOf("CopyIfNewStockPrice5") < 0 Then
                FMyDataset.Tables(FTableDBConnection).Columns.Add("CopyIfNewStockPrice5", GetType(String))
                lHaveDoUpgrade = True
            End If

            ' Added ahead of the two columns below, which copy its value into each existing row.
            If FMyDataset.Tables(FTableDBConnection).Columns.IndexOf("CopyIfChangeStockCost") < 0 Then
                FMyDataset.Tables(FTableDBConnection).Columns.Add("CopyIfChangeStockCost", GetType(String))
                lHaveDoUpgrade = True
            End If

            ' Each existing row inherits CopyIfChangeStockCost; a column that was just created at
            ' the step above hands over DBNull.
            If FMyDataset.Tables(FTableDBConnection).Columns.IndexOf("CopyIfChangeStockReferenceCost") < 0 Then
                FMyDataset.Tables(FTableDBConnection).Columns.Add("CopyIfChangeStockReferenceCost", GetType(String))

                For Each lDataRow As DataRow In FMyDataset.Tables(FTableDBConnection).Rows
                    lDataRow.BeginEdit()
                    lDataRow("CopyIfChangeStockReferenceCost") = lDataRow("CopyIfChangeStockCost")
                    lDataRow.EndEdit()
                Next

                lHaveDoUpgrade = True
            End If

            ' Seeded from CopyIfChangeStockCost in the same way as the reference-cost column.
            If FMyDataset.Tables(FTableDBConnection).Columns.IndexOf("CopyIfChangeStockCostingMethod") < 0 Then
                FMyDataset.Tables(FTableDBConnection).Columns.Add("CopyIfChangeStockCostingMethod", GetType(String))

                For Each lDataRow As DataRow In FMyDataset.Tables(FTableDBConnection).Rows
                    lDataRow.BeginEdit()
                    lDataRow("CopyIfChangeStockCostingMethod") = lDataRow("CopyIfChangeStockCost")
                    lDataRow.EndEdit()
                Next

                lHaveDoUpgrade = True
            End If

            If FMyDataset.Tables(FTableDBConnection).Columns.IndexOf("CopyIfChangeStockPrice1") < 0 Then
                FMyDataset.Tables(FTableDBConnection).Columns.Add("CopyIfChangeStockPrice1", GetType(String))
                lHaveDoUpgrade = True
            End If

            If FMyDataset.Tables(FTableDBConnection).Columns.IndexOf("CopyIfChangeStockPrice2") < 0 Then
                FMyDataset.Tables(FTableDBConnection).Columns.Add("CopyIfChangeStockPrice2", GetType(String))
                lHaveDoUpgrade = True
            End If

            If FMyDataset.Tables(FTableDBConnection).Columns.IndexOf("CopyIfChangeStockPrice3") < 0 Then
                FMyDataset.Tables(FTableDBConnection).Columns.Add("CopyIfChangeStockPrice3", GetType(String))
                lHaveDoUpgrade = True
            End If

            If FMyDataset.Tables(FTableDBConnection).Columns.IndexOf("CopyIfChangeStockPrice4") < 0 Then
                FMyDataset.Tables(FTableDBConnection).Columns.Add("CopyIfChangeStockPrice4", GetType(String))
                lHaveDoUpgrade = True
            End If

            If FMyDataset.Tables(FTableDBConnection).Columns.IndexOf("CopyIfChangeStockPrice5") < 0 Then
                FMyDataset.Tables(FTableDBConnection).Columns.Add("CopyIfChangeStockPrice5", GetType(String))
                lHaveDoUpgrade = True
            End If

            If FMyDataset.Tables(FTableDBConnection).Columns.IndexOf("CopyIfChangeStockIsActive") < 0 Then
                FMyDataset.Tables(FTableDBConnection).Columns.Add("CopyIfChangeStockIsActive", GetType(String))
                lHaveDoUpgrade = True
            End If

            If FMyDataset.Tables(FTableDBConnection).Columns.IndexOf("CopyIfChangeStockAlertLevel") < 0 Then
                FMyDataset.Tables(FTableDBConnection).Columns.Add("CopyIfChangeStockAlertLevel", GetType(String))
                lHaveDoUpgrade = True
            End If

            If FMyDataset.Tables(FTableDBConnection).Columns.IndexOf("CopyIfChangeStockReorderLevel") < 0 Then
                FMyDataset.Tables(FTableDBConnection).Columns.Add("CopyIfChangeStockReorderLevel", GetType(String))
                lHaveDoUpgrade = True
            End If

            If FMyDataset.Tables(FTableDBConnection).Columns.IndexOf("CopyIfChangeGLDistribution") < 0 Then
                FMyDataset.Tables(FTableDBConnection).Columns.Add("CopyIfChangeGLDistribution", GetType(String))
                lHaveDoUpgrade = True
            End If

            If FMyDataset.Tables(FTableDBConnection).Columns.IndexOf("CopyIfChangeStockCommissionSetting") < 0 Then
                FMyDataset.Tables(FTableDBConnection).Columns.Add("CopyIfChangeStockCommissionSetting", GetType(String))
                lHaveDoUpgrade = True
            End If

            If FMyDataset.Tables(FTableDBConnection).Columns.IndexOf("CopyIfChangeStockExtraRemark") < 0 Then
                FMyDataset.Tables(FTableDBConnection).Columns.Add("CopyIfChangeStockExtraRemark", GetType(String))
                lHaveDoUpgrade = True
            End If

            ' Existing rows are set to "Y", but the column has no DefaultValue, so rows created
            ' later start at DBNull unless the caller fills them in.
            If FMyDataset.Tables(FTableDBConnection).Columns.IndexOf("CopyIfChangeStockISBN") < 0 Then
                FMyDataset.Tables(FTableDBConnection).Columns.Add("CopyIfChangeStockISBN", GetType(String))

                For Each lDataRow As DataRow In FMyDataset.Tables(FTableDBConnection).Rows
                    lDataRow.BeginEdit()
                    lDataRow("CopyIfChangeStockISBN") = "Y"
                    lDataRow.EndEdit()
                Next

                lHaveDoUpgrade = True
            End If

            ' This column and the ones below up to CopyIfChangeStockUDGroup3 follow the same
            ' pattern: existing rows get "Y".
            If FMyDataset.Tables(FTableDBConnection).Columns.IndexOf("CopyIfChangeStockNotes") < 0 Then
                FMyDataset.Tables(FTableDBConnection).Columns.Add("CopyIfChangeStockNotes", GetType(String))

                For Each lDataRow As DataRow In FMyDataset.Tables(FTableDBConnection).Rows
                    lDataRow.BeginEdit()
                    lDataRow("CopyIfChangeStockNotes") = "Y"
                    lDataRow.EndEdit()
                Next

                lHaveDoUpgrade = True
            End If

            If FMyDataset.Tables(FTableDBConnection).Columns.IndexOf("CopyIfChangeStockBrand") < 0 Then
                FMyDataset.Tables(FTableDBConnection).Columns.Add("CopyIfChangeStockBrand", GetType(String))

                For Each lDataRow As DataRow In FMyDataset.Tables(FTableDBConnection).Rows
                    lDataRow.BeginEdit()
                    lDataRow("CopyIfChangeStockBrand") = "Y"
                    lDataRow.EndEdit()
                Next

                lHaveDoUpgrade = True
            End If

            If FMyDataset.Tables(FTableDBConnection).Columns.IndexOf("CopyIfChangeStockGroup") < 0 Then
                FMyDataset.Tables(FTableDBConnection).Columns.Add("CopyIfChangeStockGroup", GetType(String))

                For Each lDataRow As DataRow In FMyDataset.Tables(FTableDBConnection).Rows
                    lDataRow.BeginEdit()
                    lDataRow("CopyIfChangeStockGroup") = "Y"
                    lDataRow.EndEdit()
                Next

                lHaveDoUpgrade = True
            End If

            If FMyDataset.Tables(FTableDBConnection).Columns.IndexOf("CopyIfChangeStockCategory") < 0 Then
                FMyDataset.Tables(FTableDBConnection).Columns.Add("CopyIfChangeStockCategory", GetType(String))

                For Each lDataRow As DataRow In FMyDataset.Tables(FTableDBConnection).Rows
                    lDataRow.BeginEdit()
                    lDataRow("CopyIfChangeStockCategory") = "Y"
                    lDataRow.EndEdit()
                Next

                lHaveDoUpgrade = True
            End If

            If FMyDataset.Tables(FTableDBConnection).Columns.IndexOf("CopyIfChangeStockColor") < 0 Then
                FMyDataset.Tables(FTableDBConnection).Columns.Add("CopyIfChangeStockColor", GetType(String))

                For Each lDataRow As DataRow In FMyDataset.Tables(FTableDBConnection).Rows
                    lDataRow.BeginEdit()
                    lDataRow("CopyIfChangeStockColor") = "Y"
                    lDataRow.EndEdit()
                Next

                lHaveDoUpgrade = True
            End If

            If FMyDataset.Tables(FTableDBConnection).Columns.IndexOf("CopyIfChangeStockSize") < 0 Then
                FMyDataset.Tables(FTableDBConnection).Columns.Add("CopyIfChangeStockSize", GetType(String))

                For Each lDataRow As DataRow In FMyDataset.Tables(FTableDBConnection).Rows
                    lDataRow.BeginEdit()
                    lDataRow("CopyIfChangeStockSize") = "Y"
                    lDataRow.EndEdit()
                Next

                lHaveDoUpgrade = True
            End If

            If FMyDataset.Tables(FTableDBConnection).Columns.IndexOf("CopyIfChangeStockUDGroup1") < 0 Then
                FMyDataset.Tables(FTableDBConnection).Columns.Add("CopyIfChangeStockUDGroup1", GetType(String))

                For Each lDataRow As DataRow In FMyDataset.Tables(FTableDBConnection).Rows
                    lDataRow.BeginEdit()
                    lDataRow("CopyIfChangeStockUDGroup1") = "Y"
                    lDataRow.EndEdit()
                Next

                lHaveDoUpgrade = True
            End If

            If FMyDataset.Tables(FTableDBConnection).Columns.IndexOf("CopyIfChangeStockUDGroup2") < 0 Then
                FMyDataset.Tables(FTableDBConnection).Columns.Add("CopyIfChangeStockUDGroup2", GetType(String))

                For Each lDataRow As DataRow In FMyDataset.Tables(FTableDBConnection).Rows
                    lDataRow.BeginEdit()
                    lDataRow("CopyIfChangeStockUDGroup2") = "Y"
                    lDataRow.EndEdit()
                Next

                lHaveDoUpgrade = True
            End If

            If FMyDataset.Tables(FTableDBConnection).Columns.IndexOf("CopyIfChangeStockUDGroup3") < 0 Then
                FMyDataset.Tables(FTableDBConnection).Columns.Add("CopyIfChangeStockUDGroup3", GetType(String))

                For Each lDataRow As DataRow In FMyDataset.Tables(FTableDBConnection).Rows
                    lDataRow.BeginEdit()
                    lDataRow("CopyIfChangeStockUDGroup3") = "Y"
                    lDataRow.EndEdit()
                Next

                lHaveDoUpgrade = True
            End If

            ' Existing rows get an empty string rather than DBNull.
            If FMyDataset.Tables(FTableDBConnection).Columns.IndexOf("Shoppe2GoUploadProductQuantityFileName") < 0 Then
                FMyDataset.Tables(FTableDBConnection).Columns.Add("Shoppe2GoUploadProductQuantityFileName", GetType(String))

                For Each lDataRow As DataRow In FMyDataset.Tables(FTableDBConnection).Rows
                    lDataRow.BeginEdit()
                    lDataRow("Shoppe2GoUploadProductQuantityFileName") = ""
                    lDataRow.EndEdit()
                Next

                lHaveDoUpgrade = True
            End If

            ' Existing rows start at "N".
            If FMyDataset.Tables(FTableDBConnection).Columns.IndexOf("Shoppe2GoUploadProductQuantityIsError") < 0 Then
                FMyDataset.Tables(FTableDBConnection).Columns.Add("Shoppe2GoUploadProductQuantityIsError", GetType(String))

                For Each lDataRow As DataRow In FMyDataset.Tables(FTableDBConnection).Rows
                    lDataRow.BeginEdit()
                    lDataRow("Shoppe2GoUploadProductQuantityIsError") = "N"
                    lDataRow.EndEdit()
                Next

                lHaveDoUpgrade = True
            End If

            ' Typed as Integer; because the file is written with its schema and read with
            ' ReadSchema, the type survives a reload; existing rows start at 0.
            If FMyDataset.Tables(FTableDBConnection).Columns.IndexOf("Shoppe2GoUploadProductQuantityErrorAtBatchNo") < 0 Then
                FMyDataset.Tables(FTableDBConnection).Columns.Add("Shoppe2GoUploadProductQuantityErrorAtBatchNo", GetType(Integer))

                For Each lDataRow As DataRow In FMyDataset.Tables(FTableDBConnection).Rows
                    lDataRow.BeginEdit()
                    lDataRow("Shoppe2GoUploadProductQuantityErrorAtBatchNo") = 0
                    lDataRow.EndEdit()
                Next

                lHaveDoUpgrade = True
            End If

            ' Existing rows get 5000 as the number of records per batch; rows added later stay
            ' DBNull.
            If FMyDataset.Tables(FTableDBConnection).Columns.IndexOf("Shoppe2GoUploadProductQuantityRecordPerBatch") < 0 Then
                FMyDataset.Tables(FTableDBConnection).Columns.Add("Shoppe2GoUploadProductQuantityRecordPerBatch", GetType(Integer))

                For Each lDataRow As DataRow In FMyDataset.Tables(FTableDBConnection).Rows
                    lDataRow.BeginEdit()
                    lDataRow("Shoppe2GoUploadProductQuantityRecordPerBatch") = 5000
                    lDataRow.EndEdit()
                Next

                lHaveDoUpgrade = True
            End If

            ' Existing rows start at "N", paired with the script column below, which starts empty.
            If FMyDataset.Tables(FTableDBConnection).Columns.IndexOf("IsEnableCustomizeCustomerSelectScript") < 0 Then
                FMyDataset.Tables(FTableDBConnection).Columns.Add("IsEnableCustomizeCustomerSelectScript", GetType(String))

                For Each lDataRow As DataRow In FMyDataset.Tables(FTableDBConnection).Rows
                    lDataRow.BeginEdit()
                    lDataRow("IsEnableCustomizeCustomerSelectScript") = "N"
                    lDataRow.EndEdit()
                Next

                lHaveDoUpgrade = True
            End If

            If FMyDataset.Tables(FTableDBConnection).Columns.IndexOf("CustomizeCustomerSelectScript") < 0 Then
                FMyDataset.Tables(FTableDBConnection).Columns.Add("CustomizeCustomerSelectScript", GetType(String))

                For Each lDataRow As DataRow In FMyDataset.Tables(FTableDBConnection).Rows
                    lDataRow.BeginEdit()
                    lDataRow("CustomizeCustomerSelectScript") = String.Empty
                    lDataRow.EndEdit()
                Next

                lHaveDoUpgrade = True
            End If

            ' The same "N" and empty-string pair is used for the insert script as for the select
            ' script above.
            If FMyDataset.Tables(FTableDBConnection).Columns.IndexOf("IsEnableCustomizeCustomerInsertScript") < 0 Then
                FMyDataset.Tables(FTableDBConnection).Columns.Add("IsEnableCustomizeCustomerInsertScript", GetType(String))

                For Each lDataRow As DataRow In FMyDataset.Tables(FTableDBConnection).Rows
                    lDataRow.BeginEdit()
                    lDataRow("IsEnableCustomizeCustomerInsertScript") = "N"
                    lDataRow.EndEdit()
                Next

                lHaveDoUpgrade = True
            End If

            If FMyDataset.Tables(FTableDBConnection).Columns.IndexOf("CustomizeCustomerInsertScript") < 0 Then
                FMyDataset.Tables(FTableDBConnection).Columns.Add("CustomizeCustomerInsertScript", GetType(String))

                For Each lDataRow As DataRow In FMyDataset.Tables(FTableDBConnection).Rows
                    lDataRow.BeginEdit()
                    lDataRow("CustomizeCustomerInsertScript") = String.Empty
                    lDataRow.EndEdit()
                Next

                lHaveDoUpgrade = True
            End If

            ' Creates the table with exactly one row holding an empty label, which is the row 0
            ' that RefreshProperty reads.
            If Not FMyDataset.Tables.Contains(FTableSetting) Then
                FMyDataset.Tables.Add(FTableSetting)

                FMyDataset.Tables(FTableSetting).Columns.Add("NotificationLabel", GetType(String))
                Dim lDataRowSetting As DataRow
                lDataRowSetting = FMyDataset.Tables(FTableSetting).NewRow()
                lDataRowSetting("NotificationLabel") = String.Empty
                FMyDataset.Tables(FTableSetting).Rows.Add(lDataRowSetting)

                lHaveDoUpgrade = True
            End If

            ' AcceptChanges marks every row as unchanged before the write, so the in-memory set
            ' holds no pending changes afterwards.
            If lHaveDoUpgrade Then
                FMyDataset.AcceptChanges()
                ' Overwrites the same file it was read from, including the schema, so later
                ' ReadSchema loads see the new columns.
                FMyDataset.WriteXml(DatasetFile, XmlWriteMode.WriteSchema)
            End If

        Catch ex As Exception
            ' Errors are shown and swallowed, so any change made before the failure is not written
            ' when the failure happens before WriteXml.
            MessageBox.Show(ex.ToString, "UpgradeSchema Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the file into a separate DataSet, so FMyDataset is left untouched, and returns the
    ''' first AcApplication row's SmartUpdaterPath.
    ''' </summary>
    Public Function retrieveSmartUpdaterPath() As String
        Dim lDS As DataSet = New DataSet
        Dim lSmartUpdaterPath As String = String.Empty

        Try
            ' Uses the default read mode rather than ReadSchema; a missing file, table, row or
            ' column all lead to the Catch below.
            lDS.ReadXml(Instance.DatasetFile)
            ' A DBNull value turns into an empty string through ToString, so a present but empty
            ' field and a failure both return String.Empty.
            lSmartUpdaterPath = lDS.Tables("AcApplication").Rows(0)("SmartUpdaterPath").ToString
        Catch ex As Exception
            ' Returning from inside Catch still runs the Finally block, so the temporary set is
            ' disposed on both the success and the failure path.
            Return String.Empty
        Finally
            lDS.Dispose()
        End Try
        Return lSmartUpdaterPath
    End Function


End Class
