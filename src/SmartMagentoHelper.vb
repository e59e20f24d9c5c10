''' <summary>
''' Downloads one store's orders for a date window through SmartMagentoManager, saves each order as
''' SQL Server rows, then posts each saved order. The caller supplies a DevExpress progress bar and
''' label that the loop updates once per order. For each order whose shifted creation time falls in
''' the window, it builds one script: a header statement, one statement per line item, then one per
''' parsed voucher. It runs that script as a single batch on the given connection and, only if the
''' batch succeeds, runs a separate posting procedure for the order. A failed fetch or a failed
''' batch makes the function return False.
''' </summary>
Public Class SmartMagentoHelper

    ''' <summary>
    ''' Backing field for pbarMaster; DownloadMagentoOrders sets its Maximum and advances its
    ''' Position, so it must be assigned before that call.
    ''' </summary>
    Private _pbarMaster As DevExpress.XtraEditors.ProgressBarControl
    Public Property pbarMaster() As DevExpress.XtraEditors.ProgressBarControl
        Get
            Return _pbarMaster
        End Get
        Set(ByVal value As DevExpress.XtraEditors.ProgressBarControl)
            _pbarMaster = Value
        End Set
    End Property

    ''' <summary>
    ''' Backing field for lblProgress; DownloadMagentoOrders rewrites its text once per order.
    ''' </summary>
    Private _lblProgress As DevExpress.XtraEditors.LabelControl
    Public Property lblProgress() As DevExpress.XtraEditors.LabelControl
        Get
            Return _lblProgress
        End Get
        Set(ByVal value As DevExpress.XtraEditors.LabelControl)
            _lblProgress = Value
        End Set
    End Property

    ''' <summary>
    ''' Only stores the two control references; nothing is reset here, so the bar's starting
    ''' Position is whatever the caller left it at.
    ''' </summary>
    Public Sub New(ByRef paramProgressBar As DevExpress.XtraEditors.ProgressBarControl, ByRef paramLabel As DevExpress.XtraEditors.LabelControl)
        pbarMaster = paramProgressBar
        lblProgress = paramLabel
    End Sub

    ''' <summary>
    ''' Returns False if the fetch fails or any order's save batch throws, and True otherwise,
    ''' including when every order is skipped. The connection is used as given and is never opened
    ''' or closed here, so ExecuteNonQuery needs it open already.
    ''' </summary>
    Public Function DownloadMagentoOrders(ByVal paramStore As SmartMagentoStore, ByVal paramCompanyID As String, ByVal paramOrderDateFrom As Date, ByVal paramOrderDateTo As Date, ByVal paramConnection As SqlClient.SqlConnection) As Boolean
        ' Starts True and only ever changes to False, so one failed order is enough to make the
        ' whole call report False.
        Dim result As Boolean = True
        Dim mySQLConnection As SqlClient.SqlConnection = paramConnection
        Dim myStore As SmartMagentoStore = paramStore
        Dim myOrderDateFrom As Date = paramOrderDateFrom
        Dim myOrderDateTo As Date = paramOrderDateTo
        ' Counts every order the fetch returns, including orders later skipped by the date filter,
        ' so the label's numerator can pass the count of saved orders.
        Dim myCount As Integer = 0

        Dim myMagentoManager As New SmartMagentoManager(myStore)
        Dim myAPIResult As New SmartMagento_OrderAPI_GetOrders
        Dim myResult As String = String.Empty
        Dim myMessage As String = String.Empty
        ' The fetch starts one day before the window because each order's created_at is shifted
        ' forward eight hours below. An order created at 20:00 on the day before the window
        ' becomes 04:00 on the first day, so it must be fetched for the filter to keep it.
        If myMagentoManager.GetOrders(paramOrderDateFrom.AddDays(-1), paramOrderDateTo, myAPIResult, myResult, myMessage) Then

            Dim myMagento_Orders As SmartMagento_OrderAPI_GetOrders = myAPIResult
            Dim myMagento_Orders_Count As Integer = myMagento_Orders.items.Count
            ' The maximum counts all fetched orders, including those the filter later drops; the
            ' loop advances Position once for each of them, so the bar still reaches the maximum
            ' from a zero start.
            pbarMaster.Properties.Maximum = myMagento_Orders_Count

            ' Each iteration handles one order end to end: filter it, build its script, run it,
            ' then post it before moving to the next.
            For Each myMagento_Order As SmartMagento_OrderAPI_GetOrders_Order In myMagento_Orders.items

                'setup processing
                myCount += 1
                ' Example: for the third of 40 fetched orders the label reads "[3 / 40]". The date
                ' shown is always the window's start, not the order's own date.
                lblProgress.Text = String.Format("Downloading Magento Order for {0} [{1} / {2}]...", myOrderDateFrom.ToString("yyyy-MM-dd"), myCount.ToString, myMagento_Orders_Count.ToString)
                pbarMaster.Position += 1
                ' The loop runs on the UI thread, so pumping messages here lets the label and bar
                ' repaint between orders.
                Application.DoEvents()

                ' Collects this order's header, detail and voucher statements in that order; it is
                ' run as one batch further down.
                Dim myScript As New System.Text.StringBuilder
                Dim myCommand As SymeTra
                Dim myVoucherCmd As SymeTra
                ' Voucher statements are built while the header parameters are filled in, but they
                ' are held here and appended only after the detail statements.
                Dim myVoucherScript As New System.Text.StringBuilder

                ' If created_at cannot be parsed, this early default stays in place and fails the
                ' window test unless the window starts before it, so such orders are normally
                ' skipped.
                Dim myDateCreatedInPST As Date = CDate("1899-01-01")

                If IsDate(myMagento_Order.created_at) Then
                    ' Example: a created_at of 20:00 becomes 04:00 on the next day. The same
                    ' eight-hour shift is applied to updated_at and to the detail rows'
                    ' timestamps, so all stored times agree.
                    myDateCreatedInPST = Convert.ToDateTime(myMagento_Order.created_at).AddHours(8)
                End If

                ' Both ends are inclusive and are compared as full date-time values. A window
                ' ending at midnight therefore drops orders shifted to later that same day.
                If myDateCreatedInPST >= myOrderDateFrom And myDateCreatedInPST <= myOrderDateTo Then

                    '-------------------------------------
                    'AC Magento Order Master Data
                    '-------------------------------------
                    Dim myAcMagentoOrderMID As String = System.Guid.NewGuid.ToString
                    ' The GUID just above is created once per order and used again as the parent
                    ' key on every detail row of this order.
                    Dim myAcCompanyID As String = paramCompanyID
                    ' Each "@Name#x" marker in this text is filled by a SetParameter call with the
                    ' same name below; GenerateScript(False) later turns the filled command into
                    ' the SQL text that is run.
                    myCommand = New SymeTra("EXEC pfims5150AcMagentoOrderMAddNewUpdateExists " _
                                            & "@AcMagentoOrderMID#s, @AcMagentoStoreID#s, @AcCompanyID#s," _
                                            & "@MG_Order_ID#n,@MG_Applied_Rule_IDs#s,@MG_Base_Currency_Code#s,@MG_Base_Discount_Amount#n,@MG_Base_Grand_Total#n," _
                                            & "@MG_Base_Discount_Tax_Compensation_Amount#n, @MG_Base_Shipping_Amount#n, @MG_Base_Shipping_Discount_Amount#n, " _
                                            & "@MG_Base_Shipping_Discount_Tax_Compensation_Amnt#n, @MG_Base_Shipping_Incl_Tax#n, @MG_Base_Shipping_Tax_Amount#n, " _
                                            & "@MG_Base_Subtotal#n, @MG_Base_Subtotal_Incl_Tax#n, @MG_Base_Tax_Amount#n,@MG_Base_Total_Due#n, @MG_Base_To_Global_Rate#n, " _
                                            & "@MG_Base_To_Order_Rate#n, @MG_Billing_Address_ID#n, @MG_Coupon_Code#s,@MG_Created_At#t, @MG_Customer_Email#s," _
                                            & "@MG_Customer_Firstname#s,@MG_Customer_Group_ID#n,@MG_Customer_ID#n,@MG_Customer_Is_Guest#s,@MG_Customer_Lastname#s," _
                                            & "@MG_Customer_Note_Notify#s,@MG_Discount_Amount#n,@MG_Discount_Description#s,@MG_Entity_ID#n,@MG_Global_Currency_Code#s," _
                                            & "@MG_Grand_Total#n,@MG_Increment_ID#s,@MG_Is_Virtual#s,@MG_Order_Currency_Code#s,@MG_Protect_Code#s,@MG_Quote_ID#n," _
                                            & "@MG_Remote_IP#s,@MG_Shipping_Amount#n,@MG_Shipping_Description#s,@MG_Shipping_Discount_Amount#n," _
                                            & "@MG_Shipping_Discount_Tax_Compensation_Amount#n,@MG_Shipping_Incl_Tax#n,@MG_Shipping_Tax_Amount#n,@MG_State#s," _
                                            & "@MG_Status#s,@MG_Store_Currency_Code#s,@MG_Store_ID#n,@MG_Store_Name#s,@MG_Store_To_Base_Rate#n,@MG_Store_To_Order_Rate#n," _
                                            & "@MG_Subtotal#n,@MG_Subtotal_Incl_Tax#n,@MG_Tax_Amount#n,@MG_Total_Due#n,@MG_Total_Item_Count#n,@MG_Total_Qty_Ordered#n," _
                                            & "@MG_Updated_At#t,@MG_Weight#n,@MG_Address_Type#s,@MG_Address_City#s,@MG_Address_Country_ID#s,@MG_Address_Customer_Address_ID#n," _
                                            & "@MG_Address_Email#s,@MG_Address_Entity_ID#n,@MG_Address_Firstname#s,@MG_Address_Lastname#s,@MG_Address_Parent_ID#n," _
                                            & "@MG_Address_Postcode#s,@MG_Address_Region#s,@MG_Address_Region_Code#s,@MG_Address_Street#s,@MG_Address_Telephone#s," _
                                            & "@MG_Payment_Account_Status#s,@MG_Payment_Additional_Information#s,@MG_Payment_Amount_Ordered#n,@MG_Payment_Base_Amount_Ordered#n," _
                                            & "@MG_Payment_Base_Amount_Shipping#n,@MG_Payment_CC_Exp_Year#n,@MG_Payment_CC_Last4#n,@MG_Payment_CC_SS_Start_Month#n," _
                                            & "@MG_Payment_MG_Payment_CC_SS_Start_Year#n,@MG_Payment_Entity_ID#n,@MG_Payment_Method#s,@MG_Payment_Parent_ID#n," _
                                            & "@MG_Payment_Shipping_Amount#n,@OrderDate#d,@IsOrderPostedToSales#s, @AcUserID#s, " _
                                            & "@MG_Ext_Caring_Points_Applied#n, @MG_Ext_Caring_Wallets_Applied#n, @MG_Ext_Collection_Code#s, @MG_Ext_O2O_Type#s, @MG_Ext_Caring_Member_ID#n, " _
                                            & "@MG_Ext_Pickup_Store_ID#n, @MG_Ext_Voucher_List#s, @MG_CRM_Incard_User_ID#s, @MG_CRM_Card_Number#s, @MG_CRM_X_Multiplier#s, " _
                                            & "@MG_CRM_Mobile_Number#s, @MG_CRM_Order_Date#t, @MG_CRM_Invoice_No#s, @MG_CRM_Amount#n, @MG_CRM_Ppoints#n, @MG_CRM_Product#s," _
                                            & "@MG_Payment_Last_Trans_ID#s, @MG_Payment_Additional_Information_AuthCode#s")
                    With myCommand
                        .SetParameter("AcMagentoOrderMID", myAcMagentoOrderMID, True)
                        .SetParameter("AcMagentoStoreID", myStore.AcMagentoStoreID, True)
                        .SetParameter("AcCompanyID", myAcCompanyID, True)

                        ' MG_Order_ID and MG_Entity_ID both take entity_id; MG_Order_ID is also
                        ' the key passed to the voucher rows and to the posting procedure.
                        .SetParameter("MG_Order_ID", myMagento_Order.entity_id)
                        .SetParameter("MG_Applied_Rule_IDs", myMagento_Order.applied_rule_ids, True)
                        .SetParameter("MG_Base_Currency_Code", myMagento_Order.base_currency_code, True)
                        .SetParameter("MG_Base_Discount_Amount", myMagento_Order.base_discount_amount)
                        .SetParameter("MG_Base_Grand_Total", myMagento_Order.base_grand_total)
                        .SetParameter("MG_Base_Discount_Tax_Compensation_Amount", myMagento_Order.base_discount_tax_compensation_amount)
                        .SetParameter("MG_Base_Shipping_Amount", myMagento_Order.base_shipping_amount)
                        .SetParameter("MG_Base_Shipping_Discount_Amount", myMagento_Order.base_shipping_discount_amount)
                        .SetParameter("MG_Base_Shipping_Discount_Tax_Compensation_Amnt", myMagento_Order.base_shipping_discount_tax_compensation_amnt)
                        .SetParameter("MG_Base_Shipping_Incl_Tax", myMagento_Order.base_shipping_incl_tax)
                        .SetParameter("MG_Base_Shipping_Tax_Amount", myMagento_Order.base_shipping_tax_amount)
                        .SetParameter("MG_Base_Subtotal", myMagento_Order.subtotal)
                        .SetParameter("MG_Base_Subtotal_Incl_Tax", myMagento_Order.subtotal_incl_tax)
                        .SetParameter("MG_Base_Tax_Amount", myMagento_Order.tax_amount)
                        .SetParameter("MG_Base_Total_Due", myMagento_Order.total_due)
                        .SetParameter("MG_Base_To_Global_Rate", myMagento_Order.base_to_global_rate)
                        .SetParameter("MG_Base_To_Order_Rate", myMagento_Order.base_to_order_rate)
                        .SetParameter("MG_Billing_Address_ID", myMagento_Order.billing_address_id)
                        .SetParameter("MG_Coupon_Code", myMagento_Order.coupon_code, True)
                        ' Passes the shifted creation time used by the window test, not the raw
                        ' string.
                        .SetParameter("MG_Created_At", myDateCreatedInPST)
                        .SetParameter("MG_Customer_Email", myMagento_Order.customer_email, True)
                        .SetParameter("MG_Customer_Firstname", myMagento_Order.customer_firstname, True)
                        .SetParameter("MG_Customer_Group_ID", myMagento_Order.customer_group_id)
                        .SetParameter("MG_Customer_ID", myMagento_Order.customer_id)
                        ' Numeric flags become "Y" only when they equal exactly 1; 0 or any other
                        ' value gives "N". The same mapping is used for note-notify and is-virtual
                        ' below.
                        If myMagento_Order.customer_is_guest = 1 Then
                            .SetParameter("MG_Customer_Is_Guest", "Y", True)
                        Else
                            .SetParameter("MG_Customer_Is_Guest", "N", True)
                        End If

                        .SetParameter("MG_Customer_Lastname", myMagento_Order.customer_lastname, True)
                        If myMagento_Order.customer_note_notify = 1 Then
                            .SetParameter("MG_Customer_Note_Notify", "Y", True)
                        Else
                            .SetParameter("MG_Customer_Note_Notify", "N", True)
                        End If
                        .SetParameter("MG_Discount_Amount", myMagento_Order.discount_amount)
                        .SetParameter("MG_Discount_Description", myMagento_Order.discount_description, True)
                        .SetParameter("MG_Entity_ID", myMagento_Order.entity_id)
                        .SetParameter("MG_Global_Currency_Code", myMagento_Order.global_currency_code, True)
                        .SetParameter("MG_Grand_Total", myMagento_Order.grand_total)
                        .SetParameter("MG_Increment_ID", myMagento_Order.increment_id, True)
                        If myMagento_Order.is_virtual = 1 Then
                            .SetParameter("MG_Is_Virtual", "Y", True)
                        Else
                            .SetParameter("MG_Is_Virtual", "N", True)
                        End If
                        .SetParameter("MG_Order_Currency_Code", myMagento_Order.order_currency_code, True)
                        .SetParameter("MG_Protect_Code", myMagento_Order.protect_code, True)
                        .SetParameter("MG_Quote_ID", myMagento_Order.quote_id)
                        .SetParameter("MG_Remote_IP", myMagento_Order.remote_ip, True)
                        .SetParameter("MG_Shipping_Amount", myMagento_Order.base_shipping_amount)
                        .SetParameter("MG_Shipping_Description", myMagento_Order.shipping_description, True)
                        .SetParameter("MG_Shipping_Discount_Amount", myMagento_Order.shipping_discount_amount)
                        .SetParameter("MG_Shipping_Discount_Tax_Compensation_Amount", myMagento_Order.shipping_discount_tax_compensation_amount)
                        .SetParameter("MG_Shipping_Incl_Tax", myMagento_Order.shipping_incl_tax)
                        .SetParameter("MG_Shipping_Tax_Amount", myMagento_Order.shipping_tax_amount)
                        .SetParameter("MG_State", myMagento_Order.state, True)
                        .SetParameter("MG_Status", myMagento_Order.status, True)
                        .SetParameter("MG_Store_Currency_Code", myMagento_Order.store_currency_code, True)
                        .SetParameter("MG_Store_ID", myMagento_Order.store_id)
                        .SetParameter("MG_Store_Name", myMagento_Order.store_name, True)
                        .SetParameter("MG_Store_To_Base_Rate", myMagento_Order.store_to_base_rate)
                        .SetParameter("MG_Store_To_Order_Rate", myMagento_Order.store_to_order_rate)
                        .SetParameter("MG_Subtotal", myMagento_Order.subtotal)
                        .SetParameter("MG_Subtotal_Incl_Tax", myMagento_Order.subtotal_incl_tax)
                        .SetParameter("MG_Tax_Amount", myMagento_Order.tax_amount)
                        .SetParameter("MG_Total_Due", myMagento_Order.total_due)
                        .SetParameter("MG_Total_Item_Count", myMagento_Order.total_item_count)
                        .SetParameter("MG_Total_Qty_Ordered", myMagento_Order.total_qty_ordered)
                        ' Same rule as creation time: a parseable updated_at is shifted eight
                        ' hours, otherwise the early default is sent as text.
                        If IsDate(myMagento_Order.updated_at) Then
                            .SetParameter("MG_Updated_At", Convert.ToDateTime(myMagento_Order.updated_at).AddHours(8))
                        Else
                            .SetParameter("MG_Updated_At", "1899-01-01", True)
                        End If
                        .SetParameter("MG_Weight", myMagento_Order.weight)
                        ' Only the billing address is read; every field here comes from
                        ' myMagento_Order.billing_address.
                        .SetParameter("MG_Address_Type", myMagento_Order.billing_address.address_type, True)
                        .SetParameter("MG_Address_City", myMagento_Order.billing_address.city, True)
                        .SetParameter("MG_Address_Country_ID", myMagento_Order.billing_address.country_id, True)
                        .SetParameter("MG_Address_Customer_Address_ID", myMagento_Order.billing_address.customer_address_id)
                        .SetParameter("MG_Address_Email", myMagento_Order.billing_address.email, True)
                        .SetParameter("MG_Address_Entity_ID", myMagento_Order.billing_address.entity_id)
                        .SetParameter("MG_Address_Firstname", myMagento_Order.billing_address.firstname, True)
                        .SetParameter("MG_Address_Lastname", myMagento_Order.billing_address.lastname, True)
                        .SetParameter("MG_Address_Parent_ID", myMagento_Order.billing_address.parent_id)
                        .SetParameter("MG_Address_Postcode", myMagento_Order.billing_address.postcode, True)
                        .SetParameter("MG_Address_Region", myMagento_Order.billing_address.region, True)
                        .SetParameter("MG_Address_Region_Code", myMagento_Order.billing_address.region_code, True)
                        ' Street lines are joined with a line break after each one. Example: two
                        ' lines "A" and "B" give "A", break, "B", break, so the stored text ends
                        ' with a break.
                        Dim mySADeArr As New System.Text.StringBuilder
                        For Each itemArr As String In myMagento_Order.billing_address.street
                            mySADeArr.AppendLine(itemArr)
                        Next
                        .SetParameter("MG_Address_Street", mySADeArr.ToString, True)
                        .SetParameter("MG_Address_Telephone", myMagento_Order.billing_address.telephone, True)
                        ' Filled from the order's status, the same value passed as MG_Status
                        ' above.
                        .SetParameter("MG_Payment_Account_Status", myMagento_Order.status, True)

                        'payment additional information
                        Dim myPayment_Information_StrBuild As New System.Text.StringBuilder
                        ' Starts as a new instance, so if no entry parses, AuthCode is read from
                        ' this default object.
                        Dim myPI As New SmartMagento_OrderAPI_GetOrders_Order_Payment_AdditionalInformation
                        ' Each entry is first parsed as generic JSON, and its text is then
                        ' deserialized into the typed class. Null values and unknown members are
                        ' ignored. A failure at either step is swallowed, and the loop goes on.
                        For Each myPIJson As String In myMagento_Order.payment.additional_information
                            Try
                                Dim jsonSetting As New Newtonsoft.Json.JsonSerializerSettings
                                jsonSetting.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
                                jsonSetting.MissingMemberHandling = Newtonsoft.Json.MissingMemberHandling.Ignore
                                myPI = Newtonsoft.Json.JsonConvert.DeserializeObject(Of SmartMagento_OrderAPI_GetOrders_Order_Payment_AdditionalInformation)(
                                    Newtonsoft.Json.JsonConvert.DeserializeObject(myPIJson).ToString, jsonSetting)

                            Catch ex As Exception

                            End Try
                            ' The raw entry is appended whether or not it parsed, so the stored
                            ' text keeps every entry, one per line.
                            myPayment_Information_StrBuild.AppendLine(myPIJson)
                        Next
                        .SetParameter("MG_Payment_Additional_Information", myPayment_Information_StrBuild.ToString, True)
                        ' myPI holds the last entry that parsed successfully; an earlier entry's
                        ' auth code is replaced by any later one that parses.
                        .SetParameter("MG_Payment_Additional_Information_AuthCode", myPI.AuthCode.ToString, True)

                        .SetParameter("MG_Payment_Amount_Ordered", myMagento_Order.payment.amount_ordered)
                        .SetParameter("MG_Payment_Base_Amount_Ordered", myMagento_Order.payment.base_amount_ordered)
                        .SetParameter("MG_Payment_Base_Amount_Shipping", myMagento_Order.payment.base_shipping_amount)
                        ' Non-numeric or empty text becomes 0. Example: "2027" gives 2027, and ""
                        ' gives 0. The two start fields below follow the same pattern.
                        If IsNumeric(myMagento_Order.payment.cc_exp_year) Then
                            .SetParameter("MG_Payment_CC_Exp_Year", Convert.ToInt32(myMagento_Order.payment.cc_exp_year))
                        Else
                            .SetParameter("MG_Payment_CC_Exp_Year", 0)
                        End If

                        ' Converting to an integer drops leading zeros. Example: "0123" is stored
                        ' as 123.
                        If IsNumeric(myMagento_Order.payment.cc_last4) Then
                            .SetParameter("MG_Payment_CC_Last4", Convert.ToInt32(myMagento_Order.payment.cc_last4))
                        Else
                            .SetParameter("MG_Payment_CC_Last4", 0)
                        End If

                        If IsNumeric(myMagento_Order.payment.cc_ss_start_month) Then
                            .SetParameter("MG_Payment_CC_SS_Start_Month", Convert.ToInt32(myMagento_Order.payment.cc_ss_start_month))
                        Else
                            .SetParameter("MG_Payment_CC_SS_Start_Month", 0)
                        End If

                        If IsNumeric(myMagento_Order.payment.cc_ss_start_year) Then
                            .SetParameter("MG_Payment_MG_Payment_CC_SS_Start_Year", Convert.ToInt32(myMagento_Order.payment.cc_ss_start_year))
                        Else
                            .SetParameter("MG_Payment_MG_Payment_CC_SS_Start_Year", 0)
                        End If

                        .SetParameter("MG_Payment_Entity_ID", myMagento_Order.payment.entity_id)
                        .SetParameter("MG_Payment_Method", myMagento_Order.payment.method, True)
                        .SetParameter("MG_Payment_Parent_ID", myMagento_Order.payment.parent_id)
                        .SetParameter("MG_Payment_Shipping_Amount", myMagento_Order.payment.shipping_amount)
                        ' Date strips the time from the shifted creation time. Example: a shifted
                        ' 04:00 becomes midnight of that same day.
                        If IsDate(myMagento_Order.created_at) Then
                            .SetParameter("OrderDate", Convert.ToDateTime(myDateCreatedInPST).Date)
                        Else
                            .SetParameter("OrderDate", "1899-01-01", True)
                        End If

                        ' Each saved order is marked as not posted and attributed to the fixed
                        ' user "SMART"; the voucher and detail rows use the same user.
                        .SetParameter("IsOrderPostedToSales", "N", True)
                        .SetParameter("AcUserID", "SMART", True)

                        'extended attributes
                        Dim myExtent As SmartMagento_OrderAPI_GetOrders_Order_ExtensionAttributes = myMagento_Order.extension_attributes
                        ' Values here come from extension_attributes, read through myExtent; the
                        ' pickup, member, voucher and CRM fields below all come from it.
                        .SetParameter("MG_Ext_Caring_Points_Applied", myExtent.caring_points_applied)
                        .SetParameter("MG_Ext_Caring_Wallets_Applied", myExtent.caring_wallets_applied)
                        .SetParameter("MG_Ext_Collection_Code", myExtent.collection_code, True)
                        .SetParameter("MG_Ext_O2O_Type", myExtent.o2o_type, True)
                        ' VB string comparison treats Nothing as equal to String.Empty, so a
                        ' missing or empty member id sends numeric 0 and any other text is sent as
                        ' given.
                        If myExtent.caring_member_id <> String.Empty Then
                            .SetParameter("MG_Ext_Caring_Member_ID", myExtent.caring_member_id, True)
                        Else
                            .SetParameter("MG_Ext_Caring_Member_ID", 0)
                        End If

                        ' Same rule as the member id: a missing or empty pickup store id becomes
                        ' 0.
                        If myExtent.pick_up_store_id <> String.Empty Then
                            .SetParameter("MG_Ext_Pickup_Store_ID", myExtent.pick_up_store_id, True)
                        Else
                            .SetParameter("MG_Ext_Pickup_Store_ID", 0)
                        End If

                        .SetParameter("MG_Payment_Last_Trans_ID", myMagento_Order.payment.last_trans_id, True)

                        'voucher list
                        myVoucherScript.Clear()
                        ' Gathers the raw voucher entries, one per line, for MG_Ext_Voucher_List.
                        Dim mySAVo As New System.Text.StringBuilder
                        ' Voucher item number for this order; it starts at 0 and goes up by one
                        ' for each entry before that entry is parsed.
                        Dim myVL As Integer = 0
                        ' With no voucher list, the list parameter is still set, to empty text,
                        ' and no voucher statements are made.
                        If Not myExtent.voucher_list Is Nothing Then
                            For Each itemVL As String In myExtent.voucher_list
                                mySAVo.AppendLine(itemVL)
                                ' The count goes up even when an entry deserializes to Nothing, so
                                ' the stored ItemNo values can have gaps. Example: entries 1 and 3
                                ' saved, entry 2 skipped.
                                myVL += 1

                                Dim jsonSetting As New Newtonsoft.Json.JsonSerializerSettings
                                jsonSetting.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
                                jsonSetting.MissingMemberHandling = Newtonsoft.Json.MissingMemberHandling.Ignore
                                Dim myVoucher As SmartMagento_OrderAPI_GetOrders_Order_ExtensionAttributes_VoucherList = Nothing
                                ' Same two-step parse as the payment entries, but without a Try.
                                ' Invalid JSON here is not caught and leaves the method before
                                ' this order's batch runs.
                                myVoucher = Newtonsoft.Json.JsonConvert.DeserializeObject(Of SmartMagento_OrderAPI_GetOrders_Order_ExtensionAttributes_VoucherList)(Newtonsoft.Json.JsonConvert.DeserializeObject(itemVL).ToString, jsonSetting)

                                ' A voucher that parses to Nothing is left out of the script but
                                ' still appears in the raw list text.
                                If Not myVoucher Is Nothing Then
                                    myVoucherCmd = New SymeTra("EXEC dbo.pfims5150AcMagentoOrderVoucherAddNewUpdateExists @AcMagentoOrderVoucherID#s, " _
                                                              & "@AcMagentoStoreID#s, @AcCompanyID#s, @MG_Order_ID#n, " _
                                                              & "@ItemNo#n, @MG_Voucher_ID#s, @MG_Voucher_Code#s, " _
                                                              & "@MG_Voucher_Amount#n, @MG_Voucher_ApprovalNo#s, @AcStockID#s, @AcStockUOMID#s, @BonusBuyNumber#s, @AcUserID#s")

                                    With myVoucherCmd
                                        ' Each voucher row gets a new GUID; store, company and
                                        ' order ID match the header row.
                                        .SetParameter("AcMagentoOrderVoucherID", System.Guid.NewGuid.ToString, True)
                                        .SetParameter("AcMagentoStoreID", myStore.AcMagentoStoreID, True)
                                        .SetParameter("AcCompanyID", myAcCompanyID, True)
                                        .SetParameter("MG_Order_ID", myMagento_Order.entity_id)
                                        .SetParameter("ItemNo", myVL)
                                        .SetParameter("MG_Voucher_ID", myVoucher.id, True)
                                        .SetParameter("MG_Voucher_Code", myVoucher.code, True)
                                        .SetParameter("MG_Voucher_Amount", myVoucher.amount)
                                        .SetParameter("MG_Voucher_ApprovalNo", myVoucher.approvalNo, True)
                                        .SetParameter("AcStockID", myVoucher.AcStockID, True)
                                        .SetParameter("AcStockUOMID", myVoucher.AcStockUOMID, True)
                                        .SetParameter("BonusBuyNumber", myVoucher.BonusBuyNumber, True)
                                        .SetParameter("AcUserID", "SMART", True)

                                    End With
                                    ' The statement is queued in myVoucherScript and joins the
                                    ' batch only after all detail statements.
                                    myVoucherScript.AppendLine(myVoucherCmd.GenerateScript(False))

                                End If
                            Next

                        End If
                        ' Every raw voucher entry is stored here, including entries that produced
                        ' no voucher row.
                        .SetParameter("MG_Ext_Voucher_List", mySAVo.ToString, True)

                        'crm points
                        Dim myCRMPoint As New SmartMagento_OrderAPI_GetOrders_Order_ExtensionAttributes_CRM
                        ' Without CRM data, a new instance is used, so its default field values
                        ' are what get sent.
                        If Not myExtent.crm_point_json Is Nothing Then
                            myCRMPoint = myExtent.crm_point_json
                        End If
                        .SetParameter("MG_CRM_Incard_User_ID", myCRMPoint.incard_user_id, True)
                        .SetParameter("MG_CRM_Card_Number", myCRMPoint.card_number, True)
                        .SetParameter("MG_CRM_X_Multiplier", myCRMPoint.x_multiplier, True)
                        .SetParameter("MG_CRM_Mobile_Number", myCRMPoint.mobile_number, True)
                        .SetParameter("MG_CRM_Order_Date", myCRMPoint.order_date)
                        .SetParameter("MG_CRM_Invoice_No", myCRMPoint.invoice_no, True)
                        .SetParameter("MG_CRM_Amount", myCRMPoint.amount)
                        .SetParameter("MG_CRM_Ppoints", myCRMPoint.ppoints)
                        Dim mySACras As New System.Text.StringBuilder
                        ' Product entries are joined in the same way as the street lines, with a
                        ' line break after each entry.
                        For Each itemRaw As String In myCRMPoint.product
                            mySACras.AppendLine(itemRaw)
                        Next
                        .SetParameter("MG_CRM_Product", mySACras.ToString, True)


                    End With

                    ' The header statement goes first in the batch, so it runs before the detail
                    ' and voucher statements.
                    myScript.AppendLine(myCommand.GenerateScript(False))

                    '-------------------------------------
                    'AC Magento Order Detail Data
                    '-------------------------------------
                    Dim myItemNo As Integer = 0
                    ' Line items are numbered from 1 in the order the API returns them.
                    For Each myMagento_Order_Detail As SmartMagento_OrderAPI_GetOrders_Order_Items In myMagento_Order.items

                        myItemNo += 1
                        Dim myCommandDetail As New SymeTra("EXEC pfims5150AcMagentoOrderDAddNewUpdateExists " _
                                                              & "@AcMagentoOrderDID#s,@AcMagentoOrderMID#s,@AcMagentoStoreID#s,@AcCompanyID#s,@AcStockID#s,@AcStockUOMID#s," _
                                                              & "@MG_Order_ID#n,@ItemNo#n,@MG_Amount_Refunded#n,@MG_Applied_Rule_IDs#s,@MG_Base_Amount_Refunded#n," _
                                                              & "@MG_Base_Discount_Amount#n,@MG_Base_Discount_Tax_Compensation_Amount#n,@MG_Base_Original_Price#n," _
                                                              & "@MG_Base_Price#n,@MG_Base_Price_Incl_Tax#n, @MG_Base_Row_Invoiced#n,@MG_Base_Row_Total#n, " _
                                                              & "@MG_Base_Row_Total_Incl_Tax#n, @MG_Base_Tax_Amount#n,@MG_Created_At#t,@MG_Discount_Amount#n," _
                                                              & "@MG_Discount_Percent#n,@MG_Free_Shipping#s,@MG_Discount_Tax_Compensation_Amount#n,@MG_Discount_Tax_Compensation_Canceled#s," _
                                                              & "@MG_Is_Qty_Decimal#s,@MG_Is_Virtual#s,@MG_Item_ID#n,@MG_Name#s,@MG_No_Discount#s,@MG_Original_Price#n," _
                                                              & "@MG_Price#n,@MG_Price_Incl_Tax#n,@MG_Product_ID#n,@MG_Product_Type#s,@MG_Qty_Canceled#n," _
                                                              & "@MG_Qty_Invoiced#n,@MG_Qty_Ordered#n,@MG_Qty_Refunded#n,@MG_Qty_Shipped#n,@MG_Quote_Item_ID#n," _
                                                              & "@MG_Row_Invoiced#n,@MG_Row_Total#n,@MG_Row_Total_Incl_Tax#n,@MG_Row_Weight#n,@MG_SKU#s,@MG_Store_ID#n," _
                                                              & "@MG_Tax_Amount#n,@MG_Tax_Canceled#s,@MG_Tax_Percent#n,@MG_Updated_At#t,@MG_Weight#s,@AcUserID#s")
                        With myCommandDetail
                            .SetParameter("AcMagentoOrderDID", System.Guid.NewGuid.ToString, True)
                            ' Links this detail row to the header through the GUID generated for
                            ' this order.
                            .SetParameter("AcMagentoOrderMID", myAcMagentoOrderMID, True)
                            .SetParameter("AcMagentoStoreID", myStore.AcMagentoStoreID, True)
                            .SetParameter("AcCompanyID", myAcCompanyID, True)

                            ' Stock ID and unit are sent as empty text here; detail rows get no
                            ' stock mapping from this method.
                            .SetParameter("AcStockID", String.Empty, True)
                            .SetParameter("AcStockUOMID", String.Empty, True)

                            ' Order ID comes from the item's own order_id, while the header uses
                            ' the order's entity_id.
                            .SetParameter("MG_Order_ID", myMagento_Order_Detail.order_id)
                            .SetParameter("ItemNo", myItemNo)
                            .SetParameter("MG_Amount_Refunded", myMagento_Order_Detail.amount_refunded)
                            .SetParameter("MG_Applied_Rule_IDs", myMagento_Order_Detail.applied_rule_ids, True)
                            .SetParameter("MG_Base_Amount_Refunded", myMagento_Order_Detail.base_amount_refunded)
                            .SetParameter("MG_Base_Discount_Amount", myMagento_Order_Detail.base_discount_amount)
                            .SetParameter("MG_Base_Discount_Tax_Compensation_Amount", myMagento_Order_Detail.base_discount_tax_compensation_amount)
                            .SetParameter("MG_Base_Original_Price", myMagento_Order_Detail.base_original_price)
                            .SetParameter("MG_Base_Price", myMagento_Order_Detail.base_price)
                            .SetParameter("MG_Base_Price_Incl_Tax", myMagento_Order_Detail.base_price_incl_tax)
                            .SetParameter("MG_Base_Row_Invoiced", myMagento_Order_Detail.base_row_invoiced)
                            .SetParameter("MG_Base_Row_Total", myMagento_Order_Detail.base_row_total)
                            .SetParameter("MG_Base_Row_Total_Incl_Tax", myMagento_Order_Detail.base_row_total_incl_tax)
                            .SetParameter("MG_Base_Tax_Amount", myMagento_Order_Detail.base_tax_amount)
                            ' Detail timestamps are taken from the parent order's created_at and
                            ' updated_at, shifted eight hours, not from the item.
                            If IsDate(myMagento_Order.created_at) Then
                                .SetParameter("MG_Created_At", Convert.ToDateTime(myMagento_Order.created_at).AddHours(8))
                            Else
                                .SetParameter("MG_Created_At", "1899-01-01", True)
                            End If

                            .SetParameter("MG_Discount_Amount", myMagento_Order_Detail.discount_amount)
                            .SetParameter("MG_Discount_Percent", myMagento_Order_Detail.discount_percent)
                            ' Same 1-to-"Y" mapping as the header flags; this holds for the
                            ' decimal comparisons below too, where only exactly 1 gives "Y".
                            If myMagento_Order_Detail.free_shipping = 1 Then
                                .SetParameter("MG_Free_Shipping", "Y", True)
                            Else
                                .SetParameter("MG_Free_Shipping", "N", True)
                            End If

                            .SetParameter("MG_Discount_Tax_Compensation_Amount", myMagento_Order_Detail.base_discount_tax_compensation_amount)
                            If myMagento_Order_Detail.discount_tax_compensation_canceled = New Decimal(1) Then
                                .SetParameter("MG_Discount_Tax_Compensation_Canceled", "Y", True)
                            Else
                                .SetParameter("MG_Discount_Tax_Compensation_Canceled", "N", True)
                            End If
                            If myMagento_Order_Detail.is_qty_decimal = 1 Then
                                .SetParameter("MG_Is_Qty_Decimal", "Y", True)
                            Else
                                .SetParameter("MG_Is_Qty_Decimal", "N", True)
                            End If
                            If myMagento_Order_Detail.is_virtual = 1 Then
                                .SetParameter("MG_Is_Virtual", "Y", True)
                            Else
                                .SetParameter("MG_Is_Virtual", "N", True)
                            End If

                            .SetParameter("MG_Item_ID", myMagento_Order_Detail.item_id)
                            .SetParameter("MG_Name", myMagento_Order_Detail.name, True)
                            If myMagento_Order_Detail.no_discount = 1 Then
                                .SetParameter("MG_No_Discount", "Y", True)
                            Else
                                .SetParameter("MG_No_Discount", "N", True)
                            End If
                            .SetParameter("MG_Original_Price", myMagento_Order_Detail.original_price)
                            .SetParameter("MG_Price", myMagento_Order_Detail.price)
                            .SetParameter("MG_Price_Incl_Tax", myMagento_Order_Detail.price_incl_tax)
                            .SetParameter("MG_Product_ID", myMagento_Order_Detail.product_id)
                            .SetParameter("MG_Product_Type", myMagento_Order_Detail.product_type, True)
                            .SetParameter("MG_Qty_Canceled", myMagento_Order_Detail.qty_canceled)
                            .SetParameter("MG_Qty_Invoiced", myMagento_Order_Detail.qty_invoiced)
                            .SetParameter("MG_Qty_Ordered", myMagento_Order_Detail.qty_ordered)
                            .SetParameter("MG_Qty_Refunded", myMagento_Order_Detail.qty_refunded)
                            .SetParameter("MG_Qty_Shipped", myMagento_Order_Detail.qty_shipped)
                            .SetParameter("MG_Quote_Item_ID", myMagento_Order_Detail.quote_item_id)
                            .SetParameter("MG_Row_Invoiced", myMagento_Order_Detail.row_invoiced)
                            .SetParameter("MG_Row_Total", myMagento_Order_Detail.row_total)
                            .SetParameter("MG_Row_Total_Incl_Tax", myMagento_Order_Detail.row_total_incl_tax)
                            .SetParameter("MG_Row_Weight", myMagento_Order_Detail.row_weight)
                            .SetParameter("MG_SKU", myMagento_Order_Detail.sku, True)
                            .SetParameter("MG_Store_ID", myMagento_Order_Detail.store_id)
                            .SetParameter("MG_Tax_Amount", myMagento_Order_Detail.tax_amount)
                            If myMagento_Order_Detail.tax_canceled = New Decimal(1) Then
                                .SetParameter("MG_Tax_Canceled", "Y", True)
                            Else
                                .SetParameter("MG_Tax_Canceled", "N", True)
                            End If

                            .SetParameter("MG_Tax_Percent", myMagento_Order_Detail.tax_percent)
                            If IsDate(myMagento_Order.updated_at) Then
                                .SetParameter("MG_Updated_At", Convert.ToDateTime(myMagento_Order.updated_at).AddHours(8))
                            Else
                                .SetParameter("MG_Updated_At", "1899-01-01", True)
                            End If

                            .SetParameter("MG_Weight", myMagento_Order_Detail.weight)
                            .SetParameter("AcUserID", "SMART", True)
                        End With
                        ' Each detail statement is added after the header and before any voucher
                        ' statement.
                        myScript.AppendLine(myCommandDetail.GenerateScript(False))
                    Next
                    ' Appends all voucher statements at once. With no vouchers this adds only an
                    ' empty line.
                    myScript.AppendLine(myVoucherScript.ToString)


                    '-------------------------------------
                    'run sql command
                    '-------------------------------------
                    Try
                        ' Always true, since the header statement is appended for every order in
                        ' range. An error from the batch sets the result to False, skips posting
                        ' for that order, and the loop carries on.
                        If myScript.Length > 0 Then
                            ' The header, detail and voucher statements run as one command text on
                            ' the caller's connection; no transaction is opened here.
                            Dim mySQLCommand As New SqlClient.SqlCommand(myScript.ToString, mySQLConnection)
                            With mySQLCommand
                                .CommandType = CommandType.Text
                                ' Ten minutes, applied to each batch and to the posting call
                                ' below.
                                .CommandTimeout = 600
                                .ExecuteNonQuery()
                            End With
                        End If
                    Catch ex As Exception
                        result = False
                        Continue For
                    End Try

                    ' Posting runs only when the save batch above succeeded. An error here is not
                    ' caught: it leaves the method and stops the
                    ' remaining orders, while orders handled earlier stay saved and posted.
                    Dim myPostMagentoSalesCommand As New SymeTra("EXEC pfPostCARMagentoSales @MG_Order_ID#n")
                    With myPostMagentoSalesCommand
                        ' Posting is keyed by the order's entity_id, the same value stored as
                        ' MG_Order_ID on the saved rows.
                        .SetParameter("MG_Order_ID", myMagento_Order.entity_id)
                    End With
                    ' Runs on the same connection right after this order's batch, so every order
                    ' is posted before the next one is fetched from the list.
                    Dim mySQLCommand2 As New SqlClient.SqlCommand(myPostMagentoSalesCommand.GenerateScript(False), mySQLConnection)
                    With mySQLCommand2
                        .CommandType = CommandType.Text
                        .CommandTimeout = 600
                        .ExecuteNonQuery()
                    End With
                End If

            Next
        Else
            ' Only a failed GetOrders call reaches here; the progress controls are not touched.
            result = False
        End If

        ' A failed GetOrders call or a failed save batch returns False. Skipped orders still
        ' return True.
        Return result

    End Function


End Class
