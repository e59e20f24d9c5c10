Imports System.Data.SqlClient
Imports System.Globalization
Imports Newtonsoft.Json

''' <summary>
''' Pushes each changed coupon batch from the local voucher plan tables to INCard, then reads the
''' batch back from INCard and stores INCard's copy locally. Each batch runs in its own Try, so a
''' failed batch is logged in SyncErrorLog and the loop moves on to the next.
''' </summary>
Public Class CARSAPTaskRun_Upload_SAP_CHANGED_COUPON_TO_CRM
    Inherits CARSAPTaskBase

    Dim myConnection As New SqlConnection


    ''' <summary>
    ''' Adds nothing to the base run; all task-specific work is in DoSyncData.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Sub New()
        ' Set in the constructor, so the task carries CARING_UPLOAD_CHANGED_COUPON_TO_CRM before
        ' RunProcess or DoSyncData is called.
        AcCARSAPTaskMID = CARSAPTaskEnum.CARING_UPLOAD_CHANGED_COUPON_TO_CRM

    End Sub
    ''' <summary>
    ''' Get Changed Setting from Bonus Point, Promotion and Coupon to sync to INCard Merchant System
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        ' The base work runs before any query here.
        MyBase.DoSyncData()

        ' Now is the local clock and HH is a 24-hour hour, so a time of 3:05:09.042 in the
        ' afternoon appears as 15:05:09.042 after the date part. In a .NET custom format the colon
        ' stands for the current culture's time separator, so a culture with a different separator
        ' changes those two characters.
        Dim SyncDateFr As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        ' Local to this call, so each run counts from zero. It is raised once per header row and
        ' is not lowered when a batch fails afterwards.
        Dim CRMTotalCount As Integer = 0

        ' Declared outside the Try so the outer Catch can still name the batch that was in
        ' progress. After the loop they keep the last batch's values.
        Dim BonusBuyNumber As String = String.Empty
        Dim AcCouponBatchID As String = String.Empty

        ' The Catch at the end of this Try does not rethrow. When the configuration check fails,
        ' or when any step outside the per-batch Try throws, DoSyncData still returns normally,
        ' and the only trace left is the text in SyncErrorLog and the label.
        Try
            ' One manager serves the whole run: the configuration read, header and location
            ' queries, response logs and read-back writes.
            Dim caringSAPManager As New CaringSAPManager(myDBConnection.DBConnectionString)
            ' One error string is shared by every manager call in this method, and each call may
            ' overwrite it. After several calls it holds only the latest message, which is the
            ' text the header-query Else and a failed script run report.
            Dim NewErr As String = String.Empty
            ' Records only whether a usable configuration row was found. It is read once, by the
            ' check that follows the configuration block, and not after that.
            Dim IsSuccess As Boolean = False
            ' Starts as Nothing and is expected to be filled by the configuration call below. Its
            ' row count is read only when that call reports success.
            Dim dtINCardMerchantStore As DataTable = Nothing
            ' The single configuration row kept for the whole run. Every batch builds a new
            ' SmartINCardMerchantStore from this same row, so all batches in one run log in with
            ' the same merchant settings.
            Dim drINCardMerchantStore As DataRow = Nothing

            '1. Get the INCard Merchant Store configuration.
            If caringSAPManager.DoGetAcINCardMerchantStore(dtINCardMerchantStore, NewErr) Then
                ' Only the first configuration row is used. An empty table fails with its own
                ' message, while a failed query keeps whatever NewErr the call returned.
                If dtINCardMerchantStore.Rows.Count = 0 Then
                    ' Set explicitly on this path so the check below sees a failure even though
                    ' the configuration call itself succeeded.
                    IsSuccess = False
                    ' The {0} placeholder appears twice and both take vbCrLf, so the two sentences
                    ' are separated by a blank line: "No integration configuration.", CRLF, CRLF,
                    ' "Please configure INCard Merchant Store and try again."
                    NewErr = String.Format("No integration configuration.{0}{0}Please configure INCard Merchant Store and try again.", vbCrLf)
                Else
                    ' Rows after the first are ignored. With two configuration rows, only the one
                    ' that comes first in the table's order is used for every batch.
                    drINCardMerchantStore = dtINCardMerchantStore.Rows(0)
                    IsSuccess = True
                End If
            Else
                ' NewErr keeps whatever text the configuration call left in it. If that text is
                ' empty, the exception thrown below carries an empty message, and SyncErrorLog
                ' then holds a blank line followed by the empty batch fields.
                IsSuccess = False
            End If

            ' Both failure routes, the failed call and the empty table, meet here, so one Throw
            ' serves them. A successful call with at least one row passes straight on to the
            ' header query.
            If IsSuccess = False Then
                ' Ends the run before any batch is read. The outer Catch logs the message.
                Throw New Exception(NewErr)
            End If

            ' The indexer requires an AcCompanyID column in the configuration table. If that
            ' column is missing, the indexer throws, and the run ends in the outer Catch before
            ' any header row is read.
            Dim AcCompanyID As String = drINCardMerchantStore("AcCompanyID").ToString

            ' Holds the header rows that are ready for upload. Each row stands for one coupon
            ' batch and drives one pass of the loop below.
            Dim dt_AcINCardVoucherPlanM As DataTable = Nothing

            'Query Changes Data
            If caringSAPManager.DoGetINCardVoucherPlanMReadyUploadHeader(dt_AcINCardVoucherPlanM, NewErr) Then
                dt_AcINCardVoucherPlanM.TableName = "AcINCardVoucherPlanM"

                ' Captured once before the loop, so the total shown in the progress label stays
                ' fixed for the whole run.
                Dim rowCount As Integer = dt_AcINCardVoucherPlanM.Rows.Count
                ' A one-based counter for the label. It is raised before the label is built, so
                ' the first batch reads 1 of rowCount and the last reads rowCount of rowCount.
                Dim i As Integer = 0

                ' Scaled to the number of batch header rows.
                pbarMaster.Properties.Maximum = rowCount
                ' Reset at the start of each run, so a second run on the same form starts from an
                ' empty bar rather than from where the last run stopped.
                pbarMaster.Position = 0


                ' Header rows are taken in the order the query returned them. Nothing inside the
                ' loop adds or removes rows in this table, which For Each over a DataRowCollection
                ' requires.
                For Each drINCardVoucherPlan As DataRow In dt_AcINCardVoucherPlanM.Rows
                    ' These reads sit outside the per-batch Try. A failure here goes to the outer
                    ' Catch and stops every remaining batch instead of skipping only this one. One
                    ' example is an AcINCardVoucherBatchID of DBNull, which fails the implicit
                    ' conversion to String.
                    Dim AcINCardVoucherPlanMID As String = drINCardVoucherPlan("AcINCardVoucherPlanMID").ToString
                    ' ToString turns a null column into an empty string. Such a row does not fail
                    ' here; the label, the parameter sent and any error entry simply show an empty
                    ' Bonus Buy Number.
                    BonusBuyNumber = drINCardVoucherPlan("BonusBuyNumber").ToString
                    ' Assigning an Object to a String without a cast compiles only with Option
                    ' Strict Off, so this is a late-bound conversion. A numeric ID such as 250
                    ' becomes the text "250" and is sent and searched as that text.
                    AcCouponBatchID = drINCardVoucherPlan("AcINCardVoucherBatchID")

                    ' Counts batches attempted, including ones that later fail, because it is
                    ' raised before the inner Try.
                    CRMTotalCount += 1
                    i += 1

                    ' Rises by one for every header row, including rows that fail later, so after
                    ' the last row Position equals the Maximum set before the loop.
                    pbarMaster.Position += 1
                    ' "n0" adds the current culture's group separator and no decimals. With i =
                    ' 1234 and rowCount = 2000, an English culture gives "[1,234/2,000 Records]".
                    lblProgress.Text = String.Format("Posting: {0} [Coupun Batch ID: {1}] [{2}/{3} Records]", BonusBuyNumber, AcCouponBatchID, i.ToString("n0"), rowCount.ToString("n0"))
                    ' Each batch is logged once as it starts, before any call to INCard.
                    DoAddLog(lblProgress.Text)
                    ' The loop runs on the calling thread, so pumping pending messages here lets
                    ' the label and bar repaint between batches.
                    Application.DoEvents()

                    ' Compared below only against the literal values "ALL" and "SELECTED". Any
                    ' other text, including the empty string produced by a null column, matches
                    ' none of the four pairs, so no update is sent for this batch.
                    Dim InputAwardOutletMethod As String = drINCardVoucherPlan("InputAwardOutletMethod").ToString
                    ' Paired with the award method above. Each of the four branches in a pool mode
                    ' needs one exact combination of the two values.
                    Dim InputRedeemOutletMethod As String = drINCardVoucherPlan("InputRedeemOutletMethod").ToString
                    ' Picks whether the batch goes to INCard in one call or once per redeem
                    ' outlet.
                    Dim RedeemOutletCouponBatchPool As String = drINCardVoucherPlan("RedeemOutletCouponBatchPool").ToString

                    ' Declared inside the loop, so a location table from the previous batch never
                    ' carries over. If the query below fails, this variable stays Nothing for this
                    ' batch.
                    Dim dt_AcINCardVoucherPlanM_LocationAwardAs As DataTable = Nothing
                    ' The redeem-location table drives the loop count in Standalone mode, so its
                    ' row count decides how many update calls one batch makes in that mode.
                    Dim dt_AcINCardVoucherPlanM_LocationRedeemAs As DataTable = Nothing

                    ' If either location query fails, its table stays Nothing and NewErr is
                    ' overwritten. A branch that later reads that table throws inside the Try
                    ' below, which logs this batch and moves on to the next.
                    If caringSAPManager.DoGetINCardVoucherPlanM_LocationAwardAs(AcINCardVoucherPlanMID, dt_AcINCardVoucherPlanM_LocationAwardAs, NewErr) Then
                        Dim vCountAwardAs As Integer = dt_AcINCardVoucherPlanM_LocationAwardAs.Rows.Count
                    End If

                    If caringSAPManager.DoGetINCardVoucherPlanM_LocationRedeemAs(AcINCardVoucherPlanMID, dt_AcINCardVoucherPlanM_LocationRedeemAs, NewErr) Then
                        Dim vCountRedeemAs As Integer = dt_AcINCardVoucherPlanM_LocationRedeemAs.Rows.Count
                    End If

                    ' The login, the field conversions, the update calls, the search and the local
                    ' script run all sit inside this Try. A failure at any of those steps is
                    ' logged for this batch alone, and the loop goes on to the next header row.
                    Try

                        ' The store and manager are rebuilt and a fresh login is done for every
                        ' batch. Each batch's calls, including the read-back search, share that
                        ' batch's session code.
                        Dim INCardMerchantStore As New SmartINCardMerchantStore(drINCardMerchantStore)
                        ' Takes the store object just built. The WhoAmI and user name sent later
                        ' are read from that same store object, while only the session code is
                        ' read from this manager.
                        Dim INCardMerchantManager As New SmartINCardMerchantManager(INCardMerchantStore)

                        ' Must run before any params object is built, since each one reads
                        ' INCardMerchantManager.INCardSessionCode.
                        INCardMerchantManager.DoLogin_InitSessionCode()

                        ' ToString on a DBNull column gives an empty string, so null text columns
                        ' are sent as "" rather than failing.
                        Dim InputVoucherType As String = drINCardVoucherPlan("InputVoucherType").ToString
                        ' Passed through as the column's text. An empty value is sent as "" and is
                        ' not checked here.
                        Dim InputVType As String = drINCardVoucherPlan("InputVType").ToString
                        Dim InputVoucherCode As String = drINCardVoucherPlan("InputVoucherCode").ToString
                        Dim InputPrefix As String = drINCardVoucherPlan("InputPrefix").ToString

                        ' Convert.ToInt32 and Convert.ToDecimal throw on DBNull, so every numeric
                        ' column read from here on must be non-null. A single null fails the whole
                        ' batch before anything is sent to INCard.
                        Dim InputStatus As Integer = Convert.ToInt32(drINCardVoucherPlan("InputStatus"))
                        ' Sent as plain digits by Integer.ToString, so 500 goes out as "500". A
                        ' numeric value outside the Integer range makes Convert.ToInt32 throw, and
                        ' the batch ends in the Catch.
                        Dim InputCounts As Integer = Convert.ToInt32(drINCardVoucherPlan("InputCounts"))

                        ' Only the date part is sent, because both values are later formatted as
                        ' yyyy-MM-dd. Any time of day stored in these columns is dropped.
                        Dim InputValidDate As Date = Convert.ToDateTime(drINCardVoucherPlan("InputValidDate"))
                        ' On a DateTime column, Convert.ToDateTime returns the value unchanged. On
                        ' a text column, it parses with the current culture, so the same stored
                        ' text can give different dates on machines with different regional
                        ' settings.
                        Dim InputExpiryDate As Date = Convert.ToDateTime(drINCardVoucherPlan("InputExpiryDate"))

                        ' The five redemption limits are each sent as integer text with no
                        ' mapping, so a zero limit is sent as "0". This differs from
                        ' MaxQuantityRedeem, which gets the special mapping for zero.
                        Dim InputBatchRLimit As Integer = Convert.ToInt32(drINCardVoucherPlan("InputBatchRLimit"))
                        Dim InputDayRLimit As Integer = Convert.ToInt32(drINCardVoucherPlan("InputDayRLimit"))
                        Dim InputMonthRLimit As Integer = Convert.ToInt32(drINCardVoucherPlan("InputMonthRLimit"))
                        Dim InputYearRLimit As Integer = Convert.ToInt32(drINCardVoucherPlan("InputYearRLimit"))
                        Dim InputAllTimeRLimit As Integer = Convert.ToInt32(drINCardVoucherPlan("InputAllTimeRLimit"))

                        ' These flags and day counts are converted to Integer and later sent with
                        ' ToString, so a stored 1 goes out as "1". Convert.ToInt32 rounds a
                        ' fractional value to the nearest even integer, so 1.5 becomes 2 and 2.5
                        ' also becomes 2.
                        Dim InputAwardRedeemLock As Integer = Convert.ToInt32(drINCardVoucherPlan("InputAwardRedeemLock"))
                        Dim InputAwardLocking As Integer = Convert.ToInt32(drINCardVoucherPlan("InputAwardLocking"))
                        Dim InputMemberOnly As Integer = Convert.ToInt32(drINCardVoucherPlan("InputMemberOnly"))
                        ' The override switches and their day counts are read separately, and each
                        ' is sent as its own field. Nothing here checks that a day count is set
                        ' when its switch is on.
                        Dim InputOvrdAwdStartEn As Integer = Convert.ToInt32(drINCardVoucherPlan("InputOvrdAwdStartEn"))
                        Dim InputOvrdAwdStartDay As Integer = Convert.ToInt32(drINCardVoucherPlan("InputOvrdAwdStartDay"))
                        Dim InputOvrdAwdExpiryEn As Integer = Convert.ToInt32(drINCardVoucherPlan("InputOvrdAwdExpiryEn"))
                        Dim InputOvrdAwdExpiryDay As Integer = Convert.ToInt32(drINCardVoucherPlan("InputOvrdAwdExpiryDay"))
                        Dim InputAwdInExpiry As Integer = Convert.ToInt32(drINCardVoucherPlan("InputAwdInExpiry"))

                        ' These decimals are later sent with the invariant culture, so 12.5 is
                        ' always sent as "12.5" whatever the current culture's decimal separator.
                        Dim InputVoucherValue As Decimal = Convert.ToDecimal(drINCardVoucherPlan("InputVoucherValue"))
                        ' The unit is sent as text next to the value. The read-back stores
                        ' INCard's unit text, not this one.
                        Dim InputVoucherUnit As String = drINCardVoucherPlan("InputVoucherUnit").ToString
                        ' Decimal.ToString keeps the stored scale, so 50.00 is sent as "50.00" and
                        ' 50 as "50". The read-back parses INCard's text with the same invariant
                        ' culture.
                        Dim InputMinSpendAmount As Decimal = Convert.ToDecimal(drINCardVoucherPlan("InputMinSpendAmount"))
                        Dim InputMaxDisAmount As Decimal = Convert.ToDecimal(drINCardVoucherPlan("InputMaxDisAmount"))

                        ' The title and the three description lines are sent as raw text, with
                        ' null columns becoming "". No length check is made before sending.
                        Dim InputRewardTitle As String = drINCardVoucherPlan("InputRewardTitle").ToString
                        Dim InputRewardDesc1 As String = drINCardVoucherPlan("InputRewardDesc1").ToString
                        Dim InputRewardDesc2 As String = drINCardVoucherPlan("InputRewardDesc2").ToString
                        Dim InputRewardDesc3 As String = drINCardVoucherPlan("InputRewardDesc3").ToString

                        ' A zero here is not sent as zero; see RedeemLimitPerTrx below.
                        Dim MaxQuantityRedeem As Integer = Convert.ToInt32(drINCardVoucherPlan("MaxQuantityRedeem"))

                        ' Converted like the other integer flags. A null column throws here,
                        ' before any branch is chosen.
                        Dim InputRedeemRegOnlyDay As Integer = Convert.ToInt32(drINCardVoucherPlan("InputRedeemRegOnlyDay"))
                        ' Sent as raw text. An empty column sends "" rather than leaving the field
                        ' out.
                        Dim InputLockedTerminal As String = drINCardVoucherPlan("InputLockedTerminal").ToString
                        Dim InputLockToRobotOnly As Integer = Convert.ToInt32(drINCardVoucherPlan("InputLockToRobotOnly"))
                        Dim InputLockDOBMonth As Integer = Convert.ToInt32(drINCardVoucherPlan("InputLockDOBMonth"))
                        Dim InputShowInApp As Integer = Convert.ToInt32(drINCardVoucherPlan("InputShowInApp"))
                        Dim InputAutoAddNextBatch As Integer = Convert.ToInt32(drINCardVoucherPlan("InputAutoAddNextBatch"))
                        Dim InputMAppCampaign As Integer = Convert.ToInt32(drINCardVoucherPlan("InputMAppCampaign"))
                        ' Kept as raw text here and split into items separately inside each
                        ' branch, just before sending.
                        Dim InputMAppCampaignValue As String = drINCardVoucherPlan("InputMAppCampaignValue").ToString
                        ' Sent unchanged as the campaign keyword, next to the split value list.
                        Dim InputMAppCampaignKeyword As String = drINCardVoucherPlan("InputMAppCampaignKeyword").ToString
                        Dim InputMAppSelfRedeem As Integer = Convert.ToInt32(drINCardVoucherPlan("InputMAppSelfRedeem"))

                        Dim InputAllowTransfer As Integer = Convert.ToInt32(drINCardVoucherPlan("InputAllowTransfer"))

                        ' The stock ID and its unit are sent as text, and the read-back stores the
                        ' values INCard returns for them.
                        Dim AcStockID As String = drINCardVoucherPlan("AcStockID").ToString
                        Dim AcStockUOMID As String = drINCardVoucherPlan("AcStockUOMID").ToString
                        Dim InputInternalRemarks As String = drINCardVoucherPlan("InputInternalRemarks").ToString
                        ' Convert.ToInt32 already gives the number. The ToString result is
                        ' converted back to Integer on assignment, so a stored 1 stays 1 here and
                        ' goes out as "1".
                        Dim skipCardPin As Integer = Convert.ToInt32(drINCardVoucherPlan("InputSkipCardPin")).ToString
                        ' Kept as raw text. Each branch turns it into "1" or "0" just before
                        ' sending.
                        Dim isAutoApply As String = drINCardVoucherPlan("IsAutoApply").ToString
                        Dim inputDeepLink As String = drINCardVoucherPlan("InputDeepLink").ToString
                        ' Sent as text with no numeric check. The read-back, however, converts
                        ' INCard's Ranking with Convert.ToInt32, so the value INCard returns has
                        ' to be numeric.
                        Dim inputRanking As String = drINCardVoucherPlan("InputRanking").ToString


                        ' "Share" sends one update for the whole batch, carrying its outlet lists.
                        ' "Standalone" sends one update per redeem-location row, each naming a
                        ' single outlet. Any other pool value, or an outlet method pair not
                        ' matched below, sends nothing, but the read-back after the Sleep still
                        ' runs.
                        If RedeemOutletCouponBatchPool = "Share" Then
                            ' Both award and redeem go to every outlet. Each list holds only the
                            ' marker "ALL OUTLET", and the location tables are not read.
                            If InputAwardOutletMethod = "ALL" And InputRedeemOutletMethod = "ALL" Then

                                ' Filled by the update call below. Status drives the success test
                                ' and becomes the exception message on failure; Info and Status
                                ' are both written to the response log.
                                Dim SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Response As SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Response = Nothing
                                ' Starts as String.Empty. If the update call returns False and
                                ' leaves Status empty, the "nothing changed" test finds no match,
                                ' and the batch fails with an empty message.
                                Dim SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status As String = String.Empty
                                Dim SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Info As String = String.Empty

                                ' Fields shared by every branch. RedeemLimitPerTrx maps a
                                ' MaxQuantityRedeem of 0 to "99999" and passes any other value
                                ' through, so 0 gives "99999" and 3 gives "3".
                                Dim SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param As New SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param With {
                                    .VoucherBatchID = AcCouponBatchID,
                                    .VoucherType = InputVoucherType,
                                    .VType = InputVType,
                                    .VoucherCode = InputVoucherCode,
                                    .Prefix = InputPrefix,
                                    .Status = InputStatus.ToString,
                                    .Counts = InputCounts.ToString,
                                    .ValidDate = InputValidDate.ToString("yyyy-MM-dd"),
                                    .ExpiryDate = InputExpiryDate.ToString("yyyy-MM-dd"),
                                    .BatchRLimit = InputBatchRLimit.ToString,
                                    .DayRLimit = InputDayRLimit.ToString,
                                    .MonthRLimit = InputMonthRLimit.ToString,
                                    .YearRLimit = InputYearRLimit.ToString,
                                    .AllTimeRLimit = InputAllTimeRLimit.ToString,
                                    .AwardRedeemLock = InputAwardRedeemLock.ToString,
                                    .AwardLocking = InputAwardLocking.ToString,
                                    .MemberOnly = InputMemberOnly.ToString,
                                    .OvrdAwdStartEn = InputOvrdAwdStartEn.ToString,
                                    .OvrdAwdStartDay = InputOvrdAwdStartDay.ToString,
                                    .OvrdAwdExpiryEn = InputOvrdAwdExpiryEn.ToString,
                                    .OvrdAwdExpiryDay = InputOvrdAwdExpiryDay.ToString,
                                    .AwdInExpiry = InputAwdInExpiry.ToString,
                                    .VoucherValue = InputVoucherValue.ToString(CultureInfo.InvariantCulture),
                                    .VoucherUnit = InputVoucherUnit,
                                    .MinSpendAmount = InputMinSpendAmount.ToString(CultureInfo.InvariantCulture),
                                    .MaxDisAmount = InputMaxDisAmount.ToString(CultureInfo.InvariantCulture),
                                    .RewardTitle = InputRewardTitle,
                                    .RewardDesc1 = InputRewardDesc1,
                                    .RewardDesc2 = InputRewardDesc2,
                                    .RewardDesc3 = InputRewardDesc3,
                                    .RedeemLimitPerTrx = If(MaxQuantityRedeem = 0, "99999", MaxQuantityRedeem.ToString)
                                }

                                'From Merchant_Outlet_Getway => Merchant Store
                                Dim jsonSerializerSettings As New JsonSerializerSettings With {
                                    .NullValueHandling = NullValueHandling.Ignore,
                                    .MissingMemberHandling = MissingMemberHandling.Ignore
                                }

                                ' The settings above affect only how these lists are written.
                                ' MissingMemberHandling matters only when reading JSON, and
                                ' NullValueHandling applies to object members, not to items of a
                                ' string list.
                                Dim awardOutlet As String = ""
                                Dim list_AwardOutlet As New List(Of String)

                                ' The read-back treats any entry that contains this text as the
                                ' all-outlets case, so the wording has to match exactly between
                                ' what is sent and what is parsed.
                                list_AwardOutlet.Add("ALL OUTLET")
                                ' Serialises to the JSON text ["ALL OUTLET"]. The outlet field is
                                ' given this text as a string, not as a nested list.
                                awardOutlet = JsonConvert.SerializeObject(list_AwardOutlet, jsonSerializerSettings)

                                ' INCard returns the same field as JSON text, and the read-back
                                ' parses that text back into a list of strings.
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.AwardOutletID = awardOutlet

                                'From Merchant_Outlet_Getway => Merchant Store
                                Dim redeemOutlet As String = ""
                                Dim list_RedeemOutlet As New List(Of String)

                                ' The redeem side gets the same marker, so both outlet fields go
                                ' out as ["ALL OUTLET"] in this branch.
                                list_RedeemOutlet.Add("ALL OUTLET")
                                redeemOutlet = JsonConvert.SerializeObject(list_RedeemOutlet, jsonSerializerSettings)

                                ' With both fields set to the marker, neither location table is
                                ' read in this branch, so a failed location query earlier does not
                                ' affect it.
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.RedeemOutletID = redeemOutlet


                                ' Integer.ToString with no format gives plain digits and no group
                                ' separators, so 1200 goes out as "1200", not "1,200".
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.RedeemRegOnlyDay = InputRedeemRegOnlyDay.ToString
                                ' Passed as text. An empty or null column sends "".
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.LockedTerminal = InputLockedTerminal
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.LockToRobotOnly = InputLockToRobotOnly.ToString
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.LockDOBMonth = InputLockDOBMonth.ToString
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.ShowInApp = InputShowInApp.ToString
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.AutoAddNextBatch = InputAutoAddNextBatch.ToString
                                ' The campaign flag goes out as integer text, while the value list
                                ' and keyword follow as separate fields.
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.MAppCampaign = InputMAppCampaign.ToString

                                ' The column holds a bracketed, quoted, comma-separated list.
                                ' Brackets and double quotes are stripped, then the text is split
                                ' on commas, so ["a","b"] becomes "a,b" and then {"a", "b"}. Only
                                ' the first two items are sent. The value must hold at least two
                                ' items: with no comma, index 1 throws, and this batch ends in the
                                ' Catch below before anything is sent. Spaces after commas are
                                ' kept, so ["a", "b"] sends " b" as the second item.
                                Dim AppCampaignValue() As String = InputMAppCampaignValue.ToString.Replace("[", "").Replace("]", "").Replace("""", "").Split(","c)
                                ' The param is new for this batch, so its campaign list ends up
                                ' holding exactly these two entries. A third item in the column,
                                ' as in a,b,c, is dropped.
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.MAppCampaignValue.Add(AppCampaignValue(0))
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.MAppCampaignValue.Add(AppCampaignValue(1))

                                ' Sent as the column's raw text, with no splitting.
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.MAppCampaignKeyword = InputMAppCampaignKeyword
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.MAppSelfRedeem = InputMAppSelfRedeem.ToString
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.AllowTransfer = InputAllowTransfer.ToString
                                ' Comes from the header row read before the Try, so it is the same
                                ' value shown in the progress label and written to the error log.
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.BonusBuyNumber = BonusBuyNumber
                                ' The stock ID and its unit are sent as read from the plan row.
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.AcStockID = AcStockID
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.AcStockUOMID = AcStockUOMID
                                ' Sent unchanged. An empty value goes out as "".
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.InternalRemarks = InputInternalRemarks
                                ' skipCardPin is an Integer, so a stored 0 or 1 goes out as "0" or
                                ' "1".
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.SkipCardPin = skipCardPin.ToString
                                ' String.Equals is an exact, case-sensitive match, so only "Y"
                                ' gives "1". "y", "N", an empty value or a null column all give
                                ' "0".
                                If (isAutoApply.Equals("Y")) Then
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.IsAutoApply = "1"
                                Else
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.IsAutoApply = "0"
                                End If

                                ' Sent as text. INCard's DeepLink from the reply is what gets
                                ' stored locally.
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.DeepLink = inputDeepLink
                                ' Sent as raw text. See the read-back, where INCard's reply value
                                ' must parse as Int32.
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.Ranking = inputRanking

                                ' The credentials come from the merchant store row, and the
                                ' session code comes from the login done for this batch.
                                Dim SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Params As New SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Params With {
                                    .WhoAmI = INCardMerchantStore.INCardMerchantWhoAmI,
                                    .Username = INCardMerchantStore.INCardMerchantUserName,
                                    .SessionCode = INCardMerchantManager.INCardSessionCode,
                                    .Details = SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param
                                }
                                ' Recorded as the user on the response log and on the local batch
                                ' update.
                                Dim AcUserID As String = "PROCESS MANAGER"

                                ' On success, both the response log and the local batch are
                                ' written with the success flag True.
                                If INCardMerchantManager.DoManagingVoucherAPI_VoucherBatchUpdate(SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Params, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Response, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Info) Then
                                    'INSERT: AcCouponVoucherLogs TABLE
                                    caringSAPManager.DoINCardVoucher_UpdateResponse(AcINCardVoucherPlanMID, True, AcUserID, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Info, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status, NewErr)
                                    'UPDATE: AcCouponVoucherMasters & AcCouponVoucherBatches TABLE
                                    caringSAPManager.DoINCardVoucherBatchUpdate(AcINCardVoucherPlanMID, AcCouponBatchID, AcUserID, NewErr)

                                Else
                                    ' INCard reporting that nothing changed counts as success
                                    ' here: the log is written True, the local batch is updated,
                                    ' and no error is raised. This is a substring test on the
                                    ' status text, so it holds only while INCard returns this
                                    ' exact wording.
                                    If SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status.Contains("Voucher Batch Edit Nothing Changes") Then
                                        'INSERT: AcCouponVoucherLogs TABLE
                                        caringSAPManager.DoINCardVoucher_UpdateResponse(AcINCardVoucherPlanMID, True, AcUserID, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Info, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status, NewErr)
                                        'UPDATE: AcCouponVoucherMasters & AcCouponVoucherBatches TABLE
                                        caringSAPManager.DoINCardVoucherBatchUpdate(AcINCardVoucherPlanMID, AcCouponBatchID, AcUserID, NewErr)
                                    Else
                                        'INSERT: AcCouponVoucherLogs TABLE
                                        caringSAPManager.DoINCardVoucher_UpdateResponse(AcINCardVoucherPlanMID, False, AcUserID, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Info, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status, NewErr)
                                        'UPDATE: AcCouponVoucherMasters & AcCouponVoucherBatches TABLE
                                        caringSAPManager.DoINCardVoucherBatchUpdate(AcINCardVoucherPlanMID, AcCouponBatchID, AcUserID, NewErr)
                                        ' The failure is logged with False, and the local batch is
                                        ' still updated before the throw. The throw skips the
                                        ' read-back for this batch and lands in the per-batch
                                        ' Catch, which records the status text in SyncErrorLog.
                                        Throw New Exception(SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status)
                                    End If
                                End If
                            ElseIf InputAwardOutletMethod = "ALL" And InputRedeemOutletMethod = "SELECTED" Then


                                ' Each branch declares its own response, status and info, so no
                                ' value passes from one branch to another.
                                Dim SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Response As SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Response = Nothing
                                Dim SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status As String = String.Empty
                                Dim SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Info As String = String.Empty

                                ' Carries the same shared fields as the ALL/ALL branch, including
                                ' the mapping of 0 to "99999".
                                Dim SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param As New SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param With {
                                    .VoucherBatchID = AcCouponBatchID,
                                    .VoucherType = InputVoucherType,
                                    .VType = InputVType,
                                    .VoucherCode = InputVoucherCode,
                                    .Prefix = InputPrefix,
                                    .Status = InputStatus.ToString,
                                    .Counts = InputCounts.ToString,
                                    .ValidDate = InputValidDate.ToString("yyyy-MM-dd"),
                                    .ExpiryDate = InputExpiryDate.ToString("yyyy-MM-dd"),
                                    .BatchRLimit = InputBatchRLimit.ToString,
                                    .DayRLimit = InputDayRLimit.ToString,
                                    .MonthRLimit = InputMonthRLimit.ToString,
                                    .YearRLimit = InputYearRLimit.ToString,
                                    .AllTimeRLimit = InputAllTimeRLimit.ToString,
                                    .AwardRedeemLock = InputAwardRedeemLock.ToString,
                                    .AwardLocking = InputAwardLocking.ToString,
                                    .MemberOnly = InputMemberOnly.ToString,
                                    .OvrdAwdStartEn = InputOvrdAwdStartEn.ToString,
                                    .OvrdAwdStartDay = InputOvrdAwdStartDay.ToString,
                                    .OvrdAwdExpiryEn = InputOvrdAwdExpiryEn.ToString,
                                    .OvrdAwdExpiryDay = InputOvrdAwdExpiryDay.ToString,
                                    .AwdInExpiry = InputAwdInExpiry.ToString,
                                    .VoucherValue = InputVoucherValue.ToString(CultureInfo.InvariantCulture),
                                    .VoucherUnit = InputVoucherUnit,
                                    .MinSpendAmount = InputMinSpendAmount.ToString(CultureInfo.InvariantCulture),
                                    .MaxDisAmount = InputMaxDisAmount.ToString(CultureInfo.InvariantCulture),
                                    .RewardTitle = InputRewardTitle,
                                    .RewardDesc1 = InputRewardDesc1,
                                    .RewardDesc2 = InputRewardDesc2,
                                    .RewardDesc3 = InputRewardDesc3,
                                    .RedeemLimitPerTrx = If(MaxQuantityRedeem = 0, "99999", MaxQuantityRedeem.ToString)
                                }

                                'From Merchant_Outlet_Getway => Merchant Store
                                Dim jsonSerializerSettings As New JsonSerializerSettings With {
                                    .NullValueHandling = NullValueHandling.Ignore,
                                    .MissingMemberHandling = MissingMemberHandling.Ignore
                                }

                                Dim awardOutlet As String = ""
                                Dim list_AwardOutlet As New List(Of String)

                                ' The award side is the all-outlets marker, while the redeem side
                                ' lists the plan's redeem locations one entry per row.
                                list_AwardOutlet.Add("ALL OUTLET")
                                awardOutlet = JsonConvert.SerializeObject(list_AwardOutlet, jsonSerializerSettings)

                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.AwardOutletID = awardOutlet

                                'From Merchant_Outlet_Getway => Merchant Store
                                Dim redeemOutlet As String = ""
                                ' Filled only from the redeem-location table. If that query
                                ' failed, the table is Nothing and the loop below throws, ending
                                ' this batch in the Catch.
                                Dim list_RedeemOutlet As New List(Of String)

                                ' Each entry joins AcINCardMerchantID and AcINCardMerchantDesc
                                ' with a colon, e.g. "12:North". With no redeem rows the list
                                ' serialises to [] and the call still goes out.
                                For Each row As DataRow In dt_AcINCardVoucherPlanM_LocationRedeemAs.Rows

                                    'pasre AcINCardMerchantID AND AcINCardMerchantDesc
                                    list_RedeemOutlet.Add($"{row("AcINCardMerchantID").ToString}:{row("AcINCardMerchantDesc").ToString}")

                                Next

                                ' For example, {"12:North","15:South"} gives
                                ' ["12:North","15:South"].
                                redeemOutlet = JsonConvert.SerializeObject(list_RedeemOutlet, jsonSerializerSettings)

                                ' The same JSON-in-a-string shape as the award field. INCard's
                                ' copy is parsed again on the way back.
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.RedeemOutletID = redeemOutlet


                                ' These copies match the ALL/ALL branch: integer text for flags
                                ' and raw text for strings.
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.RedeemRegOnlyDay = InputRedeemRegOnlyDay.ToString
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.LockedTerminal = InputLockedTerminal
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.LockToRobotOnly = InputLockToRobotOnly.ToString
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.LockDOBMonth = InputLockDOBMonth.ToString
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.ShowInApp = InputShowInApp.ToString
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.AutoAddNextBatch = InputAutoAddNextBatch.ToString
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.MAppCampaign = InputMAppCampaign.ToString

                                ' Parsed the same way as in the ALL/ALL branch, so a value with a
                                ' single item fails at index 1 and ends this batch before anything
                                ' is sent.
                                Dim AppCampaignValue() As String = InputMAppCampaignValue.Replace("[", "").Replace("]", "").Replace("""", "").Split(","c)
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.MAppCampaignValue.Add(AppCampaignValue(0))
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.MAppCampaignValue.Add(AppCampaignValue(1))

                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.MAppCampaignKeyword = InputMAppCampaignKeyword
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.MAppSelfRedeem = InputMAppSelfRedeem.ToString
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.AllowTransfer = InputAllowTransfer.ToString
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.BonusBuyNumber = BonusBuyNumber
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.AcStockID = AcStockID
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.AcStockUOMID = AcStockUOMID
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.InternalRemarks = InputInternalRemarks
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.SkipCardPin = skipCardPin.ToString
                                If (isAutoApply.Equals("Y")) Then
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.IsAutoApply = "1"
                                Else
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.IsAutoApply = "0"
                                End If

                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.DeepLink = inputDeepLink.ToString
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.Ranking = inputRanking

                                ' Credentials come from this batch's store object, and the session
                                ' code from the login made just before the fields were read.
                                Dim SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Params As New SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Params With {
                                    .WhoAmI = INCardMerchantStore.INCardMerchantWhoAmI,
                                    .Username = INCardMerchantStore.INCardMerchantUserName,
                                    .SessionCode = INCardMerchantManager.INCardSessionCode,
                                    .Details = SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param
                                }
                                Dim AcUserID As String = "PROCESS MANAGER"

                                ' A True result and a "nothing changed" status lead to the same
                                ' two writes. Only a False result with any other status raises.
                                If INCardMerchantManager.DoManagingVoucherAPI_VoucherBatchUpdate(SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Params, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Response, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Info) Then
                                    'INSERT: AcCouponVoucherLogs TABLE
                                    caringSAPManager.DoINCardVoucher_UpdateResponse(AcINCardVoucherPlanMID, True, AcUserID, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Info, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status, NewErr)
                                    'UPDATE: AcCouponVoucherMasters & AcCouponVoucherBatches TABLE
                                    caringSAPManager.DoINCardVoucherBatchUpdate(AcINCardVoucherPlanMID, AcCouponBatchID, AcUserID, NewErr)
                                Else
                                    ' Same handling as the ALL/ALL branch: a "nothing changed"
                                    ' status counts as success.
                                    If SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status.Contains("Voucher Batch Edit Nothing Changes") Then
                                        'INSERT: AcCouponVoucherLogs TABLE
                                        caringSAPManager.DoINCardVoucher_UpdateResponse(AcINCardVoucherPlanMID, True, AcUserID, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Info, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status, NewErr)
                                        'UPDATE: AcCouponVoucherMasters & AcCouponVoucherBatches TABLE
                                        caringSAPManager.DoINCardVoucherBatchUpdate(AcINCardVoucherPlanMID, AcCouponBatchID, AcUserID, NewErr)
                                    Else
                                        'INSERT: AcCouponVoucherLogs TABLE
                                        caringSAPManager.DoINCardVoucher_UpdateResponse(AcINCardVoucherPlanMID, False, AcUserID, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Info, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status, NewErr)
                                        'UPDATE: AcCouponVoucherMasters & AcCouponVoucherBatches TABLE
                                        caringSAPManager.DoINCardVoucherBatchUpdate(AcINCardVoucherPlanMID, AcCouponBatchID, AcUserID, NewErr)
                                        ' The local batch is already updated at this point; the
                                        ' throw skips the read-back and logs this batch.
                                        Throw New Exception(SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status)
                                    End If
                                End If
                            ElseIf InputAwardOutletMethod = "SELECTED" And InputRedeemOutletMethod = "ALL" Then

                                ' The award and redeem roles are reversed compared with the
                                ' previous branch: the award outlets are listed and the redeem
                                ' side is the marker.
                                Dim SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Response As SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Response = Nothing
                                Dim SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status As String = String.Empty
                                Dim SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Info As String = String.Empty

                                ' The shared fields are built exactly as in the other Share
                                ' branches.
                                Dim SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param As New SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param With {
                                    .VoucherBatchID = AcCouponBatchID,
                                    .VoucherType = InputVoucherType,
                                    .VType = InputVType,
                                    .VoucherCode = InputVoucherCode,
                                    .Prefix = InputPrefix,
                                    .Status = InputStatus.ToString,
                                    .Counts = InputCounts.ToString,
                                    .ValidDate = InputValidDate.ToString("yyyy-MM-dd"),
                                    .ExpiryDate = InputExpiryDate.ToString("yyyy-MM-dd"),
                                    .BatchRLimit = InputBatchRLimit.ToString,
                                    .DayRLimit = InputDayRLimit.ToString,
                                    .MonthRLimit = InputMonthRLimit.ToString,
                                    .YearRLimit = InputYearRLimit.ToString,
                                    .AllTimeRLimit = InputAllTimeRLimit.ToString,
                                    .AwardRedeemLock = InputAwardRedeemLock.ToString,
                                    .AwardLocking = InputAwardLocking.ToString,
                                    .MemberOnly = InputMemberOnly.ToString,
                                    .OvrdAwdStartEn = InputOvrdAwdStartEn.ToString,
                                    .OvrdAwdStartDay = InputOvrdAwdStartDay.ToString,
                                    .OvrdAwdExpiryEn = InputOvrdAwdExpiryEn.ToString,
                                    .OvrdAwdExpiryDay = InputOvrdAwdExpiryDay.ToString,
                                    .AwdInExpiry = InputAwdInExpiry.ToString,
                                    .VoucherValue = InputVoucherValue.ToString(CultureInfo.InvariantCulture),
                                    .VoucherUnit = InputVoucherUnit,
                                    .MinSpendAmount = InputMinSpendAmount.ToString(CultureInfo.InvariantCulture),
                                    .MaxDisAmount = InputMaxDisAmount.ToString(CultureInfo.InvariantCulture),
                                    .RewardTitle = InputRewardTitle,
                                    .RewardDesc1 = InputRewardDesc1,
                                    .RewardDesc2 = InputRewardDesc2,
                                    .RewardDesc3 = InputRewardDesc3,
                                    .RedeemLimitPerTrx = If(MaxQuantityRedeem = 0, "99999", MaxQuantityRedeem.ToString)
                                }

                                'From Merchant_Outlet_Getway => Merchant Store
                                Dim jsonSerializerSettings As New JsonSerializerSettings With {
                                    .NullValueHandling = NullValueHandling.Ignore,
                                    .MissingMemberHandling = MissingMemberHandling.Ignore
                                }

                                Dim awardOutlet As String = ""
                                ' Filled from the award-location table. If that query failed, the
                                ' table is Nothing and the loop throws, so this batch is logged
                                ' and skipped.
                                Dim list_AwardOutlet As New List(Of String)

                                ' Award entries use the same "ID:Description" form. An empty award
                                ' table sends [].
                                For Each row As DataRow In dt_AcINCardVoucherPlanM_LocationAwardAs.Rows

                                    'pasre AcINCardMerchantID AND AcINCardMerchantDesc
                                    list_AwardOutlet.Add($"{row("AcINCardMerchantID").ToString}:{row("AcINCardMerchantDesc").ToString}")

                                Next

                                'Award
                                awardOutlet = JsonConvert.SerializeObject(list_AwardOutlet, jsonSerializerSettings)

                                ' With award rows for outlets 12 and 15, this sends
                                ' ["12:North","15:South"] for award and ["ALL OUTLET"] for redeem.
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.AwardOutletID = awardOutlet

                                'From Merchant_Outlet_Getway => Merchant Store
                                Dim redeemOutlet As String = ""
                                Dim list_RedeemOutlet As New List(Of String)

                                'Redeem
                                list_RedeemOutlet.Add("ALL OUTLET")
                                ' Serialises to ["ALL OUTLET"]. The read-back recognises that
                                ' marker and stores the redeem method as ALL.
                                redeemOutlet = JsonConvert.SerializeObject(list_RedeemOutlet, jsonSerializerSettings)

                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.RedeemOutletID = redeemOutlet


                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.RedeemRegOnlyDay = InputRedeemRegOnlyDay.ToString
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.LockedTerminal = InputLockedTerminal
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.LockToRobotOnly = InputLockToRobotOnly.ToString
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.LockDOBMonth = InputLockDOBMonth.ToString
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.ShowInApp = InputShowInApp.ToString
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.AutoAddNextBatch = InputAutoAddNextBatch.ToString
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.MAppCampaign = InputMAppCampaign.ToString

                                ' The same two-item parsing rule applies; a missing comma ends
                                ' this batch in the Catch.
                                Dim AppCampaignValue() As String = InputMAppCampaignValue.Replace("[", "").Replace("]", "").Replace("""", "").Split(","c)
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.MAppCampaignValue.Add(AppCampaignValue(0))
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.MAppCampaignValue.Add(AppCampaignValue(1))

                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.MAppCampaignKeyword = InputMAppCampaignKeyword
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.MAppSelfRedeem = InputMAppSelfRedeem.ToString
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.AllowTransfer = InputAllowTransfer.ToString
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.BonusBuyNumber = BonusBuyNumber
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.AcStockID = AcStockID
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.AcStockUOMID = AcStockUOMID
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.InternalRemarks = InputInternalRemarks
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.SkipCardPin = skipCardPin.ToString
                                If (isAutoApply.Equals("Y")) Then
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.IsAutoApply = "1"
                                Else
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.IsAutoApply = "0"
                                End If

                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.DeepLink = inputDeepLink.ToString
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.Ranking = inputRanking

                                ' Uses the same session code as every other call in this batch.
                                Dim SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Params As New SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Params With {
                                    .WhoAmI = INCardMerchantStore.INCardMerchantWhoAmI,
                                    .Username = INCardMerchantStore.INCardMerchantUserName,
                                    .SessionCode = INCardMerchantManager.INCardSessionCode,
                                    .Details = SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param
                                }
                                Dim AcUserID As String = "PROCESS MANAGER"

                                ' A single call covers the whole batch here, because the outlet
                                ' lists travel inside this one update.
                                If INCardMerchantManager.DoManagingVoucherAPI_VoucherBatchUpdate(SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Params, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Response, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Info) Then
                                    'INSERT: AcCouponVoucherLogs TABLE
                                    caringSAPManager.DoINCardVoucher_UpdateResponse(AcINCardVoucherPlanMID, True, AcUserID, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Info, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status, NewErr)
                                    'UPDATE: AcCouponVoucherMasters & AcCouponVoucherBatches TABLE
                                    caringSAPManager.DoINCardVoucherBatchUpdate(AcINCardVoucherPlanMID, AcCouponBatchID, AcUserID, NewErr)
                                Else
                                    ' A "nothing changed" status counts as success here too.
                                    If SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status.Contains("Voucher Batch Edit Nothing Changes") Then
                                        'INSERT: AcCouponVoucherLogs TABLE
                                        caringSAPManager.DoINCardVoucher_UpdateResponse(AcINCardVoucherPlanMID, True, AcUserID, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Info, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status, NewErr)
                                        'UPDATE: AcCouponVoucherMasters & AcCouponVoucherBatches TABLE
                                        caringSAPManager.DoINCardVoucherBatchUpdate(AcINCardVoucherPlanMID, AcCouponBatchID, AcUserID, NewErr)
                                    Else
                                        'INSERT: AcCouponVoucherLogs TABLE
                                        caringSAPManager.DoINCardVoucher_UpdateResponse(AcINCardVoucherPlanMID, False, AcUserID, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Info, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status, NewErr)
                                        'UPDATE: AcCouponVoucherMasters & AcCouponVoucherBatches TABLE
                                        caringSAPManager.DoINCardVoucherBatchUpdate(AcINCardVoucherPlanMID, AcCouponBatchID, AcUserID, NewErr)
                                        ' As in the other Share branches, the local batch was
                                        ' already updated before this throw, and the read-back for
                                        ' this batch is skipped.
                                        Throw New Exception(SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status)
                                    End If
                                End If
                            ElseIf InputAwardOutletMethod = "SELECTED" And InputRedeemOutletMethod = "SELECTED" Then

                                ' Fresh locals for the branch where both outlet lists come from
                                ' the location tables.
                                Dim SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Response As SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Response = Nothing
                                Dim SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status As String = String.Empty
                                Dim SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Info As String = String.Empty

                                ' The shared fields are built exactly as in the other branches.
                                Dim SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param As New SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param With {
                                    .VoucherBatchID = AcCouponBatchID,
                                    .VoucherType = InputVoucherType,
                                    .VType = InputVType,
                                    .VoucherCode = InputVoucherCode,
                                    .Prefix = InputPrefix,
                                    .Status = InputStatus.ToString,
                                    .Counts = InputCounts.ToString,
                                    .ValidDate = InputValidDate.ToString("yyyy-MM-dd"),
                                    .ExpiryDate = InputExpiryDate.ToString("yyyy-MM-dd"),
                                    .BatchRLimit = InputBatchRLimit.ToString,
                                    .DayRLimit = InputDayRLimit.ToString,
                                    .MonthRLimit = InputMonthRLimit.ToString,
                                    .YearRLimit = InputYearRLimit.ToString,
                                    .AllTimeRLimit = InputAllTimeRLimit.ToString,
                                    .AwardRedeemLock = InputAwardRedeemLock.ToString,
                                    .AwardLocking = InputAwardLocking.ToString,
                                    .MemberOnly = InputMemberOnly.ToString,
                                    .OvrdAwdStartEn = InputOvrdAwdStartEn.ToString,
                                    .OvrdAwdStartDay = InputOvrdAwdStartDay.ToString,
                                    .OvrdAwdExpiryEn = InputOvrdAwdExpiryEn.ToString,
                                    .OvrdAwdExpiryDay = InputOvrdAwdExpiryDay.ToString,
                                    .AwdInExpiry = InputAwdInExpiry.ToString,
                                    .VoucherValue = InputVoucherValue.ToString(CultureInfo.InvariantCulture),
                                    .VoucherUnit = InputVoucherUnit,
                                    .MinSpendAmount = InputMinSpendAmount.ToString(CultureInfo.InvariantCulture),
                                    .MaxDisAmount = InputMaxDisAmount.ToString(CultureInfo.InvariantCulture),
                                    .RewardTitle = InputRewardTitle,
                                    .RewardDesc1 = InputRewardDesc1,
                                    .RewardDesc2 = InputRewardDesc2,
                                    .RewardDesc3 = InputRewardDesc3,
                                    .RedeemLimitPerTrx = If(MaxQuantityRedeem = 0, "99999", MaxQuantityRedeem.ToString)
                                }

                                'From Merchant_Outlet_Getway => Merchant Store
                                Dim jsonSerializerSettings As New JsonSerializerSettings With {
                                    .NullValueHandling = NullValueHandling.Ignore,
                                    .MissingMemberHandling = MissingMemberHandling.Ignore
                                }

                                Dim awardOutlet As String = ""
                                ' The award list is built only from the award-location table; this
                                ' branch does not use the marker.
                                Dim list_AwardOutlet As New List(Of String)

                                ' Every award-location row is sent, so an empty table sends [].
                                For Each row As DataRow In dt_AcINCardVoucherPlanM_LocationAwardAs.Rows

                                    'pasre AcINCardMerchantID AND AcINCardMerchantDesc
                                    list_AwardOutlet.Add($"{row("AcINCardMerchantID").ToString}:{row("AcINCardMerchantDesc").ToString}")

                                Next

                                ' Both lists must be available here. A failure of either location
                                ' query earlier leaves a Nothing table, and the matching loop
                                ' throws.
                                awardOutlet = JsonConvert.SerializeObject(list_AwardOutlet, jsonSerializerSettings)

                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.AwardOutletID = awardOutlet

                                'From Merchant_Outlet_Getway => Merchant Store
                                Dim redeemOutlet As String = ""
                                ' A separate list, so award and redeem entries never mix even when
                                ' both tables name the same outlet.
                                Dim list_RedeemOutlet As List(Of String) = New List(Of String)

                                ' Redeem rows are listed independently of the award rows; the two
                                ' lists may differ.
                                For Each row As DataRow In dt_AcINCardVoucherPlanM_LocationRedeemAs.Rows
                                    'pasre AcINCardMerchantID AND AcINCardMerchantDesc
                                    list_RedeemOutlet.Add($"{row("AcINCardMerchantID").ToString}:{row("AcINCardMerchantDesc").ToString}")
                                Next

                                redeemOutlet = JsonConvert.SerializeObject(list_RedeemOutlet, jsonSerializerSettings)

                                ' For example, award rows 12 and 15 with redeem row 15 send
                                ' ["12:North","15:South"] and ["15:South"].
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.RedeemOutletID = redeemOutlet


                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.RedeemRegOnlyDay = InputRedeemRegOnlyDay.ToString
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.LockedTerminal = InputLockedTerminal
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.LockToRobotOnly = InputLockToRobotOnly.ToString
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.LockDOBMonth = InputLockDOBMonth.ToString
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.ShowInApp = InputShowInApp.ToString
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.AutoAddNextBatch = InputAutoAddNextBatch.ToString
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.MAppCampaign = InputMAppCampaign.ToString

                                ' The same parsing as the other branches; the value must contain
                                ' at least one comma.
                                Dim AppCampaignValue() As String = InputMAppCampaignValue.Replace("[", "").Replace("]", "").Replace("""", "").Split(","c)
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.MAppCampaignValue.Add(AppCampaignValue(0))
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.MAppCampaignValue.Add(AppCampaignValue(1))

                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.MAppCampaignKeyword = InputMAppCampaignKeyword
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.MAppSelfRedeem = InputMAppSelfRedeem.ToString
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.AllowTransfer = InputAllowTransfer.ToString
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.BonusBuyNumber = BonusBuyNumber
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.AcStockID = AcStockID
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.AcStockUOMID = AcStockUOMID
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.InternalRemarks = InputInternalRemarks
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.SkipCardPin = skipCardPin.ToString
                                If (isAutoApply.Equals("Y")) Then
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.IsAutoApply = "1"
                                Else
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.IsAutoApply = "0"
                                End If

                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.DeepLink = inputDeepLink.ToString
                                SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.Ranking = inputRanking

                                Dim SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Params As New SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Params With {
                                    .WhoAmI = INCardMerchantStore.INCardMerchantWhoAmI,
                                    .Username = INCardMerchantStore.INCardMerchantUserName,
                                    .SessionCode = INCardMerchantManager.INCardSessionCode,
                                    .Details = SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param
                                }
                                Dim AcUserID As String = "PROCESS MANAGER"

                                ' One call carries both full lists for this batch.
                                If INCardMerchantManager.DoManagingVoucherAPI_VoucherBatchUpdate(SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Params, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Response, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Info) Then
                                    'INSERT: AcCouponVoucherLogs TABLE
                                    caringSAPManager.DoINCardVoucher_UpdateResponse(AcINCardVoucherPlanMID, True, AcUserID, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Info, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status, NewErr)
                                    'UPDATE: AcCouponVoucherMasters & AcCouponVoucherBatches TABLE
                                    caringSAPManager.DoINCardVoucherBatchUpdate(AcINCardVoucherPlanMID, AcCouponBatchID, AcUserID, NewErr)
                                Else
                                    ' Same success rule for a "nothing changed" status.
                                    If SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status.Contains("Voucher Batch Edit Nothing Changes") Then
                                        'INSERT: AcCouponVoucherLogs TABLE
                                        caringSAPManager.DoINCardVoucher_UpdateResponse(AcINCardVoucherPlanMID, True, AcUserID, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Info, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status, NewErr)
                                        'UPDATE: AcCouponVoucherMasters & AcCouponVoucherBatches TABLE
                                        caringSAPManager.DoINCardVoucherBatchUpdate(AcINCardVoucherPlanMID, AcCouponBatchID, AcUserID, NewErr)
                                    Else
                                        'INSERT: AcCouponVoucherLogs TABLE
                                        caringSAPManager.DoINCardVoucher_UpdateResponse(AcINCardVoucherPlanMID, False, AcUserID, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Info, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status, NewErr)
                                        'UPDATE: AcCouponVoucherMasters & AcCouponVoucherBatches TABLE
                                        caringSAPManager.DoINCardVoucherBatchUpdate(AcINCardVoucherPlanMID, AcCouponBatchID, AcUserID, NewErr)
                                        ' Ends this batch before the read-back.
                                        Throw New Exception(SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status)
                                    End If
                                End If
                            End If
                        ElseIf RedeemOutletCouponBatchPool = "Standalone" Then

                            ' Even with ALL/ALL, Standalone mode loops over the redeem-location
                            ' rows. If the table has no rows, no update is sent for this batch,
                            ' but the read-back below still runs.
                            If InputAwardOutletMethod = "ALL" And InputRedeemOutletMethod = "ALL" Then

                                For Each drAcINCardVoucherPlanM_LocationRedeemAs As DataRow In dt_AcINCardVoucherPlanM_LocationRedeemAs.Rows

                                    ' Each outlet pass declares a fresh response, status and info,
                                    ' so one outlet's status never decides the next outlet's
                                    ' outcome.
                                    Dim SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Response As SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Response = Nothing
                                    Dim SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status As String = String.Empty
                                    Dim SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Info As String = String.Empty

                                    ' A new param object is built on every outlet pass, so the
                                    ' campaign list below starts empty each time rather than
                                    ' growing across outlets.
                                    Dim SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param As New SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param With {
                                        .VoucherBatchID = AcCouponBatchID,
                                        .VoucherType = InputVoucherType,
                                        .VType = InputVType,
                                        .VoucherCode = InputVoucherCode,
                                        .Prefix = InputPrefix,
                                        .Status = InputStatus.ToString,
                                        .Counts = InputCounts.ToString,
                                        .ValidDate = InputValidDate.ToString("yyyy-MM-dd"),
                                        .ExpiryDate = InputExpiryDate.ToString("yyyy-MM-dd"),
                                        .BatchRLimit = InputBatchRLimit.ToString,
                                        .DayRLimit = InputDayRLimit.ToString,
                                        .MonthRLimit = InputMonthRLimit.ToString,
                                        .YearRLimit = InputYearRLimit.ToString,
                                        .AllTimeRLimit = InputAllTimeRLimit.ToString,
                                        .AwardRedeemLock = InputAwardRedeemLock.ToString,
                                        .AwardLocking = InputAwardLocking.ToString,
                                        .MemberOnly = InputMemberOnly.ToString,
                                        .OvrdAwdStartEn = InputOvrdAwdStartEn.ToString,
                                        .OvrdAwdStartDay = InputOvrdAwdStartDay.ToString,
                                        .OvrdAwdExpiryEn = InputOvrdAwdExpiryEn.ToString,
                                        .OvrdAwdExpiryDay = InputOvrdAwdExpiryDay.ToString,
                                        .AwdInExpiry = InputAwdInExpiry.ToString,
                                        .VoucherValue = InputVoucherValue.ToString(CultureInfo.InvariantCulture),
                                        .VoucherUnit = InputVoucherUnit,
                                        .MinSpendAmount = InputMinSpendAmount.ToString(CultureInfo.InvariantCulture),
                                        .MaxDisAmount = InputMaxDisAmount.ToString(CultureInfo.InvariantCulture),
                                        .RewardTitle = InputRewardTitle,
                                        .RewardDesc1 = InputRewardDesc1,
                                        .RewardDesc2 = InputRewardDesc2,
                                        .RewardDesc3 = InputRewardDesc3,
                                        .RedeemLimitPerTrx = If(MaxQuantityRedeem = 0, "99999", MaxQuantityRedeem.ToString)
                                    }

                                    'From Merchant_Outlet_Getway => Merchant Store
                                    Dim jsonSerializerSettings As New JsonSerializerSettings With {
                                        .NullValueHandling = NullValueHandling.Ignore,
                                        .MissingMemberHandling = MissingMemberHandling.Ignore
                                    }

                                    Dim awardOutlet As String = ""
                                    Dim list_AwardOutlet As New List(Of String)

                                    ' The award side is the marker on every outlet call, so each
                                    ' call repeats ["ALL OUTLET"] for award.
                                    list_AwardOutlet.Add("ALL OUTLET")
                                    awardOutlet = JsonConvert.SerializeObject(list_AwardOutlet, jsonSerializerSettings)

                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.AwardOutletID = awardOutlet

                                    'From Merchant_Outlet_Getway => Merchant Store
                                    Dim redeemOutlet As String = ""
                                    ' A new list on each pass holds only the current outlet, so
                                    ' each call sends a single redeem outlet.
                                    Dim list_RedeemOutlet As New List(Of String)

                                    ' Standalone sends the bare AcINCardMerchantID, e.g. ["12"],
                                    ' not "ID:Description". The read-back splits on ":" and keeps
                                    ' the first part, so both forms store the same ID.
                                    list_RedeemOutlet.Add(drAcINCardVoucherPlanM_LocationRedeemAs("AcINCardMerchantID").ToString)
                                    ' For a redeem row with AcINCardMerchantID 12, this gives
                                    ' ["12"].
                                    redeemOutlet = JsonConvert.SerializeObject(list_RedeemOutlet, jsonSerializerSettings)

                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.RedeemOutletID = redeemOutlet


                                    ' The flag copies are repeated for each outlet call, with the
                                    ' same values on every pass.
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.RedeemRegOnlyDay = InputRedeemRegOnlyDay.ToString
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.LockedTerminal = InputLockedTerminal
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.LockToRobotOnly = InputLockToRobotOnly.ToString
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.LockDOBMonth = InputLockDOBMonth.ToString
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.ShowInApp = InputShowInApp.ToString
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.AutoAddNextBatch = InputAutoAddNextBatch.ToString
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.MAppCampaign = InputMAppCampaign.ToString

                                    ' Parsed again on every outlet pass, so the same two items go
                                    ' out with each call.
                                    Dim AppCampaignValue() As String = InputMAppCampaignValue.Replace("[", "").Replace("]", "").Replace("""", "").Split(","c)
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.MAppCampaignValue.Add(AppCampaignValue(0))
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.MAppCampaignValue.Add(AppCampaignValue(1))

                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.MAppCampaignKeyword = InputMAppCampaignKeyword
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.MAppSelfRedeem = InputMAppSelfRedeem.ToString
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.AllowTransfer = InputAllowTransfer.ToString
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.BonusBuyNumber = BonusBuyNumber
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.AcStockID = AcStockID
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.AcStockUOMID = AcStockUOMID
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.InternalRemarks = InputInternalRemarks
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.SkipCardPin = skipCardPin.ToString
                                    If (isAutoApply.Equals("Y")) Then
                                        SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.IsAutoApply = "1"
                                    Else
                                        SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.IsAutoApply = "0"
                                    End If

                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.DeepLink = inputDeepLink.ToString
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.Ranking = inputRanking

                                    ' Every outlet call reuses the single login session made for
                                    ' this batch.
                                    Dim SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Params As New SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Params With {
                                        .WhoAmI = INCardMerchantStore.INCardMerchantWhoAmI,
                                        .Username = INCardMerchantStore.INCardMerchantUserName,
                                        .SessionCode = INCardMerchantManager.INCardSessionCode,
                                        .Details = SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param
                                    }
                                    Dim AcUserID As String = "PROCESS MANAGER"

                                    ' A batch with three redeem rows makes three update calls
                                    ' here, one after another, with only the redeem outlet
                                    ' changing between them.
                                    If INCardMerchantManager.DoManagingVoucherAPI_VoucherBatchUpdate(SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Params, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Response, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Info) Then
                                        'INSERT: AcCouponVoucherLogs TABLE
                                        caringSAPManager.DoINCardVoucher_UpdateResponse(AcINCardVoucherPlanMID, True, AcUserID, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Info, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status, NewErr)
                                        'UPDATE: AcCouponVoucherMasters & AcCouponVoucherBatches TABLE
                                        caringSAPManager.DoINCardVoucherBatchUpdate(AcINCardVoucherPlanMID, AcCouponBatchID, AcUserID, NewErr)

                                    Else
                                        ' Runs once per outlet row. A batch with three redeem
                                        ' outlets writes the response log and updates the local
                                        ' batch three times.
                                        If SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status.Contains("Voucher Batch Edit Nothing Changes") Then
                                            'INSERT: AcCouponVoucherLogs TABLE
                                            caringSAPManager.DoINCardVoucher_UpdateResponse(AcINCardVoucherPlanMID, True, AcUserID, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Info, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status, NewErr)
                                            'UPDATE: AcCouponVoucherMasters & AcCouponVoucherBatches TABLE
                                            caringSAPManager.DoINCardVoucherBatchUpdate(AcINCardVoucherPlanMID, AcCouponBatchID, AcUserID, NewErr)
                                        Else
                                            'INSERT: AcCouponVoucherLogs TABLE
                                            caringSAPManager.DoINCardVoucher_UpdateResponse(AcINCardVoucherPlanMID, False, AcUserID, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Info, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status, NewErr)
                                            'UPDATE: AcCouponVoucherMasters & AcCouponVoucherBatches TABLE
                                            caringSAPManager.DoINCardVoucherBatchUpdate(AcINCardVoucherPlanMID, AcCouponBatchID, AcUserID, NewErr)
                                            ' Throwing leaves the For Each. Outlets already sent
                                            ' for this batch stay updated on INCard and in the
                                            ' log, and the remaining outlets are not sent.
                                            Throw New Exception(SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status)
                                        End If
                                    End If
                                Next

                            ElseIf InputAwardOutletMethod = "ALL" And InputRedeemOutletMethod = "SELECTED" Then

                                ' An empty redeem-location table sends nothing for this batch.
                                For Each drAcINCardVoucherPlanM_LocationRedeemAs As DataRow In dt_AcINCardVoucherPlanM_LocationRedeemAs.Rows

                                    ' Per-outlet locals, as in the Standalone ALL/ALL branch.
                                    Dim SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Response As SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Response = Nothing
                                    Dim SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status As String = String.Empty
                                    Dim SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Info As String = String.Empty

                                    ' The same shared fields are rebuilt for each outlet call.
                                    Dim SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param As New SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param With {
                                        .VoucherBatchID = AcCouponBatchID,
                                        .VoucherType = InputVoucherType,
                                        .VType = InputVType,
                                        .VoucherCode = InputVoucherCode,
                                        .Prefix = InputPrefix,
                                        .Status = InputStatus.ToString,
                                        .Counts = InputCounts.ToString,
                                        .ValidDate = InputValidDate.ToString("yyyy-MM-dd"),
                                        .ExpiryDate = InputExpiryDate.ToString("yyyy-MM-dd"),
                                        .BatchRLimit = InputBatchRLimit.ToString,
                                        .DayRLimit = InputDayRLimit.ToString,
                                        .MonthRLimit = InputMonthRLimit.ToString,
                                        .YearRLimit = InputYearRLimit.ToString,
                                        .AllTimeRLimit = InputAllTimeRLimit.ToString,
                                        .AwardRedeemLock = InputAwardRedeemLock.ToString,
                                        .AwardLocking = InputAwardLocking.ToString,
                                        .MemberOnly = InputMemberOnly.ToString,
                                        .OvrdAwdStartEn = InputOvrdAwdStartEn.ToString,
                                        .OvrdAwdStartDay = InputOvrdAwdStartDay.ToString,
                                        .OvrdAwdExpiryEn = InputOvrdAwdExpiryEn.ToString,
                                        .OvrdAwdExpiryDay = InputOvrdAwdExpiryDay.ToString,
                                        .AwdInExpiry = InputAwdInExpiry.ToString,
                                        .VoucherValue = InputVoucherValue.ToString(CultureInfo.InvariantCulture),
                                        .VoucherUnit = InputVoucherUnit,
                                        .MinSpendAmount = InputMinSpendAmount.ToString(CultureInfo.InvariantCulture),
                                        .MaxDisAmount = InputMaxDisAmount.ToString(CultureInfo.InvariantCulture),
                                        .RewardTitle = InputRewardTitle,
                                        .RewardDesc1 = InputRewardDesc1,
                                        .RewardDesc2 = InputRewardDesc2,
                                        .RewardDesc3 = InputRewardDesc3,
                                        .RedeemLimitPerTrx = If(MaxQuantityRedeem = 0, "99999", MaxQuantityRedeem.ToString)
                                    }

                                    'From Merchant_Outlet_Getway => Merchant Store
                                    Dim jsonSerializerSettings As New JsonSerializerSettings With {
                                        .NullValueHandling = NullValueHandling.Ignore,
                                        .MissingMemberHandling = MissingMemberHandling.Ignore
                                    }

                                    Dim awardOutlet As String = ""
                                    ' The award marker is repeated on each outlet call in this
                                    ' branch.
                                    Dim list_AwardOutlet As New List(Of String)

                                    'Award
                                    list_AwardOutlet.Add("ALL OUTLET")
                                    ' Serialises to ["ALL OUTLET"] for every pass.
                                    awardOutlet = JsonConvert.SerializeObject(list_AwardOutlet, jsonSerializerSettings)

                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.AwardOutletID = awardOutlet

                                    'From Merchant_Outlet_Getway => Merchant Store
                                    Dim redeemOutlet As String = ""
                                    ' Holds one outlet ID per call, taken from the current redeem
                                    ' row.
                                    Dim list_RedeemOutlet As List(Of String) = New List(Of String)

                                    'Redeem
                                    list_RedeemOutlet.Add(drAcINCardVoucherPlanM_LocationRedeemAs("AcINCardMerchantID").ToString)
                                    ' For a redeem row with AcINCardMerchantID 15, this gives
                                    ' ["15"].
                                    redeemOutlet = JsonConvert.SerializeObject(list_RedeemOutlet, jsonSerializerSettings)

                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.RedeemOutletID = redeemOutlet


                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.RedeemRegOnlyDay = InputRedeemRegOnlyDay.ToString
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.LockedTerminal = InputLockedTerminal
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.LockToRobotOnly = InputLockToRobotOnly.ToString
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.LockDOBMonth = InputLockDOBMonth.ToString
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.ShowInApp = InputShowInApp.ToString
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.AutoAddNextBatch = InputAutoAddNextBatch.ToString
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.MAppCampaign = InputMAppCampaign.ToString

                                    ' The same two-item rule applies; a single-item value ends the
                                    ' batch before the first outlet is sent.
                                    Dim AppCampaignValue() As String = InputMAppCampaignValue.Replace("[", "").Replace("]", "").Replace("""", "").Split(","c)
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.MAppCampaignValue.Add(AppCampaignValue(0))
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.MAppCampaignValue.Add(AppCampaignValue(1))

                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.MAppCampaignKeyword = InputMAppCampaignKeyword
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.MAppSelfRedeem = InputMAppSelfRedeem.ToString
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.AllowTransfer = InputAllowTransfer.ToString
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.BonusBuyNumber = BonusBuyNumber
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.AcStockID = AcStockID
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.AcStockUOMID = AcStockUOMID
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.InternalRemarks = InputInternalRemarks
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.SkipCardPin = skipCardPin.ToString
                                    If (isAutoApply.Equals("Y")) Then
                                        SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.IsAutoApply = "1"
                                    Else
                                        SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.IsAutoApply = "0"
                                    End If

                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.DeepLink = inputDeepLink.ToString
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.Ranking = inputRanking

                                    ' Credentials and session are the same for every outlet in
                                    ' this batch.
                                    Dim SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Params As New SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Params With {
                                        .WhoAmI = INCardMerchantStore.INCardMerchantWhoAmI,
                                        .Username = INCardMerchantStore.INCardMerchantUserName,
                                        .SessionCode = INCardMerchantManager.INCardSessionCode,
                                        .Details = SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param
                                    }
                                    Dim AcUserID As String = "PROCESS MANAGER"

                                    ' Each redeem row gets its own update and its own log entry.
                                    If INCardMerchantManager.DoManagingVoucherAPI_VoucherBatchUpdate(SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Params, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Response, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Info) Then
                                        'INSERT: AcCouponVoucherLogs TABLE
                                        caringSAPManager.DoINCardVoucher_UpdateResponse(AcINCardVoucherPlanMID, True, AcUserID, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Info, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status, NewErr)
                                        'UPDATE: AcCouponVoucherMasters & AcCouponVoucherBatches TABLE
                                        caringSAPManager.DoINCardVoucherBatchUpdate(AcINCardVoucherPlanMID, AcCouponBatchID, AcUserID, NewErr)

                                    Else
                                        ' A "nothing changed" status counts as success for this
                                        ' outlet, and the loop continues to the next one.
                                        If SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status.Contains("Voucher Batch Edit Nothing Changes") Then
                                            'INSERT: AcCouponVoucherLogs TABLE
                                            caringSAPManager.DoINCardVoucher_UpdateResponse(AcINCardVoucherPlanMID, True, AcUserID, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Info, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status, NewErr)
                                            'UPDATE: AcCouponVoucherMasters & AcCouponVoucherBatches TABLE
                                            caringSAPManager.DoINCardVoucherBatchUpdate(AcINCardVoucherPlanMID, AcCouponBatchID, AcUserID, NewErr)
                                        Else
                                            'INSERT: AcCouponVoucherLogs TABLE
                                            caringSAPManager.DoINCardVoucher_UpdateResponse(AcINCardVoucherPlanMID, False, AcUserID, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Info, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status, NewErr)
                                            'UPDATE: AcCouponVoucherMasters & AcCouponVoucherBatches TABLE
                                            caringSAPManager.DoINCardVoucherBatchUpdate(AcINCardVoucherPlanMID, AcCouponBatchID, AcUserID, NewErr)
                                            ' A failing outlet stops the loop here. Outlets
                                            ' handled earlier in this batch stay sent, and the
                                            ' read-back does not run.
                                            Throw New Exception(SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status)
                                        End If
                                    End If
                                Next

                            ElseIf InputAwardOutletMethod = "SELECTED" And InputRedeemOutletMethod = "ALL" Then

                                ' The redeem method here is ALL, yet the loop still walks the
                                ' redeem-location rows and sends each row's ID as the redeem
                                ' outlet. With no redeem rows, no call is made.
                                For Each drAcINCardVoucherPlanM_LocationRedeemAs As DataRow In dt_AcINCardVoucherPlanM_LocationRedeemAs.Rows
                                    ' Fresh locals on each outlet pass.
                                    Dim SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Response As SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Response = Nothing
                                    Dim SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status As String = String.Empty
                                    Dim SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Info As String = String.Empty

                                    ' The shared fields are rebuilt for each outlet call.
                                    Dim SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param As New SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param With {
                                        .VoucherBatchID = AcCouponBatchID,
                                        .VoucherType = InputVoucherType,
                                        .VType = InputVType,
                                        .VoucherCode = InputVoucherCode,
                                        .Prefix = InputPrefix,
                                        .Status = InputStatus.ToString,
                                        .Counts = InputCounts.ToString,
                                        .ValidDate = InputValidDate.ToString("yyyy-MM-dd"),
                                        .ExpiryDate = InputExpiryDate.ToString("yyyy-MM-dd"),
                                        .BatchRLimit = InputBatchRLimit.ToString,
                                        .DayRLimit = InputDayRLimit.ToString,
                                        .MonthRLimit = InputMonthRLimit.ToString,
                                        .YearRLimit = InputYearRLimit.ToString,
                                        .AllTimeRLimit = InputAllTimeRLimit.ToString,
                                        .AwardRedeemLock = InputAwardRedeemLock.ToString,
                                        .AwardLocking = InputAwardLocking.ToString,
                                        .MemberOnly = InputMemberOnly.ToString,
                                        .OvrdAwdStartEn = InputOvrdAwdStartEn.ToString,
                                        .OvrdAwdStartDay = InputOvrdAwdStartDay.ToString,
                                        .OvrdAwdExpiryEn = InputOvrdAwdExpiryEn.ToString,
                                        .OvrdAwdExpiryDay = InputOvrdAwdExpiryDay.ToString,
                                        .AwdInExpiry = InputAwdInExpiry.ToString,
                                        .VoucherValue = InputVoucherValue.ToString(CultureInfo.InvariantCulture),
                                        .VoucherUnit = InputVoucherUnit,
                                        .MinSpendAmount = InputMinSpendAmount.ToString(CultureInfo.InvariantCulture),
                                        .MaxDisAmount = InputMaxDisAmount.ToString(CultureInfo.InvariantCulture),
                                        .RewardTitle = InputRewardTitle,
                                        .RewardDesc1 = InputRewardDesc1,
                                        .RewardDesc2 = InputRewardDesc2,
                                        .RewardDesc3 = InputRewardDesc3,
                                        .RedeemLimitPerTrx = If(MaxQuantityRedeem = 0, "99999", MaxQuantityRedeem.ToString)
                                    }

                                    'From Merchant_Outlet_Getway => Merchant Store
                                    Dim jsonSerializerSettings As New JsonSerializerSettings With {
                                        .NullValueHandling = NullValueHandling.Ignore,
                                        .MissingMemberHandling = MissingMemberHandling.Ignore
                                    }

                                    Dim awardOutlet As String = ""
                                    ' Declared inside the outer loop, so the award list starts
                                    ' empty on every pass and does not double up.
                                    Dim list_AwardOutlet As New List(Of String)

                                    ' Rebuilt on every pass of the outer loop, so each call
                                    ' carries the same award list.
                                    For Each row As DataRow In dt_AcINCardVoucherPlanM_LocationAwardAs.Rows
                                        'pasre AcINCardMerchantID AND AcINCardMerchantDesc
                                        list_AwardOutlet.Add($"{row("AcINCardMerchantID").ToString}:{row("AcINCardMerchantDesc").ToString}")
                                    Next

                                    'Award
                                    awardOutlet = JsonConvert.SerializeObject(list_AwardOutlet, jsonSerializerSettings)

                                    ' With award rows 12 and 15, every outlet call in this batch
                                    ' sends ["12:North","15:South"] for award.
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.AwardOutletID = awardOutlet

                                    'From Merchant_Outlet_Getway => Merchant Store
                                    Dim redeemOutlet As String = ""
                                    ' Holds only the current redeem row's ID for this call.
                                    Dim list_RedeemOutlet As List(Of String) = New List(Of String)

                                    'Redeem
                                    list_RedeemOutlet.Add(drAcINCardVoucherPlanM_LocationRedeemAs("AcINCardMerchantID").ToString)
                                    ' Serialises to a one-item array such as ["15"].
                                    redeemOutlet = JsonConvert.SerializeObject(list_RedeemOutlet, jsonSerializerSettings)

                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.RedeemOutletID = redeemOutlet


                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.RedeemRegOnlyDay = InputRedeemRegOnlyDay.ToString
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.LockedTerminal = InputLockedTerminal
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.LockToRobotOnly = InputLockToRobotOnly.ToString
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.LockDOBMonth = InputLockDOBMonth.ToString
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.ShowInApp = InputShowInApp.ToString
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.AutoAddNextBatch = InputAutoAddNextBatch.ToString
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.MAppCampaign = InputMAppCampaign.ToString

                                    ' The same two-item parsing rule applies as in the other
                                    ' branches.
                                    Dim AppCampaignValue() As String = InputMAppCampaignValue.Replace("[", "").Replace("]", "").Replace("""", "").Split(","c)
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.MAppCampaignValue.Add(AppCampaignValue(0))
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.MAppCampaignValue.Add(AppCampaignValue(1))

                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.MAppCampaignKeyword = InputMAppCampaignKeyword
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.MAppSelfRedeem = InputMAppSelfRedeem.ToString
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.AllowTransfer = InputAllowTransfer.ToString
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.BonusBuyNumber = BonusBuyNumber
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.AcStockID = AcStockID
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.AcStockUOMID = AcStockUOMID
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.InternalRemarks = InputInternalRemarks
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.SkipCardPin = skipCardPin.ToString
                                    If (isAutoApply.Equals("Y")) Then
                                        SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.IsAutoApply = "1"
                                    Else
                                        SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.IsAutoApply = "0"
                                    End If

                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.DeepLink = inputDeepLink.ToString
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.Ranking = inputRanking

                                    ' The same session code is used for all outlet calls in this
                                    ' batch.
                                    Dim SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Params As New SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Params With {
                                        .WhoAmI = INCardMerchantStore.INCardMerchantWhoAmI,
                                        .Username = INCardMerchantStore.INCardMerchantUserName,
                                        .SessionCode = INCardMerchantManager.INCardSessionCode,
                                        .Details = SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param
                                    }
                                    Dim AcUserID As String = "PROCESS MANAGER"

                                    ' One update per redeem row, each carrying the full award
                                    ' list.
                                    If INCardMerchantManager.DoManagingVoucherAPI_VoucherBatchUpdate(SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Params, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Response, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Info) Then
                                        'INSERT: AcCouponVoucherLogs TABLE
                                        caringSAPManager.DoINCardVoucher_UpdateResponse(AcINCardVoucherPlanMID, True, AcUserID, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Info, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status, NewErr)
                                        'UPDATE: AcCouponVoucherMasters & AcCouponVoucherBatches TABLE
                                        caringSAPManager.DoINCardVoucherBatchUpdate(AcINCardVoucherPlanMID, AcCouponBatchID, AcUserID, NewErr)
                                    Else
                                        ' A "nothing changed" status counts as success for this
                                        ' outlet.
                                        If SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status.Contains("Voucher Batch Edit Nothing Changes") Then
                                            'INSERT: AcCouponVoucherLogs TABLE
                                            caringSAPManager.DoINCardVoucher_UpdateResponse(AcINCardVoucherPlanMID, True, AcUserID, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Info, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status, NewErr)
                                            'UPDATE: AcCouponVoucherMasters & AcCouponVoucherBatches TABLE
                                            caringSAPManager.DoINCardVoucherBatchUpdate(AcINCardVoucherPlanMID, AcCouponBatchID, AcUserID, NewErr)
                                        Else
                                            'INSERT: AcCouponVoucherLogs TABLE
                                            caringSAPManager.DoINCardVoucher_UpdateResponse(AcINCardVoucherPlanMID, False, AcUserID, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Info, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status, NewErr)
                                            'UPDATE: AcCouponVoucherMasters & AcCouponVoucherBatches TABLE
                                            caringSAPManager.DoINCardVoucherBatchUpdate(AcINCardVoucherPlanMID, AcCouponBatchID, AcUserID, NewErr)
                                            ' Stops the remaining outlets for this batch; the ones
                                            ' already sent stay sent.
                                            Throw New Exception(SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status)
                                        End If
                                    End If
                                Next

                            ElseIf InputAwardOutletMethod = "SELECTED" And InputRedeemOutletMethod = "SELECTED" Then

                                ' One update per redeem-location row. With no rows, nothing is
                                ' sent, and the read-back still runs.
                                For Each drAcINCardVoucherPlanM_LocationRedeemAs As DataRow In dt_AcINCardVoucherPlanM_LocationRedeemAs.Rows

                                    ' Fresh locals on each outlet pass.
                                    Dim SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Response As SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Response = Nothing
                                    Dim SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status As String = String.Empty
                                    Dim SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Info As String = String.Empty

                                    ' The shared fields are rebuilt for each outlet call.
                                    Dim SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param As New SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param With {
                                        .VoucherBatchID = AcCouponBatchID,
                                        .VoucherType = InputVoucherType,
                                        .VType = InputVType,
                                        .VoucherCode = InputVoucherCode,
                                        .Prefix = InputPrefix,
                                        .Status = InputStatus.ToString,
                                        .Counts = InputCounts.ToString,
                                        .ValidDate = InputValidDate.ToString("yyyy-MM-dd"),
                                        .ExpiryDate = InputExpiryDate.ToString("yyyy-MM-dd"),
                                        .BatchRLimit = InputBatchRLimit.ToString,
                                        .DayRLimit = InputDayRLimit.ToString,
                                        .MonthRLimit = InputMonthRLimit.ToString,
                                        .YearRLimit = InputYearRLimit.ToString,
                                        .AllTimeRLimit = InputAllTimeRLimit.ToString,
                                        .AwardRedeemLock = InputAwardRedeemLock.ToString,
                                        .AwardLocking = InputAwardLocking.ToString,
                                        .MemberOnly = InputMemberOnly.ToString,
                                        .OvrdAwdStartEn = InputOvrdAwdStartEn.ToString,
                                        .OvrdAwdStartDay = InputOvrdAwdStartDay.ToString,
                                        .OvrdAwdExpiryEn = InputOvrdAwdExpiryEn.ToString,
                                        .OvrdAwdExpiryDay = InputOvrdAwdExpiryDay.ToString,
                                        .AwdInExpiry = InputAwdInExpiry.ToString,
                                        .VoucherValue = InputVoucherValue.ToString(CultureInfo.InvariantCulture),
                                        .VoucherUnit = InputVoucherUnit,
                                        .MinSpendAmount = InputMinSpendAmount.ToString(CultureInfo.InvariantCulture),
                                        .MaxDisAmount = InputMaxDisAmount.ToString(CultureInfo.InvariantCulture),
                                        .RewardTitle = InputRewardTitle,
                                        .RewardDesc1 = InputRewardDesc1,
                                        .RewardDesc2 = InputRewardDesc2,
                                        .RewardDesc3 = InputRewardDesc3,
                                        .RedeemLimitPerTrx = If(MaxQuantityRedeem = 0, "99999", MaxQuantityRedeem.ToString)
                                    }

                                    'From Merchant_Outlet_Getway => Merchant Store
                                    Dim jsonSerializerSettings As New JsonSerializerSettings With {
                                        .NullValueHandling = NullValueHandling.Ignore,
                                        .MissingMemberHandling = MissingMemberHandling.Ignore
                                    }

                                    Dim awardOutlet As String = ""
                                    Dim list_AwardOutlet As New List(Of String)

                                    ' In this branch both lists hold the current redeem row's ID,
                                    ' and the award location table is not read.
                                    list_AwardOutlet.Add(drAcINCardVoucherPlanM_LocationRedeemAs("AcINCardMerchantID").ToString)
                                    ' For redeem row 12, award is sent as ["12"]. The
                                    ' award-location rows, if any, are not sent in this branch.
                                    awardOutlet = JsonConvert.SerializeObject(list_AwardOutlet, jsonSerializerSettings)

                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.AwardOutletID = awardOutlet

                                    'From Merchant_Outlet_Getway => Merchant Store
                                    Dim redeemOutlet As String = ""
                                    ' A separate list with the same single ID as the award list.
                                    Dim list_RedeemOutlet As New List(Of String)

                                    list_RedeemOutlet.Add(drAcINCardVoucherPlanM_LocationRedeemAs("AcINCardMerchantID").ToString)
                                    ' Serialises to the same one-item array as the award field,
                                    ' for example ["12"].
                                    redeemOutlet = JsonConvert.SerializeObject(list_RedeemOutlet, jsonSerializerSettings)

                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.RedeemOutletID = redeemOutlet


                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.RedeemRegOnlyDay = InputRedeemRegOnlyDay.ToString
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.LockedTerminal = InputLockedTerminal
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.LockToRobotOnly = InputLockToRobotOnly.ToString
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.LockDOBMonth = InputLockDOBMonth.ToString
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.ShowInApp = InputShowInApp.ToString
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.AutoAddNextBatch = InputAutoAddNextBatch.ToString
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.MAppCampaign = InputMAppCampaign.ToString

                                    ' The same campaign-value parsing, repeated for each outlet.
                                    Dim AppCampaignValue() As String = InputMAppCampaignValue.Replace("[", "").Replace("]", "").Replace("""", "").Split(","c)
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.MAppCampaignValue.Add(AppCampaignValue(0))
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.MAppCampaignValue.Add(AppCampaignValue(1))

                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.MAppCampaignKeyword = InputMAppCampaignKeyword
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.MAppSelfRedeem = InputMAppSelfRedeem.ToString
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.AllowTransfer = InputAllowTransfer.ToString
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.BonusBuyNumber = BonusBuyNumber
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.AcStockID = AcStockID
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.AcStockUOMID = AcStockUOMID
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.InternalRemarks = InputInternalRemarks
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.SkipCardPin = skipCardPin.ToString
                                    If (isAutoApply.Equals("Y")) Then
                                        SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.IsAutoApply = "1"
                                    Else
                                        SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.IsAutoApply = "0"
                                    End If

                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.DeepLink = inputDeepLink.ToString
                                    SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param.Ranking = inputRanking

                                    ' Credentials and session are shared by every outlet call in
                                    ' this batch.
                                    Dim SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Params As New SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Params With {
                                            .WhoAmI = INCardMerchantStore.INCardMerchantWhoAmI,
                                            .Username = INCardMerchantStore.INCardMerchantUserName,
                                            .SessionCode = INCardMerchantManager.INCardSessionCode,
                                            .Details = SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param
                                        }
                                    Dim AcUserID As String = "PROCESS MANAGER"

                                    ' Each outlet's result is logged on its own, so one batch can
                                    ' leave several log entries.
                                    If INCardMerchantManager.DoManagingVoucherAPI_VoucherBatchUpdate(SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Params, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Response, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Info) Then
                                        'INSERT: AcCouponVoucherLogs TABLE
                                        caringSAPManager.DoINCardVoucher_UpdateResponse(AcINCardVoucherPlanMID, True, AcUserID, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Info, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status, NewErr)
                                        'UPDATE: AcCouponVoucherMasters & AcCouponVoucherBatches TABLE
                                        caringSAPManager.DoINCardVoucherBatchUpdate(AcINCardVoucherPlanMID, AcCouponBatchID, AcUserID, NewErr)
                                    Else
                                        ' A "nothing changed" status counts as success for this
                                        ' outlet.
                                        If SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status.Contains("Voucher Batch Edit Nothing Changes") Then
                                            'INSERT: AcCouponVoucherLogs TABLE
                                            caringSAPManager.DoINCardVoucher_UpdateResponse(AcINCardVoucherPlanMID, True, AcUserID, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Info, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status, NewErr)
                                            'UPDATE: AcCouponVoucherMasters & AcCouponVoucherBatches TABLE
                                            caringSAPManager.DoINCardVoucherBatchUpdate(AcINCardVoucherPlanMID, AcCouponBatchID, AcUserID, NewErr)
                                        Else
                                            'INSERT: AcCouponVoucherLogs TABLE
                                            caringSAPManager.DoINCardVoucher_UpdateResponse(AcINCardVoucherPlanMID, False, AcUserID, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Info, SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status, NewErr)
                                            'UPDATE: AcCouponVoucherMasters & AcCouponVoucherBatches TABLE
                                            caringSAPManager.DoINCardVoucherBatchUpdate(AcINCardVoucherPlanMID, AcCouponBatchID, AcUserID, NewErr)
                                            ' Ends this batch; the outlets sent before it stay
                                            ' updated on INCard.
                                            Throw New Exception(SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Status)
                                        End If
                                    End If
                                Next
                            End If
                        End If
                        ' Blocks the thread for one second per batch after the updates and before
                        ' the search. The form does not repaint during the wait, and 50 batches
                        ' add at least 50 seconds to a run.
                        Threading.Thread.Sleep(1000)

                        ''MANUAL DOWNLOAD OR SYNC NEW DOWNLOAD NEEDED FROM INCARD
                        Dim SmartINCardMerchant_VoucherAPI_SearchVcBatch_Response As SmartINCardMerchant_VoucherAPI_SearchVcBatch_Response = Nothing
                        ' The search returns a response and an info string but no status text, so
                        ' its result is judged only by the call's Boolean return.
                        Dim SmartINCardMerchant_VoucherAPI_SearchVcBatch_Info As String = String.Empty

                        ' Searches INCard for the batch ID just posted, using the same session. It
                        ' runs even when no update was sent for this batch, but not after a throw
                        ' above.
                        Dim SmartINCardMerchant_VoucherAPI_SearchVcBatch_Params As New SmartINCardMerchant_VoucherAPI_SearchVcBatch_Params With {
                            .WhoAmI = INCardMerchantStore.INCardMerchantWhoAmI,
                            .Username = INCardMerchantStore.INCardMerchantUserName,
                            .SessionCode = INCardMerchantManager.INCardSessionCode,
                            .SearchID = AcCouponBatchID
                        }

                        ' The same fixed user is recorded on every row the read-back writes.
                        Dim AcUserID2 As String = "PROCESS MANAGER"

                        ' A failed search leaves the local copy as it was and adds nothing to
                        ' SyncErrorLog.
                        If INCardMerchantManager.DoManagingVoucherAPI_SearchVoucherBatch(SmartINCardMerchant_VoucherAPI_SearchVcBatch_Params, SmartINCardMerchant_VoucherAPI_SearchVcBatch_Response, SmartINCardMerchant_VoucherAPI_SearchVcBatch_Info) Then

                            ' Each returned batch gets its own script. The three builders are
                            ' created inside the loop, so outlet rows never carry over from one
                            ' returned batch to the next.
                            For Each val As SmartINCardMerchant_VoucherAPI_SearchVcBatch_VC_Response In SmartINCardMerchant_VoucherAPI_SearchVcBatch_Response.VC
                                ' Collects the complete script for one returned batch: the batch
                                ' row first, then the award block and the redeem block, joined at
                                ' the end of the With.
                                Dim strSQL As New Text.StringBuilder
                                ' Receives one EXEC line per named award outlet, plus the ALL
                                ' MERCHANT line when the marker is present.
                                Dim strAwardOutLetSQL As New Text.StringBuilder
                                ' Built the same way as the award builder, but for redeem outlets.
                                Dim strRedeemOutLetSQL As New Text.StringBuilder

                                ' The batch values written here come from INCard's reply, not from
                                ' the plan row that was sent. The placeholders carry a suffix
                                ' after "#", and SetParameter names them without it.
                                Dim cmdVoucherBatch As New SymeTra("EXEC pfAcINCardVoucherBatchAddNewUpdateExists @AcINCardVoucherBatchID#s, @VoucherType#s, @VType#s, @VoucherCode#s, @Prefix#s, @Status#n, @Counts#n, @ValidDate#d, @ExpiryDate#d, @BatchRLimit#n, @DayRLimit#n, @MonthRLimit#n, @YearRLimit#n, @AllTimeRLimit#n, @AwardRedeemLock#n, @AwardLocking#n, @MemberOnly#n, @OvrdAwdStartEn#n, @OvrdAwdStartDay#n, @OvrdAwdExpiryEn#n, @OvrdAwdExpiryDay#n, @AwdInExpiry#n, @VoucherValue#n, @VoucherUnit#s, @MinSpendAmount#n, @MaxDisAmount#n, @RewardTitle#s, @RewardDesc1#s, @RewardDesc2#s, @RewardDesc3#s, @AwardOutletMethod#s, @RedeemOutletMethod#s, @RedeemRegOnlyDay#n, @LockedTerminal#s, @LockToRobotOnly#n, @LockDOBMonth#n, @ShowInApp#n, @AutoAddNextBatch#n, @MAppCampaign#n, @MAppCampaignValue#s, @MAppCampaignKeyword#s, @MAppSelfRedeem#n, @AllowTransfer#n, @InternalRemarks#s, @VoucherMasterType#s, @VoucherStartNo#n, @VoucherEndNo#n, @VoucherSequence#n, @VoucherYear#n, @VoucherMonth#n, @VoucherCreateDate#t, @VoucherLastUpdated#t, @VoucherFrequency#n, @VoucherBatchRFreq#n, @VoucherTemplateImage#s, @VoucherImgVer#s, @BonusBuyNumber#s, @AcStockID#s, @AcStockUOMID#s, @AcUserID#s, @SkipCardPin#s, @VoucherImageThumbnailUrl#s, @VoucherImageThumbnailVer#n, @RedeemLimitPerTrx#n, @DeepLink#s, @Ranking#n")

                                ' Parameters are set on the batch command while the outlet scripts
                                ' are built inside the same With. This is why the two
                                ' outlet-method parameters are decided partway through this block.
                                With cmdVoucherBatch
                                    ' The ID written is the one INCard returns for this entry, not
                                    ' AcCouponBatchID. If the search returns several entries, each
                                    ' one is stored under its own ID.
                                    .SetParameter("AcINCardVoucherBatchID", val.VoucherBatchID, True)
                                    .SetParameter("VoucherType", val.VoucherType, True)
                                    .SetParameter("VType", val.VType, True)
                                    .SetParameter("VoucherCode", val.VoucherCode, True)
                                    .SetParameter("Prefix", val.Prefix, True)
                                    ' Status is stored as INCard reports it, which may differ from
                                    ' the InputStatus that was sent.
                                    .SetParameter("Status", val.Status, True)
                                    .SetParameter("Counts", val.Counts, True)
                                    ' Converted from INCard's reply. A value Convert.ToDateTime
                                    ' cannot read throws and ends this batch in the Catch.
                                    .SetParameter("ValidDate", Convert.ToDateTime(val.ValidDate))
                                    ' Converted in the same way as ValidDate. When the reply holds
                                    ' text, it is parsed with the current culture.
                                    .SetParameter("ExpiryDate", Convert.ToDateTime(val.ExpiryDate))
                                    ' The limits are passed on as INCard returns them, with no
                                    ' conversion here.
                                    .SetParameter("BatchRLimit", val.BatchRLimit, True)
                                    .SetParameter("DayRLimit", val.DayRLimit, True)
                                    .SetParameter("MonthRLimit", val.MonthRLimit, True)
                                    .SetParameter("YearRLimit", val.YearRLimit, True)
                                    .SetParameter("AllTimeRLimit", val.AllTimeRLimit, True)
                                    .SetParameter("AwardRedeemLock", val.AwardRedeemLock, True)
                                    .SetParameter("AwardLocking", val.AwardLocking, True)
                                    .SetParameter("MemberOnly", val.MemberOnly, True)
                                    .SetParameter("OvrdAwdStartEn", val.OvrdAwdStartEn, True)
                                    .SetParameter("OvrdAwdStartDay", val.OvrdAwdStartDay, True)
                                    .SetParameter("OvrdAwdExpiryEn", val.OvrdAwdExpiryEn, True)
                                    .SetParameter("OvrdAwdExpiryDay", val.OvrdAwdExpiryDay, True)
                                    .SetParameter("AwdInExpiry", val.AwdInExpiry, True)
                                    ' INCard's amounts must convert to Decimal, or this batch ends
                                    ' in the Catch.
                                    .SetParameter("VoucherValue", Convert.ToDecimal(val.VoucherValue, CultureInfo.InvariantCulture))
                                    .SetParameter("VoucherUnit", val.VoucherUnit, True)
                                    ' With the invariant culture, "12.5" parses as 12.5 on any
                                    ' machine, which matches the invariant format used when
                                    ' sending.
                                    .SetParameter("MinSpendAmount", Convert.ToDecimal(val.MinSpendAmount, CultureInfo.InvariantCulture))
                                    .SetParameter("MaxDisAmount", Convert.ToDecimal(val.MaxDisAmount, CultureInfo.InvariantCulture))
                                    .SetParameter("RewardTitle", val.RewardTitle, True)
                                    .SetParameter("RewardDesc1", val.RewardDesc1, True)
                                    .SetParameter("RewardDesc2", val.RewardDesc2, True)
                                    .SetParameter("RewardDesc3", val.RewardDesc3, True)
                                    ' Stored as INCard returns it. A plan sent with
                                    ' MaxQuantityRedeem 0 is stored with whatever INCard reports
                                    ' here, such as "99999" if it keeps the value that was sent.
                                    .SetParameter("RedeemLimitPerTrx", val.RedeemLimitPerTrx, True)
                                    ' Stored from the reply, so an edit INCard made to the link is
                                    ' what ends up locally.
                                    .SetParameter("DeepLink", val.DeepLink, True)
                                    ' Ranking must be numeric in INCard's reply, or the conversion
                                    ' throws.
                                    .SetParameter("Ranking", Convert.ToInt32(val.Ranking))
                                    'AwardOutletID
                                    Dim awardOutlet_Blank As Boolean = False
                                    ' Plays the same role for the redeem list.
                                    Dim redeemOutlet_Blank As Boolean = False

                                    Dim jsonSerializerSettings As New JsonSerializerSettings With {
                                        .NullValueHandling = NullValueHandling.Ignore,
                                        .MissingMemberHandling = MissingMemberHandling.Ignore
                                    }

                                    ' If the reply holds the JSON text null, DeserializeObject
                                    ' returns Nothing and the Count test below throws, ending this
                                    ' batch in the Catch. A null item inside the array reaches
                                    ' Contains as Nothing and throws the same way.
                                    Dim awardOutlet_Array As New List(Of String)

                                    ' val.AwardOutletID must be JSON text of a string array; the
                                    ' New List above is replaced by the result. Text that is not
                                    ' such an array throws and ends this batch in the Catch.
                                    awardOutlet_Array = JsonConvert.DeserializeObject(Of List(Of String))(val.AwardOutletID)

                                    ' An empty array is stored as SELECTED with no outlet rows
                                    ' written.
                                    If awardOutlet_Array.Count = 0 Then
                                        ' The method is set on every path, so the stored procedure
                                        ' always receives AwardOutletMethod, even when the list is
                                        ' empty.
                                        .SetParameter("AwardOutletMethod", "SELECTED", True)
                                    Else
                                        ' The method parameter is set once per entry, so the last
                                        ' entry decides it. ["12:North","ALL OUTLET"] stores ALL,
                                        ' while ["ALL OUTLET","12:North"] stores SELECTED. Both
                                        ' cases still get the ALL MERCHANT call below, because any
                                        ' "ALL OUTLET" entry sets awardOutlet_Blank.
                                        For Each strIDDataArray As String In awardOutlet_Array
                                            ' Contains is a substring test, so any entry that
                                            ' holds "ALL OUTLET" counts, not only an exact match.
                                            If strIDDataArray.Contains("ALL OUTLET") Then
                                                .SetParameter("AwardOutletMethod", "ALL", True)
                                                awardOutlet_Blank = True
                                            Else
                                                .SetParameter("AwardOutletMethod", "SELECTED", True)
                                                ' Each non-marker entry adds its own EXEC line, so
                                                ' three outlet entries give three lines, run in list
                                                ' order.
                                                With strAwardOutLetSQL

                                                    ' A new command per entry keeps each outlet's
                                                    ' parameters separate from the others.
                                                    Dim strInsertAwardOutLetSQL As New SymeTra("EXEC pfAcINCardVoucherBatchLocationAwardAsAddNewUpdateExists @AcINCardVoucherBatchID#s, @AcINCardMerchantID#s, @AcUserID#s")

                                                    With strInsertAwardOutLetSQL
                                                        ' Uses INCard's batch ID, the same one set on the
                                                        ' batch row above.
                                                        .SetParameter("AcINCardVoucherBatchID", val.VoucherBatchID, True)
                                                        ' Keeps the text before the first colon: "12:North"
                                                        ' stores "12". An entry with no colon, such as "12",
                                                        ' is stored whole.
                                                        .SetParameter("AcINCardMerchantID", strIDDataArray.Split(":"c)(0), True)
                                                        ' The fixed user is recorded on each outlet row.
                                                        .SetParameter("AcUserID", AcUserID2, True)
                                                    End With

                                                    ' Only script text is collected here. Nothing runs
                                                    ' until the whole script is handed over at the end
                                                    ' of this returned batch.
                                                    .AppendLine(strInsertAwardOutLetSQL.GenerateScript(False))
                                                End With
                                            End If
                                        Next
                                    End If

                                    ' Appended after any per-outlet rows, so in a mixed list those
                                    ' rows run before the ALL MERCHANT procedure for the same
                                    ' batch.
                                    If awardOutlet_Blank Then
                                        'insert ALL MERCHANT
                                        With strAwardOutLetSQL

                                            ' Takes only the batch ID and the user, with no outlet
                                            ' ID, so one call stands for every outlet.
                                            Dim strInsertAwardOutLetSQL As New SymeTra("EXEC pfAcINCardVoucherBatchLocationAwardAsAddNewUpdateExists_ALL_MERCHANT @AcINCardVoucherBatchID#s, @AcUserID#s")

                                            With strInsertAwardOutLetSQL
                                                .SetParameter("AcINCardVoucherBatchID", val.VoucherBatchID, True)
                                                .SetParameter("AcUserID", AcUserID2, True)
                                            End With
                                            ' At most one ALL MERCHANT line is added per side,
                                            ' however many marker entries the list holds.
                                            .AppendLine(strInsertAwardOutLetSQL.GenerateScript(False))
                                        End With
                                    End If

                                    'End AwardOutletID

                                    'RedeemOutletID
                                    Dim redeemOutlet_Array As New List(Of String)

                                    ' Same rules as the award list: a JSON string array is
                                    ' required, and anything else throws and ends this batch.
                                    redeemOutlet_Array = JsonConvert.DeserializeObject(Of List(Of String))(val.RedeemOutletID)

                                    ' An empty array stores SELECTED with no redeem outlet rows.
                                    If redeemOutlet_Array.Count = 0 Then
                                        ' Like the award side, the method is always set. An empty
                                        ' redeem list gives SELECTED with no rows.
                                        .SetParameter("RedeemOutletMethod", "SELECTED", True)
                                    Else
                                        ' As with award outlets, the last entry decides
                                        ' RedeemOutletMethod. Any "ALL OUTLET" entry anywhere in
                                        ' the list still sets redeemOutlet_Blank.
                                        For Each strIDDataArray As String In redeemOutlet_Array
                                            ' This is a substring test, as for award entries, so
                                            ' an entry that only contains "ALL OUTLET" also
                                            ' counts.
                                            If strIDDataArray.Contains("ALL OUTLET") Then
                                                .SetParameter("RedeemOutletMethod", "ALL", True)
                                                redeemOutlet_Blank = True
                                            Else
                                                ' Set again for each named outlet; a later marker
                                                ' entry overwrites it with ALL.
                                                .SetParameter("RedeemOutletMethod", "SELECTED", True)
                                                With strRedeemOutLetSQL

                                                    Dim strInsertRedeemOutLetSQL As New SymeTra("EXEC pfAcINCardVoucherBatchLocationRedeemAsAddNewUpdateExists @AcINCardVoucherBatchID#s, @AcINCardMerchantID#s, @AcUserID#s")

                                                    With strInsertRedeemOutLetSQL
                                                        .SetParameter("AcINCardVoucherBatchID", val.VoucherBatchID, True)
                                                        ' Same split as the award rows: "15:South" stores
                                                        ' "15".
                                                        .SetParameter("AcINCardMerchantID", strIDDataArray.Split(":"c)(0), True)
                                                        .SetParameter("AcUserID", AcUserID2, True)
                                                    End With

                                                    ' Only script text is collected here; it runs
                                                    ' together with the rest of this batch's script at
                                                    ' the end.
                                                    .AppendLine(strInsertRedeemOutLetSQL.GenerateScript(False))
                                                End With
                                            End If
                                        Next
                                    End If

                                    ' Added after any per-outlet redeem rows in the same script.
                                    If redeemOutlet_Blank Then
                                        'insert ALL MERCHANT
                                        With strRedeemOutLetSQL

                                            ' The redeem counterpart of the award ALL MERCHANT
                                            ' call, with the same two parameters.
                                            Dim strInsertRedeemOutLetSQL As New SymeTra("EXEC pfAcINCardVoucherBatchLocationRedeemAsAddNewUpdateExists_ALL_MERCHANT @AcINCardVoucherBatchID#s, @AcUserID#s")

                                            With strInsertRedeemOutLetSQL
                                                .SetParameter("AcINCardVoucherBatchID", val.VoucherBatchID, True)
                                                .SetParameter("AcUserID", AcUserID2, True)
                                            End With
                                            ' Appended once, after any named redeem rows.
                                            .AppendLine(strInsertRedeemOutLetSQL.GenerateScript(False))
                                        End With
                                    End If
                                    'End RedeemOutletID

                                    .SetParameter("RedeemRegOnlyDay", val.RedeemRegOnlyDay, True)
                                    ' The remaining reply fields are passed on as returned.
                                    .SetParameter("LockedTerminal", val.LockedTerminal, True)
                                    .SetParameter("LockToRobotOnly", val.LockToRobotOnly, True)
                                    .SetParameter("LockDOBMonth", val.LockDOBMonth, True)
                                    .SetParameter("ShowInApp", val.ShowInApp, True)
                                    .SetParameter("AutoAddNextBatch", val.AutoAddNextBatch, True)
                                    .SetParameter("MAppCampaign", val.MAppCampaign, True)
                                    ' Stored as INCard returns it, not as the two items split from
                                    ' the plan column before sending.
                                    .SetParameter("MAppCampaignValue", val.MAppCampaignValue, True)
                                    .SetParameter("MAppCampaignKeyword", val.MAppCampaignKeyword, True)
                                    .SetParameter("MAppSelfRedeem", val.MAppSelfRedeem, True)
                                    .SetParameter("AllowTransfer", val.AllowTransfer, True)
                                    ' The remarks come from the reply, so text INCard changed or
                                    ' trimmed is what gets stored.
                                    .SetParameter("InternalRemarks", val.InternalRemarks, True)

                                    ' The master type, numbering, creation and update dates,
                                    ' frequency and image fields exist only in INCard's reply; the
                                    ' update above never sends them.
                                    .SetParameter("VoucherMasterType", val.MasterType, True)
                                    .SetParameter("VoucherStartNo", val.StartNo, True)
                                    .SetParameter("VoucherEndNo", val.EndNo, True)
                                    .SetParameter("VoucherSequence", val.Sequence, True)
                                    .SetParameter("VoucherYear", val.Year, True)
                                    .SetParameter("VoucherMonth", val.Month, True)
                                    ' The creation and update times go through Convert.ToDateTime,
                                    ' like the valid dates, so an unreadable value from INCard
                                    ' ends this batch in the Catch.
                                    .SetParameter("VoucherCreateDate", Convert.ToDateTime(val.CreateDate))
                                    .SetParameter("VoucherLastUpdated", Convert.ToDateTime(val.LastUpdated))
                                    .SetParameter("VoucherFrequency", val.Frequency, True)
                                    .SetParameter("VoucherBatchRFreq", val.BatchRFreq, True)
                                    .SetParameter("VoucherTemplateImage", val.TemplateImage, True)
                                    .SetParameter("VoucherImgVer", val.ImgVer, True)
                                    ' Taken from INCard's reply, not from the header-row variable
                                    ' used in the label and the logs.
                                    .SetParameter("BonusBuyNumber", val.BonusBuyNumber, True)
                                    .SetParameter("AcStockID", val.AcStockID, True)
                                    .SetParameter("AcStockUOMID", val.AcStockUOMID, True)
                                    ' Same fixed user as the outlet rows.
                                    .SetParameter("AcUserID", AcUserID2, True)

                                    ' Stored as returned, while the value sent was the integer
                                    ' text of InputSkipCardPin.
                                    .SetParameter("SkipCardPin", val.SkipCardPin, True)

                                    ' The thumbnail URL comes from INCard's ThumbnailImage field.
                                    .SetParameter("VoucherImageThumbnailUrl", val.ThumbnailImage, True)
                                    ' Takes the same ImgVer value as VoucherImgVer.
                                    .SetParameter("VoucherImageThumbnailVer", val.ImgVer, True)

                                    ' Script order is the batch row, then award outlet rows, then
                                    ' redeem outlet rows, all run by the single call below.
                                    strSQL.AppendLine(cmdVoucherBatch.GenerateScript(False))
                                    ' If no award rows were built, this appends only an empty
                                    ' line, and the script stays valid.
                                    strSQL.AppendLine(strAwardOutLetSQL.ToString)
                                    ' The redeem block runs last, after the batch row and the
                                    ' award rows.
                                    strSQL.AppendLine(strRedeemOutLetSQL.ToString)

                                End With

                                ' Runs the whole script for one returned batch in a single call.
                                If Not caringSAPManager.DoINCardVoucher_UpdateCouponBatchInfo(strSQL.ToString, NewErr) Then
                                    ' A failed script run throws with NewErr, which ends this
                                    ' batch. Entries later in the reply are not written.
                                    Throw New Exception(NewErr)
                                End If
                            Next
                        End If

                    Catch ex As Exception
                        ' Logs which batch failed, then the message. The For Each then continues
                        ' with the next header row.
                        SyncErrorLog.AppendLine($"Bonus Buy Number: {BonusBuyNumber} Coupon Batch ID: {AcCouponBatchID}")
                        ' Only the message is kept, not the exception type or stack trace, so two
                        ' different failures with the same text look alike in the log.
                        SyncErrorLog.AppendLine(ex.Message)
                    End Try
                Next
            Else
                ' Reached only when the header query fails, in which case no batch is posted or
                ' read back.
                lblProgress.Text = "Process completed with errors."
                ' The manager's error text follows on the next line, giving the reason the header
                ' query failed.
                SyncErrorLog.AppendLine("Unable to retrieve Coupon Campaign Header.")
                SyncErrorLog.AppendLine(NewErr)
                ' Lets the label change repaint before the method returns.
                Application.DoEvents()
            End If

        Catch ex As Exception
            ' Reached on a configuration failure or on any error outside the per-batch Try, and
            ' later batches are not processed. The batch fields hold the last values read, or are
            ' empty if the loop never started.
            lblProgress.Text = "Process completed with errors."
            ' The message comes first here and the batch fields second, the reverse of the order
            ' used in the per-batch Catch.
            SyncErrorLog.AppendLine(ex.Message)
            ' If the failure happened before the loop, both fields are still empty strings.
            SyncErrorLog.AppendLine($"Bonus Buy Number: {BonusBuyNumber} Coupon Batch ID: {AcCouponBatchID}")
            ' Lets the label change repaint before the method returns.
            Application.DoEvents()
        End Try
    End Sub
End Class
