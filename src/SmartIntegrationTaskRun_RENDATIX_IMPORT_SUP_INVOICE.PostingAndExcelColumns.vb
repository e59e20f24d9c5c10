' Posts an imported supplier invoice by running a database procedure, and checks that an imported
' spreadsheet has every required column heading. DoInit_ExpectedColumnList fills
' FExpectedColumnList, and IsValidExcelColumns reads it, so the init must run first. If the list
' is empty, the check passes because nothing is compared. Both functions report failure through
' ByRef arguments and their Boolean result instead of throwing.
Imports System.Data.SqlClient
Imports DevExpress.XtraSpreadsheet.Model
Imports ValbeRo.EldeNix.DynaMod
Imports ValbeRo.EldeNix.DynaMod.Models
Imports ValbeRo.SmartEInvoiceRestClient

Partial Public Class SmartIntegrationTaskRun_RENDATIX_IMPORT_SUP_INVOICE
    Inherits SmartIntegrationTaskBase


    ''' <summary>
    ''' Returns True only when the procedure call finishes without an exception; otherwise the
    ''' exception message goes into paramError.
    ''' </summary>
    Private Function DoPostingTransaction(ByVal paramMyAcSupInvoiceM As AcSupInvoiceM, ByRef paramError As String) As Boolean
        Dim result As Boolean = False

        Try
            Using SqlConn As New SqlConnection(myDBConnection.DBConnectionString)

                SqlConn.Open()
                Dim SqlCmd As New SqlCommand("EXEC pfPostSupInvoiceEInvoice @AcSupInvoiceMID", SqlConn)

                SqlCmd.CommandType = CommandType.Text
                ' 10 * 60 gives a 600-second timeout for the posting call.
                SqlCmd.CommandTimeout = 10 * 60
                SqlCmd.Parameters.AddWithValue("AcSupInvoiceMID", paramMyAcSupInvoiceM.AcSupInvoiceMID)
                SqlCmd.ExecuteNonQuery()

                SqlConn.Close()
            End Using

            result = True
        Catch ex As Exception
            paramError = ex.Message
            result = False
        End Try

        Return result
    End Function


    Private Sub DoInit_ExpectedColumnList()

        ' Each call appends again, so calling it twice would count and report a missing heading
        ' once per copy.
        With FExpectedColumnList
            .Add("Document Date")
            .Add("Document Number")
            .Add("Supplier ID")
            .Add("Supplier Name")
            .Add("Currency Rate")
            .Add("SEQ")
            .Add("Stock ID")
            .Add("Item Remark 1")
            .Add("Quantity")
            .Add("UOM ID")
            .Add("Unit Price")
            .Add("Discount")
            .Add("Amount")
            .Add("Location ID")
            .Add("Classification")
            .Add("Document Reference")
            .Add("Document Remark")
            .Add("EInvoiceRefNumberCustom")
            .Add("TaxAmt")
        End With

    End Sub


    ''' <summary>
    ''' Missing names are appended to the caller's paramColumnsNotFound, which must already exist
    ''' and is not cleared here.
    ''' </summary>
    Private Function IsValidExcelColumns(ByVal dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        Dim vResult As Boolean = False

        Try

            Dim vColumnsNotFound As Integer = 0

            For Each vColumnName As String In FExpectedColumnList

                ' IndexOf returns -1 when no column in the first table has this name.
                Dim vColumnIndex As Integer = dsExcelImported.Tables(0).Columns.IndexOf(vColumnName)

                If vColumnIndex < 0 Then
                    vColumnsNotFound += 1
                    paramColumnsNotFound.Add(vColumnName)
                End If

            Next

            If vColumnsNotFound = 0 Then
                vResult = True
            Else
                vResult = False
            End If

        Catch ex As Exception
            ' If the dataset has no tables, the first lookup throws, so the result is False with
            ' no names added.
            vResult = False
        End Try

        Return vResult
    End Function


End Class
