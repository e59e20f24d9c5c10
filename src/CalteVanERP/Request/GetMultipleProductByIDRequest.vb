Imports System.Net
Imports ValbeRo.CalteVanERP.POCO

Namespace CalteVanERP.Request

    ''' <summary>
    ''' Reads several products in one call: a GET with the product IDs joined by commas in the query.
    ''' </summary>
    Public Class GetMultipleProductByIDRequest
        Inherits CalteVanERPRequestBase

        Private Const REQUEST_URL As String = "/products/multiple"
        Public Sub New(baseUrl As String, AccessToken As String, CalteVanERPDebug As CalteVanERP_RequestDebugInfo)
            MyBase.New(baseUrl, AccessToken, CalteVanERPDebug)
        End Sub

        ''' <summary>
        ''' For example, the IDs 11 and 12 give BaseUrl plus "/products/multiple?product_ids=11,12".
        ''' </summary>
        Public Function DoRequest(productIdList As IEnumerable(Of String)) As GetMultipleProductByID_ResponseParam
            Dim ret As GetMultipleProductByID_ResponseParam = Nothing

            Using wc As New WebClient()
                ' Set Request Header
                SetDefaultHeader(wc)

                ' Set Request URL
                Dim RequestUrl As String = BaseUrl & REQUEST_URL & "?product_ids=" & String.Join(",", productIdList)
                CalteVanERPDebug.RequestUrl = RequestUrl

                ' Do Request
                Dim responseStr As String = wc.DownloadString(RequestUrl)
                CalteVanERPDebug.LastResponseJson = responseStr

                ret = DoJsonDeserialize(Of GetMultipleProductByID_ResponseParam)(responseStr)
                If ret IsNot Nothing Then ret.JSONResult = responseStr
            End Using

            Return ret
        End Function

    End Class

End Namespace
