' Wraps QuavilorOMSAPIManager for fetching tokens, sending available stock and receiving a POS
' token. The constructor reads the active store setting once and builds the manager from its base
' URL, send system and access token, throwing if no active setting exists. GetAllTokens and the
' stock request builder read the setting again on each call for credentials, plant and send
' system. Each API call runs on a task and is waited on, so these methods block.
' SendQuavilorStockQuantity and ReceivePOSToken turn an unsuccessful response into a DataException
' carrying the response body held by QuavilorOMS_WebRequestInfo_Container.
Imports System.Data.SqlClient

Public Class SmartQuavilorOMSService
    Private _conn As SqlConnection
    Private _manager As QuavilorOMSAPI.QuavilorOMSAPIManager
    Public Sub New(currentConnection As SqlConnection)
        _conn = currentConnection
        Dim SettingFromDb = QuavilorOMS.AcQuavilorOMSStoreSetting.GetSettingFromDatabase(currentConnection)
        ' Failing here lets the methods below rely on a setting having existed when the service
        ' was built.
        If SettingFromDb Is Nothing Then Throw New DataException("AcQuavilorOMSStore setting empty. Can not proceed to do OMS task.")

        Dim url = SettingFromDb.BaseUrl
        Dim sendSystem = SettingFromDb.SendSystem
        Dim accessToken = SettingFromDb.AccessToken

        _manager = New QuavilorOMSAPI.QuavilorOMSAPIManager(url, sendSystem, accessToken)
    End Sub

    Function GetAllTokens() As QuavilorOMSAPI.POCO.GetAllTokens_Response
        ' Credentials are read fresh on each call, so changes to the table since construction are
        ' picked up.
        Dim init = QuavilorOMS.AcQuavilorOMSStoreSetting.GetSettingFromDatabase(_conn)

        ' Result blocks the caller, and a fault in the call surfaces as an AggregateException.
        Return Task.Run(Function() _manager.GetAllToken(init.OMSUsername, init.OMSPassword)).Result
    End Function

    Sub SendQuavilorStockQuantity(quavilorOMSStocks As QuavilorOMS.IQuavilorOMSStock())
        Dim postSendAvailableStock_RequestBody = GenerateSendAvailableStockRequest(quavilorOMSStocks)
        ' make request
        Dim response = Task.Run(Function() _manager.SendAvailableStock(postSendAvailableStock_RequestBody)).Result
        ' With a Nothing response, response?.IsRequestSuccess is Nothing and the comparison is not
        ' True, so only an explicit failure throws.
        If response?.IsRequestSuccess = False Then
            ' The body is taken from the shared container instance rather than from the response
            ' object.
            Dim json = QuavilorOMSAPI.QuavilorOMS_WebRequestInfo_Container.GetInstance().ResponseBody
            Throw New DataException($"Failed to send Quavilor Stock Quantity. Json Response: {json}")
        End If
    End Sub

    Function ReceivePOSToken(GalsaroAPIToken As String) As QuavilorOMSAPI.POCO.ReceivePOSToken_Response
        Dim result = Task.Run(Function() _manager.ReceivePOSToken(GalsaroAPIToken)).Result
        If result.IsRequestSuccess = False Then
            Dim json = QuavilorOMSAPI.QuavilorOMS_WebRequestInfo_Container.GetInstance().ResponseBody
            Throw New DataException($"Failed to send Quavilor Stock Quantity. Json Response: {json}")
        End If
        Return result
    End Function

    ''' <summary>
    ''' The stock array must not be Nothing, and GetQuavilorStockList returns Nothing when it finds
    ''' no stock. Every item takes the plant from the current setting.
    ''' </summary>
    Private Function GenerateSendAvailableStockRequest(quavilorOMSStocks As QuavilorOMS.IQuavilorOMSStock()) As QuavilorOMSAPI.POCO.SendAvailableStock_RequestBody
        Dim init = QuavilorOMS.AcQuavilorOMSStoreSetting.GetSettingFromDatabase(_conn)
        ' The send system comes from this fresh read, the same column the constructor gave the
        ' manager.
        Dim postSendAvailableStock_RequestBody = New QuavilorOMSAPI.POCO.SendAvailableStock_RequestBody(init.SendSystem)

        ' A new items container replaces whatever the request body's constructor created, so the
        ' list starts empty.
        postSendAvailableStock_RequestBody.available_create_req.available_create_req_items = New QuavilorOMSAPI.POCO.SendAvailableStock_RequestBody.Available_Create_Req_Items()
        Dim available_create_req_items = postSendAvailableStock_RequestBody.available_create_req.available_create_req_items

        Dim available_create_req_item = New List(Of QuavilorOMSAPI.POCO.SendAvailableStock_RequestBody.Available_Create_Req_Item)
        ' Each stock becomes one item in input order, with AcStockID as model_code, the store
        ' plant and the OMS location as storage_location; three stocks give a three-item array.
        For Each quavilorOMSStock_SH As QuavilorOMS.IQuavilorOMSStock In quavilorOMSStocks
            Dim bal = quavilorOMSStock_SH.StockQuantity
            Dim tmp = New QuavilorOMSAPI.POCO.SendAvailableStock_RequestBody.Available_Create_Req_Item() With {
                .model_code = quavilorOMSStock_SH.AcStockID,
                .available_quantity = bal,
                .plant = init.OMSPlant,
                .storage_location = quavilorOMSStock_SH.StorageLocation
            }
            available_create_req_item.Add(tmp)
        Next
        available_create_req_items.available_create_req_item = available_create_req_item.ToArray()
        postSendAvailableStock_RequestBody.available_create_req.available_create_req_items = available_create_req_items

        Return postSendAvailableStock_RequestBody
    End Function

End Class
