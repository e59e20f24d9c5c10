' Checks an imported spreadsheet's first table for a fixed set of required headers, and posts a
' supplier credit note through a database procedure. DoInit_ExpectedColumnList must run before
' IsValidExcelColumns, because an empty list means nothing is reported missing and the check
' returns True. Both functions signal failure with False instead of throwing.
Imports System.Data.SqlClient

Partial Public Class SmartIntegrationTaskRun_SYLANOR_IMPORT_SUP_CREDIT_NOTE
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' Each name added here becomes a required column in the first table of the import.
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
            .Add("Document Number Orig")
        End With
    End Sub

    ''' <summary>
    ''' Only the master record's ID is passed to the procedure. If anything throws, the message goes
    ''' into paramError and the function returns False. On success, paramError keeps its incoming
    ''' value.
    ''' </summary>
    Private Function DoPostingTransaction(ByVal paramMyAcSupCreditNoteM As SmartAcc.DynaMod.Models.AcSupCreditNoteM, ByRef paramError As String) As Boolean
        Dim strSQL As String
        Dim vResult As Boolean = False

        Try
            Using Conn As New SqlConnection(myDBConnection.DBConnectionString)
                Conn.Open()

                strSQL = "EXEC pfPostSupCreditNoteEInvoice @AcSupCreditNoteMID"

                Dim SqlCmd = New SqlCommand(strSQL, Conn) With {
                        .CommandType = CommandType.Text,
                        .CommandTimeout = 600
                    }
                SqlCmd.Parameters.AddWithValue("AcSupCreditNoteMID", paramMyAcSupCreditNoteM.AcSupCreditNoteMID)

                SqlCmd.ExecuteNonQuery()
                Conn.Close()
            End Using

            vResult = True
        Catch ex As Exception
            paramError = ex.Message
            vResult = False
        End Try

        Return vResult
    End Function

    ''' <summary>
    ''' paramColumnsNotFound must already exist, and missing names are added to whatever it already
    ''' holds. For example, if only "SEQ" is absent, the list gains "SEQ" and the result is False. A
    ''' dataset with no tables also returns False.
    ''' </summary>
    Private Function IsValidExcelColumns(ByVal dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        Dim vCntNotFound As Integer
        Dim vIsValid As Boolean = False

        Try
            vCntNotFound = 0

            For Each El As String In FExpectedColumnList
                If dsExcelImported.Tables(0).Columns.IndexOf(El) < 0 Then
                    vCntNotFound = vCntNotFound + 1
                    paramColumnsNotFound.Add(El)
                End If
            Next

            If vCntNotFound = 0 Then
                vIsValid = True
            Else
                vIsValid = False
            End If

        Catch ex As Exception
            vIsValid = False
        End Try

        Return vIsValid
    End Function

End Class
