' Posts an imported supplier credit note by running a stored procedure on a fresh connection, and
' checks that an imported spreadsheet has the expected column headers. DoInit_ExpectedColumnList
' fills the shared FExpectedColumnList, which IsValidExcelColumns reads, so it must run first. If
' the list is empty, every sheet passes.
Imports System.Data.SqlClient
Imports SmartAccLibrary
Imports ValbeRo.EldeNix.DynaMod.DBConn
Imports ValbeRo.EldeNix.DynaMod.Models
Imports System.ComponentModel.DataAnnotations

Partial Public Class SmartIntegrationTaskRun_RENDATIX_IMPORT_SUP_CREDIT_NOTE
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' Returns True only when the procedure runs without throwing. On any exception, the message
    ''' goes into paramError and False is returned; on success paramError is left as the caller
    ''' passed it.
    ''' </summary>
    Private Function DoPostingTransaction(ByVal paramMyAcSupCreditNoteM As AcSupCreditNoteM, ByRef paramError As String) As Boolean
        Dim result As Boolean = False
        Try
            Using Connx As New SqlConnection(myDBConnection.DBConnectionString)
                Connx.Open()
                Dim CmdPostSupCreditNote As New SqlCommand("EXEC pfPostSupCreditNoteEInvoice @AcSupCreditNoteMID", Connx)
                CmdPostSupCreditNote.CommandType = CommandType.Text
                ' The timeout is 10 * 60 = 600 seconds, since posting can run long.
                CmdPostSupCreditNote.CommandTimeout = 10 * 60
                CmdPostSupCreditNote.Parameters.AddWithValue("AcSupCreditNoteMID", paramMyAcSupCreditNoteM.AcSupCreditNoteMID)
                CmdPostSupCreditNote.ExecuteNonQuery()
                Connx.Close()
            End Using
            result = True
        Catch ex As Exception
            paramError = ex.Message
            result = False
        End Try
        Return result
    End Function


    Private Sub DoInit_ExpectedColumnList()
        With FExpectedColumnList
            .Add("Document Date")
            .Add("Document Number")
            .Add("Supplier ID")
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
            .Add("Supplier Name")
            .Add("Document Reference")
            .Add("Document Remark")
            .Add("EInvoiceRefNumberCustom")
            .Add("TaxAmt")
            .Add("Document Number Original")
        End With
    End Sub

    ''' <summary>
    ''' Only the first table is checked, and extra columns are ignored. Missing names are appended
    ''' to the caller's list without clearing it, so that list must already exist. An exception such
    ''' as a missing table gives False.
    ''' </summary>
    Private Function IsValidExcelColumns(ByVal dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        Dim result As Boolean = False
        Try
            Dim nColumnCount As Integer = 0
            For Each sExpectedColumnName As String In FExpectedColumnList
                If dsExcelImported.Tables(0).Columns.IndexOf(sExpectedColumnName) < 0 Then
                    nColumnCount = nColumnCount + 1
                    paramColumnsNotFound.Add(sExpectedColumnName)
                End If
            Next
            ' Counts only names missed in this call, so earlier entries in the list don't affect
            ' the result.
            If nColumnCount = 0 Then
                result = True
            Else
                result = False
            End If
        Catch ex As Exception
            result = False
        End Try
        Return result
    End Function


End Class
