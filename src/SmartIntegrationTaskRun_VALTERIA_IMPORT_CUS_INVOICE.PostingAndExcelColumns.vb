' Posts an imported customer invoice through a stored procedure and checks that the first table of
' an imported spreadsheet has every expected column header. DoInit_ExpectedColumnList must fill
' FExpectedColumnList before IsValidExcelColumns runs. The validation can change colNameDocNumber,
' which later lookups of the document number then use.
Imports System
Imports System.Windows.Forms
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.ComponentModel.DataAnnotations
Imports FlexCel
Imports FlexCel.Core
Imports FlexCel.Render
Imports FlexCel.Report
Imports FlexCel.Pdf
Imports DevExpress
Imports DevExpress.Drawing
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Forms
Imports DevExpress.Skins
Imports DevExpress.LookAndFeel
Imports DevExpress.UserSkins
Imports DevExpress.XtraEditors
Imports DevExpress.XtraRichEdit
Imports Microsoft.VisualBasic
Imports ValbeRo.EldeNix.DynaMod.Models
Imports ValbeRo.SmartServer.Utils
Imports SmartAccLibrary

Partial Public Class SmartIntegrationTaskRun_VALTERIA_IMPORT_CUS_INVOICE
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' Opens its own connection and runs pfPostCusInvoiceEInvoice for the invoice's
    ''' AcCusInvoiceMID. Returns True once the command completes; otherwise returns False with the
    ''' exception message in paramError, which stays untouched on success.
    ''' </summary>
    Private Function DoPostingTransaction(paramMyAcCusInvoiceM As AcCusInvoiceM, ByRef paramError As String) As Boolean
        Dim Result As Boolean = False
        Try
            Using ozcnsys As New SqlConnection(myDBConnection.DBConnectionString)
                ozcnsys.Open()

                Dim cmdSP As New SqlCommand("EXEC pfPostCusInvoiceEInvoice @AcCusInvoiceMID", ozcnsys)
                cmdSP.CommandType = CommandType.Text
                ' Lets the posting procedure run for up to 600 seconds before the command times
                ' out.
                cmdSP.CommandTimeout = 600
                cmdSP.Parameters.AddWithValue("AcCusInvoiceMID", paramMyAcCusInvoiceM.AcCusInvoiceMID)
                cmdSP.ExecuteNonQuery()

                ozcnsys.Close()
            End Using

            Result = True
        Catch ex As Exception
            paramError = ex.Message
            Result = False
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Appends the current header names; nothing here clears the list, so a second call adds every
    ''' name again.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()
        With FExpectedColumnList
            .Add(colNameDocDate)
            .Add(colNameDocNumber)
            .Add(colNameFeeType)
            .Add(colNameDocItemRemark)
            .Add(colNameDocMatricNumber)
            .Add(colNameDocItemTaxType)
            .Add(colNameDocItemEInvoiceItemTaxTypeID)
            .Add(colNameDocItemBaseAmount)
            .Add(colNameDocItemTaxAmount)
            .Add(colNameDocItemDebitAmount)
            .Add(colNameDocItemCreditAmount)
        End With
    End Sub

    Private Function IsValidExcelColumns(dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        Dim Result As Boolean = False
        ' Resets the header to "Doc No." on each call, so a dotless spelling matched for an
        ' earlier file does not carry over.
        colNameDocNumber = "Doc No."
        Try

            Dim IntNotFound As Integer = 0
            For Each itemInt As String In FExpectedColumnList
                If dsExcelImported.Tables(0).Columns.IndexOf(itemInt) < 0 Then
                    ' Only the document-number header may appear without its period, as "Doc No".
                    ' When that spelling is found, colNameDocNumber switches to it and the column
                    ' does not count as missing.
                    If itemInt.ToString.ToLower.Equals(colNameDocNumber.ToLower) Then
                        If dsExcelImported.Tables(0).Columns.IndexOf(colNameDocNumber.Replace(".", "")) >= 0 Then
                            colNameDocNumber = colNameDocNumber.Replace(".", "")
                        Else
                            IntNotFound += 1
                            paramColumnsNotFound.Add(itemInt)
                        End If
                    Else
                        IntNotFound += 1
                        paramColumnsNotFound.Add(itemInt)
                    End If
                End If
            Next
            If IntNotFound = 0 Then
                Result = True
            Else
                Result = False
            End If


        Catch ex As Exception
            ' Any exception, such as a dataset with no tables, yields False, and
            ' paramColumnsNotFound may then be partly filled.
            Result = False
        End Try
        Return Result
    End Function

End Class
