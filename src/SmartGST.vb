''' <summary>
''' Loads tax-code data from the database into memory and answers tax lookups from that copy. One
''' shared instance is built by Instance, and its constructor fills three tables through
''' RefreshGSTInformation: tax codes, dated tax rates joined to their codes, and per-company tax
''' account mappings joined to the chart of accounts. The lookup methods filter these tables with
''' DataTable.Select and use the first matching row, so the ORDER BY in each load query decides
''' which row wins when several match. The dated overloads fall back to the undated ones when no
''' dated row covers the date, and only GSTCountryID queries the database on each call.
''' </summary>
Public Class SmartGST
    ''' <summary>
    ''' Stays Nothing until the first call to Instance, which creates it and loads the cached
    ''' tables.
    ''' </summary>
    Private Shared FInstance As SmartGST

    Private FAcTax As DataTable
    Private FAcTaxEffectiveAs As DataTable
    Private FAcCompanyTaxAs As DataTable
    Private FMyCompanySystemSetting As SmartCompanySystemSetting

    Private FMyConnection As SqlClient.SqlConnection
    Public Property MyConnection() As SqlClient.SqlConnection
        Get
            Return Me.FMyConnection
        End Get
        Set(value As SqlClient.SqlConnection)
            Me.FMyConnection = value
        End Set
    End Property

    Private Sub New(ByVal paramMyConnection As SqlClient.SqlConnection)
        Me.FMyConnection = paramMyConnection
        RefreshGSTInformation()
    End Sub

    Private Sub DoResetConnection(paramMyConnection As SqlClient.SqlConnection)
        Me.FMyConnection = paramMyConnection
    End Sub

    ''' <summary>
    ''' The first call builds the instance and loads all three tables over the given connection, so
    ''' that connection must be usable at that point.
    ''' </summary>
    Public Shared Function Instance(ByVal paramMyConnection As SqlClient.SqlConnection) As SmartGST
        If SmartGST.FInstance Is Nothing Then
            SmartGST.FInstance = New SmartGST(paramMyConnection)
        End If
        ' Every call replaces the connection, but the cached tables are not reloaded, so
        ' RefreshGSTInformation must be called to see database changes.
        SmartGST.FInstance.FMyConnection = paramMyConnection
        Return SmartGST.FInstance
    End Function


    Public Enum SystemTaxType
        GST
        SVT
        SLT
    End Enum
    Public Function TaxPercent(paramAcTaxID As String) As Decimal
        Dim xResult As Decimal = 0

        Dim xSqlString As New SymeTra("AcTaxID=@AcTaxID#s")
        xSqlString.SetParameter("AcTaxID", paramAcTaxID, True)
        ' Rows come back in the load query's order, so duplicates resolve to the one with the
        ' lowest TaxOption, then TaxPercent.
        Dim xDataRow() As DataRow = Me.FAcTax.Select(xSqlString.GenerateScript(False))
        If xDataRow.Length > 0 Then
            xResult = Convert.ToDecimal(xDataRow(0).Item("TaxPercent"))
        Else
            ' An unknown ID gives 0, which callers cannot tell apart from a code whose rate is 0.
            xResult = 0
        End If

        Return xResult
    End Function
    Public Function TaxPercent(ByVal paramAcTaxID As String, ByVal paramAsAtDate As DateTime) As Decimal
        Dim xResult As Decimal = 0

        ' Both date bounds are inclusive. For example, if a code's base rate is 6 and a dated row
        ' of 8 covers the date, the result is 8.
        Dim xSqlString As New SymeTra("AcTaxID=@AcTaxID#s AND EffectiveFrom <= @AsAtDate#d AND EffectiveTo >= @AsAtDate#d")
        xSqlString.SetParameter("AcTaxID", paramAcTaxID, True)
        xSqlString.SetParameter("AsAtDate", paramAsAtDate)
        Dim xDataRow() As DataRow = Me.FAcTaxEffectiveAs.Select(xSqlString.GenerateScript(False))
        If xDataRow.Length > 0 Then
            xResult = Convert.ToDecimal(xDataRow(0).Item("TaxPercent"))
        Else
            ' If no dated row covers the date, the code's undated AcTax rate is used, which is 6
            ' in the example above, or 0 if the code is unknown.
            xResult = Me.TaxPercent(paramAcTaxID)
        End If

        Return xResult
    End Function
    Public Function TaxType(paramAcTaxID As String) As String
        Dim xResult As String = String.Empty
        ' An empty ID skips the lookup, and it returns String.Empty, the same result as an unknown
        ' ID.
        If paramAcTaxID <> String.Empty Then
            Dim xSqlString As New SymeTra("AcTaxID=@AcTaxID#s")
            xSqlString.SetParameter("AcTaxID", paramAcTaxID, True)
            Dim xDataRow() As DataRow = Me.FAcTax.Select(xSqlString.GenerateScript(False))
            If xDataRow.Length > 0 Then
                xResult = xDataRow(0).Item("TaxType").ToString()
            End If
        End If

        Return xResult
    End Function
    Public Function TaxCodeInfo(paramAcTaxID As String) As AcTax
        Dim xResult As New AcTax

        Dim xSqlString As New SymeTra("AcTaxID=@AcTaxID#s")
        xSqlString.SetParameter("AcTaxID", paramAcTaxID, True)
        Dim xDataRow() As DataRow = Me.FAcTax.Select(xSqlString.GenerateScript(False))
        If xDataRow.Length > 0 Then
            Dim xRow As DataRow = xDataRow(0)
            xResult.AcTaxID = paramAcTaxID
            xResult.TaxOption = xRow("TaxOption").ToString()
            xResult.TaxPercent = Convert.ToDecimal(xRow("TaxPercent"))
        Else
            ' Callers detect a missing code by the empty AcTaxID; TaxOption and TaxPercent are not
            ' set here.
            xResult.AcTaxID = String.Empty
        End If

        Return xResult
    End Function

    Public Function TaxCodeInfo(ByVal paramAcTaxID As String, ByVal paramAsAtDate As DateTime) As AcTax
        Dim xResult As New AcTax

        Dim xSqlString As New SymeTra("AcTaxID=@AcTaxID#s AND EffectiveFrom <= @AsAtDate#d AND EffectiveTo >= @AsAtDate#d")
        xSqlString.SetParameter("AcTaxID", paramAcTaxID, True)
        xSqlString.SetParameter("AsAtDate", paramAsAtDate)
        Dim xDataRow() As DataRow = Me.FAcTaxEffectiveAs.Select(xSqlString.GenerateScript(False))
        If xDataRow.Length > 0 Then
            Dim xRow As DataRow = xDataRow(0)
            xResult.AcTaxID = paramAcTaxID
            xResult.TaxOption = xRow("TaxOption").ToString()
            xResult.TaxPercent = Convert.ToDecimal(xRow("TaxPercent"))
        Else
            ' With no dated row for the date, the result comes from the undated TaxCodeInfo, so a
            ' miss there also returns an empty AcTaxID.
            xResult = Me.TaxCodeInfo(paramAcTaxID)
            If xResult Is Nothing Then xResult.AcTaxID = String.Empty
        End If

        Return xResult
    End Function

    Public Function TaxAccountInfo(ByVal paramAcTaxID As String, ByVal paramAcCompanyID As String) As AcCompanyTaxAs
        Dim xResult As New AcCompanyTaxAs

        Dim xSqlString As New SymeTra("AcTaxID=@AcTaxID#s AND AcCompanyID = @AcCompanyID#s")
        xSqlString.SetParameter("AcTaxID", paramAcTaxID, True)
        xSqlString.SetParameter("AcCompanyID", paramAcCompanyID, True)
        Dim xDataRow() As DataRow = Me.FAcCompanyTaxAs.Select(xSqlString.GenerateScript(False))
        ' With no mapping for this tax code and company, the new object is returned without any
        ' fields set by this method.
        If xDataRow.Length > 0 Then
            Dim xRow As DataRow = xDataRow(0)
            xResult.AcCompanyID = paramAcCompanyID
            xResult.AcTaxID = paramAcTaxID
            xResult.AccountNo = xRow("AccountNo").ToString()
            xResult.AccountDesc = xRow("AccountDesc").ToString()
            xResult.TaxType = xRow("TaxType").ToString()
        End If
        Return xResult
    End Function

    Public Sub RefreshGSTInformation()
        ' The sort order here is what makes the first match in the lookups predictable.
        Dim xSqlCommand As New SymeTra("SELECT AcTaxID, AcTaxDesc, TaxOption, TaxPercent, TaxType FROM AcTax ORDER BY TaxOption, TaxPercent, AcTaxID")
        Me.FAcTax = xSqlCommand.ExecuteDataTable(Me.MyConnection)

        ' Only AcTaxEffectiveAs rows whose AcTaxID exists in AcTax are loaded, because of the
        ' inner join.
        Dim xSqlCommandEffectiveAs As New SymeTra("SELECT a.AcTaxID, b.AcTaxDesc, b.TaxOption, a.TaxPercent, a.EffectiveFrom, a.EffectiveTo, a.AcSystemTaxID FROM AcTaxEffectiveAs a JOIN AcTax b ON b.AcTaxID = a.AcTaxID ORDER BY b.TaxOption, a.TaxPercent, a.AcTaxID")
        Me.FAcTaxEffectiveAs = xSqlCommandEffectiveAs.ExecuteDataTable(Me.MyConnection)

        ' The inner joins drop any mapping whose account is not in AcAccountChart for the same
        ' company, or whose tax code is not in AcTax.
        Dim xSqlCommandCompTax As New SymeTra("SELECT a.AcCompanyID, a.AcTaxID, a.AccountNo, b.AccountDesc, c.TaxType FROM AcCompanyTaxAs a JOIN AcAccountChart b ON b.AccountNo = a.AccountNo AND b.AcCompanyID = a.AcCompanyID JOIN AcTax c ON a.AcTaxID = c.AcTaxID ORDER BY a.AcCompanyID, a.AcTaxID")
        Me.FAcCompanyTaxAs = xSqlCommandCompTax.ExecuteDataTable(Me.MyConnection)

    End Sub

    Public Function GSTCountryID(paramAcCompanyID As String) As String
        ' "MYS" is returned when the company has no setting row or its GSTCountryID is NULL.
        Dim xResult As String = "MYS"

        Using xSqlCommand = New System.Data.SqlClient.SqlCommand("SELECT GSTCountryID FROM AcCompanySystemSetting WHERE AcCompanyID = @AcCompanyID", MyConnection)
            xSqlCommand.Parameters.AddWithValue("@AcCompanyID", paramAcCompanyID)

            ' This reads live from MyConnection instead of the cache, and ExecuteScalar needs that
            ' connection open.
            Dim xValue As Object = xSqlCommand.ExecuteScalar
            If xValue IsNot Nothing AndAlso Not IsDBNull(xValue) Then
                xResult = xValue.ToString
            Else
                xResult = "MYS"
            End If
        End Using

        Return xResult
    End Function

End Class
