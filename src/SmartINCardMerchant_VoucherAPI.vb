''' <summary>
''' Voucher batch search request: the batch ID to look up, sent with the logged-in session. Each
''' property name is the key sent, as in the login request.
''' </summary>
Public Class SmartINCardMerchant_VoucherAPI_SearchVcBatch_Params
    ''' <summary>
    ''' The value picks the command INCard runs, and PostCommand sends it as the "Command" key. The
    ''' manager posts this object unchanged, so the caller must fill WhoAmI, Username and
    ''' SessionCode itself.
    ''' </summary>
    Public Property Command As String = "searchvcbatch"
    Public Property WhoAmI As String
    Public Property Username As String
    ''' <summary>
    ''' Take this from INCardSessionCode after DoLogin_InitSessionCode returns True. A property left
    ''' as Nothing is left out of the JSON because of NullValueHandling.Ignore, while an empty
    ''' string is still sent as an empty value.
    ''' </summary>
    Public Property SessionCode As String
    Public Property SearchID As String
End Class

''' <summary>
''' Reply to the voucher batch search: the status and the batches found (VC).
''' </summary>
Public Class SmartINCardMerchant_VoucherAPI_SearchVcBatch_Response
    ''' <summary>
    ''' IsSuccess accepts either field alone. For example, StatusCode "500" with Status "success"
    ''' still counts as success, and so does StatusCode " 200 " once trimmed.
    ''' </summary>
    Public Property StatusCode As String
    Public Property Status As String
    Public Property StatusMsg As String
    ''' <summary>
    ''' Because the list starts empty, and a null "VC" in the reply is ignored on read, callers can
    ''' loop over VC without a null check. A search that finds nothing yields an empty list.
    ''' </summary>
    Public Property VC As New List(Of SmartINCardMerchant_VoucherAPI_SearchVcBatch_VC_Response)
End Class

''' <summary>
''' One voucher batch as INCard holds it. Values are text as sent; AwardOutletID and
''' RedeemOutletID hold JSON text of the outlet lists.
''' </summary>
Public Class SmartINCardMerchant_VoucherAPI_SearchVcBatch_VC_Response
    ''' <summary>
    ''' Every field is text, so numbers, dates and flags must be parsed by the caller. A reply key
    ''' with no matching property is dropped because of MissingMemberHandling.Ignore, and a key
    ''' absent from the reply leaves its property as Nothing.
    ''' </summary>
    Public Property VoucherBatchID As String
    Public Property VoucherType As String
    Public Property VType As String
    Public Property VoucherCode As String
    Public Property Prefix As String
    Public Property Status As String
    Public Property Counts As String
    Public Property ValidDate As String
    Public Property ExpiryDate As String
    Public Property BatchRLimit As String
    Public Property DayRLimit As String
    Public Property MonthRLimit As String
    Public Property YearRLimit As String
    Public Property AllTimeRLimit As String
    Public Property AwardRedeemLock As String
    Public Property AwardLocking As String
    Public Property MemberOnly As String
    Public Property OvrdAwdStartEn As String
    Public Property OvrdAwdStartDay As String
    Public Property OvrdAwdExpiryEn As String
    Public Property OvrdAwdExpiryDay As String
    Public Property AwdInExpiry As String
    Public Property VoucherValue As String
    Public Property VoucherUnit As String
    Public Property MinSpendAmount As String
    Public Property MaxDisAmount As String
    Public Property RewardTitle As String
    Public Property RewardDesc1 As String
    Public Property RewardDesc2 As String
    Public Property RewardDesc3 As String
    Public Property AwardOutletID As String
    Public Property RedeemOutletID As String
    Public Property RedeemRegOnlyDay As String
    Public Property LockedTerminal As String
    Public Property LockToRobotOnly As String
    Public Property LockDOBMonth As String
    Public Property ShowInApp As String
    Public Property AutoAddNextBatch As String
    Public Property MAppCampaign As String
    Public Property MAppCampaignValue As String
    Public Property MAppCampaignKeyword As String
    Public Property MAppSelfRedeem As String
    Public Property AllowTransfer As String
    Public Property InternalRemarks As String
    Public Property MasterType As String
    Public Property StartNo As String
    Public Property EndNo As String
    Public Property Sequence As String
    Public Property Year As String
    Public Property Month As String
    Public Property CreateDate As String
    Public Property LastUpdated As String
    Public Property Frequency As String
    Public Property BatchRFreq As String
    Public Property TemplateImage As String
    Public Property ImgVer As String
    Public Property ThumbnailImage As String
    Public Property BonusBuyNumber As String
    Public Property AcStockID As String
    Public Property AcStockUOMID As String
    Public Property SkipCardPin As String
    Public Property RedeemLimitPerTrx As String
    Public Property DeepLink As String
    Public Property Ranking As String
