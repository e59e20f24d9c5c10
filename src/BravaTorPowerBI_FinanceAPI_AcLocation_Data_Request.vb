''' <summary>
''' A flat location record with no logic of its own: auto-implemented properties hold identifiers,
''' address and contact text, tax registration numbers, receipt and remark text, map coordinates,
''' and opening, closing and weekday business-hour times.
''' </summary>
Public Class MyWavePowerBI_FinanceAPI_AcLocation_Data_Request
    Property AcLocationID As String
    Property AcCompanyID As String
    Property AcLocationDesc As String
    Property Address1 As String
    Property Address2 As String
    Property Address3 As String
    Property Address4 As String
    Property Phone1 As String
    Property Phone2 As String
    Property Fax As String
    Property Contact1 As String
    Property Contact2 As String
    Property Attention As String
    Property CreateBy As String
    ''' <summary>
    ''' Date is the Visual Basic keyword for System.DateTime, so these dates share one type with the
    ''' DateTime fields elsewhere.
    ''' </summary>
    Property CreateDate As Date
    Property EditBy As String
    Property EditDate As Date
    Property Stamp As Integer
    ''' <summary>
    ''' A String rather than a Boolean; this class keeps whatever flag text it is given, with no
    ''' parsing or checking.
    ''' </summary>
    Property IsActive As String
    ''' <summary>
    ''' Decimal keeps coordinate digits exact; an unset value reads as 0, which cannot be told apart
    ''' from a real zero coordinate.
    ''' </summary>
    Property Latitude As Decimal
    Property Longitude As Decimal
    Property AcLocationZoneID As String
    Property AcLocationRegionID As String
    Property AcLocationAreaID As String
    Property AcLocationSizeID As String
    Property AcLocationLevelID As String
    Property AcLocationStateID As String
    Property AcLocationCountryID As String
    Property MobileNo1 As String
    Property MobileNo2 As String
    Property AreaManager As String
    Property BranchManager As String
    Property LocationGPSUrl As String
    Property LocationCompanyName As String
    Property LocationRegistrationNo As String
    Property LocationTaxGstRegistrationNo As String
    Property LocationTaxSVTRegistrationNo As String
    Property LocationTaxSLTRegistrationNo As String
    Property POSReceiptText01 As String
    Property POSReceiptText02 As String
    Property POSReceiptText03 As String
    Property LocationExtraRemark1 As String
    Property LocationExtraRemark2 As String
    Property LocationExtraRemark3 As String
    Property LocationExtraRemark4 As String
    Property LocationExtraRemark5 As String
    Property LocationExtraRemark6 As String
    Property LocationExtraRemark7 As String
    Property LocationExtraRemark8 As String
    Property LocationExtraRemark9 As String
    Property LocationExtraRemark10 As String
    ''' <summary>
    ''' Date is a value type, so an opening or closing date left unset is DateTime.MinValue, never
    ''' Nothing.
    ''' </summary>
    Property OpeningDate As Date
    Property ClosingDate As Date
    ''' <summary>
    ''' Each weekday has a From and a To, both full DateTime values, so a stored hour also carries a
    ''' calendar date part.
    ''' </summary>
    Property BusinessHourMonFrom As Date
    Property BusinessHourMonTo As Date
    Property BusinessHourTueFrom As Date
    Property BusinessHourTueTo As Date
    Property BusinessHourWedFrom As Date
    Property BusinessHourWedTo As Date
    Property BusinessHourThuFrom As Date
    Property BusinessHourThuTo As Date
    Property BusinessHourFriFrom As Date
    Property BusinessHourFriTo As Date
    Property BusinessHourSatFrom As Date
    Property BusinessHourSatTo As Date
    Property BusinessHourSunFrom As Date
    Property BusinessHourSunTo As Date
End Class
