' Gathers stateless Shared helpers for a DevExpress WinForms program: a numbered catalogue of
' system task kinds with a display-text lookup, MDI helpers that build forms from a type name by
' reflection, DataTable and grid caption, copy and change-detection routines, GZip compression,
' SQL lookups that either reuse a stored row id or hand out a new GUID, and decimal rounding. The
' members share no fields, so none of them depends on another having run first. The few that work
' together call each other directly. RoundCent snaps an amount to five cents by passing its
' magnitude through RoundValue, and Decompress reverses Compress only when the compressed bytes
' were UTF-8 text. Errors from the database lookups, compression and rounding reach the caller,
' while the two helpers that open a form by name catch every exception and show it in a message
' box.
Option Explicit On

Imports System.Data.SqlClient
Imports System.Math
Imports System.Text.RegularExpressions
Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Grid

''' <summary>
''' Holds no fields, and apart from its two nested enums every member is Shared, so callers use
''' SmartLib.Member without creating an instance and no call leaves state behind for the next.
''' </summary>
Public Class SmartLib

    ''' <summary>
    ''' Backed by Integer and numbered from 0 to 181 with no gap and no repeat, counting the four
    ''' implicit TikTok members as 121 to 124, so the next free value is 182. A member compares and
    ''' converts by its number, not by its place in the list. Renumbering a member therefore changes
    ''' what any integer cast to this enum means to SystemTaskTypeToString.
    ''' </summary>
    Public Enum SystemTaskType As Integer
        ''' <summary>
        ''' Zero is a member, so a SystemTaskType variable that was never assigned holds
        ''' Post_Pending_Cash_Sales rather than an unnamed value.
        ''' </summary>
        Post_Pending_Cash_Sales = 0
        Post_Pending_Other_Documents = 1
        Post_Deferred_Stock_Cost = 2
        Recalculate_Stock_Balance = 3
        Recalculate_Customer_Balance = 4
        Recalculate_Member_Points = 5
        Reindex_Database = 6
        Custom_Scripts = 7
        Export_Data_Excel = 8
        Export_Data_CSV = 9

        Sync_Supplier = 10
        Sync_Customer = 11
        Sync_Stock = 12
        Sync_Stock_BOM = 13
        Sync_Stock_Supplier = 14
        Sync_Stock_Matrix = 15
        Sync_Stock_Image = 16
        Sync_POS_Purchase_History_Source = 17
        Sync_Account = 18

        Refresh_Lazada_Sync_Access_Token = 19
        Refresh_WeChatPay_Sync_Access_Token = 20
        Refresh_Boost_API_Token = 21

        Download_CalteVan_Products = 22
        Download_CalteVan_Orders = 23
        Norneno_Sales_Data_Interface = 24
        Norneno_Inventory_Snapshot_Data_Interface = 25
        Download_Lazada_Products = 26
        Download_Lazada_Orders = 27
        Download_Shopee_Products = 28
        Download_Shopee_Orders = 29

        ''' <summary>
        ''' The SQLACC_ members take 30 to 56. Up to 50 they are grouped by direction, uploads then
        ''' downloads, while 51 to 56 mix upload and download tasks in the order listed, so the
        ''' direction cannot be told from the number.
        ''' </summary>
        SQLACC_UPLOAD_AGENT = 30
        SQLACC_UPLOAD_AREA = 31
        SQLACC_UPLOAD_CURRENCY = 32
        SQLACC_UPLOAD_TERM = 33
        SQLACC_UPLOAD_PROJECT = 34
        SQLACC_UPLOAD_COMPANY_CATEGORY = 35
        SQLACC_UPLOAD_CUSTOMER = 36
        SQLACC_UPLOAD_CASH_SALES = 37
        SQLACC_DOWNLOAD_AGENT = 38
        SQLACC_DOWNLOAD_AREA = 39
        SQLACC_DOWNLOAD_CURRENCY = 40
        SQLACC_DOWNLOAD_TERM = 41
        SQLACC_DOWNLOAD_TARIFF = 42
        SQLACC_DOWNLOAD_STOCK_GROUP = 43
        SQLACC_DOWNLOAD_STOCK_GROUP_AS_GLPOST = 44
        SQLACC_DOWNLOAD_STOCK_TRANSFER_AS_RECEIVE = 45
        SQLACC_DOWNLOAD_STOCK = 46
        SQLACC_DOWNLOAD_STOCK_CUSTOM_01 = 47
        SQLACC_DOWNLOAD_COMPANY_CATEGORY = 48
        SQLACC_DOWNLOAD_CUSTOMER = 49
        SQLACC_DOWNLOAD_CUSTOMER_CUSTOM_01 = 50
        SQLACC_UPLOAD_CASH_SALES_CUSTOM_01 = 51
        SQLACC_UPLOAD_CUSTOMER_INVOICE = 52
        SQLACC_UPLOAD_CUSTOMER_INVOICE_CUSTOM_01 = 53
        SQLACC_UPLOAD_STOCK_TRANSFER = 54
        SQLACC_UPLOAD_STOCK_TRANSFER_CUSTOM_01 = 55
        SQLACC_DOWNLOAD_STOCK_BALANCE_CUSTOM_01 = 56

        Generate_CalteVan_CusInvoice = 57
        Generate_Lazada_CusInvoice = 58
        Generate_Shopee_CusInvoice = 59

        Download_CalteVan_Customers = 60

        '*** WMS-BCS(TW2) Interface (21/3/2020) ***
        WMSBCS_EXP_SUPPLIER = 61
        WMSBCS_EXP_CUSTOMER = 62
        WMSBCS_EXP_LOCATION = 63
        WMSBCS_EXP_STOCK = 64
        WMSBCS_EXP_STOCK_FULL = 65
        WMSBCS_EXP_PURCHASE_ORDER = 66
        WMSBCS_EXP_PURCHASE_ORDER_VOID = 67
        WMSBCS_EXP_STOCK_TRANSIT = 68
        WMSBCS_EXP_PURCHASE_REQUISITION = 69
        WMSBCS_EXP_PURCHASE_REQUISITION_VOID = 70
        WMSBCS_EXP_SALES_ORDER = 71
        WMSBCS_EXP_SALES_ORDER_VOID = 72
        WMSBCS_EXP_CUSTOMER_CREDIT_NOTE = 73
        WMSBCS_EXP_CUSTOMER_INVOICE = 74

        WMSBCS_IMP_SUPPLIER_GRN = 75
        WMSBCS_IMP_CUSTOMER_CREDIT_NOTE = 76
        WMSBCS_IMP_STOCK_TRANSFER_IBTC = 77
        WMSBCS_IMP_STOCK_TRANSIT_IBTC = 78
        WMSBCS_IMP_STOCK_TRANSIT_PR = 79
        WMSBCS_IMP_CUSTOMER_DO_INTERCO = 80
        WMSBCS_IMP_SUPPLIER_GRTN_RTS = 81
        WMSBCS_IMP_CUSTOMER_DO_INV = 82
        WMSBCS_IMP_STOCK_TRANSFER_WLT = 83
        WMSBCS_IMP_STOCK_ADJUSTMENT = 84
        WMSBCS_IMP_STOCK_TAKE = 85

        WMSBCS_IMP_STOCK_TRANSFER_ZALVENIX = 86
        WMSBCS_IMP_STOCK_TRANSIT_ZALVENIX = 87
        WMSBCS_IMP_SUPPLIER_PR_ORP = 88
        WMSBCS_IMP_SUPPLIER_GRN_ZALVENIX_INTERCO = 89
        WMSBCS_IMP_CUSTOMER_INV_ZALVENIX_INTERCO = 90

        SHOPPE2GO_Upload_New_Price_Products = 91
        SHOPPE2GO_Upload_Products_Quantity_From_Excel = 92
        Sync_Lazada_Quantity = 93
        Sync_Shopee_Quantity = 94
        Sync_CalteVan_Quantity = 95
        Export_Lazada_Products_To_Excel = 96
        Export_Shopee_Products_To_Excel = 97
        Sync_Lazada_Quantity_From_Excel = 98
        Sync_Shopee_Quantity_From_Excel = 99
        Send_Scheduled_Emails = 100

        '*** O2OEcom Interface ***
        Download_O2OEcom_Products = 101
        Download_O2OEcom_Orders = 102
        Generate_O2OEcom_CusInvoice = 103
        '*** End ****

        '*** Gmarket Interface ***
        LANRONEX_IMPORT_STOCK = 104
        LANRONEX_IMPORT_STOCK_FULL = 105
        LANRONEX_IMPORT_INVENTORY_AS_STOCK_TAKE = 106
        LANRONEX_EXPORT_POS_SALES = 107
        LANRONEX_EXPORT_POS_SALES_CONFIRM = 108
        '*** End ****

        BILLX_Upload_New_Price_Products = 109
        Refresh_Shopee_Sync_Access_Token = 110

        '*** CalteVan ERP Interface ***
        Download_CalteVanERP_Items = 111
        Download_CalteVanERP_Products = 112
        Download_CalteVanERP_Orders = 113
        Generate_CalteVanERP_SalesOrder = 114
        Generate_CalteVanERP_CusInvoice = 115
        Sync_CalteVanERP_StockAdjustment = 116
        '*** End ****

        '*** QUAVILOR OMS SH Interface ***
        QUAVILOR_OMS_SH_SEND_QUANTITY = 117
        QUAVILOR_OMS_SH_RECEIVE_POS_TOKEN = 118
        '*** End ****

        BI_ETL_PROJECT = 119

        '*** TikTok Interface ***
        Refresh_TikTok_AccessToken = 120
        ''' <summary>
        ''' These four members have no explicit value and take 121 to 124 from the member before
        ''' them. Inserting another member here renumbers them. A fifth member would land on 125,
        ''' which BRAVATOR_POWERBI_FINANCE_ACCOMPANY already uses. VB allows that duplicate, and
        ''' SystemTaskTypeToString would then return whichever of the two Cases comes first.
        ''' </summary>
        Download_TikTok_Products
        Download_TikTok_Orders
        Sync_TikTok_Quantity
        Generate_TikTok_CusInvoice
        '*** End ****
        '****Powerbi***
        BRAVATOR_POWERBI_FINANCE_ACCOMPANY = 125
        BRAVATOR_POWERBI_FINANCE_ACLOCATION = 126
        BRAVATOR_POWERBI_FINANCE_ACACCOUNTDEPARTMENT = 127
        BRAVATOR_POWERBI_FINANCE_ACACCOUNTJOB = 128
        BRAVATOR_POWERBI_FINANCE_ACFISCALYEAR = 129
        BRAVATOR_POWERBI_FINANCE_ACFISCALMONTH = 130
        BRAVATOR_POWERBI_FINANCE_ACACCOUNTTYPE = 131
        BRAVATOR_POWERBI_FINANCE_ACACCOUNTSPECIALTYPE = 132
        BRAVATOR_POWERBI_FINANCE_ACACCOUNTCHART = 133
        BRAVATOR_POWERBI_FINANCE_ACCUSTOMER = 134
        BRAVATOR_POWERBI_FINANCE_ACSUPPLIER = 135
        BRAVATOR_POWERBI_FINANCE_ACACCOUNTSTOCKLINK = 136
        BRAVATOR_POWERBI_FINANCE_ACACCOUNTFIXEDASSETLINK = 137
        BRAVATOR_POWERBI_FINANCE_ACACCOUNTOPENBALANCE = 138
        BRAVATOR_POWERBI_FINANCE_ACCUSOPENBALANCE = 139
        BRAVATOR_POWERBI_FINANCE_ACSUPOPENBALANCE = 140
        BRAVATOR_POWERBI_FINANCE_ACACCOUNTSTOCKBALANCE = 141
        BRAVATOR_POWERBI_FINANCE_ACACOUNTGLDETAIL = 142
        '*** End ****
        ' RFID ANTZ 
        RFID_Antz_Post_ECOM_Order = 143
        RFID_Antz_Post_DIST_Order = 144
        Send_Scheduled_WhatsApp = 145

        ALROVIK_UPLOAD_POS_SALES = 146
        ALROVIK_UPLOAD_POINT_REDEMPTION = 147
        ALROVIK_REQUEST_SALES_RECON = 148
        ALROVIK_IMPORT_STOCK = 149
        ALROVIK_STOCK_MASTER_INTEGRATION = 150
        ALROVIK_STOCK_COST_INTEGRATION = 151
        ALROVIK_STOCK_PRICE_INTEGRATION = 152
        ALROVIK_STOCK_BALANCE_INTEGRATION = 153
        ALROVIK_STOCK_MOVEMENT_INTEGRATION = 154
        '*** *** e-Invoice Interface *** ***
        EINVOICE_TIN_VALIDATION_COMPANY = 155
        EINVOICE_TIN_VALIDATION_LOCATION = 156
        EINVOICE_TIN_VALIDATION_CUSTOMER = 157
        EINVOICE_TIN_VALIDATION_SUPPLIER = 158
        EINVOICE_TIN_VALIDATION_ALL = 159

        EINVOICE_DOCUMENTS_SUBMIT = 160
        EINVOICE_DOCUMENTS_GET_SUBMISSION = 161
        EINVOICE_DOCUMENTS_CANCEL = 162

        EINVOICE_EMAIL_CUSTOMER_INVOICE = 163
        EINVOICE_EMAIL_CUSTOMER_CREDIT_NOTE = 164
        EINVOICE_EMAIL_CUSTOMER_DEBIT_NOTE = 165
        EINVOICE_EMAIL_CUSTOMER_REFUND_NOTE = 166
        EINVOICE_EMAIL_CUSTOMER_ADJUSTMENT = 167
        EINVOICE_EMAIL_CUSTOMER_RECEIPT = 168
        EINVOICE_EMAIL_CASH_SALES = 169
        '*** *** End *** *** 

        '*** Carousell Interface ***
        CA_IMPORT_CUS_INVOICE = 170
        CA_IMPORT_CUS_REFUND_NOTE = 171


        ' RFID ANTZ
        RFID_Antz_Post_Mark_Sold = 172
        RFID_Antz_Post_Sales_Return = 173

        ' END

        DALLETOR_IMPORT_LOCATION = 174
        DALLETOR_IMPORT_CUSTOMER = 175
        DALLETOR_IMPORT_SUPPLIER = 176
        DALLETOR_IMPORT_STOCK = 177
        DALLETOR_IMPORT_STOCK_HIERARCHY = 178
        DALLETOR_IMPORT_CASH_SALES_IVENDPOS = 179
        DALLETOR_IMPORT_CASH_SALES_SHOPIFY = 180


        ''' <summary>
        ''' Highest value, 181. A member added below this needs its own Case in
        ''' SystemTaskTypeToString, because without one that function returns an empty string for
        ''' it.
        ''' </summary>
        VALTERIA_IMPORT_CUS_INVOICE = 181

    End Enum

    ''' <summary>
    ''' Maps each task to its display text through a single Select Case keyed by member. Every
    ''' member currently has its own Case, and no two members share a value, so each input matches
    ''' exactly one Case. Some texts are spaced phrases and some repeat the member name, so the text
    ''' cannot always be parsed back into a member.
    ''' </summary>
    Public Shared Function SystemTaskTypeToString(ByVal paramSystemTaskType As SystemTaskType) As String
        Dim strResult As String = String.Empty

        Select Case paramSystemTaskType
            ' The early texts mostly turn the member's underscores into spaces and keep its words,
            ' with small changes such as the bracketed Excel and CSV in the export tasks below.
            Case SystemTaskType.Post_Pending_Cash_Sales
                strResult = "Post Pending Cash Sales"

            Case SystemTaskType.Post_Pending_Other_Documents
                strResult = "Post Pending Other Documents"

            Case SystemTaskType.Post_Deferred_Stock_Cost
                strResult = "Post Deferred Stock Cost"

            Case SystemTaskType.Recalculate_Stock_Balance
                strResult = "Recalculate Stock Balance"

            Case SystemTaskType.Recalculate_Customer_Balance
                strResult = "Recalculate Customer Balance"

            Case SystemTaskType.Recalculate_Member_Points
                strResult = "Recalculate Member Points"

            Case SystemTaskType.Reindex_Database
                strResult = "Reindex Database"

            Case SystemTaskType.Custom_Scripts
                strResult = "Custom Scripts"

            Case SystemTaskType.Export_Data_Excel
                strResult = "Export Data (Excel)"

            Case SystemTaskType.Export_Data_CSV
                strResult = "Export Data (CSV)"

            Case SystemTaskType.Sync_Supplier
                strResult = "Sync Supplier"

            Case SystemTaskType.Sync_Customer
                strResult = "Sync Customer"

            Case SystemTaskType.Sync_Stock
                strResult = "Sync Stock"

            Case SystemTaskType.Sync_Stock_BOM
                strResult = "Sync Stock BOM"

            Case SystemTaskType.Sync_Stock_Supplier
                strResult = "Sync Stock Supplier"

            Case SystemTaskType.Sync_Stock_Matrix
                strResult = "Sync Stock Matrix"

            Case SystemTaskType.Sync_Stock_Image
                strResult = "Sync Stock Image"

            Case SystemTaskType.Sync_POS_Purchase_History_Source
                strResult = "Sync POS Purchase History Source"

            Case SystemTaskType.Sync_Account
                strResult = "Sync Account"

            Case SystemTaskType.Refresh_Lazada_Sync_Access_Token
                strResult = "Refresh Lazada Sync Access Token"

            Case SystemTaskType.Refresh_WeChatPay_Sync_Access_Token
                strResult = "Refresh WeChatPay Sync Access Token"

            Case SystemTaskType.Refresh_Boost_API_Token
                strResult = "Refresh Boost API Token"

            Case SystemTaskType.Download_CalteVan_Products
                strResult = "Download CalteVan Products"

            Case SystemTaskType.Download_CalteVan_Orders
                strResult = "Download CalteVan Orders"

            Case SystemTaskType.Norneno_Sales_Data_Interface
                strResult = "Norneno Sales Data Interface"

            Case SystemTaskType.Norneno_Inventory_Snapshot_Data_Interface
                strResult = "Norneno Inventory Snapshot Data Interface"

            Case SystemTaskType.Download_Lazada_Products
                strResult = "Download Lazada Products"

            Case SystemTaskType.Download_Lazada_Orders
                strResult = "Download Lazada Orders"

            Case SystemTaskType.Download_Shopee_Products
                strResult = "Download Shopee Products"

            Case SystemTaskType.Download_Shopee_Orders
                strResult = "Download Shopee Orders"

            ' The SQLACC texts are the member names themselves, so for these members the result
            ' equals what the enum's own ToString gives.
            Case SystemTaskType.SQLACC_UPLOAD_AGENT
                strResult = "SQLACC_UPLOAD_AGENT"

            Case SystemTaskType.SQLACC_UPLOAD_AREA
                strResult = "SQLACC_UPLOAD_AREA"

            Case SystemTaskType.SQLACC_UPLOAD_CURRENCY
                strResult = "SQLACC_UPLOAD_CURRENCY"

            Case SystemTaskType.SQLACC_UPLOAD_TERM
                strResult = "SQLACC_UPLOAD_TERM"

            Case SystemTaskType.SQLACC_UPLOAD_PROJECT
                strResult = "SQLACC_UPLOAD_PROJECT"

            Case SystemTaskType.SQLACC_UPLOAD_COMPANY_CATEGORY
                strResult = "SQLACC_UPLOAD_COMPANY_CATEGORY"

            ' Cases need not follow the enum's order. This download Case sits among the uploads,
            ' yet it still matches only its own value, because each member's value is distinct.
            Case SystemTaskType.SQLACC_DOWNLOAD_COMPANY_CATEGORY
                strResult = "SQLACC_DOWNLOAD_COMPANY_CATEGORY"

            Case SystemTaskType.SQLACC_UPLOAD_CUSTOMER
                strResult = "SQLACC_UPLOAD_CUSTOMER"

            Case SystemTaskType.SQLACC_UPLOAD_CASH_SALES
                strResult = "SQLACC_UPLOAD_CASH_SALES"

            Case SystemTaskType.SQLACC_UPLOAD_CASH_SALES_CUSTOM_01
                strResult = "SQLACC_UPLOAD_CASH_SALES_CUSTOM_01"

            Case SystemTaskType.SQLACC_UPLOAD_CUSTOMER_INVOICE
                strResult = "SQLACC_UPLOAD_CUSTOMER_INVOICE"

            Case SystemTaskType.SQLACC_UPLOAD_CUSTOMER_INVOICE_CUSTOM_01
                strResult = "SQLACC_UPLOAD_CUSTOMER_INVOICE_CUSTOM_01"

            Case SystemTaskType.SQLACC_UPLOAD_STOCK_TRANSFER
                strResult = "SQLACC_UPLOAD_STOCK_TRANSFER"

            Case SystemTaskType.SQLACC_UPLOAD_STOCK_TRANSFER_CUSTOM_01
                strResult = "SQLACC_UPLOAD_STOCK_TRANSFER_CUSTOM_01"

            Case SystemTaskType.SQLACC_DOWNLOAD_AGENT
                strResult = "SQLACC_DOWNLOAD_AGENT"

            Case SystemTaskType.SQLACC_DOWNLOAD_AREA
                strResult = "SQLACC_DOWNLOAD_AREA"

            Case SystemTaskType.SQLACC_DOWNLOAD_CURRENCY
                strResult = "SQLACC_DOWNLOAD_CURRENCY"

            Case SystemTaskType.SQLACC_DOWNLOAD_TERM
                strResult = "SQLACC_DOWNLOAD_TERM"

            Case SystemTaskType.SQLACC_DOWNLOAD_CUSTOMER
                strResult = "SQLACC_DOWNLOAD_CUSTOMER"

            Case SystemTaskType.SQLACC_DOWNLOAD_CUSTOMER_CUSTOM_01
                strResult = "SQLACC_DOWNLOAD_CUSTOMER_CUSTOM_01"

            Case SystemTaskType.SQLACC_DOWNLOAD_TARIFF
                strResult = "SQLACC_DOWNLOAD_TARIFF"

            Case SystemTaskType.SQLACC_DOWNLOAD_STOCK_GROUP
                strResult = "SQLACC_DOWNLOAD_STOCK_GROUP"

            Case SystemTaskType.SQLACC_DOWNLOAD_STOCK_GROUP_AS_GLPOST
                strResult = "SQLACC_DOWNLOAD_STOCK_GROUP_AS_GLPOST"

            Case SystemTaskType.SQLACC_DOWNLOAD_STOCK_TRANSFER_AS_RECEIVE
                strResult = "SQLACC_DOWNLOAD_STOCK_TRANSFER_AS_RECEIVE"

            Case SystemTaskType.SQLACC_DOWNLOAD_STOCK
                strResult = "SQLACC_DOWNLOAD_STOCK"

            Case SystemTaskType.SQLACC_DOWNLOAD_STOCK_CUSTOM_01
                strResult = "SQLACC_DOWNLOAD_STOCK_CUSTOM_01"

            Case SystemTaskType.SQLACC_DOWNLOAD_STOCK_BALANCE_CUSTOM_01
                strResult = "SQLACC_DOWNLOAD_STOCK_BALANCE_CUSTOM_01"

            Case SystemTaskType.Generate_CalteVan_CusInvoice
                strResult = "Generate CalteVan Customer Invoice"

            Case SystemTaskType.Generate_Lazada_CusInvoice
                strResult = "Generate Lazada Customer Invoice"

            Case SystemTaskType.Generate_Shopee_CusInvoice
                strResult = "Generate Shopee Customer Invoice"

            Case SystemTaskType.Download_CalteVan_Customers
                strResult = "Download CalteVan Customers"

            ' The WMSBCS texts spell EXP as EXPORT, and below IMP as IMPORT. The text therefore
            ' differs from the member name, and Enum.Parse on it would fail.
            Case SystemTaskType.WMSBCS_EXP_SUPPLIER
                strResult = "WMSBCS_EXPORT_SUPPLIER"

            Case SystemTaskType.WMSBCS_EXP_CUSTOMER
                strResult = "WMSBCS_EXPORT_CUSTOMER"

            Case SystemTaskType.WMSBCS_EXP_LOCATION
                strResult = "WMSBCS_EXPORT_LOCATION"

            Case SystemTaskType.WMSBCS_EXP_STOCK
                strResult = "WMSBCS_EXPORT_STOCK"

            Case SystemTaskType.WMSBCS_EXP_STOCK_FULL
                strResult = "WMSBCS_EXPORT_STOCK_FULL"

            Case SystemTaskType.WMSBCS_EXP_PURCHASE_ORDER
                strResult = "WMSBCS_EXPORT_PURCHASE_ORDER"

            Case SystemTaskType.WMSBCS_EXP_PURCHASE_ORDER_VOID
                strResult = "WMSBCS_EXPORT_PURCHASE_ORDER_VOID"

            Case SystemTaskType.WMSBCS_EXP_STOCK_TRANSIT
                strResult = "WMSBCS_EXPORT_STOCK_TRANSIT"

            Case SystemTaskType.WMSBCS_EXP_PURCHASE_REQUISITION
                strResult = "WMSBCS_EXPORT_PURCHASE_REQUISITION"

            Case SystemTaskType.WMSBCS_EXP_PURCHASE_REQUISITION_VOID
                strResult = "WMSBCS_EXPORT_PURCHASE_REQUISITION_VOID"

            Case SystemTaskType.WMSBCS_EXP_SALES_ORDER
                strResult = "WMSBCS_EXPORT_SALES_ORDER"

            Case SystemTaskType.WMSBCS_EXP_SALES_ORDER_VOID
                strResult = "WMSBCS_EXPORT_SALES_ORDER_VOID"

            Case SystemTaskType.WMSBCS_EXP_CUSTOMER_CREDIT_NOTE
                strResult = "WMSBCS_EXPORT_CUSTOMER_CREDIT_NOTE"

            Case SystemTaskType.WMSBCS_EXP_CUSTOMER_INVOICE
                strResult = "WMSBCS_EXPORT_CUSTOMER_INVOICE"

            Case SystemTaskType.WMSBCS_IMP_SUPPLIER_GRN
                strResult = "WMSBCS_IMPORT_SUPPLIER_GRN"

            Case SystemTaskType.WMSBCS_IMP_CUSTOMER_CREDIT_NOTE
                strResult = "WMSBCS_IMPORT_CUSTOMER_CREDIT_NOTE"

            Case SystemTaskType.WMSBCS_IMP_STOCK_TRANSFER_IBTC
                strResult = "WMSBCS_IMPORT_STOCK_TRANSFER_IBTC"

            Case SystemTaskType.WMSBCS_IMP_STOCK_TRANSIT_IBTC
                strResult = "WMSBCS_IMPORT_STOCK_TRANSIT_IBTC"

            Case SystemTaskType.WMSBCS_IMP_STOCK_TRANSIT_PR
                strResult = "WMSBCS_IMPORT_STOCK_TRANSIT_PR"

            Case SystemTaskType.WMSBCS_IMP_CUSTOMER_DO_INTERCO
                strResult = "WMSBCS_IMPORT_CUSTOMER_DO_INTERCO"

            Case SystemTaskType.WMSBCS_IMP_SUPPLIER_GRTN_RTS
                strResult = "WMSBCS_IMPORT_SUPPLIER_GRTN_RTS"

            Case SystemTaskType.WMSBCS_IMP_CUSTOMER_DO_INV
                strResult = "WMSBCS_IMPORT_CUSTOMER_DO_INV"

            Case SystemTaskType.WMSBCS_IMP_STOCK_TRANSFER_WLT
                strResult = "WMSBCS_IMPORT_STOCK_TRANSFER_WLT"

            Case SystemTaskType.WMSBCS_IMP_STOCK_ADJUSTMENT
                strResult = "WMSBCS_IMPORT_STOCK_ADJUSTMENT"

            Case SystemTaskType.WMSBCS_IMP_STOCK_TAKE
                strResult = "WMSBCS_IMPORT_STOCK_TAKE"

            Case SystemTaskType.WMSBCS_IMP_STOCK_TRANSFER_ZALVENIX
                strResult = "WMSBCS_IMPORT_STOCK_TRANSFER_ZALVENIX"

            Case SystemTaskType.WMSBCS_IMP_STOCK_TRANSIT_ZALVENIX
                strResult = "WMSBCS_IMPORT_STOCK_TRANSIT_ZALVENIX"

            Case SystemTaskType.WMSBCS_IMP_SUPPLIER_PR_ORP
                strResult = "WMSBCS_IMPORT_SUPPLIER_PR_ORP"

            Case SystemTaskType.WMSBCS_IMP_SUPPLIER_GRN_ZALVENIX_INTERCO
                strResult = "WMSBCS_IMPORT_SUPPLIER_GRN_ZALVENIX_INTERCO"

            Case SystemTaskType.WMSBCS_IMP_CUSTOMER_INV_ZALVENIX_INTERCO
                strResult = "WMSBCS_IMPORT_CUSTOMER_INV_ZALVENIX_INTERCO"

            Case SystemTaskType.BILLX_Upload_New_Price_Products
                strResult = "BILL-X Upload New Price Products"

            Case SystemTaskType.SHOPPE2GO_Upload_New_Price_Products
                strResult = "SHOPPE2GO Upload New Price Products"

            Case SystemTaskType.SHOPPE2GO_Upload_Products_Quantity_From_Excel
                strResult = "SHOPPE2GO Upload Products Quantity From Excel"

            Case SystemTaskType.Sync_Lazada_Quantity
                strResult = "Sync Lazada Quantity"

            Case SystemTaskType.Sync_Shopee_Quantity
                strResult = "Sync Shopee Quantity"

            Case SystemTaskType.Sync_CalteVan_Quantity
                strResult = "Sync CalteVan Quantity"

            Case SystemTaskType.Export_Lazada_Products_To_Excel
                strResult = "Export Lazada Products to Excel"

            Case SystemTaskType.Export_Shopee_Products_To_Excel
                strResult = "Export Shopee Products to Excel"

            Case SystemTaskType.Sync_Lazada_Quantity_From_Excel
                strResult = "Sync Lazada Quantity from Excel"

            Case SystemTaskType.Sync_Shopee_Quantity_From_Excel
                strResult = "Sync Shopee Quantity from Excel"

            Case SystemTaskType.Send_Scheduled_Emails
                strResult = "Send Scheduled Emails"

            Case SystemTaskType.Send_Scheduled_WhatsApp
                strResult = "SEND SCHEDULED WHATSAPP"

            Case SystemTaskType.Download_O2OEcom_Products
                strResult = "Download O2O Ecommerce Products"

            Case SystemTaskType.Download_O2OEcom_Orders
                strResult = "Download O2O Ecommerce Orders"

            Case SystemTaskType.Generate_O2OEcom_CusInvoice
                strResult = "Generate O2O Ecommerce Customer Invoice"

            Case SystemTaskType.LANRONEX_IMPORT_STOCK
                strResult = "LANRONEX_IMPORT_STOCK"

            Case SystemTaskType.LANRONEX_IMPORT_STOCK_FULL
                strResult = "LANRONEX_IMPORT_STOCK_FULL"

            Case SystemTaskType.LANRONEX_IMPORT_INVENTORY_AS_STOCK_TAKE
                strResult = "LANRONEX_IMPORT_INVENTORY_AS_STOCK_TAKE"

            Case SystemTaskType.LANRONEX_EXPORT_POS_SALES
                strResult = "LANRONEX_EXPORT_POS_SALES"

            Case SystemTaskType.LANRONEX_EXPORT_POS_SALES_CONFIRM
                strResult = "LANRONEX_EXPORT_POS_SALES_CONFIRM"

            Case SystemTaskType.CA_IMPORT_CUS_INVOICE
                strResult = "CA_IMPORT_CUS_INVOICE"

            Case SystemTaskType.CA_IMPORT_CUS_REFUND_NOTE
                strResult = "CA_IMPORT_CUS_REFUND_NOTE"

            Case SystemTaskType.Refresh_Shopee_Sync_Access_Token
                strResult = "Refresh Shopee Access Token"

            Case SystemTaskType.Download_CalteVanERP_Items
                strResult = "Download CalteVan ERP Items"

            Case SystemTaskType.Download_CalteVanERP_Products
                strResult = "Download CalteVan ERP Products"

            Case SystemTaskType.Download_CalteVanERP_Orders
                strResult = "Download CalteVan ERP Orders"

            Case SystemTaskType.Generate_CalteVanERP_SalesOrder
                strResult = "Generate CalteVan ERP Sales Order"

            Case SystemTaskType.Generate_CalteVanERP_CusInvoice
                strResult = "Generate CalteVan ERP Customer Invoice"

            Case SystemTaskType.Sync_CalteVanERP_StockAdjustment
                strResult = "Sync CalteVan ERP Stock Adjustment"

            Case SystemTaskType.QUAVILOR_OMS_SH_SEND_QUANTITY
                strResult = "QUAVILOR_OMS_SH_SEND_QUANTITY"

            Case SystemTaskType.QUAVILOR_OMS_SH_RECEIVE_POS_TOKEN
                strResult = "QUAVILOR_OMS_SH_RECEIVE_POS_TOKEN"

            Case SystemTaskType.BI_ETL_PROJECT
                strResult = "BI_ETL_PROJECT"

            Case SystemTaskType.Refresh_TikTok_AccessToken
                strResult = "Refresh TikTok Access Token"

            ' These four Cases name the implicit members rather than the numbers 121 to 124, so
            ' they stay correct if those members are renumbered.
            Case SystemTaskType.Download_TikTok_Products
                strResult = "Download TikTok Products"

            Case SystemTaskType.Download_TikTok_Orders
                strResult = "Download TikTok Orders"

            Case SystemTaskType.Sync_TikTok_Quantity
                strResult = "Sync TikTok Quantity"

            Case SystemTaskType.Generate_TikTok_CusInvoice
                strResult = "Generate TikTok Customer Invoice"

            Case SystemTaskType.RFID_Antz_Post_Mark_Sold
                strResult = "RFID Antz Post Mark Sold"

            Case SystemTaskType.RFID_Antz_Post_Sales_Return
                strResult = "RFID Antz Post Sales Return"

            ' From here to the end the texts repeat the member names, except for the two RFID ones
            ' just below, which are spaced and spelled out.
            Case SystemTaskType.BRAVATOR_POWERBI_FINANCE_ACCOMPANY
                strResult = "BRAVATOR_POWERBI_FINANCE_ACCOMPANY"

            Case SystemTaskType.BRAVATOR_POWERBI_FINANCE_ACLOCATION
                strResult = "BRAVATOR_POWERBI_FINANCE_ACLOCATION"

            Case SystemTaskType.BRAVATOR_POWERBI_FINANCE_ACACCOUNTDEPARTMENT
                strResult = "BRAVATOR_POWERBI_FINANCE_ACACCOUNTDEPARTMENT"

            Case SystemTaskType.BRAVATOR_POWERBI_FINANCE_ACACCOUNTJOB
                strResult = "BRAVATOR_POWERBI_FINANCE_ACACCOUNTJOB"

            Case SystemTaskType.BRAVATOR_POWERBI_FINANCE_ACFISCALYEAR
                strResult = "BRAVATOR_POWERBI_FINANCE_ACFISCALYEAR"

            Case SystemTaskType.BRAVATOR_POWERBI_FINANCE_ACFISCALMONTH
                strResult = "BRAVATOR_POWERBI_FINANCE_ACFISCALMONTH"

            Case SystemTaskType.BRAVATOR_POWERBI_FINANCE_ACACCOUNTTYPE
                strResult = "BRAVATOR_POWERBI_FINANCE_ACACCOUNTTYPE"

            Case SystemTaskType.BRAVATOR_POWERBI_FINANCE_ACACCOUNTSPECIALTYPE
                strResult = "BRAVATOR_POWERBI_FINANCE_ACACCOUNTSPECIALTYPE"

            Case SystemTaskType.BRAVATOR_POWERBI_FINANCE_ACACCOUNTCHART
                strResult = "BRAVATOR_POWERBI_FINANCE_ACACCOUNTCHART"

            Case SystemTaskType.BRAVATOR_POWERBI_FINANCE_ACCUSTOMER
                strResult = "BRAVATOR_POWERBI_FINANCE_ACCUSTOMER"

            Case SystemTaskType.BRAVATOR_POWERBI_FINANCE_ACSUPPLIER
                strResult = "BRAVATOR_POWERBI_FINANCE_ACSUPPLIER"

            Case SystemTaskType.BRAVATOR_POWERBI_FINANCE_ACACCOUNTSTOCKLINK
                strResult = "BRAVATOR_POWERBI_FINANCE_ACACCOUNTSTOCKLINK"

            Case SystemTaskType.BRAVATOR_POWERBI_FINANCE_ACACCOUNTFIXEDASSETLINK
                strResult = "BRAVATOR_POWERBI_FINANCE_ACACCOUNTFIXEDASSETLINK"

            Case SystemTaskType.BRAVATOR_POWERBI_FINANCE_ACACCOUNTOPENBALANCE
                strResult = "BRAVATOR_POWERBI_FINANCE_ACACCOUNTOPENBALANCE"

            Case SystemTaskType.BRAVATOR_POWERBI_FINANCE_ACCUSOPENBALANCE
                strResult = "BRAVATOR_POWERBI_FINANCE_ACCUSOPENBALANCE"

            Case SystemTaskType.BRAVATOR_POWERBI_FINANCE_ACSUPOPENBALANCE
                strResult = "BRAVATOR_POWERBI_FINANCE_ACSUPOPENBALANCE"

            Case SystemTaskType.BRAVATOR_POWERBI_FINANCE_ACACCOUNTSTOCKBALANCE
                strResult = "BRAVATOR_POWERBI_FINANCE_ACACCOUNTSTOCKBALANCE"

            Case SystemTaskType.BRAVATOR_POWERBI_FINANCE_ACACOUNTGLDETAIL
                strResult = "BRAVATOR_POWERBI_FINANCE_ACACOUNTGLDETAIL"

            Case SystemTaskType.RFID_Antz_Post_ECOM_Order
                strResult = "RFID Antz Post E-Commerce Order"

            Case SystemTaskType.RFID_Antz_Post_DIST_Order
                strResult = "RFID Antz Post Distribution Order"

            Case SystemTaskType.ALROVIK_UPLOAD_POS_SALES
                strResult = "ALROVIK_UPLOAD_POS_SALES"

            Case SystemTaskType.ALROVIK_UPLOAD_POINT_REDEMPTION
                strResult = "ALROVIK_UPLOAD_POINT_REDEMPTION"

            Case SystemTaskType.ALROVIK_REQUEST_SALES_RECON
                strResult = "ALROVIK_REQUEST_SALES_RECON"
            Case SystemTaskType.ALROVIK_IMPORT_STOCK
                strResult = "ALROVIK_IMPORT_STOCK"
            Case SystemTaskType.ALROVIK_STOCK_BALANCE_INTEGRATION
                strResult = "ALROVIK_STOCK_BALANCE_INTEGRATION"
            Case SystemTaskType.ALROVIK_STOCK_COST_INTEGRATION
                strResult = "ALROVIK_STOCK_COST_INTEGRATION"
            Case SystemTaskType.ALROVIK_STOCK_MASTER_INTEGRATION
                strResult = "ALROVIK_STOCK_MASTER_INTEGRATION"
            Case SystemTaskType.ALROVIK_STOCK_MOVEMENT_INTEGRATION
                strResult = "ALROVIK_STOCK_MOVEMENT_INTEGRATION"
            Case SystemTaskType.ALROVIK_STOCK_PRICE_INTEGRATION
                strResult = "ALROVIK_STOCK_PRICE_INTEGRATION"

            Case SystemTaskType.EINVOICE_DOCUMENTS_SUBMIT
                strResult = "EINVOICE_DOCUMENTS_SUBMIT"
            Case SystemTaskType.EINVOICE_DOCUMENTS_GET_SUBMISSION
                strResult = "EINVOICE_DOCUMENTS_GET_SUBMISSION"
            Case SystemTaskType.EINVOICE_DOCUMENTS_CANCEL
                strResult = "EINVOICE_DOCUMENTS_CANCEL"
            Case SystemTaskType.EINVOICE_TIN_VALIDATION_COMPANY
                strResult = "EINVOICE_TIN_VALIDATION_COMPANY"
            Case SystemTaskType.EINVOICE_TIN_VALIDATION_LOCATION
                strResult = "EINVOICE_TIN_VALIDATION_LOCATION"
            Case SystemTaskType.EINVOICE_TIN_VALIDATION_SUPPLIER
                strResult = "EINVOICE_TIN_VALIDATION_SUPPLIER"
            Case SystemTaskType.EINVOICE_TIN_VALIDATION_CUSTOMER
                strResult = "EINVOICE_TIN_VALIDATION_CUSTOMER"
            Case SystemTaskType.EINVOICE_TIN_VALIDATION_ALL
                strResult = "EINVOICE_TIN_VALIDATION_ALL"


            Case SystemTaskType.EINVOICE_EMAIL_CUSTOMER_INVOICE
                strResult = "EINVOICE_EMAIL_CUSTOMER_INVOICE"
            Case SystemTaskType.EINVOICE_EMAIL_CUSTOMER_CREDIT_NOTE
                strResult = "EINVOICE_EMAIL_CUSTOMER_CREDIT_NOTE"
            Case SystemTaskType.EINVOICE_EMAIL_CUSTOMER_DEBIT_NOTE
                strResult = "EINVOICE_EMAIL_CUSTOMER_DEBIT_NOTE"
            Case SystemTaskType.EINVOICE_EMAIL_CUSTOMER_REFUND_NOTE
                strResult = "EINVOICE_EMAIL_CUSTOMER_REFUND_NOTE"
            Case SystemTaskType.EINVOICE_EMAIL_CUSTOMER_ADJUSTMENT
                strResult = "EINVOICE_EMAIL_CUSTOMER_ADJUSTMENT"

            Case SystemTaskType.EINVOICE_EMAIL_CUSTOMER_RECEIPT
                strResult = "EINVOICE_EMAIL_CUSTOMER_RECEIPT"
            Case SystemTaskType.EINVOICE_EMAIL_CASH_SALES
                strResult = "EINVOICE_EMAIL_CASH_SALES"

            Case SystemTaskType.DALLETOR_IMPORT_LOCATION
                strResult = "DALLETOR_IMPORT_LOCATION"

            Case SystemTaskType.DALLETOR_IMPORT_CUSTOMER
                strResult = "DALLETOR_IMPORT_CUSTOMER"

            Case SystemTaskType.DALLETOR_IMPORT_SUPPLIER
                strResult = "DALLETOR_IMPORT_SUPPLIER"

            Case SystemTaskType.DALLETOR_IMPORT_STOCK
                strResult = "DALLETOR_IMPORT_STOCK"

            Case SystemTaskType.DALLETOR_IMPORT_STOCK_HIERARCHY
                strResult = "DALLETOR_IMPORT_STOCK_HIERARCHY"

            Case SystemTaskType.DALLETOR_IMPORT_CASH_SALES_IVENDPOS
                strResult = "DALLETOR_IMPORT_CASH_SALES_IVENDPOS"

            Case SystemTaskType.DALLETOR_IMPORT_CASH_SALES_SHOPIFY
                strResult = "DALLETOR_IMPORT_CASH_SALES_SHOPIFY"

            Case SystemTaskType.VALTERIA_IMPORT_CUS_INVOICE
                strResult = "VALTERIA_IMPORT_CUS_INVOICE"

            ' Reached only by an integer cast to SystemTaskType that no member holds, such as 182
            ' or -1, since every member has a Case above. The empty string is the signal for that.
            Case Else
                strResult = String.Empty
        End Select

        Return strResult

    End Function

