''' <summary>
''' Builds an in-memory DataSet in the constructor with one CategoryMapping table of four string
''' columns: store, category, brand and group. DynamodToOnlineStoreCategoryMapping builds a Select
''' filter that requires all four columns to match exactly. It returns the first matching row, or
''' Nothing when no row matches. EscapeFilterValue doubles single quotes, so O'Brien becomes
''' O''Brien and stays inside the quoted literal. A Nothing argument passes through unchanged, and
''' String.Format renders it as empty, so that column is compared against ''.
''' </summary>
Public Class GivadoCategoryMappingHelper
    Private dsSetup As New DataSet("DSMapping")
    Private _CategoryMappingName As String = "CategoryMapping" 'Name of the category Mapping Table

    Public Sub New()
        SetupDataSet()
    End Sub
    ''' <summary>
    ''' Adds the mapping table with its four key columns. New already calls this, so a second call
    ''' fails because the table name is taken.
    ''' </summary>
    Public Sub SetupDataSet()
        Dim oTable As DataTable = dsSetup.Tables.Add(_CategoryMappingName)
        oTable.Columns.Add("AcShoppe2GoStoreID", GetType(String))
        oTable.Columns.Add("AcStockCategoryID", GetType(String))
        oTable.Columns.Add("AcStockBrandID", GetType(String))
        oTable.Columns.Add("AcStockGroupID", GetType(String))
    End Sub
    Public Function DynamodToOnlineStoreCategoryMapping(ByVal Shoppe2GoStoreID As String, ByVal DynamodCategoryID As String, ByVal DynamodBrand As String, ByVal DynamodGroup As String) As DataRow
        Dim oTable As DataTable = dsSetup.Tables(_CategoryMappingName)
        Dim oFilter As String = String.Format("AcShoppe2GoStoreID = '{0}' AND AcStockCategoryID = '{1}' AND AcStockBrandID = '{2}' AND AcStockGroupID = '{3}'",
                                              EscapeFilterValue(Shoppe2GoStoreID), EscapeFilterValue(DynamodCategoryID), EscapeFilterValue(DynamodBrand), EscapeFilterValue(DynamodGroup))
        Dim oRow() As DataRow = oTable.Select(oFilter)
        If oRow IsNot Nothing AndAlso (oRow.Length < 1) Then
            Return Nothing
        Else
            Return oRow(0)
        End If
    End Function

    Private Shared Function EscapeFilterValue(ByVal value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("'", "''")
    End Function
End Class
