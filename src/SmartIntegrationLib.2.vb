' Static helpers that check whether master or document records exist, read stock,
' bill-payment-method and e-invoice UUID details, and add salesman and term records, all against
' the database named by an AcDBConnection's connection string. Each method opens its own
' SqlConnection inside a Using block, so no connection or state is shared between calls and they
' can be called in any order. Reads build a SymeTra query whose @Name#s placeholders are bound by
' SetParameter and run with ExecuteDataTable, while writes call stored procedures directly through
' SqlCommand. Errors raised inside the Try blocks are caught and turned into False, an empty
' DataTable or "NA".
Imports System.Data.SqlClient
Imports System.Text

''' <summary>
''' Holds only Shared functions and no fields, so callers never create an instance and nothing
''' carries over from one call to the next.
''' </summary>
Public Class SmartIntegrationLib

    ''' <summary>
    ''' Returns True when at least one AcLocation row has the given ID, and False both when no row
    ''' matches and when opening the connection or running the query throws, so a caller cannot tell
    ''' a missing location from a database failure.
    ''' </summary>
    Public Shared Function IsLocationExists(ByVal paramAcLocationID As String, ByVal paramAcDbConnection As AcDBConnection) As Boolean
        ' Starting at False is what the method returns on the exception path as well as on the
        ' no-match path.
        Dim bIsOK As Boolean = False

        ' The connection string is read outside the Try, so a Nothing paramAcDbConnection or a
        ' malformed string throws to the caller instead of returning False.
        Using oDbConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                oDbConn.Open()

                ' The @AcLocationID#s placeholder is matched by name to the SetParameter call
                ' below; if one is renamed, the other must change with it.
                Dim oDb As New SymeTra("SELECT AcLocationID FROM AcLocation WHERE AcLocationID = @AcLocationID#s")
                oDb.SetParameter("AcLocationID", paramAcLocationID, True)
                Dim dtResults As DataTable = oDb.ExecuteDataTable(oDbConn)

                ' Testing Count > 0 rather than = 1 means duplicate rows for the same ID still
                ' give True.
                bIsOK = (dtResults.Rows.Count > 0)
                ' The Using block also disposes the connection, which covers the exception path
                ' where this Close is skipped.
                oDbConn.Close()

            Catch ep As Exception
                bIsOK = False
            End Try
        End Using

        Return bIsOK
    End Function

    ''' <summary>
    ''' Same lookup pattern against AcCustomer; IsExists_AcCustomerID further down runs the
    ''' identical query and returns the same result.
    ''' </summary>
    Public Shared Function IsCustomerExists(ByVal paramAcCustomerID As String, ByVal paramAcDbConnection As AcDBConnection) As Boolean
        Dim bIsOK As Boolean = False

        Using oDbConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                oDbConn.Open()

                Dim oDb As New SymeTra("SELECT AcCustomerID FROM AcCustomer WHERE AcCustomerID = @AcCustomerID#s")
                oDb.SetParameter("AcCustomerID", paramAcCustomerID, True)
                Dim dtResults As DataTable = oDb.ExecuteDataTable(oDbConn)

                bIsOK = (dtResults.Rows.Count > 0)
                oDbConn.Close()

            Catch ep As Exception
                bIsOK = False
            End Try
        End Using

        Return bIsOK
    End Function

    ''' <summary>
    ''' Same lookup pattern against AcSupplier, with False on no match or on any caught error.
    ''' </summary>
    Public Shared Function IsSupplierExists(ByVal paramAcSupplierID As String, ByVal paramAcDbConnection As AcDBConnection) As Boolean
        Dim bIsOK As Boolean = False

        Using oDbConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                oDbConn.Open()

                Dim oDb As New SymeTra("SELECT AcSupplierID FROM AcSupplier WHERE AcSupplierID = @AcSupplierID#s")
                oDb.SetParameter("AcSupplierID", paramAcSupplierID, True)
                Dim dtResults As DataTable = oDb.ExecuteDataTable(oDbConn)

                bIsOK = (dtResults.Rows.Count > 0)
                oDbConn.Close()

            Catch ep As Exception
                bIsOK = False
            End Try
        End Using

        Return bIsOK
    End Function

    ''' <summary>
    ''' Checks AcStockCompany with no company or UOM filter, so it returns True if the stock ID
    ''' appears under any company or any unit of measure.
    ''' </summary>
    Public Shared Function IsStockExists(ByVal paramAcStockID As String, ByVal paramAcDbConnection As AcDBConnection) As Boolean
        Dim bIsOK As Boolean = False

        Using oDbConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                oDbConn.Open()

                ' Compare IsExists_StockID_UomID, which narrows the same table to one company,
                ' stock and UOM combination.
                Dim oDb As New SymeTra("SELECT AcStockID FROM AcStockCompany WHERE AcStockID = @AcStockID#s")
                oDb.SetParameter("AcStockID", paramAcStockID, True)
                Dim dtResults As DataTable = oDb.ExecuteDataTable(oDbConn)

                bIsOK = (dtResults.Rows.Count > 0)
                oDbConn.Close()

            Catch ep As Exception
                bIsOK = False
            End Try
        End Using

        Return bIsOK
    End Function

    ''' <summary>
    ''' Same lookup pattern against AcStockUDGroup3, with False on no match or on any caught error.
    ''' </summary>
    Public Shared Function IsStockUDGroup3Exists(ByVal paramAcStockUDGroup3ID As String, ByVal paramAcDbConnection As AcDBConnection) As Boolean
        Dim bIsOK As Boolean = False

        Using oDbConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                oDbConn.Open()

                Dim oDb As New SymeTra("SELECT AcStockUDGroup3ID FROM AcStockUDGroup3 WHERE AcStockUDGroup3ID = @AcStockUDGroup3ID#s")
                oDb.SetParameter("AcStockUDGroup3ID", paramAcStockUDGroup3ID, True)
                Dim dtResults As DataTable = oDb.ExecuteDataTable(oDbConn)

                bIsOK = (dtResults.Rows.Count > 0)
                oDbConn.Close()

            Catch ep As Exception
                bIsOK = False
            End Try
        End Using

        Return bIsOK
    End Function

    ' for customer invoice
    Public Shared Function IsExists_AcCusInvoiceMID(ByVal paramDocumentNumber As String, ByVal paramAcDbConnection As AcDBConnection) As Boolean
        ' Treats the document number as the AcCusInvoiceMID key itself, so the caller must pass
        ' the invoice ID and not any other reference.
        Dim bIsOK As Boolean = False

        Using oDbConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                oDbConn.Open()

                ' The SQL placeholder and the SetParameter name are both DocumentNumber, not the
                ' column name, so they must be renamed together.
                Dim oDb As New SymeTra("SELECT AcCusInvoiceMID FROM AcCusInvoiceM WHERE AcCusInvoiceMID = @DocumentNumber#s")
                oDb.SetParameter("DocumentNumber", paramDocumentNumber, True)
                Dim dtResults As DataTable = oDb.ExecuteDataTable(oDbConn)

                bIsOK = (dtResults.Rows.Count > 0)
                oDbConn.Close()

            Catch ep As Exception
                bIsOK = False
            End Try
        End Using

        Return bIsOK
    End Function

    ''' <summary>
    ''' Unlike the invoice and refund checks, cash sales are matched on the DocumentNo column of
    ''' AcCSM rather than on a key column named after the table.
    ''' </summary>
    Public Shared Function IsExists_CusCashSalesDocumentNo(ByVal paramDocumentNumber As String, ByVal paramAcDbConnection As AcDBConnection) As Boolean
        Dim bIsOK As Boolean = False

        Using oDbConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                oDbConn.Open()

                Dim oDb As New SymeTra("SELECT DocumentNo FROM AcCSM WHERE DocumentNo = @DocumentNumber#s")
                oDb.SetParameter("DocumentNumber", paramDocumentNumber, True)
                Dim dtResults As DataTable = oDb.ExecuteDataTable(oDbConn)

                bIsOK = (dtResults.Rows.Count > 0)
                oDbConn.Close()

            Catch ep As Exception
                bIsOK = False
            End Try
        End Using

        Return bIsOK
    End Function

    ''' <summary>
    ''' Matches the document number against the AcCusRefundNoteMID key of AcCusRefundNoteM.
    ''' </summary>
    Public Shared Function IsExists_AcCusRefundNoteMID(ByVal paramDocumentNumber As String, ByVal paramAcDbConnection As AcDBConnection) As Boolean
        Dim bIsOK As Boolean = False

        Using oDbConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                oDbConn.Open()

                Dim oDb As New SymeTra("SELECT AcCusRefundNoteMID FROM AcCusRefundNoteM WHERE AcCusRefundNoteMID = @DocumentNumber#s")
                oDb.SetParameter("DocumentNumber", paramDocumentNumber, True)
                Dim dtResults As DataTable = oDb.ExecuteDataTable(oDbConn)

                bIsOK = (dtResults.Rows.Count > 0)
                oDbConn.Close()

            Catch ep As Exception
                bIsOK = False
            End Try
        End Using

        Return bIsOK
    End Function


    ''' <summary>
    ''' Returns True only when a single AcStockCompany row matches all three values; a stock that
    ''' exists for the company under another UOM gives False.
    ''' </summary>
    Public Shared Function IsExists_StockID_UomID(ByVal paramAcCompanyID As String, ByVal paramAcStockID As String, ByVal paramAcStockUOMID As String, ByVal paramAcDbConnection As AcDBConnection) As Boolean
        Dim bResult As Boolean = False

        Using oDbConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                oDbConn.Open()

                Dim oDb As New SymeTra("SELECT AcStockID, AcStockUOMID FROM AcStockCompany WHERE AcCompanyID = @AcCompanyID#s AND AcStockID = @AcStockID#s AND AcStockUOMID = @AcStockUOMID#s ")
                oDb.SetParameter("AcCompanyID", paramAcCompanyID, True)
                oDb.SetParameter("AcStockID", paramAcStockID, True)
                oDb.SetParameter("AcStockUOMID", paramAcStockUOMID, True)
                Dim dtResults As DataTable = oDb.ExecuteDataTable(oDbConn)

                ' If any step above throws, the empty Catch leaves bResult at its initial False.
                bResult = (dtResults.Rows.Count > 0)
                oDbConn.Close()

            Catch ep As Exception
            End Try
            ' Returning inside the Using still disposes the connection after the return value has
            ' been taken.
            Return bResult
        End Using
    End Function


    ''' <summary>
    ''' Runs exactly the same AcCustomer query as IsCustomerExists.
    ''' </summary>
    Public Shared Function IsExists_AcCustomerID(ByVal paramAcCustomerID As String, ByVal paramAcDbConnection As AcDBConnection) As Boolean
        Dim bIsOK As Boolean = False

        Using oDbConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                oDbConn.Open()

                Dim oDb As New SymeTra("SELECT AcCustomerID FROM AcCustomer WHERE AcCustomerID = @AcCustomerID#s")
                oDb.SetParameter("AcCustomerID", paramAcCustomerID, True)
                Dim dtResults As DataTable = oDb.ExecuteDataTable(oDbConn)

                bIsOK = (dtResults.Rows.Count > 0)
                oDbConn.Close()

            Catch ep As Exception
                bIsOK = False
            End Try
        End Using

        Return bIsOK
    End Function

    ''' <summary>
    ''' Checks AcPayment by its AcPaymentCode column, with False on no match or on any caught error.
    ''' </summary>
    Public Shared Function IsExists_AcPaymentCode(ByVal paramAcPaymentCode As String, ByVal paramAcDbConnection As AcDBConnection) As Boolean
        Dim bIsOK As Boolean = False

        Using oDbConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                oDbConn.Open()

                Dim oDb As New SymeTra("SELECT AcPaymentCode FROM AcPayment WHERE AcPaymentCode = @AcPaymentCode#s")
                oDb.SetParameter("AcPaymentCode", paramAcPaymentCode, True)
                Dim dtResults As DataTable = oDb.ExecuteDataTable(oDbConn)

                bIsOK = (dtResults.Rows.Count > 0)
                oDbConn.Close()

            Catch ep As Exception
                bIsOK = False
            End Try
        End Using

        Return bIsOK
    End Function

    ''' <summary>
    ''' Checks AcBillPaymentMethod by ID; GetBillPaymentMethodInfo reads the account columns for the
    ''' same key.
    ''' </summary>
    Public Shared Function IsExists_AcBillPaymentMethodID(ByVal paramAcBillPaymentMethodID As String, ByVal paramAcDbConnection As AcDBConnection) As Boolean
        Dim bIsOK As Boolean = False

        Using oDbConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                oDbConn.Open()

                Dim oDb As New SymeTra("SELECT AcBillPaymentMethodID FROM AcBillPaymentMethod WHERE AcBillPaymentMethodID = @AcBillPaymentMethodID#s")
                oDb.SetParameter("AcBillPaymentMethodID", paramAcBillPaymentMethodID, True)
                Dim dtResults As DataTable = oDb.ExecuteDataTable(oDbConn)

                bIsOK = (dtResults.Rows.Count > 0)
                oDbConn.Close()

            Catch ep As Exception
                bIsOK = False
            End Try
        End Using

        Return bIsOK
    End Function

    ''' <summary>
    ''' Returns the stock row for one company, stock and UOM together with its sales GL account; a
    ''' DataTable with no rows means either no match or a caught error.
    ''' </summary>
    Public Shared Function GetStockInfo(ByVal paramAcCompanyID As String, ByVal paramAcStockID As String, ByVal paramAcStockUOMID As String, ByVal paramAcDbConnection As AcDBConnection) As DataTable
        Dim dtResults As New DataTable

        Using oDbConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                Dim oSQLStatement As New System.Text.StringBuilder()

                ' AccountNoSales comes from the joined view, and the other columns come from
                ' AcStockCompany itself.
                oSQLStatement.AppendLine("SELECT a.AcStockID, a.AcStockUOMID, a.StockBarcode, a.AcEInvoiceItemClassificationID, a.AcEInvoiceItemTaxTypeID, a.AcEInvoiceItemOriginCountryID, sgl.AccountNoSales ")
                oSQLStatement.AppendLine("FROM AcStockCompany a")
                ' A LEFT JOIN keeps the stock row when it has no matching GL posting;
                ' AccountNoSales is then DBNull, so callers must check for it before using it.
                oSQLStatement.AppendLine(" LEFT JOIN Acvw_AcStockGLPosting sgl ")
                oSQLStatement.AppendLine(" ON sgl.AcStockGLPostingID = a.AcStockGLPostingID")
                ' Joining on the company as well keeps a posting ID that is shared across
                ' companies from matching another company's account.
                oSQLStatement.AppendLine(" AND sgl.AcCompanyID = a.AcCompanyID")
                oSQLStatement.AppendLine("WHERE a.AcCompanyID = @AcCompanyID#s")
                oSQLStatement.AppendLine(" AND a.AcStockID = @AcStockID#s")
                oSQLStatement.AppendLine(" AND a.AcStockUOMID = @AcStockUOMID#s")

                ' The statement is built before the connection opens, so the connection is held
                ' open only for the query itself.
                oDbConn.Open()

                Dim oDb As New SymeTra(oSQLStatement.ToString)
                oDb.SetParameter("AcCompanyID", paramAcCompanyID, True)
                oDb.SetParameter("AcStockID", paramAcStockID, True)
                oDb.SetParameter("AcStockUOMID", paramAcStockUOMID, True)
                dtResults = oDb.ExecuteDataTable(oDbConn)

                oDbConn.Close()

            Catch ep As Exception

            End Try

            ' On failure this is the DataTable created at the start, which has no columns, so
            ' callers should test Rows.Count before reading a column by name.
            Return dtResults

        End Using

    End Function

    ''' <summary>
    ''' Returns the payment and bank-charge account numbers for one bill payment method, or an
    ''' empty, column-less DataTable when an error is caught.
    ''' </summary>
    Public Shared Function GetBillPaymentMethodInfo(ByVal paramAcBillPaymentMethodID As String, ByVal paramAcDbConnection As AcDBConnection) As DataTable
        Dim dtResults As New DataTable

        Using oDbConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                Dim oSQLStatement As New System.Text.StringBuilder()

                oSQLStatement.AppendLine("SELECT a.AcBillPaymentMethodID, a.AccountNoPayment, a.AccountNoBankCharge ")
                oSQLStatement.AppendLine("FROM AcBillPaymentMethod a")
                oSQLStatement.AppendLine("WHERE a.AcBillPaymentMethodID = @AcBillPaymentMethodID#s")

                oDbConn.Open()

                Dim oDb As New SymeTra(oSQLStatement.ToString)
                oDb.SetParameter("AcBillPaymentMethodID", paramAcBillPaymentMethodID, True)
                dtResults = oDb.ExecuteDataTable(oDbConn)

                oDbConn.Close()

            Catch ep As Exception

            End Try

            Return dtResults

        End Using
    End Function

    ''' <summary>
    ''' Returns the stored e-invoice validation UUID for a customer invoice, or the text "NA" when
    ''' the invoice is not found, the column is null or empty, or an error is caught.
    ''' </summary>
    Public Shared Function GetAcCusInvoiceM_EInvoiceValidationUUID(ByVal paramAcCusInvoiceMID As String, ByVal paramAcDbConnection As AcDBConnection) As String
        ' "NA" doubles as the single sentinel for every non-value case, so callers compare against
        ' it rather than against Nothing.
        Dim strResult As String = "NA"
        Dim dtResults As New DataTable

        Using oDbConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                Dim oSQLStatement As New System.Text.StringBuilder()

                oSQLStatement.AppendLine("SELECT a.EInvoiceValidationUUID")
                oSQLStatement.AppendLine("FROM AcCusInvoiceM a")
                oSQLStatement.AppendLine("WHERE a.AcCusInvoiceMID = @AcCusInvoiceMID#s")

                oDbConn.Open()

                Dim oDb As New SymeTra(oSQLStatement.ToString)
                oDb.SetParameter("AcCusInvoiceMID", paramAcCusInvoiceMID, True)
                dtResults = oDb.ExecuteDataTable(oDbConn)

                ' Only the first row is read; with duplicate invoice IDs, any rows after it are
                ' ignored.
                If dtResults.Rows.Count > 0 Then
                    ' DBNull.ToString() yields an empty string, so a null column reaches the
                    ' IsNullOrEmpty check below and becomes "NA".
                    Dim strEInvoiceValidationUUID As String = dtResults.Rows(0)("EInvoiceValidationUUID").ToString()
                    If String.IsNullOrEmpty(strEInvoiceValidationUUID) = True Then
                        strResult = "NA"
                    Else
                        strResult = strEInvoiceValidationUUID
                    End If
                End If

                oDbConn.Close()

            Catch ep As Exception

            End Try

            Return strResult
        End Using
    End Function

    ''' <summary>
    ''' Same as the customer invoice variant but keyed on AcCSM.DocumentNo, returning "NA" for a
    ''' missing row, a null or empty UUID, or a caught error.
    ''' </summary>
    Public Shared Function GetAcCSM_EInvoiceValidationUUID(ByVal paramDocumentNo As String, ByVal paramAcDbConnection As AcDBConnection) As String
        Dim strResult As String = "NA"
        Dim dtResults As New DataTable

        Using oDbConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                Dim oSQLStatement As New System.Text.StringBuilder()

                oSQLStatement.AppendLine("SELECT a.EInvoiceValidationUUID")
                oSQLStatement.AppendLine("FROM AcCSM a")
                oSQLStatement.AppendLine("WHERE a.DocumentNo = @DocumentNo#s")

                oDbConn.Open()

                Dim oDb As New SymeTra(oSQLStatement.ToString)
                oDb.SetParameter("DocumentNo", paramDocumentNo, True)
                dtResults = oDb.ExecuteDataTable(oDbConn)

                If dtResults.Rows.Count > 0 Then
                    ' A null UUID becomes an empty string here and is mapped to "NA" just below.
                    Dim strEInvoiceValidationUUID As String = dtResults.Rows(0)("EInvoiceValidationUUID").ToString()
                    If String.IsNullOrEmpty(strEInvoiceValidationUUID) = True Then
                        strResult = "NA"
                    Else
                        strResult = strEInvoiceValidationUUID
                    End If
                End If

                oDbConn.Close()

            Catch ep As Exception

            End Try

            Return strResult
        End Using
    End Function

    ''' <summary>
    ''' Adds each salesman ID through the pfImportAcSalesmanAddNewUpdateExists procedure, filling
    ''' every other field with fixed defaults; True means every call completed without an exception.
    ''' </summary>
    Public Shared Function DoAddSalesmans(ByVal lstSalesmanIDs As List(Of String), ByVal paramAcDbConnection As AcDBConnection) As Boolean
        Dim bIsOK As Boolean = False

        Using oDbConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                oDbConn.Open()

                ' Each ID runs as its own command on the one open connection with no enclosing
                ' transaction, so if the third of five fails, the first two stay written, the last
                ' two are skipped and the result is False.
                For Each strSalesmanID As String In lstSalesmanIDs
                    ' An empty list runs no commands and still returns True, while a Nothing list
                    ' throws inside the Try and returns False.
                    Dim oScriptImport As New Text.StringBuilder

                    oScriptImport.AppendLine("EXEC pfImportAcSalesmanAddNewUpdateExists @AcSalesmanID, @AcSalesmanName, @AcSalesmanGroupID, @SmPhoneNumber, @SmEmail, @SmCountry, @SmRegion, @SmCity, @SmPostalCode, @SmAddress, @SmNotes, @Active, @CommissionPercentage, @AcUserID, @IsUpdateIfExists")

                    Dim oTransaction As New SqlCommand(oScriptImport.ToString(), oDbConn)
                    oTransaction.CommandType = CommandType.Text
                    ' The timeout applies to each procedure call separately, in seconds, not to
                    ' the whole loop.
                    oTransaction.CommandTimeout = 300
                    oTransaction.Parameters.AddWithValue("AcSalesmanID", strSalesmanID)
                    ' The ID is reused as the salesman name because no name is supplied to this
                    ' method.
                    oTransaction.Parameters.AddWithValue("AcSalesmanName", strSalesmanID)
                    oTransaction.Parameters.AddWithValue("AcSalesmanGroupID", "NA")
                    oTransaction.Parameters.AddWithValue("SmPhoneNumber", String.Empty)
                    oTransaction.Parameters.AddWithValue("SmEmail", String.Empty)
                    oTransaction.Parameters.AddWithValue("SmCountry", String.Empty)
                    oTransaction.Parameters.AddWithValue("SmRegion", String.Empty)
                    oTransaction.Parameters.AddWithValue("SmCity", String.Empty)
                    oTransaction.Parameters.AddWithValue("SmPostalCode", String.Empty)
                    oTransaction.Parameters.AddWithValue("SmAddress", String.Empty)
                    oTransaction.Parameters.AddWithValue("SmNotes", String.Empty)
                    oTransaction.Parameters.AddWithValue("Active", "Y")
                    ' AddWithValue infers an integer type from the literal 0, so the procedure's
                    ' parameter receives an int value.
                    oTransaction.Parameters.AddWithValue("CommissionPercentage", 0)
                    oTransaction.Parameters.AddWithValue("AcUserID", "SMART")
                    oTransaction.Parameters.AddWithValue("IsUpdateIfExists", "N")
                    oTransaction.ExecuteNonQuery()
                Next

                ' Reached only after every ID's command has completed, which is the one path that
                ' returns True.
                bIsOK = True
                oDbConn.Close()

            Catch ep As Exception
                bIsOK = False
            End Try

        End Using

        Return bIsOK
    End Function

    ''' <summary>
    ''' Adds each term ID through pfImportAcTermAddNewUpdateExists with the ID as its description
    ''' and zero days, one command per ID on a single connection.
    ''' </summary>
    Public Shared Function DoAddTerms(ByVal lstTermIDs As List(Of String), ByVal paramAcDbConnection As AcDBConnection) As Boolean
        Dim bIsOK As Boolean = False

        Using oDbConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                oDbConn.Open()

                ' As with DoAddSalesmans, a failure partway leaves the earlier terms written and
                ' returns False, and an empty list returns True.
                For Each strTermID As String In lstTermIDs
                    Dim oScriptImport As New Text.StringBuilder

                    oScriptImport.AppendLine("EXEC pfImportAcTermAddNewUpdateExists @AcTermID, @AcTermDesc, @TermDays,@AcUserID, @IsUpdateIfExists")

                    Dim oTransaction As New SqlCommand(oScriptImport.ToString(), oDbConn)
                    oTransaction.CommandType = CommandType.Text
                    oTransaction.CommandTimeout = 300
                    oTransaction.Parameters.AddWithValue("AcTermID", strTermID)
                    oTransaction.Parameters.AddWithValue("AcTermDesc", strTermID)
                    ' The literal 0 is sent as an integer TermDays, so every term added here has
                    ' zero days.
                    oTransaction.Parameters.AddWithValue("TermDays", 0)
                    oTransaction.Parameters.AddWithValue("AcUserID", "SMART")
                    oTransaction.Parameters.AddWithValue("IsUpdateIfExists", "N")
                    oTransaction.ExecuteNonQuery()
                Next

                ' True is set only after the whole list has run without an exception.
                bIsOK = True
                oDbConn.Close()

            Catch ep As Exception
                bIsOK = False
            End Try

        End Using

        Return bIsOK
    End Function

End Class
