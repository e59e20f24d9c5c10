Imports Stimulsoft
Imports System.ComponentModel.DataAnnotations
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web
Imports DevExpress.Utils.Extensions
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports SmartEInvoiceRestClient

Public Class SmartEInvoiceLib

    ''' <summary>
    ''' AES key read by both Encrypt_QRParam and Decrypt_QRParam. Text encrypted by one decrypts
    ''' with the other only while both read these same bytes, so changing the string makes every
    ''' earlier encrypted link unreadable. Its UTF-8 byte count must be a length AES accepts, or
    ''' assigning it to Aes.Key throws the first time either method runs.
    ''' </summary>
    Private Shared ReadOnly Key As Byte() = Encoding.UTF8.GetBytes("PLACEHOLDER_KEY1")
    ''' <summary>
    ''' Initialization vector paired with Key. It is fixed rather than generated per call, so
    ''' encrypting the same text twice yields the same Base64 output, and the same document, tenant
    ''' and configuration always produce the same self-service link. Its byte count must match the
    ''' AES block size, or the assignment in the crypto methods throws.
    ''' </summary>
    Private Shared ReadOnly IV As Byte() = Encoding.UTF8.GetBytes("PLACEHOLDER_IV01")
    ''' <summary>
    ''' Action selector for E-Invoice work. None is declared first, so it has the underlying value 0
    ''' and is what an unassigned variable of this type holds, which lets a caller tell "nothing
    ''' chosen" apart from a real submit or cancel request.
    ''' </summary>
    Public Enum SmartEInvoiceActions
        None
        SubmitDocument
        CancelDocument
    End Enum

    ''' <summary>
    ''' Maps a document's E-Invoice version to the version to submit under. When the document is not
    ''' SVDP the version passes through unchanged; when it is SVDP, only the four listed versions
    ''' are accepted and each collapses onto one of two submission versions.
    ''' </summary>
    Public Shared Function GetSubmissionVersion(paramCurrentVersion As String, paramIsSVDP As Boolean) As String
        ' The non-SVDP path does no checking at all: any string, including an empty one or an
        ' unlisted version, is returned exactly as given, so the version check below applies to
        ' SVDP documents only.
        If paramIsSVDP = False Then
            Return paramCurrentVersion
        End If

        ' Pairs of versions share a target: "1.0" and "1.2" both give "1.2", while "1.1" and "1.3"
        ' both give "1.3". For example GetSubmissionVersion("1.1", True) returns "1.3", and
        ' GetSubmissionVersion("1.2", True) returns "1.2" unchanged. Matching is exact string
        ' equality, so "1.10" or " 1.1" fall to Case Else.
        Select Case paramCurrentVersion
            Case "1.0", "1.2"
                Return "1.2"
            Case "1.1", "1.3"
                Return "1.3"
            Case Else
                ' Any other version, such as "2.0" with the SVDP flag set, stops the submission
                ' with an exception naming the offending version instead of sending an SVDP
                ' document under a version that was not mapped.
                Throw New InvalidOperationException($"E-Invoice version '{paramCurrentVersion}' cannot be submitted as SVDP.")
        End Select
    End Function

    ''' <summary>
    ''' Returns the master row of one E-Invoice transaction and guarantees the result carries an
    ''' IsSVDP column holding "Y" or "N" on its first row. The row data comes from one stored
    ''' procedure; the flag is looked up separately from the transaction table, or from the cash
    ''' sales table for Cash Sales, and written into the table before it is returned.
    ''' </summary>
    Public Shared Function GetAcEInvoiceTransactionMByDocumentNumber(paramDocumentType As String, paramDocumentNumber As String, paramAcDbConnection As AcDBConnection) As DataTable
        Dim ldt_Temp As DataTable = New DataTable()
        Using lsql_con As New SqlClient.SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                lsql_con.Open()
                ' Text placeholders carry a suffix after the hash; across this class #s is paired
                ' with string values, #t and #d with Date values and #n with numbers. The stored
                ' procedure decides which columns and how many rows come back.
                Dim lSqlCommand As New SymeTra("EXEC pfGetAcEInvoiceTransactionMByDocumentNumber @DocumentType#s, @DocumentNumber#s ")
                lSqlCommand.SetParameter("DocumentType", paramDocumentType)
                lSqlCommand.SetParameter("DocumentNumber", paramDocumentNumber)
                ldt_Temp = lSqlCommand.ExecuteDataTable(lsql_con)

                ' Both halves of the UNION ALL are guarded by opposite tests on the document type,
                ' so at most one half can return rows: "Cash Sales" reads the flag from AcCSM by
                ' DocumentNo, and every other type reads it from AcEInvoiceTransactionM by type
                ' and number.
                Dim lSqlCommandSVDP As New SymeTra("SELECT IsSVDP FROM AcEInvoiceTransactionM WHERE @DocumentType#s <> 'Cash Sales' AND DocumentType = @DocumentType#s AND DocumentNumber = @DocumentNumber#s " +
                                                       "UNION ALL " +
                                                       "SELECT IsSVDP FROM AcCSM WHERE @DocumentType#s = 'Cash Sales' AND DocumentNo = @DocumentNumber#s")
                ' DocumentType appears three times in the text but is set once here, because
                ' parameters are bound by their placeholder name, not by position.
                lSqlCommandSVDP.SetParameter("DocumentType", paramDocumentType)
                lSqlCommandSVDP.SetParameter("DocumentNumber", paramDocumentNumber)
                Dim ldt_SourceIsSVDP As DataTable = lSqlCommandSVDP.ExecuteDataTable(lsql_con)

                ' The procedure's result may or may not include IsSVDP; adding it when absent lets
                ' the assignment below and any reader of this table rely on the column existing.
                If Not ldt_Temp.Columns.Contains("IsSVDP") Then
                    ldt_Temp.Columns.Add("IsSVDP", GetType(String)).DefaultValue = "N"
                End If

                ' Only the first row receives the looked-up flag. When the procedure returns no
                ' rows nothing is written, and the caller gets an empty table that still has the
                ' IsSVDP column.
                If ldt_Temp.Rows.Count > 0 Then
                    ' The flag is "Y" only when a source row exists, its value is not null, and it
                    ' equals "Y" ignoring case. Examples: a stored "y" gives "Y"; a stored null
                    ' gives "N"; a stored "N" or any other text gives "N"; no matching source row
                    ' gives "N".
                    ldt_Temp.Rows(0)("IsSVDP") = If(ldt_SourceIsSVDP.Rows.Count > 0 AndAlso Not ldt_SourceIsSVDP.Rows(0).IsNull("IsSVDP") AndAlso ldt_SourceIsSVDP.Rows(0)("IsSVDP").ToString().Equals("Y", StringComparison.OrdinalIgnoreCase), "Y", "N")
                End If
                lsql_con.Close()
            Catch ex As Exception
                ' Errors are rethrown with their original stack trace; the Using block still
                ' disposes the connection as the exception leaves it.
                Throw
            End Try
            Return ldt_Temp
        End Using
    End Function

    ''' <summary>
    ''' Returns the detail rows of one E-Invoice transaction exactly as the stored procedure
    ''' produces them, with no post-processing. Errors from opening the connection or running the
    ''' procedure are rethrown to the caller.
    ''' </summary>
    Public Shared Function GetAcEInvoiceTransactionDByDocumentNumber(paramDocumentType As String, paramDocumentNumber As String, paramAcDbConnection As AcDBConnection) As DataTable
        Dim ldt_Temp As DataTable = New DataTable()
        Using lsql_con As New SqlClient.SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                lsql_con.Open()
                Dim lSqlCommand As New SymeTra("EXEC pfGetAcEInvoiceTransactionDByDocumentNumber @DocumentType#s, @DocumentNumber#s ")
                lSqlCommand.SetParameter("DocumentType", paramDocumentType)
                lSqlCommand.SetParameter("DocumentNumber", paramDocumentNumber)
                ldt_Temp = lSqlCommand.ExecuteDataTable(lsql_con)
                lsql_con.Close()
            Catch ex As Exception
                Throw
            End Try
            Return ldt_Temp
        End Using
    End Function

    ''' <summary>
    ''' Returns the rows the stored procedure gives for the document's "match document as" lookup.
    ''' Any exception is caught and discarded, so an empty table here can mean either that nothing
    ''' matched or that the connection or query failed.
    ''' </summary>
    Public Shared Function GetAcEInvoiceTransactionMatchDocumentAsByDocumentNumber(paramDocumentType As String, paramDocumentNumber As String, paramAcDbConnection As AcDBConnection) As DataTable
        Dim ldt_Temp As DataTable = New DataTable()
        Using lsql_con As New SqlClient.SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                lsql_con.Open()
                Dim lSqlCommand As New SymeTra("EXEC pfGetAcEInvoiceTransactionMatchDocumentAsByDocumentNumber @DocumentType#s, @DocumentNumber#s ")
                lSqlCommand.SetParameter("DocumentType", paramDocumentType)
                lSqlCommand.SetParameter("DocumentNumber", paramDocumentNumber)
                ldt_Temp = lSqlCommand.ExecuteDataTable(lsql_con)
                lsql_con.Close()
            Catch ex As Exception

            End Try
            Return ldt_Temp
        End Using
    End Function

    ''' <summary>
    ''' Returns the E-Invoice master ID for a document, or an empty string when no row matches.
    ''' Errors are rethrown rather than turned into an empty result.
    ''' </summary>
    Public Shared Function GetAcEInvoiceTransactionMIDByDocumentNumber(paramDocumentType As String, paramDocumentNumber As String, paramAcDbConnection As AcDBConnection) As String
        Dim lc_Temp As String = String.Empty
        Using lsql_con As New SqlClient.SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                lsql_con.Open()
                Dim lSqlCommand As SymeTra
                ' The comparison is exact and case-sensitive, so only the literal "Cash Sales"
                ' takes the cash sales table path; every other type, including a differently cased
                ' spelling, is looked up in AcEInvoiceTransactionM.
                If paramDocumentType = "Cash Sales" Then
                    ' Cash sales have no separate master ID column in this query; the document
                    ' number itself is aliased to AcEInvoiceTransactionMID, so for Cash Sales the
                    ' returned "ID" equals the document number when that document exists.
                    lSqlCommand = New SymeTra("SELECT DocumentNo As AcEInvoiceTransactionMID FROM AcCSM WHERE DocumentNo = @DocumentNumber#s")

                Else
                    lSqlCommand = New SymeTra("SELECT AcEInvoiceTransactionMID FROM AcEInvoiceTransactionM WHERE DocumentType = @DocumentType#s AND DocumentNumber = @DocumentNumber#s ")
                    ' DocumentType is bound only on this branch because only this query text
                    ' contains that placeholder.
                    lSqlCommand.SetParameter("DocumentType", paramDocumentType)
                End If
                lSqlCommand.SetParameter("DocumentNumber", paramDocumentNumber)
                Dim ldt_Temp As DataTable = lSqlCommand.ExecuteDataTable(lsql_con)
                ' Only the first matching row is read; if several rows match, the rest are
                ' ignored, and with none the empty string set at the start is returned.
                If ldt_Temp.Rows.Count > 0 Then
                    lc_Temp = ldt_Temp.Rows(0)("AcEInvoiceTransactionMID").ToString()
                End If
                lsql_con.Close()
            Catch ex As Exception
                Throw
            End Try
            Return lc_Temp
        End Using
    End Function


    ''' <summary>
    ''' Checks whether a consolidated record exists by selecting its own ID back. The result is the
    ''' same ID when the record is found and an empty string when it is not; exceptions are caught
    ''' and also yield an empty string.
    ''' </summary>
    Public Shared Function GetAcEInvoiceConsolidateMIDByRecordNumber(paramAcEInvoiceConsolidateM As String, paramAcDbConnection As AcDBConnection) As String
        Dim lc_Temp As String = String.Empty
        Using lsql_con As New SqlClient.SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                lsql_con.Open()
                Dim lSqlCommand As SymeTra = New SymeTra("SELECT AcEInvoiceConsolidateMID FROM AcEInvoiceConsolidateM WHERE AcEInvoiceConsolidateMID = @AcEInvoiceConsolidateMID#s ")
                lSqlCommand.SetParameter("AcEInvoiceConsolidateMID", paramAcEInvoiceConsolidateM)
                Dim ldt_Temp As DataTable = lSqlCommand.ExecuteDataTable(lsql_con)
                If ldt_Temp.Rows.Count > 0 Then
                    lc_Temp = ldt_Temp.Rows(0)("AcEInvoiceConsolidateMID").ToString()
                End If
                lsql_con.Close()
            Catch ex As Exception

            End Try
            Return lc_Temp
        End Using
    End Function

    ''' <summary>
    ''' Returns the validation UUID stored for a document, read from AcCSM for Cash Sales and from
    ''' AcEInvoiceTransactionM otherwise. Errors are rethrown.
    ''' </summary>
    Public Shared Function GetEInvoiceValidationUUID_ByDocumentNumber(paramDocumentType As String, paramDocumentNumber As String, paramAcDbConnection As AcDBConnection) As String
        ' "NA" is what the caller sees when no row matches, which distinguishes a missing document
        ' from one that exists without a UUID.
        Dim lc_Temp As String = "NA"
        Using lsql_con As New SqlClient.SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                lsql_con.Open()
                Dim lSqlCommand As SymeTra
                If paramDocumentType = "Cash Sales" Then
                    lSqlCommand = New SymeTra("SELECT EInvoiceValidationUUID FROM AcCSM WHERE DocumentNo = @DocumentNumber#s")
                Else
                    lSqlCommand = New SymeTra("SELECT EInvoiceValidationUUID FROM AcEInvoiceTransactionM WHERE DocumentType = @DocumentType#s AND DocumentNumber = @DocumentNumber#s ")
                    lSqlCommand.SetParameter("DocumentType", paramDocumentType)
                End If
                lSqlCommand.SetParameter("DocumentNumber", paramDocumentNumber)
                Dim ldt_Temp As DataTable = lSqlCommand.ExecuteDataTable(lsql_con)
                If ldt_Temp.Rows.Count > 0 Then
                    ' A row whose UUID column is null converts to an empty string, since
                    ' DBNull.ToString returns "". So "NA" means no row, "" means a row with no
                    ' UUID, and anything else is the stored value.
                    lc_Temp = ldt_Temp.Rows(0)("EInvoiceValidationUUID").ToString()
                End If
                lsql_con.Close()
            Catch ex As Exception
                Throw
            End Try
            Return lc_Temp
        End Using
    End Function

    ''' <summary>
    ''' Returns the stored E-Invoice document number with the same table choice and the same "NA"
    ''' and empty-string results as the validation UUID lookup. Unlike that lookup, exceptions are
    ''' caught and discarded here, so a failed query also returns "NA".
    ''' </summary>
    Public Shared Function GetEInvoiceDocumentNumber_ByDocumentNumber(paramDocumentType As String, paramDocumentNumber As String, paramAcDbConnection As AcDBConnection) As String
        Dim lc_Temp As String = "NA"
        Using lsql_con As New SqlClient.SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                lsql_con.Open()
                Dim lSqlCommand As SymeTra
                If paramDocumentType = "Cash Sales" Then
                    lSqlCommand = New SymeTra("SELECT EInvoiceDocumentNumber FROM AcCSM WHERE DocumentNo = @DocumentNumber#s")
                Else
                    lSqlCommand = New SymeTra("SELECT EInvoiceDocumentNumber FROM AcEInvoiceTransactionM WHERE DocumentType = @DocumentType#s AND DocumentNumber = @DocumentNumber#s ")
                    lSqlCommand.SetParameter("DocumentType", paramDocumentType)
                End If
                lSqlCommand.SetParameter("DocumentNumber", paramDocumentNumber)
                Dim ldt_Temp As DataTable = lSqlCommand.ExecuteDataTable(lsql_con)
                If ldt_Temp.Rows.Count > 0 Then
                    lc_Temp = ldt_Temp.Rows(0)("EInvoiceDocumentNumber").ToString()
                End If
                lsql_con.Close()
            Catch ex As Exception

            End Try
            Return lc_Temp
        End Using
    End Function


    ''' <summary>
    ''' Records the outcome of a generate-document run for one consolidated generate ID by passing
    ''' status, log, user and start and end times to a stored procedure. Returns the Boolean
    ''' reported by ExecuteNonQueryCommand, and False when the connection cannot be opened or the
    ''' command throws.
    ''' </summary>
    Public Shared Function DoAcEInvoiceTransactionM_GenerateDocument_Update(AcEinvoiceConsolidateGenerateID As String,
                                                                            EInvoiceProcessStatus As String,
                                                                            EInvoiceProcessLog As String,
                                                                            EInvoiceProcessBy As String,
                                                                            EInvoiceProcessStartDate As Date,
                                                                            EInvoiceProcessEndDate As Date,
                                                                            paramAcDbConnection As AcDBConnection) As Boolean
        Dim l_Temp As Boolean = False
        Using lsql_con As New SqlClient.SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                lsql_con.Open()
                ' The first argument is the consolidate generate ID, not a transaction master ID,
                ' so the procedure is keyed on the generate batch rather than on a single
                ' document.
                Dim lSqlCommand As New SymeTra("EXEC pfAcEInvoiceTransactionM_GenerateDocument_Update @AcEInvoiceConsolidateGenerateID#s, @EinvoiceProcessStatus#s, @EInvoiceProcessLog#s, @EInvoiceProcessBy#s, @EInvoiceProcessStartDate#t, @EInvoiceProcessEndDate#t")
                Dim lc_ErrMessage As String = String.Empty
                Try
                    lSqlCommand.SetParameter("AcEInvoiceConsolidateGenerateID", AcEinvoiceConsolidateGenerateID)
                    lSqlCommand.SetParameter("EInvoiceProcessStatus", EInvoiceProcessStatus)
                    lSqlCommand.SetParameter("EInvoiceProcessLog", EInvoiceProcessLog)
                    lSqlCommand.SetParameter("EInvoiceProcessBy", EInvoiceProcessBy)
                    lSqlCommand.SetParameter("EInvoiceProcessStartDate", EInvoiceProcessStartDate)
                    lSqlCommand.SetParameter("EInvoiceProcessEndDate", EInvoiceProcessEndDate)
                    ' The command result becomes the return value directly, so any meaning of True
                    ' or False beyond "threw" comes from ExecuteNonQueryCommand.
                    l_Temp = lSqlCommand.ExecuteNonQueryCommand(lsql_con)
                    lsql_con.Close()
                Catch ex As Exception
                    ' A failure while binding or executing sets False; a failure in Open is caught
                    ' by the outer Try and leaves l_Temp at its initial False, so both cases look
                    ' the same to the caller.
                    l_Temp = False
                End Try
            Catch ex As Exception
            End Try
            Return l_Temp
        End Using
    End Function

    ''' <summary>
    ''' Persists the result of submitting one document: the new flow, status and overall status IDs,
    ''' the submission and validation UUIDs, any per-document rejection error, the raw request and
    ''' response with who sent them and when, any response error, and the process log fields.
    ''' Everything is handed to one stored procedure in a single call.
    ''' </summary>
    Public Shared Function DoAcEInvoiceTransactionM_SubmitDocument_Update(AcEInvoiceTransactionMID As String,
                                                                          AcEInvoiceDocumentFlowID_UpdateTo As String,
                                                                          AcEInvoiceDocumentStatusID As String,
                                                                          AcEInvoiceDocumentOverallStatusID As String,
                                                                          EInvoiceSubmissionUUID As String,
                                                                          EInvoiceValidationUUID As String,
                                                                          EInvoiceSubmissionDocumentUUID As String,
                                                                          EInvoiceSubmissionDocumentInvoiceCodeNumber As String,
                                                                          EInvoiceSubmissionDocumentIsRejected As String,
                                                                          EInvoiceSubmissionDocumentRejectedErrorCode As String,
                                                                          EInvoiceSubmissionDocumentRejectedErrorMessage As String,
                                                                          EInvoiceSubmissionDocumentRejectedErrorTarget As String,
                                                                          EInvoiceSubmissionDocumentRejectedErrorDetails As String,
                                                                          EInvoiceSubmissionRequestDate As Date,
                                                                          EInvoiceSubmissionRequestBy As String,
                                                                          EInvoiceSubmissionRequestBody As String,
                                                                          EInvoiceSubmissionResponseDate As Date,
                                                                          EInvoiceSubmissionResponseBy As String,
                                                                          EInvoiceSubmissionResponseBody As String,
                                                                          EInvoiceSubmissionResponseIsError As String,
                                                                          EInvoiceSubmissionResponseErrorHttpStatusCode As String,
                                                                          EInvoiceSubmissionResponseErrorCode As String,
                                                                          EInvoiceSubmissionResponseErrorMessage As String,
                                                                          EInvoiceSubmissionResponseErrorTarget As String,
                                                                          EInvoiceSubmissionResponseErrorDetails As String,
                                                                          EInvoiceProcessLog As String,
                                                                          EInvoiceProcessBy As String,
                                                                          EInvoiceProcessName As String,
                                                                          EInvoiceProcessStartDate As Date,
                                                                          EInvoiceProcessEndDate As Date,
                                                                          paramAcDbConnection As AcDBConnection) As Boolean
        Dim l_Temp As Boolean = False
        Using lsql_con As New SqlClient.SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                lsql_con.Open()
                ' Thirty placeholders are listed in the text and each is set by name below; a
                ' placeholder added to the text without a matching SetParameter, or the reverse,
                ' would make the call fail and this method return False.
                Dim lSqlCommand As New SymeTra("EXEC pfAcEInvoiceTransactionM_SubmitDocument_Update @AcEInvoiceTransactionMID#s, @AcEInvoiceDocumentFlowID#s, @AcEInvoiceDocumentStatusID#s, @AcEInvoiceDocumentOverallStatusID#s, @EInvoiceSubmissionUUID#s, @EInvoiceValidationUUID#s, @EInvoiceSubmissionDocumentUUID#s, @EInvoiceSubmissionDocumentInvoiceCodeNumber#s, @EInvoiceSubmissionDocumentIsRejected#s, @EInvoiceSubmissionDocumentRejectedErrorCode#s, @EInvoiceSubmissionDocumentRejectedErrorMessage#s, @EInvoiceSubmissionDocumentRejectedErrorTarget#s, @EInvoiceSubmissionDocumentRejectedErrorDetails#s, @EInvoiceSubmissionRequestDate#t, @EInvoiceSubmissionRequestBy#s, @EInvoiceSubmissionRequestBody#s, @EInvoiceSubmissionResponseDate#t, @EInvoiceSubmissionResponseBy#s, @EInvoiceSubmissionResponseBody#s, @EInvoiceSubmissionResponseIsError#s, @EInvoiceSubmissionResponseErrorHttpStatusCode#s, @EInvoiceSubmissionResponseErrorCode#s, @EInvoiceSubmissionResponseErrorMessage#s, @EInvoiceSubmissionResponseErrorTarget#s, @EInvoiceSubmissionResponseErrorDetails#s, @EInvoiceProcessLog#s, @EInvoiceProcessBy#s, @EInvoiceProcessName#s, @EInvoiceProcessStartDate#t, @EInvoiceProcessEndDate#t")
                Dim lc_ErrMessage As String = String.Empty
                Try
                    lSqlCommand.SetParameter("AcEInvoiceTransactionMID", AcEInvoiceTransactionMID)
                    ' The parameter is named for the flow to move to, but it binds to the plain
                    ' AcEInvoiceDocumentFlowID placeholder, so the procedure receives the target
                    ' flow as the document's flow value.
                    lSqlCommand.SetParameter("AcEInvoiceDocumentFlowID", AcEInvoiceDocumentFlowID_UpdateTo)
                    lSqlCommand.SetParameter("AcEInvoiceDocumentStatusID", AcEInvoiceDocumentStatusID)
                    lSqlCommand.SetParameter("AcEInvoiceDocumentOverallStatusID", AcEInvoiceDocumentOverallStatusID)

                    lSqlCommand.SetParameter("EInvoiceSubmissionUUID", EInvoiceSubmissionUUID)
                    lSqlCommand.SetParameter("EInvoiceValidationUUID", EInvoiceValidationUUID)
                    lSqlCommand.SetParameter("EInvoiceSubmissionDocumentUUID", EInvoiceSubmissionDocumentUUID)
                    lSqlCommand.SetParameter("EInvoiceSubmissionDocumentInvoiceCodeNumber", EInvoiceSubmissionDocumentInvoiceCodeNumber)
                    ' The rejection fields are strings, including the IsRejected indicator, so the
                    ' procedure receives whatever text the caller built from the response.
                    lSqlCommand.SetParameter("EInvoiceSubmissionDocumentIsRejected", EInvoiceSubmissionDocumentIsRejected)
                    lSqlCommand.SetParameter("EInvoiceSubmissionDocumentRejectedErrorCode", EInvoiceSubmissionDocumentRejectedErrorCode)
                    lSqlCommand.SetParameter("EInvoiceSubmissionDocumentRejectedErrorMessage", EInvoiceSubmissionDocumentRejectedErrorMessage)
                    lSqlCommand.SetParameter("EInvoiceSubmissionDocumentRejectedErrorTarget", EInvoiceSubmissionDocumentRejectedErrorTarget)
                    lSqlCommand.SetParameter("EInvoiceSubmissionDocumentRejectedErrorDetails", EInvoiceSubmissionDocumentRejectedErrorDetails)

                    ' Request and response dates are bound exactly as given; unlike the
                    ' GetSubmission update, no default Date value is turned into a database null
                    ' here.
                    lSqlCommand.SetParameter("EInvoiceSubmissionRequestDate", EInvoiceSubmissionRequestDate)
                    lSqlCommand.SetParameter("EInvoiceSubmissionRequestBy", EInvoiceSubmissionRequestBy)
                    lSqlCommand.SetParameter("EInvoiceSubmissionRequestBody", EInvoiceSubmissionRequestBody)
                    lSqlCommand.SetParameter("EInvoiceSubmissionResponseDate", EInvoiceSubmissionResponseDate)
                    lSqlCommand.SetParameter("EInvoiceSubmissionResponseBy", EInvoiceSubmissionResponseBy)
                    lSqlCommand.SetParameter("EInvoiceSubmissionResponseBody", EInvoiceSubmissionResponseBody)
                    lSqlCommand.SetParameter("EInvoiceSubmissionResponseIsError", EInvoiceSubmissionResponseIsError)
                    lSqlCommand.SetParameter("EInvoiceSubmissionResponseErrorHttpStatusCode", EInvoiceSubmissionResponseErrorHttpStatusCode)
                    lSqlCommand.SetParameter("EInvoiceSubmissionResponseErrorCode", EInvoiceSubmissionResponseErrorCode)
                    lSqlCommand.SetParameter("EInvoiceSubmissionResponseErrorMessage", EInvoiceSubmissionResponseErrorMessage)
                    lSqlCommand.SetParameter("EInvoiceSubmissionResponseErrorTarget", EInvoiceSubmissionResponseErrorTarget)
                    lSqlCommand.SetParameter("EInvoiceSubmissionResponseErrorDetails", EInvoiceSubmissionResponseErrorDetails)

                    lSqlCommand.SetParameter("EInvoiceProcessLog", EInvoiceProcessLog)
                    lSqlCommand.SetParameter("EInvoiceProcessBy", EInvoiceProcessBy)
                    lSqlCommand.SetParameter("EInvoiceProcessName", EInvoiceProcessName)
                    lSqlCommand.SetParameter("EInvoiceProcessStartDate", EInvoiceProcessStartDate)
                    lSqlCommand.SetParameter("EInvoiceProcessEndDate", EInvoiceProcessEndDate)
                    ' Returns the command's Boolean result; an exception while binding or
                    ' executing is turned into False by the Catch below.
                    l_Temp = lSqlCommand.ExecuteNonQueryCommand(lsql_con)
                    lsql_con.Close()
                Catch ex As Exception
                    l_Temp = False
                End Try
            Catch ex As Exception
            End Try
            Return l_Temp
        End Using
    End Function


    ''' <summary>
    ''' Persists the result of polling a submission: flow and status IDs, UUIDs, validation time and
    ''' link, the raw get-submission request and response, any error, and the parsed submission and
    ''' document output, followed by the process log fields. Date outputs that were never filled in
    ''' are sent as database nulls instead of the year-one default.
    ''' </summary>
    Public Shared Function DoAcEInvoiceTransactionM_GetSubmission_Update(AcEInvoiceTransactionMID As String,
                                                                         AcEInvoiceDocumentFlowID As String,
                                                                         AcEInvoiceDocumentStatusID As String,
                                                                         AcEInvoiceDocumentOverallStatusID As String,
                                                                         EInvoiceSubmissionUUID As String,
                                                                         EInvoiceValidationUUID As String,
                                                                         EInvoiceValidationDateTime As Date,
                                                                         EInvoiceValidationDate As Date,
                                                                         EInvoiceValidationLink As String,
                                                                         EInvoiceGetSubmissionRequestDate As Date,
                                                                         EInvoiceGetSubmissionRequestBy As String,
                                                                         EInvoiceGetSubmissionRequestBody As String,
                                                                         EInvoiceGetSubmissionResponseDate As Date,
                                                                         EInvoiceGetSubmissionResponseBy As String,
                                                                         EInvoiceGetSubmissionResponseBody As String,
                                                                         EInvoiceGetSubmissionResponseIsError As String,
                                                                         EInvoiceGetSubmissionResponseErrorHttpStatusCode As String,
                                                                         EInvoiceGetSubmissionResponseErrorCode As String,
                                                                         EInvoiceGetSubmissionResponseErrorMessage As String,
                                                                         EInvoiceGetSubmissionResponseErrorTarget As String,
                                                                         EInvoiceGetSubmissionResponseErrorDetails As String,
                                                                         EInvoiceGetSubmissionOutputSubmissionUUID As String,
                                                                         EInvoiceGetSubmissionOutputDocumentCount As Integer,
                                                                         EInvoiceGetSubmissionOutputDateTimeReceived As Date,
                                                                         EInvoiceGetSubmissionOutputOverallStatus As String,
                                                                         EInvoiceGetSubmissionOutputDocumentUUID As String,
                                                                         EInvoiceGetSubmissionOutputDocumentSubmissionUUID As String,
                                                                         EInvoiceGetSubmissionOutputDocumentLongID As String,
                                                                         EInvoiceGetSubmissionOutputDocumentInternalID As String,
                                                                         EInvoiceGetSubmissionOutputDocumentTypeName As String,
                                                                         EInvoiceGetSubmissionOutputDocumentTypeVersionName As String,
                                                                         EInvoiceGetSubmissionOutputDocumentIssuerTIN As String,
                                                                         EInvoiceGetSubmissionOutputDocumentIssuerName As String,
                                                                         EInvoiceGetSubmissionOutputDocumentReceiverID As String,
                                                                         EInvoiceGetSubmissionOutputDocumentReceiverName As String,
                                                                         EInvoiceGetSubmissionOutputDocumentDateTimeIssued As Date,
                                                                         EInvoiceGetSubmissionOutputDocumentDateTimeReceived As Date,
                                                                         EInvoiceGetSubmissionOutputDocumentDateTimeValidated As Date,
                                                                         EInvoiceGetSubmissionOutputDocumentTotalSales As Decimal,
                                                                         EInvoiceGetSubmissionOutputDocumentTotalDiscount As Decimal,
                                                                         EInvoiceGetSubmissionOutputDocumentNetAmount As Decimal,
                                                                         EInvoiceGetSubmissionOutputDocumentTotal As Decimal,
                                                                         EInvoiceGetSubmissionOutputDocumentStatus As String,
                                                                         EInvoiceGetSubmissionOutputCancelDateTime As Date,
                                                                         EInvoiceGetSubmissionOutputRejectRequestDateTime As Date,
                                                                         EInvoiceGetSubmissionOutputDocumentStatusReason As String,
                                                                         EInvoiceGetSubmissionOutputDocumentCreatedByUserID As String,
                                                                         EInvoiceProcessLog As String,
                                                                         EInvoiceProcessBy As String,
                                                                         EInvoiceProcessName As String,
                                                                         EInvoiceProcessStartDate As Date,
                                                                         EInvoiceProcessEndDate As Date,
                                                                         paramAcDbConnection As AcDBConnection) As Boolean
        Dim l_Temp As Boolean = False
        Using lsql_con As New SqlClient.SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                lsql_con.Open()
                ' The fifty-two placeholders here mix string, date-time, date-only and numeric
                ' markers; ValidationDate is the only #d one, and the count and money totals use
                ' #n.
                Dim lSqlCommand As New SymeTra("EXEC pfAcEInvoiceTransactionM_GetSubmission_Update @AcEInvoiceTransactionMID#s, @AcEInvoiceDocumentFlowID#s, @AcEInvoiceDocumentStatusID#s, @AcEInvoiceDocumentOverallStatusID#s, @EInvoiceSubmissionUUID#s, @EInvoiceValidationUUID#s, @EInvoiceValidationDateTime#t, @EInvoiceValidationDate#d, @EInvoiceValidationLink#s, @EInvoiceGetSubmissionRequestDate#t, @EInvoiceGetSubmissionRequestBy#s, @EInvoiceGetSubmissionRequestBody#s, @EInvoiceGetSubmissionResponseDate#t, @EInvoiceGetSubmissionResponseBy#s, @EInvoiceGetSubmissionResponseBody#s, @EInvoiceGetSubmissionResponseIsError#s, @EInvoiceGetSubmissionResponseErrorHttpStatusCode#s, @EInvoiceGetSubmissionResponseErrorCode#s, @EInvoiceGetSubmissionResponseErrorMessage#s, @EInvoiceGetSubmissionResponseErrorTarget#s, @EInvoiceGetSubmissionResponseErrorDetails#s, @EInvoiceGetSubmissionOutputSubmissionUUID#s, @EInvoiceGetSubmissionOutputDocumentCount#n, @EInvoiceGetSubmissionOutputDateTimeReceived#t, @EInvoiceGetSubmissionOutputOverallStatus#s, @EInvoiceGetSubmissionOutputDocumentUUID#s, @EInvoiceGetSubmissionOutputDocumentSubmissionUUID#s, @EInvoiceGetSubmissionOutputDocumentLongID#s, @EInvoiceGetSubmissionOutputDocumentInternalID#s, @EInvoiceGetSubmissionOutputDocumentTypeName#s, @EInvoiceGetSubmissionOutputDocumentTypeVersionName#s, @EInvoiceGetSubmissionOutputDocumentIssuerTIN#s, @EInvoiceGetSubmissionOutputDocumentIssuerName#s, @EInvoiceGetSubmissionOutputDocumentReceiverID#s, @EInvoiceGetSubmissionOutputDocumentReceiverName#s, @EInvoiceGetSubmissionOutputDocumentDateTimeIssued#t, @EInvoiceGetSubmissionOutputDocumentDateTimeReceived#t, @EInvoiceGetSubmissionOutputDocumentDateTimeValidated#t, @EInvoiceGetSubmissionOutputDocumentTotalSales#n, @EInvoiceGetSubmissionOutputDocumentTotalDiscount#n, @EInvoiceGetSubmissionOutputDocumentNetAmount#n, @EInvoiceGetSubmissionOutputDocumentTotal#n, @EInvoiceGetSubmissionOutputDocumentStatus#s, @EInvoiceGetSubmissionOutputCancelDateTime#t, @EInvoiceGetSubmissionOutputRejectRequestDateTime#t, @EInvoiceGetSubmissionOutputDocumentStatusReason#s, @EInvoiceGetSubmissionOutputDocumentCreatedByUserID#s, @EInvoiceProcessLog#s, @EInvoiceProcessBy#s, @EInvoiceProcessName#s, @EInvoiceProcessStartDate#t, @EInvoiceProcessEndDate#t")
                Dim lc_ErrMessage As String = String.Empty
                Try
                    With lSqlCommand
                        .SetParameter("AcEInvoiceTransactionMID", AcEInvoiceTransactionMID)
                        .SetParameter("AcEInvoiceDocumentFlowID", AcEInvoiceDocumentFlowID)
                        .SetParameter("AcEInvoiceDocumentStatusID", AcEInvoiceDocumentStatusID)
                        .SetParameter("AcEInvoiceDocumentOverallStatusID", AcEInvoiceDocumentOverallStatusID)
                        .SetParameter("EInvoiceSubmissionUUID", EInvoiceSubmissionUUID)
                        .SetParameter("EInvoiceValidationUUID", EInvoiceValidationUUID)
                        ' A Date argument that was never assigned holds the year-one minimum
                        ' value, whose text contains "0001", so that case is stored as null.
                        ' Example: Nothing passed for this argument gives "1/1/0001 12:00:00 AM",
                        ' which matches and binds DBNull; a real validation time is bound
                        ' unchanged.
                        If IsDate(EInvoiceValidationDateTime) Then
                            If EInvoiceValidationDateTime.ToString.Contains("0001") Then
                                .SetParameter("EInvoiceValidationDateTime", DBNull.Value)
                            Else
                                .SetParameter("EInvoiceValidationDateTime", EInvoiceValidationDateTime)
                            End If
                        Else
                            .SetParameter("EInvoiceValidationDateTime", DBNull.Value)
                        End If
                        ' Same rule for the date-only validation value, which is bound to the #d
                        ' placeholder rather than a #t one.
                        If IsDate(EInvoiceValidationDate) Then
                            If EInvoiceValidationDate.ToString.Contains("0001") Then
                                .SetParameter("EInvoiceValidationDate", DBNull.Value)
                            Else
                                .SetParameter("EInvoiceValidationDate", EInvoiceValidationDate)
                            End If
                        Else
                            .SetParameter("EInvoiceValidationDate", DBNull.Value)
                        End If
                        .SetParameter("EInvoiceValidationLink", EInvoiceValidationLink)

                        ' Request and response dates skip the year-one check and are always bound
                        ' as given, so callers are expected to pass real times for them.
                        .SetParameter("EInvoiceGetSubmissionRequestDate", EInvoiceGetSubmissionRequestDate)
                        .SetParameter("EInvoiceGetSubmissionRequestBy", EInvoiceGetSubmissionRequestBy)
                        .SetParameter("EInvoiceGetSubmissionRequestBody", EInvoiceGetSubmissionRequestBody)
                        .SetParameter("EInvoiceGetSubmissionResponseDate", EInvoiceGetSubmissionResponseDate)
                        .SetParameter("EInvoiceGetSubmissionResponseBy", EInvoiceGetSubmissionResponseBy)
                        .SetParameter("EInvoiceGetSubmissionResponseBody", EInvoiceGetSubmissionResponseBody)
                        .SetParameter("EInvoiceGetSubmissionResponseIsError", EInvoiceGetSubmissionResponseIsError)
                        .SetParameter("EInvoiceGetSubmissionResponseErrorHttpStatusCode", EInvoiceGetSubmissionResponseErrorHttpStatusCode)
                        .SetParameter("EInvoiceGetSubmissionResponseErrorCode", EInvoiceGetSubmissionResponseErrorCode)
                        .SetParameter("EInvoiceGetSubmissionResponseErrorMessage", EInvoiceGetSubmissionResponseErrorMessage)
                        .SetParameter("EInvoiceGetSubmissionResponseErrorTarget", EInvoiceGetSubmissionResponseErrorTarget)
                        .SetParameter("EInvoiceGetSubmissionResponseErrorDetails", EInvoiceGetSubmissionResponseErrorDetails)

                        .SetParameter("EInvoiceGetSubmissionOutputSubmissionUUID", EInvoiceGetSubmissionOutputSubmissionUUID)
                        ' The document count is an Integer bound to a numeric placeholder; zero is
                        ' sent as zero, not as null.
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentCount", EInvoiceGetSubmissionOutputDocumentCount)
                        ' The submission's received time gets the same year-one-to-null rule as
                        ' the validation times.
                        If IsDate(EInvoiceGetSubmissionOutputDateTimeReceived) Then
                            If EInvoiceGetSubmissionOutputDateTimeReceived.ToString.Contains("0001") Then
                                .SetParameter("EInvoiceGetSubmissionOutputDateTimeReceived", DBNull.Value)
                            Else
                                .SetParameter("EInvoiceGetSubmissionOutputDateTimeReceived", EInvoiceGetSubmissionOutputDateTimeReceived)
                            End If
                        Else
                            .SetParameter("EInvoiceGetSubmissionOutputDateTimeReceived", DBNull.Value)
                        End If

                        .SetParameter("EInvoiceGetSubmissionOutputOverallStatus", EInvoiceGetSubmissionOutputOverallStatus)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentUUID", EInvoiceGetSubmissionOutputDocumentUUID)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentSubmissionUUID", EInvoiceGetSubmissionOutputDocumentSubmissionUUID)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentLongID", EInvoiceGetSubmissionOutputDocumentLongID)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentInternalID", EInvoiceGetSubmissionOutputDocumentInternalID)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentTypeName", EInvoiceGetSubmissionOutputDocumentTypeName)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentTypeVersionName", EInvoiceGetSubmissionOutputDocumentTypeVersionName)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentIssuerTIN", EInvoiceGetSubmissionOutputDocumentIssuerTIN)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentIssuerName", EInvoiceGetSubmissionOutputDocumentIssuerName)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentReceiverID", EInvoiceGetSubmissionOutputDocumentReceiverID)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentReceiverName", EInvoiceGetSubmissionOutputDocumentReceiverName)
                        ' Issued, received and validated times of the document each go through the
                        ' same null mapping independently, so any one of them can be null while
                        ' the others hold real values.
                        If IsDate(EInvoiceGetSubmissionOutputDocumentDateTimeIssued) Then
                            If EInvoiceGetSubmissionOutputDocumentDateTimeIssued.ToString.Contains("0001") Then
                                .SetParameter("EInvoiceGetSubmissionOutputDocumentDateTimeIssued", DBNull.Value)
                            Else
                                .SetParameter("EInvoiceGetSubmissionOutputDocumentDateTimeIssued", EInvoiceGetSubmissionOutputDocumentDateTimeIssued)

                            End If
                        Else
                            .SetParameter("EInvoiceGetSubmissionOutputDocumentDateTimeIssued", DBNull.Value)
                        End If
                        If IsDate(EInvoiceGetSubmissionOutputDocumentDateTimeReceived) Then
                            If EInvoiceGetSubmissionOutputDocumentDateTimeReceived.ToString.Contains("0001") Then
                                .SetParameter("EInvoiceGetSubmissionOutputDocumentDateTimeReceived", DBNull.Value)
                            Else
                                .SetParameter("EInvoiceGetSubmissionOutputDocumentDateTimeReceived", EInvoiceGetSubmissionOutputDocumentDateTimeReceived)
                            End If
                        Else
                            .SetParameter("EInvoiceGetSubmissionOutputDocumentDateTimeReceived", DBNull.Value)
                        End If
                        If IsDate(EInvoiceGetSubmissionOutputDocumentDateTimeValidated) Then
                            If EInvoiceGetSubmissionOutputDocumentDateTimeValidated.ToString.Contains("0001") Then
                                .SetParameter("EInvoiceGetSubmissionOutputDocumentDateTimeValidated", DBNull.Value)
                            Else
                                .SetParameter("EInvoiceGetSubmissionOutputDocumentDateTimeValidated", EInvoiceGetSubmissionOutputDocumentDateTimeValidated)
                            End If
                        Else
                            .SetParameter("EInvoiceGetSubmissionOutputDocumentDateTimeValidated", DBNull.Value)
                        End If

                        ' The four money totals are Decimal and are bound without null mapping, so
                        ' an amount the caller did not fill in is stored as 0.
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentTotalSales", EInvoiceGetSubmissionOutputDocumentTotalSales)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentTotalDiscount", EInvoiceGetSubmissionOutputDocumentTotalDiscount)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentNetAmount", EInvoiceGetSubmissionOutputDocumentNetAmount)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentTotal", EInvoiceGetSubmissionOutputDocumentTotal)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentStatus", EInvoiceGetSubmissionOutputDocumentStatus)
                        ' Cancel and reject-request times are normally empty for a live document;
                        ' passing the default Date makes them null in the database rather than a
                        ' year-one timestamp.
                        If IsDate(EInvoiceGetSubmissionOutputCancelDateTime) Then
                            If EInvoiceGetSubmissionOutputCancelDateTime.ToString.Contains("0001") Then
                                .SetParameter("EInvoiceGetSubmissionOutputCancelDateTime", DBNull.Value)
                            Else
                                .SetParameter("EInvoiceGetSubmissionOutputCancelDateTime", EInvoiceGetSubmissionOutputCancelDateTime)
                            End If
                        Else
                            .SetParameter("EInvoiceGetSubmissionOutputCancelDateTime", DBNull.Value)
                        End If
                        If IsDate(EInvoiceGetSubmissionOutputRejectRequestDateTime) Then
                            If EInvoiceGetSubmissionOutputRejectRequestDateTime.ToString.Contains("0001") Then
                                .SetParameter("EInvoiceGetSubmissionOutputRejectRequestDateTime", DBNull.Value)
                            Else
                                .SetParameter("EInvoiceGetSubmissionOutputRejectRequestDateTime", EInvoiceGetSubmissionOutputRejectRequestDateTime)
                            End If
                        Else
                            .SetParameter("EInvoiceGetSubmissionOutputRejectRequestDateTime", DBNull.Value)
                        End If
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentStatusReason", EInvoiceGetSubmissionOutputDocumentStatusReason)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentCreatedByUserID", EInvoiceGetSubmissionOutputDocumentCreatedByUserID)

                        .SetParameter("EInvoiceProcessLog", EInvoiceProcessLog)
                        .SetParameter("EInvoiceProcessBy", EInvoiceProcessBy)
                        .SetParameter("EInvoiceProcessName", EInvoiceProcessName)
                        .SetParameter("EInvoiceProcessStartDate", EInvoiceProcessStartDate)
                        .SetParameter("EInvoiceProcessEndDate", EInvoiceProcessEndDate)
                        ' Execution happens inside the With block, after every parameter above has
                        ' been set; moving it earlier would send unset placeholders.
                        l_Temp = lSqlCommand.ExecuteNonQueryCommand(lsql_con)
                    End With
                    lsql_con.Close()
                Catch ex As Exception
                    ' A binding or execution error produces False; the caller cannot distinguish
                    ' it from a False reported by the command itself.
                    l_Temp = False
                End Try
            Catch ex As Exception
            End Try
            Return l_Temp
        End Using
    End Function

    ''' <summary>
    ''' Logs a get-document-details run for one transaction: only the ID and the process log fields
    ''' are sent, so the procedure receives no document data from this call.
    ''' </summary>
    Public Shared Function DoAcEInvoiceTransactionM_GetDocumentDetails_Update(AcEInvoiceTransactionMID As String,
                                                                              EInvoiceProcessLog As String,
                                                                              EInvoiceProcessBy As String,
                                                                              EInvoiceProcessName As String,
                                                                              EInvoiceProcessStartDate As Date,
                                                                              EInvoiceProcessEndDate As Date,
                                                                              paramAcDbConnection As AcDBConnection) As Boolean
        Dim l_Temp As Boolean = False
        Using lsql_con As New SqlClient.SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                lsql_con.Open()
                Dim lSqlCommand As New SymeTra("EXEC pfAcEInvoiceTransactionM_GetDocumentDetails_Update @AcEInvoiceTransactionMID#s, @EInvoiceProcessLog#s, @EInvoiceProcessBy#s, @EInvoiceProcessName#s, @EInvoiceProcessStartDate#t, @EInvoiceProcessEndDate#t")
                Dim lc_ErrMessage As String = String.Empty
                Try
                    lSqlCommand.SetParameter("AcEInvoiceTransactionMID", AcEInvoiceTransactionMID)
                    lSqlCommand.SetParameter("EInvoiceProcessLog", EInvoiceProcessLog)
                    lSqlCommand.SetParameter("EInvoiceProcessBy", EInvoiceProcessBy)
                    lSqlCommand.SetParameter("EInvoiceProcessName", EInvoiceProcessName)
                    lSqlCommand.SetParameter("EInvoiceProcessStartDate", EInvoiceProcessStartDate)
                    lSqlCommand.SetParameter("EInvoiceProcessEndDate", EInvoiceProcessEndDate)
                    l_Temp = lSqlCommand.ExecuteNonQueryCommand(lsql_con)
                    lsql_con.Close()
                Catch ex As Exception
                    l_Temp = False
                End Try
            Catch ex As Exception
            End Try
            Return l_Temp
        End Using
    End Function

    ''' <summary>
    ''' Persists the outcome of a cancel request for one transaction: the new flow and status IDs,
    ''' the cancel reason, the raw request and response with their senders and times, any response
    ''' error fields, and the process log fields. Returns the command's Boolean result, or False
    ''' when opening, binding or executing throws.
    ''' </summary>
    Public Shared Function DoAcEInvoiceTransactionM_CancelDocument_Update(
                                                                         AcEInvoiceTransactionMID As String,
                                                                         AcEInvoiceDocumentFlowID As String,
                                                                         AcEInvoiceDocumentStatusID As String,
                                                                         AcEInvoiceDocumentOverallStatusID As String,
                                                                         EInvoiceCancelReason As String,
                                                                         EInvoiceCancelRequestDate As Date,
                                                                         EInvoiceCancelRequestBy As String,
                                                                         EInvoiceCancelRequestBody As String,
                                                                         EInvoiceCancelResponseDate As Date,
                                                                         EInvoiceCancelResponseBy As String,
                                                                         EInvoiceCancelResponseBody As String,
                                                                         EInvoiceCancelResponseIsError As String,
                                                                         EInvoiceCancelResponseErrorHttpStatusCode As String,
                                                                         EInvoiceCancelResponseErrorCode As String,
                                                                         EInvoiceCancelResponseErrorMessage As String,
                                                                         EInvoiceCancelResponseErrorTarget As String,
                                                                         EInvoiceCancelResponseErrorDetails As String,
                                                                         EInvoiceProcessLog As String,
                                                                         EInvoiceProcessBy As String,
                                                                         EInvoiceProcessName As String,
                                                                         EInvoiceProcessStartDate As Date,
                                                                         EInvoiceProcessEndDate As Date,
                                                                         paramAcDbConnection As AcDBConnection) As Boolean
        Dim l_Temp As Boolean = False
        Using lsql_con As New SqlClient.SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                lsql_con.Open()
                ' Parameter order in the text matches the order of the method's arguments, which
                ' keeps the list easy to compare when a field is added.
                Dim lSqlCommand As New SymeTra("EXEC pfAcEInvoiceTransactionM_CancelDocument_Update @AcEInvoiceTransactionMID#s, @AcEInvoiceDocumentFlowID#s, @AcEInvoiceDocumentStatusID#s, @AcEInvoiceDocumentOverallStatusID#s, @EInvoiceCancelReason#s, @EInvoiceCancelRequestDate#t, @EInvoiceCancelRequestBy#s, @EInvoiceCancelRequestBody#s, @EInvoiceCancelResponseDate#t, @EInvoiceCancelResponseBy#s, @EInvoiceCancelResponseBody#s, @EInvoiceCancelResponseIsError#s, @EInvoiceCancelResponseErrorHttpStatusCode#s, @EInvoiceCancelResponseErrorCode#s, @EInvoiceCancelResponseErrorMessage#s, @EInvoiceCancelResponseErrorTarget#s, @EInvoiceCancelResponseErrorDetails#s, @EInvoiceProcessLog#s, @EInvoiceProcessBy#s, @EInvoiceProcessName#s, @EInvoiceProcessStartDate#t, @EInvoiceProcessEndDate#t")
                Dim lc_ErrMessage As String = String.Empty
                Try
                    lSqlCommand.SetParameter("AcEInvoiceTransactionMID", AcEInvoiceTransactionMID)
                    lSqlCommand.SetParameter("AcEInvoiceDocumentFlowID", AcEInvoiceDocumentFlowID)
                    lSqlCommand.SetParameter("AcEInvoiceDocumentStatusID", AcEInvoiceDocumentStatusID)
                    lSqlCommand.SetParameter("AcEInvoiceDocumentOverallStatusID", AcEInvoiceDocumentOverallStatusID)

                    lSqlCommand.SetParameter("EInvoiceCancelReason", EInvoiceCancelReason)
                    ' Cancel dates are bound as given, with no year-one-to-null mapping.
                    lSqlCommand.SetParameter("EInvoiceCancelRequestDate", EInvoiceCancelRequestDate)
                    lSqlCommand.SetParameter("EInvoiceCancelRequestBy", EInvoiceCancelRequestBy)
                    lSqlCommand.SetParameter("EInvoiceCancelRequestBody", EInvoiceCancelRequestBody)
                    lSqlCommand.SetParameter("EInvoiceCancelResponseDate", EInvoiceCancelResponseDate)
                    lSqlCommand.SetParameter("EInvoiceCancelResponseBy", EInvoiceCancelResponseBy)
                    lSqlCommand.SetParameter("EInvoiceCancelResponseBody", EInvoiceCancelResponseBody)
                    lSqlCommand.SetParameter("EInvoiceCancelResponseIsError", EInvoiceCancelResponseIsError)
                    lSqlCommand.SetParameter("EInvoiceCancelResponseErrorHttpStatusCode", EInvoiceCancelResponseErrorHttpStatusCode)
                    lSqlCommand.SetParameter("EInvoiceCancelResponseErrorCode", EInvoiceCancelResponseErrorCode)
                    lSqlCommand.SetParameter("EInvoiceCancelResponseErrorMessage", EInvoiceCancelResponseErrorMessage)
                    lSqlCommand.SetParameter("EInvoiceCancelResponseErrorTarget", EInvoiceCancelResponseErrorTarget)
                    lSqlCommand.SetParameter("EInvoiceCancelResponseErrorDetails", EInvoiceCancelResponseErrorDetails)

                    lSqlCommand.SetParameter("EInvoiceProcessLog", EInvoiceProcessLog)
                    lSqlCommand.SetParameter("EInvoiceProcessBy", EInvoiceProcessBy)
                    lSqlCommand.SetParameter("EInvoiceProcessName", EInvoiceProcessName)
                    lSqlCommand.SetParameter("EInvoiceProcessStartDate", EInvoiceProcessStartDate)
                    lSqlCommand.SetParameter("EInvoiceProcessEndDate", EInvoiceProcessEndDate)
                    l_Temp = lSqlCommand.ExecuteNonQueryCommand(lsql_con)
                    lsql_con.Close()
                Catch ex As Exception
                    l_Temp = False
                End Try
            Catch ex As Exception
            End Try
            Return l_Temp
        End Using
    End Function

    ''' <summary>
    ''' Moves one transaction to a given document flow and records the process log fields with it,
    ''' without changing status IDs or UUIDs. Returns False on any exception.
    ''' </summary>
    Public Shared Function DoAcEInvoiceTransactionM_SetDocumentFlow_Update(
                                                                         AcEInvoiceTransactionMID As String,
                                                                         AcEInvoiceDocumentFlowID As String,
                                                                         EInvoiceProcessLog As String,
                                                                         EInvoiceProcessBy As String,
                                                                         EInvoiceProcessName As String,
                                                                         EInvoiceProcessStartDate As Date,
                                                                         EInvoiceProcessEndDate As Date,
                                                                         paramAcDbConnection As AcDBConnection) As Boolean
        Dim l_Temp As Boolean = False
        Using lsql_con As New SqlClient.SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                lsql_con.Open()
                Dim lSqlCommand As New SymeTra("EXEC pfAcEInvoiceTransactionM_SetDocumentFlow_Update @AcEInvoiceTransactionMID#s, @AcEInvoiceDocumentFlowID#s, @EInvoiceProcessLog#s, @EInvoiceProcessBy#s, @EInvoiceProcessName#s, @EInvoiceProcessStartDate#t, @EInvoiceProcessEndDate#t")
                Dim lc_ErrMessage As String = String.Empty
                Try
                    lSqlCommand.SetParameter("AcEInvoiceTransactionMID", AcEInvoiceTransactionMID)
                    lSqlCommand.SetParameter("AcEInvoiceDocumentFlowID", AcEInvoiceDocumentFlowID)

                    lSqlCommand.SetParameter("EInvoiceProcessLog", EInvoiceProcessLog)
                    lSqlCommand.SetParameter("EInvoiceProcessBy", EInvoiceProcessBy)
                    lSqlCommand.SetParameter("EInvoiceProcessName", EInvoiceProcessName)
                    lSqlCommand.SetParameter("EInvoiceProcessStartDate", EInvoiceProcessStartDate)
                    lSqlCommand.SetParameter("EInvoiceProcessEndDate", EInvoiceProcessEndDate)
                    l_Temp = lSqlCommand.ExecuteNonQueryCommand(lsql_con)
                    lsql_con.Close()
                Catch ex As Exception
                    l_Temp = False
                End Try
            Catch ex As Exception
            End Try
            Return l_Temp
        End Using
    End Function

    ''' <summary>
    ''' Decides from the database whether a document may still be edited. The answer is True unless
    ''' the stored E-Invoice status is exactly "Valid" or "Submitted"; a document with no E-Invoice
    ''' row is editable, and any error makes the answer False.
    ''' </summary>
    Public Shared Function CheckIsAllowedToEditDocument(paramDocumentType As String, paramDocumentNumber As String, paramAcDbConnection As AcDBConnection) As Boolean
        Dim lb_Temp As Boolean = True
        Using lsql_con As New SqlClient.SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                lsql_con.Open()
                Dim lSqlCommand As SymeTra
                ' Cash sales keep their E-Invoice status on the cash sales table itself, keyed by
                ' DocumentNo, so that table is read instead of the transaction table.
                If paramDocumentType = "Cash Sales" Then
                    lSqlCommand = New SymeTra("SELECT AcEInvoiceDocumentStatusID FROM AcCSM WHERE DocumentNo = @DocumentNumber#s")
                Else
                    lSqlCommand = New SymeTra("SELECT AcEInvoiceDocumentStatusID FROM AcEInvoiceTransactionM WHERE DocumentType = @DocumentType#s AND DocumentNumber = @DocumentNumber#s")
                    lSqlCommand.SetParameter("DocumentType", paramDocumentType)
                End If
                lSqlCommand.SetParameter("DocumentNumber", paramDocumentNumber)
                Dim ldt_Temp As DataTable = lSqlCommand.ExecuteDataTable(lsql_con)
                ' The comparison is exact and case-sensitive. Examples: "Valid" or "Submitted"
                ' blocks editing; "Invalid", "Cancelled", an empty or null status, or no row at
                ' all leaves the result True.
                If ldt_Temp.Rows.Count > 0 AndAlso
                    (ldt_Temp.Rows(0)("AcEInvoiceDocumentStatusID").ToString = "Valid" Or ldt_Temp.Rows(0)("AcEInvoiceDocumentStatusID").ToString = "Submitted") Then
                    lb_Temp = False
                End If
                lsql_con.Close()
            Catch ex As Exception
                ' An exception blocks editing rather than allowing it, so a lost connection stops
                ' an edit of a document whose status could not be read.
                lb_Temp = False
            End Try
            Return lb_Temp
        End Using
    End Function

    ''' <summary>
    ''' Same edit rule applied to a row already in memory, with no database access. The row must
    ''' contain an AcEInvoiceDocumentStatusID column, otherwise the DataRow indexer throws.
    ''' </summary>
    Public Shared Function CheckIsAllowedToEditDocument(paramDataRow As Data.DataRow) As Boolean
        Dim lb_Temp As Boolean = True
        ' A null status becomes an empty string here, which is neither blocked status, so the row
        ' counts as editable.
        Dim lc_eInvoiceStatus As String = paramDataRow("AcEInvoiceDocumentStatusID").ToString
        If lc_eInvoiceStatus = "Valid" Or lc_eInvoiceStatus = "Submitted" Then
            lb_Temp = False
            ' When editing is refused the user is told why with an information box before False is
            ' returned, so callers do not need to show their own message.
            MessageBox.Show($"Not allowed to edit record since this is a [{lc_eInvoiceStatus}] E-Invoice.", "Edit Record", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        Return lb_Temp
    End Function

    ''' <summary>
    ''' Delete check using the same two blocked statuses as the edit check, on an in-memory row.
    ''' When refused it shows a warning box rather than an information box and returns False.
    ''' </summary>
    Public Shared Function CheckIsAllowedToDeleteDocument(paramDataRow As Data.DataRow) As Boolean
        Dim lb_Temp As Boolean = True
        Dim lc_eInvoiceStatus As String = paramDataRow("AcEInvoiceDocumentStatusID").ToString
        If lc_eInvoiceStatus = "Valid" Or lc_eInvoiceStatus = "Submitted" Then
            lb_Temp = False
            MessageBox.Show($"Not allowed to delete since this is a [{lc_eInvoiceStatus}] E-Invoice.", "Delete Record", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
        Return lb_Temp
    End Function

    ''' <summary>
    ''' Returns the company's E-Invoice registration TIN, or an empty string when the company has no
    ''' row or the query throws.
    ''' </summary>
    Public Shared Function GetCompany_EInvoiceRegTIN(paramAcCompanyID As String, paramAcDbConnection As AcDBConnection) As String
        Dim lc_To As String = String.Empty
        Dim lc_ProductCode As String = paramAcCompanyID
        Using lsql_con As New SqlClient.SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                Dim lSqlCommand As New SymeTra("SELECT EInvoiceRegTIN FROM AcCompany WHERE AcCompanyID = @AcCompanyID#s")
                lSqlCommand.SetParameter("AcCompanyID", lc_ProductCode)
                Dim ldt_Temp As DataTable = lSqlCommand.ExecuteDataTable(lsql_con)
                ' Only the first row is read; a null TIN converts to an empty string, the same as
                ' a missing company.
                If ldt_Temp.Rows.Count > 0 Then lc_To = ldt_Temp.Rows(0)("EInvoiceRegTIN").ToString()
            Catch ex As Exception
            End Try
        End Using
        Return lc_To

    End Function

    ''' <summary>
    ''' Finds an origin country ID by its exact description text. The result is empty when no
    ''' description matches exactly, when the lookup throws, or when the matching row's ID is null.
    ''' </summary>
    Public Shared Function GetEInvoiceItemOriginCountryIDByDescription(paramAcEInvoiceItemOriginCountryDesc As String, paramAcDbConnection As AcDBConnection) As String
        Dim lc_To As String = String.Empty
        Dim lc_AcEInvoiceItemOriginCountryDesc As String = paramAcEInvoiceItemOriginCountryDesc
        Using lsql_con As New SqlClient.SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                Dim lSqlCommand As New SymeTra("SELECT AcEInvoiceItemOriginCountryID FROM AcEInvoiceItemOriginCountry WHERE AcEInvoiceItemOriginCountryDesc = @CountryDesc#s")
                lSqlCommand.SetParameter("CountryDesc", lc_AcEInvoiceItemOriginCountryDesc)
                Dim ldt_Temp As DataTable = lSqlCommand.ExecuteDataTable(lsql_con)
                If ldt_Temp.Rows.Count > 0 Then lc_To = ldt_Temp.Rows(0)("AcEInvoiceItemOriginCountryID").ToString()
            Catch ex As Exception
            End Try
        End Using
        Return lc_To
    End Function

    ''' <summary>
    ''' Moves one consolidated record to a given document flow and records the process log fields;
    ''' the consolidated counterpart of the transaction flow update, with the same False on any
    ''' exception.
    ''' </summary>
    Public Shared Function DoAcEInvoiceConsolidateM_SetDocumentFlow_Update(
                                                                     AcEInvoiceConsolidateMID As String,
                                                                     AcEInvoiceDocumentFlowID As String,
                                                                     EInvoiceProcessLog As String,
                                                                     EInvoiceProcessBy As String,
                                                                     EInvoiceProcessName As String,
                                                                     EInvoiceProcessStartDate As Date,
                                                                     EInvoiceProcessEndDate As Date,
                                                                     paramAcDbConnection As AcDBConnection) As Boolean
        Dim l_Temp As Boolean = False
        Using lsql_con As New SqlClient.SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                lsql_con.Open()
                Dim lSqlCommand As New SymeTra("EXEC pfAcEInvoiceConsolidateM_SetDocumentFlow_Update @AcEInvoiceConsolidateMID#s, @AcEInvoiceDocumentFlowID#s, @EInvoiceProcessLog#s, @EInvoiceProcessBy#s, @EInvoiceProcessName#s, @EInvoiceProcessStartDate#t, @EInvoiceProcessEndDate#t")
                Dim lc_ErrMessage As String = String.Empty
                Try
                    lSqlCommand.SetParameter("AcEInvoiceConsolidateMID", AcEInvoiceConsolidateMID)
                    lSqlCommand.SetParameter("AcEInvoiceDocumentFlowID", AcEInvoiceDocumentFlowID)

                    lSqlCommand.SetParameter("EInvoiceProcessLog", EInvoiceProcessLog)
                    lSqlCommand.SetParameter("EInvoiceProcessBy", EInvoiceProcessBy)
                    lSqlCommand.SetParameter("EInvoiceProcessName", EInvoiceProcessName)
                    lSqlCommand.SetParameter("EInvoiceProcessStartDate", EInvoiceProcessStartDate)
                    lSqlCommand.SetParameter("EInvoiceProcessEndDate", EInvoiceProcessEndDate)
                    l_Temp = lSqlCommand.ExecuteNonQueryCommand(lsql_con)
                    lsql_con.Close()
                Catch ex As Exception
                    l_Temp = False
                End Try
            Catch ex As Exception
            End Try
            Return l_Temp
        End Using
    End Function

    ''' <summary>
    ''' Returns the consolidated master rows produced by the stored procedure for one record. Any
    ''' exception is discarded and an empty table returned; the connection is closed when the Using
    ''' block disposes it.
    ''' </summary>
    Public Shared Function GetAcEInvoiceConsolidateMByRecordNumber(paramAcEInvoiceConsolidateMID As String, paramAcDbConnection As AcDBConnection) As DataTable
        Dim ldt_Temp As DataTable = New DataTable
        Using lsql_con As New SqlClient.SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                lsql_con.Open()
                Dim lSqlCommand As New SymeTra("EXEC pfGetAcEInvoiceConsolidateMByRecordNumber @AcEInvoiceConsolidateMID#s ")
                lSqlCommand.SetParameter("AcEInvoiceConsolidateMID", paramAcEInvoiceConsolidateMID)
                ldt_Temp = lSqlCommand.ExecuteDataTable(lsql_con)
            Catch ex As Exception
            End Try
            Return ldt_Temp
        End Using
    End Function


    ''' <summary>
    ''' Returns the consolidated detail rows for one master ID. As with the master lookup, a failure
    ''' yields an empty table rather than an exception.
    ''' </summary>
    Public Shared Function GetAcEInvoiceConsolidateDByRecordNumber(paramAcEInvoiceConsolidateMID As String, paramAcDbConnection As AcDBConnection) As DataTable
        Dim ldt_Temp As DataTable = New DataTable
        Using lsql_con As New SqlClient.SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                lsql_con.Open()
                Dim lSqlCommand As New SymeTra("EXEC pfGetAcEInvoiceConsolidateDByRecordNumber @AcEInvoiceConsolidateMID#s")
                lSqlCommand.SetParameter("AcEInvoiceConsolidateMID", paramAcEInvoiceConsolidateMID)
                ldt_Temp = lSqlCommand.ExecuteDataTable(lsql_con)
                lsql_con.Close()
            Catch ex As Exception
            End Try
            Return ldt_Temp
        End Using
    End Function

    ''' <summary>
    ''' Persists the result of submitting a consolidated record, with the same fields and Boolean
    ''' result as the transaction submit update, keyed by the consolidated master ID instead.
    ''' </summary>
    Public Shared Function DoAcEInvoiceConsolidateM_SubmitDocument_Update(AcEInvoiceConsolidateMID As String,
                                                                          AcEInvoiceDocumentFlowID_UpdateTo As String,
                                                                          AcEInvoiceDocumentStatusID As String,
                                                                          AcEInvoiceDocumentOverallStatusID As String,
                                                                          EInvoiceSubmissionUUID As String,
                                                                          EInvoiceValidationUUID As String,
                                                                          EInvoiceSubmissionDocumentUUID As String,
                                                                          EInvoiceSubmissionDocumentInvoiceCodeNumber As String,
                                                                          EInvoiceSubmissionDocumentIsRejected As String,
                                                                          EInvoiceSubmissionDocumentRejectedErrorCode As String,
                                                                          EInvoiceSubmissionDocumentRejectedErrorMessage As String,
                                                                          EInvoiceSubmissionDocumentRejectedErrorTarget As String,
                                                                          EInvoiceSubmissionDocumentRejectedErrorDetails As String,
                                                                          EInvoiceSubmissionRequestDate As Date,
                                                                          EInvoiceSubmissionRequestBy As String,
                                                                          EInvoiceSubmissionRequestBody As String,
                                                                          EInvoiceSubmissionResponseDate As Date,
                                                                          EInvoiceSubmissionResponseBy As String,
                                                                          EInvoiceSubmissionResponseBody As String,
                                                                          EInvoiceSubmissionResponseIsError As String,
                                                                          EInvoiceSubmissionResponseErrorHttpStatusCode As String,
                                                                          EInvoiceSubmissionResponseErrorCode As String,
                                                                          EInvoiceSubmissionResponseErrorMessage As String,
                                                                          EInvoiceSubmissionResponseErrorTarget As String,
                                                                          EInvoiceSubmissionResponseErrorDetails As String,
                                                                          EInvoiceProcessLog As String,
                                                                          EInvoiceProcessBy As String,
                                                                          EInvoiceProcessName As String,
                                                                          EInvoiceProcessStartDate As Date,
                                                                          EInvoiceProcessEndDate As Date,
                                                                          paramAcDbConnection As AcDBConnection) As Boolean
        Dim l_Temp As Boolean = False
        Using lsql_con As New SqlClient.SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                lsql_con.Open()
                ' The placeholder list mirrors the transaction submit text except for the first
                ' key; keeping both in step matters because callers fill both from the same
                ' submission response.
                Dim lSqlCommand As New SymeTra("EXEC pfAcEInvoiceConsolidateM_SubmitDocument_Update @AcEInvoiceConsolidateMID#s, @AcEInvoiceDocumentFlowID#s, @AcEInvoiceDocumentStatusID#s, @AcEInvoiceDocumentOverallStatusID#s, @EInvoiceSubmissionUUID#s, @EInvoiceValidationUUID#s, @EInvoiceSubmissionDocumentUUID#s, @EInvoiceSubmissionDocumentInvoiceCodeNumber#s, @EInvoiceSubmissionDocumentIsRejected#s, @EInvoiceSubmissionDocumentRejectedErrorCode#s, @EInvoiceSubmissionDocumentRejectedErrorMessage#s, @EInvoiceSubmissionDocumentRejectedErrorTarget#s, @EInvoiceSubmissionDocumentRejectedErrorDetails#s, @EInvoiceSubmissionRequestDate#t, @EInvoiceSubmissionRequestBy#s, @EInvoiceSubmissionRequestBody#s, @EInvoiceSubmissionResponseDate#t, @EInvoiceSubmissionResponseBy#s, @EInvoiceSubmissionResponseBody#s, @EInvoiceSubmissionResponseIsError#s, @EInvoiceSubmissionResponseErrorHttpStatusCode#s, @EInvoiceSubmissionResponseErrorCode#s, @EInvoiceSubmissionResponseErrorMessage#s, @EInvoiceSubmissionResponseErrorTarget#s, @EInvoiceSubmissionResponseErrorDetails#s, @EInvoiceProcessLog#s, @EInvoiceProcessBy#s, @EInvoiceProcessName#s, @EInvoiceProcessStartDate#t, @EInvoiceProcessEndDate#t")
                Dim lc_ErrMessage As String = String.Empty
                Try
                    lSqlCommand.SetParameter("AcEInvoiceConsolidateMID", AcEInvoiceConsolidateMID)
                    ' As in the transaction version, the target flow is bound to the plain flow ID
                    ' placeholder.
                    lSqlCommand.SetParameter("AcEInvoiceDocumentFlowID", AcEInvoiceDocumentFlowID_UpdateTo)
                    lSqlCommand.SetParameter("AcEInvoiceDocumentStatusID", AcEInvoiceDocumentStatusID)
                    lSqlCommand.SetParameter("AcEInvoiceDocumentOverallStatusID", AcEInvoiceDocumentOverallStatusID)

                    lSqlCommand.SetParameter("EInvoiceSubmissionUUID", EInvoiceSubmissionUUID)
                    lSqlCommand.SetParameter("EInvoiceValidationUUID", EInvoiceValidationUUID)
                    lSqlCommand.SetParameter("EInvoiceSubmissionDocumentUUID", EInvoiceSubmissionDocumentUUID)
                    lSqlCommand.SetParameter("EInvoiceSubmissionDocumentInvoiceCodeNumber", EInvoiceSubmissionDocumentInvoiceCodeNumber)
                    lSqlCommand.SetParameter("EInvoiceSubmissionDocumentIsRejected", EInvoiceSubmissionDocumentIsRejected)
                    lSqlCommand.SetParameter("EInvoiceSubmissionDocumentRejectedErrorCode", EInvoiceSubmissionDocumentRejectedErrorCode)
                    lSqlCommand.SetParameter("EInvoiceSubmissionDocumentRejectedErrorMessage", EInvoiceSubmissionDocumentRejectedErrorMessage)
                    lSqlCommand.SetParameter("EInvoiceSubmissionDocumentRejectedErrorTarget", EInvoiceSubmissionDocumentRejectedErrorTarget)
                    lSqlCommand.SetParameter("EInvoiceSubmissionDocumentRejectedErrorDetails", EInvoiceSubmissionDocumentRejectedErrorDetails)

                    lSqlCommand.SetParameter("EInvoiceSubmissionRequestDate", EInvoiceSubmissionRequestDate)
                    lSqlCommand.SetParameter("EInvoiceSubmissionRequestBy", EInvoiceSubmissionRequestBy)
                    lSqlCommand.SetParameter("EInvoiceSubmissionRequestBody", EInvoiceSubmissionRequestBody)
                    lSqlCommand.SetParameter("EInvoiceSubmissionResponseDate", EInvoiceSubmissionResponseDate)
                    lSqlCommand.SetParameter("EInvoiceSubmissionResponseBy", EInvoiceSubmissionResponseBy)
                    lSqlCommand.SetParameter("EInvoiceSubmissionResponseBody", EInvoiceSubmissionResponseBody)
                    lSqlCommand.SetParameter("EInvoiceSubmissionResponseIsError", EInvoiceSubmissionResponseIsError)
                    lSqlCommand.SetParameter("EInvoiceSubmissionResponseErrorHttpStatusCode", EInvoiceSubmissionResponseErrorHttpStatusCode)
                    lSqlCommand.SetParameter("EInvoiceSubmissionResponseErrorCode", EInvoiceSubmissionResponseErrorCode)
                    lSqlCommand.SetParameter("EInvoiceSubmissionResponseErrorMessage", EInvoiceSubmissionResponseErrorMessage)
                    lSqlCommand.SetParameter("EInvoiceSubmissionResponseErrorTarget", EInvoiceSubmissionResponseErrorTarget)
                    lSqlCommand.SetParameter("EInvoiceSubmissionResponseErrorDetails", EInvoiceSubmissionResponseErrorDetails)

                    lSqlCommand.SetParameter("EInvoiceProcessLog", EInvoiceProcessLog)
                    lSqlCommand.SetParameter("EInvoiceProcessBy", EInvoiceProcessBy)
                    lSqlCommand.SetParameter("EInvoiceProcessName", EInvoiceProcessName)
                    lSqlCommand.SetParameter("EInvoiceProcessStartDate", EInvoiceProcessStartDate)
                    lSqlCommand.SetParameter("EInvoiceProcessEndDate", EInvoiceProcessEndDate)
                    l_Temp = lSqlCommand.ExecuteNonQueryCommand(lsql_con)
                    lsql_con.Close()
                Catch ex As Exception
                    l_Temp = False
                End Try
            Catch ex As Exception
            End Try
            Return l_Temp
        End Using
    End Function

    ''' <summary>
    ''' Persists the polled submission result for a consolidated record; the fields and the
    ''' year-one-to-null rules match the transaction GetSubmission update exactly, keyed by the
    ''' consolidated master ID.
    ''' </summary>
    Public Shared Function DoAcEInvoiceConsolidateM_GetSubmission_Update(AcEInvoiceConsolidateMID As String,
                                                                         AcEInvoiceDocumentFlowID As String,
                                                                         AcEInvoiceDocumentStatusID As String,
                                                                         AcEInvoiceDocumentOverallStatusID As String,
                                                                         EInvoiceSubmissionUUID As String,
                                                                         EInvoiceValidationUUID As String,
                                                                         EInvoiceValidationDateTime As Date,
                                                                         EInvoiceValidationDate As Date,
                                                                         EInvoiceValidationLink As String,
                                                                         EInvoiceGetSubmissionRequestDate As Date,
                                                                         EInvoiceGetSubmissionRequestBy As String,
                                                                         EInvoiceGetSubmissionRequestBody As String,
                                                                         EInvoiceGetSubmissionResponseDate As Date,
                                                                         EInvoiceGetSubmissionResponseBy As String,
                                                                         EInvoiceGetSubmissionResponseBody As String,
                                                                         EInvoiceGetSubmissionResponseIsError As String,
                                                                         EInvoiceGetSubmissionResponseErrorHttpStatusCode As String,
                                                                         EInvoiceGetSubmissionResponseErrorCode As String,
                                                                         EInvoiceGetSubmissionResponseErrorMessage As String,
                                                                         EInvoiceGetSubmissionResponseErrorTarget As String,
                                                                         EInvoiceGetSubmissionResponseErrorDetails As String,
                                                                         EInvoiceGetSubmissionOutputSubmissionUUID As String,
                                                                         EInvoiceGetSubmissionOutputDocumentCount As Integer,
                                                                         EInvoiceGetSubmissionOutputDateTimeReceived As Date,
                                                                         EInvoiceGetSubmissionOutputOverallStatus As String,
                                                                         EInvoiceGetSubmissionOutputDocumentUUID As String,
                                                                         EInvoiceGetSubmissionOutputDocumentSubmissionUUID As String,
                                                                         EInvoiceGetSubmissionOutputDocumentLongID As String,
                                                                         EInvoiceGetSubmissionOutputDocumentInternalID As String,
                                                                         EInvoiceGetSubmissionOutputDocumentTypeName As String,
                                                                         EInvoiceGetSubmissionOutputDocumentTypeVersionName As String,
                                                                         EInvoiceGetSubmissionOutputDocumentIssuerTIN As String,
                                                                         EInvoiceGetSubmissionOutputDocumentIssuerName As String,
                                                                         EInvoiceGetSubmissionOutputDocumentReceiverID As String,
                                                                         EInvoiceGetSubmissionOutputDocumentReceiverName As String,
                                                                         EInvoiceGetSubmissionOutputDocumentDateTimeIssued As Date,
                                                                         EInvoiceGetSubmissionOutputDocumentDateTimeReceived As Date,
                                                                         EInvoiceGetSubmissionOutputDocumentDateTimeValidated As Date,
                                                                         EInvoiceGetSubmissionOutputDocumentTotalSales As Decimal,
                                                                         EInvoiceGetSubmissionOutputDocumentTotalDiscount As Decimal,
                                                                         EInvoiceGetSubmissionOutputDocumentNetAmount As Decimal,
                                                                         EInvoiceGetSubmissionOutputDocumentTotal As Decimal,
                                                                         EInvoiceGetSubmissionOutputDocumentStatus As String,
                                                                         EInvoiceGetSubmissionOutputCancelDateTime As Date,
                                                                         EInvoiceGetSubmissionOutputRejectRequestDateTime As Date,
                                                                         EInvoiceGetSubmissionOutputDocumentStatusReason As String,
                                                                         EInvoiceGetSubmissionOutputDocumentCreatedByUserID As String,
                                                                         EInvoiceProcessLog As String,
                                                                         EInvoiceProcessBy As String,
                                                                         EInvoiceProcessName As String,
                                                                         EInvoiceProcessStartDate As Date,
                                                                         EInvoiceProcessEndDate As Date,
                                                                         paramAcDbConnection As AcDBConnection) As Boolean
        Dim l_Temp As Boolean = False
        Using lsql_con As New SqlClient.SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                lsql_con.Open()
                Dim lSqlCommand As New SymeTra("EXEC pfAcEInvoiceConsolidateM_GetSubmission_Update @AcEInvoiceConsolidateMID#s, @AcEInvoiceDocumentFlowID#s, @AcEInvoiceDocumentStatusID#s, @AcEInvoiceDocumentOverallStatusID#s, @EInvoiceSubmissionUUID#s, @EInvoiceValidationUUID#s, @EInvoiceValidationDateTime#t, @EInvoiceValidationDate#d, @EInvoiceValidationLink#s, @EInvoiceGetSubmissionRequestDate#t, @EInvoiceGetSubmissionRequestBy#s, @EInvoiceGetSubmissionRequestBody#s, @EInvoiceGetSubmissionResponseDate#t, @EInvoiceGetSubmissionResponseBy#s, @EInvoiceGetSubmissionResponseBody#s, @EInvoiceGetSubmissionResponseIsError#s, @EInvoiceGetSubmissionResponseErrorHttpStatusCode#s, @EInvoiceGetSubmissionResponseErrorCode#s, @EInvoiceGetSubmissionResponseErrorMessage#s, @EInvoiceGetSubmissionResponseErrorTarget#s, @EInvoiceGetSubmissionResponseErrorDetails#s, @EInvoiceGetSubmissionOutputSubmissionUUID#s, @EInvoiceGetSubmissionOutputDocumentCount#n, @EInvoiceGetSubmissionOutputDateTimeReceived#t, @EInvoiceGetSubmissionOutputOverallStatus#s, @EInvoiceGetSubmissionOutputDocumentUUID#s, @EInvoiceGetSubmissionOutputDocumentSubmissionUUID#s, @EInvoiceGetSubmissionOutputDocumentLongID#s, @EInvoiceGetSubmissionOutputDocumentInternalID#s, @EInvoiceGetSubmissionOutputDocumentTypeName#s, @EInvoiceGetSubmissionOutputDocumentTypeVersionName#s, @EInvoiceGetSubmissionOutputDocumentIssuerTIN#s, @EInvoiceGetSubmissionOutputDocumentIssuerName#s, @EInvoiceGetSubmissionOutputDocumentReceiverID#s, @EInvoiceGetSubmissionOutputDocumentReceiverName#s, @EInvoiceGetSubmissionOutputDocumentDateTimeIssued#t, @EInvoiceGetSubmissionOutputDocumentDateTimeReceived#t, @EInvoiceGetSubmissionOutputDocumentDateTimeValidated#t, @EInvoiceGetSubmissionOutputDocumentTotalSales#n, @EInvoiceGetSubmissionOutputDocumentTotalDiscount#n, @EInvoiceGetSubmissionOutputDocumentNetAmount#n, @EInvoiceGetSubmissionOutputDocumentTotal#n, @EInvoiceGetSubmissionOutputDocumentStatus#s, @EInvoiceGetSubmissionOutputCancelDateTime#t, @EInvoiceGetSubmissionOutputRejectRequestDateTime#t, @EInvoiceGetSubmissionOutputDocumentStatusReason#s, @EInvoiceGetSubmissionOutputDocumentCreatedByUserID#s, @EInvoiceProcessLog#s, @EInvoiceProcessBy#s, @EInvoiceProcessName#s, @EInvoiceProcessStartDate#t, @EInvoiceProcessEndDate#t")
                Dim lc_ErrMessage As String = String.Empty
                Try
                    With lSqlCommand
                        .SetParameter("AcEInvoiceConsolidateMID", AcEInvoiceConsolidateMID)
                        .SetParameter("AcEInvoiceDocumentFlowID", AcEInvoiceDocumentFlowID)
                        .SetParameter("AcEInvoiceDocumentStatusID", AcEInvoiceDocumentStatusID)
                        .SetParameter("AcEInvoiceDocumentOverallStatusID", AcEInvoiceDocumentOverallStatusID)
                        .SetParameter("EInvoiceSubmissionUUID", EInvoiceSubmissionUUID)
                        .SetParameter("EInvoiceValidationUUID", EInvoiceValidationUUID)
                        ' An unassigned Date argument renders with year "0001" and is stored as
                        ' null; any real time is stored unchanged. The same rule repeats for each
                        ' output date below.
                        If IsDate(EInvoiceValidationDateTime) Then
                            If EInvoiceValidationDateTime.ToString.Contains("0001") Then
                                .SetParameter("EInvoiceValidationDateTime", DBNull.Value)
                            Else
                                .SetParameter("EInvoiceValidationDateTime", EInvoiceValidationDateTime)
                            End If
                        Else
                            .SetParameter("EInvoiceValidationDateTime", DBNull.Value)
                        End If
                        If IsDate(EInvoiceValidationDate) Then
                            If EInvoiceValidationDate.ToString.Contains("0001") Then
                                .SetParameter("EInvoiceValidationDate", DBNull.Value)
                            Else
                                .SetParameter("EInvoiceValidationDate", EInvoiceValidationDate)
                            End If
                        Else
                            .SetParameter("EInvoiceValidationDate", DBNull.Value)
                        End If
                        .SetParameter("EInvoiceValidationLink", EInvoiceValidationLink)

                        .SetParameter("EInvoiceGetSubmissionRequestDate", EInvoiceGetSubmissionRequestDate)
                        .SetParameter("EInvoiceGetSubmissionRequestBy", EInvoiceGetSubmissionRequestBy)
                        .SetParameter("EInvoiceGetSubmissionRequestBody", EInvoiceGetSubmissionRequestBody)
                        .SetParameter("EInvoiceGetSubmissionResponseDate", EInvoiceGetSubmissionResponseDate)
                        .SetParameter("EInvoiceGetSubmissionResponseBy", EInvoiceGetSubmissionResponseBy)
                        .SetParameter("EInvoiceGetSubmissionResponseBody", EInvoiceGetSubmissionResponseBody)
                        .SetParameter("EInvoiceGetSubmissionResponseIsError", EInvoiceGetSubmissionResponseIsError)
                        .SetParameter("EInvoiceGetSubmissionResponseErrorHttpStatusCode", EInvoiceGetSubmissionResponseErrorHttpStatusCode)
                        .SetParameter("EInvoiceGetSubmissionResponseErrorCode", EInvoiceGetSubmissionResponseErrorCode)
                        .SetParameter("EInvoiceGetSubmissionResponseErrorMessage", EInvoiceGetSubmissionResponseErrorMessage)
                        .SetParameter("EInvoiceGetSubmissionResponseErrorTarget", EInvoiceGetSubmissionResponseErrorTarget)
                        .SetParameter("EInvoiceGetSubmissionResponseErrorDetails", EInvoiceGetSubmissionResponseErrorDetails)

                        .SetParameter("EInvoiceGetSubmissionOutputSubmissionUUID", EInvoiceGetSubmissionOutputSubmissionUUID)
                        ' An Integer count of zero is bound as zero, not null.
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentCount", EInvoiceGetSubmissionOutputDocumentCount)
                        If IsDate(EInvoiceGetSubmissionOutputDateTimeReceived) Then
                            If EInvoiceGetSubmissionOutputDateTimeReceived.ToString.Contains("0001") Then
                                .SetParameter("EInvoiceGetSubmissionOutputDateTimeReceived", DBNull.Value)
                            Else
                                .SetParameter("EInvoiceGetSubmissionOutputDateTimeReceived", EInvoiceGetSubmissionOutputDateTimeReceived)
                            End If
                        Else
                            .SetParameter("EInvoiceGetSubmissionOutputDateTimeReceived", DBNull.Value)
                        End If

                        .SetParameter("EInvoiceGetSubmissionOutputOverallStatus", EInvoiceGetSubmissionOutputOverallStatus)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentUUID", EInvoiceGetSubmissionOutputDocumentUUID)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentSubmissionUUID", EInvoiceGetSubmissionOutputDocumentSubmissionUUID)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentLongID", EInvoiceGetSubmissionOutputDocumentLongID)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentInternalID", EInvoiceGetSubmissionOutputDocumentInternalID)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentTypeName", EInvoiceGetSubmissionOutputDocumentTypeName)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentTypeVersionName", EInvoiceGetSubmissionOutputDocumentTypeVersionName)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentIssuerTIN", EInvoiceGetSubmissionOutputDocumentIssuerTIN)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentIssuerName", EInvoiceGetSubmissionOutputDocumentIssuerName)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentReceiverID", EInvoiceGetSubmissionOutputDocumentReceiverID)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentReceiverName", EInvoiceGetSubmissionOutputDocumentReceiverName)
                        If IsDate(EInvoiceGetSubmissionOutputDocumentDateTimeIssued) Then
                            If EInvoiceGetSubmissionOutputDocumentDateTimeIssued.ToString.Contains("0001") Then
                                .SetParameter("EInvoiceGetSubmissionOutputDocumentDateTimeIssued", DBNull.Value)
                            Else
                                .SetParameter("EInvoiceGetSubmissionOutputDocumentDateTimeIssued", EInvoiceGetSubmissionOutputDocumentDateTimeIssued)
                            End If
                        Else
                            .SetParameter("EInvoiceGetSubmissionOutputDocumentDateTimeIssued", DBNull.Value)
                        End If
                        If IsDate(EInvoiceGetSubmissionOutputDocumentDateTimeReceived) Then
                            If EInvoiceGetSubmissionOutputDocumentDateTimeReceived.ToString.Contains("0001") Then
                                .SetParameter("EInvoiceGetSubmissionOutputDocumentDateTimeReceived", DBNull.Value)
                            Else
                                .SetParameter("EInvoiceGetSubmissionOutputDocumentDateTimeReceived", EInvoiceGetSubmissionOutputDocumentDateTimeReceived)
                            End If
                        Else
                            .SetParameter("EInvoiceGetSubmissionOutputDocumentDateTimeReceived", DBNull.Value)
                        End If
                        If IsDate(EInvoiceGetSubmissionOutputDocumentDateTimeValidated) Then
                            If EInvoiceGetSubmissionOutputDocumentDateTimeValidated.ToString.Contains("0001") Then
                                .SetParameter("EInvoiceGetSubmissionOutputDocumentDateTimeValidated", DBNull.Value)
                            Else
                                .SetParameter("EInvoiceGetSubmissionOutputDocumentDateTimeValidated", EInvoiceGetSubmissionOutputDocumentDateTimeValidated)
                            End If
                        Else
                            .SetParameter("EInvoiceGetSubmissionOutputDocumentDateTimeValidated", DBNull.Value)
                        End If

                        ' The totals are bound as Decimal values; a caller that had no totals to
                        ' report sends 0.
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentTotalSales", EInvoiceGetSubmissionOutputDocumentTotalSales)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentTotalDiscount", EInvoiceGetSubmissionOutputDocumentTotalDiscount)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentNetAmount", EInvoiceGetSubmissionOutputDocumentNetAmount)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentTotal", EInvoiceGetSubmissionOutputDocumentTotal)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentStatus", EInvoiceGetSubmissionOutputDocumentStatus)
                        If IsDate(EInvoiceGetSubmissionOutputCancelDateTime) Then
                            If EInvoiceGetSubmissionOutputCancelDateTime.ToString.Contains("0001") Then
                                .SetParameter("EInvoiceGetSubmissionOutputCancelDateTime", DBNull.Value)
                            Else
                                .SetParameter("EInvoiceGetSubmissionOutputCancelDateTime", EInvoiceGetSubmissionOutputCancelDateTime)
                            End If
                        Else
                            .SetParameter("EInvoiceGetSubmissionOutputCancelDateTime", DBNull.Value)
                        End If
                        If IsDate(EInvoiceGetSubmissionOutputRejectRequestDateTime) Then
                            If EInvoiceGetSubmissionOutputRejectRequestDateTime.ToString.Contains("0001") Then
                                .SetParameter("EInvoiceGetSubmissionOutputRejectRequestDateTime", DBNull.Value)
                            Else
                                .SetParameter("EInvoiceGetSubmissionOutputRejectRequestDateTime", EInvoiceGetSubmissionOutputRejectRequestDateTime)
                            End If
                        Else
                            .SetParameter("EInvoiceGetSubmissionOutputRejectRequestDateTime", DBNull.Value)
                        End If
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentStatusReason", EInvoiceGetSubmissionOutputDocumentStatusReason)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentCreatedByUserID", EInvoiceGetSubmissionOutputDocumentCreatedByUserID)

                        .SetParameter("EInvoiceProcessLog", EInvoiceProcessLog)
                        .SetParameter("EInvoiceProcessBy", EInvoiceProcessBy)
                        .SetParameter("EInvoiceProcessName", EInvoiceProcessName)
                        .SetParameter("EInvoiceProcessStartDate", EInvoiceProcessStartDate)
                        .SetParameter("EInvoiceProcessEndDate", EInvoiceProcessEndDate)
                        ' Executes after all fifty-two parameters are set inside the With block.
                        l_Temp = lSqlCommand.ExecuteNonQueryCommand(lsql_con)
                    End With
                    lsql_con.Close()
                Catch ex As Exception
                    l_Temp = False
                End Try
            Catch ex As Exception
            End Try
            Return l_Temp
        End Using
    End Function

    ''' <summary>
    ''' Logs a get-document-details run for one consolidated record; only the ID and process log
    ''' fields are sent.
    ''' </summary>
    Public Shared Function DoAcEInvoiceConsolidateM_GetDocumentDetails_Update(AcEInvoiceConsolidateMID As String,
                                                                              EInvoiceProcessLog As String,
                                                                              EInvoiceProcessBy As String,
                                                                              EInvoiceProcessName As String,
                                                                              EInvoiceProcessStartDate As Date,
                                                                              EInvoiceProcessEndDate As Date,
                                                                              paramAcDbConnection As AcDBConnection) As Boolean
        Dim l_Temp As Boolean = False
        Using lsql_con As New SqlClient.SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                lsql_con.Open()
                Dim lSqlCommand As New SymeTra("EXEC pfAcEInvoiceConsolidateM_GetDocumentDetails_Update @AcEInvoiceConsolidateMID#s, @EInvoiceProcessLog#s, @EInvoiceProcessBy#s, @EInvoiceProcessName#s, @EInvoiceProcessStartDate#t, @EInvoiceProcessEndDate#t")
                Dim lc_ErrMessage As String = String.Empty
                Try
                    lSqlCommand.SetParameter("AcEInvoiceConsolidateMID", AcEInvoiceConsolidateMID)
                    lSqlCommand.SetParameter("EInvoiceProcessLog", EInvoiceProcessLog)
                    lSqlCommand.SetParameter("EInvoiceProcessBy", EInvoiceProcessBy)
                    lSqlCommand.SetParameter("EInvoiceProcessName", EInvoiceProcessName)
                    lSqlCommand.SetParameter("EInvoiceProcessStartDate", EInvoiceProcessStartDate)
                    lSqlCommand.SetParameter("EInvoiceProcessEndDate", EInvoiceProcessEndDate)
                    l_Temp = lSqlCommand.ExecuteNonQueryCommand(lsql_con)
                    lsql_con.Close()
                Catch ex As Exception
                    l_Temp = False
                End Try
            Catch ex As Exception
            End Try
            Return l_Temp
        End Using
    End Function

    ''' <summary>
    ''' Persists the outcome of cancelling a consolidated record, with the same fields as the
    ''' transaction cancel update and False on any exception.
    ''' </summary>
    Public Shared Function DoAcEInvoiceConsolidateM_CancelDocument_Update(
                                                                         AcEInvoiceConsolidateMID As String,
                                                                         AcEInvoiceDocumentFlowID As String,
                                                                         AcEInvoiceDocumentStatusID As String,
                                                                         AcEInvoiceDocumentOverallStatusID As String,
                                                                         EInvoiceCancelReason As String,
                                                                         EInvoiceCancelRequestDate As Date,
                                                                         EInvoiceCancelRequestBy As String,
                                                                         EInvoiceCancelRequestBody As String,
                                                                         EInvoiceCancelResponseDate As Date,
                                                                         EInvoiceCancelResponseBy As String,
                                                                         EInvoiceCancelResponseBody As String,
                                                                         EInvoiceCancelResponseIsError As String,
                                                                         EInvoiceCancelResponseErrorHttpStatusCode As String,
                                                                         EInvoiceCancelResponseErrorCode As String,
                                                                         EInvoiceCancelResponseErrorMessage As String,
                                                                         EInvoiceCancelResponseErrorTarget As String,
                                                                         EInvoiceCancelResponseErrorDetails As String,
                                                                         EInvoiceProcessLog As String,
                                                                         EInvoiceProcessBy As String,
                                                                         EInvoiceProcessName As String,
                                                                         EInvoiceProcessStartDate As Date,
                                                                         EInvoiceProcessEndDate As Date,
                                                                         paramAcDbConnection As AcDBConnection) As Boolean
        Dim l_Temp As Boolean = False
        Using lsql_con As New SqlClient.SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                lsql_con.Open()
                Dim lSqlCommand As New SymeTra("EXEC pfAcEInvoiceConsolidateM_CancelDocument_Update @AcEInvoiceConsolidateMID#s, @AcEInvoiceDocumentFlowID#s, @AcEInvoiceDocumentStatusID#s, @AcEInvoiceDocumentOverallStatusID#s, @EInvoiceCancelReason#s, @EInvoiceCancelRequestDate#t, @EInvoiceCancelRequestBy#s, @EInvoiceCancelRequestBody#s, @EInvoiceCancelResponseDate#t, @EInvoiceCancelResponseBy#s, @EInvoiceCancelResponseBody#s, @EInvoiceCancelResponseIsError#s, @EInvoiceCancelResponseErrorHttpStatusCode#s, @EInvoiceCancelResponseErrorCode#s, @EInvoiceCancelResponseErrorMessage#s, @EInvoiceCancelResponseErrorTarget#s, @EInvoiceCancelResponseErrorDetails#s, @EInvoiceProcessLog#s, @EInvoiceProcessBy#s, @EInvoiceProcessName#s, @EInvoiceProcessStartDate#t, @EInvoiceProcessEndDate#t")
                Dim lc_ErrMessage As String = String.Empty
                Try
                    lSqlCommand.SetParameter("AcEInvoiceConsolidateMID", AcEInvoiceConsolidateMID)
                    lSqlCommand.SetParameter("AcEInvoiceDocumentFlowID", AcEInvoiceDocumentFlowID)
                    lSqlCommand.SetParameter("AcEInvoiceDocumentStatusID", AcEInvoiceDocumentStatusID)
                    lSqlCommand.SetParameter("AcEInvoiceDocumentOverallStatusID", AcEInvoiceDocumentOverallStatusID)

                    lSqlCommand.SetParameter("EInvoiceCancelReason", EInvoiceCancelReason)
                    lSqlCommand.SetParameter("EInvoiceCancelRequestDate", EInvoiceCancelRequestDate)
                    lSqlCommand.SetParameter("EInvoiceCancelRequestBy", EInvoiceCancelRequestBy)
                    lSqlCommand.SetParameter("EInvoiceCancelRequestBody", EInvoiceCancelRequestBody)
                    lSqlCommand.SetParameter("EInvoiceCancelResponseDate", EInvoiceCancelResponseDate)
                    lSqlCommand.SetParameter("EInvoiceCancelResponseBy", EInvoiceCancelResponseBy)
                    lSqlCommand.SetParameter("EInvoiceCancelResponseBody", EInvoiceCancelResponseBody)
                    lSqlCommand.SetParameter("EInvoiceCancelResponseIsError", EInvoiceCancelResponseIsError)
                    lSqlCommand.SetParameter("EInvoiceCancelResponseErrorHttpStatusCode", EInvoiceCancelResponseErrorHttpStatusCode)
                    lSqlCommand.SetParameter("EInvoiceCancelResponseErrorCode", EInvoiceCancelResponseErrorCode)
                    lSqlCommand.SetParameter("EInvoiceCancelResponseErrorMessage", EInvoiceCancelResponseErrorMessage)
                    lSqlCommand.SetParameter("EInvoiceCancelResponseErrorTarget", EInvoiceCancelResponseErrorTarget)
                    lSqlCommand.SetParameter("EInvoiceCancelResponseErrorDetails", EInvoiceCancelResponseErrorDetails)

                    lSqlCommand.SetParameter("EInvoiceProcessLog", EInvoiceProcessLog)
                    lSqlCommand.SetParameter("EInvoiceProcessBy", EInvoiceProcessBy)
                    lSqlCommand.SetParameter("EInvoiceProcessName", EInvoiceProcessName)
                    lSqlCommand.SetParameter("EInvoiceProcessStartDate", EInvoiceProcessStartDate)
                    lSqlCommand.SetParameter("EInvoiceProcessEndDate", EInvoiceProcessEndDate)
                    l_Temp = lSqlCommand.ExecuteNonQueryCommand(lsql_con)
                    lsql_con.Close()
                Catch ex As Exception
                    l_Temp = False
                End Try
            Catch ex As Exception
            End Try
            Return l_Temp
        End Using
    End Function

    ''' <summary>
    ''' Builds the self-service portal link for a document. The document number, tenant ID and
    ''' configuration ID are joined into one string, encrypted, made safe for a query string and
    ''' appended to the portal URL as the d parameter.
    ''' </summary>
    Public Shared Function DoConstructEInvoiceSEPSelfServiceUrl(
                        paramEInvoiceSelfServicePortalUrl As String,
                        paramDocumentNo As String,
                        paramEInvoiceSEPTenantID As String,
                        paramEInvoiceSEPGalsaRoConfigurationID As String
                        ) As String
        Dim lc_Temp As String = String.Empty
        ' The three values are joined with a double bar. Example: document "INV1", tenant "T1" and
        ' configuration "C1" give "INV1||T1||C1". Whoever reads the decrypted value can only split
        ' it back into three parts if none of the parts itself contains "||".
        Dim lc_TempToEncrypt As String = $"{paramDocumentNo}||{paramEInvoiceSEPTenantID}||{paramEInvoiceSEPGalsaRoConfigurationID}"
        Dim lc_TempEncrypted As String = Encrypt_QRParam(lc_TempToEncrypt)
        ' Base64 output can contain "+", "/" and "=", which have meanings in a query string;
        ' URL-encoding them keeps the ciphertext intact when the link is opened.
        lc_TempEncrypted = HttpUtility.UrlEncode(lc_TempEncrypted)
        ' The portal URL is used as given, so it must not already carry a query string, or the
        ' result would contain a second "?".
        Return $"{paramEInvoiceSelfServicePortalUrl}?d={lc_TempEncrypted}"
    End Function

    ''' <summary>
    ''' Encrypts text with AES using the class's fixed Key and IV and returns Base64. Aes.Create
    ''' defaults to CBC mode with PKCS7 padding, and Decrypt_QRParam relies on those same defaults
    ''' to reverse it.
    ''' </summary>
    Public Shared Function Encrypt_QRParam(plainText As String) As String
        Using aesAlg As Aes = Aes.Create()
            aesAlg.Key = Key
            aesAlg.IV = IV

            ' The key and IV are passed explicitly even though they were just assigned; either
            ' form gives the same transform.
            Dim encryptor As ICryptoTransform = aesAlg.CreateEncryptor(aesAlg.Key, aesAlg.IV)
            Using ms As New MemoryStream()
                Using cs As New CryptoStream(ms, encryptor, CryptoStreamMode.Write)
                    Using sw As New StreamWriter(cs)
                        ' StreamWriter encodes the text as UTF-8 without a byte-order mark by
                        ' default, which is also what the StreamReader in Decrypt_QRParam expects.
                        sw.Write(plainText)
                    End Using
                End Using
                ' The array is read only after the StreamWriter and CryptoStream are disposed,
                ' because disposing the CryptoStream writes the final padded block; reading
                ' earlier would give a truncated ciphertext that fails to decrypt.
                Return Convert.ToBase64String(ms.ToArray())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Reverses Encrypt_QRParam: Base64 text in, original plain text out. It expects the Base64
    ''' form, not the URL-encoded link parameter. Malformed Base64 throws FormatException, and a
    ''' value not produced with the same Key and IV fails padding checks with a
    ''' CryptographicException.
    ''' </summary>
    Public Shared Function Decrypt_QRParam(cipherText As String) As String
        Using aesAlg As Aes = Aes.Create()
            aesAlg.Key = Key
            aesAlg.IV = IV

            Dim decryptor As ICryptoTransform = aesAlg.CreateDecryptor(aesAlg.Key, aesAlg.IV)
            ' The whole ciphertext is decoded into memory first, then streamed through the
            ' decryptor.
            Using ms As New MemoryStream(Convert.FromBase64String(cipherText))
                Using cs As New CryptoStream(ms, decryptor, CryptoStreamMode.Read)
                    Using sr As New StreamReader(cs)
                        ' ReadToEnd pulls every block through the decryptor, so padding is checked
                        ' and removed before the text is returned.
                        Return sr.ReadToEnd()
                    End Using
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns the company's transactions waiting for document generation, as chosen by the stored
    ''' procedure. Exceptions are discarded and an empty table returned, so an empty result does not
    ''' prove that nothing is pending.
    ''' </summary>
    Public Shared Function GetEInvoiceTransaction_PendingGenerateDocument(paramAcCompanyID As String, paramAcDbConnection As AcDBConnection) As DataTable
        Dim ldt_Temp As DataTable = New DataTable
        Using lsql_con As New SqlClient.SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                lsql_con.Open()
                Dim lSqlCommand As New SymeTra("EXEC pfGetEInvoiceTransactionForPendingGenerate @AcCompanyID#s ")
                lSqlCommand.SetParameter("AcCompanyID", paramAcCompanyID)
                ldt_Temp = lSqlCommand.ExecuteDataTable(lsql_con)
                lsql_con.Close()
            Catch ex As Exception
            End Try
            Return ldt_Temp
        End Using
    End Function


    ''' <summary>
    ''' Returns the company's transactions waiting for submission. Failures give an empty table,
    ''' which a batch loop over the rows treats the same as having nothing to submit.
    ''' </summary>
    Public Shared Function GetEInvoiceTransaction_PendingSubmissionDocument(paramAcCompanyID As String, paramAcDbConnection As AcDBConnection) As DataTable
        Dim ldt_Temp As DataTable = New DataTable
        Using lsql_con As New SqlClient.SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                lsql_con.Open()
                Dim lSqlCommand As New SymeTra("EXEC pfGetEInvoiceTransactionForPendingSubmission @AcCompanyID#s ")
                lSqlCommand.SetParameter("AcCompanyID", paramAcCompanyID)
                ldt_Temp = lSqlCommand.ExecuteDataTable(lsql_con)
                lsql_con.Close()
            Catch ex As Exception
            End Try
            Return ldt_Temp
        End Using
    End Function

    ''' <summary>
    ''' Returns the company's consolidated invoices waiting for submission, with the same
    ''' empty-table result on failure.
    ''' </summary>
    Public Shared Function GetEInvoiceTransaction_ConsolidateInvoice_PendingSubmissionDocument(paramAcCompanyID As String, paramAcDbConnection As AcDBConnection) As DataTable
        Dim ldt_Temp As DataTable = New DataTable
        Using lsql_con As New SqlClient.SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                lsql_con.Open()
                Dim lSqlCommand As New SymeTra("EXEC pfGetEInvoiceTransactionConsolidateInvoiceForPendingSubmission @AcCompanyID#s ")
                lSqlCommand.SetParameter("AcCompanyID", paramAcCompanyID)
                ldt_Temp = lSqlCommand.ExecuteDataTable(lsql_con)
                lsql_con.Close()
            Catch ex As Exception
            End Try
            Return ldt_Temp
        End Using
    End Function

    ''' <summary>
    ''' Asks a stored procedure to mark the company's submissions as expired using the given number
    ''' of days. Despite the Get prefix this is an update, and its Boolean comes from
    ''' ExecuteNonQueryCommand, with False when opening or executing throws.
    ''' </summary>
    Public Shared Function GetEInvoiceTransaction_UpdateSubmissionExpired(paramAcCompanyID As String, paramSubmissionExpiredDays As Integer, paramAcDbConnection As AcDBConnection) As Boolean
        Dim lb_Temp As Boolean = False
        Using lsql_con As New SqlClient.SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                lsql_con.Open()
                ' The day count is bound as a number; the procedure alone decides how it is
                ' compared with submission dates.
                Dim lSqlCommand As New SymeTra("EXEC pfGetEInvoiceTransaction_UpdateSubmissionExpired @AcCompanyID#s, @SubmissionExpiredDays#n ")
                lSqlCommand.SetParameter("AcCompanyID", paramAcCompanyID)
                lSqlCommand.SetParameter("SubmissionExpiredDays", paramSubmissionExpiredDays)
                lb_Temp = lSqlCommand.ExecuteNonQueryCommand(lsql_con)
                lsql_con.Close()
            Catch ex As Exception
            End Try
            Return lb_Temp
        End Using
    End Function

    ''' <summary>
    ''' Expiry update for consolidated invoices. It takes no day count, so any age limit used by its
    ''' stored procedure is fixed inside the procedure rather than supplied by the caller.
    ''' </summary>
    Public Shared Function GetEInvoiceTransaction_ConsolidatedInvoice_UpdateSubmissionExpired(paramAcCompanyID As String, paramAcDbConnection As AcDBConnection) As Boolean
        Dim lb_Temp As Boolean = False
        Using lsql_con As New SqlClient.SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                lsql_con.Open()
                Dim lSqlCommand As New SymeTra("EXEC pfGetEInvoiceTransactionForPendingSubmission_UpdateSubmissionExpired @AcCompanyID#s ")
                lSqlCommand.SetParameter("AcCompanyID", paramAcCompanyID)
                lb_Temp = lSqlCommand.ExecuteNonQueryCommand(lsql_con)
                lsql_con.Close()
            Catch ex As Exception
            End Try
            Return lb_Temp
        End Using
    End Function

    ''' <summary>
    ''' Returns the company's transactions whose submissions are in progress or accepted, for
    ''' follow-up polling; failures give an empty table.
    ''' </summary>
    Public Shared Function GetEInvoiceTransaction_ForInProgressAccepted(paramAcCompanyID As String, paramAcDbConnection As AcDBConnection) As DataTable
        Dim ldt_Temp As DataTable = New DataTable
        Using lsql_con As New SqlClient.SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                lsql_con.Open()
                Dim lSqlCommand As New SymeTra("EXEC pfGetEInvoiceTransactionForInProgressAccepted @AcCompanyID#s ")
                lSqlCommand.SetParameter("AcCompanyID", paramAcCompanyID)
                ldt_Temp = lSqlCommand.ExecuteDataTable(lsql_con)
                lsql_con.Close()
            Catch ex As Exception
            End Try
            Return ldt_Temp
        End Using
    End Function

    ''' <summary>
    ''' Returns the company's consolidated invoices in progress or accepted, for the same follow-up
    ''' polling; failures give an empty table.
    ''' </summary>
    Public Shared Function GetEInvoiceTransaction_ConsolidateInvoice_ForInProgressAccepted(paramAcCompanyID As String, paramAcDbConnection As AcDBConnection) As DataTable
        Dim ldt_Temp As DataTable = New DataTable
        Using lsql_con As New SqlClient.SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                lsql_con.Open()
                Dim lSqlCommand As New SymeTra("EXEC pfGetEInvoiceTransactionConsolidateInvoiceForInProgressAccepted @AcCompanyID#s ")
                lSqlCommand.SetParameter("AcCompanyID", paramAcCompanyID)
                ldt_Temp = lSqlCommand.ExecuteDataTable(lsql_con)
                lsql_con.Close()
            Catch ex As Exception
            End Try
            Return ldt_Temp
        End Using
    End Function

    ''' <summary>
    ''' Asks the database whether one transaction should be skipped during processing and returns
    ''' the procedure's rows as they come. Unlike the list queries above, errors are rethrown so the
    ''' caller cannot mistake a failed check for an empty answer.
    ''' </summary>
    Public Shared Function CheckEInvoiceTransactionShouldSkip(FDocumentType As String,
                                                              FDocumentNumber As String,
                                                              FAcLocationID As String,
                                                              AcCompanyID As String,
                                                              paramAcDbConnection As AcDBConnection) As DataTable
        Dim ldt_returnResult As New DataTable
        Using lsql_con As New SqlClient.SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                lsql_con.Open()
                Dim lSqlCommand As New SymeTra("EXEC pfCheckEInvoiceTransactionShouldSkip @DocumentType#s, @DocumentNumber#s, @AcLocationID#s, @AcCompanyID#s")
                lSqlCommand.SetParameter("DocumentType", FDocumentType)
                lSqlCommand.SetParameter("DocumentNumber", FDocumentNumber)
                lSqlCommand.SetParameter("AcLocationID", FAcLocationID)
                lSqlCommand.SetParameter("AcCompanyID", AcCompanyID)
                ldt_returnResult = lSqlCommand.ExecuteDataTable(lsql_con)
            Catch ex As Exception
                ' The exception is rethrown unchanged; the Finally block below still runs first.
                Throw
            Finally
                ' Closing here, before the Using block disposes the connection, means the
                ' connection is closed whether the procedure succeeded or threw.
                If lsql_con.State <> ConnectionState.Closed Then
                    lsql_con.Close()
                End If
            End Try
        End Using
        Return ldt_returnResult
    End Function

    ''' <summary>
    ''' Skip check for a consolidated record, keyed by document number and company only; errors are
    ''' rethrown and the connection is closed in Finally as in the transaction check.
    ''' </summary>
    Public Shared Function CheckEInvoiceConsolidateShouldSkip(FDocumentNumber As String,
                                                              AcCompanyID As String,
                                                              paramAcDbConnection As AcDBConnection) As DataTable
        Dim ldt_returnResult As New DataTable
        Using lsql_con As New SqlClient.SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                lsql_con.Open()
                Dim lSqlCommand As New SymeTra("EXEC pfCheckEInvoiceConsolidateShouldSkip @DocumentNumber#s, @AcCompanyID#s")
                lSqlCommand.SetParameter("DocumentNumber", FDocumentNumber)
                lSqlCommand.SetParameter("AcCompanyID", AcCompanyID)
                ldt_returnResult = lSqlCommand.ExecuteDataTable(lsql_con)
            Catch ex As Exception
                Throw
            Finally
                If lsql_con.State <> ConnectionState.Closed Then
                    lsql_con.Close()
                End If
            End Try
        End Using
        Return ldt_returnResult
    End Function


    ''' <summary>
    ''' Runs the first-level E-Invoice validation procedure for one document, choosing the customer
    ''' or supplier procedure by document type, and asks it not to show error messages. Returns the
    ''' command's Boolean, False for an unrecognised type, and False on any exception.
    ''' </summary>
    Public Shared Function ValidateEInvoiceByDocumentNumber(paramCompanyID As String,
                                                           paramLocationID As String,
                                                           paramDocumentType As String,
                                                           paramDocumentNumber As String,
                                                           paramAcDbConnection As AcDBConnection) As Boolean
        Dim lb_Return As Boolean = False
        Using lsql_con As New SqlClient.SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                lsql_con.Open()

                ' These two fixed lists decide which validation procedure runs; Cash Sales counts
                ' as a customer document. A type missing from both lists is never validated.
                Dim lstrArr_CustomerDocumentType As String() = {"Customer Invoice", "Customer Credit Note", "Customer Debit Note", "Customer Refund Note", "Customer Receipt", "Cash Sales", "Customer Adjustment"}
                Dim lstrArr_SupplierDocumentType As String() = {"Supplier Invoice", "Supplier Credit Note", "Supplier Debit Note", "Supplier Refund Note", "Payment Voucher", "Supplier Adjustment"}

                ' Trimming first lets " Cash Sales " match, but the lookup is still
                ' case-sensitive, so "cash sales" is in neither list. A Nothing type throws here
                ' and is reported as False by the Catch.
                paramDocumentType = paramDocumentType.Trim()

                ' Customer types use the customer procedure; the customer check comes first,
                ' though the two lists share no entries, so order does not change the result.
                If lstrArr_CustomerDocumentType.Contains(paramDocumentType) Then
                    Dim lSqlCommand As New SymeTra("EXEC pfEInvoice_Level1_ValidateUpdate_Customer @DocumentType#s, @DocumentNumber#s ,@AcCompanyID#s, @AcLocationID#s, @IsShowErrorMessage#s ")
                    lSqlCommand.SetParameter("DocumentType", paramDocumentType)
                    lSqlCommand.SetParameter("DocumentNumber", paramDocumentNumber)
                    lSqlCommand.SetParameter("AcCompanyID", paramCompanyID)
                    lSqlCommand.SetParameter("AcLocationID", paramLocationID)
                    ' "N" tells the procedure not to show messages, leaving the Boolean result as
                    ' this method's only signal of the outcome.
                    lSqlCommand.SetParameter("IsShowErrorMessage", "N")
                    lb_Return = lSqlCommand.ExecuteNonQueryCommand(lsql_con)
                    lsql_con.Close()
                ElseIf lstrArr_SupplierDocumentType.Contains(paramDocumentType) Then
                    Dim lSqlCommand As New SymeTra("EXEC pfEInvoice_Level1_ValidateUpdate_Supplier @DocumentType#s, @DocumentNumber#s ,@AcCompanyID#s, @AcLocationID#s, @IsShowErrorMessage#s ")
                    lSqlCommand.SetParameter("DocumentType", paramDocumentType)
                    lSqlCommand.SetParameter("DocumentNumber", paramDocumentNumber)
                    lSqlCommand.SetParameter("AcCompanyID", paramCompanyID)
                    lSqlCommand.SetParameter("AcLocationID", paramLocationID)
                    lSqlCommand.SetParameter("IsShowErrorMessage", "N")
                    lb_Return = lSqlCommand.ExecuteNonQueryCommand(lsql_con)
                    lsql_con.Close()
                End If
            Catch ex As Exception
                ' Any exception, from opening the connection, trimming a Nothing type or running
                ' the procedure, returns False directly.
                Return False
            End Try

            ' Reached with False unchanged when the type matched neither list, because no
            ' procedure ran.
            Return lb_Return
        End Using
    End Function
End Class
