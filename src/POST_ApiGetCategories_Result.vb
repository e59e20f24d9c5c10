''' <summary>
''' JSON shape of a category reply: a success flag, "error" mapped to _error, and an array of id,
''' parent id and name.
''' </summary>
Public Class POST_ApiGetCategories_Result
	Public Property success As Integer
	<Newtonsoft.Json.JsonProperty("error")>
	Public Property _error As Object
	Public Property data As CategoryData()

	Public Class CategoryData
		Public Property category_id As Integer
		Public Property parent_id As Integer
		Public Property name As String
	End Class
End Class
