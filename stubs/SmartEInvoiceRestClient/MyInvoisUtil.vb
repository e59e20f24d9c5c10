' Stands in for SmartEInvoiceRestClient's MyInvoisUtil and MyInvoisTransactionM: the transaction read
' from the e-invoice DataTables, the UBL 2.1 XML invoice built from it and signed the MyInvois way
' (XAdES enveloped signature, RSA-SHA256, with the PKCS#12 soft certificate), and the Base64 and
' SHA-256 helpers the submission needs.
Imports System.Data
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Text
Imports System.Xml
Imports System.Xml.Linq

Namespace Global.SmartEInvoiceRestClient.SmartEInvoiceRestClient

    ''' <summary>
    ''' One e-invoice transaction: the header columns of its master row, the state of its
    ''' submission, and the tables the document is built from.
    ''' </summary>
    Public Class MyInvoisTransactionM
        Public Property AcEInvoiceTransactionMID As String
        Public Property AcEInvoiceDocumentFlowID As String
        Public Property AcEInvoiceDocumentStatusID As String
        Public Property AcEInvoiceDocumentOverallStatusID As String
        Public Property EInvoiceDocumentNumber As String
        Public Property EInvoiceVersion As String
        Public Property EInvoiceProcessLog As String
        Public Property EInvoiceProcessName As String
        Public Property EInvoiceProcessBy As String
        Public Property EInvoiceProcessStartDate As Date
        Public Property EInvoiceProcessEndDate As Date
        Public Property EInvoiceSubmissionUUID As String
        Public Property EInvoiceValidationUUID As String
        Public Property EInvoiceValidationDateTime As Date
        Public Property EInvoiceValidationDate As Date
        Public Property EInvoiceValidationLink As String
        Public Property EInvoiceSubmissionRequestDate As Date
        Public Property EInvoiceSubmissionRequestBy As String
        Public Property EInvoiceSubmissionRequestBody As String
        Public Property EInvoiceSubmissionResponseDate As Date
        Public Property EInvoiceSubmissionResponseBy As String
        Public Property EInvoiceSubmissionResponseBody As String
        Public Property EInvoiceSubmissionResponseIsError As String
        Public Property EInvoiceSubmissionResponseErrorHttpStatusCode As String
        Public Property EInvoiceSubmissionResponseErrorCode As String
        Public Property EInvoiceSubmissionResponseErrorMessage As String
        Public Property EInvoiceSubmissionResponseErrorTarget As String
        Public Property EInvoiceSubmissionResponseErrorDetails As String
        Public Property EInvoiceSubmissionDocumentUUID As String
        Public Property EInvoiceSubmissionDocumentInvoiceCodeNumber As String
        Public Property EInvoiceSubmissionDocumentIsRejected As String
        Public Property EInvoiceSubmissionDocumentRejectedErrorCode As String
        Public Property EInvoiceSubmissionDocumentRejectedErrorMessage As String
        Public Property EInvoiceSubmissionDocumentRejectedErrorTarget As String
        Public Property EInvoiceSubmissionDocumentRejectedErrorDetails As String
        Public Property EInvoiceGetSubmissionRequestDate As Date
        Public Property EInvoiceGetSubmissionRequestBy As String
        Public Property EInvoiceGetSubmissionRequestBody As String
        Public Property EInvoiceGetSubmissionResponseDate As Date
        Public Property EInvoiceGetSubmissionResponseBy As String
        Public Property EInvoiceGetSubmissionResponseBody As String
        Public Property EInvoiceGetSubmissionResponseIsError As String
        Public Property EInvoiceGetSubmissionResponseErrorHttpStatusCode As String
        Public Property EInvoiceGetSubmissionResponseErrorCode As String
        Public Property EInvoiceGetSubmissionResponseErrorMessage As String
        Public Property EInvoiceGetSubmissionResponseErrorTarget As String
        Public Property EInvoiceGetSubmissionResponseErrorDetails As String
        Public Property EInvoiceGetSubmissionOutputSubmissionUUID As String
        Public Property EInvoiceGetSubmissionOutputDocumentCount As Integer
        Public Property EInvoiceGetSubmissionOutputDateTimeReceived As Date
        Public Property EInvoiceGetSubmissionOutputOverallStatus As String
        Public Property EInvoiceGetSubmissionOutputDocumentUUID As String
        Public Property EInvoiceGetSubmissionOutputDocumentSubmissionUUID As String
        Public Property EInvoiceGetSubmissionOutputDocumentLongID As String
        Public Property EInvoiceGetSubmissionOutputDocumentInternalID As String
        Public Property EInvoiceGetSubmissionOutputDocumentTypeName As String
        Public Property EInvoiceGetSubmissionOutputDocumentTypeVersionName As String
        Public Property EInvoiceGetSubmissionOutputDocumentIssuerTIN As String
        Public Property EInvoiceGetSubmissionOutputDocumentIssuerName As String
        Public Property EInvoiceGetSubmissionOutputDocumentReceiverID As String
        Public Property EInvoiceGetSubmissionOutputDocumentReceiverName As String
        Public Property EInvoiceGetSubmissionOutputDocumentDateTimeIssued As Date
        Public Property EInvoiceGetSubmissionOutputDocumentDateTimeReceived As Date
        Public Property EInvoiceGetSubmissionOutputDocumentDateTimeValidated As Date
        Public Property EInvoiceGetSubmissionOutputDocumentTotalSales As Decimal
        Public Property EInvoiceGetSubmissionOutputDocumentTotalDiscount As Decimal
        Public Property EInvoiceGetSubmissionOutputDocumentNetAmount As Decimal
        Public Property EInvoiceGetSubmissionOutputDocumentTotal As Decimal
        Public Property EInvoiceGetSubmissionOutputDocumentStatus As String
        Public Property EInvoiceGetSubmissionOutputCancelDateTime As Date
        Public Property EInvoiceGetSubmissionOutputRejectRequestDateTime As Date
        Public Property EInvoiceGetSubmissionOutputDocumentStatusReason As String
        Public Property EInvoiceGetSubmissionOutputDocumentCreatedByUserID As String

        Friend Property Master As DataRow
        Friend Property Details As DataTable
        Friend Property MatchDocuments As DataTable
    End Class

    Public NotInheritable Class MyInvoisUtil

        Private Shared ReadOnly NsInvoice As XNamespace = "urn:oasis:names:specification:ubl:schema:xsd:Invoice-2"
        Private Shared ReadOnly Cac As XNamespace = "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2"
        Private Shared ReadOnly Cbc As XNamespace = "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"
        Private Shared ReadOnly Ext As XNamespace = "urn:oasis:names:specification:ubl:schema:xsd:CommonExtensionComponents-2"
        Private Shared ReadOnly Sig As XNamespace = "urn:oasis:names:specification:ubl:schema:xsd:CommonSignatureComponents-2"
        Private Shared ReadOnly Sac As XNamespace = "urn:oasis:names:specification:ubl:schema:xsd:SignatureAggregateComponents-2"
        Private Shared ReadOnly Sbc As XNamespace = "urn:oasis:names:specification:ubl:schema:xsd:SignatureBasicComponents-2"
        Private Shared ReadOnly Ds As XNamespace = "http://www.w3.org/2000/09/xmldsig#"
        Private Shared ReadOnly Xades As XNamespace = "http://uri.etsi.org/01903/v1.3.2#"

        ''' <summary>
        ''' Reads the transaction from its master table (first row: every column whose name matches
        ''' a property fills it), its detail lines and, for notes, the documents it refers to.
        ''' </summary>
        Public Shared Function InitializeTransaction(paramMaster As DataTable, paramDetail As DataTable, Optional paramMatchDocumentAs As DataTable = Nothing) As MyInvoisTransactionM
            Dim myTransaction As New MyInvoisTransactionM With {
                .Master = paramMaster.Rows(0),
                .Details = paramDetail,
                .MatchDocuments = paramMatchDocumentAs}
            For Each myColumn As DataColumn In paramMaster.Columns
                Dim myProperty As PropertyInfo = GetType(MyInvoisTransactionM).GetProperty(myColumn.ColumnName, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                Dim myValue As Object = myTransaction.Master(myColumn)
                If myProperty IsNot Nothing AndAlso myProperty.CanWrite AndAlso Not IsDBNull(myValue) Then
                    Try
                        myProperty.SetValue(myTransaction, Convert.ChangeType(myValue, myProperty.PropertyType, CultureInfo.InvariantCulture))
                    Catch ex As FormatException
                        ' A value of another form (an empty date, say) leaves the property unset.
                    End Try
                End If
            Next
            Return myTransaction
        End Function

        Public Shared Function ConvertToBase64(paramText As String) As String
            Return Convert.ToBase64String(Encoding.UTF8.GetBytes(paramText))
        End Function

        ''' <summary>
        ''' The SHA-256 of the UTF-8 text as lowercase hex, the documentHash MyInvois checks.
        ''' </summary>
        Public Shared Function ComputeSHA256Hash(paramText As String) As String
            Using mySha As SHA256 = SHA256.Create()
                Return String.Concat(mySha.ComputeHash(Encoding.UTF8.GetBytes(paramText)).Select(Function(b) b.ToString("x2")))
            End Using
        End Function

        ''' <summary>
        ''' Builds the UBL invoice of the transaction and signs it with the soft certificate
        ''' (.p12/.pfx) paramCertFileName, a path or a file beside the program. Which certificate
        ''' that is (the taxpayer's or the intermediary's, paramIsTaxpayer) is the caller's choice;
        ''' the signing is the same. Without a certificate file name the document is left unsigned.
        ''' Returns the document as one line of XML.
        ''' </summary>
        Public Shared Function GenerateDocumentWithDigitalSignature(paramTransaction As MyInvoisTransactionM, paramIsTaxpayer As Boolean, paramCertFileName As String, paramCertPassword As String, Optional paramSigningTime As Date? = Nothing) As String
            Dim myInvoice As XElement = BuildInvoice(paramTransaction)
            If Not String.IsNullOrEmpty(paramCertFileName) Then
                Dim myCertificate As New X509Certificate2(Path.Combine(AppContext.BaseDirectory, paramCertFileName), paramCertPassword, X509KeyStorageFlags.Exportable)
                SignInvoice(myInvoice, myCertificate, If(paramSigningTime, Date.UtcNow))
            End If
            Return myInvoice.ToString(SaveOptions.DisableFormatting)
        End Function

#Region "UBL document"

        Private Shared Function BuildInvoice(paramTransaction As MyInvoisTransactionM) As XElement
            Dim m As DataRow = paramTransaction.Master
            Dim myCurrency As String = Text(m, "AcEInvoiceCurrencyID", "MYR")
            Dim myIssued As Date = Date.UtcNow

            Dim myInvoice As New XElement(NsInvoice + "Invoice",
                New XAttribute(XNamespace.Xmlns + "cac", Cac), New XAttribute(XNamespace.Xmlns + "cbc", Cbc), New XAttribute(XNamespace.Xmlns + "ext", Ext),
                New XElement(Cbc + "ID", paramTransaction.EInvoiceDocumentNumber),
                New XElement(Cbc + "IssueDate", myIssued.ToString("yyyy-MM-dd")),
                New XElement(Cbc + "IssueTime", myIssued.ToString("HH:mm:ss") & "Z"),
                New XElement(Cbc + "InvoiceTypeCode", New XAttribute("listVersionID", If(paramTransaction.EInvoiceVersion, "1.1")), Text(m, "AcEInvoiceDocumentTypeID", "01")),
                New XElement(Cbc + "DocumentCurrencyCode", myCurrency),
                New XElement(Cbc + "TaxCurrencyCode", "MYR"))

            If Has(m, "EInvoiceBillingPeriodStartDate") Then
                myInvoice.Add(New XElement(Cac + "InvoicePeriod",
                    New XElement(Cbc + "StartDate", CDate(m("EInvoiceBillingPeriodStartDate")).ToString("yyyy-MM-dd")),
                    New XElement(Cbc + "EndDate", CDate(m("EInvoiceBillingPeriodEndDate")).ToString("yyyy-MM-dd")),
                    New XElement(Cbc + "Description", Text(m, "AcEInvoiceBillingFrequencyID", "Not Applicable"))))
            End If
            ' The documents a note adjusts, then the bill reference.
            If paramTransaction.MatchDocuments IsNot Nothing Then
                For Each myMatch As DataRow In paramTransaction.MatchDocuments.Rows
                    myInvoice.Add(New XElement(Cac + "BillingReference", New XElement(Cac + "InvoiceDocumentReference",
                        New XElement(Cbc + "ID", Text(myMatch, "EInvoiceMatchDocumentNo", "NA")),
                        New XElement(Cbc + "UUID", Text(myMatch, "EInvoiceValidationUUID_Original", "NA")))))
                Next
            End If
            If Has(m, "EInvoiceBillReferenceNumber") Then
                myInvoice.Add(New XElement(Cac + "BillingReference", New XElement(Cac + "AdditionalDocumentReference", New XElement(Cbc + "ID", Text(m, "EInvoiceBillReferenceNumber")))))
            End If

            myInvoice.Add(New XElement(Cac + "AccountingSupplierParty", BuildParty(m, "_Supplier", Text(m, "EInvoiceSupplierRegType", "BRN"), True)))
            myInvoice.Add(New XElement(Cac + "AccountingCustomerParty", BuildParty(m, "_Buyer", Text(m, "EInvoiceBuyerRegType", "BRN"), False)))

            If Has(m, "AcEInvoicePaymentModeID") Then
                Dim myMeans As New XElement(Cac + "PaymentMeans", New XElement(Cbc + "PaymentMeansCode", Text(m, "AcEInvoicePaymentModeID")))
                If Has(m, "EInvoiceSupplierBankAccountNumber") Then myMeans.Add(New XElement(Cac + "PayeeFinancialAccount", New XElement(Cbc + "ID", Text(m, "EInvoiceSupplierBankAccountNumber"))))
                myInvoice.Add(myMeans)
            End If
            If Has(m, "EInvoicePaymentTerms") Then myInvoice.Add(New XElement(Cac + "PaymentTerms", New XElement(Cbc + "Note", Text(m, "EInvoicePaymentTerms"))))
            If Amount(m, "EInvoicePrePaymentAmount") <> 0 Then
                myInvoice.Add(New XElement(Cac + "PrepaidPayment",
                    New XElement(Cbc + "ID", Text(m, "EInvoicePrePaymentReferenceNumber")),
                    Money("PaidAmount", Amount(m, "EInvoicePrePaymentAmount"), myCurrency)))
            End If
            If Amount(m, "EInvoiceAdditionalDiscountAmount") <> 0 Then myInvoice.Add(Allowance(False, Amount(m, "EInvoiceAdditionalDiscountAmount"), myCurrency))
            If Amount(m, "EInvoiceAdditionalFeeAmount") <> 0 Then myInvoice.Add(Allowance(True, Amount(m, "EInvoiceAdditionalFeeAmount"), myCurrency))
            If myCurrency <> "MYR" Then
                myInvoice.Add(New XElement(Cac + "TaxExchangeRate",
                    New XElement(Cbc + "SourceCurrencyCode", myCurrency),
                    New XElement(Cbc + "TargetCurrencyCode", "MYR"),
                    New XElement(Cbc + "CalculationRate", Amount(m, "EInvoiceCurrencyRate").ToString(CultureInfo.InvariantCulture))))
            End If

            ' Document tax: one subtotal per tax type of the lines.
            Dim myTaxTotal As New XElement(Cac + "TaxTotal", Money("TaxAmount", Amount(m, "EInvoiceTotalTaxAmount"), myCurrency))
            For Each myGroup In paramTransaction.Details.Rows.Cast(Of DataRow)().GroupBy(Function(d) Text(d, "AcEInvoiceItemTaxTypeID", "06"))
                myTaxTotal.Add(TaxSubtotal(myGroup.Sum(Function(d) Amount(d, "EInvoiceItemTotalExcludingTax")), myGroup.Sum(Function(d) Amount(d, "EInvoiceItemTaxAmount")), Nothing, myGroup.Key, Text(m, "EInvoiceDocumentTaxExemptionDetails"), myCurrency))
            Next
            myInvoice.Add(myTaxTotal)

            myInvoice.Add(New XElement(Cac + "LegalMonetaryTotal",
                Money("LineExtensionAmount", Amount(m, "EInvoiceTotalNetAmount"), myCurrency),
                Money("TaxExclusiveAmount", Amount(m, "EInvoiceTotalExcludingTax"), myCurrency),
                Money("TaxInclusiveAmount", Amount(m, "EInvoiceTotalIncludingTax"), myCurrency),
                Money("AllowanceTotalAmount", Amount(m, "EInvoiceTotalDiscountValue"), myCurrency),
                Money("ChargeTotalAmount", Amount(m, "EInvoiceTotalFeeChargeAmount"), myCurrency),
                Money("PayableRoundingAmount", Amount(m, "EInvoiceRoundingAmount"), myCurrency),
                Money("PayableAmount", Amount(m, "EInvoiceTotalPayableAmount"), myCurrency)))

            Dim myLineNo As Integer = 0
            For Each d As DataRow In paramTransaction.Details.Rows
                myLineNo += 1
                Dim myLine As New XElement(Cac + "InvoiceLine",
                    New XElement(Cbc + "ID", myLineNo),
                    New XElement(Cbc + "InvoicedQuantity", New XAttribute("unitCode", Text(d, "EInvoiceItemMeasurement", "C62")), Amount(d, "EInvoiceItemQuantity").ToString(CultureInfo.InvariantCulture)),
                    Money("LineExtensionAmount", Amount(d, "EInvoiceItemTotalExcludingTax"), myCurrency))
                If Amount(d, "EInvoiceItemDiscountAmount") <> 0 Then myLine.Add(Allowance(False, Amount(d, "EInvoiceItemDiscountAmount"), myCurrency, Amount(d, "EInvoiceItemDiscountRate")))
                If Amount(d, "EInvoiceItemFeeChargeAmount") <> 0 Then myLine.Add(Allowance(True, Amount(d, "EInvoiceItemFeeChargeAmount"), myCurrency, Amount(d, "EInvoiceItemFeeChargeRate")))
                myLine.Add(New XElement(Cac + "TaxTotal", Money("TaxAmount", Amount(d, "EInvoiceItemTaxAmount"), myCurrency),
                    TaxSubtotal(Amount(d, "EInvoiceItemTotalExcludingTax"), Amount(d, "EInvoiceItemTaxAmount"), Amount(d, "EInvoiceItemTaxRate"), Text(d, "AcEInvoiceItemTaxTypeID", "06"), Text(d, "EInvoiceItemTaxExemptionDetails"), myCurrency)))
                Dim myItem As New XElement(Cac + "Item",
                    New XElement(Cac + "CommodityClassification", New XElement(Cbc + "ItemClassificationCode", New XAttribute("listID", "CLASS"), Text(d, "AcEInvoiceItemClassificationID", "022"))),
                    New XElement(Cbc + "Description", Text(d, "EInvoiceItemDescription")))
                If Has(d, "EInvoiceItemProductTariffCode") Then
                    myItem.AddFirst(New XElement(Cac + "CommodityClassification", New XElement(Cbc + "ItemClassificationCode", New XAttribute("listID", "PTC"), Text(d, "EInvoiceItemProductTariffCode"))))
                End If
                If Has(d, "AcEInvoiceItemOriginCountryID") Then
                    myItem.Add(New XElement(Cac + "OriginCountry", New XElement(Cbc + "IdentificationCode", Text(d, "AcEInvoiceItemOriginCountryID"))))
                End If
                myLine.Add(myItem,
                    New XElement(Cac + "Price", Money("PriceAmount", Amount(d, "EInvoiceItemUnitPrice"), myCurrency)),
                    New XElement(Cac + "ItemPriceExtension", Money("Amount", Amount(d, "EInvoiceItemSubTotal"), myCurrency)))
                myInvoice.Add(myLine)
            Next
            Return myInvoice
        End Function

        ''' <summary>
        ''' A party from the columns that end in paramSuffix (_Supplier or _Buyer): identification
        ''' (TIN, the registration of paramRegType, SST and, for the supplier, tourism tax),
        ''' address, legal name and contact.
        ''' </summary>
        Private Shared Function BuildParty(m As DataRow, paramSuffix As String, paramRegType As String, paramIsSupplier As Boolean) As XElement
            Dim myParty As New XElement(Cac + "Party")
            If paramIsSupplier Then
                myParty.Add(New XElement(Cbc + "IndustryClassificationCode", New XAttribute("name", Text(m, "EInvoiceRegBusinessActivityDescription" & paramSuffix, "NOT APPLICABLE")), Text(m, "AcEInvoiceSupplierMSICID" & paramSuffix, "00000")))
            End If
            myParty.Add(PartyID("TIN", Text(m, "EInvoiceRegTIN" & paramSuffix)),
                        PartyID(paramRegType, Text(m, "EInvoiceRegNumber" & paramSuffix, "NA")),
                        PartyID("SST", Text(m, "EInvoiceRegSSTNumber" & paramSuffix, "NA")))
            If paramIsSupplier Then myParty.Add(PartyID("TTX", Text(m, "EInvoiceRegTourismTaxRegNumber" & paramSuffix, "NA")))
            myParty.Add(New XElement(Cac + "PostalAddress",
                New XElement(Cbc + "CityName", Text(m, "EInvoiceAddressCityName" & paramSuffix)),
                New XElement(Cbc + "PostalZone", Text(m, "EInvoiceAddressPostalZone" & paramSuffix)),
                New XElement(Cbc + "CountrySubentityCode", Text(m, "AcEInvoiceAddressStateID" & paramSuffix, "17")),
                {"0", "1", "2"}.Select(Function(n) New XElement(Cac + "AddressLine", New XElement(Cbc + "Line", Text(m, "EInvoiceAddressLine" & n & paramSuffix)))),
                New XElement(Cac + "Country", New XElement(Cbc + "IdentificationCode", New XAttribute("listID", "ISO3166-1"), New XAttribute("listAgencyID", "6"), Text(m, "AcEInvoiceAddressCountryID" & paramSuffix, "MYS")))))
            myParty.Add(New XElement(Cac + "PartyLegalEntity", New XElement(Cbc + "RegistrationName", Text(m, "EInvoiceRegName" & paramSuffix))),
                        New XElement(Cac + "Contact",
                            New XElement(Cbc + "Telephone", Text(m, "EInvoiceRegContactNumber" & paramSuffix, "NA")),
                            New XElement(Cbc + "ElectronicMail", Text(m, "EInvoiceRegEmail" & paramSuffix, "NA"))))
            Return myParty
        End Function

        Private Shared Function PartyID(paramScheme As String, paramValue As String) As XElement
            Return New XElement(Cac + "PartyIdentification", New XElement(Cbc + "ID", New XAttribute("schemeID", paramScheme), paramValue))
        End Function

        Private Shared Function Allowance(paramIsCharge As Boolean, paramAmount As Decimal, paramCurrency As String, Optional paramRate As Decimal = 0) As XElement
            Dim myAllowance As New XElement(Cac + "AllowanceCharge",
                New XElement(Cbc + "ChargeIndicator", If(paramIsCharge, "true", "false")),
                New XElement(Cbc + "AllowanceChargeReason", If(paramIsCharge, "Charge", "Discount")))
            If paramRate <> 0 Then myAllowance.Add(New XElement(Cbc + "MultiplierFactorNumeric", (paramRate / 100D).ToString(CultureInfo.InvariantCulture)))
            myAllowance.Add(Money("Amount", paramAmount, paramCurrency))
            Return myAllowance
        End Function

        Private Shared Function TaxSubtotal(paramTaxable As Decimal, paramTax As Decimal, paramPercent As Decimal?, paramTaxType As String, paramExemption As String, paramCurrency As String) As XElement
            Dim myCategory As New XElement(Cac + "TaxCategory", New XElement(Cbc + "ID", paramTaxType))
            If paramTaxType = "E" Then myCategory.Add(New XElement(Cbc + "TaxExemptionReason", paramExemption))
            myCategory.Add(New XElement(Cac + "TaxScheme", New XElement(Cbc + "ID", New XAttribute("schemeID", "UN/ECE 5153"), New XAttribute("schemeAgencyID", "6"), "OTH")))
            Dim mySubtotal As New XElement(Cac + "TaxSubtotal", Money("TaxableAmount", paramTaxable, paramCurrency), Money("TaxAmount", paramTax, paramCurrency))
            If paramPercent.HasValue Then mySubtotal.Add(New XElement(Cbc + "Percent", paramPercent.Value.ToString(CultureInfo.InvariantCulture)))
            mySubtotal.Add(myCategory)
            Return mySubtotal
        End Function

        Private Shared Function Money(paramName As String, paramAmount As Decimal, paramCurrency As String) As XElement
            Return New XElement(Cbc + paramName, New XAttribute("currencyID", paramCurrency), paramAmount.ToString(CultureInfo.InvariantCulture))
        End Function

        Private Shared Function Has(paramRow As DataRow, paramColumn As String) As Boolean
            Return paramRow.Table.Columns.Contains(paramColumn) AndAlso Not IsDBNull(paramRow(paramColumn)) AndAlso paramRow(paramColumn).ToString().Trim() <> String.Empty
        End Function

        Private Shared Function Text(paramRow As DataRow, paramColumn As String, Optional paramDefault As String = "") As String
            Return If(Has(paramRow, paramColumn), paramRow(paramColumn).ToString().Trim(), paramDefault)
        End Function

        Private Shared Function Amount(paramRow As DataRow, paramColumn As String) As Decimal
            Return If(Has(paramRow, paramColumn), Convert.ToDecimal(paramRow(paramColumn), CultureInfo.InvariantCulture), 0D)
        End Function

#End Region

#Region "Signature"

        ''' <summary>
        ''' Signs the invoice as MyInvois asks: the digest and RSA-SHA256 signature of the document
        ''' without its UBLExtensions and Signature, the certificate and its digest, and the signed
        ''' XAdES properties (signing time, certificate digest, issuer and serial) with their own
        ''' digest, all placed in UBLExtensions, with the cac:Signature reference.
        ''' </summary>
        Private Shared Sub SignInvoice(paramInvoice As XElement, paramCertificate As X509Certificate2, paramSigningTime As Date)
            Dim myDocBytes As Byte() = Canonicalize(paramInvoice)
            Dim myDocDigest As String = Sha256Base64(myDocBytes)
            Dim mySignature As String
            Using myKey As RSA = paramCertificate.GetRSAPrivateKey()
                mySignature = Convert.ToBase64String(myKey.SignData(myDocBytes, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1))
            End Using

            Dim mySignedProperties As New XElement(Xades + "SignedProperties", New XAttribute("Id", "id-xades-signed-props"),
                New XElement(Xades + "SignedSignatureProperties",
                    New XElement(Xades + "SigningTime", paramSigningTime.ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ssZ")),
                    New XElement(Xades + "SigningCertificate", New XElement(Xades + "Cert",
                        New XElement(Xades + "CertDigest", DigestMethod(), New XElement(Ds + "DigestValue", Sha256Base64(paramCertificate.RawData))),
                        New XElement(Xades + "IssuerSerial",
                            New XElement(Ds + "X509IssuerName", paramCertificate.Issuer),
                            New XElement(Ds + "X509SerialNumber", Numerics.BigInteger.Parse("0" & paramCertificate.SerialNumber, NumberStyles.HexNumber).ToString()))))))
            Dim myPropsDigest As String = Sha256Base64(Canonicalize(mySignedProperties))

            Dim mySignatureElement As New XElement(Ds + "Signature", New XAttribute("Id", "signature"),
                New XElement(Ds + "SignedInfo",
                    New XElement(Ds + "CanonicalizationMethod", New XAttribute("Algorithm", "http://www.w3.org/2006/12/xml-c14n11")),
                    New XElement(Ds + "SignatureMethod", New XAttribute("Algorithm", "http://www.w3.org/2001/04/xmldsig-more#rsa-sha256")),
                    New XElement(Ds + "Reference", New XAttribute("Id", "id-doc-signed-data"), New XAttribute("URI", ""),
                        New XElement(Ds + "Transforms",
                            New XElement(Ds + "Transform", New XAttribute("Algorithm", "http://www.w3.org/TR/1999/REC-xpath-19991116"), New XElement(Ds + "XPath", "not(//ancestor-or-self::ext:UBLExtensions)")),
                            New XElement(Ds + "Transform", New XAttribute("Algorithm", "http://www.w3.org/TR/1999/REC-xpath-19991116"), New XElement(Ds + "XPath", "not(//ancestor-or-self::cac:Signature)")),
                            New XElement(Ds + "Transform", New XAttribute("Algorithm", "http://www.w3.org/2006/12/xml-c14n11"))),
                        DigestMethod(), New XElement(Ds + "DigestValue", myDocDigest)),
                    New XElement(Ds + "Reference", New XAttribute("Type", "http://uri.etsi.org/01903/v1.3.2#SignedProperties"), New XAttribute("URI", "#id-xades-signed-props"),
                        DigestMethod(), New XElement(Ds + "DigestValue", myPropsDigest))),
                New XElement(Ds + "SignatureValue", mySignature),
                New XElement(Ds + "KeyInfo", New XElement(Ds + "X509Data",
                    New XElement(Ds + "X509Certificate", Convert.ToBase64String(paramCertificate.RawData)),
                    New XElement(Ds + "X509SubjectName", paramCertificate.Subject),
                    New XElement(Ds + "X509IssuerSerial",
                        New XElement(Ds + "X509IssuerName", paramCertificate.Issuer),
                        New XElement(Ds + "X509SerialNumber", Numerics.BigInteger.Parse("0" & paramCertificate.SerialNumber, NumberStyles.HexNumber).ToString())))),
                New XElement(Ds + "Object", New XElement(Xades + "QualifyingProperties", New XAttribute("Target", "signature"), mySignedProperties)))

            paramInvoice.AddFirst(New XElement(Ext + "UBLExtensions", New XElement(Ext + "UBLExtension",
                New XElement(Ext + "ExtensionURI", "urn:oasis:names:specification:ubl:dsig:enveloped:xades"),
                New XElement(Ext + "ExtensionContent", New XElement(Sig + "UBLDocumentSignatures",
                    New XAttribute(XNamespace.Xmlns + "sig", Sig), New XAttribute(XNamespace.Xmlns + "sac", Sac), New XAttribute(XNamespace.Xmlns + "sbc", Sbc),
                    New XElement(Sac + "SignatureInformation",
                        New XElement(Cbc + "ID", "urn:oasis:names:specification:ubl:signature:1"),
                        New XElement(Sbc + "ReferencedSignatureID", "urn:oasis:names:specification:ubl:signature:Invoice"),
                        mySignatureElement))))))
            ' UBL puts cac:Signature before the supplier party.
            paramInvoice.Element(Cac + "AccountingSupplierParty").AddBeforeSelf(New XElement(Cac + "Signature",
                New XElement(Cbc + "ID", "urn:oasis:names:specification:ubl:signature:Invoice"),
                New XElement(Cbc + "SignatureMethod", "urn:oasis:names:specification:ubl:dsig:enveloped:xades")))
        End Sub

        Private Shared Function DigestMethod() As XElement
            Return New XElement(Ds + "DigestMethod", New XAttribute("Algorithm", "http://www.w3.org/2001/04/xmlenc#sha256"))
        End Function

        Private Shared Function Canonicalize(paramElement As XElement) As Byte()
            Dim myDocument As New XmlDocument With {.PreserveWhitespace = True}
            myDocument.LoadXml(paramElement.ToString(SaveOptions.DisableFormatting))
            Dim myTransform As New XmlDsigC14NTransform()
            myTransform.LoadInput(myDocument)
            Using myOutput As Stream = CType(myTransform.GetOutput(GetType(Stream)), Stream), myBuffer As New MemoryStream()
                myOutput.CopyTo(myBuffer)
                Return myBuffer.ToArray()
            End Using
        End Function

        Private Shared Function Sha256Base64(paramBytes As Byte()) As String
            Using mySha As SHA256 = SHA256.Create()
                Return Convert.ToBase64String(mySha.ComputeHash(paramBytes))
            End Using
        End Function

#End Region

    End Class

End Namespace
