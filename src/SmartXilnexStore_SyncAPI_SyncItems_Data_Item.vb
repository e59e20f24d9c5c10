''' <summary>
''' Holds one item record as a plain set of public read-write auto-properties, with no methods or
''' validation, so every field keeps what its caller assigns. Codes, names and custom fields are
''' String, id is Long, prices, costs, dimensions, commissions and uomFactor are Decimal, and counts
''' such as packQuantity, reorderPoint and the warranty months are Integer. Members named like
''' yes/no settings, such as isFoc, isReturnable and deleted, are declared as String, as are
''' gstRate, discountRate and daysBeforeExpiry, so they must be handled as text. Unassigned numbers
''' start at zero and strings at Nothing, while listProductOutletName alone starts as an empty list.
''' </summary>
Public Class SmartXilnexStore_SyncAPI_SyncItems_Data_Item
    Public Property id As Long
    Public Property itemCode As String
    Public Property itemName As String
    Public Property itemType As String
    Public Property itemModel As String
    Public Property description As String
    Public Property brand As String
    Public Property category As String
    Public Property departmentCode As String
    Public Property departmentName As String
    Public Property vendorCode As String
    Public Property suggestedPrice As Decimal
    Public Property salesPrice As Decimal
    Public Property employeePrice As Decimal
    Public Property wholesalesPrice As Decimal
    Public Property customPrice As Decimal
    Public Property webPrice As Decimal
    Public Property webDealerPrice As Decimal
    Public Property attribute As String
    Public Property size As String
    Public Property stockType As String
    Public Property matrixXGroup As String
    Public Property matrixYGroup As String
    Public Property groupName As String
    Public Property promotionGroup As String
    Public Property customField1 As String
    Public Property customField2 As String
    Public Property customField3 As String
    Public Property customField4 As String
    Public Property customField5 As String
    Public Property customField6 As String
    Public Property customField7 As String
    Public Property customField8 As String
    Public Property customField9 As String
    Public Property customField10 As String
    Public Property customField11 As String
    Public Property customField12 As String
    Public Property customField13 As String
    Public Property customField14 As String
    Public Property customField15 As String
    Public Property averageCost As Decimal
    Public Property gstRate As String
    Public Property gstSupplyCode As String
    Public Property gstPurchaseCode As String
    Public Property image As String
    Public Property sellingPrice As Decimal
    Public Property foc As String
    Public Property articleNumber As String
    Public Property color As String
    Public Property division As String
    Public Property weight As Decimal
    Public Property height As Decimal
    Public Property length As Decimal
    Public Property width As Decimal
    Public Property packQuantity As Integer
    Public Property unitOfMeasurement As String
    Public Property isOpenPrice As String
    Public Property isFoc As String
    Public Property isReturnable As String
    Public Property isDisable As String
    Public Property allowSellingWithoutStock As String
    Public Property goGlobal As String
    Public Property excludeServiceCharge As String
    Public Property discountRate As String
    Public Property deleted As String
    Public Property batchControl As String
    Public Property uomFactor As Decimal
    Public Property tariffCode As String
    Public Property tariffDescription As String
    Public Property isBranchAssortment As String
    Public Property isLocalPrice As String
    Public Property expiryCalculation As String
    Public Property activePrice As String
    Public Property daysBeforeExpiry As String
    Public Property shelfLifeInDays As Integer
    Public Property purchaseUnavailableRemark As String
    Public Property cost As Decimal
    Public Property alternateLookup As String
    Public Property promotionName As String
    Public Property commission1 As Decimal
    Public Property commission2 As Decimal
    Public Property commissionRate1 As Decimal
    Public Property commissionRate2 As Decimal
    Public Property commission3 As Decimal
    Public Property commission4 As Decimal
    Public Property parentItemId As String
    Public Property matrixId As String
    Public Property matrixCode As String
    Public Property isIgnoreDiscount As String
    Public Property reorderPoint As Integer
    Public Property listProductOutletName As New List(Of String)
    Public Property defaultWarrantyMonth As Integer
    Public Property warrantyGroup As String
    Public Property warrantySerialNoPrefix As String
    Public Property maximumWarrantyMonth As Integer
End Class
