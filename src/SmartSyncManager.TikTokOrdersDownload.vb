' Downloads TikTok orders for each store that AcTikTokStore marks as active and set to
' auto-download, using the caller's open connection. For each store it works out a start date,
' gets order list pages from the helper up to the sync time, and collects the order IDs. It then
' hands those IDs to the helper, which fetches the order details and saves them. If a store fails,
' the error is added to a shared log and the loop moves on to the next store. When the loop ends,
' the progress bar and label show completion and the log text is returned.
Imports System.Data.SqlClient
Imports System.Text

Partial Public Class SmartSyncManager

#Region "v2 TikTok Processes"

    Public Async Function DoProcess_Download_TikTok_Orders_Async(paramConnection As SqlConnection) As Task(Of String)
        Dim dtAcTiktokStore As DataTable
        ' Taken once before the loop, so every store uses the same end time for its download
        ' window.
        Dim dSyncDate As Date = Date.Now
        dtAcTiktokStore = New DataTable
        Using sda = New SqlDataAdapter("SELECT * FROM AcTikTokStore WHERE IsActive = 'Y' AND AcTikTokStoreID IS NOT NULL AND IsAutoDownloadOrders = 'Y'", paramConnection)
            sda.Fill(dtAcTiktokStore)
            Application.DoEvents()
        End Using

        Dim loggingStringBuilder As New StringBuilder
        For i = 0 To dtAcTiktokStore.Rows.Count - 1
            Dim drTikTokStore = dtAcTiktokStore.Rows(i)
            Dim smartTikTokStore = New SmartTikTokStoreV2(drTikTokStore)

            Dim nDaysBefore As Integer
            ' Negates the stored day count to get a backward offset: for example, 7 becomes -7, so
            ' the window starts at midnight seven days before today.
            nDaysBefore = Convert.ToInt32(drTikTokStore("TT_OrderDownloadFromDays") * -1)
            Dim dDateFromStore = Now.Date.AddDays(nDaysBefore)


            Dim SmartTikTok As New TikTokV2.SmartTikTokManagerV2(smartTikTokStore, paramConnection)
            ' The helper reports through this class's lblProgress and pbarMaster, so it shares the
            ' form's progress controls.
            Dim smartTikTokHelper = New SmartTikTokHelperV2(SmartTikTok, lblProgress, pbarMaster)
            Try
                ' Step 1) Download Order List via API
                Dim orderDetailList As New List(Of TikTokV2.POCO.GetOrderList_ResponseParam)
                orderDetailList = Await smartTikTokHelper.DownloadOrderbyDate(dDateFromStore, dSyncDate, loggingStringBuilder)
                ' IDs are gathered across all returned pages in the order received, and duplicates
                ' are not removed here.
                Dim OrderIDList As New List(Of String)
                For Each order In orderDetailList
                    ' A page with no data or no orders list adds no IDs and causes no error.
                    If order IsNot Nothing AndAlso order.data IsNot Nothing AndAlso order.data.orders IsNot Nothing Then
                        For Each item In order.data.orders
                            OrderIDList.Add(item.id)
                        Next
                    End If
                Next

                ' Step 2) Download Order Details via API and save to DB
                Await smartTikTokHelper.DownloadAndSaveOrdersAsync(smartTikTokStore, OrderIDList, loggingStringBuilder, paramConnection)
            Catch ex As Exception
                ' The message is appended to the shared builder, so the final returned text
                ' includes all store errors in loop order.
                loggingStringBuilder.AppendLine($"Error downloading orders from TikTok.{vbCrLf}{vbCrLf}{ex.Message}")
            End Try

            dDateFromStore = Now.Date.AddDays(-30)
        Next
        ' Sets the maximum to 100 before the position, so the bar shows as full whatever range the
        ' helper used.
        pbarMaster.Properties.Maximum = 100
        pbarMaster.Position = 100
        lblProgress.Text = "Process Completed"
        Application.DoEvents()
        Return loggingStringBuilder.ToString()
    End Function

#End Region

End Class
