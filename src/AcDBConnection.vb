''' <summary>
''' Holds the settings of one database connection record as auto-implemented properties with no
''' logic of their own. These cover connection details for a database plus a matching Parent set,
''' company identifiers, copy switches for new and changed stock, upload progress counters and
''' optional customer select and insert scripts. Every value except two integers is a String, so
''' flag-like properties hold whatever text is assigned and are interpreted only by the code that
''' reads them.
''' </summary>
Public Class AcDBConnection

#Region "Properties"
    Public Property AcDBConnectionID As String
    Public Property AcDBConnectionName As String
    ''' <summary>
    ''' A String rather than a Boolean, so no allowed values are imposed here and an unset value is
    ''' Nothing.
    ''' </summary>
    Public Property IsActive As String
    Public Property DBInstanceName As String
    Public Property DBUserName As String
    Public Property DBPassword As String
    Public Property DBIsIntegratedSecurity As String
    Public Property DBConnectionString As String
    Public Property DBDatabaseName As String
    ''' <summary>
    ''' The Parent properties mirror the DB properties one for one, giving a second, independent set
    ''' of connection settings on the same object.
    ''' </summary>
    Public Property ParentDBInstanceName As String
    Public Property ParentDBUserName As String
    Public Property ParentDBPassword As String
    Public Property ParentDBIsIntegratedSecurity As String
    Public Property ParentDBConnectionString As String
    Public Property ParentDBDatabaseName As String
    Public Property BranchAcCompanyID As String
    Public Property AcClientSocketSubCompID As String
    ''' <summary>
    ''' The new-stock switches cover cost, reference cost, costing method and five numbered prices,
    ''' each set independently.
    ''' </summary>
    Public Property CopyIfNewStockCost As String
    Public Property CopyIfNewStockReferenceCost As String
    Public Property CopyIfNewStockCostingMethod As String
    Public Property CopyIfNewStockPrice1 As String
    Public Property CopyIfNewStockPrice2 As String
    Public Property CopyIfNewStockPrice3 As String
    Public Property CopyIfNewStockPrice4 As String
    Public Property CopyIfNewStockPrice5 As String
    ''' <summary>
    ''' The changed-stock group is separate from the new-stock group, so setting a switch in one
    ''' leaves the matching one in the other unchanged.
    ''' </summary>
    Public Property CopyIfChangeStockCost As String
    Public Property CopyIfChangeStockReferenceCost As String
    Public Property CopyIfChangeStockCostingMethod As String
    Public Property CopyIfChangeStockPrice1 As String
    Public Property CopyIfChangeStockPrice2 As String
    Public Property CopyIfChangeStockPrice3 As String
    Public Property CopyIfChangeStockPrice4 As String
    Public Property CopyIfChangeStockPrice5 As String
    Public Property CopyIfChangeStockIsActive As String
    Public Property CopyIfChangeStockAlertLevel As String
    Public Property CopyIfChangeStockReorderLevel As String
    Public Property CopyIfChangeGLDistribution As String
    Public Property CopyIfChangeStockCommissionSetting As String
    Public Property CopyIfChangeStockExtraRemark As String
    Public Property CopyIfChangeStockISBN As String
    Public Property CopyIfChangeStockNotes As String
    Public Property CopyIfChangeStockBrand As String
    Public Property CopyIfChangeStockGroup As String
    Public Property CopyIfChangeStockCategory As String
    Public Property CopyIfChangeStockColor As String
    Public Property CopyIfChangeStockSize As String
    Public Property CopyIfChangeStockUDGroup1 As String
    Public Property CopyIfChangeStockUDGroup2 As String
    Public Property CopyIfChangeStockUDGroup3 As String
    Public Property Shoppe2GoUploadProductQuantityFileName As String
    Public Property Shoppe2GoUploadProductQuantityIsError As String
    ''' <summary>
    ''' These two are Integer, so unset they read as 0 rather than Nothing.
    ''' </summary>
    Public Property Shoppe2GoUploadProductQuantityErrorAtBatchNo As Integer
    Public Property Shoppe2GoUploadProductQuantityRecordPerBatch As Integer
    ''' <summary>
    ''' Each script sits beside its own enable property, and nothing here keeps the two consistent.
    ''' </summary>
    Public Property IsEnableCustomizeCustomerSelectScript As String
    Public Property CustomizeCustomerSelectScript As String
    Public Property IsEnableCustomizeCustomerInsertScript As String
    Public Property CustomizeCustomerInsertScript As String

#End Region


End Class
