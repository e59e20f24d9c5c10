''' <summary>
''' Outlet record whose fields are all plain strings, including IsActive and both coordinates.
''' TerminalID starts as "01" unless it is overwritten.
''' </summary>
Public Class POST_ApiUploadOutlet_Request
	Public Property AcLocationID As String
	Public Property AcLocationDesc As String
	Public Property Address1 As String
	Public Property Address2 As String
	Public Property Address3 As String
	Public Property Address4 As String
	Public Property IsActive As String
	Public Property PosUrl As String
	Public Property TerminalID As String = "01"
	Public Property CoordinateX As String
	Public Property CoordinateY As String
	Public Property MobileNo As String
End Class
