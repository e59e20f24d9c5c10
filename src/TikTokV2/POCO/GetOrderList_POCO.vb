Imports System
Imports System.Collections.Generic

Namespace TikTokV2.POCO
    ''' <summary>
    ''' Only page_size has a default (50). Every other field starts as Nothing or 0 and has to be
    ''' set by the caller.
    ''' </summary>
    Public Class GetOrderList_RequestParam
        ''' <summary>
        ''' App_Key
        ''' </summary>
        Public Property app_key As String
        ''' <summary>
        ''' Access_Token
        ''' </summary>
        Public Property access_token As String
        ''' <summary>
        ''' 时间戳，Unix 时间（以秒为单位）。
        ''' </summary>
        Public Property timestamp As Long
        ''' <summary>
        ''' 签名。
        ''' </summary>
        Public Property sign As String
        ''' <summary>
        ''' 限制每页返回数
        ''' </summary>
        Public Property page_size As Integer = 50
        ''' <summary>
        ''' 创建订单的开始时间（仅限 Unix 时间）。 时间范围必须小于 30 天。 您可以使用 create_time_ge 和 create_time_lt 设置时间跨度。 start 必须大于 1664150400。
        ''' </summary>
        Public Property create_time_from As Long
        ''' <summary>
        ''' 创建订单的结束时间。此字段为Unix时间戳(以秒为单位)。
        ''' </summary>
        Public Property create_time_to As Long
        ''' <summary>
        ''' 下一页令牌
        ''' </summary>
        Public Property next_page_token As String
    End Class
    ''' <summary>
    ''' Reply to one page request. The paging fields sit under data, not at the top level of the
    ''' reply.
    ''' </summary>
    Public Class GetOrderList_ResponseParam
        Inherits BaseResponsePOCO
        ''' <summary>
        ''' This has no initializer, so it is Nothing until assigned. Check it before reading the
        ''' paging fields.
        ''' </summary>
        Public Property data As OrderData
        ''' <summary>
        ''' To fetch the following page while more is True, copy next_page_token into the request's
        ''' next_page_token.
        ''' </summary>
        Public Class OrderData
            ''' <summary>
            ''' 表示是否有下一页。
            ''' </summary>
            Public Property more As Boolean
            ''' <summary>
            ''' 下一页令牌
            ''' </summary>
            Public Property next_page_token As String
            ''' <summary>
            ''' 合格订单总数
            ''' </summary>
            Public Property total_count As Integer
            ''' <summary>
            ''' 订单明细
            ''' </summary>
            Public Property orders As List(Of OrderDetail)
        End Class
        ''' <summary>
        ''' create_time is an Integer while update_time is a Long, so comparing or storing them
        ''' together needs a conversion.
        ''' </summary>
        Public Class OrderDetail
            ''' <summary>
            ''' 订单id
            ''' </summary>
            Public Property id As String
            ''' <summary>
            ''' discontinued in future API versions
            ''' </summary>
            Public Property order_status As Integer
            ''' <summary>
            ''' 订单最后一次更新时间。
            ''' </summary>
            Public Property update_time As Long
            ''' <summary>
            ''' 买方对产品的定制要求。
            ''' </summary>
            Public Property buyer_message As String
            ''' <summary>
            ''' 取消此订单的一方，可能的值如下:- &lt;code&gt;Empty&lt;/code&gt;:订单未被取消。- &lt;code&gt;SELLER&lt;/code&gt;:取消是由卖方发起的。- &lt;code&gt;BUYER&lt;/code&gt;:取消是由买家发起的。- &lt;code&gt;SYSTEM&lt;/code&gt;:取消是在达到 TT shop 系统设定的规则时由 TT shop 触发的。
            ''' </summary>
            Public Property cancellation_initiator As String
            ''' <summary>
            ''' 运输提供者的 ID。
            ''' </summary>
            Public Property shipping_provider_id As String
            ''' <summary>
            ''' 创建订单时的 Unix 时间戳（以秒为单位）。
            ''' </summary>
            Public Property create_time As Integer
            ''' <summary>
            ''' 运输提供者是运输服务提供商的名称
            ''' </summary>
            Public Property shipping_provider As String
            ''' <summary>
            ''' This has no initializer, so it is Nothing rather than an empty list until assigned.
            ''' </summary>
            Public Property packages As List(Of PackageDetail)
        End Class
        Public Class PackageDetail
            ''' <summary>
            ''' 包裹 ID。
            ''' </summary>
            Public Property id As String
            ''' <summary>
            ''' Payment amounts are held per package, so an order-level figure means combining the
            ''' payments of all its packages.
            ''' </summary>
            Public Property payment As PaymentInfo
        End Class
        ''' <summary>
        ''' Every amount is a String, so it has to be parsed before any arithmetic. Keep currency
        ''' with each value, because amounts in different currencies cannot be added.
        ''' </summary>
        Public Class PaymentInfo
            ''' <summary>
            ''' 正在使用的货币单位。一个包含 ISO 4217 alpha 代码的三个字母的字符串。
            ''' </summary>
            Public Property currency As String
            ''' <summary>
            ''' 应用任何折扣之前的产品总价。
            ''' </summary>
            Public Property sub_total As String
            ''' <summary>
            ''' 运费。
            ''' </summary>
            Public Property shipping_fee As String
            ''' <summary>
            ''' 卖家折扣金额。
            ''' </summary>
            Public Property seller_discount As String
            ''' <summary>
            ''' TikTok Shop 为折扣提供的平台折扣金额。
            ''' </summary>
            Public Property platform_discount As String
            ''' <summary>
            ''' 总金额
            ''' </summary>
            Public Property total_amount As String
            ''' <summary>
            ''' 产品零售价格。
            ''' </summary>
            Public Property original_total_product_price As String
            ''' <summary>
            ''' 原始运费价格。
            ''' </summary>
            Public Property original_shipping_fee As String
            ''' <summary>
            ''' 卖方提供的运费折扣金额。
            ''' </summary>
            Public Property shipping_fee_seller_discount As String
            ''' <summary>
            ''' TikTok sellers 提供的运费折扣金额。
            ''' </summary>
            Public Property shipping_fee_platform_discount As String
            ''' <summary>
            ''' 产品总价适用的税额。
            ''' </summary>
            Public Property tax As String
            ''' <summary>
            ''' 每个订单的小单费用。
            ''' </summary>
            Public Property small_order_fee As String
            ''' <summary>
            ''' 应用于运输费用的税额
            ''' </summary>
            Public Property shipping_fee_tax As String
            ''' <summary>
            ''' The product tax amount, it is included in the product price，only applicable to the Philippines
            ''' </summary>
            Public Property product_tax As String
            ''' <summary>
            ''' Delivery fee only applicable to the Indonesia
            ''' </summary>
            Public Property retail_delivery_fee As String
            ''' <summary>
            ''' Buyer service fee only applicable to the Philippines
            ''' </summary>
            Public Property buyer_service_fee As String
        End Class
    End Class
End Namespace
