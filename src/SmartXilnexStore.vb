''' <summary>
''' Holds one store's identity and its Xilnex API connection settings, filled either with defaults
''' or from a DataRow whose column names match the property names. The parameterless constructor
''' sets the text fields to empty, marks the store active with "Y", and points the URL at the public
''' Xilnex API host. The DataRow constructor copies every column through ToString.
''' </summary>
Public Class SmartXilnexStore
    Property AcXilnexStoreID As String
    Property AcXilnexStoreDesc As String
    Property AcCompanyID As String
    Property IsActive As String

    Property XilnexAPIUrl As String
    Property XilnexAPIKeyAppID As String
    Property XilnexAPIKeyToken As String
    Property XilnexAPIKeyAuth As String
    Property XilnexAPIKeyIdempotencyKey As String

    ''' <summary>
    ''' The app ID and token under the names the sales and invoice requests read.
    ''' </summary>
    ReadOnly Property XilnexAppId As String
        Get
            Return XilnexAPIKeyAppID
        End Get
    End Property
    ReadOnly Property XilnexToken As String
        Get
            Return XilnexAPIKeyToken
        End Get
    End Property

    Public Sub New()
        Me.AcXilnexStoreID = String.Empty
        Me.AcXilnexStoreDesc = String.Empty
        Me.AcCompanyID = String.Empty
        Me.IsActive = "Y"

        Me.XilnexAPIUrl = "https://api.xilnex.com"
        Me.XilnexAPIKeyAppID = String.Empty
        Me.XilnexAPIKeyToken = String.Empty
        Me.XilnexAPIKeyAuth = String.Empty
        Me.XilnexAPIKeyIdempotencyKey = String.Empty
    End Sub

    ''' <summary>
    ''' Each named column must exist in the row or the indexer throws. A DBNull value becomes an
    ''' empty string through ToString, so null settings arrive as "" rather than Nothing.
    ''' </summary>
    Public Sub New(oRow As DataRow)
        Me.AcXilnexStoreID = oRow("AcXilnexStoreID").ToString
        Me.AcXilnexStoreDesc = oRow("AcXilnexStoreDesc").ToString
        Me.AcCompanyID = oRow("AcCompanyID").ToString
        Me.IsActive = oRow("IsActive").ToString

        Me.XilnexAPIUrl = oRow("XilnexAPIUrl").ToString
        Me.XilnexAPIKeyAppID = oRow("XilnexAPIKeyAppID").ToString
        Me.XilnexAPIKeyToken = oRow("XilnexAPIKeyToken").ToString
        Me.XilnexAPIKeyAuth = oRow("XilnexAPIKeyAuth").ToString
        Me.XilnexAPIKeyIdempotencyKey = oRow("XilnexAPIKeyIdempotencyKey").ToString
    End Sub
End Class
