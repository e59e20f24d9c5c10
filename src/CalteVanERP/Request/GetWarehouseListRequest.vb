' Retrieves one page of warehouses with a GET to /warehouses, passing page number and page size as
' query parameters, and deserializes the reply into the warehouse list response type. The URL and
' raw response are kept on the debug object; the values are not range-checked here, so a zero or
' negative page or limit is sent unchanged.
Imports System.Net
Imports ValbeRo.CalteVanERP.POCO

Namespace CalteVanERP.Request

    Public Class GetWarehouseListRequest
        Inherits CalteVanERPRequestBase

        Private Const REQUEST_URL As String = "/warehouses"
        Public Sub New(baseUrl As String, AccessToken As String, CalteVanERPDebug As CalteVanERP_RequestDebugInfo)
            MyBase.New(baseUrl, AccessToken, CalteVanERPDebug)
        End Sub

        ''' <summary>
        ''' Return all information about all warehouses associated with the account.
        ''' </summary>
        Public Function DoRequest(pageNumber As Integer, limitItemPerResponse As Integer) As GetWarehouseList_ResponseParam
            Dim ret As GetWarehouseList_ResponseParam = Nothing

            Using wc As New WebClient()
                ' Set Request Header
                SetDefaultHeader(wc)

                ' Set Request URL
                Dim RequestUrlSuffix As String = String.Format("?page={0}&limit={1}", pageNumber, limitItemPerResponse)
                ' Example: page 1 with limit 100 gives BaseUrl & "/warehouses?page=1&limit=100".
                Dim RequestUrl As String = BaseUrl & REQUEST_URL & RequestUrlSuffix
                CalteVanERPDebug.RequestUrl = RequestUrl

                ' Do Request
                Dim responseStr As String = wc.DownloadString(RequestUrl)
                CalteVanERPDebug.LastResponseJson = responseStr

                ret = DoJsonDeserialize(Of GetWarehouseList_ResponseParam)(responseStr)
            End Using

            Return ret
        End Function

    End Class

End Namespace
