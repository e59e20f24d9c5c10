' Posts an imported customer debit note by running a stored procedure on its own connection, and
' defines and checks the column headers an imported sheet must have. DoInit_ExpectedColumnList
' must fill FExpectedColumnList before IsValidExcelColumns runs, since an empty list lets every
' sheet pass. Both checks report failure through a Boolean result rather than by throwing.
Imports System.Data.SqlClient
Imports DevExpress.Spreadsheet
Imports ValbeRo.EldeNix.DynaMod
Imports ValbeRo.EldeNix.DynaMod.Models

Partial Public Class SmartIntegrationTaskRun_BRAVETOR_IMPORT_CUS_DEBIT_NOTE
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' Returns True only when the procedure finishes; any exception, such as a failed connection or
    ''' passing the 600-second timeout, is caught and its message put in paramError.
    ''' </summary>
    Private Function DoPostingTransaction(paramMyAcCusDebitNoteM As AcCusDebitNoteM, ByRef paramError As String) As Boolean
        Dim ResultBoolean As Boolean = False
        Try
            Using conn As New SqlConnection(myDBConnection.DBConnectionString)
                conn.Open()

                Dim Command As SqlCommand

                Command = New SqlCommand("EXEC pfPostCusDebitNoteEInvoice @AcCusDebitNoteMID", conn)
                Command.CommandType = CommandType.Text
                Command.CommandTimeout = 600
                Command.Parameters.AddWithValue("AcCusDebitNoteMID", paramMyAcCusDebitNoteM.AcCusDebitNoteMID)

                Command.ExecuteNonQuery()
                conn.Close()
            End Using
            ResultBoolean = True
        Catch ex As Exception
            paramError = ex.Message
            ResultBoolean = False
        End Try
        Return ResultBoolean
    End Function
    Private Sub DoInit_ExpectedColumnList()
        ' The check does not depend on the order of these names, only on each one matching a
        ' column name in the imported table.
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
    Private Function IsValidExcelColumns(dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        Dim aResult As Boolean = False
        Try
            Dim aCounter As Integer = 0
            ' Each missing name is added to the caller's list. For example, a sheet lacking
            ' "TERMS" and "TaxAmt" returns False with both added. An exception, such as a data set
            ' with no tables, also gives False, and any names found so far stay in the list.
            For Each mm As String In FExpectedColumnList
                ' Only the first table of the data set is checked.
                If dsExcelImported.Tables(0).Columns.IndexOf(mm) < 0 Then
                    aCounter += 1
                    paramColumnsNotFound.Add(mm)
                End If
            Next
            If aCounter = 0 Then
                aResult = True
            Else
                aResult = False
            End If
        Catch ex As Exception
            aResult = False
        End Try

        Return aResult
    End Function
End Class
