' Downloads products for every active CalteVan ERP store that is flagged for automatic product
' download, handling one store at a time. For each store it fetches the pages of the product list,
' collects each product ID, and sets the master progress bar's maximum to the total count. It then
' awaits a helper that downloads and saves those products while reporting progress. An exception
' for one store is recorded as a message line and the loop moves on to the next store.
Imports System.Net.Http
Imports System.Text
Imports DevExpress.Office.Utils
Imports DevExpress.XtraEditors
Imports ValbeRo.SmartSyncManager
Imports ValbeRo.SmartSyncManager.MessageHelper
Imports ValbeRo.SmartSyncManager.ProcessHelper
Imports ValbeRo.CalteVanERP
Imports ValbeRo.CalteVanERP.POCO
Partial Public Class SmartSyncManager


#Region "3. CalteVan ERP"

#Region "3.1 Products"

    ''' <summary>
    ''' Returns the text gathered in sb, which includes the message of any exception raised while a
    ''' store was processed.
    ''' </summary>
    Public Async Function DoProcess_Download_CalteVanERP_Products(ByVal paramConnection As SqlClient.SqlConnection) As Task(Of String)
        Dim tbl As New DataTable
        Using da As New SqlClient.SqlDataAdapter _
        ("SELECT * FROM AcCalteVanERPStore " _
         & "WHERE IsActive = 'Y' AND AcCalteVanERPStoreID IS NOT NULL AND IsAutoDownloadProducts = 'Y'", paramConnection)
            da.Fill(tbl)
            Application.DoEvents()
        End Using

        Dim i As Integer = 0
        Dim sb As New StringBuilder
        While i < tbl.Rows.Count
            Dim dr As DataRow = tbl.Rows(i)
            Dim store As New SmartCalteVanERPStore(dr)
            Dim sgManager = New CalteVanERP.SmartCalteVanERPManager(store, paramConnection)
            Dim sgHelper As New SmartCalteVanERPHelper(sgManager, lblProgress, pbarMaster)

            Try
                Dim arrResult As New List(Of GetProductList_ResponseParam)
                arrResult = sgHelper.GetCalteVanERPProductList(store)
                Dim totalCount As Integer = 0
                Dim arrProductID As New List(Of String)
                For Each theResponse In arrResult
                    ' Pages that are null or have no response are skipped, so they add nothing to
                    ' the count or the ID list.
                    If theResponse Is Nothing Then Continue For
                    If theResponse.response Is Nothing Then Continue For
                    ' Counts are summed across pages, so pages of 50 and 20 products give the bar
                    ' a maximum of 70.
                    totalCount += theResponse.response.product_list.Length
                    For Each theProduct In theResponse.response.product_list
                        arrProductID.Add(theProduct.product_id)
                    Next
                Next


                pbarMaster.Properties.Maximum = totalCount
                Application.DoEvents()
                ' Progress(Of T) captures the current synchronization context, so this callback
                ' runs on the UI thread.
                Dim progress As New Progress(Of Integer)(Sub(percent)
                                                             pbarMaster.Position = percent
                                                             Application.DoEvents()
                                                         End Sub)

                Dim arrResultSku = Await sgHelper.DownloadAndSaveProductByIDListAsync(store, arrProductID, progress, paramConnection, sb)


            Catch ex As Exception
                sb.AppendLine(ex.Message)
            End Try

            i += 1
        End While

        Return sb.ToString
    End Function

#End Region


#End Region

End Class