End Class

''' <summary>
''' Voucher batch create-or-edit request: the batch details, sent with the logged-in session.
''' </summary>
Public Class SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Params
    ''' <summary>
    ''' Sent as the "Command" key. As with the search request, the session fields are filled by the
    ''' caller.
    ''' </summary>
    Public Property Command As String = "voucherbatchupdate"
    Public Property WhoAmI As String
    Public Property Username As String
    Public Property SessionCode As String
    ''' <summary>
    ''' If Details is left as Nothing, the key is left out of the posted JSON altogether.
    ''' </summary>
    Public Property Details As SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param
End Class

''' <summary>
''' The batch sent in an update, with the same fields as a searched batch; MAppCampaignValue is a
''' list that starts empty.
''' </summary>
Public Class SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Details_Param
    ''' <summary>
    ''' Copying a searched batch into this class by name works for most fields. However, MasterType,
    ''' StartNo, EndNo, Sequence, Year, Month, CreateDate, LastUpdated, Frequency, BatchRFreq,
    ''' TemplateImage, ImgVer and ThumbnailImage have no property here.
    ''' </summary>
    Public Property VoucherBatchID As String
    Public Property VoucherType As String
    Public Property VType As String
    Public Property VoucherCode As String
    Public Property Prefix As String
    Public Property Status As String
    Public Property Counts As String
    Public Property ValidDate As String
    Public Property ExpiryDate As String
    Public Property BatchRLimit As String
    Public Property DayRLimit As String
    Public Property MonthRLimit As String
    Public Property YearRLimit As String
    Public Property AllTimeRLimit As String
    Public Property AwardRedeemLock As String
    Public Property AwardLocking As String
    Public Property MemberOnly As String
    Public Property OvrdAwdStartEn As String
    Public Property OvrdAwdStartDay As String
    Public Property OvrdAwdExpiryEn As String
    Public Property OvrdAwdExpiryDay As String
    Public Property AwdInExpiry As String
    Public Property VoucherValue As String
    Public Property VoucherUnit As String
    Public Property MinSpendAmount As String
    Public Property MaxDisAmount As String
    Public Property RewardTitle As String
    Public Property RewardDesc1 As String
    Public Property RewardDesc2 As String
    Public Property RewardDesc3 As String
    Public Property AwardOutletID As String
    Public Property RedeemOutletID As String
    Public Property RedeemRegOnlyDay As String
    Public Property LockedTerminal As String
    Public Property LockToRobotOnly As String
    Public Property LockDOBMonth As String
    Public Property ShowInApp As String
    Public Property AutoAddNextBatch As String
    Public Property MAppCampaign As String
    ''' <summary>
    ''' This is a list here but a single string in the search reply, so copying needs a conversion.
    ''' Because it is never Nothing, it is always sent, as [] when empty, unlike the string
    ''' properties.
    ''' </summary>
    Public Property MAppCampaignValue As New List(Of String)
    Public Property MAppCampaignKeyword As String
    Public Property MAppSelfRedeem As String
    Public Property AllowTransfer As String
    Public Property InternalRemarks As String
    Public Property BonusBuyNumber As String
    Public Property AcStockID As String
    Public Property AcStockUOMID As String
    Public Property SkipCardPin As String
    ''' <summary>
    ''' This field exists only in the update request and has no counterpart in a searched batch.
    ''' </summary>
    Public Property IsAutoApply As String
    Public Property RedeemLimitPerTrx As String
    Public Property DeepLink As String
    Public Property Ranking As String
End Class

''' <summary>
''' Reply to a voucher batch update.
''' </summary>
Public Class SmartINCardMerchant_VoucherAPI_VoucherBatchUpdate_Response
    ''' <summary>
    ''' These fields feed both IsSuccess and the status line that
    ''' DoManagingVoucherAPI_VoucherBatchUpdate builds. A missing StatusMsg formats as empty text.
    ''' For example, "200", "Success" and Nothing give "200 Success: ".
    ''' </summary>
    Public Property StatusCode As String
    Public Property Status As String
    Public Property StatusMsg As String
End Class
