' Posts an imported customer invoice through a database stored procedure and checks that an
' imported Excel sheet has every expected header. DoInit_ExpectedColumnList fills the shared
' FExpectedColumnList, which IsValidExcelColumns reads, so it must run first. Both report failure
' through a Boolean result and a ByRef output instead of throwing.
Imports Atp.FileSystem
Imports DevExpress.Spreadsheet
Imports DevExpress.Utils
Imports ValbeRo.EldeNix
Imports ValbeRo.EldeNix.DynaMod.Models

Partial Public Class SmartIntegrationTaskRun_BRAVETOR_IMPORT_CUS_INVOICE
    Inherits SmartIntegrationTaskBase

    Private Function DoPostingTransaction(paramMyAcCusInvoiceM As AcCusInvoiceM, ByRef paramError As String) As Boolean
        Dim lResult As Boolean = False
        Try
            ' Each call opens its own connection, and Using disposes it even if the procedure
            ' throws.
            Using lSQLConnection As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
                lSQLConnection.Open()
                Dim lSQLCommand As New SqlClient.SqlCommand("EXEC pfPostCusInvoiceEInvoice @AcCusInvoiceMID", lSQLConnection)
                lSQLCommand.CommandType = CommandType.Text
                ' The timeout is in seconds, so the procedure may run for up to ten minutes.
                lSQLCommand.CommandTimeout = 10 * 60
                lSQLCommand.Parameters.AddWithValue("AcCusInvoiceMID", paramMyAcCusInvoiceM.AcCusInvoiceMID)
                lSQLCommand.ExecuteNonQuery()
                lSQLConnection.Close()
            End Using
            lResult = True
        Catch ex As Exception
            ' Connection, timeout and procedure errors all end here; on success paramError is left
            ' unchanged.
            paramError = ex.Message
            lResult = False
        End Try
        Return lResult
    End Function

    ''-----------------------
    Private Sub DoInit_ExpectedColumnList()
        ' Appends without clearing, so a second call duplicates every name.
        With FExpectedColumnList
            .Add("Document Date")
            .Add("Document Number")
            .Add("Customer ID")
            .Add("CompanyName")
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
            .Add("Tax Type ID")
            .Add("Currency Rate")
            .Add("Salesman ID")
            .Add("TERMS")
            .Add("Document Reference")
            .Add("Document Remark")
            .Add("Tax")
            .Add("TaxInclusive")
            .Add("TaxAmt")
        End With

    End Sub

    Private Function IsValidExcelColumns(dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        Dim lResult As Boolean = False

        Try
            Dim lColumnNotFoundCount As Integer = 0

            For Each lColumnName As String In FExpectedColumnList
                ' Only the first table is checked, and extra columns are ignored.
                If Not dsExcelImported.Tables(0).Columns.IndexOf(lColumnName) >= 0 Then
                    lColumnNotFoundCount += 1
                    ' The caller's list is appended to, not cleared: missing SEQ and TaxAmt adds
                    ' both names and returns False.
                    paramColumnsNotFound.Add(lColumnName)
                End If
            Next

            If lColumnNotFoundCount = 0 Then
                lResult = True
            Else
                lResult = False
            End If

        Catch ex As Exception
            ' A dataset with no tables, or a Nothing list, ends here.
            lResult = False
        End Try

        Return lResult
    End Function

End Class
