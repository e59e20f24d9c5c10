' Shared helpers for a WinForms application that uses DevExpress forms and grids over SQL Server.
' Two enums name the kinds of screen objects and background tasks. SystemTaskTypeToString turns a
' task kind into its text, and LegacyTaskTypeToCurrent rewrites a few older texts into that same
' current form. Other members open, close or resize MDI child forms, by instance or by type name
' through reflection, and set captions on or copy DataTables. They also detect pending DataSet
' edits, gzip bytes, find or mint GUID keys for imported records, round amounts to five-cent steps
' and clean file names. Every member is Shared and no field is kept, so no call depends on an
' earlier one.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text.RegularExpressions

Imports DevExpress.XtraEditors


''' <summary>
''' The class has no fields, so callers reach every helper through the class name and nothing
''' carries over from one call to the next.
''' </summary>
Public Class SmartLib

    ''' <summary>
    ''' These are the object kinds that GetSystemObjectType turns into one-letter codes. Numbering
    ''' starts at 1, so an unset variable of this type holds 0, which names no member.
    ''' </summary>
    Public Enum SystemObjectType
        Screen = 1
        Process = 2
        Enquiry = 3
        Report = 4
    End Enum

    ''' <summary>
    ''' Each member carries an explicit number, so its integer stays the same wherever it sits in
    ''' the list. A new member needs an unused number, at present the one after 277. VB accepts
    ''' duplicate values without complaint, and two names sharing a number would make
    ''' SystemTaskTypeToString return the text of whichever Case for that value comes first. A new
    ''' member also needs its own Case there, or its text comes back as String.Empty.
    ''' </summary>
    Public Enum SystemTaskType

        ''' <summary>
        ''' Zero is a real task here, so a SystemTaskType field that was never assigned reads as
        ''' this member rather than as "no task".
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
        ''' This group and many later ones get their own identifier, underscores kept, back from
        ''' SystemTaskTypeToString, whereas the groups above get spaced title-case text.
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


        'Version 4.782.0-B20220118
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


        'Below are WMSBCS
        'Version 4.782.0-B20220207
        WMSBCS_EXP_SUPPLIER = 61
        ''' <summary>
        ''' The EXP members come back spelled out as EXPORT. For example, WMSBCS_EXP_STOCK gives
        ''' WMSBCS_EXPORT_STOCK, so the text cannot be rebuilt from the member name by reflection or
        ''' ToString.
        ''' </summary>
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

        'Version 4.782.0-B20220209
        WMSBCS_IMP_SUPPLIER_GRN = 75
        ''' <summary>
        ''' Likewise, each IMP member comes back spelled out as IMPORT, e.g. WMSBCS_IMP_STOCK_TAKE
        ''' gives WMSBCS_IMPORT_STOCK_TAKE.
        ''' </summary>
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

        'Version B20220408
        WMSBCS_IMP_SUPPLIER_PR_ORP = 88

        'Version B20220613
        WMSBCS_IMP_SUPPLIER_GRN_ZALVENIX_INTERCO = 89
        WMSBCS_IMP_CUSTOMER_INV_ZALVENIX_INTERCO = 90

        'Below are Lazada, Shopee & BILL-X
        'Version 4.782.0-B20220708
        SHOPPE2GO_Upload_New_Price_Products = 91
        SHOPPE2GO_Upload_Products_Quantity_From_Excel = 92

        'Version 4.782.0-B20221018
        Sync_Lazada_Quantity = 93
        Sync_Shopee_Quantity = 94
        Sync_CalteVan_Quantity = 95

        'Version 4.782.0-B20221129
        Export_Lazada_Products_To_Excel = 96
        Export_Shopee_Products_To_Excel = 97
        Sync_Lazada_Quantity_From_Excel = 98
        Sync_Shopee_Quantity_From_Excel = 99

        'Version 4.782.0-B20230130
        Send_Scheduled_Emails = 100

        'Version 4.782.0-B20230309
        Download_O2OEcom_Products = 101
        Download_O2OEcom_Orders = 102
        Generate_O2OEcom_CusInvoice = 103

        'Version 4.782.0-B20230601
        LANRONEX_IMPORT_STOCK = 104
        LANRONEX_IMPORT_STOCK_FULL = 105
        LANRONEX_IMPORT_INVENTORY_AS_STOCK_TAKE = 106
        LANRONEX_EXPORT_POS_SALES = 107
        LANRONEX_EXPORT_POS_SALES_CONFIRM = 108

        'Version 4.782.0-B20230628
        BILLX_Upload_New_Price_Products = 109

        'Version 4.782.0-B20231024
        Refresh_Shopee_Sync_Access_Token = 110

        Download_CalteVanERP_Items = 111
        Download_CalteVanERP_Products = 112
        Download_CalteVanERP_Orders = 113
        Generate_CalteVanERP_SalesOrder = 114
        Generate_CalteVanERP_CusInvoice = 115
        Sync_CalteVanERP_StockAdjustment = 116

        'Version 4.782.0-B20231220
        QUAVILOR_OMS_SH_SEND_QUANTITY = 117
        QUAVILOR_OMS_SH_RECEIVE_POS_TOKEN = 118

        'Version 4.782.0-B20240315
        BI_ETL_PROJECT = 119

        'Version 4.782.0-B20240723
        Refresh_TikTok_AccessToken = 120
        Download_TikTok_Products = 121
        Download_TikTok_Orders = 122
        Sync_TikTok_Quantity = 123
        Generate_TikTok_CusInvoice = 124

        'Version 4.782.0-B20250214
        MYWAVE_POWERBI_FINANCE_ACCOMPANY = 125
        MYWAVE_POWERBI_FINANCE_ACLOCATION = 126
        MYWAVE_POWERBI_FINANCE_ACACCOUNTDEPARTMENT = 127
        MYWAVE_POWERBI_FINANCE_ACACCOUNTJOB = 128
        MYWAVE_POWERBI_FINANCE_ACFISCALYEAR = 129
        MYWAVE_POWERBI_FINANCE_ACFISCALMONTH = 130
        MYWAVE_POWERBI_FINANCE_ACACCOUNTTYPE = 131
        MYWAVE_POWERBI_FINANCE_ACACCOUNTSPECIALTYPE = 132
        MYWAVE_POWERBI_FINANCE_ACACCOUNTCHART = 133
        MYWAVE_POWERBI_FINANCE_ACCUSTOMER = 134
        MYWAVE_POWERBI_FINANCE_ACSUPPLIER = 135
        MYWAVE_POWERBI_FINANCE_ACACCOUNTSTOCKLINK = 136
        MYWAVE_POWERBI_FINANCE_ACACCOUNTFIXEDASSETLINK = 137
        MYWAVE_POWERBI_FINANCE_ACACCOUNTOPENBALANCE = 138
        MYWAVE_POWERBI_FINANCE_ACCUSOPENBALANCE = 139
        MYWAVE_POWERBI_FINANCE_ACSUPOPENBALANCE = 140
        MYWAVE_POWERBI_FINANCE_ACACCOUNTSTOCKBALANCE = 141
        MYWAVE_POWERBI_FINANCE_ACACOUNTGLDETAIL = 142

        'Version B20250131
        RFID_Antz_Post_ECOM_Order = 143
        RFID_Antz_Post_DIST_Order = 144

        Send_Scheduled_WhatsApp = 145

        ' Version 4.782.0-B20250414
        ALROVIK_UPLOAD_POS_SALES = 146
        ALROVIK_UPLOAD_POINT_REDEMPTION = 147
        ALROVIK_REQUEST_SALES_RECON = 148
        ALROVIK_IMPORT_STOCK = 149

        ALROVIK_STOCK_MASTER_INTEGRATION = 150
        ALROVIK_STOCK_COST_INTEGRATION = 151
        ALROVIK_STOCK_PRICE_INTEGRATION = 152
        ALROVIK_STOCK_BALANCE_INTEGRATION = 153
        ALROVIK_STOCK_MOVEMENT_INTEGRATION = 154

        ' Version 4.782.0-B20250407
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

        'Version 4.782.0-B20250506
        CA_IMPORT_CUS_INVOICE = 170
        CA_IMPORT_CUS_REFUND_NOTE = 171

        'Version 4.782.0-B20250519
        RFID_Antz_Post_Mark_Sold = 172
        RFID_Antz_Post_Sales_Return = 173

        'Version 4.782.0-B20250716
        DALLETOR_IMPORT_LOCATION = 174
        DALLETOR_IMPORT_CUSTOMER = 175
        DALLETOR_IMPORT_SUPPLIER = 176
        DALLETOR_IMPORT_STOCK = 177
        DALLETOR_IMPORT_STOCK_HIERARCHY = 178
        DALLETOR_IMPORT_CASH_SALES_IVENDPOS = 179
        DALLETOR_IMPORT_CASH_SALES_SHOPIFY = 180

        'Version 4.782.0-B20250729
        VALTERIA_IMPORT_CUS_INVOICE = 181
        VALTERIA_IMPORT_CUS_CREDIT_NOTE = 182
        VALTERIA_IMPORT_CUS_DEBIT_NOTE = 183

        'Version 4.782.0-B20250710
        Update_Stock_Company_Quantity_Minimum_Level = 184

        'Version 4.782.0-B20250801
        XILNEX_DOWNLOAD_ALL_LOCATION = 185
        XILNEX_SYNC_CASHSALES = 186

        'Version 4.782.0-B20250521
        BRIDADOR_IMPORT_CUS_CASH_SALES = 187

        'Version 4.782.0-B20250822
        AUTO_REPLENISH_DOCUMENT = 188

        'Version 4.782.0-B20250822
        DORVITIA_IMPORT_STOCK = 189
        DORVITIA_IMPORT_CUS_INVOICE = 190
        DORVITIA_IMPORT_CUS_CREDIT_NOTE = 191
        DORVITIA_IMPORT_CUS_DEBIT_NOTE = 192
        XILNEX_UPLOAD_SALES_INVOICE = 193

        'Version 4.782.0-B20250826
        AUTO_APPROVAL_CUT_OFF = 194

        'Version 4.782.0-B20250913
        MELDARIA_IMPORT_CUS_INVOICE = 195
        MELDARIA_IMPORT_CUS_CREDIT_NOTE = 196
        MELDARIA_IMPORT_CUS_DEBIT_NOTE = 197
        MELDARIA_IMPORT_SUP_INVOICE = 198
        MELDARIA_IMPORT_SUP_CREDIT_NOTE = 199
        MELDARIA_IMPORT_SUP_DEBIT_NOTE = 200

        'Version 4.782.0-B20250918
        Download_CalteVanERP_Items_Delta = 201
        Download_CalteVanERP_Products_Delta = 202
        Download_CalteVanERP_Orders_Delta = 203

        'Version 4.782.0-B20250924
        WELVIZO_IMPORT_CUS_CASH_SALES = 204
        WELVIZO_IMPORT_CUS_INVOICE = 205
        WELVIZO_IMPORT_CUS_CREDIT_NOTE = 206

        'Version 4.782.0-B20250924
        BRAVATEC_IMPORT_CUS_INVOICE = 207
        BRAVATEC_IMPORT_CUS_CREDIT_NOTE = 208
        BRAVATEC_IMPORT_CUS_DEBIT_NOTE = 209
        BRAVATEC_IMPORT_SUP_INVOICE = 210
        BRAVATEC_IMPORT_SUP_CREDIT_NOTE = 211
        BRAVATEC_IMPORT_SUP_DEBIT_NOTE = 212

        'Version B20251007
        SYLANOR_IMPORT_CUSTOMER = 213
        SYLANOR_IMPORT_CUS_INVOICE = 214
        SYLANOR_IMPORT_CUS_CREDIT_NOTE = 215
        SYLANOR_IMPORT_CUS_DEBIT_NOTE = 216
        SYLANOR_IMPORT_SUPPLIER = 217
        SYLANOR_IMPORT_SUP_INVOICE = 218
        SYLANOR_IMPORT_SUP_CREDIT_NOTE = 219
        SYLANOR_IMPORT_SUP_DEBIT_NOTE = 220

        'Version B20251009
        EVVALOR_IMPORT_CUS_DEBIT_NOTE = 221

        'Version B20251012
        BRAVETOR_IMPORT_CUSTOMER = 222
        BRAVETOR_IMPORT_CUS_INVOICE = 223
        BRAVETOR_IMPORT_CUS_CREDIT_NOTE = 224
        BRAVETOR_IMPORT_CUS_DEBIT_NOTE = 225
        BRAVETOR_IMPORT_SUPPLIER = 226
        BRAVETOR_IMPORT_SUP_INVOICE = 227
        BRAVETOR_IMPORT_SUP_CREDIT_NOTE = 228
        BRAVETOR_IMPORT_SUP_DEBIT_NOTE = 229

        FENNEVEX_IMPORT_CUS_INVOICE = 230
        FENNEVEX_IMPORT_CUS_CREDIT_NOTE = 231
        FENNEVEX_IMPORT_CUS_DEBIT_NOTE = 232

        'Version 4.782.0-B20251104
        Create_CalteVanERP_PurchaseOrder = 233

        MELMERIO_IMPORT_CUSTOMER = 234
        MELMERIO_IMPORT_CUS_INVOICE = 235
        MELMERIO_IMPORT_CUS_CASH_SALES = 236
        MELMERIO_IMPORT_CUS_CREDIT_NOTE = 237
        MELMERIO_IMPORT_CUS_DEBIT_NOTE = 238
        MELMERIO_IMPORT_SUPPLIER = 239
        MELMERIO_IMPORT_SUP_INVOICE = 240
        MELMERIO_IMPORT_SUP_CREDIT_NOTE = 241
        MELMERIO_IMPORT_SUP_DEBIT_NOTE = 242

        'Version 4.782.0-B20251125
        AUTO_VOID_ALL_EXPIRED_PO = 243

        'Version 4.782.0-B20251129
        EINVOICE_CONSOLIDATE_GENERATE = 244

        'Version 4.782.0-B20251216
        PROCESS_SCHEDULED_STOCK_PRICE_UPDATER = 245

        'Version 4.782.0-B20251216
        RENDATIX_IMPORT_CUS_CASH_SALES = 246

        'Version 4.782.0-B20260212
        PROCESS_PROMOTION_PRICE_IMPACT_SWEEP = 247

        'Version 4.782.0-B20260224
        GRABMART_REFRESH_TOKEN = 248
        NOTICE_GRABMART_NEW_MENU_GET_FROM_DYNAMOD = 249
        UPLOAD_GRABMART_CAMPAIGN_GET_FROM_DYNAMOD = 250
        UPDATE_GRABMART_CAMPAIGN_GET_FROM_DYNAMOD = 251
        DELETE_GRABMART_CAMPAIGN_GET_FROM_DYNAMOD = 252
        UPDATE_GRABMART_MENU_ITEM = 253
        UPDATE_GRABMART_MENU_ITEM_MODIFIER = 254
        GRABFOOD_REFRESH_TOKEN = 255
        GRABFOOD_MENU_SYNC_STATE = 256
        UPDATE_GRABFOOD_MENU_ITEM = 257
        UPDATE_GRABFOOD_MENU_ITEM_MODIFIER = 258
        UPLOAD_GRABFOOD_CAMPAIGN_GET_FROM_DYNAMOD = 259
        UPDATE_GRABFOOD_CAMPAIGN_GET_FROM_DYNAMOD = 260
        DELETE_GRABFOOD_CAMPAIGN_GET_FROM_DYNAMOD = 261
        NOTICE_GRABFOOD_NEW_MENU_GET_FROM_DYNAMOD = 262

        'Version 4.782.0-B20260225
        RENDATIX_IMPORT_CUSTOMER = 263
        RENDATIX_IMPORT_CUS_INVOICE = 264
        RENDATIX_IMPORT_CUS_CREDIT_NOTE = 265
        RENDATIX_IMPORT_CUS_DEBIT_NOTE = 266
        RENDATIX_IMPORT_SUPPLIER = 267
        RENDATIX_IMPORT_SUP_INVOICE = 268
        RENDATIX_IMPORT_SUP_CREDIT_NOTE = 269
        RENDATIX_IMPORT_SUP_DEBIT_NOTE = 270

        'Version 4.782.0-B20260317
        SSP_FILE_SYNC = 271

        'Version 4.782.0-B20260428
        SHOPIFY_REFRESH_ACCESS_TOKEN = 272
        SHOPIFY_DOWNLOAD_PRODUCTS = 273
        SHOPIFY_DOWNLOAD_ORDERS = 274
        SHOPIFY_SYNC_QUANTITY = 275
        SHOPIFY_GENERATE_CUS_INVOICE = 276

        'Version 4.782.0-B20260626
        APPROVAL_EMAIL = 277

    End Enum

    ''' <summary>
    ''' Returns the text for a task kind through one Select Case that holds a literal for each
    ''' member it lists. The text follows no single rule. Some members give spaced title case, so
    ''' Post_Pending_Cash_Sales gives Post Pending Cash Sales; others give their identifier
    ''' unchanged, and a few differ from their name in words or spelling. Code that compares task
    ''' text must use this function's output, not the enum's ToString. LegacyTaskTypeToCurrent
    ''' depends on the exact strings returned here for the members it maps to.
    ''' </summary>
    Public Shared Function SystemTaskTypeToString(paramSystemTaskType As SystemTaskType) As String

        ' Starting empty means a value that matches no Case still returns String.Empty; the Case
        ' Else below sets the same value.
        Dim strRet As String = String.Empty

        Select Case paramSystemTaskType
            Case SystemTaskType.Post_Pending_Cash_Sales
                strRet = "Post Pending Cash Sales"
            Case SystemTaskType.Post_Pending_Other_Documents
                strRet = "Post Pending Other Documents"
            Case SystemTaskType.Post_Deferred_Stock_Cost
                strRet = "Post Deferred Stock Cost"
            Case SystemTaskType.Recalculate_Stock_Balance
                strRet = "Recalculate Stock Balance"
            Case SystemTaskType.Recalculate_Customer_Balance
                strRet = "Recalculate Customer Balance"
            Case SystemTaskType.Recalculate_Member_Points
                strRet = "Recalculate Member Points"
            Case SystemTaskType.Reindex_Database
                strRet = "Reindex Database"
            Case SystemTaskType.Custom_Scripts
                strRet = "Custom Scripts"
            Case SystemTaskType.Export_Data_Excel
                ' The parenthesised format name is part of the returned text, so this entry and
                ' the CSV entry differ from their member names by more than the underscores.
                strRet = "Export Data (Excel)"
            Case SystemTaskType.Export_Data_CSV
                strRet = "Export Data (CSV)"

            Case SystemTaskType.Sync_Supplier
                strRet = "Sync Supplier"
            Case SystemTaskType.Sync_Customer
                strRet = "Sync Customer"
            Case SystemTaskType.Sync_Stock
                strRet = "Sync Stock"
            Case SystemTaskType.Sync_Stock_BOM
                strRet = "Sync Stock BOM"
            Case SystemTaskType.Sync_Stock_Supplier
                strRet = "Sync Stock Supplier"
            Case SystemTaskType.Sync_Stock_Matrix
                strRet = "Sync Stock Matrix"
            Case SystemTaskType.Sync_Stock_Image
                strRet = "Sync Stock Image"
            Case SystemTaskType.Sync_POS_Purchase_History_Source
                strRet = "Sync POS Purchase History Source"
            Case SystemTaskType.Sync_Account
                strRet = "Sync Account"

            Case SystemTaskType.Refresh_Lazada_Sync_Access_Token
                strRet = "Refresh Lazada Sync Access Token"

            Case SystemTaskType.Refresh_WeChatPay_Sync_Access_Token
                strRet = "Refresh WeChatPay Sync Access Token"

            Case SystemTaskType.Refresh_Boost_API_Token
                strRet = "Refresh Boost API Token"

            Case SystemTaskType.Download_CalteVan_Products
                strRet = "Download CalteVan Products"
            Case SystemTaskType.Download_CalteVan_Orders
                strRet = "Download CalteVan Orders"
            Case SystemTaskType.Download_CalteVan_Customers
                strRet = "Download CalteVan Customers"
            Case SystemTaskType.Norneno_Sales_Data_Interface
                strRet = "Norneno Sales Data Interface"
            Case SystemTaskType.Norneno_Inventory_Snapshot_Data_Interface
                strRet = "Norneno Inventory Snapshot Data Interface"
            Case SystemTaskType.Download_Lazada_Products
                strRet = "Download Lazada Products"
            Case SystemTaskType.Download_Lazada_Orders
                strRet = "Download Lazada Orders"
            Case SystemTaskType.Download_Shopee_Products
                strRet = "Download Shopee Products"
            Case SystemTaskType.Download_Shopee_Orders
                strRet = "Download Shopee Orders"

            Case SystemTaskType.SQLACC_UPLOAD_AGENT
                strRet = "SQLACC_UPLOAD_AGENT"
            Case SystemTaskType.SQLACC_UPLOAD_AREA
                strRet = "SQLACC_UPLOAD_AREA"
            Case SystemTaskType.SQLACC_UPLOAD_CURRENCY
                strRet = "SQLACC_UPLOAD_CURRENCY"
            Case SystemTaskType.SQLACC_UPLOAD_TERM
                strRet = "SQLACC_UPLOAD_TERM"
            Case SystemTaskType.SQLACC_UPLOAD_PROJECT
                strRet = "SQLACC_UPLOAD_PROJECT"
            Case SystemTaskType.SQLACC_UPLOAD_COMPANY_CATEGORY
                strRet = "SQLACC_UPLOAD_COMPANY_CATEGORY"
            Case SystemTaskType.SQLACC_DOWNLOAD_COMPANY_CATEGORY
                strRet = "SQLACC_DOWNLOAD_COMPANY_CATEGORY"
            Case SystemTaskType.SQLACC_UPLOAD_CUSTOMER
                strRet = "SQLACC_UPLOAD_CUSTOMER"
            Case SystemTaskType.SQLACC_UPLOAD_CASH_SALES
                strRet = "SQLACC_UPLOAD_CASH_SALES"
            Case SystemTaskType.SQLACC_UPLOAD_CASH_SALES_CUSTOM_01
                strRet = "SQLACC_UPLOAD_CASH_SALES_CUSTOM_01"
            Case SystemTaskType.SQLACC_UPLOAD_CUSTOMER_INVOICE
                strRet = "SQLACC_UPLOAD_CUSTOMER_INVOICE"
            Case SystemTaskType.SQLACC_UPLOAD_CUSTOMER_INVOICE_CUSTOM_01
                strRet = "SQLACC_UPLOAD_CUSTOMER_INVOICE_CUSTOM_01"
            Case SystemTaskType.SQLACC_UPLOAD_STOCK_TRANSFER
                strRet = "SQLACC_UPLOAD_STOCK_TRANSFER"
            Case SystemTaskType.SQLACC_UPLOAD_STOCK_TRANSFER_CUSTOM_01
                strRet = "SQLACC_UPLOAD_STOCK_TRANSFER_CUSTOM_01"

            Case SystemTaskType.SQLACC_DOWNLOAD_AGENT
                strRet = "SQLACC_DOWNLOAD_AGENT"
            Case SystemTaskType.SQLACC_DOWNLOAD_AREA
                strRet = "SQLACC_DOWNLOAD_AREA"
            Case SystemTaskType.SQLACC_DOWNLOAD_CURRENCY
                strRet = "SQLACC_DOWNLOAD_CURRENCY"
            Case SystemTaskType.SQLACC_DOWNLOAD_TERM
                strRet = "SQLACC_DOWNLOAD_TERM"
            Case SystemTaskType.SQLACC_DOWNLOAD_CUSTOMER
                strRet = "SQLACC_DOWNLOAD_CUSTOMER"
            Case SystemTaskType.SQLACC_DOWNLOAD_CUSTOMER_CUSTOM_01
                strRet = "SQLACC_DOWNLOAD_CUSTOMER_CUSTOM_01"
            Case SystemTaskType.SQLACC_DOWNLOAD_TARIFF
                strRet = "SQLACC_DOWNLOAD_TARIFF"
            Case SystemTaskType.SQLACC_DOWNLOAD_STOCK_GROUP
                strRet = "SQLACC_DOWNLOAD_STOCK_GROUP"
            Case SystemTaskType.SQLACC_DOWNLOAD_STOCK_GROUP_AS_GLPOST
                strRet = "SQLACC_DOWNLOAD_STOCK_GROUP_AS_GLPOST"
            Case SystemTaskType.SQLACC_DOWNLOAD_STOCK_TRANSFER_AS_RECEIVE
                strRet = "SQLACC_DOWNLOAD_STOCK_TRANSFER_AS_RECEIVE"
            Case SystemTaskType.SQLACC_DOWNLOAD_STOCK
                strRet = "SQLACC_DOWNLOAD_STOCK"
            Case SystemTaskType.SQLACC_DOWNLOAD_STOCK_CUSTOM_01
                strRet = "SQLACC_DOWNLOAD_STOCK_CUSTOM_01"
            Case SystemTaskType.SQLACC_DOWNLOAD_STOCK_BALANCE_CUSTOM_01
                strRet = "SQLACC_DOWNLOAD_STOCK_BALANCE_CUSTOM_01"

            Case SystemTaskType.Generate_CalteVan_CusInvoice
                strRet = "Generate CalteVan Customer Invoice"
            Case SystemTaskType.Generate_Lazada_CusInvoice
                strRet = "Generate Lazada Customer Invoice"
            Case SystemTaskType.Generate_Shopee_CusInvoice
                strRet = "Generate Shopee Customer Invoice"

            'Below are WMSBCS
            Case SystemTaskType.WMSBCS_EXP_SUPPLIER
                strRet = "WMSBCS_EXPORT_SUPPLIER"
            Case SystemTaskType.WMSBCS_EXP_CUSTOMER
                strRet = "WMSBCS_EXPORT_CUSTOMER"
            Case SystemTaskType.WMSBCS_EXP_LOCATION
                strRet = "WMSBCS_EXPORT_LOCATION"
            Case SystemTaskType.WMSBCS_EXP_STOCK
                strRet = "WMSBCS_EXPORT_STOCK"
            Case SystemTaskType.WMSBCS_EXP_STOCK_FULL
                strRet = "WMSBCS_EXPORT_STOCK_FULL"
            Case SystemTaskType.WMSBCS_EXP_PURCHASE_ORDER
                strRet = "WMSBCS_EXPORT_PURCHASE_ORDER"
            Case SystemTaskType.WMSBCS_EXP_PURCHASE_ORDER_VOID
                strRet = "WMSBCS_EXPORT_PURCHASE_ORDER_VOID"
            Case SystemTaskType.WMSBCS_EXP_STOCK_TRANSIT
                strRet = "WMSBCS_EXPORT_STOCK_TRANSIT"
            Case SystemTaskType.WMSBCS_EXP_PURCHASE_REQUISITION
                strRet = "WMSBCS_EXPORT_PURCHASE_REQUISITION"
            Case SystemTaskType.WMSBCS_EXP_PURCHASE_REQUISITION_VOID
                strRet = "WMSBCS_EXPORT_PURCHASE_REQUISITION_VOID"
            Case SystemTaskType.WMSBCS_EXP_SALES_ORDER
                strRet = "WMSBCS_EXPORT_SALES_ORDER"
            Case SystemTaskType.WMSBCS_EXP_SALES_ORDER_VOID
                strRet = "WMSBCS_EXPORT_SALES_ORDER_VOID"
            Case SystemTaskType.WMSBCS_EXP_CUSTOMER_CREDIT_NOTE
                strRet = "WMSBCS_EXPORT_CUSTOMER_CREDIT_NOTE"
            Case SystemTaskType.WMSBCS_EXP_CUSTOMER_INVOICE
                strRet = "WMSBCS_EXPORT_CUSTOMER_INVOICE"

            'B20220209
            Case SystemTaskType.WMSBCS_IMP_SUPPLIER_GRN
                strRet = "WMSBCS_IMPORT_SUPPLIER_GRN"
            Case SystemTaskType.WMSBCS_IMP_CUSTOMER_CREDIT_NOTE
                strRet = "WMSBCS_IMPORT_CUSTOMER_CREDIT_NOTE"
            Case SystemTaskType.WMSBCS_IMP_STOCK_TRANSFER_IBTC
                strRet = "WMSBCS_IMPORT_STOCK_TRANSFER_IBTC"
            Case SystemTaskType.WMSBCS_IMP_STOCK_TRANSIT_IBTC
                strRet = "WMSBCS_IMPORT_STOCK_TRANSIT_IBTC"
            Case SystemTaskType.WMSBCS_IMP_STOCK_TRANSIT_PR
                strRet = "WMSBCS_IMPORT_STOCK_TRANSIT_PR"
            Case SystemTaskType.WMSBCS_IMP_CUSTOMER_DO_INTERCO
                strRet = "WMSBCS_IMPORT_CUSTOMER_DO_INTERCO"
            Case SystemTaskType.WMSBCS_IMP_SUPPLIER_GRTN_RTS
                strRet = "WMSBCS_IMPORT_SUPPLIER_GRTN_RTS"
            Case SystemTaskType.WMSBCS_IMP_CUSTOMER_DO_INV
                strRet = "WMSBCS_IMPORT_CUSTOMER_DO_INV"
            Case SystemTaskType.WMSBCS_IMP_STOCK_TRANSFER_WLT
                strRet = "WMSBCS_IMPORT_STOCK_TRANSFER_WLT"
            Case SystemTaskType.WMSBCS_IMP_STOCK_ADJUSTMENT
                strRet = "WMSBCS_IMPORT_STOCK_ADJUSTMENT"
            Case SystemTaskType.WMSBCS_IMP_STOCK_TAKE
                strRet = "WMSBCS_IMPORT_STOCK_TAKE"
            Case SystemTaskType.WMSBCS_IMP_STOCK_TRANSFER_ZALVENIX
                strRet = "WMSBCS_IMPORT_STOCK_TRANSFER_ZALVENIX"
            Case SystemTaskType.WMSBCS_IMP_STOCK_TRANSIT_ZALVENIX
                strRet = "WMSBCS_IMPORT_STOCK_TRANSIT_ZALVENIX"

            'B20220408
            Case SystemTaskType.WMSBCS_IMP_SUPPLIER_PR_ORP
                strRet = "WMSBCS_IMPORT_SUPPLIER_PR_ORP"

            'B20220613
            Case SystemTaskType.WMSBCS_IMP_SUPPLIER_GRN_ZALVENIX_INTERCO
                strRet = "WMSBCS_IMPORT_SUPPLIER_GRN_ZALVENIX_INTERCO"
            Case SystemTaskType.WMSBCS_IMP_CUSTOMER_INV_ZALVENIX_INTERCO
                strRet = "WMSBCS_IMPORT_CUSTOMER_INV_ZALVENIX_INTERCO"

            'B20220610, B20220708
            Case SystemTaskType.BILLX_Upload_New_Price_Products
                strRet = "BILL-X Upload New Price Products"
            Case SystemTaskType.SHOPPE2GO_Upload_New_Price_Products
                strRet = "SHOPPE2GO Upload New Price Products"
            Case SystemTaskType.SHOPPE2GO_Upload_Products_Quantity_From_Excel
                strRet = "SHOPPE2GO Upload Products Quantity From Excel"

            '20220708
            Case SystemTaskType.Sync_Lazada_Quantity
                strRet = "Sync Lazada Quantity"
            Case SystemTaskType.Sync_Shopee_Quantity
                strRet = "Sync Shopee Quantity"
            Case SystemTaskType.Sync_CalteVan_Quantity
                strRet = "Sync CalteVan Quantity"

            'B20221129
            Case SystemTaskType.Export_Lazada_Products_To_Excel
                strRet = "Export Lazada Products to Excel"
            Case SystemTaskType.Export_Shopee_Products_To_Excel
                strRet = "Export Shopee Products to Excel"
            Case SystemTaskType.Sync_Lazada_Quantity_From_Excel
                strRet = "Sync Lazada Quantity from Excel"
            Case SystemTaskType.Sync_Shopee_Quantity_From_Excel
                strRet = "Sync Shopee Quantity from Excel"

            'B20230130
            Case SystemTaskType.Send_Scheduled_Emails
                strRet = "Send Scheduled Emails"

            'B20230130
            Case SystemTaskType.Send_Scheduled_WhatsApp
                ' This entry alone among its neighbours returns all capitals with spaces, so
                ' anything matching on it must use that exact spelling.
                strRet = "SEND SCHEDULED WHATSAPP"
            Case SystemTaskType.Download_O2OEcom_Products
                strRet = "Download O2O Ecommerce Products"
            Case SystemTaskType.Download_O2OEcom_Orders
                strRet = "Download O2O Ecommerce Orders"
            Case SystemTaskType.Generate_O2OEcom_CusInvoice
                strRet = "Generate O2O Ecommerce Customer Invoice"

            'Version 4.782.0-B20230601
            Case SystemTaskType.LANRONEX_IMPORT_STOCK
                strRet = "LANRONEX_IMPORT_STOCK"
            Case SystemTaskType.LANRONEX_IMPORT_STOCK_FULL
                strRet = "LANRONEX_IMPORT_STOCK_FULL"
            Case SystemTaskType.LANRONEX_IMPORT_INVENTORY_AS_STOCK_TAKE
                strRet = "LANRONEX_IMPORT_INVENTORY_AS_STOCK_TAKE"
            Case SystemTaskType.LANRONEX_EXPORT_POS_SALES
                strRet = "LANRONEX_EXPORT_POS_SALES"
            Case SystemTaskType.LANRONEX_EXPORT_POS_SALES_CONFIRM
                strRet = "LANRONEX_EXPORT_POS_SALES_CONFIRM"

            Case SystemTaskType.CA_IMPORT_CUS_INVOICE
                strRet = "CA_IMPORT_CUS_INVOICE"
            Case SystemTaskType.CA_IMPORT_CUS_REFUND_NOTE
                strRet = "CA_IMPORT_CUS_REFUND_NOTE"

            'Version 4.782.0-B20231024
            Case SystemTaskType.Refresh_Shopee_Sync_Access_Token
                ' The returned text leaves out the word Sync that the member name carries.
                strRet = "Refresh Shopee Access Token"

            Case SystemTaskType.Download_CalteVanERP_Items
                strRet = "Download CalteVan ERP Items"
            Case SystemTaskType.Download_CalteVanERP_Products
                strRet = "Download CalteVan ERP Products"
            Case SystemTaskType.Download_CalteVanERP_Orders
                strRet = "Download CalteVan ERP Orders"
            Case SystemTaskType.Generate_CalteVanERP_SalesOrder
                strRet = "Generate CalteVan ERP Sales Order"
            Case SystemTaskType.Generate_CalteVanERP_CusInvoice
                strRet = "Generate CalteVan ERP Customer Invoice"
            Case SystemTaskType.Sync_CalteVanERP_StockAdjustment
                strRet = "Sync CalteVan ERP Stock Adjustment"

            'Version 4.782.0-B20231220
            Case SystemTaskType.QUAVILOR_OMS_SH_SEND_QUANTITY
                strRet = "QUAVILOR_OMS_SH_SEND_QUANTITY"
            Case SystemTaskType.QUAVILOR_OMS_SH_RECEIVE_POS_TOKEN
                strRet = "QUAVILOR_OMS_SH_RECEIVE_POS_TOKEN"

            'Version 4.782.0-B20240315
            Case SystemTaskType.BI_ETL_PROJECT
                strRet = "BI_ETL_PROJECT"

            Case SystemTaskType.Refresh_TikTok_AccessToken
                strRet = "Refresh TikTok Access Token"
            Case SystemTaskType.Download_TikTok_Products
                strRet = "Download TikTok Products"
            Case SystemTaskType.Download_TikTok_Orders
                strRet = "Download TikTok Orders"
            Case SystemTaskType.Sync_TikTok_Quantity
                strRet = "Sync TikTok Quantity"
            Case SystemTaskType.Generate_TikTok_CusInvoice
                strRet = "Generate TikTok Customer Invoice"

            'Version 4.782.0-B20250519
            Case SystemTaskType.RFID_Antz_Post_Mark_Sold
                strRet = "RFID Antz Post Mark Sold"
            Case SystemTaskType.RFID_Antz_Post_Sales_Return
                strRet = "RFID Antz Post Sales Return"

            'Version 4.782.0-B2025024
            Case SystemTaskType.MYWAVE_POWERBI_FINANCE_ACCOMPANY
                strRet = "MYWAVE_POWERBI_FINANCE_ACCOMPANY"
            Case SystemTaskType.MYWAVE_POWERBI_FINANCE_ACLOCATION
                strRet = "MYWAVE_POWERBI_FINANCE_ACLOCATION"
            Case SystemTaskType.MYWAVE_POWERBI_FINANCE_ACACCOUNTDEPARTMENT
                strRet = "MYWAVE_POWERBI_FINANCE_ACACCOUNTDEPARTMENT"
            Case SystemTaskType.MYWAVE_POWERBI_FINANCE_ACACCOUNTJOB
                strRet = "MYWAVE_POWERBI_FINANCE_ACACCOUNTJOB"
            Case SystemTaskType.MYWAVE_POWERBI_FINANCE_ACFISCALYEAR
                strRet = "MYWAVE_POWERBI_FINANCE_ACFISCALYEAR"
            Case SystemTaskType.MYWAVE_POWERBI_FINANCE_ACFISCALMONTH
                strRet = "MYWAVE_POWERBI_FINANCE_ACFISCALMONTH"
            Case SystemTaskType.MYWAVE_POWERBI_FINANCE_ACACCOUNTTYPE
                strRet = "MYWAVE_POWERBI_FINANCE_ACACCOUNTTYPE"
            Case SystemTaskType.MYWAVE_POWERBI_FINANCE_ACACCOUNTSPECIALTYPE
                strRet = "MYWAVE_POWERBI_FINANCE_ACACCOUNTSPECIALTYPE"
            Case SystemTaskType.MYWAVE_POWERBI_FINANCE_ACACCOUNTCHART
                strRet = "MYWAVE_POWERBI_FINANCE_ACACCOUNTCHART"
            Case SystemTaskType.MYWAVE_POWERBI_FINANCE_ACCUSTOMER
                strRet = "MYWAVE_POWERBI_FINANCE_ACCUSTOMER"
            Case SystemTaskType.MYWAVE_POWERBI_FINANCE_ACSUPPLIER
                strRet = "MYWAVE_POWERBI_FINANCE_ACSUPPLIER"
            Case SystemTaskType.MYWAVE_POWERBI_FINANCE_ACACCOUNTSTOCKLINK
                strRet = "MYWAVE_POWERBI_FINANCE_ACACCOUNTSTOCKLINK"
            Case SystemTaskType.MYWAVE_POWERBI_FINANCE_ACACCOUNTFIXEDASSETLINK
                strRet = "MYWAVE_POWERBI_FINANCE_ACACCOUNTFIXEDASSETLINK"
            Case SystemTaskType.MYWAVE_POWERBI_FINANCE_ACACCOUNTOPENBALANCE
                strRet = "MYWAVE_POWERBI_FINANCE_ACACCOUNTOPENBALANCE"
            Case SystemTaskType.MYWAVE_POWERBI_FINANCE_ACCUSOPENBALANCE
                strRet = "MYWAVE_POWERBI_FINANCE_ACCUSOPENBALANCE"
            Case SystemTaskType.MYWAVE_POWERBI_FINANCE_ACSUPOPENBALANCE
                strRet = "MYWAVE_POWERBI_FINANCE_ACSUPOPENBALANCE"
            Case SystemTaskType.MYWAVE_POWERBI_FINANCE_ACACCOUNTSTOCKBALANCE
                strRet = "MYWAVE_POWERBI_FINANCE_ACACCOUNTSTOCKBALANCE"
            Case SystemTaskType.MYWAVE_POWERBI_FINANCE_ACACOUNTGLDETAIL
                strRet = "MYWAVE_POWERBI_FINANCE_ACACOUNTGLDETAIL"

                'Version 4.782.0-B20250131
            Case SystemTaskType.RFID_Antz_Post_ECOM_Order
                strRet = "RFID Antz Post E-Commerce Order"
            Case SystemTaskType.RFID_Antz_Post_DIST_Order
                strRet = "RFID Antz Post Distribution Order"

                'Version 4.782.0-B20250314
            Case SystemTaskType.ALROVIK_UPLOAD_POS_SALES
                strRet = "ALROVIK_UPLOAD_POS_SALES"
            Case SystemTaskType.ALROVIK_UPLOAD_POINT_REDEMPTION
                strRet = "ALROVIK_UPLOAD_POINT_REDEMPTION"
            Case SystemTaskType.ALROVIK_REQUEST_SALES_RECON
                strRet = "ALROVIK_REQUEST_SALES_RECON"
            Case SystemTaskType.ALROVIK_IMPORT_STOCK
                strRet = "ALROVIK_IMPORT_STOCK"

                'Version 4.782.0-B20250404
            Case SystemTaskType.ALROVIK_STOCK_BALANCE_INTEGRATION
                strRet = "ALROVIK_STOCK_BALANCE_INTEGRATION"
            Case SystemTaskType.ALROVIK_STOCK_COST_INTEGRATION
                strRet = "ALROVIK_STOCK_COST_INTEGRATION"
            Case SystemTaskType.ALROVIK_STOCK_MASTER_INTEGRATION
                strRet = "ALROVIK_STOCK_MASTER_INTEGRATION"
            Case SystemTaskType.ALROVIK_STOCK_MOVEMENT_INTEGRATION
                strRet = "ALROVIK_STOCK_MOVEMENT_INTEGRATION"
            Case SystemTaskType.ALROVIK_STOCK_PRICE_INTEGRATION
                strRet = "ALROVIK_STOCK_PRICE_INTEGRATION"

                'Version 4.782.0-B20250407
            Case SystemTaskType.EINVOICE_CONSOLIDATE_GENERATE
                strRet = "EINVOICE_CONSOLIDATE_GENERATE"
            Case SystemTaskType.PROCESS_SCHEDULED_STOCK_PRICE_UPDATER
                strRet = "PROCESS_SCHEDULED_STOCK_PRICE_UPDATER"
            Case SystemTaskType.PROCESS_PROMOTION_PRICE_IMPACT_SWEEP
                strRet = "PROCESS_PROMOTION_PRICE_IMPACT_SWEEP"
            Case SystemTaskType.EINVOICE_DOCUMENTS_SUBMIT
                strRet = "EINVOICE_DOCUMENTS_SUBMIT"
            Case SystemTaskType.EINVOICE_DOCUMENTS_GET_SUBMISSION
                strRet = "EINVOICE_DOCUMENTS_GET_SUBMISSION"
            Case SystemTaskType.EINVOICE_DOCUMENTS_CANCEL
                strRet = "EINVOICE_DOCUMENTS_CANCEL"

            Case SystemTaskType.EINVOICE_TIN_VALIDATION_COMPANY
                strRet = "EINVOICE_TIN_VALIDATION_COMPANY"
            Case SystemTaskType.EINVOICE_TIN_VALIDATION_LOCATION
                strRet = "EINVOICE_TIN_VALIDATION_LOCATION"
            Case SystemTaskType.EINVOICE_TIN_VALIDATION_SUPPLIER
                strRet = "EINVOICE_TIN_VALIDATION_SUPPLIER"
            Case SystemTaskType.EINVOICE_TIN_VALIDATION_CUSTOMER
                strRet = "EINVOICE_TIN_VALIDATION_CUSTOMER"
            Case SystemTaskType.EINVOICE_TIN_VALIDATION_ALL
                strRet = "EINVOICE_TIN_VALIDATION_ALL"

            Case SystemTaskType.EINVOICE_EMAIL_CUSTOMER_INVOICE
                strRet = "EINVOICE_EMAIL_CUSTOMER_INVOICE"
            Case SystemTaskType.EINVOICE_EMAIL_CUSTOMER_CREDIT_NOTE
                strRet = "EINVOICE_EMAIL_CUSTOMER_CREDIT_NOTE"
            Case SystemTaskType.EINVOICE_EMAIL_CUSTOMER_DEBIT_NOTE
                strRet = "EINVOICE_EMAIL_CUSTOMER_DEBIT_NOTE"
            Case SystemTaskType.EINVOICE_EMAIL_CUSTOMER_REFUND_NOTE
                strRet = "EINVOICE_EMAIL_CUSTOMER_REFUND_NOTE"
            Case SystemTaskType.EINVOICE_EMAIL_CUSTOMER_ADJUSTMENT
                strRet = "EINVOICE_EMAIL_CUSTOMER_ADJUSTMENT"
            Case SystemTaskType.EINVOICE_EMAIL_CUSTOMER_RECEIPT
                strRet = "EINVOICE_EMAIL_CUSTOMER_RECEIPT"
            Case SystemTaskType.EINVOICE_EMAIL_CASH_SALES
                strRet = "EINVOICE_EMAIL_CASH_SALES"

            Case SystemTaskType.DALLETOR_IMPORT_LOCATION
                strRet = "DALLETOR_IMPORT_LOCATION"
            Case SystemTaskType.DALLETOR_IMPORT_CUSTOMER
                strRet = "DALLETOR_IMPORT_CUSTOMER"
            Case SystemTaskType.DALLETOR_IMPORT_SUPPLIER
                strRet = "DALLETOR_IMPORT_SUPPLIER"
            Case SystemTaskType.DALLETOR_IMPORT_STOCK
                strRet = "DALLETOR_IMPORT_STOCK"
            Case SystemTaskType.DALLETOR_IMPORT_STOCK_HIERARCHY
                strRet = "DALLETOR_IMPORT_STOCK_HIERARCHY"
            Case SystemTaskType.DALLETOR_IMPORT_CASH_SALES_IVENDPOS
                strRet = "DALLETOR_IMPORT_CASH_SALES_IVENDPOS"
            Case SystemTaskType.DALLETOR_IMPORT_CASH_SALES_SHOPIFY
                strRet = "DALLETOR_IMPORT_CASH_SALES_SHOPIFY"
            Case SystemTaskType.VALTERIA_IMPORT_CUS_INVOICE
                strRet = "VALTERIA_IMPORT_CUS_INVOICE"
            Case SystemTaskType.VALTERIA_IMPORT_CUS_CREDIT_NOTE
                strRet = "VALTERIA_IMPORT_CUS_CREDIT_NOTE"
            Case SystemTaskType.VALTERIA_IMPORT_CUS_DEBIT_NOTE
                strRet = "VALTERIA_IMPORT_CUS_DEBIT_NOTE"


                'Version 4.782.0-B20250710
            Case SystemTaskType.Update_Stock_Company_Quantity_Minimum_Level
                strRet = "Update_Stock_Company_Quantity_Minimum_Level"

                'Version 4.782.0-B20250801
            Case SystemTaskType.XILNEX_DOWNLOAD_ALL_LOCATION
                strRet = "XILNEX_DOWNLOAD_ALL_LOCATION"
            Case SystemTaskType.XILNEX_SYNC_CASHSALES
                strRet = "XILNEX_SYNC_CASHSALES"

                'Version 4.782.0-B20250825
            Case SystemTaskType.XILNEX_UPLOAD_SALES_INVOICE
                strRet = "XILNEX_UPLOAD_SALES_INVOICE"

                'Version 4.782.0-B20250521
            Case SystemTaskType.BRIDADOR_IMPORT_CUS_CASH_SALES
                strRet = "BRIDADOR_IMPORT_CUS_CASH_SALES"

            Case SystemTaskType.AUTO_REPLENISH_DOCUMENT
                strRet = "AUTO_REPLENISH_DOCUMENT"

                'Version 4.782.0-B20250822
            Case SystemTaskType.DORVITIA_IMPORT_STOCK
                strRet = "DORVITIA_IMPORT_STOCK"
            Case SystemTaskType.DORVITIA_IMPORT_CUS_INVOICE
                strRet = "DORVITIA_IMPORT_CUS_INVOICE"
            Case SystemTaskType.DORVITIA_IMPORT_CUS_CREDIT_NOTE
                strRet = "DORVITIA_IMPORT_CUS_CREDIT_NOTE"
            Case SystemTaskType.DORVITIA_IMPORT_CUS_DEBIT_NOTE
                strRet = "DORVITIA_IMPORT_CUS_DEBIT_NOTE"

            Case SystemTaskType.AUTO_APPROVAL_CUT_OFF
                strRet = "AUTO_APPROVAL_CUT_OFF"

                'Version 4.782.0-B20250913
            Case SystemTaskType.MELDARIA_IMPORT_CUS_CREDIT_NOTE
                strRet = "MELDARIA_IMPORT_CUS_CREDIT_NOTE"
            Case SystemTaskType.MELDARIA_IMPORT_CUS_DEBIT_NOTE
                strRet = "MELDARIA_IMPORT_CUS_DEBIT_NOTE"
            Case SystemTaskType.MELDARIA_IMPORT_CUS_INVOICE
                strRet = "MELDARIA_IMPORT_CUS_INVOICE"

            Case SystemTaskType.MELDARIA_IMPORT_SUP_CREDIT_NOTE
                strRet = "MELDARIA_IMPORT_SUP_CREDIT_NOTE"
            Case SystemTaskType.MELDARIA_IMPORT_SUP_DEBIT_NOTE
                strRet = "MELDARIA_IMPORT_SUP_DEBIT_NOTE"
            Case SystemTaskType.MELDARIA_IMPORT_SUP_INVOICE
                strRet = "MELDARIA_IMPORT_SUP_INVOICE"

                'Version 4.782.0-B20250918
            Case SystemTaskType.Download_CalteVanERP_Items_Delta
                strRet = "Download CalteVan ERP Items Delta"
            Case SystemTaskType.Download_CalteVanERP_Products_Delta
                strRet = "Download CalteVan ERP Products Delta"
            Case SystemTaskType.Download_CalteVanERP_Orders_Delta
                strRet = "Download CalteVan ERP Orders Delta"

            Case SystemTaskType.WELVIZO_IMPORT_CUS_CASH_SALES
                strRet = "WELVIZO_IMPORT_CUS_CASH_SALES"
            Case SystemTaskType.WELVIZO_IMPORT_CUS_INVOICE
                strRet = "WELVIZO_IMPORT_CUS_INVOICE"
            Case SystemTaskType.WELVIZO_IMPORT_CUS_CREDIT_NOTE
                strRet = "WELVIZO_IMPORT_CUS_CREDIT_NOTE"

            Case SystemTaskType.BRAVATEC_IMPORT_CUS_CREDIT_NOTE
                strRet = "BRAVATEC_IMPORT_CUS_CREDIT_NOTE"
            Case SystemTaskType.BRAVATEC_IMPORT_CUS_DEBIT_NOTE
                strRet = "BRAVATEC_IMPORT_CUS_DEBIT_NOTE"
            Case SystemTaskType.BRAVATEC_IMPORT_CUS_INVOICE
                strRet = "BRAVATEC_IMPORT_CUS_INVOICE"

            Case SystemTaskType.BRAVATEC_IMPORT_SUP_CREDIT_NOTE
                strRet = "BRAVATEC_IMPORT_SUP_CREDIT_NOTE"
            Case SystemTaskType.BRAVATEC_IMPORT_SUP_DEBIT_NOTE
                strRet = "BRAVATEC_IMPORT_SUP_DEBIT_NOTE"
            Case SystemTaskType.BRAVATEC_IMPORT_SUP_INVOICE
                strRet = "BRAVATEC_IMPORT_SUP_INVOICE"

            Case SystemTaskType.SYLANOR_IMPORT_CUSTOMER
                strRet = "SYLANOR_IMPORT_CUSTOMER"
            Case SystemTaskType.SYLANOR_IMPORT_CUS_INVOICE
                strRet = "SYLANOR_IMPORT_CUS_INVOICE"
            Case SystemTaskType.SYLANOR_IMPORT_CUS_CREDIT_NOTE
                strRet = "SYLANOR_IMPORT_CUS_CREDIT_NOTE"
            Case SystemTaskType.SYLANOR_IMPORT_CUS_DEBIT_NOTE
                strRet = "SYLANOR_IMPORT_CUS_DEBIT_NOTE"
            Case SystemTaskType.SYLANOR_IMPORT_SUPPLIER
                strRet = "SYLANOR_IMPORT_SUPPLIER"
            Case SystemTaskType.SYLANOR_IMPORT_SUP_INVOICE
                strRet = "SYLANOR_IMPORT_SUP_INVOICE"
            Case SystemTaskType.SYLANOR_IMPORT_SUP_CREDIT_NOTE
                strRet = "SYLANOR_IMPORT_SUP_CREDIT_NOTE"
            Case SystemTaskType.SYLANOR_IMPORT_SUP_DEBIT_NOTE
                strRet = "SYLANOR_IMPORT_SUP_DEBIT_NOTE"

            Case SystemTaskType.EVVALOR_IMPORT_CUS_DEBIT_NOTE
                strRet = "EVVALOR_IMPORT_CUS_DEBIT_NOTE"

            Case SystemTaskType.BRAVETOR_IMPORT_CUSTOMER
                strRet = "BRAVETOR_IMPORT_CUSTOMER"
            Case SystemTaskType.BRAVETOR_IMPORT_CUS_INVOICE
                strRet = "BRAVETOR_IMPORT_CUS_INVOICE"
            Case SystemTaskType.BRAVETOR_IMPORT_CUS_CREDIT_NOTE
                strRet = "BRAVETOR_IMPORT_CUS_CREDIT_NOTE"
            Case SystemTaskType.BRAVETOR_IMPORT_CUS_DEBIT_NOTE
                strRet = "BRAVETOR_IMPORT_CUS_DEBIT_NOTE"
            Case SystemTaskType.BRAVETOR_IMPORT_SUPPLIER
                strRet = "BRAVETOR_IMPORT_SUPPLIER"
            Case SystemTaskType.BRAVETOR_IMPORT_SUP_INVOICE
                strRet = "BRAVETOR_IMPORT_SUP_INVOICE"
            Case SystemTaskType.BRAVETOR_IMPORT_SUP_CREDIT_NOTE
                strRet = "BRAVETOR_IMPORT_SUP_CREDIT_NOTE"
            Case SystemTaskType.BRAVETOR_IMPORT_SUP_DEBIT_NOTE
                strRet = "BRAVETOR_IMPORT_SUP_DEBIT_NOTE"

            Case SystemTaskType.FENNEVEX_IMPORT_CUS_CREDIT_NOTE
                strRet = "FENNEVEX_IMPORT_CUS_CREDIT_NOTE"
            Case SystemTaskType.FENNEVEX_IMPORT_CUS_DEBIT_NOTE
                strRet = "FENNEVEX_IMPORT_CUS_DEBIT_NOTE"
            Case SystemTaskType.FENNEVEX_IMPORT_CUS_INVOICE
                strRet = "FENNEVEX_IMPORT_CUS_INVOICE"
            Case SystemTaskType.Create_CalteVanERP_PurchaseOrder
                strRet = "Create_CalteVanERP_PurchaseOrder"

            Case SystemTaskType.MELMERIO_IMPORT_CUSTOMER
                strRet = "MELMERIO_IMPORT_CUSTOMER"
            Case SystemTaskType.MELMERIO_IMPORT_CUS_INVOICE
                strRet = "MELMERIO_IMPORT_CUS_INVOICE"
            Case SystemTaskType.MELMERIO_IMPORT_CUS_CASH_SALES
                ' The text drops CUS_ from the member name, so this is the one member of its group
                ' whose text is not its own identifier.
                strRet = "MELMERIO_IMPORT_CASH_SALES"
            Case SystemTaskType.MELMERIO_IMPORT_CUS_CREDIT_NOTE
                strRet = "MELMERIO_IMPORT_CUS_CREDIT_NOTE"
            Case SystemTaskType.MELMERIO_IMPORT_CUS_DEBIT_NOTE
                strRet = "MELMERIO_IMPORT_CUS_DEBIT_NOTE"
            Case SystemTaskType.MELMERIO_IMPORT_SUPPLIER
                strRet = "MELMERIO_IMPORT_SUPPLIER"
            Case SystemTaskType.MELMERIO_IMPORT_SUP_INVOICE
                strRet = "MELMERIO_IMPORT_SUP_INVOICE"
            Case SystemTaskType.MELMERIO_IMPORT_SUP_CREDIT_NOTE
                strRet = "MELMERIO_IMPORT_SUP_CREDIT_NOTE"
            Case SystemTaskType.MELMERIO_IMPORT_SUP_DEBIT_NOTE
                strRet = "MELMERIO_IMPORT_SUP_DEBIT_NOTE"
            Case SystemTaskType.AUTO_VOID_ALL_EXPIRED_PO
                strRet = "AUTO_VOID_ALL_EXPIRED_PO"

            Case SystemTaskType.RENDATIX_IMPORT_CUS_CASH_SALES
                strRet = "RENDATIX_IMPORT_CUS_CASH_SALES"

            Case SystemTaskType.RENDATIX_IMPORT_CUSTOMER
                strRet = "RENDATIX_IMPORT_CUSTOMER"
            Case SystemTaskType.RENDATIX_IMPORT_CUS_INVOICE
                strRet = "RENDATIX_IMPORT_CUS_INVOICE"
            Case SystemTaskType.RENDATIX_IMPORT_CUS_CREDIT_NOTE
                strRet = "RENDATIX_IMPORT_CUS_CREDIT_NOTE"
            Case SystemTaskType.RENDATIX_IMPORT_CUS_DEBIT_NOTE
                strRet = "RENDATIX_IMPORT_CUS_DEBIT_NOTE"
            Case SystemTaskType.RENDATIX_IMPORT_SUPPLIER
                strRet = "RENDATIX_IMPORT_SUPPLIER"
            Case SystemTaskType.RENDATIX_IMPORT_SUP_INVOICE
                strRet = "RENDATIX_IMPORT_SUP_INVOICE"
            Case SystemTaskType.RENDATIX_IMPORT_SUP_CREDIT_NOTE
                strRet = "RENDATIX_IMPORT_SUP_CREDIT_NOTE"
            Case SystemTaskType.RENDATIX_IMPORT_SUP_DEBIT_NOTE
                strRet = "RENDATIX_IMPORT_SUP_DEBIT_NOTE"

            Case SystemTaskType.SSP_FILE_SYNC
                strRet = "SSP_FILE_SYNC"

            Case SystemTaskType.SHOPIFY_REFRESH_ACCESS_TOKEN
                strRet = "SHOPIFY_REFRESH_ACCESS_TOKEN"
            Case SystemTaskType.SHOPIFY_DOWNLOAD_PRODUCTS
                strRet = "SHOPIFY_DOWNLOAD_PRODUCTS"
            Case SystemTaskType.SHOPIFY_DOWNLOAD_ORDERS
                strRet = "SHOPIFY_DOWNLOAD_ORDERS"
            Case SystemTaskType.SHOPIFY_SYNC_QUANTITY
                strRet = "SHOPIFY_SYNC_QUANTITY"
            Case SystemTaskType.SHOPIFY_GENERATE_CUS_INVOICE
                strRet = "SHOPIFY_GENERATE_CUS_INVOICE"
            Case SystemTaskType.APPROVAL_EMAIL
                strRet = "APPROVAL_EMAIL"
            Case SystemTaskType.GRABMART_REFRESH_TOKEN
                strRet = "GRABMART_REFRESH_TOKEN"
            Case SystemTaskType.NOTICE_GRABMART_NEW_MENU_GET_FROM_DYNAMOD
                strRet = "NOTICE_GRABMART_NEW_MENU_GET_FROM_DYNAMOD"
            Case SystemTaskType.UPLOAD_GRABMART_CAMPAIGN_GET_FROM_DYNAMOD
                strRet = "UPLOAD_GRABMART_CAMPAIGN_GET_FROM_DYNAMOD"
            Case SystemTaskType.UPDATE_GRABMART_CAMPAIGN_GET_FROM_DYNAMOD
                strRet = "UPDATE_GRABMART_CAMPAIGN_GET_FROM_DYNAMOD"
            Case SystemTaskType.DELETE_GRABMART_CAMPAIGN_GET_FROM_DYNAMOD
                strRet = "DELETE_GRABMART_CAMPAIGN_GET_FROM_DYNAMOD"
            Case SystemTaskType.UPDATE_GRABMART_MENU_ITEM
                strRet = "UPDATE_GRABMART_MENU_ITEM"
            Case SystemTaskType.UPDATE_GRABMART_MENU_ITEM_MODIFIER
                strRet = "UPDATE_GRABMART_MENU_ITEM_MODIFIER"

            Case SystemTaskType.GRABFOOD_REFRESH_TOKEN
                strRet = "GRABFOOD_REFRESH_TOKEN"
            Case SystemTaskType.GRABFOOD_MENU_SYNC_STATE
                strRet = "GRABFOOD_MENU_SYNC_STATE"
            Case SystemTaskType.UPDATE_GRABFOOD_MENU_ITEM
                strRet = "UPDATE_GRABFOOD_MENU_ITEM"
            Case SystemTaskType.UPDATE_GRABFOOD_MENU_ITEM_MODIFIER
                strRet = "UPDATE_GRABFOOD_MENU_ITEM_MODIFIER"
            Case SystemTaskType.UPLOAD_GRABFOOD_CAMPAIGN_GET_FROM_DYNAMOD
                strRet = "UPLOAD_GRABFOOD_CAMPAIGN_GET_FROM_DYNAMOD"
            Case SystemTaskType.UPDATE_GRABFOOD_CAMPAIGN_GET_FROM_DYNAMOD
                strRet = "UPDATE_GRABFOOD_CAMPAIGN_GET_FROM_DYNAMOD"
            Case SystemTaskType.DELETE_GRABFOOD_CAMPAIGN_GET_FROM_DYNAMOD
                strRet = "DELETE_GRABFOOD_CAMPAIGN_GET_FROM_DYNAMOD"
            Case SystemTaskType.NOTICE_GRABFOOD_NEW_MENU_GET_FROM_DYNAMOD
                strRet = "NOTICE_GRABFOOD_NEW_MENU_GET_FROM_DYNAMOD"
            ' Reached for an integer cast into SystemTaskType that names no member, which returns
            ' String.Empty.
            Case Else
                strRet = String.Empty
        End Select

        Return strRet

    End Function

    ''' <summary>
    ''' Turns five older title-case task texts into the current uppercase text that
    ''' SystemTaskTypeToString gives for the matching member. Any other input, including text that
    ''' is already current and Nothing, comes back unchanged. No output of a mapped case is itself
    ''' one of the five inputs, so calling the function twice gives the same result as calling it
    ''' once. Matching is on the whole string, so extra spaces or other wording pass through
    ''' untranslated.
    ''' </summary>
    Public Shared Function LegacyTaskTypeToCurrent(paramTaskType As String) As String

        Dim strRet As String

        Select Case paramTaskType
            Case "Refresh Shopify Access Token"
                ' Each mapped case calls SystemTaskTypeToString instead of repeating the literal,
                ' so its output follows that function if its text is edited.
                strRet = SystemTaskTypeToString(SystemTaskType.SHOPIFY_REFRESH_ACCESS_TOKEN)

            Case "Download Shopify Products"
                strRet = SystemTaskTypeToString(SystemTaskType.SHOPIFY_DOWNLOAD_PRODUCTS)

            Case "Download Shopify Orders"
                strRet = SystemTaskTypeToString(SystemTaskType.SHOPIFY_DOWNLOAD_ORDERS)

            Case "Sync Shopify Quantity"
                strRet = SystemTaskTypeToString(SystemTaskType.SHOPIFY_SYNC_QUANTITY)

            Case "Generate Shopify Customer Invoice"
                strRet = SystemTaskTypeToString(SystemTaskType.SHOPIFY_GENERATE_CUS_INVOICE)

            Case Else
                strRet = paramTaskType

        End Select

        Return strRet

    End Function

    ' Call MDI Child Form.
    Public Shared Sub CallMDI(ByVal fParentForm As XtraForm, ByVal fChildForm As XtraForm)

        ' MdiParent is set before Show so that the child opens inside the parent's client area.
        ' The parent must be an MDI container, since WinForms throws when a form that is not one
        ' is assigned as MdiParent. The child is shown modeless, so this returns at once and the
        ' child stays open until it is closed.
        fChildForm.MdiParent = fParentForm
        fChildForm.Show()

    End Sub

    ' Call MDI Child Form.
    Public Shared Sub CallMDI(ByVal fParentForm As XtraForm, ByVal strFormName As String)
        ' Dynamically create form via fully qualified form name.

        ' Try-Catch.
        Try

            ' String used for qualification.
            ' Dynamically create the form.
            Dim newForm As XtraForm = CType(System.Reflection.Assembly.GetExecutingAssembly().CreateInstance _
                                            (strFormName, True), XtraForm)

            ' Make the form a child of this MDIParent.
            newForm.MdiParent = fParentForm

            ' Show the newly created form.
            newForm.Show()

        Catch ex As NullReferenceException
            ' Reached when CreateInstance finds no type of that name in the executing assembly and
            ' returns Nothing, which then fails at the MdiParent assignment. The name must be the
            ' full namespace-qualified type name; letter case is ignored because ignoreCase is
            ' True. A type defined in another assembly is not found this way.
            MessageBox.Show("Invalid Form name.", "Form not found")

        Catch ex As Exception
            ' Any other failure lands here, such as a type that exists but is not an XtraForm,
            ' where CType throws InvalidCastException, or an exception from the form's
            ' constructor. The full exception text is shown and nothing reaches the caller.
            MessageBox.Show(ex.ToString)

        End Try
    End Sub

    ' Close all Child MDI Form.
    Public Shared Sub CloseAllMDI(ByVal fParentForm As XtraForm)
        ' MdiChildren returns an array of the children, so closing them one by one does not
        ' disturb the loop. Each child must be an XtraForm, because the loop variable's type casts
        ' every element. A child whose own closing handler cancels the close stays open.
        For Each ChildForm As XtraForm In fParentForm.MdiChildren
            ChildForm.Close()
        Next ChildForm
    End Sub

    ' Minimize all Child MDI Forms.
    Public Shared Sub MinimizeAllMDI(ByVal fParentForm As XtraForm)
        For Each ChildForm As XtraForm In fParentForm.MdiChildren
            ' A child that is not an XtraForm makes the cast throw part-way, which leaves the
            ' earlier children minimized and the later ones untouched.
            ChildForm.WindowState = FormWindowState.Minimized
        Next
    End Sub
    ' Maximize all Child MDI Forms.
    Public Shared Sub MaximizeAllMDI(ByVal fParentForm As XtraForm)
        For Each ChildForm As XtraForm In fParentForm.MdiChildren
            ' This is the same loop as MinimizeAllMDI with the Maximized state, and it has the
            ' same XtraForm requirement for every child.
            ChildForm.WindowState = FormWindowState.Maximized
        Next
    End Sub
    ' Restore all Child MDI Forms to Normal Window State.
    Public Shared Sub RestoreAllMDI(ByVal fParentForm As XtraForm)

        For Each ChildForm As XtraForm In fParentForm.MdiChildren
            ' Normal returns each child to its restored bounds, which undoes either of the bulk
            ' minimize or maximize calls above.
            ChildForm.WindowState = FormWindowState.Normal
        Next

    End Sub

    ' Call Form as a dialog.
    Public Shared Sub CallFormAsDialog(ByVal strFormName As String)
        ' Dynamically create form via fully qualified form name.

        ' Try-Catch.
        Try

            ' String used for qualification.
            ' Dynamically create the form.
            Dim newForm As XtraForm = CType(System.Reflection.Assembly.GetExecutingAssembly().CreateInstance( _
                strFormName, True), XtraForm)

            ' Show the newly created form as Modal Dialog.
            newForm.ShowDialog()

        Catch ex As NullReferenceException
            ' This uses the same reflection lookup as the name-based CallMDI, so an unknown name
            ' yields Nothing and fails here at ShowDialog. ShowDialog blocks, so the call returns
            ' only after the user closes the form, and no owner form is passed.
            MessageBox.Show("Invalid Form name.", "Form not found")

        Catch ex As Exception
            ' Other errors, such as a type that is not an XtraForm or a constructor exception, are
            ' shown as full exception text and are not rethrown.
            MessageBox.Show(ex.ToString)

        End Try
    End Sub


    ''' <summary>
    ''' Copies each column's name into its Caption, so controls that display captions show the raw
    ''' column names. Only the Caption property changes, never the collection being enumerated, so
    ''' editing inside the loop is allowed.
    ''' </summary>
    Public Shared Sub DBMakeDataTableCaptionAsColumn(ByRef dt As DataTable)
        ' Set Caption as Column Name
        Dim dc As DataColumn
        For Each dc In dt.Columns
            dt.Columns(dc.ColumnName).Caption = dc.ColumnName
        Next
    End Sub
    ''' <summary>
    ''' Sets each grid column's caption to the name of the DataTable column with the same name. The
    ''' grid must already hold a column for every column of dt, because the lookup result is used
    ''' with no check. Grid columns that have no DataTable counterpart keep their captions.
    ''' </summary>
    Public Shared Sub DBMakeGridViewCaptionAsColumnName(ByRef gv As DevExpress.XtraGrid.Views.Grid.GridView, ByRef dt As DataTable)
        ' Set Caption as Column Name
        Dim c As DataColumn

        For Each c In dt.Columns
            gv.Columns(c.ColumnName).Caption = c.ColumnName
        Next

    End Sub

    ''' <summary>
    ''' Empties dtDestination, then appends one new row for each source row, in source order,
    ''' copying each source column's value into the destination column of the same name. Rows come
    ''' from dtDestination.NewRow, so they follow the destination schema and take its default values
    ''' for columns the source lacks. Every column name in dtSource must exist in dtDestination, and
    ''' its values must convert to the destination column's type.
    ''' </summary>
    Public Shared Sub DBCopyDataTableToDataTableWithColumnExists(ByVal dtSource As DataTable, ByVal dtDestination As DataTable)
        ' Clearing first makes the copy replace any rows already there rather than add to them.
        ' Cleared rows are removed outright and are not left in the Deleted state.
        dtDestination.Rows.Clear()

        Dim dcSource As DataColumn
        Dim drSource As DataRow
        Dim drDestination As DataRow

        With dtDestination
            ' Copy the Structure
            For Each drSource In dtSource.Rows

                'Add Column Name & Caption value
                drDestination = .NewRow
                For Each dcSource In dtSource.Columns
                    If Not drDestination.Item(dcSource.ColumnName) Is Nothing Then
                        drDestination.Item(dcSource.ColumnName) = drSource(dcSource.ColumnName)

                    End If
                Next
                ' Rows added this way are in the Added state, so HasChanges reports the
                ' destination's DataSet as changed until AcceptChanges is called.
                .Rows.Add(drDestination)
            Next
        End With

    End Sub

    ''' <summary>
    ''' Because the Else also yields R, a caller cannot tell a real Report from an out-of-range
    ''' value such as 0, the default of an unset SystemObjectType.
    ''' </summary>
    Public Shared Function GetSystemObjectType(ByVal enumSystemObjectType As SystemObjectType) As String
        ' If enumSystemObjectType is Screen, return "S".
        ' If enumSystemObjectType is Process, return "P".
        ' If enumSystemObjectType is Enquiry, return "Q".
        ' If enumSystemObjectType is Report, return "R".
        ' Else, return "R".

        Dim strSystemObjectType As String   ' Function Return Value.

        Select Case enumSystemObjectType
            Case SystemObjectType.Screen
                strSystemObjectType = "S"

            Case SystemObjectType.Process
                strSystemObjectType = "P"

            Case SystemObjectType.Enquiry
                strSystemObjectType = "Q"

            Case SystemObjectType.Report
                strSystemObjectType = "R"

            Case Else
                ' Just return Report (R), if we are unable to identify the defined Object Type.
                strSystemObjectType = "R"
        End Select

        ' Return Function Return Value.
        Return strSystemObjectType

    End Function

    ''' <summary>
    ''' A new DateTime is built on each call with a zero time part, so any time later on that same
    ''' day compares greater than the returned maximum. SmartMinDate likewise returns midnight of
    ''' its day.
    ''' </summary>
    Public Shared Function SmartMaxDate() As DateTime
        ' The maximum date value in SMART.
        Return New DateTime(3000, 1, 1)

    End Function

    Public Shared Function SmartMinDate() As DateTime
        ' The minimum date value in SMART.
        Return New DateTime(1899, 1, 1)

    End Function

    ''' <summary>
    ''' Hands the string straight to Process.Start and returns without waiting. The text is not
    ''' checked first, so a file path or program name is started in the same way as a web address.
    ''' If nothing can open it, the exception is not caught here and reaches the caller.
    ''' </summary>
    Public Shared Sub OpenURL(ByVal URL As String)
        System.Diagnostics.Process.Start(URL)
    End Sub

    Public Shared Function HasChanges(ByVal dataSet As DataSet) As Boolean
        'Code to check for Add and Edit changes in the DataSet
        'Return True for found of changes in the DataSet Tables. Else, Return false.

        'If DataSet is empty, then no changes made to this empty DataSet
        If dataSet Is Nothing Then
            ' A Nothing DataSet counts as unchanged rather than raising an error.
            Return False
        End If

        'else, search records in DataSet for changes
        Dim tableCnt_loopindex, recCnt_loopindex, colCnt_loopindex As Integer
        ' Walks every table, row and column and returns at the first difference, so the work is at
        ' most tables × rows × columns comparisons and an early change ends it quickly. An empty
        ' DataSet, or one whose tables have no rows, returns False.
        For tableCnt_loopindex = 0 To dataSet.Tables.Count - 1
            For recCnt_loopindex = 0 To dataSet.Tables.Item(tableCnt_loopindex).Rows.Count - 1
                ' The Added and Deleted check must come before reading the row versions. An added
                ' row has no original version and a deleted row has no current version, so reading
                ' them throws, and returning early avoids that read. For such a row the check fires
                ' on the first column.
                For colCnt_loopindex = 0 To dataSet.Tables.Item(tableCnt_loopindex).Columns.Count - 1

                    'Check for Added records
                    If dataSet.Tables.Item(tableCnt_loopindex).Rows.Item(recCnt_loopindex).RowState = DataRowState.Added OrElse dataSet.Tables.Item(tableCnt_loopindex).Rows.Item(recCnt_loopindex).RowState = DataRowState.Deleted Then
                        Return True
                    End If
                    'Else, check for edits on records, to be precise, check for edits in fields value within record

                    'if original value in Table is not equal to current value in Table
                    If Not dataSet.Tables.Item(tableCnt_loopindex).Rows.Item(recCnt_loopindex).Item(colCnt_loopindex, DataRowVersion.Original).Equals _
                        (dataSet.Tables.Item(tableCnt_loopindex).Rows.Item(recCnt_loopindex).Item(colCnt_loopindex, DataRowVersion.Current)) Then
                        ' Reached when a field's Original and Current values differ by Equals.
                        ' Modified rows are judged by their field values, not by RowState, so a
                        ' price changed from 10 to 12 and back to 10 counts as unchanged. DBNull
                        ' equals DBNull, so untouched null fields also match.
                        Return True
                    End If
                Next
            Next
        Next

        ' Reached only when no row is Added or Deleted and every field's original value equals its
        ' current value.
        Return False

    End Function

    Public Shared Function ConvertBooleanToYN(ByVal bValue As Boolean) As String

        If bValue = True Then
            Return "Y"
        Else
            Return "N"
        End If

    End Function


    ''' <summary>
    ''' Gzips the bytes in memory and returns the compressed bytes. Decompress reverses this but
    ''' returns text, so the pair round-trips only input that was UTF-8 encoded text. An empty array
    ''' still yields a short valid gzip stream holding only header and trailer, while Nothing fails
    ''' at data.Length.
    ''' </summary>
    Public Shared Function Compress(ByVal data() As Byte) As Byte()
        Using result As New IO.MemoryStream()
            Using zipStream As New IO.Compression.GZipStream(result, IO.Compression.CompressionMode.Compress)
                zipStream.Write(data, 0, data.Length)
                ' Closing the gzip stream before ToArray writes its final block and trailer;
                ' reading result earlier would give a truncated stream that Decompress cannot
                ' read. Close also closes result, but MemoryStream.ToArray still works on a closed
                ' stream.
                zipStream.Close()
                Return result.ToArray()
            End Using
        End Using
    End Function


    ''' <summary>
    ''' Inflates gzip bytes and decodes them as UTF-8 text. The output size is not known in advance,
    ''' so it is read in chunks until Read returns 0. Input that is not gzip data makes GZipStream
    ''' throw InvalidDataException, which is not caught here.
    ''' </summary>
    Public Shared Function Decompress(ByVal data() As Byte) As String
        Using readStream As New IO.MemoryStream(data)
            Using zipStream As New IO.Compression.GZipStream(readStream, IO.Compression.CompressionMode.Decompress)
                ' The 30000-byte buffer sets only the chunk size, and output of any length
                ' collects in memoryStream. For example, 70000 bytes of output arrive in reads of
                ' at most 30000 bytes each, ending with a read of 0.
                Dim buffer As Byte() = New Byte((30000 - 1)) {}
                Dim memoryStream As New IO.MemoryStream()
                Dim IReadCount As Integer
                Do
                    ' A read can return fewer bytes than requested before the end, so only a
                    ' result of 0 ends the loop, and only the first IReadCount bytes of the buffer
                    ' are written.
                    IReadCount = zipStream.Read(buffer, 0, buffer.Length)
                    If IReadCount > 0 Then
                        memoryStream.Write(buffer, 0, IReadCount)
                    End If
                Loop While IReadCount > 0

                ' Decoding runs once over the whole output, so a multi-byte UTF-8 character split
                ' across two chunk reads is still decoded as one character.
                Return System.Text.Encoding.UTF8.GetString(memoryStream.ToArray())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns the stored AcCalteVanOrderMID for this company, store and CalteVan order. If no
    ''' stored row matches, it returns a new GUID. Importing the same order again therefore reuses
    ''' its existing id. Any query error is passed on to the caller, so a failed lookup never looks
    ''' like a first-time order.
    ''' </summary>
    Public Shared Function GetCalteVanNewTransactionID(paramAcCompanyID As String, paramAcCalteVanStoreID As String, paramSG_Order_ID As String, paramConnection As SqlConnection) As String
        ' A GUID is generated on every call, even when a stored id is found afterwards and takes
        ' its place.
        Dim strRet As String = System.Guid.NewGuid.ToString

        Using sdap As New SqlDataAdapter("SELECT AcCalteVanOrderMID FROM AcCalteVanOrderM WHERE AcCompanyID = @AcCompanyID AND AcCalteVanStoreID =  @AcCalteVanStoreID AND SG_Order_ID = @SG_Order_ID", paramConnection)
            sdap.SelectCommand.CommandType = CommandType.Text
            ' Allows the query up to 600 seconds, ten minutes, instead of the 30-second default of
            ' SqlCommand.
            sdap.SelectCommand.CommandTimeout = 600
            With sdap.SelectCommand.Parameters
                ' The ids go in as parameters and are not joined into the SQL text, so quotes or
                ' other characters inside an id are treated as data. AddWithValue infers each SQL
                ' type from the .NET value, which here is a string.
                .AddWithValue("AcCompanyID", paramAcCompanyID)
                .AddWithValue("AcCalteVanStoreID", paramAcCalteVanStoreID)
                .AddWithValue("SG_Order_ID", paramSG_Order_ID)
            End With

            Try
                Dim dt As New DataTable
                ' Fill opens paramConnection if it is closed and closes it again afterwards, and
                ' leaves an already open connection open. The caller keeps ownership of the
                ' connection; the Using disposes only the adapter.
                sdap.Fill(dt)

                If dt.Rows.Count > 0 Then
                    ' When several rows match, the first one returned is used. The query sets no
                    ' order, so which row that is depends on the server.
                    strRet = dt.Rows(0).Item("AcCalteVanOrderMID").ToString
                End If

            Catch ex As Exception
                ' Throw with no argument rethrows the original exception with its stack trace
                ' intact.
                Throw
            End Try

        End Using

        Return strRet

    End Function

    ''' <summary>
    ''' Same lookup-or-new-GUID rule as GetCalteVanNewTransactionID, applied to O2O e-commerce
    ''' orders keyed by company, store and O2OEcom_Order_ID. A query error is passed on to the
    ''' caller.
    ''' </summary>
    Public Shared Function GetO2OEcomNewTransactionID(paramAcCompanyID As String, paramAcO2OEcomStoreID As String, paramO2OEcom_Order_ID As String, paramConnection As SqlConnection) As String
        Dim strRet As String = System.Guid.NewGuid.ToString

        Using sdap As New SqlDataAdapter("SELECT AcO2OEcomOrderMID FROM AcO2OEcomOrderM WHERE AcCompanyID = @AcCompanyID AND AcO2OEcomStoreID =  @AcO2OEcomStoreID AND O2OEcom_Order_ID = @O2OEcom_Order_ID", paramConnection)
            sdap.SelectCommand.CommandType = CommandType.Text
            sdap.SelectCommand.CommandTimeout = 600
            With sdap.SelectCommand.Parameters
                .AddWithValue("AcCompanyID", paramAcCompanyID)
                .AddWithValue("AcO2OEcomStoreID", paramAcO2OEcomStoreID)
                .AddWithValue("O2OEcom_Order_ID", paramO2OEcom_Order_ID)
            End With

            Try
                Dim dt As New DataTable
                sdap.Fill(dt)

                If dt.Rows.Count > 0 Then
                    ' The stored value goes through ToString, so a DBNull key in a matching row
                    ' comes back as an empty string, not a new GUID.
                    strRet = dt.Rows(0).Item("AcO2OEcomOrderMID").ToString
                End If

            Catch ex As Exception
                Throw
            End Try

        End Using

        Return strRet

    End Function

    ''' <summary>
    ''' Same lookup-or-new-GUID rule as GetCalteVanNewTransactionID, applied to CalteVan customers
    ''' keyed by company, store and SG_CustomerID. A query error is passed on to the caller.
    ''' </summary>
    Public Shared Function GetCalteVanNewCustomerTransactionID(paramAcCompanyID As String, paramAcCalteVanStoreID As String, paramSG_CustomerID As String, paramConnection As SqlConnection) As String
        Dim strRet As String = System.Guid.NewGuid.ToString

        Using sdap As New SqlDataAdapter("SELECT AcCalteVanCustomerMID FROM AcCalteVanCustomerM WHERE AcCompanyID = @AcCompanyID AND AcCalteVanStoreID =  @AcCalteVanStoreID AND SG_CustomerID = @SG_CustomerID", paramConnection)
            sdap.SelectCommand.CommandType = CommandType.Text
            sdap.SelectCommand.CommandTimeout = 600
            With sdap.SelectCommand.Parameters
                .AddWithValue("AcCompanyID", paramAcCompanyID)
                .AddWithValue("AcCalteVanStoreID", paramAcCalteVanStoreID)
                .AddWithValue("SG_CustomerID", paramSG_CustomerID)
            End With

            Try
                Dim dt As New DataTable
                sdap.Fill(dt)

                If dt.Rows.Count > 0 Then
                    ' The lookup also filters on company and store, so the same customer id under
                    ' another store or company gets a separate key.
                    strRet = dt.Rows(0).Item("AcCalteVanCustomerMID").ToString
                End If

            Catch ex As Exception
                Throw
            End Try


        End Using

        Return strRet

    End Function

    ''' <summary>
    ''' Rounds an amount to a multiple of 0.05 by looking only at the second decimal digit after
    ''' formatting to two places. Digits 1 to 2 drop to the tenth below, 3 to 7 go to the .x5 value,
    ''' 8 to 9 rise to the next tenth, and 0 stays. Traced: 4.72 gives 4.70, 4.73 gives 4.75, 4.76
    ''' gives 4.75 (the tenth rounds to 4.80, minus 0.05), 4.77 gives 4.75 and 4.78 gives 4.80.
    ''' Negative input is rounded on its size and the sign is restored, so -4.73 gives -4.75.
    ''' </summary>
    Public Shared Function RoundCent(ByVal sValue As String) As Decimal
        ' Do 4.7x round coin process.
        ' If 4.74 = 4.75
        ' If 4.75 = 4.75
        ' If 4.76 = 4.80
        ' If 4.77 = 4.80
        ' Return Decimal
        Dim nValue As Decimal = CDec(sValue)
        ' The value is formatted to two decimals before the last digit is read, so 4.736 becomes
        ' 4.74 and the branch then follows the rounded cents. The formatted text is parsed back so
        ' that nValue holds that same two-place value.
        Dim sTempValue As String = nValue.ToString("N2")
        nValue = CDec(sTempValue)
        Dim nRet As Decimal
        Dim lastDigit As Integer
        Dim bNeg As Boolean
        If nValue < 0 Then
            bNeg = True
            nValue = nValue * -1
        Else
            bNeg = False
        End If

        ' The cents digit is read from the formatted text rather than computed. A negative value's
        ' minus sign sits at the front, so the last character is still a digit.
        lastDigit = CInt(sTempValue.Chars(sTempValue.Length - 1).ToString)
        If (lastDigit > 0) And (lastDigit <= 2) Then
            If bNeg Then
                nRet = RoundValue(nValue, 1) * -1
            Else
                nRet = RoundValue(nValue, 1)
            End If

        ElseIf (lastDigit >= 3) And (lastDigit <= 4) Then
            If bNeg Then
                ' 0.05 is a Double literal, so the sum is computed as Double and CDec turns it
                ' back into Decimal.
                nRet = CDec((RoundValue(nValue, 1) + 0.05) * -1)
            Else
                nRet = CDec(RoundValue(nValue, 1) + 0.05)
            End If

        ElseIf (lastDigit >= 5) And (lastDigit <= 7) Then
            If bNeg Then
                ' For cents digits 5 to 7, RoundValue to one place always rounds up, so
                ' subtracting 0.05 lands on the .x5 step: 4.75 gives 4.80 − 0.05 = 4.75.
                nRet = CDec((RoundValue(nValue, 1) - 0.05) * -1)
            Else
                nRet = CDec(RoundValue(nValue, 1) - 0.05)
            End If
        Else
            ' This branch covers cents digits 8, 9 and 0. For 8 or 9, RoundValue rounds up to the
            ' next tenth, so 4.79 gives 4.80; for 0 the value is already a whole tenth and comes
            ' back as it is.
            If bNeg Then
                nRet = RoundValue(nValue, 1) * -1
            Else
                nRet = RoundValue(nValue, 1)
            End If

        End If
        RoundCent = CDec(nRet)
    End Function

    ''' <summary>
    ''' Rounds half away from zero to nDigits places. The absolute value is scaled by 10^nDigits,
    ''' 0.5 is added, Int truncates, the result is scaled back and the sign restored. For 5.25 with
    ''' one digit, 52.5 + 0.5 = 53, so the result is 5.3, and -5.25 gives -5.3. The arithmetic runs
    ''' in Double before the result goes back to Decimal; nDigits 0 rounds to whole units.
    ''' </summary>
    Public Shared Function RoundValue(ByVal nValue As Decimal, ByVal nDigits As Integer) As Decimal
        ' Do normal round up or round down. 5.4 = 5, 5.5 = 6    
        ' Return Decimal        
        If nValue < 0 Then
            nValue = nValue * -1
            RoundValue = CDec((Int(CDbl(nValue) * (10 ^ nDigits) + 0.5) / 10 ^ nDigits) * -1)
        Else
            RoundValue = CDec(Int(CDbl(nValue) * (10 ^ nDigits) + 0.5) / 10 ^ nDigits)
        End If

    End Function

    ''' <summary>
    ''' Applies the same midpoint-away-from-zero rule as RoundValue but through Math.Round on a
    ''' Double, so 2.5 with 0 digits gives 3 and -2.5 gives -3. digit must be 0 to 15, or Math.Round
    ''' throws ArgumentOutOfRangeException.
    ''' </summary>
    Public Shared Function RoundTo(ByVal value As Double, ByVal digit As Integer) As Decimal

        Return CDec(Math.Round(value, digit, MidpointRounding.AwayFromZero))

    End Function

    ''' <summary>
    ''' Replaces each character in the pattern's class with an underscore, one for one, so the
    ''' length never changes. The class covers backslash, tilde, hash, percent, ampersand, asterisk,
    ''' both braces, forward slash, colon, both angle brackets, question mark, vertical bar, double
    ''' quote and hyphen. Letters, digits, dots and spaces are kept, so a/b:c-d.txt becomes
    ''' a_b_c_d.txt. A Nothing input makes Regex.Replace throw ArgumentNullException.
    ''' </summary>
    Public Shared Function DoFileNameAutoCorrection(paramFileName As String) As String
        Dim strRet As String = String.Empty
        ' In VB source each doubled quote stands for one quote character, so the class holds an
        ' escaped quote and a plain quote, both matching the double quote. The hyphen comes last
        ' in the class, which makes it a literal hyphen rather than a range.
        Dim strPattern As String = "[\\~#%&*{}/:<>?|\""""-]"
        Dim strReplacement As String = "_"

        Dim input As String = paramFileName

        Dim rgx As Regex = New Regex(strPattern)

        Dim result As String = rgx.Replace(input, strReplacement)

        Return result
    End Function

End Class