#Region "Smart ACC - Common Function"
    ''' <summary>
    ''' Numbered from 1, so the default value 0 names no member. GetSystemObjectType maps such a
    ''' value to R, the same letter it gives Report.
    ''' </summary>
    Enum SystemObjectType
        Screen = 1
        Process = 2
        Enquiry = 3
        Report = 4
    End Enum


    ''' <summary>
    ''' Setting MdiParent before Show makes the form open inside the parent's client area. Windows
    ''' Forms throws ArgumentException when the parent is not an MDI container, and this overload
    ''' catches nothing, so that exception reaches the caller.
    ''' </summary>
    Public Shared Sub CallMDI(ByVal fParentForm As DevExpress.XtraEditors.XtraForm, ByVal fChildForm As DevExpress.XtraEditors.XtraForm)
        With fChildForm
            .MdiParent = fParentForm
            .Show()
        End With
    End Sub

    'Call MDI Child Form
    Public Shared Sub CallMDI(ByVal fParentForm As DevExpress.XtraEditors.XtraForm, ByVal strFormName As String)
        Dim fToLoad As DevExpress.XtraEditors.XtraForm

        Try
            ' CreateInstance needs the full type name with its namespace. The True makes the match
            ' case-insensitive, and only the assembly that holds SmartLib is searched. For an
            ' unknown name it returns Nothing, so the first member access in the With block throws
            ' the NullReferenceException caught below. A found type that is not an XtraForm fails
            ' the conversion to fToLoad and goes to the general Catch.
            fToLoad = System.Reflection.Assembly.GetExecutingAssembly.CreateInstance(strFormName, True)
            With fToLoad
                .MdiParent = fParentForm
                .Show()
            End With
        Catch ex As System.NullReferenceException

            ' Any NullReferenceException raised inside the Try arrives here, not only the one
            ' caused by an unknown form name, and all of them show the same message.
            MessageBox.Show("Invalid Form name.", "Form not found")

        Catch ex As Exception

            ' ex.ToString shows the exception type, message and stack trace. Examples that land
            ' here are InvalidCastException for a type that is not an XtraForm, and
            ' MissingMethodException for a form without a public parameterless constructor.
            MessageBox.Show(ex.ToString)

        End Try
    End Sub

    'Close All MDI Child Form
    Public Shared Sub CloseAllMDI(ByVal fParentForm As DevExpress.XtraEditors.XtraForm)
        Dim chdMDI As DevExpress.XtraEditors.XtraForm
        ' MdiChildren returns an array taken at this moment, so closing children does not disturb
        ' the loop. A child whose FormClosing handler cancels stays open and the loop moves on.
        ' Each child is converted to XtraForm as the loop reaches it, so a child of another Form
        ' type throws InvalidCastException there, and children after it are not closed.
        For Each chdMDI In fParentForm.MdiChildren
            chdMDI.Close()
        Next
    End Sub

    'Minimize All MDI Child Form
    Public Shared Sub MinimizeAllMDI(ByVal fParentForm As DevExpress.XtraEditors.XtraForm)
        Dim chdMDI As DevExpress.XtraEditors.XtraForm
        ' Uses the same snapshot loop and the same XtraForm conversion as CloseAllMDI. A child
        ' that is already minimized is simply set again.
        For Each chdMDI In fParentForm.MdiChildren
            chdMDI.WindowState = FormWindowState.Minimized
        Next
    End Sub

    'Maximize All MDI Child Form
    Public Shared Sub MaximizeAllMDI(ByVal fParentForm As DevExpress.XtraEditors.XtraForm)
        Dim chdMDI As DevExpress.XtraEditors.XtraForm
        ' Uses the same snapshot loop and XtraForm conversion, setting every child to Maximized in
        ' the order MdiChildren lists them.
        For Each chdMDI In fParentForm.MdiChildren
            chdMDI.WindowState = FormWindowState.Maximized
        Next
    End Sub

    'Restore All MDI Child Form
    Public Shared Sub RestoreAllMDI(ByVal fParentForm As DevExpress.XtraEditors.XtraForm)
        Dim chdMDI As DevExpress.XtraEditors.XtraForm
        ' Normal restores each child to its non-minimized, non-maximized size and position, with
        ' the same loop and conversion as the helpers above.
        For Each chdMDI In fParentForm.MdiChildren
            chdMDI.WindowState = FormWindowState.Normal
        Next
    End Sub

    'Call Dialog Form
    Public Shared Sub CallFormAsDialog(ByVal strFormName As String)
        Dim fToLoad As DevExpress.XtraEditors.XtraForm
        Try
            ' Looks the form up by name the same way as CallMDI: full type name, case-insensitive,
            ' searched only in the assembly that holds SmartLib.
            fToLoad = System.Reflection.Assembly.GetExecutingAssembly.CreateInstance(strFormName, True)
            ' ShowDialog blocks until the form closes and sets no MDI parent. An unknown name
            ' leaves fToLoad as Nothing, so this call raises the NullReferenceException caught
            ' below.
            fToLoad.ShowDialog()
        Catch ex As System.NullReferenceException

            MessageBox.Show("Invalid Form name.", "Form not found")

        Catch ex As Exception

            MessageBox.Show(ex.ToString)

        End Try
    End Sub

    Public Shared Sub DBMakeDataTableCaptionAsColumn(ByRef dt As System.Data.DataTable)
        ' DataColumn.Caption already returns ColumnName while no caption is set, so this only
        ' changes columns that were given a different caption. Setting a caption does not alter
        ' the Columns collection, so the For Each keeps running.
        For Each dc As DataColumn In dt.Columns
            dt.Columns(dc.ColumnName).Caption = dc.ColumnName
        Next
    End Sub

    Public Shared Sub DBMakeGridViewCaptionAsColumnName(ByRef gv As DevExpress.XtraGrid.Views.Grid.GridView, ByRef dt As System.Data.DataTable)
        For Each dc As DataColumn In dt.Columns
            ' The names come from dt, not from the view. The view must therefore hold a column
            ' under each of dt's column names for every lookup here to find one.
            gv.Columns(dc.ColumnName).Caption = dc.ColumnName
        Next
    End Sub

    ''' <summary>
    ''' Replaces the destination's rows with copies of the source rows, matching columns by name.
    ''' Source columns A, B, C and destination columns A, C, D give new rows that take A and C and
    ''' leave D at its default.
    ''' </summary>
    Public Shared Sub DBCopyDataTableToDataTableWithColumnExists(ByVal dtSource As System.Data.DataTable, ByVal dtDestination As System.Data.DataTable)

        ' Rows.Clear removes the old rows outright instead of marking them Deleted, so an adapter
        ' Update on the destination afterwards issues no deletes for them.
        dtDestination.Rows.Clear()

        For Each drFrom As DataRow In dtSource.Rows
            With dtDestination
                Dim drTo As DataRow = .NewRow
                For Each dc As DataColumn In dtSource.Columns
                    ' Names found only in the source are skipped. Destination columns with no
                    ' source match keep the DefaultValue, or DBNull, that NewRow gave them.
                    If .Columns.Contains(dc.ColumnName) Then
                        ' A value the destination column's type cannot hold throws here. The copy
                        ' then stops, and the rows already added stay in the destination.
                        drTo(dc.ColumnName) = drFrom(dc.ColumnName)
                    End If
                Next
                ' Rows enter with RowState Added. Unique and primary-key constraints on the
                ' destination are checked at this point, so a clash throws here.
                .Rows.Add(drTo)
            End With
        Next

    End Sub
    ''' <summary>
    ''' Maps an object type to its one-letter code: S for Screen, P for Process, Q for Enquiry and R
    ''' for Report.
    ''' </summary>
    Public Shared Function GetSystemObjectType(ByVal enumSystemObjectType As SystemObjectType) As String

        Select Case enumSystemObjectType
            Case SystemObjectType.Screen
                Return "S"
            Case SystemObjectType.Process
                Return "P"
            Case SystemObjectType.Enquiry
                Return "Q"

            Case SystemObjectType.Report
                Return "R"
        End Select

        ' Reached for values outside 1 to 4, such as CType(0, SystemObjectType), which therefore
        ' also yield R.
        Return "R"
    End Function

    Public Shared Function SmartMaxDate() As DateTime
        ' Each call returns a new midnight value with DateTimeKind.Unspecified. Both this value
        ' and SmartMinDate lie inside the range SqlDbType.DateTime accepts, 1753 to 9999.
        Return New DateTime(3000, 1, 1)
    End Function

    Public Shared Function SmartMinDate() As DateTime
        Return New DateTime(1899, 1, 1)
    End Function

    Public Shared Sub OpenURL(ByVal URL As String)
        ' Hands the string to Process.Start and catches nothing. A string the system cannot open
        ' raises its exception, such as Win32Exception, in the caller.
        System.Diagnostics.Process.Start(URL)
    End Sub

    Public Shared Function HasChanges(ByVal dataSet As DataSet) As Boolean
        ' A missing DataSet counts as having no changes.
        If dataSet Is Nothing Then
            Return False
        End If

        ' Walks every table, row and column and stops at the first change found, so work ends
        ' early on a changed set. A table with no columns never reaches the RowState test, so its
        ' rows count as unchanged.
        For tableIndex As Integer = 0 To dataSet.Tables.Count - 1
            For rowIndex As Integer = 0 To dataSet.Tables(tableIndex).Rows.Count - 1
                For columnIndex As Integer = 0 To dataSet.Tables(tableIndex).Columns.Count - 1
                    ' An Added row has no Original version and a Deleted row has no Current
                    ' version, so this test must come before the comparison below, which would
                    ' otherwise throw.
                    If dataSet.Tables(tableIndex).Rows(rowIndex).RowState = DataRowState.Added OrElse dataSet.Tables(tableIndex).Rows(rowIndex).RowState = DataRowState.Deleted Then
                        Return True
                    End If
                    ' Equals compares the boxed values, and DBNull equals DBNull. A cell set from
                    ' 1 to 2 and then back to 1 compares equal, so that row reports no change even
                    ' though its RowState is Modified.
                    If Not (dataSet.Tables(tableIndex).Rows(rowIndex)(columnIndex, DataRowVersion.Original).Equals(dataSet.Tables(tableIndex).Rows(rowIndex)(columnIndex, DataRowVersion.Current))) Then
                        Return True
                    End If
                Next
            Next
        Next

        ' Reached when every cell of every Unchanged or Modified row still equals its original
        ' value.
        Return False
    End Function
