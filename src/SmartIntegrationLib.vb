' Provides lookup, validation and import helpers that check and fetch master data and documents in
' the accounting database before rows are brought in. Most methods open their own SqlConnection
' from the AcDBConnection string, run one parameterized query through SymeTra or a stored
' procedure through SqlCommand, and close it, so calls share no connection or state and can run in
' any order. Exceptions are caught inside each database method and become a fallback value such as
' False, an empty string, "NA", Nothing or an empty DataTable. The tax-type helpers at the end
' need no database and all go through one normalization routine.
#Region "Imports"

Imports System.Data.SqlClient
Imports System.Text

#End Region

Public Class SmartIntegrationLib
    ''' <summary>
    ''' Column header that callers can pass as paramColumnName to the row-based tax-type helpers
    ''' below.
    ''' </summary>
    Public Const COLUMN_NAME_TAX_TYPE_ID As String = "Tax Type ID"
    ''' <summary>
    ''' Returned whenever a tax type is null, blank, DBNull or in a missing column.
    ''' IsTaxableEInvoiceItemTaxTypeID treats it as non-taxable. It is already in normalized
    ''' two-digit form, so a raw "6" normalizes to "06" and compares equal.
    ''' </summary>
    Public Const DEFAULT_EINVOICE_ITEM_TAX_TYPE_ID As String = "06"
    ''' <summary>
    ''' Exempted tax type, also treated as non-taxable. Normalization upper-cases non-numeric input,
    ''' so "e" or " e " is matched as well.
    ''' </summary>
    Public Const EINVOICE_ITEM_TAX_TYPE_ID_EXEMPTED As String = "E"

    ''' <summary>
    ''' Whitelist of tax IDs accepted on import, kept in upper case because IsAllowedImportTaxID
    ''' upper-cases its input before an exact compare. The array order is also the order shown by
    ''' GetAllowedImportTaxIDDisplayList.
    ''' </summary>
    Private Shared ReadOnly ALLOWED_IMPORT_TAX_ID_LIST As String() = {"SV0", "SV6", "SV8", "SL0", "SL5", "SL10"}

    ''' <summary>
    ''' Returns True when at least one AcLocation row has this ID. Any exception, including a failed
    ''' Open, is swallowed and yields False, so an unreachable database looks the same as a missing
    ''' location.
    ''' </summary>
    Public Shared Function IsLocationExists(ByVal paramAcLocationID As String, paramAcDbConnection As AcDBConnection) As Boolean
        Dim isExists As Boolean = False
        Using SQLConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                SQLConn.Open()
                Dim cmd As New SymeTra("SELECT AcLocationID FROM AcLocation WHERE AcLocationID = @AcLocationID#s")
                cmd.SetParameter("AcLocationID", paramAcLocationID, True)
                ' The count only has to be above zero, so duplicate rows still give True and zero
                ' rows give False.
                isExists = cmd.ExecuteDataTable(SQLConn).Rows.Count > 0
                SQLConn.Close()
            Catch ex As Exception
                isExists = False
            End Try
        End Using
        Return isExists
    End Function

    ''' <summary>
    ''' Same pattern as the location check, against AcCustomer. A connection or query failure
    ''' returns False rather than raising an error.
    ''' </summary>
    Public Shared Function IsCustomerExists(ByVal paramAcCustomerID As String, paramAcDbConnection As AcDBConnection) As Boolean
        Dim isExists As Boolean = False
        Using SQLConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                SQLConn.Open()
                Dim cmd As New SymeTra("SELECT AcCustomerID FROM AcCustomer WHERE AcCustomerID = @AcCustomerID#s")
                cmd.SetParameter("AcCustomerID", paramAcCustomerID, True)
                isExists = cmd.ExecuteDataTable(SQLConn).Rows.Count > 0
                SQLConn.Close()
            Catch ex As Exception
                isExists = False
            End Try
        End Using
        Return isExists
    End Function

    ''' <summary>
    ''' Translates an external customer ID into AcCustomerID through ARMS_CustomerMapping. It
    ''' returns String.Empty when no mapping row exists or on any error. When several rows match,
    ''' only the first row returned is used.
    ''' </summary>
    Public Shared Function GetArmsMappingCustomerID(ByVal paramAcCustomerID As String, paramAcDbConnection As AcDBConnection) As String
        Dim strAcCustomerID As String = String.Empty
        Using SQLConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                SQLConn.Open()
                Dim cmd As New SymeTra("SELECT AcCustomerID FROM ARMS_CustomerMapping WHERE ARMS_CUSTOMERID = @ArmsCustID#s")
                cmd.SetParameter("ArmsCustID", paramAcCustomerID, True)
                If cmd.ExecuteDataTable(SQLConn).Rows.Count > 0 Then
                    strAcCustomerID = cmd.ExecuteDataTable(SQLConn).Rows(0).Item("AcCustomerID").ToString
                End If
                SQLConn.Close()
            Catch ex As Exception
                strAcCustomerID = String.Empty
            End Try
        End Using
        Return strAcCustomerID
    End Function

    ''' <summary>
    ''' Checks AcSupplier for the ID. An error gives False, the same as a supplier that does not
    ''' exist.
    ''' </summary>
    Public Shared Function IsSupplierExists(ByVal paramAcSupplierID As String, paramAcDbConnection As AcDBConnection) As Boolean
        Dim isExists As Boolean = False
        Using SQLConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                SQLConn.Open()
                Dim cmd As New SymeTra("SELECT AcSupplierID FROM AcSupplier WHERE AcSupplierID = @AcSupplierID#s")
                cmd.SetParameter("AcSupplierID", paramAcSupplierID, True)
                isExists = cmd.ExecuteDataTable(SQLConn).Rows.Count > 0
                SQLConn.Close()
            Catch ex As Exception
                isExists = False
            End Try
        End Using
        Return isExists
    End Function

    ''' <summary>
    ''' The filter is on AcStockID alone, with no company or UOM condition. A stock row under any
    ''' company or unit therefore makes this True; use IsExists_StockID_UomID or
    ''' CheckStockID_UOMStatus for a company-scoped check.
    ''' </summary>
    Public Shared Function IsStockExists(ByVal paramAcStockID As String, paramAcDbConnection As AcDBConnection) As Boolean
        Dim isExists As Boolean = False
        Using SQLConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                SQLConn.Open()
                Dim cmd As New SymeTra("SELECT AcStockID FROM AcStockCompany WHERE AcStockID = @AcStockID#s")
                cmd.SetParameter("AcStockID", paramAcStockID, True)
                isExists = cmd.ExecuteDataTable(SQLConn).Rows.Count > 0
                SQLConn.Close()
            Catch ex As Exception
                isExists = False
            End Try
        End Using

        Return isExists
    End Function

    ''' <summary>
    ''' Checks AcStockUDGroup3 for the group ID, returning False on error.
    ''' </summary>
    Public Shared Function IsStockUDGroup3Exists(ByVal paramAcStockUDGroup3ID As String, paramAcDbConnection As AcDBConnection) As Boolean
        Dim isExists As Boolean = False
        Using SQLConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                SQLConn.Open()
                Dim cmd As New SymeTra("SELECT AcStockUDGroup3ID FROM AcStockUDGroup3 WHERE AcStockUDGroup3ID = @AcStockUDGroup3ID#s")
                cmd.SetParameter("AcStockUDGroup3ID", paramAcStockUDGroup3ID, True)
                isExists = cmd.ExecuteDataTable(SQLConn).Rows.Count > 0
                SQLConn.Close()
            Catch ex As Exception
                isExists = False
            End Try
        End Using
        Return isExists
    End Function

    ''' <summary>
    ''' Checks whether a customer invoice with this internal document ID is already in
    ''' AcCusInvoiceM. Callers can use it to detect duplicates before importing. Errors yield False.
    ''' </summary>
    Public Shared Function IsExists_AcCusInvoiceMID(ByVal paramDocumentNumber As String, paramAcDbConnection As AcDBConnection) As Boolean
        Dim isExists As Boolean = False
        Using SQLConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                SQLConn.Open()
                Dim cmd As New SymeTra("SELECT AcCusInvoiceMID FROM AcCusInvoiceM WHERE AcCusInvoiceMID = @DocumentNumber#s")
                cmd.SetParameter("DocumentNumber", paramDocumentNumber, True)
                isExists = cmd.ExecuteDataTable(SQLConn).Rows.Count > 0
                SQLConn.Close()
            Catch ex As Exception
                isExists = False
            End Try
        End Using
        Return isExists
    End Function

    ''' <summary>
    ''' Same duplicate check for supplier invoices, keyed on the internal AcSupInvoiceMID.
    ''' </summary>
    Public Shared Function IsExists_AcSupInvoiceMID(ByVal paramDocumentNumber As String, paramAcDbConnection As AcDBConnection) As Boolean
        Dim isExists As Boolean = False
        Using SQLConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                SQLConn.Open()
                Dim cmd As New SymeTra("SELECT AcSupInvoiceMID FROM AcSupInvoiceM WHERE AcSupInvoiceMID = @DocumentNumber#s")
                cmd.SetParameter("DocumentNumber", paramDocumentNumber, True)
                isExists = cmd.ExecuteDataTable(SQLConn).Rows.Count > 0
                SQLConn.Close()
            Catch ex As Exception
                isExists = False
            End Try
        End Using
        Return isExists
    End Function

    ''' <summary>
    ''' Unlike IsExists_AcSupInvoiceMID, this matches the supplier's own invoice number column, so
    ''' it detects a supplier document already recorded under a different internal ID.
    ''' </summary>
    Public Shared Function IsExists_SupplierInvoiceNumber(ByVal paramDocumentNumber As String, paramAcDbConnection As AcDBConnection) As Boolean
        Dim isExists As Boolean = False
        Using SQLConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                SQLConn.Open()
                Dim cmd As New SymeTra("SELECT SupplierInvoiceNumber FROM AcSupInvoiceM WHERE SupplierInvoiceNumber = @DocumentNumber#s")
                cmd.SetParameter("DocumentNumber", paramDocumentNumber, True)
                isExists = cmd.ExecuteDataTable(SQLConn).Rows.Count > 0
                SQLConn.Close()
            Catch ex As Exception
                isExists = False
            End Try
        End Using
        Return isExists
    End Function

    ''' <summary>
    ''' Checks AcCusCreditNoteM for the document ID; any error gives False.
    ''' </summary>
    Public Shared Function IsExists_AcCusCreditNoteMID(ByVal paramDocumentNumber As String, paramAcDbConnection As AcDBConnection) As Boolean
        Dim isExists As Boolean = False
        Using SQLConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                SQLConn.Open()
                Dim cmd As New SymeTra("SELECT AcCusCreditNoteMID FROM AcCusCreditNoteM WHERE AcCusCreditNoteMID = @DocumentNumber#s")
                cmd.SetParameter("DocumentNumber", paramDocumentNumber, True)
                isExists = cmd.ExecuteDataTable(SQLConn).Rows.Count > 0
                SQLConn.Close()
            Catch ex As Exception
                isExists = False
            End Try
        End Using
        Return isExists
    End Function


    ''' <summary>
    ''' Checks AcSupCreditNoteM for the document ID; any error gives False.
    ''' </summary>
    Public Shared Function IsExists_AcSupCreditNoteMID(ByVal paramDocumentNumber As String, paramAcDbConnection As AcDBConnection) As Boolean
        Dim isExists As Boolean = False
        Using SQLConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                SQLConn.Open()
                Dim cmd As New SymeTra("SELECT AcSupCreditNoteMID FROM AcSupCreditNoteM WHERE AcSupCreditNoteMID = @DocumentNumber#s")
                cmd.SetParameter("DocumentNumber", paramDocumentNumber, True)
                isExists = cmd.ExecuteDataTable(SQLConn).Rows.Count > 0
                SQLConn.Close()
            Catch ex As Exception
                isExists = False
            End Try
        End Using
        Return isExists
    End Function

    ''' <summary>
    ''' Checks AcCusDebitNoteM for the document ID; any error gives False.
    ''' </summary>
    Public Shared Function IsExists_AcCusDebitNoteMID(ByVal paramDocumentNumber As String, paramAcDbConnection As AcDBConnection) As Boolean
        Dim isExists As Boolean = False
        Using SQLConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                SQLConn.Open()
                Dim cmd As New SymeTra("SELECT AcCusDebitNoteMID FROM AcCusDebitNoteM WHERE AcCusDebitNoteMID = @DocumentNumber#s")
                cmd.SetParameter("DocumentNumber", paramDocumentNumber, True)
                isExists = cmd.ExecuteDataTable(SQLConn).Rows.Count > 0
                SQLConn.Close()
            Catch ex As Exception
                isExists = False
            End Try
        End Using
        Return isExists
    End Function


    ''' <summary>
    ''' Checks AcSupDebitNoteM for the document ID; any error gives False.
    ''' </summary>
    Public Shared Function IsExists_AcSupDebitNoteMID(ByVal paramDocumentNumber As String, paramAcDbConnection As AcDBConnection) As Boolean
        Dim isExists As Boolean = False
        Using SQLConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                SQLConn.Open()
                Dim cmd As New SymeTra("SELECT AcSupDebitNoteMID FROM AcSupDebitNoteM WHERE AcSupDebitNoteMID = @DocumentNumber#s")
                cmd.SetParameter("DocumentNumber", paramDocumentNumber, True)
                isExists = cmd.ExecuteDataTable(SQLConn).Rows.Count > 0
                SQLConn.Close()
            Catch ex As Exception
                isExists = False
            End Try
        End Using
        Return isExists
    End Function

    ''' <summary>
    ''' Cash sales are matched on the DocumentNo column of AcCSM, not on an ID column named after
    ''' the table.
    ''' </summary>
    Public Shared Function IsExists_CusCashSalesDocumentNo(ByVal paramDocumentNumber As String, paramAcDbConnection As AcDBConnection) As Boolean
        Dim isExists As Boolean = False
        Using SQLConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                SQLConn.Open()
                Dim cmd As New SymeTra("SELECT DocumentNo FROM AcCSM WHERE DocumentNo = @DocumentNumber#s")
                cmd.SetParameter("DocumentNumber", paramDocumentNumber, True)
                isExists = cmd.ExecuteDataTable(SQLConn).Rows.Count > 0
                SQLConn.Close()
            Catch ex As Exception
                isExists = False
            End Try
        End Using
        Return isExists
    End Function

    ''' <summary>
    ''' Checks AcCusRefundNoteM for the document ID; any error gives False.
    ''' </summary>
    Public Shared Function IsExists_AcCusRefundNoteMID(ByVal paramDocumentNumber As String, paramAcDbConnection As AcDBConnection) As Boolean
        Dim isExists As Boolean = False
        Using SQLConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                SQLConn.Open()
                Dim cmd As New SymeTra("SELECT AcCusRefundNoteMID FROM AcCusRefundNoteM WHERE AcCusRefundNoteMID = @DocumentNumber#s")
                cmd.SetParameter("DocumentNumber", paramDocumentNumber, True)
                isExists = cmd.ExecuteDataTable(SQLConn).Rows.Count > 0
                SQLConn.Close()
            Catch ex As Exception
                isExists = False
            End Try
        End Using
        Return isExists
    End Function

    ''' <summary>
    ''' Company-scoped check that the exact stock and UOM pair exists in AcStockCompany. The Catch
    ''' is empty, so isExists keeps whatever value it had when the exception occurred.
    ''' </summary>
    Public Shared Function IsExists_StockID_UomID(ByVal paramAcCompanyID As String, ByVal paramAcStockID As String, ByVal paramAcStockUOMID As String, paramAcDbConnection As AcDBConnection) As Boolean
        Dim isExists As Boolean = False
        Using SQLConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                SQLConn.Open()
                Dim cmd As New SymeTra("SELECT AcStockID, AcStockUOMID FROM AcStockCompany WHERE AcCompanyID = @AcCompanyID#s AND AcStockID = @AcStockID#s AND AcStockUOMID = @AcStockUOMID#s ")
                cmd.SetParameter("AcCompanyID", paramAcCompanyID, True)
                cmd.SetParameter("AcStockID", paramAcStockID, True)
                cmd.SetParameter("AcStockUOMID", paramAcStockUOMID, True)
                isExists = cmd.ExecuteDataTable(SQLConn).Rows.Count > 0
                SQLConn.Close()
            Catch ex As Exception

            End Try
        End Using
        Return isExists
    End Function

    ''' <summary>
    ''' Answers two questions in one round trip: whether the exact stock/UOM pair exists for the
    ''' company, and whether the stock exists there under some other UOM. For a stock held as PCS
    ''' and BOX, asking for BOX gives (True, True), asking for CTN gives (False, True), and an
    ''' unknown stock gives (False, False). On any error the result stays (False, False).
    ''' </summary>
    Public Shared Function CheckStockID_UOMStatus(ByVal paramAcCompanyID As String, ByVal paramAcStockID As String, ByVal paramAcStockUOMID As String, paramAcDbConnection As AcDBConnection) As (exactMatch As Boolean, otherUomMatch As Boolean)
        Dim result = (exactMatch:=False, otherUomMatch:=False)
        Using SQLConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                SQLConn.Open()
                ' Each CASE WHEN EXISTS yields 1 or 0, so the SELECT with no FROM always returns
                ' exactly one row of two integer columns. The same three parameters are referenced
                ' twice in the text.
                Dim sql As String = "
                SELECT
                    CASE
                        WHEN EXISTS (
                            SELECT 1 FROM AcStockCompany
                            WHERE AcCompanyID = @AcCompanyID#s AND AcStockID = @AcStockID#s AND AcStockUOMID = @AcStockUOMID#s
                        ) THEN 1 ELSE 0
                    END AS IsExactMatch,
                    CASE
                        WHEN EXISTS (
                            SELECT 1 FROM AcStockCompany
                            WHERE AcCompanyID = @AcCompanyID#s AND AcStockID = @AcStockID#s AND AcStockUOMID <> @AcStockUOMID#s
                        ) THEN 1 ELSE 0
                    END AS IsOtherUOMMatch
            "
                Dim cmd As New SymeTra(sql)
                cmd.SetParameter("AcCompanyID", paramAcCompanyID, True)
                cmd.SetParameter("AcStockID", paramAcStockID, True)
                cmd.SetParameter("AcStockUOMID", paramAcStockUOMID, True)

                Dim dt As DataTable = cmd.ExecuteDataTable(SQLConn)
                ' The row check guards the indexing below. CBool turns the 0/1 integers into
                ' Boolean.
                If dt.Rows.Count > 0 Then
                    result = (CBool(dt.Rows(0)("IsExactMatch")), CBool(dt.Rows(0)("IsOtherUOMMatch")))
                End If
            Catch ex As Exception

            Finally
                ' Close runs in Finally here, so the connection is closed even when the query
                ' throws. Disposal by Using would close it as well.
                SQLConn.Close()
            End Try
        End Using
        ' Assigning to the function name sets the return value. The method then ends without an
        ' explicit Return.
        CheckStockID_UOMStatus = result
    End Function

    ''' <summary>
    ''' Runs the same AcCustomer lookup as IsCustomerExists and returns the same results, including
    ''' False on error.
    ''' </summary>
    Public Shared Function IsExists_AcCustomerID(ByVal paramAcCustomerID As String, paramAcDbConnection As AcDBConnection) As Boolean
        Dim isExists As Boolean = False
        Using SQLConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                SQLConn.Open()
                Dim cmd As New SymeTra("SELECT AcCustomerID FROM AcCustomer WHERE AcCustomerID = @AcCustomerID#s")
                cmd.SetParameter("AcCustomerID", paramAcCustomerID, True)
                isExists = cmd.ExecuteDataTable(SQLConn).Rows.Count > 0
                SQLConn.Close()
            Catch ex As Exception
                isExists = False
            End Try
        End Using
        Return isExists
    End Function

    ''' <summary>
    ''' Checks AcPayment for the payment code, returning False on error.
    ''' </summary>
    Public Shared Function IsExists_AcPaymentCode(ByVal paramAcPaymentCode As String, paramAcDbConnection As AcDBConnection) As Boolean
        Dim isExists As Boolean = False
        Using SQLConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                SQLConn.Open()
                Dim cmd As New SymeTra("SELECT AcPaymentCode FROM AcPayment WHERE AcPaymentCode = @AcPaymentCode#s")
                cmd.SetParameter("AcPaymentCode", paramAcPaymentCode, True)
                isExists = cmd.ExecuteDataTable(SQLConn).Rows.Count > 0
                SQLConn.Close()
            Catch ex As Exception
                isExists = False
            End Try
        End Using
        Return isExists
    End Function

    ''' <summary>
    ''' Checks AcBillPaymentMethod for the method ID, returning False on error.
    ''' </summary>
    Public Shared Function IsExists_AcBillPaymentMethodID(ByVal paramAcBillPaymentMethodID As String, paramAcDbConnection As AcDBConnection) As Boolean
        Dim isExists As Boolean = False
        Using SQLConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                SQLConn.Open()
                Dim cmd As New SymeTra("SELECT AcBillPaymentMethodID FROM AcBillPaymentMethod WHERE AcBillPaymentMethodID = @AcBillPaymentMethodID#s")
                cmd.SetParameter("AcBillPaymentMethodID", paramAcBillPaymentMethodID, True)
                isExists = cmd.ExecuteDataTable(SQLConn).Rows.Count > 0
                SQLConn.Close()
            Catch ex As Exception
                isExists = False
            End Try
        End Using
        Return isExists
    End Function

    ''' <summary>
    ''' Fetches one stock's details for an exact company, stock and UOM match, including e-invoice
    ''' classification, tax type, origin country and the sales GL account. On any error it returns a
    ''' fresh DataTable with no rows and no columns, so callers should check Rows.Count before
    ''' reading fields.
    ''' </summary>
    Public Shared Function GetStockInfo(ByVal paramAcCompanyID As String, paramAcStockID As String, paramAcStockUOMID As String, paramAcDbConnection As AcDBConnection) As DataTable
        Dim dtResult As New DataTable
        Using SQLConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                Dim sqlSelect As New StringBuilder
                sqlSelect.AppendLine("SELECT a.AcStockID, a.AcStockUOMID, a.StockBarcode, a.AcEInvoiceItemClassificationID, a.AcEInvoiceItemTaxTypeID, a.AcEInvoiceItemOriginCountryID, sgl.AccountNoSales ")
                sqlSelect.AppendLine("FROM AcStockCompany a")
                ' LEFT JOIN keeps the stock row even when it has no matching GL posting entry for
                ' the company. In that case AccountNoSales comes back as DBNull.
                sqlSelect.AppendLine(" LEFT JOIN Acvw_AcStockGLPosting sgl ")
                sqlSelect.AppendLine(" ON sgl.AcStockGLPostingID = a.AcStockGLPostingID")
                sqlSelect.AppendLine(" AND sgl.AcCompanyID = a.AcCompanyID")
                sqlSelect.AppendLine("WHERE a.AcCompanyID = @AcCompanyID#s")
                sqlSelect.AppendLine(" AND a.AcStockID = @AcStockID#s")
                sqlSelect.AppendLine(" AND a.AcStockUOMID = @AcStockUOMID#s")

                SQLConn.Open()
                Dim sourceCmd As New SymeTra(sqlSelect.ToString)
                sourceCmd.SetParameter("AcCompanyID", paramAcCompanyID, True)
                sourceCmd.SetParameter("AcStockID", paramAcStockID, True)
                sourceCmd.SetParameter("AcStockUOMID", paramAcStockUOMID, True)

                dtResult = sourceCmd.ExecuteDataTable(SQLConn)
                SQLConn.Close()
            Catch ex As Exception

            End Try
        End Using
        GetStockInfo = dtResult
    End Function
    ''' <summary>
    ''' Overload that chooses the UOM itself. Without a usable UOM code it returns the base-UOM row;
    ''' with one it matches the UOM ID by suffix. Calls with three arguments resolve here, because
    ''' the other overload needs four.
    ''' </summary>
    Public Shared Function GetStockInfo(ByVal paramAcCompanyID As String,
                                        paramAcStockID As String,
                                        paramAcDbConnection As AcDBConnection,
                                        Optional ByVal paramUomCode As String = Nothing) As DataTable

        Dim dtResult As New DataTable

        Using SQLConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                ' TryParse fails on Nothing, empty or non-numeric text, and the code also rejects
                ' zero. For example, "12" searches by code 12, while Nothing, "" and "0" fall back
                ' to the base UOM.
                Dim uomCode As Integer = 0
                Dim searchByUomCode As Boolean = False

                ' only when input uomCode value
                If Integer.TryParse(paramUomCode, uomCode) AndAlso uomCode <> 0 Then
                    searchByUomCode = True
                End If

                Dim sqlSelect As New StringBuilder()
                sqlSelect.AppendLine("SELECT a.AcStockID, a.AcStockUOMID, a.StockBarcode, a.AcEInvoiceItemClassificationID, a.AcEInvoiceItemTaxTypeID, a.AcEInvoiceItemOriginCountryID, sgl.AccountNoSales ")
                sqlSelect.AppendLine("FROM AcStockCompany a")
                sqlSelect.AppendLine(" LEFT JOIN Acvw_AcStockGLPosting sgl ")
                sqlSelect.AppendLine(" ON sgl.AcStockGLPostingID = a.AcStockGLPostingID")
                sqlSelect.AppendLine(" AND sgl.AcCompanyID = a.AcCompanyID")
                sqlSelect.AppendLine("WHERE a.AcCompanyID = @AcCompanyID#s")
                sqlSelect.AppendLine(" AND a.AcStockID = @AcStockID#s")

                If Not searchByUomCode Then
                    ' Default path: keep only the row whose UOM is the stock's base UOM.
                    sqlSelect.AppendLine(" AND a.AcStockUOMID = a.AcStockUOMIDBaseID ")
                Else
                    ' The parsed Integer is formatted back to text, not the raw input, and used as
                    ' a suffix pattern. For code 12, the condition is LIKE '%12', which matches
                    ' any UOM ID ending in 12, so more than one row can come back.
                    sqlSelect.AppendLine(String.Format(" AND a.AcStockUOMID LIKE '%{0}' ", uomCode.ToString()))
                End If

                SQLConn.Open()

                Dim sourceCmd As New SymeTra(sqlSelect.ToString)
                sourceCmd.SetParameter("AcCompanyID", paramAcCompanyID, True)
                sourceCmd.SetParameter("AcStockID", paramAcStockID, True)

                dtResult = sourceCmd.ExecuteDataTable(SQLConn)

                SQLConn.Close()

            Catch ex As Exception

            End Try
        End Using

        Return dtResult
    End Function
    ''' <summary>
    ''' Returns the payment and bank-charge GL accounts for a bill payment method. On error it
    ''' returns an empty DataTable with no columns.
    ''' </summary>
    Public Shared Function GetBillPaymentMethodInfo(ByVal paramAcBillPaymentMethodID As String, paramAcDbConnection As AcDBConnection) As DataTable
        Dim dtResult As New DataTable
        Using SQLConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                Dim sqlSelect As New StringBuilder
                sqlSelect.AppendLine("SELECT a.AcBillPaymentMethodID, a.AccountNoPayment, a.AccountNoBankCharge ")
                sqlSelect.AppendLine("FROM AcBillPaymentMethod a")
                sqlSelect.AppendLine("WHERE a.AcBillPaymentMethodID = @AcBillPaymentMethodID#s")

                SQLConn.Open()
                Dim sourceCmd As New SymeTra(sqlSelect.ToString)
                sourceCmd.SetParameter("AcBillPaymentMethodID", paramAcBillPaymentMethodID, True)

                dtResult = sourceCmd.ExecuteDataTable(SQLConn)
                SQLConn.Close()
            Catch ex As Exception

            End Try
        End Using
        GetBillPaymentMethodInfo = dtResult
    End Function
    ''' <summary>
    ''' Returns the stored e-invoice validation UUID for a customer invoice. "NA" is returned when
    ''' the invoice is not found, when the value is DBNull or empty, or on any error, so callers
    ''' test for "NA" rather than for Nothing.
    ''' </summary>
    Public Shared Function GetAcCusInvoiceM_EInvoiceValidationUUID(ByVal paramAcCusInvoiceMID As String, paramAcDbConnection As AcDBConnection) As String
        Dim strValue As String = "NA"
        Dim dtSource As New DataTable
        Using SQLConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                Dim sqlSelect As New StringBuilder
                sqlSelect.AppendLine("SELECT a.EInvoiceValidationUUID")
                sqlSelect.AppendLine("FROM AcCusInvoiceM a")
                sqlSelect.AppendLine("WHERE a.AcCusInvoiceMID = @AcCusInvoiceMID#s")

                SQLConn.Open()
                Dim sourceCmd As New SymeTra(sqlSelect.ToString)
                sourceCmd.SetParameter("AcCusInvoiceMID", paramAcCusInvoiceMID, True)
                dtSource = sourceCmd.ExecuteDataTable(SQLConn)

                If dtSource.Rows.Count > 0 Then
                    ' DataRow.Item returns DBNull for a NULL column, and its ToString is an empty
                    ' string, which IsNullOrEmpty then maps to "NA".
                    Dim finReceiptNumber As String = dtSource.Rows(0).Item("EInvoiceValidationUUID").ToString
                    If String.IsNullOrEmpty(finReceiptNumber) Then
                        strValue = "NA"
                    Else
                        strValue = finReceiptNumber
                    End If
                End If

                SQLConn.Close()
            Catch ex As Exception

            End Try
        End Using
        GetAcCusInvoiceM_EInvoiceValidationUUID = strValue
    End Function

    ''' <summary>
    ''' Same UUID lookup for supplier invoices, but keyed on the supplier's invoice number. When
    ''' several supplier invoices share that number, the UUID comes from the first row returned.
    ''' </summary>
    Public Shared Function GetSupplierInvoiceNumber_EInvoiceValidationUUID(ByVal paramAcSupInvoiceMID As String, paramAcDbConnection As AcDBConnection) As String
        Dim strValue As String = "NA"
        Dim dtSource As New DataTable
        Using SQLConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                Dim sqlSelect As New StringBuilder
                sqlSelect.AppendLine("SELECT a.EInvoiceValidationUUID")
                sqlSelect.AppendLine("FROM AcSupInvoiceM a")
                sqlSelect.AppendLine("WHERE a.SupplierInvoiceNumber = @SupplierInvoiceNumber#s")

                SQLConn.Open()
                Dim sourceCmd As New SymeTra(sqlSelect.ToString)
                sourceCmd.SetParameter("SupplierInvoiceNumber", paramAcSupInvoiceMID, True)
                dtSource = sourceCmd.ExecuteDataTable(SQLConn)

                If dtSource.Rows.Count > 0 Then
                    Dim finReceiptNumber As String = dtSource.Rows(0).Item("EInvoiceValidationUUID").ToString
                    If String.IsNullOrEmpty(finReceiptNumber) Then
                        strValue = "NA"
                    Else
                        strValue = finReceiptNumber
                    End If
                End If

                SQLConn.Close()
            Catch ex As Exception

            End Try
        End Using
        GetSupplierInvoiceNumber_EInvoiceValidationUUID = strValue
    End Function

    ''' <summary>
    ''' Filters and selects the same column, so the result is the input number itself when a
    ''' supplier invoice with it exists, and "NA" otherwise or on error. It works as an existence
    ''' check that returns a string.
    ''' </summary>
    Public Shared Function GetAcSupInvoiceM_SupplierInvoiceNumber(ByVal paramAcSupInvoiceMID As String, paramAcDbConnection As AcDBConnection) As String
        Dim strValue As String = "NA"
        Dim dtSource As New DataTable
        Using SQLConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                Dim sqlSelect As New StringBuilder
                sqlSelect.AppendLine("SELECT a.SupplierInvoiceNumber")
                sqlSelect.AppendLine("FROM AcSupInvoiceM a")
                sqlSelect.AppendLine("WHERE a.SupplierInvoiceNumber = @SupplierInvoiceNumber#s")

                SQLConn.Open()
                Dim sourceCmd As New SymeTra(sqlSelect.ToString)
                sourceCmd.SetParameter("SupplierInvoiceNumber", paramAcSupInvoiceMID, True)
                dtSource = sourceCmd.ExecuteDataTable(SQLConn)

                If dtSource.Rows.Count > 0 Then
                    Dim finReceiptNumber As String = dtSource.Rows(0).Item("SupplierInvoiceNumber").ToString
                    If String.IsNullOrEmpty(finReceiptNumber) Then
                        strValue = "NA"
                    Else
                        strValue = finReceiptNumber
                    End If
                End If

                SQLConn.Close()
            Catch ex As Exception

            End Try
        End Using
        GetAcSupInvoiceM_SupplierInvoiceNumber = strValue
    End Function

    ''' <summary>
    ''' Maps a supplier's invoice number to the internal AcSupInvoiceMID, with "NA" when there is no
    ''' match or an error. With duplicate supplier numbers, the ID comes from the first row
    ''' returned.
    ''' </summary>
    Public Shared Function GetAcSupInvoiceM_AcSupInvoiceMID(ByVal paramAcSupInvoiceMID As String, paramAcDbConnection As AcDBConnection) As String
        Dim strValue As String = "NA"
        Dim dtSource As New DataTable
        Using SQLConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                Dim sqlSelect As New StringBuilder
                sqlSelect.AppendLine("SELECT a.AcSupInvoiceMID")
                sqlSelect.AppendLine("FROM AcSupInvoiceM a")
                sqlSelect.AppendLine("WHERE a.SupplierInvoiceNumber = @SupplierInvoiceNumber#s")

                SQLConn.Open()
                Dim sourceCmd As New SymeTra(sqlSelect.ToString)
                sourceCmd.SetParameter("SupplierInvoiceNumber", paramAcSupInvoiceMID, True)
                dtSource = sourceCmd.ExecuteDataTable(SQLConn)

                If dtSource.Rows.Count > 0 Then
                    Dim finReceiptNumber As String = dtSource.Rows(0).Item("AcSupInvoiceMID").ToString
                    If String.IsNullOrEmpty(finReceiptNumber) Then
                        strValue = "NA"
                    Else
                        strValue = finReceiptNumber
                    End If
                End If

                SQLConn.Close()
            Catch ex As Exception

            End Try
        End Using
        GetAcSupInvoiceM_AcSupInvoiceMID = strValue
    End Function

    ''' <summary>
    ''' Returns the buyer registration and address fields of a customer invoice, with a literal
    ''' match-type label and the invoice ID as the match document number. Unlike the stock lookups,
    ''' it returns Nothing on error, while a successful query with no match returns an empty table.
    ''' </summary>
    Public Shared Function GetAcCusInvoiceM_EInvoiceBuyerInfo(ByVal paramAcCusInvoiceMID As String, paramAcDbConnection As AcDBConnection) As DataTable
        Dim resultDataTable As DataTable = Nothing
        Using SQLConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                Dim sqlSelect As New StringBuilder
                sqlSelect.AppendLine("SELECT a.EInvoiceValidationUUID, 'Customer Invoice' as [EInvoiceMatchType], a.AcCusInvoiceMID as [EInvoiceMatchDocumentNo], ")
                sqlSelect.AppendLine(" a.EInvoiceRegName_Buyer, a.EInvoiceRegTIN_Buyer, a.EInvoiceRegNumber_Buyer, a.EInvoiceBuyerIsMalaysian, ")
                sqlSelect.AppendLine(" a.EInvoiceBuyerRegType, a.EInvoiceBuyerRegNumber_NRIC, ")
                sqlSelect.AppendLine(" a.EInvoiceBuyerRegNumber_PASSPORT, a.EInvoiceBuyerRegNumber_BRN, a.EInvoiceBuyerRegNumber_ARMY, ")
                sqlSelect.AppendLine(" a.EInvoiceRegSSTNumber_Buyer, a.EInvoiceRegEmail_Buyer, a.EInvoiceRegContactNumber_Buyer, ")
                sqlSelect.AppendLine(" a.EInvoiceAddressLine0_Buyer, a.EInvoiceAddressLine1_Buyer, a.EInvoiceAddressLine2_Buyer, ")
                sqlSelect.AppendLine(" a.EInvoiceAddressPostalZone_Buyer, a.EInvoiceAddressCityName_Buyer, a.AcEInvoiceAddressStateID_Buyer, a.AcEInvoiceAddressCountryID_Buyer ")
                sqlSelect.AppendLine("FROM AcCusInvoiceM a")
                sqlSelect.AppendLine("WHERE a.AcCusInvoiceMID = @AcCusInvoiceMID#s")
                ' Only rows with a non-empty UUID and one of the three listed document-flow states
                ' are returned. An invoice that exists but was never submitted or validated
                ' therefore comes back as zero rows.
                sqlSelect.AppendLine(" AND ISNULL(a.EInvoiceValidationUUID, '') <> '' ")
                sqlSelect.AppendLine(" AND a.AcEInvoiceDocumentFlowID IN ('Accepted', 'Submitted', 'Validated - Success') ")

                SQLConn.Open()
                Dim sourceCmd As New SymeTra(sqlSelect.ToString)
                sourceCmd.SetParameter("AcCusInvoiceMID", paramAcCusInvoiceMID, True)
                resultDataTable = sourceCmd.ExecuteDataTable(SQLConn)

                SQLConn.Close()
            Catch ex As Exception

            End Try
        End Using
        GetAcCusInvoiceM_EInvoiceBuyerInfo = resultDataTable
    End Function

    ''' <summary>
    ''' Supplier-side counterpart that returns supplier registration, business activity, tourism tax
    ''' and address fields for an internal supplier invoice ID. It uses the same UUID and
    ''' document-flow filter, and returns Nothing on error.
    ''' </summary>
    Public Shared Function GetAcSupInvoiceM_EInvoiceSupplierInfo(ByVal paramAcSupInvoiceMID As String, paramAcDbConnection As AcDBConnection) As DataTable
        Dim resultDataTable As DataTable = Nothing
        Using SQLConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                Dim sqlSelect As New StringBuilder
                sqlSelect.AppendLine("SELECT a.EInvoiceValidationUUID, 'Suptomer Invoice' as [EInvoiceMatchType], a.AcSupInvoiceMID as [EInvoiceMatchDocumentNo], ")
                sqlSelect.AppendLine(" a.EInvoiceRegName_Supplier, a.EInvoiceRegTIN_Supplier, a.EInvoiceRegNumber_Supplier, a.EInvoiceSupplierIsMalaysian, ")
                sqlSelect.AppendLine(" a.EInvoiceSupplierRegType, a.EInvoiceSupplierRegNumber_NRIC, a.AcEInvoiceSupplierMSICID_Supplier, a.EInvoiceRegBusinessActivityDescription_Supplier, a.EInvoiceRegTourismTaxRegNumber_Supplier, ")
                sqlSelect.AppendLine(" a.EInvoiceSupplierRegNumber_PASSPORT, a.EInvoiceSupplierRegNumber_BRN, a.EInvoiceSupplierRegNumber_ARMY, ")
                sqlSelect.AppendLine(" a.EInvoiceRegSSTNumber_Supplier, a.EInvoiceRegEmail_Supplier, a.EInvoiceRegContactNumber_Supplier, ")
                sqlSelect.AppendLine(" a.EInvoiceAddressLine0_Supplier, a.EInvoiceAddressLine1_Supplier, a.EInvoiceAddressLine2_Supplier, ")
                sqlSelect.AppendLine(" a.EInvoiceAddressPostalZone_Supplier, a.EInvoiceAddressCityName_Supplier, a.AcEInvoiceAddressStateID_Supplier, a.AcEInvoiceAddressCountryID_Supplier ")
                sqlSelect.AppendLine("FROM AcSupInvoiceM a")
                sqlSelect.AppendLine("WHERE a.AcSupInvoiceMID = @AcSupInvoiceMID#s")
                sqlSelect.AppendLine(" AND ISNULL(a.EInvoiceValidationUUID, '') <> '' ")
                sqlSelect.AppendLine(" AND a.AcEInvoiceDocumentFlowID IN ('Accepted', 'Submitted', 'Validated - Success') ")

                SQLConn.Open()
                Dim sourceCmd As New SymeTra(sqlSelect.ToString)
                sourceCmd.SetParameter("AcSupInvoiceMID", paramAcSupInvoiceMID, True)
                resultDataTable = sourceCmd.ExecuteDataTable(SQLConn)

                SQLConn.Close()
            Catch ex As Exception

            End Try
        End Using
        GetAcSupInvoiceM_EInvoiceSupplierInfo = resultDataTable
    End Function

    ''' <summary>
    ''' Same supplier fields, but keyed on the supplier's invoice number. EInvoiceMatchDocumentNo is
    ''' taken from the stored column of that name instead of the internal ID. Any number of matching
    ''' rows can be returned.
    ''' </summary>
    Public Shared Function GetSupplierInvoiceNumber_EInvoiceSupplierInfo(ByVal paramAcSupInvoiceMID As String, paramAcDbConnection As AcDBConnection) As DataTable
        Dim resultDataTable As DataTable = Nothing
        Using SQLConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                Dim sqlSelect As New StringBuilder
                sqlSelect.AppendLine("SELECT a.EInvoiceValidationUUID, 'Suptomer Invoice' as [EInvoiceMatchType], a.EInvoiceMatchDocumentNo as [EInvoiceMatchDocumentNo], ")
                sqlSelect.AppendLine(" a.EInvoiceRegName_Supplier, a.EInvoiceRegTIN_Supplier, a.EInvoiceRegNumber_Supplier, a.EInvoiceSupplierIsMalaysian, ")
                sqlSelect.AppendLine(" a.EInvoiceSupplierRegType, a.EInvoiceSupplierRegNumber_NRIC, a.AcEInvoiceSupplierMSICID_Supplier, a.EInvoiceRegBusinessActivityDescription_Supplier, a.EInvoiceRegTourismTaxRegNumber_Supplier, ")
                sqlSelect.AppendLine(" a.EInvoiceSupplierRegNumber_PASSPORT, a.EInvoiceSupplierRegNumber_BRN, a.EInvoiceSupplierRegNumber_ARMY, ")
                sqlSelect.AppendLine(" a.EInvoiceRegSSTNumber_Supplier, a.EInvoiceRegEmail_Supplier, a.EInvoiceRegContactNumber_Supplier, ")
                sqlSelect.AppendLine(" a.EInvoiceAddressLine0_Supplier, a.EInvoiceAddressLine1_Supplier, a.EInvoiceAddressLine2_Supplier, ")
                sqlSelect.AppendLine(" a.EInvoiceAddressPostalZone_Supplier, a.EInvoiceAddressCityName_Supplier, a.AcEInvoiceAddressStateID_Supplier, a.AcEInvoiceAddressCountryID_Supplier ")
                sqlSelect.AppendLine("FROM AcSupInvoiceM a")
                sqlSelect.AppendLine("WHERE a.SupplierInvoiceNumber = @SupplierInvoiceNumber#s")
                sqlSelect.AppendLine(" AND ISNULL(a.EInvoiceValidationUUID, '') <> '' ")
                sqlSelect.AppendLine(" AND a.AcEInvoiceDocumentFlowID IN ('Accepted', 'Submitted', 'Validated - Success') ")

                SQLConn.Open()
                Dim sourceCmd As New SymeTra(sqlSelect.ToString)
                sourceCmd.SetParameter("SupplierInvoiceNumber", paramAcSupInvoiceMID, True)
                resultDataTable = sourceCmd.ExecuteDataTable(SQLConn)

                SQLConn.Close()
            Catch ex As Exception

            End Try
        End Using
        GetSupplierInvoiceNumber_EInvoiceSupplierInfo = resultDataTable
    End Function

    ''' <summary>
    ''' UUID lookup for cash sales by DocumentNo in AcCSM. Like the other UUID getters, it yields
    ''' "NA" for not found, empty, DBNull or error.
    ''' </summary>
    Public Shared Function GetAcCSM_EInvoiceValidationUUID(ByVal paramDocumentNo As String, paramAcDbConnection As AcDBConnection) As String
        Dim strValue As String = "NA"
        Dim dtSource As New DataTable
        Using SQLConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                Dim sqlSelect As New StringBuilder
                sqlSelect.AppendLine("SELECT a.EInvoiceValidationUUID")
                sqlSelect.AppendLine("FROM AcCSM a")
                sqlSelect.AppendLine("WHERE a.DocumentNo = @DocumentNo#s")

                SQLConn.Open()
                Dim sourceCmd As New SymeTra(sqlSelect.ToString)
                sourceCmd.SetParameter("DocumentNo", paramDocumentNo, True)
                dtSource = sourceCmd.ExecuteDataTable(SQLConn)

                If dtSource.Rows.Count > 0 Then
                    Dim finReceiptNumber As String = dtSource.Rows(0).Item("EInvoiceValidationUUID").ToString
                    If String.IsNullOrEmpty(finReceiptNumber) Then
                        strValue = "NA"
                    Else
                        strValue = finReceiptNumber
                    End If
                End If

                SQLConn.Close()
            Catch ex As Exception

            End Try
        End Using
        GetAcCSM_EInvoiceValidationUUID = strValue
    End Function

    ''' <summary>
    ''' Runs the import procedure once per ID on a single open connection. The ID is also used as
    ''' the salesman name, and group "NA" is assigned. IsUpdateIfExists "N" asks the procedure not
    ''' to change salesmen that already exist. Because the Try wraps the whole loop, one failing ID
    ''' stops the remaining IDs and the result is False. An empty list only opens and closes the connection.
    ''' </summary>
    Public Shared Function DoAddSalesmans(ByVal lstSalesmanIDs As List(Of String), paramAcDbConnection As AcDBConnection) As Boolean
        Dim returnValue As Boolean = False
        Using dbConnection As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                dbConnection.Open()
                For Each strSalesmanID As String In lstSalesmanIDs
                    Dim sqlSelect As New StringBuilder
                    sqlSelect.AppendLine("EXEC pfImportAcSalesmanAddNewUpdateExists @AcSalesmanID, @AcSalesmanName, @AcSalesmanGroupID, @SmPhoneNumber, @SmEmail, @SmCountry, @SmRegion, @SmCity, @SmPostalCode, @SmAddress, @SmNotes, @Active, @CommissionPercentage, @AcUserID, @IsUpdateIfExists")

                    Dim sqlCmd As New SqlCommand(sqlSelect.ToString, dbConnection)
                    sqlCmd.CommandType = CommandType.Text
                    sqlCmd.CommandTimeout = 300

                    sqlCmd.Parameters.AddWithValue("AcSalesmanID", strSalesmanID)
                    sqlCmd.Parameters.AddWithValue("AcSalesmanName", strSalesmanID)
                    sqlCmd.Parameters.AddWithValue("AcSalesmanGroupID", "NA")
                    sqlCmd.Parameters.AddWithValue("SmPhoneNumber", String.Empty)
                    sqlCmd.Parameters.AddWithValue("SmEmail", String.Empty)
                    sqlCmd.Parameters.AddWithValue("SmCountry", String.Empty)
                    sqlCmd.Parameters.AddWithValue("SmRegion", String.Empty)
                    sqlCmd.Parameters.AddWithValue("SmCity", String.Empty)
                    sqlCmd.Parameters.AddWithValue("SmPostalCode", String.Empty)
                    sqlCmd.Parameters.AddWithValue("SmAddress", String.Empty)
                    sqlCmd.Parameters.AddWithValue("SmNotes", String.Empty)
                    sqlCmd.Parameters.AddWithValue("Active", "Y")
                    sqlCmd.Parameters.AddWithValue("CommissionPercentage", 0)
                    sqlCmd.Parameters.AddWithValue("AcUserID", "SMART")
                    sqlCmd.Parameters.AddWithValue("IsUpdateIfExists", "N")

                    sqlCmd.ExecuteNonQuery()

                Next
                returnValue = True
                dbConnection.Close()
            Catch ex As Exception

            End Try
        End Using
        DoAddSalesmans = returnValue
    End Function

    ''' <summary>
    ''' Runs the term import procedure once per ID on one open connection. Each new term gets its ID
    ''' as its description and zero term days, and IsUpdateIfExists "N" is passed as with salesmen.
    ''' An exception stops the loop, skips setting returnValue and returns False; the terms already
    ''' processed are not rolled back.
    ''' </summary>
    Public Shared Function DoAddTerms(ByVal lstTermIDs As List(Of String), paramAcDbConnection As AcDBConnection) As Boolean
        Dim returnValue As Boolean = False
        Using dbConnection As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                dbConnection.Open()
                For Each strTermsID As String In lstTermIDs
                    Dim sqlSelect As New StringBuilder
                    sqlSelect.AppendLine("EXEC pfImportAcTermAddNewUpdateExists @AcTermID, @AcTermDesc, @TermDays,@AcUserID, @IsUpdateIfExists")

                    Dim sqlCmd As New SqlCommand(sqlSelect.ToString, dbConnection)
                    sqlCmd.CommandType = CommandType.Text
                    sqlCmd.CommandTimeout = 300

                    sqlCmd.Parameters.AddWithValue("AcTermID", strTermsID)
                    sqlCmd.Parameters.AddWithValue("AcTermDesc", strTermsID)
                    ' Zero term days is passed for every term, since only the IDs are known here.
                    sqlCmd.Parameters.AddWithValue("TermDays", 0)
                    sqlCmd.Parameters.AddWithValue("AcUserID", "SMART")
                    sqlCmd.Parameters.AddWithValue("IsUpdateIfExists", "N")

                    sqlCmd.ExecuteNonQuery()

                Next
                returnValue = True
                dbConnection.Close()
            Catch ex As Exception

            End Try
        End Using
        DoAddTerms = returnValue
    End Function

    ''' <summary>
    ''' Runs pfImportAcStockCompanyAddNewMultiUOM once for a single company, stock and UOM.
    ''' Exceptions from Open or the procedure are swallowed, so the caller gets no error details.
    ''' </summary>
    Public Shared Function DoAddStockForMultiUOM(ByVal paramAcCompanyID As String, paramAcStockID As String, paramAcStockUOMID As String, paramAcDbConnection As AcDBConnection) As Boolean
        Dim returnValue As Boolean = False
        Using dbConnection As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                dbConnection.Open()
                Dim sqlSelect As New StringBuilder
                sqlSelect.AppendLine("EXEC pfImportAcStockCompanyAddNewMultiUOM @AcCompanyID, @AcStockID, @AcStockUOMID")

                Dim sqlCmd As New SqlCommand(sqlSelect.ToString, dbConnection)
                sqlCmd.CommandType = CommandType.Text
                sqlCmd.CommandTimeout = 300

                sqlCmd.Parameters.AddWithValue("AcCompanyID", paramAcCompanyID)
                sqlCmd.Parameters.AddWithValue("AcStockID", paramAcStockID)
                sqlCmd.Parameters.AddWithValue("AcStockUOMID", paramAcStockUOMID)

                sqlCmd.ExecuteNonQuery()
                dbConnection.Close()
            Catch ex As Exception

            End Try
        End Using
        DoAddStockForMultiUOM = returnValue
    End Function
    ''' <summary>
    ''' Finds a customer by the e-invoice registration number stored on AcCustomer. It returns
    ''' Nothing when there is no match or on any error. When several customers share the number, the
    ''' first row returned is used.
    ''' </summary>
    Public Shared Function GetAcCustomerIDByEInvoiceRegNumber(ByVal EInvoiceRegNumber As String, paramAcDbConnection As AcDBConnection) As String
        Dim strCustomerID As String = Nothing
        Using SQLConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                Dim sqlSelect As New StringBuilder
                sqlSelect.AppendLine("SELECT AcCustomerID ")
                sqlSelect.AppendLine("FROM AcCustomer a")
                sqlSelect.AppendLine("WHERE a.EInvoiceRegNumber = @EInvoiceRegNumber#s")

                SQLConn.Open()
                Dim sourceCmd As New SymeTra(sqlSelect.ToString)
                sourceCmd.SetParameter("EInvoiceRegNumber", EInvoiceRegNumber, True)
                Dim dt As DataTable = sourceCmd.ExecuteDataTable(SQLConn)
                If dt.Rows.Count > 0 Then
                    strCustomerID = dt.Rows(0).Item("AcCustomerID")
                End If
                SQLConn.Close()
            Catch ex As Exception
                strCustomerID = Nothing
            End Try
        End Using
        GetAcCustomerIDByEInvoiceRegNumber = strCustomerID
    End Function

    ''' <summary>
    ''' Turns raw tax-type input into one canonical form. Null, empty or whitespace-only input gives
    ''' "06". Integers from 0 to 99 are zero-padded to two digits, so " 6 " gives "06" and "006"
    ''' gives "06". Anything else is trimmed and upper-cased, so "e" gives "E" and "100" stays
    ''' "100".
    ''' </summary>
    Public Shared Function NormalizeEInvoiceItemTaxTypeID(ByVal paramValue As String) As String
        Dim strValue As String = String.Empty

        If paramValue IsNot Nothing Then
            ' Non-breaking spaces, common in pasted spreadsheet cells, are turned into ordinary
            ' spaces before trimming, so a value surrounded by them still normalizes.
            strValue = paramValue.Replace(ChrW(160), " "c).Trim()
        End If

        If strValue.Length = 0 Then
            Return DEFAULT_EINVOICE_ITEM_TAX_TYPE_ID
        End If

        Dim intTaxTypeID As Integer = 0

        If Integer.TryParse(strValue, intTaxTypeID) Then
            ' The range check keeps padding to two-digit codes. A negative number or one above 99
            ' skips padding and falls through as its trimmed text.
            If intTaxTypeID >= 0 AndAlso intTaxTypeID <= 99 Then
                Return intTaxTypeID.ToString("00")
            End If
        End If

        Return strValue.ToUpper()
    End Function

    ''' <summary>
    ''' Reads a tax type from a DataRow by column name. A null row, a missing column and a DBNull
    ''' cell all return the default "06" instead of throwing. Any other cell value goes through
    ''' NormalizeEInvoiceItemTaxTypeID.
    ''' </summary>
    Public Shared Function GetEInvoiceItemTaxTypeIDFromRow(ByVal paramRow As DataRow, ByVal paramColumnName As String) As String
        If paramRow Is Nothing Then Return DEFAULT_EINVOICE_ITEM_TAX_TYPE_ID
        If Not paramRow.Table.Columns.Contains(paramColumnName) Then Return DEFAULT_EINVOICE_ITEM_TAX_TYPE_ID
        If IsDBNull(paramRow(paramColumnName)) Then Return DEFAULT_EINVOICE_ITEM_TAX_TYPE_ID

        Return NormalizeEInvoiceItemTaxTypeID(paramRow(paramColumnName).ToString())
    End Function

    ''' <summary>
    ''' Returns True only when the cell exists, is not DBNull, and still has text after non-breaking
    ''' spaces are turned into ordinary spaces and the value is trimmed. A cell holding only spaces
    ''' counts as not keyed in. This is how it differs from GetEInvoiceItemTaxTypeIDFromRow, which
    ''' substitutes a default.
    ''' </summary>
    Public Shared Function IsExcelValueKeyedIn(ByVal paramRow As DataRow, ByVal paramColumnName As String) As Boolean
        If paramRow Is Nothing Then Return False
        If Not paramRow.Table.Columns.Contains(paramColumnName) Then Return False
        If IsDBNull(paramRow(paramColumnName)) Then Return False

        Dim strValue As String = paramRow(paramColumnName).ToString().Replace(ChrW(160), " "c).Trim()

        Return strValue.Length > 0
    End Function

    ''' <summary>
    ''' Trims and upper-cases before an exact compare against the whitelist, so " sv6 " is allowed
    ''' but "SV 6" and "SV06" are not. Null or blank input returns False.
    ''' </summary>
    Public Shared Function IsAllowedImportTaxID(ByVal paramAcTaxID As String) As Boolean
        Dim strTaxID As String = String.Empty

        If paramAcTaxID IsNot Nothing Then
            strTaxID = paramAcTaxID.Replace(ChrW(160), " "c).Trim().ToUpper()
        End If

        If strTaxID.Length = 0 Then
            Return False
        End If

        For Each tax In ALLOWED_IMPORT_TAX_ID_LIST
            If tax = strTaxID Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Joins the whitelist for display, giving "SV0, SV6, SV8, SL0, SL5, SL10".
    ''' </summary>
    Public Shared Function GetAllowedImportTaxIDDisplayList() As String
        Return String.Join(", ", ALLOWED_IMPORT_TAX_ID_LIST)
    End Function

    ''' <summary>
    ''' The input is normalized first, so null, blank, "6" and "06" are all the default type, and
    ''' "e" is the exempted type; these return False. Any other value, such as "01", returns True,
    ''' even if it is not a real tax type; IsExists_AcEInvoiceItemTaxTypeID checks the database.
    ''' </summary>
    Public Shared Function IsTaxableEInvoiceItemTaxTypeID(ByVal paramAcEInvoiceItemTaxTypeID As String) As Boolean
        Dim strTaxType As String = NormalizeEInvoiceItemTaxTypeID(paramAcEInvoiceItemTaxTypeID)

        If strTaxType = DEFAULT_EINVOICE_ITEM_TAX_TYPE_ID Then Return False
        If strTaxType = EINVOICE_ITEM_TAX_TYPE_ID_EXEMPTED Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Returns the normalized tax type of the first detail row as the document's tax type.
    ''' paramIsMixed is reset to False on entry and set to True when any row normalizes to a
    ''' different value. A null or empty table returns "06" and not mixed. Because values are
    ''' compared after normalization, rows holding "6" and "06" do not count as mixed.
    ''' </summary>
    Public Shared Function GetDocumentEInvoiceItemTaxTypeID(ByVal paramDetail As DataTable, ByVal paramColumnName As String, ByRef paramIsMixed As Boolean) As String
        paramIsMixed = False

        If paramDetail Is Nothing OrElse paramDetail.Rows.Count = 0 Then
            Return DEFAULT_EINVOICE_ITEM_TAX_TYPE_ID
        End If

        ' A missing column makes every row read as the default "06", so that case reports a single
        ' type rather than a mixed one.
        Dim strFirstTaxType As String = GetEInvoiceItemTaxTypeIDFromRow(paramDetail.Rows(0), paramColumnName)

        ' The loop starts again at row 0, which always equals the first value. It stops at the
        ' first difference, because one difference is enough to mark the document as mixed.
        For Each drRow As DataRow In paramDetail.Rows
            If GetEInvoiceItemTaxTypeIDFromRow(drRow, paramColumnName) <> strFirstTaxType Then
                paramIsMixed = True
                Exit For
            End If
        Next

        Return strFirstTaxType
    End Function

    ''' <summary>
    ''' Checks that the tax type is defined in AcEInvoiceItemTaxType. The value is compared exactly
    ''' as passed, so callers should normalize it first, for example "6" to "06". Any error gives
    ''' False.
    ''' </summary>
    Public Shared Function IsExists_AcEInvoiceItemTaxTypeID(ByVal paramAcEInvoiceItemTaxTypeID As String, paramAcDbConnection As AcDBConnection) As Boolean
        Dim returnValue As Boolean = False
        Using dbConnection As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                Dim sqlSelect As New StringBuilder
                sqlSelect.AppendLine("SELECT AcEInvoiceItemTaxTypeID ")
                sqlSelect.AppendLine("FROM AcEInvoiceItemTaxType")
                sqlSelect.AppendLine("WHERE AcEInvoiceItemTaxTypeID = @AcEInvoiceItemTaxTypeID#s")
                ' Inactive tax types count as not existing, so a code that is defined but disabled
                ' returns False.
                sqlSelect.AppendLine("AND IsActive = 'Y'")


                dbConnection.Open()
                Dim sourceCmd As New SymeTra(sqlSelect.ToString)
                sourceCmd.SetParameter("AcEInvoiceItemTaxTypeID", paramAcEInvoiceItemTaxTypeID, True)
                returnValue = sourceCmd.ExecuteDataTable(dbConnection).Rows.Count > 0
                dbConnection.Close()
            Catch ex As Exception
                returnValue = False
            End Try
        End Using
        IsExists_AcEInvoiceItemTaxTypeID = returnValue
    End Function

End Class
