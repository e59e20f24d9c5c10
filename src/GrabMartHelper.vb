' Turns database rows into request objects for GrabMart menu items, modifiers and campaigns, and
' adds small null-tolerant readers for DataRow and JToken values. Each Build*Body method reads its
' main values from the DataRow it is given. It then runs a parameterised query on the caller's
' SqlConnection to map the internal store key to the GrabMart store ID. Campaign bodies also call
' BuildWorkingHour for per-weekday promo windows and BuildObjectIDs for the discount scope, then
' combine quota, condition and discount parts into one request. Nothing is kept between calls, and
' the connection stays with the caller, since each adapter only borrows it.
Imports System.Data.SqlClient
Imports Newtonsoft.Json.Linq
Imports SmartGrabMartAPI.[Class]
Imports SmartGrabMartAPI.POCO

''' <summary>
''' Declares no fields, so one instance can serve any number of calls in any order.
''' </summary>
Public Class GrabMartHelper

    ''' <summary>
    ''' Builds an ITEM update from a row that must carry maxStock, AcGrabMartStoreID,
    ''' AcGrabMartItemID and GrabMartItemPrice, resolving the GrabMart merchant ID with one lookup
    ''' query.
    ''' </summary>
    Public Function BuildUpdateMenuItemBody(dr As DataRow, myConnection As SqlConnection) As UpdateMenuRecordPOCORequest

        ' Only a negative stock marks the item unavailable, so maxStock -1 gives UNAVAILABLE while
        ' 0 still gives AVAILABLE.
        Dim availabilaStat As String = If(dr("maxStock") < 0, "UNAVAILABLE", "AVAILABLE")

        ' The Single is narrowed to Integer with VB rounding to nearest even, so 3.6 becomes 4 and
        ' 2.5 becomes 2.
        Dim maxStock As Integer = Convert.ToSingle(dr("maxStock"))


        ' find grabmart store
        Dim mSqlP As String = "SELECT GrabMartStoreID FROM dbo.AcGrabMartStore2LocationAs WHERE AcGrabMartStoreID = @MID;"

        Dim mDt As New DataTable
        Using da As New SqlClient.SqlDataAdapter(mSqlP, myConnection)
            ' The row's internal store key is the only parameter, and the first matching row
            ' supplies the merchant ID.
            da.SelectCommand.Parameters.AddWithValue("MID", dr("AcGrabMartStoreID"))
            da.Fill(mDt)
        End Using

        ' With no mapping, the request is not built at all, so callers get an exception naming the
        ' unmapped key.
        If mDt.Rows.Count = 0 Then
            ' ถ้าไม่เจอ StoreID ให้ throw
            Throw New Exception($"GrabMartStoreID not found for AcGrabMartStoreID = {dr("AcGrabMartStoreID").ToString}")
        End If

        Dim mDr = mDt.Rows(0)

        ' A null price is sent as 0; otherwise Convert.ToInt32 rounds to nearest even, so 12.5 is
        ' sent as 12 and 12.6 as 13.
        Dim mRequestBody As New UpdateMenuItemPOCORequest() With {
            .merchantID = mDr("GrabMartStoreID").ToString(),
            .field = "ITEM",
            .id = dr("AcGrabMartItemID").ToString(),
            .price = If(IsDBNull(dr("GrabMartItemPrice")), 0, Convert.ToInt32(dr("GrabMartItemPrice"))),
            .availableStatus = availabilaStat,
            .maxStock = maxStock
        }
        Return mRequestBody
    End Function

    ''' <summary>
    ''' Builds a MODIFIER update for one modifier row, using the same store lookup and error path as
    ''' the item builder.
    ''' </summary>
    Public Function BuildUpdateModifierItemBody(dr As DataRow, myConnection As SqlConnection) As UpdateMenuRecordPOCORequest

        Dim availabilaStat As String = dr("availableStatus").ToString()

        Dim maxStock As Integer = Convert.ToSingle(dr("maxStock"))

        ' find grabmart store
        Dim mSqlP As String = "SELECT GrabMartStoreID FROM dbo.AcGrabMartStore2LocationAs WHERE AcGrabMartStoreID = @MID;"

        Dim mDt As New DataTable
        Using da As New SqlClient.SqlDataAdapter(mSqlP, myConnection)
            da.SelectCommand.Parameters.AddWithValue("MID", dr("AcGrabMartStoreID"))
            da.Fill(mDt)
        End Using

        If mDt.Rows.Count = 0 Then
            ' ถ้าไม่เจอ StoreID ให้ throw
            Throw New Exception($"GrabMartStoreID not found for AcGrabMartStoreID = {dr("AcGrabMartStoreID").ToString}")
        End If

        Dim mDr = mDt.Rows(0)

        ' Price stays a Single here, and isFree is true whenever the price is not above zero, so 0
        ' gives isFree True and 15.5 gives False.
        Dim mRequestBody As New UpdateMenuModifierPOCORequest() With {
            .merchantID = mDr("GrabMartStoreID").ToString(),
            .field = "MODIFIER",
            .id = dr("AcGrabMartModifierItemID").ToString(),
            .price = Convert.ToSingle(dr("ModifierItemPrice")),
            .name = dr("AcGrabMartModifierItemName").ToString(),
            .availableStatus = dr("AcGrabMartModifierItemAvailableStatus").ToString(),
            .isFree = Not (Convert.ToSingle(dr("ModifierItemPrice")) > 0)
        }
        Return mRequestBody
    End Function

    ''' <summary>
    ''' Produces the same per-weekday structure as BuildWorkingHour, from the same query and with
    ''' the same grouping rules; see that method for how rows become periods.
    ''' </summary>
    Public Function BuildAdvancedPricings(campaignMID As String, conn As SqlClient.SqlConnection) As CampaignWorkingHour

        ' ===============================
        ' Load ALL promo days for this campaign
        ' ===============================
        Dim mSql As String =
