' Models the category-attribute reply: data holds a list of attributes, each with an id, a name, a
' type, input rules and allowed values.
Imports Newtonsoft.Json

Namespace TikTokV2.POCO


    Public Class GetCategoryAttributes_ResponseParam
        Inherits BaseResponsePOCO

        Public Property data As ProductAttributes_Data

        Public Class ProductAttributes_Data

            Public Property Attributes As List(Of Attribute)
        End Class

        Public Class Attribute

            Public Property attribute_type As Integer
            Public Property Id As String

            Public Property input_type As InputType

            Public Property Name As String

            ''' <summary>
            ''' Values lists preset choices as id and name pairs, the shape reused by
            ''' CreateProduct_RequestBody.AttributeValue.
            ''' </summary>
            Public Property Values As List(Of Value)
        End Class

        Public Class InputType

            ''' <summary>
            ''' JsonProperty maps these snake_case keys onto Pascal-case names; Id, Name, Attributes
            ''' and Values rely on Json.NET's case-insensitive name matching instead.
            ''' </summary>
            <JsonProperty("is_mandatory")>
            Public Property IsMandatory As Boolean

            <JsonProperty("is_multiple_selected")>
            Public Property IsMultipleSelected As Boolean

            <JsonProperty("is_customized")>
            Public Property IsCustomized As Boolean
        End Class

        Public Class Value

            Public Property Id As String

            Public Property Name As String
        End Class

    End Class


End Namespace
