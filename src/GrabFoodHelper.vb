' Builds the request body for creating a GrabFood campaign from one campaign DataRow, reading the
' related rows through the supplied SqlConnection. BuildCreateCampaignBody drives the work: it
' converts the campaign window to UTC ISO strings, calls BuildWorkingHour for the per-day promo
' periods, looks up the merchant store id, and calls BuildObjectIDs to fill the discount scope.
' The Nz helpers turn missing columns and DBNull into Nothing so that optional fields fall back to
' defaults or stay unset. Each query fills through SqlDataAdapter, which opens a closed connection
' and closes it again afterwards.
Imports System.Data
Imports System.Data.SqlClient
Imports SmartGrabFoodAPI.POCO

Public Class GrabFoodHelper

    Public Function BuildCreateCampaignBody(dr As DataRow, myConnection As SqlConnection) As CreateCampaignRequestBody

        Dim startDateTime = CDate(dr("CampaignStartDateTime"))
        Dim endDateTime = CDate(dr("CampaignEndDateTime"))
        ' ToUniversalTime treats an Unspecified-kind value as local time, so a local 09:30 in a
        ' UTC+8 zone is written as "...T01:30:00.000Z".
        Dim startTimeISOString = startDateTime.ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ss.fffZ")
        Dim endTimeISOString = endDateTime.ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ss.fffZ")

        ' Working hours are keyed by the campaign master id, not by the store id.
        Dim whBody = BuildWorkingHour(dr("AcGrabFoodCampaignMID").ToString(), myConnection)

        Dim sql = "SELECT GrabFoodStoreID FROM dbo.AcGrabFoodStore2LocationAs WHERE AcGrabFoodStoreID = @MID;"
        Dim dt As New DataTable
        Using da As New SqlDataAdapter(sql, myConnection)
            da.SelectCommand.Parameters.AddWithValue("MID", dr("AcGrabFoodStoreID"))
            da.Fill(dt)
        End Using
        ' The merchant id is required, so a missing mapping stops the build here; if several rows
        ' match, only the first one is used.
        If dt.Rows.Count = 0 Then
            Throw New InvalidOperationException($"No AcGrabFoodStore2LocationAs row for store '{Convert.ToString(dr("AcGrabFoodStoreID"))}', so the campaign has no merchant id to push to.")
        End If
        Dim dt0 = dt.Rows(0)


        ' A missing or null limit becomes 0.
        Dim quotaBody As New CampaignQuota With {
            .totalCount = NzInt(dr, "CampaignMaxLimit").GetValueOrDefault(0),
            .totalCountPerUser = NzInt(dr, "CampaignMaxPerUser").GetValueOrDefault(0)
        }

        Dim conditionsBody As New CampaignCondition With {
            .startTime = startTimeISOString,
            .endTime = endTimeISOString,
            .eaterType = If(Convert.ToString(dr("IsAllBuyerEntitled")) = "Y", "all", "new"),
            .minBasketAmount = If(IsDBNull(dr("MinAmount")), 0.0F, Convert.ToSingle(dr("MinAmount"))),
            .bundleQuantity = NzInt(dr, "BundleQty").GetValueOrDefault(0),
            .workingHour = whBody
        }

        Dim discountType = CampaignConstants.NormaliseDiscountType(Convert.ToString(dr("CampaignDiscountType")))
        Dim scopeType = CampaignConstants.NormaliseScopeType(Convert.ToString(dr("CampaignDiscountScopeType")))

        Dim scopeBody As New CampaignScope With {.type = scopeType}
        ' objectIDs is assigned only when the list is non-empty; otherwise the property keeps its
        ' default.
        Dim objectIDs As String() = BuildObjectIDs(scopeType, CStr(dr("AcGrabFoodCampaignMID").ToString()), myConnection)
        If objectIDs IsNot Nothing AndAlso objectIDs.Length > 0 Then
            scopeBody.objectIDs = objectIDs
        End If

        Dim discountBody As New CampaignDiscount With {
            .type = discountType,
            .value = NzSng(dr, "CampaignDiscountValue"),
            .cap = NzSng(dr, "CampaignDiscountCap"),
            .scope = scopeBody
        }

        Dim discTag As String = Nothing
        ' The check ignores case; the tag value is trimmed, and a blank value leaves customTag as
        ' Nothing.
        If Convert.ToString(dr("CampaignCustomTag")).ToUpper = "Y" Then
            discTag = NzStr(dr, "CampaignCustomTagValue")
        End If

        Return New CreateCampaignRequestBody With {
                .merchantID = dt0("GrabFoodStoreID").ToString,
                .name = Convert.ToString(dr("AcGrabFoodCampaignMDesc")),
                .quotas = quotaBody,
                .conditions = conditionsBody,
                .discount = discountBody,
                .customTag = discTag}
    End Function


    ''' <summary>
    ''' Reads this campaign's promo-day rows and groups their time ranges by day code into a
    ''' seven-day model.
    ''' </summary>
    Public Function BuildWorkingHour(campaignMID As String, conn As SqlConnection) As CampaignWorkingHour
        ' Grab the period
        Dim sql = "SELECT CampaignDayCode, CampaignStartTime, CampaignEndTime, IsPromoDay " &
                  "FROM dbo.AcGrabFoodCampaignMDay " &
                  "WHERE AcGrabFoodCampaignMID = @MID " &
                  "AND IsPromoDay = 'Y' " &
                  "ORDER BY CampaignDayCode, CampaignStartTime;"

        Dim dt As New DataTable()
        Using da As New SqlDataAdapter(sql, conn)
            da.SelectCommand.Parameters.AddWithValue("MID", campaignMID)
            da.Fill(dt)
        End Using

        ' Loop rows into dictionary of lists
        Dim periodsByDay As New Dictionary(Of String, List(Of CampaignPeriod_Internal))(StringComparer.OrdinalIgnoreCase)

        For Each drx As DataRow In dt.Rows
            Dim dayCode = Convert.ToString(drx("CampaignDayCode"))
            ' Only the time of day is kept, in 24-hour form with seconds dropped; for example,
            ' 14:05:30 becomes "14:05".
            Dim st = CDate(drx("CampaignStartTime"))
            Dim et = CDate(drx("CampaignEndTime"))

            Dim p As New CampaignPeriod_Internal With {
            .startTime = st.ToString("HH:mm"),
            .endTime = et.ToString("HH:mm")
        }

            If Not periodsByDay.ContainsKey(dayCode) Then
                periodsByDay(dayCode) = New List(Of CampaignPeriod_Internal)
            End If
            ' Because of the ORDER BY, each day's periods are in ascending start order;
            ' overlapping ranges are not merged.
            periodsByDay(dayCode).Add(p)
        Next

        ' Map to WorkingHour model
        Dim BuildDay As Func(Of String, CampaignPeriod) =
        Function(dayCode As String) As CampaignPeriod
            ' A day with no rows maps to Nothing rather than an empty array, and day codes outside
            ' the seven looked up below are ignored.
            Dim lst As List(Of CampaignPeriod_Internal) = Nothing
            If periodsByDay.TryGetValue(dayCode, lst) AndAlso lst IsNot Nothing AndAlso lst.Count > 0 Then
                Return New CampaignPeriod With {.periods = lst.ToArray()}
            End If
            Return Nothing
        End Function

        Return New CampaignWorkingHour() With {
            .sun = BuildDay("sun"),
            .mon = BuildDay("mon"),
            .tue = BuildDay("tue"),
            .wed = BuildDay("wed"),
            .thu = BuildDay("thu"),
            .fri = BuildDay("fri"),
            .sat = BuildDay("sat")
        }

    End Function

    ''' <summary>
    ''' Returns the id strings for the discount scope, with nulls and blanks removed; an empty array
    ''' means there is nothing to scope.
    ''' </summary>
    Public Function BuildObjectIDs(ScopeType As String, campaignMID As String, myConnection As SqlConnection) As String()
        ' returns a String array ideally; if no rows, return an empty array

        Dim sql As String

        Select Case Convert.ToString(ScopeType).ToLowerInvariant()

            ' The first branch takes explicit plan-item ids. The second resolves rows that have
            ' only an item id to their active plan-item ids. UNION removes any id that both
            ' branches produce.
            Case "items", "item"
                sql = "SELECT si.AcGrabFoodSellingTimePlanCategoryItemAsID AS ObjectID " &
                  "FROM dbo.AcGrabFoodCampaignScopeItem si " &
                  "WHERE si.AcGrabFoodCampaignMID = @MID   AND si.AcGrabFoodSellingTimePlanCategoryItemAsID IS NOT NULL " &
                  "UNION " &
                  "SELECT sci.AcGrabFoodSellingTimePlanCategoryItemAsID AS ObjectID " &
                  "FROM dbo.AcGrabFoodCampaignScopeItem si " &
                  "JOIN dbo.AcGrabFoodSellingTimePlanCategoryItemAs sci   ON sci.AcGrabFoodItemID = si.AcGrabFoodItemID " &
                  "WHERE si.AcGrabFoodCampaignMID = @MID   AND si.AcGrabFoodSellingTimePlanCategoryItemAsID IS NULL   AND si.AcGrabFoodItemID IS NOT NULL   AND sci.IsActive = 'Y' " &
                  "ORDER BY ObjectID;"

            ' Null category ids are dropped by the loop below.
            Case "category"
                sql = "SELECT DISTINCT [AcGrabFoodCategoryID] AS ObjectID " &
                  "FROM dbo.AcGrabFoodCampaignScopeItem " &
                  "WHERE AcGrabFoodCampaignMID = @MID " &
                  "ORDER BY [AcGrabFoodCategoryID];"
            Case Else

                ' Any other scope type skips the query entirely.
                Return New String() {}   ' unsupported scope → empty array

        End Select

        Dim dt As New DataTable()
        Using da As New SqlDataAdapter(sql, myConnection)
            da.SelectCommand.Parameters.AddWithValue("MID", campaignMID)
            da.Fill(dt)
        End Using

        Dim lst As New List(Of String)
        For Each r As DataRow In dt.Rows
            ' Null and empty values are skipped, so the array holds only usable ids.
            If Not IsDBNull(r("ObjectID")) Then
                Dim v = Convert.ToString(r("ObjectID"))
                If Not String.IsNullOrEmpty(v) Then lst.Add(v)
            End If
        Next
        Return lst.ToArray()

    End Function


    ''' <summary>
    ''' Returns Nothing when the column is absent or null. Convert.ToInt32 rounds to the nearest
    ''' even number, so 2.5 becomes 2, and it throws on non-numeric text.
    ''' </summary>
    Public Function NzInt(dr As DataRow, col As String) As Integer?
        If dr.Table.Columns.Contains(col) AndAlso Not dr.IsNull(col) Then
            Return Convert.ToInt32(dr(col))
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing when the column is absent or null, and throws if the value cannot be
    ''' converted to Single.
    ''' </summary>
    Public Function NzSng(dr As DataRow, col As String) As Single?
        If dr.Table.Columns.Contains(col) AndAlso Not dr.IsNull(col) Then
            Return Convert.ToSingle(dr(col))
        End If
        Return Nothing
    End Function

    Public Function NzStr(dr As DataRow, col As String) As String
        If dr.Table.Columns.Contains(col) AndAlso Not dr.IsNull(col) Then
            ' A whitespace-only value is trimmed to "" and returned as Nothing.
            Dim s = Convert.ToString(dr(col)).Trim()
            Return If(s = "", Nothing, s)
        End If
        Return Nothing
    End Function

End Class