#End Region

    ''' <summary>
    ''' Returns Y for True and N for False; no other value is possible.
    ''' </summary>
    Public Shared Function ConvertBooleanToYN(ByVal bValue As Boolean) As String
        If bValue Then
            Return "Y"
        Else
            Return "N"
        End If
    End Function

    'Compress a byte array into a new byte array
    Public Shared Function Compress(ByVal data As Byte()) As Byte()
        Using compressedStream As New IO.MemoryStream
            ' The GZip stream writes its compressed output into compressedStream. Passing Nothing
            ' for data throws on data.Length, while an empty array still yields a valid GZip
            ' header and an empty body.
            Using zipStream As New IO.Compression.GZipStream(compressedStream, System.IO.Compression.CompressionMode.Compress)
                zipStream.Write(data, 0, data.Length)
                ' GZipStream writes its final block and footer only when it is closed, so calling
                ' ToArray before this would return truncated data that Decompress cannot read to
                ' the end.
                zipStream.Close()
                ' Closing the GZip stream also closed compressedStream, but MemoryStream.ToArray
                ' still returns its bytes after it is closed.
                Return compressedStream.ToArray()
            End Using
        End Using
    End Function

    'Decompress a byte array into a string
    Public Shared Function Decompress(ByVal data As Byte()) As String
        ' Expects GZip data, as made by Compress. Other bytes throw InvalidDataException on the
        ' first Read.
        Using compressedStream As New IO.MemoryStream(data)
            Using zipStream As New IO.Compression.GZipStream(compressedStream, System.IO.Compression.CompressionMode.Decompress)
                ' The 30000-byte buffer only sets the chunk size for each read; output of any
                ' length is collected.
                Dim buffer As Byte() = New Byte(29999) {}
                Dim memoryStream As New IO.MemoryStream()
                Dim size As Integer

                Do
                    ' Read can return fewer bytes than asked before the end, and returns 0 only
                    ' once the stream is finished. That is why the loop ends on 0 rather than on a
                    ' short read.
                    size = zipStream.Read(buffer, 0, buffer.Length)
                    If (size > 0) Then
                        memoryStream.Write(buffer, 0, size)
                    End If
                Loop While (size > 0)
                ' Decodes as UTF-8 with no check on the content. Bytes that are not valid UTF-8
                ' become replacement characters, and a leading byte-order mark stays in the string
                ' as U+FEFF. Compress(Encoding.UTF8.GetBytes("abc")) passed back through here
                ' gives "abc".
                Return System.Text.Encoding.UTF8.GetString(memoryStream.ToArray())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns the stored AcCalteVanOrderMID for this company, store and order if a row exists,
    ''' and otherwise a fresh GUID string. An order seen before keeps its id, and an unseen one gets
    ''' a new id.
    ''' </summary>
    Public Shared Function GetCalteVanNewTransactionID(ByVal paramAcCompanyID As String, ByVal paramAcCalteVanStoreID As String, ByVal paramSG_Order_ID As String, ByVal paramConnection As SqlClient.SqlConnection) As String

        ' This GUID is the result whenever no row is found.
        GetCalteVanNewTransactionID = System.Guid.NewGuid.ToString

        ' The parameterised query keeps the three values out of the SQL text. Fill opens a closed
        ' connection itself and closes it again afterwards, and leaves an already open one open,
        ' so callers may pass either.
        Using daCalteVanOrderUID As New SqlClient.SqlDataAdapter("SELECT AcCalteVanOrderMID FROM AcCalteVanOrderM WHERE AcCompanyID = @AcCompanyID AND AcCalteVanStoreID =  @AcCalteVanStoreID AND SG_Order_ID = @SG_Order_ID", paramConnection)

            With daCalteVanOrderUID
                .SelectCommand.CommandType = CommandType.Text
                ' The wait limit is 600 seconds, that is ten minutes, before the query times out.
                .SelectCommand.CommandTimeout = 600

                With .SelectCommand.Parameters
                    .AddWithValue("AcCompanyID", paramAcCompanyID)
                    .AddWithValue("AcCalteVanStoreID", paramAcCalteVanStoreID)
                    .AddWithValue("SG_Order_ID", paramSG_Order_ID)
                End With

                ' Any error is passed on to the caller. This includes a timeout, a connection
                ' failure, or a parameter passed as Nothing, which SqlClient reports as not
                ' supplied. A failed lookup therefore never looks like an unseen order.
                Try
                    Dim dtCalteVanOrder As New DataTable
                    .Fill(dtCalteVanOrder)

                    ' Only the first matching row is read if several match. With none, the GUID
                    ' set at the start stands.
                    If dtCalteVanOrder.Rows.Count > 0 Then
                        ' A NULL in this column comes back as an empty string through
                        ' DBNull.ToString, not as a new GUID.
                        GetCalteVanNewTransactionID = dtCalteVanOrder.Rows(0).Item("AcCalteVanOrderMID").ToString
                    End If

                Catch ex As Exception
                    ' Throw with no operand rethrows the same exception with its original stack
                    ' trace.
                    Throw
                End Try
            End With
        End Using
    End Function

    ''' <summary>
    ''' Same lookup-or-new-GUID rule as GetCalteVanNewTransactionID, here on AcO2OEcomOrderM keyed
    ''' by company, store and O2OEcom order id. Errors are passed on to the caller in the same
    ''' way.
    ''' </summary>
    Public Shared Function GetO2OEcomNewTransactionID(ByVal paramAcCompanyID As String, ByVal paramAcO2OEcomStoreID As String, ByVal paramO2OEcom_Order_ID As String, ByVal paramConnection As SqlClient.SqlConnection) As String

        GetO2OEcomNewTransactionID = System.Guid.NewGuid.ToString

        ' Built like the CalteVan order lookup. Fill manages a closed connection itself, and the
        ' wait limit is 600 seconds.
        Using daO2OEcomOrderUID As New SqlClient.SqlDataAdapter("SELECT AcO2OEcomOrderMID FROM AcO2OEcomOrderM WHERE AcCompanyID = @AcCompanyID AND AcO2OEcomStoreID =  @AcO2OEcomStoreID AND O2OEcom_Order_ID = @O2OEcom_Order_ID", paramConnection)

            With daO2OEcomOrderUID
                .SelectCommand.CommandType = CommandType.Text
                .SelectCommand.CommandTimeout = 600

                With .SelectCommand.Parameters
                    .AddWithValue("AcCompanyID", paramAcCompanyID)
                    .AddWithValue("AcO2OEcomStoreID", paramAcO2OEcomStoreID)
                    .AddWithValue("O2OEcom_Order_ID", paramO2OEcom_Order_ID)
                End With

                Try
                    Dim dtO2OEcomOrder As New DataTable
                    .Fill(dtO2OEcomOrder)

                    ' Takes the first matching row only. With no match, the GUID assigned above is
                    ' returned.
                    If dtO2OEcomOrder.Rows.Count > 0 Then
                        GetO2OEcomNewTransactionID = dtO2OEcomOrder.Rows(0).Item("AcO2OEcomOrderMID").ToString
                    End If

                Catch ex As Exception
                    Throw
                End Try
            End With
        End Using
    End Function

    ''' <summary>
    ''' Same lookup-or-new-GUID rule as GetCalteVanNewTransactionID, here on AcCalteVanCustomerM
    ''' keyed by company, store and SG_CustomerID. Errors are passed on to the caller in the same
    ''' way.
    ''' </summary>
    Public Shared Function GetCalteVanNewCustomerTransactionID(ByVal paramAcCompanyID As String, ByVal paramAcCalteVanStoreID As String, ByVal paramSG_CustomerID As String, ByVal paramConnection As SqlClient.SqlConnection) As String

        GetCalteVanNewCustomerTransactionID = System.Guid.NewGuid.ToString

        ' Built like the other two lookups, with the same connection handling and the same
        ' 600-second wait limit.
        Using daCalteVanCustomerUID As New SqlClient.SqlDataAdapter("SELECT AcCalteVanCustomerMID FROM AcCalteVanCustomerM WHERE AcCompanyID = @AcCompanyID AND AcCalteVanStoreID =  @AcCalteVanStoreID AND SG_CustomerID = @SG_CustomerID", paramConnection)

            With daCalteVanCustomerUID
                .SelectCommand.CommandType = CommandType.Text
                .SelectCommand.CommandTimeout = 600

                With .SelectCommand.Parameters
                    .AddWithValue("AcCompanyID", paramAcCompanyID)
                    .AddWithValue("AcCalteVanStoreID", paramAcCalteVanStoreID)
                    .AddWithValue("SG_CustomerID", paramSG_CustomerID)
                End With

                Try
                    Dim dtCalteVanCustomer As New DataTable
                    .Fill(dtCalteVanCustomer)

                    ' Takes the first matching row only. A NULL id comes back as an empty string,
                    ' and no match keeps the fresh GUID.
                    If dtCalteVanCustomer.Rows.Count > 0 Then
                        GetCalteVanNewCustomerTransactionID = dtCalteVanCustomer.Rows(0).Item("AcCalteVanCustomerMID").ToString
                    End If

                Catch ex As Exception
                    Throw
                End Try
            End With
        End Using
    End Function

    ''' <summary>
    ''' Rounds an amount to the nearest five cents. It first rounds to cents, then works on the
    ''' magnitude and restores the sign, so -10.13 gives -10.15 just as 10.13 gives 10.15.
    ''' </summary>
    Public Shared Function RoundCent(ByVal sValue As String) As Decimal
        ' CDec reads the text with the current culture, so the decimal and group separators must
        ' match it. Text that is not a number throws InvalidCastException.
        Dim bValue As Decimal = CDec(sValue)
        ' N2 rounds to two decimals with halves away from zero, for example 10.125 to 10.13. Its
        ' last character is then the cent digit.
        Dim ss As String = bValue.ToString("N2")
        Dim sg As Boolean
        Dim value As Decimal = CDec(ss)
        Dim ia As Integer

        If value < 0 Then
            sg = True
            value = value * -1
        Else
            sg = False
        End If

        ' ia is the second decimal digit of the amount already rounded to cents, and it picks one
        ' of the four branches below.
        ia = CInt(ss.Chars(ss.Length - 1).ToString)

        ' Cent digit 1 or 2 rounds down. For 10.12, RoundValue(10.12, 1) gives 10.1.
        If ia > 0 And ia <= 2 Then
            If sg Then
                Return CDec(SmartLib.RoundValue(value, 1)) * -1
            Else
                Return CDec(SmartLib.RoundValue(value, 1))
            End If
        ElseIf ia >= 3 And ia <= 4 Then
            If sg Then
                ' The 0.05 literal is a Double, so in this branch and the next the sum is computed
                ' in Double and converted to Decimal on return.
                Return (CDec(SmartLib.RoundValue(value, 1)) + 0.05) * -1
            Else
                ' Cent digit 3 or 4 moves to the five. For 10.13, RoundValue gives 10.1, plus 0.05
                ' makes 10.15.
                Return CDec(SmartLib.RoundValue(value, 1)) + 0.05
            End If
        ElseIf ia >= 5 And ia <= 7 Then
            If sg Then
                Return (CDec(SmartLib.RoundValue(value, 1)) - 0.05) * -1
            Else
                ' Cent digit 5 to 7 also lands on the five, from above. For 10.16, RoundValue
                ' gives 10.2, minus 0.05 makes 10.15, and 10.15 itself gives 10.2 minus 0.05,
                ' which is 10.15 again.
                Return CDec(SmartLib.RoundValue(value, 1)) - 0.05
            End If
        Else
            ' Cent digit 0, 8 or 9 rounds to the nearest tenth. 10.10 stays 10.1, while 10.18 goes
            ' up to 10.2.
            If sg Then
                Return CDec(SmartLib.RoundValue(value, 1)) * -1
            Else
                Return CDec(SmartLib.RoundValue(value, 1))
            End If
        End If
    End Function

    'By Checked Examples
    'Take the following three cases for example: Rounding the value 25.555 results in 25.56. Rounding the value 54.32499 results in 54.32.
    Public Shared Function RoundValue(nValue As Decimal, nDigits As Integer) As Decimal

        'checks if nValue is less than 0 means negative, convert to positive, then convert to negative by *-1
        'mind that negative - to positive +
        '		negative + to positve - 

        Dim sg As Boolean = CBool(nValue < 0)

        ' Rounding the magnitude and then restoring the sign sends halves away from zero on both
        ' sides. With one digit, 1.25 gives 1.3 and -1.25 gives -1.3.
        If sg Then
            nValue = nValue * -1
            ' 10 ^ nDigits is a Double, so the scaled value, Int and the division all run in
            ' Double, and the result is converted back to Decimal on return.
            Return (Int(nValue * (10 ^ nDigits) + 0.5) / (10 ^ nDigits)) * -1
        Else
            'Mind the VB.Net function Int() and Fix() differ when applied to negative numbers.
            '	Int() returns the first negative integer equal to or less than the number.
            '	Fix() returns the first negative integer greater than or equal to the number.
            '	For positive numbers, Int() returns the first positive integer that is less than or equal to the number, and Fix() results in the whole number part of the number, or the first integer less than or equal to the number.

            'http://www.exceluser.com/resources/excelvba_roundingup.htm
            'http://msdn.microsoft.com/en-us/library/epw5xda7(v=vs.71).aspx
            Return (Int(nValue * (10 ^ nDigits) + 0.5) / (10 ^ nDigits))
        End If

    End Function

    Public Shared Function RoundTo(ByVal value As Double, ByVal digit As Integer) As Decimal
        ' Math.Round works on the Double and returns a Double, which becomes Decimal on return, so
        ' midpoints are judged on the binary value. 2.675 is stored slightly below 2.675 and gives
        ' 2.67 at two digits. Math.Round throws ArgumentOutOfRangeException when digit is outside
        ' 0 to 15.
        Return Math.Round(value, digit, MidpointRounding.AwayFromZero)
    End Function

    Public Shared Function DoFileNameAutoCorrection(paramFileName As String) As String

        Dim strResult As String = String.Empty

        ' After VB's doubled quotes, the class matches one character among backslash, ~ # % & * {
        ' } / : < > ? | and the double quote, with the trailing - taken as a literal hyphen too.
        Dim pattern As String = "[\\~#%&*{}/:<>?|\""""-]"
        Dim replacement As String = "_"

        Dim strOriginalText As String = paramFileName

        Dim rgx As New Regex(pattern)

        ' Each matched character becomes one underscore and everything else is kept, so
        ' "a/b:c-d.txt" becomes "a_b_c_d.txt". An empty name stays empty, and Nothing makes
        ' Regex.Replace throw ArgumentNullException.
        Return rgx.Replace(strOriginalText, replacement)
    End Function

End Class
