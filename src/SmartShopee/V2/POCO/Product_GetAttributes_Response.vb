' Holds the shape of a product attributes response. The payload is an array of attributes, each
' with its own array of allowed values. Each value can list parent attribute/value id pairs and
' parent brand ids, so one value may hang under several parents.
Namespace SmartShopee.V2.POCO
Public Class Product_GetAttributes_Response
    Inherits BaseShopeeV2ResponsePOCO
    Public Property response As ResponseResult
    Public Class ResponseResult
        Public Property attribute_list As AttributeList()
    End Class

    Public Class AttributeList
        Public Property attribute_id As Integer
        Public Property original_attribute_name As String
        Public Property display_attribute_name As String
        Public Property is_mandatory As Boolean
        Public Property input_validation_type As String
        Public Property format_type As String
        Public Property input_type As String
        ''' <summary>
        ''' The attribute offers an array of unit strings, while each value below carries a single
        ''' value_unit string.
        ''' </summary>
        Public Property attribute_unit As String()
        Public Property attribute_value_list As Attribute_Value_List()
        Public Property date_format_type As String
    End Class
    Public Class Attribute_Value_List
        Public Property value_id As Integer
        Public Property original_value_name As String
        Public Property display_value_name As String
        Public Property value_unit As String
        Public Property parent_attribute_list As parent_attribute_list()
        ''' <summary>
        ''' The element type shares its name with its only property, so a brand entry reads as
        ''' parent_brand_id.parent_brand_id.
        ''' </summary>
        Public Property parent_brand_list As parent_brand_id()
    End Class

    Public Class parent_attribute_list
        ''' <summary>
        ''' Parent ids are ULong, not the Integer used for attribute_id and value_id, so they also
        ''' accept values above the Integer range.
        ''' </summary>
        Public Property parent_attribute_id As ULong
        Public Property parent_value_id As ULong
    End Class
    Public Class parent_brand_id
        Public Property parent_brand_id As ULong
    End Class
End Class
End Namespace
