Imports System.Net
Imports ValbeRo.CalteVanERP.POCO
Imports Newtonsoft.Json

Namespace CalteVanERP.Request

    ''' <summary>
    ''' Creates a purchase order with a POST of the order JSON to "/purchase_order".
    ''' </summary>
    Public Class AddPurchaseOrderRequest
        Inherits CalteVanERPRequestBase

        Private Const REQUEST_URL As String = "/purchase_order"
        Public Sub New(baseUrl As String, AccessToken As String, CalteVanERPDebug As CalteVanERP_RequestDebugInfo)
            MyBase.New(baseUrl, AccessToken, CalteVanERPDebug)
        End Sub

        ''' <summary>
        ''' An error status still carries the service's JSON reply, which is read like a success;
        ''' a failure without a reply reaches the caller as a WebException.
        ''' </summary>
        Public Function DoRequest(AddPurchaseOrderRequestParam As AddPurchaseOrder_RequestParam) As AddPurchaseOrder_ResponseParam
            Dim ret As AddPurchaseOrder_ResponseParam = Nothing

            Using wc As New WebClient()
                ' Set Request Header
                SetDefaultHeader(wc)

                ' Set Request URL
                Dim RequestUrl As String = BaseUrl & REQUEST_URL
                CalteVanERPDebug.RequestUrl = RequestUrl

                ' Set Request JSON
                Dim RequestJson As String = JsonConvert.SerializeObject(AddPurchaseOrderRequestParam)
                CalteVanERPDebug.LastRequestJson = RequestJson

                ' Do Request
                Dim responseStr As String
                Try
                    responseStr = wc.UploadString(RequestUrl, "POST", RequestJson)
                Catch ex As WebException When ex.Response IsNot Nothing
                    Using reader As New IO.StreamReader(ex.Response.GetResponseStream())
                        responseStr = reader.ReadToEnd()
                    End Using
                End Try
                CalteVanERPDebug.LastResponseJson = responseStr

                ret = DoJsonDeserialize(Of AddPurchaseOrder_ResponseParam)(responseStr)
            End Using

            Return ret
        End Function

    End Class

End Namespace
