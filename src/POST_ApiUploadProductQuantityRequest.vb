''' <summary>
''' Wrapper whose list is typed on UploadProductQuantityAPIService, followed by a record holding one
''' item's Decimal quantity per unit and location.
''' </summary>
Public Class POST_ApiUploadProductQuantityList_Request
	Public Property ProductQuantityList As List(Of UploadProductQuantityAPIService)
End Class

Public Class POST_ApiUploadProductQuantity_Request
	Public Property AcStockID As String
	Public Property AcStockUOMID As String
	Public Property AcLocationID As String
	Public Property StockQuantity As Decimal
End Class