"SELECT CampaignDayCode, CampaignStartTime, CampaignEndTime, IsPromoDay " &
"FROM dbo.AcGrabMartCampaignMDay " &
"WHERE AcGrabMartCampaignMID = @MID " &
  "AND IsPromoDay = 'Y' " &
"ORDER BY CampaignDayCode, CampaignStartTime;"

        Dim mDt As New DataTable
        Using da As New SqlClient.SqlDataAdapter(mSql, conn)
            da.SelectCommand.Parameters.AddWithValue("MID", campaignMID)
            da.Fill(mDt)
        End Using

        ' ===============================
        ' Build: dayCode -> List(Of CampaignPeriod_Internal)
        ' ===============================
        Dim hfd As New Dictionary(Of String, List(Of CampaignPeriod_Internal))(StringComparer.OrdinalIgnoreCase)

        For Each r As DataRow In mDt.Rows
            Dim d As String = CStr(r("CampaignDayCode")) ' sun/mon/...
            Dim st As DateTime = CDate(r("CampaignStartTime"))
            Dim et As DateTime = CDate(r("CampaignEndTime"))

            Dim period As New CampaignPeriod_Internal() With {
            .startTime = st.ToString("HH:mm"),
            .endTime = et.ToString("HH:mm")
        }

            If Not hfd.ContainsKey(d) Then
                hfd(d) = New List(Of CampaignPeriod_Internal)()
            End If
            hfd(d).Add(period)
        Next

        ' ===============================
        ' Create helper func (ปลอดภัย ไม่ crash ถ้าใครถาม open เช่น sun)
        ' ===============================
        Dim createDay =
        Function(dayCode As String) As CampaignPeriod
            Dim p As List(Of CampaignPeriod_Internal) = Nothing
            If hfd.TryGetValue(dayCode, p) AndAlso p IsNot Nothing AndAlso p.Count > 0 Then
                Return New CampaignPeriod() With {
                .periods = p.ToArray()
            }
            End If
            Return Nothing
        End Function

        ' ===============================
        ' Build workingHour
        ' ===============================
        Dim workingHour As New CampaignWorkingHour() With {
        .sun = createDay("sun"),
        .mon = createDay("mon"),
        .tue = createDay("tue"),
        .wed = createDay("wed"),
        .thu = createDay("thu"),
        .fri = createDay("fri"),
        .sat = createDay("sat")
    }

        Return workingHour

    End Function

    Public Function BuildUpdateCampaignBody(dr As DataRow, myConnection As SqlConnection) As UpdateCampaignPOCORequest
        ' Both values are taken as DateTime through implicit conversion, so these columns must
        ' hold date values.
        Dim mStartDateTime As DateTime = dr("CampaignStartDateTime")
        Dim mEndDateTime As DateTime = dr("CampaignEndDateTime")

        ' ToUniversalTime treats a DateTime of Unspecified kind as local time, so on a machine at
        ' UTC+8 a start of 09:00 is written as 01:00:00.000Z.
        Dim isoStartTime As String = mStartDateTime.ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ss.fffZ")
        Dim isoEndTime As String = mEndDateTime.ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ss.fffZ")

        ' The weekday windows come from the campaign's own day rows, not from this row.
        Dim workingHour = BuildWorkingHour(dr("AcGrabMartCampaignMID").ToString(), myConnection)

        Dim mSqlP As String = "SELECT GrabMartStoreID FROM dbo.AcGrabMartStore2LocationAs WHERE AcGrabMartStoreID = @MID;"

        Dim mDt As New DataTable
        Using da As New SqlClient.SqlDataAdapter(mSqlP, myConnection)
            da.SelectCommand.Parameters.AddWithValue("MID", dr("AcGrabMartStoreID"))
            da.Fill(mDt)
        End Using
        Dim mDr = mDt.Rows(0)

        ' Both quota fields are copied from the row as they are, with no null handling.
        Dim quotas As New CampaignQuota() With {
          .totalCount = dr("CampaignMaxLimit"),
          .totalCountPerUser = dr("CampaignMaxPerUser")
        }

        Dim conditions As New CampaignCondition() With {
            .startTime = isoStartTime,
            .endTime = isoEndTime,
            .eaterType = If(dr("IsAllBuyerEntitled") = "Y", "all", "new"),
            .minBasketAmount = If(IsDBNull(dr("MinAmount")), 0, Convert.ToSingle(dr("MinAmount"))),
            .bundleQuantity = dr("BundleQty"),
            .workingHour = workingHour
        }

        Dim discType As String = dr("CampaignDiscountType")
        Dim scopeType As String = GrabMartConstantClasses.NormaliseScopeType(Convert.ToString(dr("CampaignDiscountScopeType")))
        ' Scope IDs are fetched only for item or category scopes; any other scope type yields an
        ' empty array and no query.
        Dim objectIDs As String() = BuildObjectIDs(scopeType, dr("AcGrabMartCampaignMID").ToString(), myConnection)

        Dim scope As New CampaignScope() With {.type = scopeType}
        ' An empty ID list leaves objectIDs unassigned, so a scope with no matched objects sends
        ' only its type.
        If objectIDs IsNot Nothing AndAlso objectIDs.Length > 0 Then
            scope.objectIDs = objectIDs
        End If

        ' NzSng returns Nothing for a missing or null column, so value or cap can stay unset
        ' instead of becoming 0.
        Dim discount As New CampaignDiscount() With {
            .type = discType,
            .value = NzSng(dr, "CampaignDiscountValue"),
            .cap = NzSng(dr, "CampaignDiscountCap"),
            .scope = scope
        }


        Dim customTag As String = Nothing
        ' Optional: custom tag
        If dr("CampaignCustomTag").ToString.ToUpper = "Y" Then
            customTag = dr("CampaignCustomTagValue")
        End If

        Return New UpdateCampaignPOCORequest() With {
                        .merchantID = mDr("GrabMartStoreID").ToString(),
                        .name = CStr(dr("AcGrabMartCampaignMDesc")),
                        .quotas = quotas,
                        .conditions = conditions,
                        .discount = discount,
                        .customTag = customTag
        }


    End Function


    ''' <summary>
    ''' Builds the create request from the same row layout and the same steps as the update builder;
    ''' only the returned request type differs.
    ''' </summary>
    Public Function BuildCreateCampaignBody(dr As DataRow, myConnection As SqlConnection) As CreateCampaignPOCORequest
        Dim mStartDateTime As DateTime = dr("CampaignStartDateTime")
        Dim mEndDateTime As DateTime = dr("CampaignEndDateTime")

        Dim isoStartTime As String = mStartDateTime.ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ss.fffZ")
        Dim isoEndTime As String = mEndDateTime.ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ss.fffZ")

        Dim workingHour = BuildWorkingHour(dr("AcGrabMartCampaignMID").ToString(), myConnection)

        Dim mSqlP As String = "SELECT GrabMartStoreID FROM dbo.AcGrabMartStore2LocationAs WHERE AcGrabMartStoreID = @MID;"

        Dim mDt As New DataTable
        Using da As New SqlClient.SqlDataAdapter(mSqlP, myConnection)
            da.SelectCommand.Parameters.AddWithValue("MID", dr("AcGrabMartStoreID"))
            da.Fill(mDt)
        End Using
        Dim mDr = mDt.Rows(0)

        Dim quotas As New CampaignQuota() With {
            .totalCount = dr("CampaignMaxLimit"),
            .totalCountPerUser = dr("CampaignMaxPerUser")
        }

        Dim conditions As New CampaignCondition() With {
            .startTime = isoStartTime,
            .endTime = isoEndTime,
            .eaterType = If(dr("IsAllBuyerEntitled") = "Y", "all", "new"),
            .minBasketAmount = If(IsDBNull(dr("MinAmount")), 0, Convert.ToSingle(dr("MinAmount"))),
            .bundleQuantity = dr("BundleQty"),
            .workingHour = workingHour
        }

        Dim discType As String = dr("CampaignDiscountType")
        Dim scopeType As String = GrabMartConstantClasses.NormaliseScopeType(Convert.ToString(dr("CampaignDiscountScopeType")))
        Dim objectIDs As String() = BuildObjectIDs(scopeType, dr("AcGrabMartCampaignMID").ToString(), myConnection)

        Dim scope As New CampaignScope() With {.type = scopeType}
        If objectIDs IsNot Nothing AndAlso objectIDs.Length > 0 Then
            scope.objectIDs = objectIDs
        End If

        Dim discount As New CampaignDiscount() With {
            .type = discType,
            .value = NzSng(dr, "CampaignDiscountValue"),
            .cap = NzSng(dr, "CampaignDiscountCap"),
            .scope = scope
        }


        Dim customTag As String = Nothing
        ' Optional: custom tag
        If dr("CampaignCustomTag").ToString.ToUpper = "Y" Then
            customTag = dr("CampaignCustomTagValue")
        End If

        Return New CreateCampaignPOCORequest() With {
            .merchantID = mDr("GrabMartStoreID").ToString(),
            .name = CStr(dr("AcGrabMartCampaignMDesc")),
            .quotas = quotas,
            .conditions = conditions,
            .discount = discount,
            .customTag = customTag
        }


    End Function

    ''' <summary>
    ''' Loads the campaign's promo-day rows and groups them into per-weekday period lists, one slot
    ''' for each of sun through sat.
    ''' </summary>
    Public Function BuildWorkingHour(campaignMID As String, conn As SqlClient.SqlConnection) As CampaignWorkingHour

        ' ===============================
        ' Load ALL promo days for this campaign
        ' ===============================
        Dim mSql As String =
   "SELECT CampaignDayCode, CampaignStartTime, CampaignEndTime, IsPromoDay " &
   "FROM dbo.AcGrabMartCampaignMDay " &
   "WHERE AcGrabMartCampaignMID = @MID " &
     "AND IsPromoDay = 'Y' " &
   "ORDER BY CampaignDayCode, CampaignStartTime;"

        Dim mDt As New DataTable
        Using da As New SqlClient.SqlDataAdapter(mSql, conn)
            da.SelectCommand.Parameters.AddWithValue("MID", campaignMID)
            da.Fill(mDt)
        End Using

        ' ===============================
        ' Build: dayCode -> List(Of CampaignPeriod_Internal)
        ' ===============================
        Dim hfd As New Dictionary(Of String, List(Of CampaignPeriod_Internal))(StringComparer.OrdinalIgnoreCase)

        ' Each day can have several windows; for example mon 10:00-12:00 and mon 17:00-19:00
        ' become two periods under mon.
        For Each r As DataRow In mDt.Rows
            Dim d As String = CStr(r("CampaignDayCode")) ' sun/mon/...
            Dim st As DateTime = CDate(r("CampaignStartTime"))
            Dim et As DateTime = CDate(r("CampaignEndTime"))

            ' Only the time of day is kept, in 24-hour form, so 2:30 PM becomes "14:30" and the
            ' date part is dropped.
            Dim period As New CampaignPeriod_Internal() With {
               .startTime = st.ToString("HH:mm"),
               .endTime = et.ToString("HH:mm")
           }

            ' The first row for a day creates its list; later rows for that day append to it in
            ' query order.
            If Not hfd.ContainsKey(d) Then
                hfd(d) = New List(Of CampaignPeriod_Internal)()
            End If
            hfd(d).Add(period)
        Next

        ' ===============================
        ' Create helper func (ปลอดภัย ไม่ crash ถ้าใครถาม open เช่น sun)
        ' ===============================
        Dim createDay =
           Function(dayCode As String) As CampaignPeriod
               Dim p As List(Of CampaignPeriod_Internal) = Nothing
               If hfd.TryGetValue(dayCode, p) AndAlso p IsNot Nothing AndAlso p.Count > 0 Then
                   Return New CampaignPeriod() With {
                       .periods = p.ToArray()
                   }
               End If
               Return Nothing
           End Function

        ' ===============================
        ' Build workingHour
        ' ===============================
        Dim workingHour As New CampaignWorkingHour() With {
           .sun = createDay("sun"),
           .mon = createDay("mon"),
           .tue = createDay("tue"),
           .wed = createDay("wed"),
           .thu = createDay("thu"),
           .fri = createDay("fri"),
           .sat = createDay("sat")
       }

        Return workingHour
    End Function

    ''' <summary>
    ''' Returns the GrabMart object IDs for a campaign's discount scope, as a list of non-empty
    ''' strings that may be empty.
    ''' </summary>
    Public Function BuildObjectIDs(ScopeType As String, campaignMID As String, myConnection As SqlConnection) As String()
        Dim ids As String()
        Dim mSqlP As String
        ' Matching is case-insensitive and accepts both "item" and "items" for the item scope.
        Select Case Convert.ToString(ScopeType).ToLowerInvariant()
            Case "items", "item"
                ' The first branch takes plan-category-item IDs stored directly on scope rows. The
                ' second resolves rows that carry only an item ID through active
                ' plan-category-item rows. UNION removes duplicates between the two branches.
                mSqlP =
