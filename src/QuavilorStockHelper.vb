' Builds the stock balances to report to the OMS. It reads the active store setting for its
' AcStockUDGroup2ID, selects matching balances and turns each row into a QuavilorOMS_SH_Stock for
' SmartQuavilorOMSService.SendQuavilorStockQuantity.
Imports System.Data.SqlClient

Public Class QuavilorStockHelper
    Dim _SqlConnection As SqlConnection

    Public Sub New(conn As SqlConnection)
        _SqlConnection = conn
    End Sub

    Function GetQuavilorStockList() As QuavilorOMS.IQuavilorOMSStock()
        Dim OMSSetting As QuavilorOMS.AcQuavilorOMSStoreSetting = QuavilorOMS.AcQuavilorOMSStoreSetting.GetSettingFromDatabase(_SqlConnection)
        ' Rows need a non-empty OMS location, a balance of zero or more and an active item; IsNull
        ' on the group column lets an empty group setting match items with no group.
        Dim sql As String = "Select asbl.AcStockID , asbl.BalanceQuantity , asol.OMSLocation  from AcQuavilorOMSLocationAs asol 
  Join AcStockBalanceLocation asbl on asol.AcLocationID = asbl.AcLocationID 
  Join AcStockCompany asco on asbl.AcStockID = asco.AcStockID  
  where IsNull(asol.OMSLocation,'') <> '' and asbl.BalanceQuantity >= 0 and asco.StockIsActive = 'Y' and IsNull(asco.AcStockUDGroup2ID,'') = @AcStockUDGroup2ID"
        Dim groupID As String = OMSSetting.AcStockUDGroup2ID

        Dim da As New SqlDataAdapter(sql, _SqlConnection)
        da.SelectCommand.Parameters.AddWithValue("@AcStockUDGroup2ID", If(groupID, String.Empty))
        Dim dt As New DataTable
        da.Fill(dt)

        ' No matching rows give Nothing rather than an empty array.
        If dt.Rows.Count < 1 Then
            Return Nothing
        Else
            Dim result As New List(Of QuavilorOMS.QuavilorOMS_SH_Stock)

            For Each row As DataRow In dt.Rows
                Dim itm As New QuavilorOMS.QuavilorOMS_SH_Stock()
                Dim stockID = row("AcStockID").ToString()
                Dim bal = row("BalanceQuantity").ToString()
                Dim location = row("OMSLocation").ToString()

                itm.AcStockID = stockID
                ' The balance text is converted to Integer implicitly, so a fractional balance
                ' such as 2.5 becomes 2 by banker's rounding.
                itm.StockQuantity = bal
                itm.StorageLocation = location
                result.Add(itm)
            Next

            Return result.ToArray()
        End If
    End Function
End Class
