' Fetches one page of products with a GET and returns the deserialized reply. When an optional
' filter object is given, every filter field is added to the query string, URL-encoded. A filter
' object that is not Nothing always sends all six keys, with empty values for fields that were not
' set. The update-date pair is added only when update_date_from has a value.
Option Explicit On
Imports System.Net
Namespace CalteVanERP.Request
    Public Class GetProductListRequest
        Inherits CalteVanERPRequestBase

        Private Const REQUEST_URL As String = "/products"

        Public Sub New(baseUrl As String, AccessToken As String,
                       CalteVanERPDebug As CalteVanERP_RequestDebugInfo)
            MyBase.New(baseUrl, AccessToken, CalteVanERPDebug)
        End Sub

        Public Function DoRequest(pageNumber As Integer, limitItemPerResponse As Integer,
                                  optionalParam As POCO.GetProductList_Optional_RequestParam) As POCO.GetProductList_ResponseParam
            DoRequest = Nothing
            Using myClient As New WebClient()
                'Default header for access token
                SetDefaultHeader(myClient)

                Dim pageNumberInt As Integer = pageNumber
                Dim limitItemPerResponseInt As Integer = limitItemPerResponse
                Dim price_from As String = String.Empty
                Dim price_to As String = String.Empty
                Dim product_type As String = String.Empty
                Dim name As String = String.Empty
                Dim sku As String = String.Empty
                Dim brand As String = String.Empty

                'Optional parameter
                If Not optionalParam Is Nothing Then
                    ' The nullable price bounds are unwrapped only when they hold a value, so an
                    ' unset bound becomes an empty string instead of raising on .Value.
                    price_from = If(optionalParam.price_from IsNot Nothing, optionalParam.price_from.Value.ToString(), String.Empty)
                    price_to = If(optionalParam.price_to IsNot Nothing, optionalParam.price_to.Value.ToString(), String.Empty)
                    ' The text fields are copied as they are and may be Nothing.
                    ' WebUtility.UrlEncode then returns Nothing, which String.Format writes as an
                    ' empty value.
                    product_type = optionalParam.product_type
                    name = optionalParam.name
                    sku = optionalParam.sku
                    brand = optionalParam.brand
                End If

                Dim paramString As String = String.Format("?page={0}&limit={1}", pageNumberInt, limitItemPerResponseInt)
                Dim optionalParameterString As String = String.Empty
                ' Example: page 1, limit 20 and only sku "A B" set gives
                ' "?page=1&limit=20&price_from=&price_to=&product_type=&name=&sku=A+B&brand=",
                ' because WebUtility.UrlEncode turns a space into "+".
                If Not optionalParam Is Nothing Then optionalParameterString = _
                    String.Format("&price_from={0}&price_to={1}&product_type={2}&name={3}&sku={4}&brand={5}",
                                  WebUtility.UrlEncode(price_from), WebUtility.UrlEncode(price_to),
                                  WebUtility.UrlEncode(product_type), WebUtility.UrlEncode(name),
                                  WebUtility.UrlEncode(sku), WebUtility.UrlEncode(brand))
                ' The update-date pair uses Uri.EscapeDataString, which writes a space as "%20",
                ' and sends update_date_to as an empty value when it is Nothing.
                If Not optionalParam Is Nothing AndAlso Not String.IsNullOrEmpty(optionalParam.update_date_from) Then optionalParameterString &=
                    String.Format("&update_date_from={0}&update_date_to={1}",
                                  Uri.EscapeDataString(optionalParam.update_date_from), Uri.EscapeDataString(If(optionalParam.update_date_to, String.Empty)))
                'Define the request Url
                Dim RequestUrl As String = BaseUrl & REQUEST_URL & paramString & optionalParameterString
                CalteVanERPDebug.RequestUrl = RequestUrl

                'Get the response 
                Dim JsonResult As String = myClient.DownloadString(RequestUrl)
                CalteVanERPDebug.LastResponseJson = JsonResult

                'Deserialize JSON
                Dim resultData As POCO.GetProductList_ResponseParam = DoJsonDeserialize(Of POCO.GetProductList_ResponseParam)(JsonResult)
                Return resultData

            End Using
        End Function
    End Class
End Namespace
