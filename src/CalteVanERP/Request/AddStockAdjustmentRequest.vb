' Sends a stock adjustment to the ERP: the parameter object is serialized to JSON and POSTed to
' the base URL plus /stock_adjustment, and the reply is deserialized into the matching response
' type. The URL, request JSON and response text are written to the debug object as each step runs.
Imports System.Net
Imports ValbeRo.CalteVanERP.POCO
Imports Newtonsoft.Json

Namespace CalteVanERP.Request

    Public Class AddStockAdjustmentRequest
        Inherits CalteVanERPRequestBase


        Private Const REQUEST_URL As String = "/stock_adjustment"
        Public Sub New(baseUrl As String, AccessToken As String, CalteVanERPDebug As CalteVanERP_RequestDebugInfo)
            MyBase.New(baseUrl, AccessToken, CalteVanERPDebug)
        End Sub

        Public Function DoRequest(AddStockAdjustmentRequestParam As AddStockAdjustment_RequestParam) As AddStockAdjustment_ResponseParam
            Dim ret As AddStockAdjustment_ResponseParam = Nothing
            ' Any exception inside this block, from the web call or from deserialization, is
            ' caught and dropped, so the caller receives Nothing and must check for it; the debug
            ' fields already written show how far the call got.
            Try
                Using wc As New WebClient()
                    ' Set Request Header
                    SetDefaultHeader(wc)

                    ' Set Request URL
                    Dim RequestUrl As String = BaseUrl & REQUEST_URL
                    CalteVanERPDebug.RequestUrl = RequestUrl

                    ' Set Request JSON 
                    Dim RequestJson As String = JsonConvert.SerializeObject(AddStockAdjustmentRequestParam)
                    CalteVanERPDebug.LastRequestJson = RequestJson

                    ' Do Request
                    Dim responseStr As String = wc.UploadString(RequestUrl, "POST", RequestJson)
                    CalteVanERPDebug.LastResponseJson = responseStr

                    ret = DoJsonDeserialize(Of AddStockAdjustment_ResponseParam)(responseStr)
                End Using

            Catch ex As Exception

            End Try
            Return ret
        End Function

    End Class

End Namespace
