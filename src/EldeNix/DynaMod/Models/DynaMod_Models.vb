Namespace EldeNix.DynaMod.Models

#Region "Restaurant"

#End Region

#Region "Common/AccPackage"

#End Region

#Region "Shared"



#End Region

End Namespace
