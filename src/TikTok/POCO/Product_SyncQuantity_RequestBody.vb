Namespace TikTok.POCO

    ''' <summary>
    ''' Body of the stock update call, serialized as JSON. Property names become the JSON keys as
    ''' written, so they keep their lowercase form.
    ''' </summary>
    Public Class Product_SyncQuantity_RequestBody

        Public Class skusList
            ' Thuộc tính id là kiểu chuỗi
            Public Property id As String

            ' Thuộc tính stock_infos là một mảng stock_infos
            Public Property stock_infos As stock_infos()
        End Class

        Public Class stock_infos
            ' Thuộc tính warehouse_id là kiểu chuỗi
            Public Property warehouse_id As String

            ' Thuộc tính available_stock là kiểu số nguyên
            Public Property available_stock As Integer
        End Class

        ' Thuộc tính product_id là kiểu chuỗi
        Public Property product_id As String

        ' Thuộc tính skus là một mảng các đối tượng skusList
        Public Property skus As skusList()

        ' Hàm khởi tạo
        Public Sub New(product_id As String, skus As skusList())
            Me.product_id = product_id
            Me.skus = skus
        End Sub

        ' Hàm khởi tạo mặc định
        Public Sub New()
        End Sub


    End Class

    ''' <summary>
    ''' Response to the stock update. data.failed_skus lists each SKU id with the warehouses whose
    ''' quantity was not applied.
    ''' </summary>
    Public Class Product_SyncQuantity_Response
        Inherits BaseResponsePOCO
        Public Class DataInfo
            Public Property failed_skus As failed_skus()
        End Class

        Public Property data As DataInfo

    End Class

    Public Class failed_skus
        Public Property id As String
        Public Property failed_warehouse_ids As String()
    End Class
End Namespace
