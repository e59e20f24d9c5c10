''' <summary>
''' Request of the item list, read by limit and offset.
''' </summary>
Public Class SmartXilnexStore_ItemsAPI_GetAllItems_Params

    ''' <summary>
    ''' API EndPoint (Get)
    ''' </summary>
    Public ReadOnly Property APIEndPoint() As String
        Get
            Return "/apps/v2/items"
        End Get
    End Property

    Public Property Limit As Integer
    Public Property Offset As Integer

    Public Sub New()
        Me.Limit = 100
        Me.Offset = 0
    End Sub

End Class

Public Class SmartXilnexStore_ItemsAPI_GetAllItems_Response
    ''' <summary>
    ''' String ENUM: true | false
    ''' </summary>
    Public Property ok As String
    Public Property status As String
    Public Property data As New SmartXilnexStore_ItemsAPI_GetAllItems_Data
End Class

Public Class SmartXilnexStore_ItemsAPI_GetAllItems_Data
    Public Property items As New List(Of SmartXilnexStore_ItemsAPI_GetAllItems_Data_Item)
    Public Property totalSize As Integer
    Public Property nextRecordsUrl As String
End Class

''' <summary>
''' An item of the item list: the same item record as the items sync, plus the two fields only
''' the list carries.
''' </summary>
Public Class SmartXilnexStore_ItemsAPI_GetAllItems_Data_Item
    Inherits SmartXilnexStore_SyncAPI_SyncItems_Data_Item
    Public Property itemColor As String
    Public Property daysInShelfLife As String
End Class

''' <summary>
''' Request of the distinct brands of the items.
''' </summary>
Public Class SmartXilnexStore_ItemsAPI_GetDistinctBrands_Params
    Public ReadOnly Property APIEndPoint() As String
        Get
            Return "/apps/v2/items/brands"
        End Get
    End Property
End Class

Public Class SmartXilnexStore_ItemsAPI_GetDistinctBrands_Response
    Public Property ok As String
    Public Property data As New SmartXilnexStore_ItemsAPI_GetDistinctBrands_Data
End Class

Public Class SmartXilnexStore_ItemsAPI_GetDistinctBrands_Data
    Public Property brands As New List(Of String)
End Class

''' <summary>
''' Request of the distinct divisions of the items.
''' </summary>
Public Class SmartXilnexStore_ItemsAPI_GetDistinctDivisions_Params
    Public ReadOnly Property APIEndPoint() As String
        Get
            Return "/apps/v2/items/divisions"
        End Get
    End Property
End Class

Public Class SmartXilnexStore_ItemsAPI_GetDistinctDivisions_Response
    Public Property ok As String
    Public Property data As New SmartXilnexStore_ItemsAPI_GetDistinctDivisions_Data
End Class

Public Class SmartXilnexStore_ItemsAPI_GetDistinctDivisions_Data
    Public Property divisions As New List(Of String)
End Class

''' <summary>
''' Request of the distinct item types.
''' </summary>
Public Class SmartXilnexStore_ItemsAPI_GetDistinctItemTypes_Params
    Public ReadOnly Property APIEndPoint() As String
        Get
            Return "/apps/v2/items/itemtypes"
        End Get
    End Property
End Class

Public Class SmartXilnexStore_ItemsAPI_GetDistinctItemTypes_Response
    Public Property ok As String
    Public Property data As New SmartXilnexStore_ItemsAPI_GetDistinctItemTypes_Data
End Class

Public Class SmartXilnexStore_ItemsAPI_GetDistinctItemTypes_Data
    Public Property itemTypes As New List(Of String)
End Class

''' <summary>
''' Request of the distinct values of one item field (sent as ?field=).
''' </summary>
Public Class SmartXilnexStore_ItemsAPI_GetDistinctMatchingFieldValues_Params
    Public ReadOnly Property APIEndPoint() As String
        Get
            Return "/apps/v2/items/distinct"
        End Get
    End Property

    Public Property FieldNameToDistinct As String

    Public Sub New(ByVal paramFieldName As String)
        Me.FieldNameToDistinct = paramFieldName
    End Sub
End Class

Public Class SmartXilnexStore_ItemsAPI_GetDistinctMatchingFieldValues_Response
    Public Property ok As String
    Public Property data As New SmartXilnexStore_ItemsAPI_GetDistinctMatchingFieldValues_Data
End Class

Public Class SmartXilnexStore_ItemsAPI_GetDistinctMatchingFieldValues_Data
    Public Property values As New List(Of SmartXilnexStore_ItemsAPI_GetDistinctMatchingFieldValues_Data_Values)
End Class

Public Class SmartXilnexStore_ItemsAPI_GetDistinctMatchingFieldValues_Data_Values
    Public Property value As String
End Class
