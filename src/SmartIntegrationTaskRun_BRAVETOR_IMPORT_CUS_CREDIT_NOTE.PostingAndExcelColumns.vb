' Imports customer credit notes by posting each one through a stored procedure and by checking
' that an imported Excel sheet has the expected headers. DoInit_ExpectedColumnList must fill
' FExpectedColumnList before IsValidExcelColumns runs. With an empty list, the check finds nothing
' missing and returns True.
Partial Public Class SmartIntegrationTaskRun_BRAVETOR_IMPORT_CUS_CREDIT_NOTE
    Inherits SmartIntegrationTaskBase

    Private Function DoPostingTransaction(ByVal paramMyAcCusCreditNoteM As SmartAcc.DynaMod.Models.AcCusCreditNoteM, ByRef paramError As String) As Boolean

        Dim Result As Boolean = False

        Try
            Using connection As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
                connection.Open()

                ' All posting work happens inside the stored procedure, keyed only by the credit
                ' note's ID.
                Dim command As New SqlClient.SqlCommand("EXEC pfPostCusCreditNoteEInvoice @AcCusCreditNoteMID", connection)
                command.CommandType = CommandType.Text
                ' 600 seconds gives long posting runs time to finish before the command is
                ' cancelled.
                command.CommandTimeout = 600
                command.Parameters.AddWithValue("AcCusCreditNoteMID", paramMyAcCusCreditNoteM.AcCusCreditNoteMID)
                command.ExecuteNonQuery()

                connection.Close()
            End Using

            ' This is reached only after ExecuteNonQuery returns. A failure while opening or
            ' executing skips it and leaves the message in paramError.
            Result = True

        Catch ex As Exception
            paramError = ex.Message
            Result = False
        End Try

        Return Result

    End Function

    Private Sub DoInit_ExpectedColumnList()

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
            .Add("Document Number Original")
            .Add("Document Remark")
            .Add("Tax")
            .Add("TaxInclusive")
            .Add("TaxAmt")
        End With

    End Sub

    Private Function IsValidExcelColumns(ByVal dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean

        Dim Result As Boolean = False

        Try
            Dim ColumnNotFoundCount As Integer = 0

            For Each iExpectedColumnName As String In FExpectedColumnList
                ' IndexOf gives -1 for a header that is absent, so any negative index counts as
                ' missing.
                Dim columnIndex As Integer = dsExcelImported.Tables(0).Columns.IndexOf(iExpectedColumnName)
                If columnIndex < 0 Then
                    ColumnNotFoundCount += 1
                    ' Every missing name is collected, so the caller can report all of them at
                    ' once.
                    paramColumnsNotFound.Add(iExpectedColumnName)
                End If
            Next

            If ColumnNotFoundCount = 0 Then
                Result = True
            Else
                Result = False
            End If

        Catch ex As Exception
            ' This also covers a dataset with no tables, because Tables(0) throws in that case.
            Result = False
        End Try

        Return Result

    End Function

End Class
