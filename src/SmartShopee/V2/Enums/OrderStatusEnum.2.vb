Namespace SmartShopee.V2.Enums

''' <summary>
''' NONE is 0, the default for an unset status. Values follow declaration order, so inserting a
''' member shifts every later number.
''' </summary>
Public Enum OrderStatusEnum
    NONE
    UNPAID  'Buyer created the order but has not completed payment.
    READY_TO_SHIP   'Orders paid by buyers. For non-COD orders, sellers can arrange shipment when status is READY_TO_SHIP.
    PROCESSED   'Sellers have arranged shipment for the orders, but the pick-up or drop-off has not been done or the tracking number has not yet been uploaded to Shopee system.
    SHIPPED 'Sellers have arranged shipment for the orders and the orders have been received by buyers.
    COMPLETED   'Buyers have received the orders.
    IN_CANCEL   'Buyers or sellers have requested for the order to be cancelled.
    CANCELLED   'The orders have been cancelled.
    INVOICE_PENDING 'Waiting for benign sellers to create invoice.
End Enum

End Namespace
