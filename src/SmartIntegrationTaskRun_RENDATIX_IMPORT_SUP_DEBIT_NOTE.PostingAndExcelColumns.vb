' Posts an imported supplier debit note through a stored procedure, and checks that the first
' table of an imported Excel data set has every expected column header. DoInit_ExpectedColumnList
' fills the shared FExpectedColumnList, which IsValidExcelColumns reads, so it must run first or
' validation has nothing to check. Both methods report failure through a Boolean result and a
' ByRef argument instead of letting exceptions escape.
Imports System.Web
Imports CsvHelper
Imports CsvHelper.Configuration
Imports FlexCel.Core
Imports FlexCel.XlsAdapter
Imports Newtonsoft.Json
Imports System.Net.Http
Imports Newtonsoft.Json.Linq
Imports ValbeRo.SmartEInvoice
Imports ValbeRo.SmartEInvoice.SmartEInvoiceTypeClass
Imports ValbeRo.SmartEInvoice.SmartEInvoiceResponseObject
Imports ValbeRo.SmartEInvoice.SmartEInvoiceRequestObject

Imports ValbeRo.SmartAppCode
Imports SmartEInvoiceRestClient

Partial Public Class SmartIntegrationTaskRun_RENDATIX_IMPORT_SUP_DEBIT_NOTE
    Inherits SmartIntegrationTaskBase

#Region "Main Function Part"
    ''' <summary>
    ''' Posts one debit note by its ID on its own connection, allowing up to 600 seconds for the
    ''' procedure. Returns True only when the call completes. On any exception the message goes to
    ''' paramError and False is returned; on success paramError is left unchanged.
    ''' </summary>
    Private Function DoPostingTransaction(paramMyAcSupDebitNoteM As SmartAcc.DynaMod.Models.AcSupDebitNoteM,
                                          ByRef paramError As String) As Boolean
        Dim strSQL As String
        Dim cmdSQL As SqlClient.SqlCommand
        Dim result As Boolean = False

        Try
            Using connSQL = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
                connSQL.Open()

                strSQL = "EXEC pfPostSupDebitNoteEInvoice @AcSupDebitNoteMID"
                cmdSQL = New SqlClient.SqlCommand(strSQL, connSQL)
                cmdSQL.CommandType = CommandType.Text
                cmdSQL.CommandTimeout = 600

                cmdSQL.Parameters.AddWithValue("AcSupDebitNoteMID", paramMyAcSupDebitNoteM.AcSupDebitNoteMID)

                cmdSQL.ExecuteNonQuery()

                connSQL.Close()
            End Using

            result = True
        Catch ex As Exception
            paramError = ex.Message
            result = False
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Names are matched by header text, so each must be spelled as in the sheet; calling this
    ''' twice adds every name again.
    ''' </summary>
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
            .Add("Match Document No")
            .Add("Document Remark")
            .Add("TaxAmt")
        End With
    End Sub

    ''' <summary>
    ''' Missing names are appended to the caller's list, so it must not be Nothing and keeps earlier
    ''' entries. Example: a sheet lacking "SEQ" and "TaxAmt" gives a count of 2, adds both names and
    ''' returns False. A data set with no tables throws inside the Try and also returns False.
    ''' </summary>
    Private Function IsValidExcelColumns(dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        Dim columnsNotFoundCount As Integer
        Dim result As Boolean = False

        Try
            columnsNotFoundCount = 0
            For Each tempExpectedColumn As String In FExpectedColumnList
                If dsExcelImported.Tables(0).Columns.IndexOf(tempExpectedColumn) < 0 Then
                    columnsNotFoundCount = columnsNotFoundCount + 1
                    paramColumnsNotFound.Add(tempExpectedColumn)
                End If
            Next

            If columnsNotFoundCount = 0 Then
                result = True
            Else
                result = False
            End If
        Catch ex As Exception
            result = False
        End Try

        Return result
    End Function
#End Region

End Class
