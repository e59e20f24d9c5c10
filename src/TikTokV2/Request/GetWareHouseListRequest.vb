' Lists the shop's warehouses with a signed GET. The signature covers app_key, shop_cipher and
' timestamp, and because there is no body, Nothing is passed to GenerateSignature. The caller's
' request object supplies app_key and shop_cipher and gets the timestamp and sign written back
' into it. On an HTTP error with a body, the text is shown in a modal message box and Nothing is
' returned. A WebException with no response is swallowed and also yields Nothing.
Imports System.IO
Imports System.Net
Imports BoostApiSDK.Core
Imports BoostApiSDK.Core.Signer
Imports ValbeRo.TikTokV2.POCO

Namespace TikTokV2.Request
    Public Class GetWareHouseListRequest
        Inherits TikTokRequestBaseV2

        Sub New(baseUrl As String, MyStore As SmartTikTokStoreV2, CalteVanERPDebug As TikTok_RequestDebugInfo)
            MyBase.New(baseUrl, MyStore, CalteVanERPDebug)
        End Sub

        Private Const REQUEST_URL As String = "/logistics/202309/warehouses"

        Public Function DoRequest(paramAccessToken As GetWareHouseList_RequestParam) As GetWareHouseList_ResponseParam
            Dim respObject As GetWareHouseList_ResponseParam = Nothing

            Try
                Using wb As WebClient = New WebClient()
                    SetDefaultHeader(wb)

                    Dim st As Dictionary(Of String, String) = New Dictionary(Of String, String)() From {
                        {"app_key", paramAccessToken.app_key},
                        {"shop_cipher", paramAccessToken.shop_cipher},
                        {"timestamp", UnixTime}
                    }

                    ' Nothing is passed as the body argument because a GET sends none, so the
                    ' signature rests only on the path and these three query values.
                    Dim sign As String = GenerateSignature(REQUEST_URL, st, Nothing)

                    paramAccessToken.timestamp = UnixTime
                    paramAccessToken.sign = sign

                    Dim query As String = String.Format("?app_key={0}&timestamp={1}&sign={2}&shop_cipher={3}",
                                                 paramAccessToken.app_key, paramAccessToken.timestamp, paramAccessToken.sign, paramAccessToken.shop_cipher)
                    Dim url As String = BaseUrl + REQUEST_URL + query

                    TikTokDebug.RequestUrl = (url)

                    ' This is serialized for TikTokDebug only, and it includes the sign and
                    ' timestamp that were just written.
                    Dim jsPayloadStr As String = DoJsonSerialize(paramAccessToken)
                    TikTokDebug.LastRequestJson = (jsPayloadStr)

                    Dim jsResultString As String = wb.DownloadString(url)
                    TikTokDebug.LastResponseJson = (jsResultString)

                    respObject = DoJsonDeserialize(Of GetWareHouseList_ResponseParam)(jsResultString)
                End Using
            Catch ex As WebException
                If ex.Response IsNot Nothing Then
                    Using stream As Stream = ex.Response.GetResponseStream()
                        Using sr As StreamReader = New StreamReader(stream)
                            Dim strM As String = sr.ReadToEnd()
                            ' This needs a Windows Forms context: it shows the raw error body to
                            ' the user and waits for the dialog to close before the body is
                            ' recorded.
                            MessageBox.Show(strM, "Error retrieve warehousee list", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            TikTokDebug.LastResponseJson = (strM)
                        End Using
                    End Using
                End If
            End Try

            Return respObject
        End Function
    End Class

End Namespace
