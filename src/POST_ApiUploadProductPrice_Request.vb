''' <summary>
''' Price record for one stock item and unit of measure, with five price levels all held as text.
''' </summary>
Public Class POST_ApiUploadProductPrice_Request
	Public Property AcStockID As String
	Public Property AcStockUOMID As String
	Public Property StockPrice1 As String
	Public Property StockPrice2 As String
	Public Property StockPrice3 As String
	Public Property StockPrice4 As String
	Public Property StockPrice5 As String
End Class