"SELECT si.AcGrabMartSellingTimePlanCategoryItemAsID AS ObjectID " &
"FROM dbo.AcGrabMartCampaignScopeItem si " &
"WHERE si.AcGrabMartCampaignMID = @MID " &
"  AND si.AcGrabMartSellingTimePlanCategoryItemAsID IS NOT NULL " &
"UNION " &
"SELECT sci.AcGrabMartSellingTimePlanCategoryItemAsID AS ObjectID " &
"FROM dbo.AcGrabMartCampaignScopeItem si " &
"JOIN dbo.AcGrabMartSellingTimePlanCategoryItemAs sci " &
"  ON sci.AcGrabMartItemID = si.AcGrabMartItemID " &
"WHERE si.AcGrabMartCampaignMID = @MID " &
"  AND si.AcGrabMartSellingTimePlanCategoryItemAsID IS NULL " &
"  AND si.AcGrabMartItemID IS NOT NULL " &
"  AND sci.IsActive = 'Y' " &
"ORDER BY ObjectID;"

            Case "category"
                ' For a category scope each category ID appears once, however many scope rows
                ' share it.
                mSqlP =
"SELECT DISTINCT [AcGrabMartCategoryID] AS ObjectID " &
"FROM dbo.AcGrabMartCampaignScopeItem " &
"WHERE AcGrabMartCampaignMID = @MID " &
"ORDER BY [AcGrabMartCategoryID];"
            Case Else
                ' Unknown scope types return at once without touching the database.
                Return New String() {}
        End Select

        Dim mDt As New DataTable
        Using da As New SqlDataAdapter(mSqlP, myConnection)
            da.SelectCommand.Parameters.AddWithValue("MID", campaignMID)
            da.Fill(mDt)
        End Using

        Dim lst As New List(Of String)()
        For Each r As DataRow In mDt.Rows
            ' Null and empty IDs are skipped, so the array can be shorter than the query result.
            If Not IsDBNull(r("ObjectID")) Then
                Dim s As String = Convert.ToString(r("ObjectID"))
                If Not String.IsNullOrEmpty(s) Then lst.Add(s)
            End If
        Next

        Return lst.ToArray()
    End Function

    ' ===== Convenience null-safe converters (optional) =====
    Public Function NzInt(dr As DataRow, col As String) As Integer?
        If dr.IsNull(col) Then Return Nothing
        Return Convert.ToInt32(dr(col))
    End Function

    Public Function NzDec(dr As DataRow, col As String) As Decimal?
        If dr.IsNull(col) Then Return Nothing
        Return Convert.ToDecimal(dr(col))
    End Function

    Public Function NzSng(dr As DataRow, col As String) As Single?
        ' A missing column and a null value are treated alike, so callers can ask for optional
        ' columns without checking the schema.
        If dr.Table.Columns.Contains(col) = False OrElse dr.IsNull(col) Then
            Return Nothing
        End If
        Return Convert.ToSingle(dr(col))
    End Function

    Public Function NzStr(dr As DataRow, col As String) As String
        If dr.IsNull(col) Then Return Nothing
        ' Trimming first means whitespace-only text also returns Nothing, and "  ab " returns
        ' "ab".
        Dim s As String = Convert.ToString(dr(col)).Trim()
        Return If(s = "", Nothing, s)
    End Function


    ''' <summary>
    ''' Returns the UTC offset of the Windows time zone with this ID for the given moment, which is
    ''' +08:00.
    ''' </summary>
    Public Function MytOffset(dt As DateTime) As TimeSpan
        Return TimeZoneInfo.FindSystemTimeZoneById("Singapore Standard Time") _
                           .GetUtcOffset(dt)
    End Function

    ' ---- JToken helpers ----
    Public Function JTStr(j As JToken, ParamArray paths() As String) As String
        For Each p In paths
            ' Passing False makes SelectToken return Nothing for a path that matches nothing, so
            ' the loop can go on to the next path.
            Dim t = j.SelectToken(p, False)
            If t IsNot Nothing AndAlso t.Type <> JTokenType.Null Then
                Return CStr(t)
            End If
        Next
        Return Nothing
    End Function

    Public Function JTDate(j As JToken, ParamArray paths() As String) As Date?
        ' If no path gives a value, the string is Nothing and TryParse fails, so the result is
        ' Nothing; otherwise parsing follows the current culture.
        Dim s = JTStr(j, paths)
        Dim d As Date
        If Date.TryParse(s, d) Then Return d
        Return Nothing
    End Function


End Class
