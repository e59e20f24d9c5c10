' Shapes the reply to a product attributes query on top of BaseResponsePOCO: data holds an
' attribute list and a total. Each attribute nests an Input_Type with three flags and a list of
' Value id and name pairs.
Namespace TikTokV2.POCO
Public Class GetProductAttributes_ResponseParam
    Inherits BaseResponsePOCO

    Public Property data As ProductAttributes_Data
    Public Class ProductAttributes_Data
        ''' <summary>
        ''' Stays Nothing until assigned, since no empty list is created here.
        ''' </summary>
        Public Property attribute_list As List(Of ProductAttributes_List)
        Public Property total As Integer
    End Class
    Public Class ProductAttributes_List
        Public Property id As String
        Public Property name As String
        Public Property attribute_type As Integer
        Public Property input_type As Input_Type
        Public Property values As List(Of Value)
    End Class
    Public Class Input_Type
        Public Property is_customized As Boolean
        Public Property is_mandatory As Boolean
        Public Property is_multiple_selected As Boolean
    End Class
    Public Class Value
        Public Property id As String
        Public Property name As String
    End Class
End Class
End Namespace
