' Posts an imported customer refund note through a database stored procedure, and checks and
' labels the Excel file it came from. DoInit_ExpectedColumnList fills FExpectedColumnList with the
' header names an import sheet must have, and IsValidExcelColumns reads that list, so the list
' must be filled first; with an empty list every sheet passes. Each of the three functions catches
' its own exceptions and reports failure through its return value rather than throwing.
Imports ValbeRo.EldeNix.DynaMod.Models
Imports DevExpress.Office.VbaParser
Imports System.Windows.Forms
Imports DevExpress.Spreadsheet
Imports DevExpress.XtraSpreadsheet.API.Native.Implementation
Imports FlexCel.Core
Imports FlexCel.XlsAdapter

Partial Public Class SmartIntegrationTaskRun_CA_IMPORT_CUS_REFUND_NOTE
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' Returns True only when the procedure call completes. Any exception, including a timeout,
    ''' returns False and puts the exception message in paramError, which is otherwise left
    ''' unchanged.
    ''' </summary>
    Private Function DoPostingTransaction(ByVal paramMyAcCusRefundNoteM As AcCusRefundNoteM, ByRef paramError As String) As Boolean
        Dim IsSuccess As Boolean
        Try
            Using MyConn As SqlClient.SqlConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
                MyConn.Open()
                Dim MyCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("EXEC pfPostCusRefundNoteEInvoice @AcCusRefundNoteMID", MyConn)
                MyCmd.CommandType = CommandType.Text
                ' Gives the posting procedure up to 600 seconds before the call fails with a
                ' timeout.
                MyCmd.CommandTimeout = 600
                MyCmd.Parameters.AddWithValue("AcCusRefundNoteMID", paramMyAcCusRefundNoteM.AcCusRefundNoteMID)
                MyCmd.ExecuteNonQuery()
                MyConn.Close()
            End Using
            IsSuccess = True
        Catch ex As Exception
            paramError = ex.Message
            IsSuccess = False
        End Try

        Return IsSuccess
    End Function

    Private Sub DoInit_ExpectedColumnList()
        With FExpectedColumnList
            .Add("Document Date")
            .Add("Document Number")
            .Add("Document Number Original")
            .Add("Bill Payment Method ID")
            .Add("Customer ID")
            .Add("CompanyName")
            .Add("Salesman ID")
            .Add("TERMS")
            .Add("Document Reference")
            .Add("Document Remark")
            .Add("Seq")
            .Add("Stock ID")
            .Add("Item Remark 1")
            .Add("Quantity")
            .Add("UOM ID")
            .Add("Unit Price")
            .Add("Discount")
            .Add("Tax")
            .Add("TaxInclusive")
            .Add("TaxAmt")
            .Add("Amount")
            .Add("Location ID")
            .Add("Classification")
            .Add("EInvoiceRegName_Buyer")
            .Add("EInvoiceRegTIN_Buyer")
            .Add("EInvoiceRegNumber_Buyer")
            .Add("EInvoiceBuyerRegType")
            .Add("EInvoiceAddressLine0_Buyer")
            .Add("EInvoiceAddressLine1_Buyer")
            .Add("EInvoiceAddressLine2_Buyer")
            .Add("EInvoiceAddressCityName_Buyer")
            .Add("AcEInvoiceAddressStateID_Buyer")
            .Add("AcEInvoiceAddressCountryID_Buyer")
            .Add("EInvoiceRegContactNumber_Buyer")
            .Add("EInvoiceRegEmail_Buyer")
        End With
    End Sub

    ''' <summary>
    ''' Checks the expected names against the columns of the first table only, and adds each missing
    ''' name to paramColumnsNotFound, which the caller must create. A dataset with no tables, or a
    ''' null list when a column is missing, raises an exception inside the Try and returns False.
    ''' </summary>
    Private Function IsValidExcelColumns(ByVal dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        Dim IsColumnsFoundOK As Boolean = False

        Try
            Dim ColumnsHasNotBeenFound As Integer = 0
            For Each i As String In FExpectedColumnList
                If dsExcelImported.Tables(0).Columns.IndexOf(i) < 0 Then
                    ColumnsHasNotBeenFound = ColumnsHasNotBeenFound + 1
                    paramColumnsNotFound.Add(i)
                End If
            Next

            If ColumnsHasNotBeenFound = 0 Then
                IsColumnsFoundOK = True
            Else
                IsColumnsFoundOK = False
            End If

        Catch ex As Exception
            IsColumnsFoundOK = False
        End Try

        Return IsColumnsFoundOK
    End Function


    ''' <summary>
    ''' Builds a label from the file's creation time: eight digits for year, month and day, then the
    ''' upper-cased short weekday name, whose text depends on the current culture. A missing file or
    ''' any error returns Nothing.
    ''' </summary>
    Private Function GetExcelFileProperties(ByVal FileName As String) As String

        Try
            If IO.File.Exists(FileName) Then
                Dim MyFileInfo As IO.FileInfo = New IO.FileInfo(FileName)
                Dim MyFileProperties = MyFileInfo.CreationTime
                Dim FileVersion As String = MyFileProperties.ToString("yyyyMMdd") & MyFileProperties.ToString("ddd").ToUpper
                Return FileVersion
            End If

            Return Nothing

        Catch ex As Exception
            Return Nothing
        End Try
    End Function


End Class
