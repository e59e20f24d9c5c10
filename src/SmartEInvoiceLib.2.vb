Imports System.Data.SqlClient
Imports ValbeRo.DevExpressClass
Imports Newtonsoft.Json
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Security.Cryptography.X509Certificates
Imports System.Web
Imports System.Security.Cryptography
Imports System.Text

Public Class SmartEInvoiceLib

    ''' <summary>
    ''' The actions a caller can request against an e-invoice record, with fixed numeric values so
    ''' stored or compared integers stay stable. None = 0 is what an unassigned variable of this
    ''' enum holds, so a caller that forgets to choose an action ends up with None rather than
    ''' SubmitDocument.
    ''' </summary>
    Public Enum SmartEInvoiceActions
        None = 0
        SubmitDocument = 1
        CancelDocument = 2
    End Enum

    ''' <summary>
    ''' Loads the rows returned by stored procedure pfGetAcEInvoiceTransactionMByDocumentNumber for
    ''' one source document, identified by the pair DocumentType plus DocumentNumber. The same pair
    ''' is the lookup key for most single-document readers in this class, so both values must be
    ''' given exactly as they were stored. Any database failure is rethrown to the caller instead of
    ''' being turned into an empty result.
    ''' </summary>
    Public Shared Function GetAcEInvoiceTransactionMByDocumentNumber(ByVal paramDocumentType As String, ByVal paramDocumentNumber As String,
                                                                     ByVal paramAcDbConnection As AcDBConnection) As DataTable
        ' Starts as an empty table. Because the catch below rethrows, the caller never receives
        ' this empty placeholder after a failure; it only gets the table produced by
        ' ExecuteDataTable.
        Dim odt As New DataTable

        ' The Using block disposes the connection on every exit, including the Return inside it
        ' and the rethrown exception, so the connection is released even when Close is never
        ' reached.
        Using conn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                conn.Open()

                ' Placeholders are written as @Name#suffix. The text after @ must match the first
                ' argument of a SetParameter call exactly, and across this class #s is always
                ' paired with a string value. Because this is EXEC with a comma-separated list,
                ' the values reach the procedure by position, so the placeholder order must follow
                ' the procedure's declared parameter order.
                Dim cmd As New SymeTra("EXEC pfGetAcEInvoiceTransactionMByDocumentNumber @DocumentType#s, @DocumentNumber#s ")
                ' Every string value in this class is set with a third argument of True, while
                ' Date, Integer and Decimal values are set without it; keep that pattern when
                ' adding parameters.
                cmd.SetParameter("DocumentType", paramDocumentType, True)
                cmd.SetParameter("DocumentNumber", paramDocumentNumber, True)
                ' ExecuteDataTable receives the connection opened above; the table it returns
                ' replaces the empty placeholder.
                odt = cmd.ExecuteDataTable(conn)
                conn.Close()
            Catch ex As Exception
                ' A bare Throw rethrows the original exception with its stack trace intact, so
                ' callers see the underlying SqlException or other error, not a wrapped one.
                Throw
            End Try

            Return odt
        End Using
    End Function

    ''' <summary>
    ''' Counterpart of the M reader that calls pfGetAcEInvoiceTransactionDByDocumentNumber with the
    ''' same DocumentType and DocumentNumber pair. It opens its own connection, so calling both
    ''' readers costs two round trips on two connections. Failures are rethrown, matching the M
    ''' reader.
    ''' </summary>
    Public Shared Function GetAcEInvoiceTransactionDByDocumentNumber(ByVal paramDocumentType As String, ByVal paramDocumentNumber As String,
                                                                     ByVal paramAcDbConnection As AcDBConnection) As DataTable
        Dim odt As New DataTable

        Using conn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                conn.Open()

                Dim cmd As New SymeTra("EXEC pfGetAcEInvoiceTransactionDByDocumentNumber @DocumentType#s, @DocumentNumber#s ")
                cmd.SetParameter("DocumentType", paramDocumentType, True)
                cmd.SetParameter("DocumentNumber", paramDocumentNumber, True)
                ' Whatever rows and columns the procedure returns are passed through untouched; no
                ' shaping or filtering happens here.
                odt = cmd.ExecuteDataTable(conn)
                conn.Close()
            Catch ex As Exception
                Throw
            End Try

            Return odt
        End Using
    End Function

    ''' <summary>
    ''' Reads pfGetAcEInvoiceTransactionMatchDocumentAsByDocumentNumber for the same DocumentType
    ''' and DocumentNumber pair. Unlike the M and D readers, its catch block is empty, so a failed
    ''' connection or query returns the empty table created above and the caller cannot tell a
    ''' failure from a document with no rows.
    ''' </summary>
    Public Shared Function GetAcEInvoiceTransactionMatchDocumentAsByDocumentNumber(ByVal paramDocumentType As String, ByVal paramDocumentNumber As String,
                                                                                   ByVal paramAcDbConnection As AcDBConnection) As DataTable
        Dim odt As New DataTable

        Using conn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                conn.Open()

                Dim cmd As New SymeTra("EXEC pfGetAcEInvoiceTransactionMatchDocumentAsByDocumentNumber @DocumentType#s, @DocumentNumber#s ")
                cmd.SetParameter("DocumentType", paramDocumentType, True)
                cmd.SetParameter("DocumentNumber", paramDocumentNumber, True)
                ' If ExecuteDataTable succeeds but a later step throws, odt already holds the
                ' result, so the populated table is still returned.
                odt = cmd.ExecuteDataTable(conn)
                conn.Close()
            Catch ex As Exception

            End Try

            Return odt
        End Using
    End Function

    ''' <summary>
    ''' Returns the AcEInvoiceTransactionMID of the tracking row for one source document by querying
    ''' AcEInvoiceTransactionM directly. No row gives String.Empty. A row whose ID column is NULL
    ''' also gives String.Empty, because DBNull.ToString returns an empty string, so the two cases
    ''' look the same to the caller. Failures are rethrown.
    ''' </summary>
    Public Shared Function GetAcEInvoiceTransactionMIDByDocumentNumber(ByVal paramDocumentType As String, ByVal paramDocumentNumber As String,
                                                                       ByVal paramAcDbConnection As AcDBConnection) As String
        Dim retAcEInvoiceTransactionMID As String = String.Empty

        Using conn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                conn.Open()

                ' With no ORDER BY, if more than one row shares the DocumentType and
                ' DocumentNumber pair, which row becomes Rows(0) is up to the server.
                Dim cmd As New SymeTra("SELECT AcEInvoiceTransactionMID FROM AcEInvoiceTransactionM WHERE DocumentType = @DocumentType#s AND DocumentNumber = @DocumentNumber#s ")
                cmd.SetParameter("DocumentType", paramDocumentType, True)
                cmd.SetParameter("DocumentNumber", paramDocumentNumber, True)
                Dim odt As DataTable = cmd.ExecuteDataTable(conn)
                ' Only the first row is read; the guard keeps Rows(0) from throwing when the query
                ' matches nothing.
                If odt.Rows.Count > 0 Then
                    retAcEInvoiceTransactionMID = odt.Rows(0)("AcEInvoiceTransactionMID").ToString
                End If

                conn.Close()
            Catch ex As Exception
                Throw
            End Try

            Return retAcEInvoiceTransactionMID
        End Using
    End Function

    ''' <summary>
    ''' Looks up AcEInvoiceConsolidateM by its own ID and returns that same ID when a row exists, so
    ''' the result works as an existence check. For example, passing "X" returns "X" if the row is
    ''' there and String.Empty if it is not. Errors are swallowed, so a database failure also
    ''' returns String.Empty.
    ''' </summary>
    Public Shared Function GetAcEInvoiceConsolidateMIDByRecordNumber(ByVal paramAcEInvoiceConsolidateM As String,
                                                                     ByVal paramAcDbConnection As AcDBConnection) As String
        Dim retAcEInvoiceConsolidateMID As String = String.Empty

        Using conn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                conn.Open()

                ' The filter and the selected column are the same field, so a successful match can
                ' only echo back the value that was passed in.
                Dim cmd As New SymeTra("SELECT AcEInvoiceConsolidateMID FROM AcEInvoiceConsolidateM WHERE AcEInvoiceConsolidateMID = @AcEInvoiceConsolidateMID#s ")
                cmd.SetParameter("AcEInvoiceConsolidateMID", paramAcEInvoiceConsolidateM, True)
                Dim odt As DataTable = cmd.ExecuteDataTable(conn)
                If odt.Rows.Count > 0 Then
                    retAcEInvoiceConsolidateMID = odt.Rows(0)("AcEInvoiceConsolidateMID").ToString
                End If

                conn.Close()
            Catch ex As Exception

            End Try

            Return retAcEInvoiceConsolidateMID
        End Using
    End Function

    ''' <summary>
    ''' Returns the EInvoiceValidationUUID stored for one source document. The default "NA" lets a
    ''' caller tell three cases apart: "NA" means no tracking row exists, String.Empty means a row
    ''' exists but the column is NULL (DBNull.ToString), and any other text is the stored UUID.
    ''' Database failures are rethrown rather than reported as "NA".
    ''' </summary>
    Public Shared Function GetEInvoiceValidationUUID_ByDocumentNumber(ByVal paramDocumentType As String, ByVal paramDocumentNumber As String,
                                                                       ByVal paramAcDbConnection As AcDBConnection) As String
        ' "NA" survives only when the query returns zero rows; any matching row overwrites it,
        ' even with an empty value.
        Dim retEInvoiceValidationUUID As String = "NA"

        Using conn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                conn.Open()

                Dim cmd As New SymeTra("SELECT EInvoiceValidationUUID FROM AcEInvoiceTransactionM WHERE DocumentType = @DocumentType#s AND DocumentNumber = @DocumentNumber#s ")
                cmd.SetParameter("DocumentType", paramDocumentType, True)
                cmd.SetParameter("DocumentNumber", paramDocumentNumber, True)
                Dim odt As DataTable = cmd.ExecuteDataTable(conn)
                If odt.Rows.Count > 0 Then
                    retEInvoiceValidationUUID = odt.Rows(0)("EInvoiceValidationUUID").ToString
                End If

                conn.Close()
            Catch ex As Exception
                Throw
            End Try

            Return retEInvoiceValidationUUID
        End Using
    End Function

    ''' <summary>
    ''' Same lookup pattern as the validation UUID reader, but for EInvoiceDocumentNumber, again
    ''' defaulting to "NA" when no row matches. Its catch block is empty, so a connection or query
    ''' failure also yields "NA" and looks like a missing row.
    ''' </summary>
    Public Shared Function GetEInvoiceDocumentNumber_ByDocumentNumber(ByVal paramDocumentType As String, ByVal paramDocumentNumber As String,
                                                                       ByVal paramAcDbConnection As AcDBConnection) As String
        Dim retEInvoiceDocumentNumber As String = "NA"

        Using conn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                conn.Open()

                Dim cmd As New SymeTra("SELECT EInvoiceDocumentNumber FROM AcEInvoiceTransactionM WHERE DocumentType = @DocumentType#s AND DocumentNumber = @DocumentNumber#s ")
                cmd.SetParameter("DocumentType", paramDocumentType, True)
                cmd.SetParameter("DocumentNumber", paramDocumentNumber, True)
                Dim odt As DataTable = cmd.ExecuteDataTable(conn)
                If odt.Rows.Count > 0 Then
                    retEInvoiceDocumentNumber = odt.Rows(0)("EInvoiceDocumentNumber").ToString
                End If

                conn.Close()
            Catch ex As Exception

            End Try

            Return retEInvoiceDocumentNumber
        End Using
    End Function

    ''' <summary>
    ''' Writes the outcome of a submit call for one transaction record through
    ''' pfAcEInvoiceTransactionM_SubmitDocument_Update, together with the request and response
    ''' bodies, any rejection or error details, and a process-log entry. Returns False when opening,
    ''' binding or executing fails; otherwise it returns whatever ExecuteNonQueryCommand reports.
    ''' Yes/no style fields such as IsRejected and ResponseIsError are passed as strings, so their
    ''' exact text is whatever the caller supplies.
    ''' </summary>
    Public Shared Function DoAcEInvoiceTransactionM_SubmitDocument_Update(ByVal AcEInvoiceTransactionMID As String, ByVal AcEInvoiceDocumentFlowID_UpdateTo As String,
                                                                           ByVal AcEInvoiceDocumentStatusID As String, AcEInvoiceDocumentOverallStatusID As String,
                                                                           ByVal EInvoiceSubmissionUUID As String, ByVal EInvoiceValidationUUID As String,
                                                                           ByVal EInvoiceSubmissionDocumentUUID As String, ByVal EInvoiceSubmissionDocumentInvoiceCodeNumber As String,
                                                                           ByVal EInvoiceSubmissionDocumentIsRejected As String, ByVal EInvoiceSubmissionDocumentRejectedErrorCode As String,
                                                                           ByVal EInvoiceSubmissionDocumentRejectedErrorMessage As String, ByVal EInvoiceSubmissionDocumentRejectedErrorTarget As String,
                                                                           ByVal EInvoiceSubmissionDocumentRejectedErrorDetails As String, ByVal EInvoiceSubmissionRequestDate As Date,
                                                                           ByVal EInvoiceSubmissionRequestBy As String, ByVal EInvoiceSubmissionRequestBody As String,
                                                                           ByVal EInvoiceSubmissionResponseDate As Date, ByVal EInvoiceSubmissionResponseBy As String,
                                                                           ByVal EInvoiceSubmissionResponseBody As String, ByVal EInvoiceSubmissionResponseIsError As String,
                                                                           ByVal EInvoiceSubmissionResponseErrorHttpStatusCode As String, ByVal EInvoiceSubmissionResponseErrorCode As String,
                                                                           ByVal EInvoiceSubmissionResponseErrorMessage As String, ByVal EInvoiceSubmissionResponseErrorTarget As String,
                                                                           ByVal EInvoiceSubmissionResponseErrorDetails As String, ByVal EInvoiceProcessLog As String,
                                                                           ByVal EInvoiceProcessBy As String, ByVal EInvoiceProcessName As String,
                                                                           ByVal EInvoiceProcessStartDate As Date, ByVal EInvoiceProcessEndDate As Date,
                                                                           ByVal paramAcDbConnection As AcDBConnection) As Boolean
        ' Stays False unless ExecuteNonQueryCommand completes; both catch blocks below leave or
        ' reset it to False.
        Dim result As Boolean = False

        Using conn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            ' The outer Try covers conn.Open and command construction. A failure there skips the
            ' inner block entirely, and the method returns the initial False.
            Try
                conn.Open()

                ' The 30 placeholders match the 30 SetParameter calls below one to one. Adding a
                ' column means adding both, in the procedure's parameter order, because EXEC
                ' passes them by position.
                Dim cmd As New SymeTra("EXEC pfAcEInvoiceTransactionM_SubmitDocument_Update @AcEInvoiceTransactionMID#s, @AcEInvoiceDocumentFlowID#s, @AcEInvoiceDocumentStatusID#s, @AcEInvoiceDocumentOverallStatusID#s, @EInvoiceSubmissionUUID#s, @EInvoiceValidationUUID#s, @EInvoiceSubmissionDocumentUUID#s, @EInvoiceSubmissionDocumentInvoiceCodeNumber#s, @EInvoiceSubmissionDocumentIsRejected#s, @EInvoiceSubmissionDocumentRejectedErrorCode#s, @EInvoiceSubmissionDocumentRejectedErrorMessage#s, @EInvoiceSubmissionDocumentRejectedErrorTarget#s, @EInvoiceSubmissionDocumentRejectedErrorDetails#s, @EInvoiceSubmissionRequestDate#t, @EInvoiceSubmissionRequestBy#s, @EInvoiceSubmissionRequestBody#s, @EInvoiceSubmissionResponseDate#t, @EInvoiceSubmissionResponseBy#s, @EInvoiceSubmissionResponseBody#s, @EInvoiceSubmissionResponseIsError#s, @EInvoiceSubmissionResponseErrorHttpStatusCode#s, @EInvoiceSubmissionResponseErrorCode#s, @EInvoiceSubmissionResponseErrorMessage#s, @EInvoiceSubmissionResponseErrorTarget#s, @EInvoiceSubmissionResponseErrorDetails#s, @EInvoiceProcessLog#s, @EInvoiceProcessBy#s, @EInvoiceProcessName#s, @EInvoiceProcessStartDate#t, @EInvoiceProcessEndDate#t")
                Dim scriptError As String = String.Empty
                ' The inner Try covers binding and execution, so a bad parameter value or a
                ' procedure error is reported as False instead of escaping to the caller.
                Try
                    cmd.SetParameter("AcEInvoiceTransactionMID", AcEInvoiceTransactionMID, True)
                    ' The caller's AcEInvoiceDocumentFlowID_UpdateTo is bound to the placeholder
                    ' named AcEInvoiceDocumentFlowID, so the flow the record moves to is the one
                    ' passed in, not one read from the database.
                    cmd.SetParameter("AcEInvoiceDocumentFlowID", AcEInvoiceDocumentFlowID_UpdateTo, True)
                    cmd.SetParameter("AcEInvoiceDocumentStatusID", AcEInvoiceDocumentStatusID, True)
                    cmd.SetParameter("AcEInvoiceDocumentOverallStatusID", AcEInvoiceDocumentOverallStatusID, True)
                    cmd.SetParameter("EInvoiceSubmissionUUID", EInvoiceSubmissionUUID, True)
                    cmd.SetParameter("EInvoiceValidationUUID", EInvoiceValidationUUID, True)
                    cmd.SetParameter("EInvoiceSubmissionDocumentUUID", EInvoiceSubmissionDocumentUUID, True)
                    cmd.SetParameter("EInvoiceSubmissionDocumentInvoiceCodeNumber", EInvoiceSubmissionDocumentInvoiceCodeNumber, True)
                    cmd.SetParameter("EInvoiceSubmissionDocumentIsRejected", EInvoiceSubmissionDocumentIsRejected, True)
                    cmd.SetParameter("EInvoiceSubmissionDocumentRejectedErrorCode", EInvoiceSubmissionDocumentRejectedErrorCode, True)
                    cmd.SetParameter("EInvoiceSubmissionDocumentRejectedErrorMessage", EInvoiceSubmissionDocumentRejectedErrorMessage, True)
                    cmd.SetParameter("EInvoiceSubmissionDocumentRejectedErrorTarget", EInvoiceSubmissionDocumentRejectedErrorTarget, True)
                    cmd.SetParameter("EInvoiceSubmissionDocumentRejectedErrorDetails", EInvoiceSubmissionDocumentRejectedErrorDetails, True)
                    ' The request and response dates here are passed as given, with no check for
                    ' the default Date. A caller that leaves one unset sends the year-1 default to
                    ' the procedure, unlike the GetSubmission writers, which turn such values into
                    ' NULL.
                    cmd.SetParameter("EInvoiceSubmissionRequestDate", EInvoiceSubmissionRequestDate)
                    cmd.SetParameter("EInvoiceSubmissionRequestBy", EInvoiceSubmissionRequestBy, True)
                    cmd.SetParameter("EInvoiceSubmissionRequestBody", EInvoiceSubmissionRequestBody, True)
                    cmd.SetParameter("EInvoiceSubmissionResponseDate", EInvoiceSubmissionResponseDate)
                    cmd.SetParameter("EInvoiceSubmissionResponseBy", EInvoiceSubmissionResponseBy, True)
                    cmd.SetParameter("EInvoiceSubmissionResponseBody", EInvoiceSubmissionResponseBody, True)
                    cmd.SetParameter("EInvoiceSubmissionResponseIsError", EInvoiceSubmissionResponseIsError, True)
                    cmd.SetParameter("EInvoiceSubmissionResponseErrorHttpStatusCode", EInvoiceSubmissionResponseErrorHttpStatusCode, True)
                    cmd.SetParameter("EInvoiceSubmissionResponseErrorCode", EInvoiceSubmissionResponseErrorCode, True)
                    cmd.SetParameter("EInvoiceSubmissionResponseErrorMessage", EInvoiceSubmissionResponseErrorMessage, True)
                    cmd.SetParameter("EInvoiceSubmissionResponseErrorTarget", EInvoiceSubmissionResponseErrorTarget, True)
                    cmd.SetParameter("EInvoiceSubmissionResponseErrorDetails", EInvoiceSubmissionResponseErrorDetails, True)
                    cmd.SetParameter("EInvoiceProcessLog", EInvoiceProcessLog, True)
                    cmd.SetParameter("EInvoiceProcessBy", EInvoiceProcessBy, True)
                    cmd.SetParameter("EInvoiceProcessName", EInvoiceProcessName, True)
                    ' The process start and end dates bracket the caller's whole operation; this
                    ' method only stores them and does not compute or compare them.
                    cmd.SetParameter("EInvoiceProcessStartDate", EInvoiceProcessStartDate)
                    cmd.SetParameter("EInvoiceProcessEndDate", EInvoiceProcessEndDate)
                    ' result is assigned directly from ExecuteNonQueryCommand, so this method's
                    ' True or False is that call's own report once no exception is thrown.
                    result = cmd.ExecuteNonQueryCommand(conn)
                    conn.Close()
                Catch ex As Exception
                    result = False
                End Try
            Catch ex As Exception

            End Try

            Return result
        End Using
    End Function

    ''' <summary>
    ''' Stores the result of a get-submission status query for one transaction record through
    ''' pfAcEInvoiceTransactionM_GetSubmission_Update. The stored values include validation
    ''' identifiers and link, request and response data, submission-level output (UUID, document
    ''' count, received time, overall status) and one document's output fields and amounts. Eight of
    ''' the optional date-time inputs are turned into NULL when left at the Date default; the
    ''' request, response and process dates are sent unchanged. Returns False on any exception.
    ''' </summary>
    Public Shared Function DoAcEInvoiceTransactionM_GetSubmission_Update(ByVal AcEInvoiceTransactionMID As String, ByVal AcEInvoiceDocumentFlowID As String,
                                                                      ByVal AcEInvoiceDocumentStatusID As String, AcEInvoiceDocumentOverallStatusID As String,
                                                                      ByVal EInvoiceSubmissionUUID As String, ByVal EInvoiceValidationUUID As String,
                                                                      ByVal EInvoiceValidationDateTime As Date, ByVal EInvoiceValidationDate As Date, ByVal EInvoiceValidationLink As String,
                                                                      ByVal EInvoiceGetSubmissionRequestDate As Date,
                                                                      ByVal EInvoiceGetSubmissionRequestBy As String, ByVal EInvoiceGetSubmissionRequestBody As String,
                                                                      ByVal EInvoiceGetSubmissionResponseDate As Date, ByVal EInvoiceGetSubmissionResponseBy As String,
                                                                      ByVal EInvoiceGetSubmissionResponseBody As String, ByVal EInvoiceGetSubmissionResponseIsError As String,
                                                                      ByVal EInvoiceGetSubmissionResponseErrorHttpStatusCode As String, ByVal EInvoiceGetSubmissionResponseErrorCode As String,
                                                                      ByVal EInvoiceGetSubmissionResponseErrorMessage As String, ByVal EInvoiceGetSubmissionResponseErrorTarget As String,
                                                                      ByVal EInvoiceGetSubmissionResponseErrorDetails As String, ByVal EInvoiceGetSubmissionOutputSubmissionUUID As String,
                                                                      ByVal EInvoiceGetSubmissionOutputDocumentCount As Integer,
                                                                      ByVal EInvoiceGetSubmissionOutputDateTimeReceived As Date, ByVal EInvoiceGetSubmissionOutputOverallStatus As String,
                                                                      ByVal EInvoiceGetSubmissionOutputDocumentUUID As String, ByVal EInvoiceGetSubmissionOutputDocumentSubmissionUUID As String,
                                                                      ByVal EInvoiceGetSubmissionOutputDocumentLongID As String, ByVal EInvoiceGetSubmissionOutputDocumentInternalID As String,
                                                                      ByVal EInvoiceGetSubmissionOutputDocumentTypeName As String, ByVal EInvoiceGetSubmissionOutputDocumentTypeVersionName As String,
                                                                      ByVal EInvoiceGetSubmissionOutputDocumentIssuerTIN As String, ByVal EInvoiceGetSubmissionOutputDocumentIssuerName As String,
                                                                      ByVal EInvoiceGetSubmissionOutputDocumentReceiverID As String, ByVal EInvoiceGetSubmissionOutputDocumentReceiverName As String,
                                                                      ByVal EInvoiceGetSubmissionOutputDocumentDateTimeIssued As Date, ByVal EInvoiceGetSubmissionOutputDocumentDateTimeReceived As Date,
                                                                      ByVal EInvoiceGetSubmissionOutputDocumentDateTimeValidated As Date, ByVal EInvoiceGetSubmissionOutputDocumentTotalSales As Decimal,
                                                                      ByVal EInvoiceGetSubmissionOutputDocumentTotalDiscount As Decimal, ByVal EInvoiceGetSubmissionOutputDocumentNetAmount As Decimal,
                                                                      ByVal EInvoiceGetSubmissionOutputDocumentTotal As Decimal, ByVal EInvoiceGetSubmissionOutputDocumentStatus As String,
                                                                      ByVal EInvoiceGetSubmissionOutputCancelDateTime As Date, ByVal EInvoiceGetSubmissionOutputRejectRequestDateTime As Date,
                                                                      ByVal EInvoiceGetSubmissionOutputDocumentStatusReason As String, ByVal EInvoiceGetSubmissionOutputDocumentCreatedByUserID As String,
                                                                      ByVal EInvoiceProcessLog As String,
                                                                      ByVal EInvoiceProcessBy As String, ByVal EInvoiceProcessName As String,
                                                                      ByVal EInvoiceProcessStartDate As Date, ByVal EInvoiceProcessEndDate As Date,
                                                                      ByVal paramAcDbConnection As AcDBConnection) As Boolean
        Dim result As Boolean = False

        Using conn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                conn.Open()

                ' The only placeholder tagged #d is EInvoiceValidationDate; the other Date values
                ' use #t, and the Integer and Decimal values use #n. Keep each suffix when
                ' reordering, and keep the order aligned with the procedure's positional
                ' parameters.
                Dim cmd As New SymeTra("EXEC pfAcEInvoiceTransactionM_GetSubmission_Update @AcEInvoiceTransactionMID#s, @AcEInvoiceDocumentFlowID#s, @AcEInvoiceDocumentStatusID#s, @AcEInvoiceDocumentOverallStatusID#s, @EInvoiceSubmissionUUID#s, @EInvoiceValidationUUID#s, @EInvoiceValidationDateTime#t, @EInvoiceValidationDate#d, @EInvoiceValidationLink#s, @EInvoiceGetSubmissionRequestDate#t, @EInvoiceGetSubmissionRequestBy#s, @EInvoiceGetSubmissionRequestBody#s, @EInvoiceGetSubmissionResponseDate#t, @EInvoiceGetSubmissionResponseBy#s, @EInvoiceGetSubmissionResponseBody#s, @EInvoiceGetSubmissionResponseIsError#s, @EInvoiceGetSubmissionResponseErrorHttpStatusCode#s, @EInvoiceGetSubmissionResponseErrorCode#s, @EInvoiceGetSubmissionResponseErrorMessage#s, @EInvoiceGetSubmissionResponseErrorTarget#s, @EInvoiceGetSubmissionResponseErrorDetails#s, @EInvoiceGetSubmissionOutputSubmissionUUID#s, @EInvoiceGetSubmissionOutputDocumentCount#n, @EInvoiceGetSubmissionOutputDateTimeReceived#t, @EInvoiceGetSubmissionOutputOverallStatus#s, @EInvoiceGetSubmissionOutputDocumentUUID#s, @EInvoiceGetSubmissionOutputDocumentSubmissionUUID#s, @EInvoiceGetSubmissionOutputDocumentLongID#s, @EInvoiceGetSubmissionOutputDocumentInternalID#s, @EInvoiceGetSubmissionOutputDocumentTypeName#s, @EInvoiceGetSubmissionOutputDocumentTypeVersionName#s, @EInvoiceGetSubmissionOutputDocumentIssuerTIN#s, @EInvoiceGetSubmissionOutputDocumentIssuerName#s, @EInvoiceGetSubmissionOutputDocumentReceiverID#s, @EInvoiceGetSubmissionOutputDocumentReceiverName#s, @EInvoiceGetSubmissionOutputDocumentDateTimeIssued#t, @EInvoiceGetSubmissionOutputDocumentDateTimeReceived#t, @EInvoiceGetSubmissionOutputDocumentDateTimeValidated#t, @EInvoiceGetSubmissionOutputDocumentTotalSales#n, @EInvoiceGetSubmissionOutputDocumentTotalDiscount#n, @EInvoiceGetSubmissionOutputDocumentNetAmount#n, @EInvoiceGetSubmissionOutputDocumentTotal#n, @EInvoiceGetSubmissionOutputDocumentStatus#s, @EInvoiceGetSubmissionOutputCancelDateTime#t, @EInvoiceGetSubmissionOutputRejectRequestDateTime#t, @EInvoiceGetSubmissionOutputDocumentStatusReason#s, @EInvoiceGetSubmissionOutputDocumentCreatedByUserID#s, @EInvoiceProcessLog#s, @EInvoiceProcessBy#s, @EInvoiceProcessName#s, @EInvoiceProcessStartDate#t, @EInvoiceProcessEndDate#t")
                Dim scriptError As String = String.Empty
                Try
                    ' Inside the With block every call that starts with a dot targets cmd,
                    ' including the final ExecuteNonQueryCommand.
                    With cmd
                        .SetParameter("AcEInvoiceTransactionMID", AcEInvoiceTransactionMID, True)
                        .SetParameter("AcEInvoiceDocumentFlowID", AcEInvoiceDocumentFlowID, True)
                        .SetParameter("AcEInvoiceDocumentStatusID", AcEInvoiceDocumentStatusID, True)
                        .SetParameter("AcEInvoiceDocumentOverallStatusID", AcEInvoiceDocumentOverallStatusID, True)
                        .SetParameter("EInvoiceSubmissionUUID", EInvoiceSubmissionUUID, True)
                        .SetParameter("EInvoiceValidationUUID", EInvoiceValidationUUID, True)

                        If IsDate(EInvoiceValidationDateTime) Then
                            ' A VB Date cannot hold Nothing; an unset or Nothing-assigned Date
                            ' becomes the default midnight, January 1 of year 1, and its ToString
                            ' shows the year as "0001". That text marks "no value", so
                            ' DBNull.Value is sent and the procedure receives NULL instead of a
                            ' year-1 timestamp.
                            If EInvoiceValidationDateTime.ToString.Contains("0001") Then
                                .SetParameter("EInvoiceValidationDateTime", DBNull.Value)
                            Else
                                .SetParameter("EInvoiceValidationDateTime", EInvoiceValidationDateTime)
                            End If
                        Else
                            .SetParameter("EInvoiceValidationDateTime", DBNull.Value)
                        End If

                        If IsDate(EInvoiceValidationDate) Then
                            ' Same year-1 check for the date-only validation value, which is the
                            ' one bound to the #d placeholder.
                            If EInvoiceValidationDate.ToString.Contains("0001") Then
                                .SetParameter("EInvoiceValidationDate", DBNull.Value)
                            Else
                                .SetParameter("EInvoiceValidationDate", EInvoiceValidationDate)
                            End If
                        Else
                            .SetParameter("EInvoiceValidationDate", DBNull.Value)
                        End If

                        ' The validation link string is stored as supplied; nothing here builds or
                        ' checks it.
                        .SetParameter("EInvoiceValidationLink", EInvoiceValidationLink, True)

                        ' Request and response timestamps for the status call go through without
                        ' the "0001" check, so they must always be real values from the caller.
                        .SetParameter("EInvoiceGetSubmissionRequestDate", EInvoiceGetSubmissionRequestDate)
                        .SetParameter("EInvoiceGetSubmissionRequestBy", EInvoiceGetSubmissionRequestBy, True)
                        .SetParameter("EInvoiceGetSubmissionRequestBody", EInvoiceGetSubmissionRequestBody, True)
                        .SetParameter("EInvoiceGetSubmissionResponseDate", EInvoiceGetSubmissionResponseDate)
                        .SetParameter("EInvoiceGetSubmissionResponseBy", EInvoiceGetSubmissionResponseBy, True)
                        .SetParameter("EInvoiceGetSubmissionResponseBody", EInvoiceGetSubmissionResponseBody, True)
                        .SetParameter("EInvoiceGetSubmissionResponseIsError", EInvoiceGetSubmissionResponseIsError, True)
                        .SetParameter("EInvoiceGetSubmissionResponseErrorHttpStatusCode", EInvoiceGetSubmissionResponseErrorHttpStatusCode, True)
                        .SetParameter("EInvoiceGetSubmissionResponseErrorCode", EInvoiceGetSubmissionResponseErrorCode, True)
                        .SetParameter("EInvoiceGetSubmissionResponseErrorMessage", EInvoiceGetSubmissionResponseErrorMessage, True)
                        .SetParameter("EInvoiceGetSubmissionResponseErrorTarget", EInvoiceGetSubmissionResponseErrorTarget, True)
                        .SetParameter("EInvoiceGetSubmissionResponseErrorDetails", EInvoiceGetSubmissionResponseErrorDetails, True)
                        .SetParameter("EInvoiceGetSubmissionOutputSubmissionUUID", EInvoiceGetSubmissionOutputSubmissionUUID, True)
                        ' The document count is an Integer bound without the string flag; zero is
                        ' stored as zero, not as NULL.
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentCount", EInvoiceGetSubmissionOutputDocumentCount)

                        If IsDate(EInvoiceGetSubmissionOutputDateTimeReceived) Then
                            ' Received time of the whole submission: the year-1 default becomes
                            ' NULL, and any real time is stored as is.
                            If EInvoiceGetSubmissionOutputDateTimeReceived.ToString.Contains("0001") Then
                                .SetParameter("EInvoiceGetSubmissionOutputDateTimeReceived", DBNull.Value)
                            Else
                                .SetParameter("EInvoiceGetSubmissionOutputDateTimeReceived", EInvoiceGetSubmissionOutputDateTimeReceived)
                            End If
                        Else
                            .SetParameter("EInvoiceGetSubmissionOutputDateTimeReceived", DBNull.Value)
                        End If

                        .SetParameter("EInvoiceGetSubmissionOutputOverallStatus", EInvoiceGetSubmissionOutputOverallStatus, True)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentUUID", EInvoiceGetSubmissionOutputDocumentUUID, True)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentSubmissionUUID", EInvoiceGetSubmissionOutputDocumentSubmissionUUID, True)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentLongID", EInvoiceGetSubmissionOutputDocumentLongID, True)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentInternalID", EInvoiceGetSubmissionOutputDocumentInternalID, True)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentTypeName", EInvoiceGetSubmissionOutputDocumentTypeName, True)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentTypeVersionName", EInvoiceGetSubmissionOutputDocumentTypeVersionName, True)

                        ' Issuer and receiver identity fields are stored exactly as received, with
                        ' no trimming or validation in this method.
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentIssuerTIN", EInvoiceGetSubmissionOutputDocumentIssuerTIN, True)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentIssuerName", EInvoiceGetSubmissionOutputDocumentIssuerName, True)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentReceiverID", EInvoiceGetSubmissionOutputDocumentReceiverID, True)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentReceiverName", EInvoiceGetSubmissionOutputDocumentReceiverName, True)

                        If IsDate(EInvoiceGetSubmissionOutputDocumentDateTimeIssued) Then
                            ' Issued, received and validated times of the document each get the
                            ' same default-to-NULL treatment, so a document not yet validated can
                            ' leave its validated time unset.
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

                        ' The four amounts are Decimal values bound without the string flag. A
                        ' default of 0 is sent as 0, so unlike the dates, a missing amount cannot
                        ' be told apart from a real zero.
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentTotalSales", EInvoiceGetSubmissionOutputDocumentTotalSales)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentTotalDiscount", EInvoiceGetSubmissionOutputDocumentTotalDiscount)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentNetAmount", EInvoiceGetSubmissionOutputDocumentNetAmount)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentTotal", EInvoiceGetSubmissionOutputDocumentTotal)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentStatus", EInvoiceGetSubmissionOutputDocumentStatus, True)

                        If IsDate(EInvoiceGetSubmissionOutputCancelDateTime) Then
                            ' Cancel and reject-request times are usually absent for a normal
                            ' document, so the year-1 check stores NULL for them instead of a
                            ' year-1 value.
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

                        ' The status reason and creator ID are plain strings; an empty string is
                        ' stored as given and is not converted to NULL here.
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentStatusReason", EInvoiceGetSubmissionOutputDocumentStatusReason, True)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentCreatedByUserID", EInvoiceGetSubmissionOutputDocumentCreatedByUserID, True)

                        .SetParameter("EInvoiceProcessLog", EInvoiceProcessLog, True)
                        .SetParameter("EInvoiceProcessBy", EInvoiceProcessBy, True)
                        .SetParameter("EInvoiceProcessName", EInvoiceProcessName, True)
                        .SetParameter("EInvoiceProcessStartDate", EInvoiceProcessStartDate)
                        .SetParameter("EInvoiceProcessEndDate", EInvoiceProcessEndDate)
                        ' result takes the return of ExecuteNonQueryCommand; if any SetParameter
                        ' call above throws, execution never gets here and the inner catch sets
                        ' False.
                        result = .ExecuteNonQueryCommand(conn)
                    End With

                    conn.Close()
                Catch ex As Exception
                    result = False
                End Try
            Catch ex As Exception

            End Try

            Return result
        End Using
    End Function

    ''' <summary>
    ''' Appends only process-log data for a transaction record through
    ''' pfAcEInvoiceTransactionM_GetDocumentDetails_Update. The flow, status and submission fields
    ''' are not part of the call, so it records that a details step ran without changing those
    ''' columns from here. Returns False on any exception.
    ''' </summary>
    Public Shared Function DoAcEInvoiceTransactionM_GetDocumentDetails_Update(ByVal AcEInvoiceTransactionMID As String,
                                                                      ByVal EInvoiceProcessLog As String,
                                                                      ByVal EInvoiceProcessBy As String, ByVal EInvoiceProcessName As String,
                                                                      ByVal EInvoiceProcessStartDate As Date, ByVal EInvoiceProcessEndDate As Date,
                                                                      ByVal paramAcDbConnection As AcDBConnection) As Boolean
        Dim result As Boolean = False

        Using conn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                conn.Open()

                ' Six positional placeholders map to the six SetParameter calls below, in the same
                ' order.
                Dim cmd As New SymeTra("EXEC pfAcEInvoiceTransactionM_GetDocumentDetails_Update @AcEInvoiceTransactionMID#s, @EInvoiceProcessLog#s, @EInvoiceProcessBy#s, @EInvoiceProcessName#s, @EInvoiceProcessStartDate#t, @EInvoiceProcessEndDate#t")
                Dim scriptError As String = String.Empty
                Try
                    cmd.SetParameter("AcEInvoiceTransactionMID", AcEInvoiceTransactionMID, True)
                    cmd.SetParameter("EInvoiceProcessLog", EInvoiceProcessLog, True)
                    cmd.SetParameter("EInvoiceProcessBy", EInvoiceProcessBy, True)
                    cmd.SetParameter("EInvoiceProcessName", EInvoiceProcessName, True)
                    cmd.SetParameter("EInvoiceProcessStartDate", EInvoiceProcessStartDate)
                    cmd.SetParameter("EInvoiceProcessEndDate", EInvoiceProcessEndDate)
                    ' Same result rule as the larger writers: the value from
                    ' ExecuteNonQueryCommand, or False if anything before it throws.
                    result = cmd.ExecuteNonQueryCommand(conn)
                    conn.Close()
                Catch ex As Exception
                    result = False
                End Try
            Catch ex As Exception

            End Try

            Return result
        End Using
    End Function

    ''' <summary>
    ''' Records a cancel attempt for one transaction record through
    ''' pfAcEInvoiceTransactionM_CancelDocument_Update. It stores the new flow and status IDs, the
    ''' cancel reason, the request and response data with any error details, and a process-log
    ''' entry. Like the submit writer, its dates are sent without the year-1 check. Returns False
    ''' when opening, binding or executing throws.
    ''' </summary>
    Public Shared Function DoAcEInvoiceTransactionM_CancelDocument_Update(ByVal AcEInvoiceTransactionMID As String, ByVal AcEInvoiceDocumentFlowID As String,
                                                                          ByVal AcEInvoiceDocumentStatusID As String, AcEInvoiceDocumentOverallStatusID As String,
                                                                          ByVal EInvoiceCancelReason As String, ByVal EInvoiceCancelRequestDate As Date, ByVal EInvoiceCancelRequestBy As String,
                                                                          ByVal EInvoiceCancelRequestBody As String, ByVal EInvoiceCancelResponseDate As Date,
                                                                          ByVal EInvoiceCancelResponseBy As String, ByVal EInvoiceCancelResponseBody As String,
                                                                          ByVal EInvoiceCancelResponseIsError As String, ByVal EInvoiceCancelResponseErrorHttpStatusCode As String,
                                                                          ByVal EInvoiceCancelResponseErrorCode As String, ByVal EInvoiceCancelResponseErrorMessage As String,
                                                                          ByVal EInvoiceCancelResponseErrorTarget As String, ByVal EInvoiceCancelResponseErrorDetails As String,
                                                                          ByVal EInvoiceProcessLog As String, ByVal EInvoiceProcessBy As String, ByVal EInvoiceProcessName As String,
                                                                          ByVal EInvoiceProcessStartDate As Date, ByVal EInvoiceProcessEndDate As Date,
                                                                          ByVal paramAcDbConnection As AcDBConnection) As Boolean
        Dim result As Boolean = False

        Using conn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                conn.Open()

                ' The order runs from ID to flow and status, then reason, request, response, error
                ' fields and finally the process-log fields; the procedure reads them by position.
                Dim cmd As New SymeTra("EXEC pfAcEInvoiceTransactionM_CancelDocument_Update @AcEInvoiceTransactionMID#s, @AcEInvoiceDocumentFlowID#s, @AcEInvoiceDocumentStatusID#s, @AcEInvoiceDocumentOverallStatusID#s, @EInvoiceCancelReason#s, @EInvoiceCancelRequestDate#t, @EInvoiceCancelRequestBy#s, @EInvoiceCancelRequestBody#s, @EInvoiceCancelResponseDate#t, @EInvoiceCancelResponseBy#s, @EInvoiceCancelResponseBody#s, @EInvoiceCancelResponseIsError#s, @EInvoiceCancelResponseErrorHttpStatusCode#s, @EInvoiceCancelResponseErrorCode#s, @EInvoiceCancelResponseErrorMessage#s, @EInvoiceCancelResponseErrorTarget#s, @EInvoiceCancelResponseErrorDetails#s, @EInvoiceProcessLog#s, @EInvoiceProcessBy#s, @EInvoiceProcessName#s, @EInvoiceProcessStartDate#t, @EInvoiceProcessEndDate#t")
                Dim scriptError As String = String.Empty
                Try
                    cmd.SetParameter("AcEInvoiceTransactionMID", AcEInvoiceTransactionMID, True)
                    cmd.SetParameter("AcEInvoiceDocumentFlowID", AcEInvoiceDocumentFlowID, True)
                    cmd.SetParameter("AcEInvoiceDocumentStatusID", AcEInvoiceDocumentStatusID, True)
                    cmd.SetParameter("AcEInvoiceDocumentOverallStatusID", AcEInvoiceDocumentOverallStatusID, True)
                    ' The cancel reason is bound as the caller's string; this method does not
                    ' require it to be non-empty.
                    cmd.SetParameter("EInvoiceCancelReason", EInvoiceCancelReason, True)
                    cmd.SetParameter("EInvoiceCancelRequestDate", EInvoiceCancelRequestDate)
                    cmd.SetParameter("EInvoiceCancelRequestBy", EInvoiceCancelRequestBy, True)
                    cmd.SetParameter("EInvoiceCancelRequestBody", EInvoiceCancelRequestBody, True)
                    cmd.SetParameter("EInvoiceCancelResponseDate", EInvoiceCancelResponseDate)
                    cmd.SetParameter("EInvoiceCancelResponseBy", EInvoiceCancelResponseBy, True)
                    cmd.SetParameter("EInvoiceCancelResponseBody", EInvoiceCancelResponseBody, True)
                    cmd.SetParameter("EInvoiceCancelResponseIsError", EInvoiceCancelResponseIsError, True)
                    cmd.SetParameter("EInvoiceCancelResponseErrorHttpStatusCode", EInvoiceCancelResponseErrorHttpStatusCode, True)
                    cmd.SetParameter("EInvoiceCancelResponseErrorCode", EInvoiceCancelResponseErrorCode, True)
                    cmd.SetParameter("EInvoiceCancelResponseErrorMessage", EInvoiceCancelResponseErrorMessage, True)
                    cmd.SetParameter("EInvoiceCancelResponseErrorTarget", EInvoiceCancelResponseErrorTarget, True)
                    cmd.SetParameter("EInvoiceCancelResponseErrorDetails", EInvoiceCancelResponseErrorDetails, True)
                    cmd.SetParameter("EInvoiceProcessLog", EInvoiceProcessLog, True)
                    cmd.SetParameter("EInvoiceProcessBy", EInvoiceProcessBy, True)
                    cmd.SetParameter("EInvoiceProcessName", EInvoiceProcessName, True)
                    cmd.SetParameter("EInvoiceProcessStartDate", EInvoiceProcessStartDate)
                    cmd.SetParameter("EInvoiceProcessEndDate", EInvoiceProcessEndDate)
                    ' The reported result comes straight from ExecuteNonQueryCommand; an error
                    ' from the procedure shows up as False through the inner catch.
                    result = cmd.ExecuteNonQueryCommand(conn)
                    conn.Close()
                Catch ex As Exception
                    result = False
                End Try
            Catch ex As Exception

            End Try

            Return result
        End Using
    End Function

    ''' <summary>
    ''' Moves a transaction record to the given AcEInvoiceDocumentFlowID and writes a process-log
    ''' entry in the same procedure call, pfAcEInvoiceTransactionM_SetDocumentFlow_Update. Status
    ''' fields are not passed, so only the flow changes from here. Failures give False, and the
    ''' database is not read back to confirm the change.
    ''' </summary>
    Public Shared Function DoAcEInvoiceTransactionM_SetDocumentFlow_Update(ByVal AcEInvoiceTransactionMID As String, ByVal AcEInvoiceDocumentFlowID As String,
                                                                           ByVal EInvoiceProcessLog As String, ByVal EInvoiceProcessBy As String, ByVal EInvoiceProcessName As String,
                                                                           ByVal EInvoiceProcessStartDate As Date, ByVal EInvoiceProcessEndDate As Date,
                                                                           ByVal paramAcDbConnection As AcDBConnection) As Boolean
        Dim result As Boolean = False

        Using conn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                conn.Open()

                Dim cmd As New SymeTra("EXEC pfAcEInvoiceTransactionM_SetDocumentFlow_Update @AcEInvoiceTransactionMID#s, @AcEInvoiceDocumentFlowID#s, @EInvoiceProcessLog#s, @EInvoiceProcessBy#s, @EInvoiceProcessName#s, @EInvoiceProcessStartDate#t, @EInvoiceProcessEndDate#t")
                Dim scriptError As String = String.Empty
                Try
                    cmd.SetParameter("AcEInvoiceTransactionMID", AcEInvoiceTransactionMID, True)
                    ' The flow ID is passed as a string; this method does not check it against a
                    ' list of known flows.
                    cmd.SetParameter("AcEInvoiceDocumentFlowID", AcEInvoiceDocumentFlowID, True)
                    cmd.SetParameter("EInvoiceProcessLog", EInvoiceProcessLog, True)
                    cmd.SetParameter("EInvoiceProcessBy", EInvoiceProcessBy, True)
                    cmd.SetParameter("EInvoiceProcessName", EInvoiceProcessName, True)
                    cmd.SetParameter("EInvoiceProcessStartDate", EInvoiceProcessStartDate)
                    cmd.SetParameter("EInvoiceProcessEndDate", EInvoiceProcessEndDate)
                    result = cmd.ExecuteNonQueryCommand(conn)
                    conn.Close()
                Catch ex As Exception
                    result = False
                End Try
            Catch ex As Exception

            End Try

            Return result
        End Using
    End Function


    ''' <summary>
    ''' Decides whether a source document may still be edited by reading its
    ''' AcEInvoiceDocumentStatusID from AcEInvoiceTransactionM. It starts from True, so a document
    ''' without a tracking row stays editable. Only the exact values "Valid" and "Submitted" block
    ''' editing. Unlike the DataRow overloads, it shows no message to the user.
    ''' </summary>
    Public Shared Function CheckIsAllowedToEditDocument(ByVal paramDocumentType As String, ByVal paramDocumentNumber As String,
                                                        ByVal paramAcDbConnection As AcDBConnection) As Boolean
        ' True is the starting answer: no row, or a row with any other status, leaves it
        ' unchanged. For example, "Valid" gives False, while "Rejected" or an empty status gives
        ' True.
        Dim result As Boolean = True
        Using conn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                conn.Open()

                Dim cmd As New SymeTra("SELECT AcEInvoiceDocumentStatusID FROM AcEInvoiceTransactionM WHERE DocumentType = @DocumentType#s AND DocumentNumber = @DocumentNumber#s")
                cmd.SetParameter("DocumentType", paramDocumentType, True)
                cmd.SetParameter("DocumentNumber", paramDocumentNumber, True)
                Dim odt As DataTable = cmd.ExecuteDataTable(conn)
                If odt.Rows.Count > 0 Then
                    Dim paramAcEInvoiceDocumentStatusID As String = odt.Rows(0)("AcEInvoiceDocumentStatusID").ToString
                    ' Or evaluates both comparisons, which has no side effects here; any status
                    ' other than these two exact strings, including NULL read as "", keeps editing
                    ' allowed.
                    If paramAcEInvoiceDocumentStatusID = "Valid" Or paramAcEInvoiceDocumentStatusID = "Submitted" Then
                        result = False
                    End If
                End If
                conn.Close()
            Catch ex As Exception
                ' Any failure answers False, so a database outage blocks editing instead of
                ' allowing it.
                result = False
            End Try
        End Using

        Return result
    End Function

    ''' <summary>
    ''' In-memory version of the edit check for a row the caller already holds; it needs no database
    ''' round trip. The row must have an AcEInvoiceDocumentStatusID column, or the DataRow indexer
    ''' throws ArgumentException, which is not caught here. A DBNull status reads as "" and allows
    ''' the edit.
    ''' </summary>
    Public Shared Function CheckIsAllowedToEditDocument(ByVal paramDataRow As DataRow) As Boolean
        Dim result As Boolean = True
        Dim paramAcEInvoiceDocumentStatusID As String = paramDataRow("AcEInvoiceDocumentStatusID").ToString
        If paramAcEInvoiceDocumentStatusID = "Valid" Or paramAcEInvoiceDocumentStatusID = "Submitted" Then
            result = False
            ' When the edit is refused, the method itself tells the user with a modal message box,
            ' so it must be called on a UI thread and blocks until the user clicks OK. The message
            ' includes the blocking status in brackets.
            MessageBox.Show(String.Format("Not allowed to edit record since this is a [{0}] E-Invoice.",
                                          paramAcEInvoiceDocumentStatusID),
                                         "Edit Record", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Delete check with the same rule as the DataRow edit check: "Valid" or "Submitted" refuses
    ''' the delete, and any other status, including an empty one, allows it. The refusal is shown
    ''' with a Warning icon instead of Information. A missing status column throws from the DataRow
    ''' indexer and is not caught.
    ''' </summary>
    Public Shared Function CheckIsAllowedToDeleteDocument(ByVal paramDataRow As DataRow) As Boolean
        Dim result As Boolean = True
        Dim paramAcEInvoiceDocumentStatusID As String = paramDataRow("AcEInvoiceDocumentStatusID").ToString
        If paramAcEInvoiceDocumentStatusID = "Valid" Or paramAcEInvoiceDocumentStatusID = "Submitted" Then
            result = False
            MessageBox.Show(String.Format("Not allowed to delete since this is a [{0}] E-Invoice.",
                                          paramAcEInvoiceDocumentStatusID),
                                         "Delete Record", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If

        Return result
    End Function


    ''' <summary>
    ''' Returns the EInvoiceRegTIN column of the AcCompany row whose AcCompanyID matches. No row, a
    ''' NULL value, or any exception all give String.Empty, because the catch block is empty.
    ''' </summary>
    Public Shared Function GetCompany_EInvoiceRegTIN(ByVal paramAcCompanyID As String,
                                                     ByVal paramAcDbConnection As AcDBConnection) As String
        Dim retEInvoiceRegTIN As String = String.Empty
        Dim paramCompanyID = paramAcCompanyID
        Using conn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                Dim cmd As New SymeTra("SELECT EInvoiceRegTIN FROM AcCompany WHERE AcCompanyID = @AcCompanyID#s")
                cmd.SetParameter("AcCompanyID", paramCompanyID, True)
                Dim odt As DataTable = cmd.ExecuteDataTable(conn)
                ' Only the first matching row is read; the guard keeps Rows(0) from throwing when
                ' the company ID is unknown.
                If odt.Rows.Count > 0 Then
                    retEInvoiceRegTIN = odt.Rows(0)("EInvoiceRegTIN").ToString()
                End If
            Catch ex As Exception

            End Try

        End Using

        Return retEInvoiceRegTIN
    End Function

    ''' <summary>
    ''' Consolidate counterpart of the transaction flow update: it sets AcEInvoiceDocumentFlowID for
    ''' one AcEInvoiceConsolidateM record and writes a process-log entry through
    ''' pfAcEInvoiceConsolidateM_SetDocumentFlow_Update. It follows the same nested-Try pattern, so
    ''' any failure returns False.
    ''' </summary>
    Public Shared Function DoAcEInvoiceConsolidateM_SetDocumentFlow_Update(ByVal AcEInvoiceConsolidateMID As String, ByVal AcEInvoiceDocumentFlowID As String,
                                                                           ByVal EInvoiceProcessLog As String, ByVal EInvoiceProcessBy As String, ByVal EInvoiceProcessName As String,
                                                                           ByVal EInvoiceProcessStartDate As Date, ByVal EInvoiceProcessEndDate As Date,
                                                                           ByVal paramAcDbConnection As AcDBConnection) As Boolean
        Dim result As Boolean = False

        Using conn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                conn.Open()

                Dim cmd As New SymeTra("EXEC pfAcEInvoiceConsolidateM_SetDocumentFlow_Update @AcEInvoiceConsolidateMID#s, @AcEInvoiceDocumentFlowID#s, @EInvoiceProcessLog#s, @EInvoiceProcessBy#s, @EInvoiceProcessName#s, @EInvoiceProcessStartDate#t, @EInvoiceProcessEndDate#t")
                Dim scriptError As String = String.Empty
                Try
                    ' The record is identified by its consolidate ID here, not by a DocumentType
                    ' and DocumentNumber pair, because consolidate records are looked up by their
                    ' own ID throughout this class.
                    cmd.SetParameter("AcEInvoiceConsolidateMID", AcEInvoiceConsolidateMID, True)
                    cmd.SetParameter("AcEInvoiceDocumentFlowID", AcEInvoiceDocumentFlowID, True)
                    cmd.SetParameter("EInvoiceProcessLog", EInvoiceProcessLog, True)
                    cmd.SetParameter("EInvoiceProcessBy", EInvoiceProcessBy, True)
                    cmd.SetParameter("EInvoiceProcessName", EInvoiceProcessName, True)
                    cmd.SetParameter("EInvoiceProcessStartDate", EInvoiceProcessStartDate)
                    cmd.SetParameter("EInvoiceProcessEndDate", EInvoiceProcessEndDate)
                    result = cmd.ExecuteNonQueryCommand(conn)
                    conn.Close()
                Catch ex As Exception
                    result = False
                End Try
            Catch ex As Exception

            End Try

            Return result
        End Using
    End Function

    ''' <summary>
    ''' Loads the rows from pfGetAcEInvoiceConsolidateMByRecordNumber for one consolidate ID. Errors
    ''' are swallowed, so the caller gets the empty table created above whenever opening or querying
    ''' fails. The connection is released by the Using disposal, without an explicit Close.
    ''' </summary>
    Public Shared Function GetAcEInvoiceConsolidateMByRecordNumber(ByVal paramAcEInvoiceConsolidateMID As String,
                                                                   ByVal paramAcDbConnection As AcDBConnection) As DataTable
        Dim odt As New DataTable

        Using conn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                conn.Open()

                ' A single #s placeholder bound to the consolidate ID; the procedure receives it
                ' by position.
                Dim cmd As New SymeTra("EXEC pfGetAcEInvoiceConsolidateMByRecordNumber @AcEInvoiceConsolidateMID#s ")
                cmd.SetParameter("AcEInvoiceConsolidateMID", paramAcEInvoiceConsolidateMID, True)
                odt = cmd.ExecuteDataTable(conn)
            Catch ex As Exception

            End Try

            Return odt
        End Using
    End Function

    ''' <summary>
    ''' Detail-level reader for a consolidate record that calls
    ''' pfGetAcEInvoiceConsolidateDByRecordNumber with the same ID as the M reader. It also swallows
    ''' errors, so an empty table can mean either "no detail rows" or "query failed".
    ''' </summary>
    Public Shared Function GetAcEInvoiceConsolidateDByRecordNumber(ByVal paramAcEInvoiceConsolidateMID As String,
                                                                   ByVal paramAcDbConnection As AcDBConnection) As DataTable
        Dim odt As New DataTable

        Using conn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                conn.Open()

                Dim cmd As New SymeTra("EXEC pfGetAcEInvoiceConsolidateDByRecordNumber @AcEInvoiceConsolidateMID#s")
                cmd.SetParameter("AcEInvoiceConsolidateMID", paramAcEInvoiceConsolidateMID, True)
                odt = cmd.ExecuteDataTable(conn)
                conn.Close()
            Catch ex As Exception

            End Try

            Return odt
        End Using
    End Function

    ''' <summary>
    ''' Consolidate counterpart of the transaction submit writer. It stores the submit outcome,
    ''' request and response data, rejection or error details and a process-log entry for one
    ''' AcEInvoiceConsolidateM record through pfAcEInvoiceConsolidateM_SubmitDocument_Update.
    ''' Returns False when opening, binding or executing throws.
    ''' </summary>
    Public Shared Function DoAcEInvoiceConsolidateM_SubmitDocument_Update(ByVal AcEInvoiceConsolidateMID As String, ByVal AcEInvoiceDocumentFlowID_UpdateTo As String,
                                                                           ByVal AcEInvoiceDocumentStatusID As String, AcEInvoiceDocumentOverallStatusID As String,
                                                                           ByVal EInvoiceSubmissionUUID As String, ByVal EInvoiceValidationUUID As String,
                                                                           ByVal EInvoiceSubmissionDocumentUUID As String, ByVal EInvoiceSubmissionDocumentInvoiceCodeNumber As String,
                                                                           ByVal EInvoiceSubmissionDocumentIsRejected As String, ByVal EInvoiceSubmissionDocumentRejectedErrorCode As String,
                                                                           ByVal EInvoiceSubmissionDocumentRejectedErrorMessage As String, ByVal EInvoiceSubmissionDocumentRejectedErrorTarget As String,
                                                                           ByVal EInvoiceSubmissionDocumentRejectedErrorDetails As String, ByVal EInvoiceSubmissionRequestDate As Date,
                                                                           ByVal EInvoiceSubmissionRequestBy As String, ByVal EInvoiceSubmissionRequestBody As String,
                                                                           ByVal EInvoiceSubmissionResponseDate As Date, ByVal EInvoiceSubmissionResponseBy As String,
                                                                           ByVal EInvoiceSubmissionResponseBody As String, ByVal EInvoiceSubmissionResponseIsError As String,
                                                                           ByVal EInvoiceSubmissionResponseErrorHttpStatusCode As String, ByVal EInvoiceSubmissionResponseErrorCode As String,
                                                                           ByVal EInvoiceSubmissionResponseErrorMessage As String, ByVal EInvoiceSubmissionResponseErrorTarget As String,
                                                                           ByVal EInvoiceSubmissionResponseErrorDetails As String, ByVal EInvoiceProcessLog As String,
                                                                           ByVal EInvoiceProcessBy As String, ByVal EInvoiceProcessName As String,
                                                                           ByVal EInvoiceProcessStartDate As Date, ByVal EInvoiceProcessEndDate As Date,
                                                                           ByVal paramAcDbConnection As AcDBConnection) As Boolean
        Dim result As Boolean = False

        Using conn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                conn.Open()

                ' The placeholders keep the same order and suffixes as the transaction submit
                ' command; only the first identifier differs, so the two procedures must keep
                ' matching parameter lists for the two writers to stay interchangeable in shape.
                Dim cmd As New SymeTra("EXEC pfAcEInvoiceConsolidateM_SubmitDocument_Update @AcEInvoiceConsolidateMID#s, @AcEInvoiceDocumentFlowID#s, @AcEInvoiceDocumentStatusID#s, @AcEInvoiceDocumentOverallStatusID#s, @EInvoiceSubmissionUUID#s, @EInvoiceValidationUUID#s, @EInvoiceSubmissionDocumentUUID#s, @EInvoiceSubmissionDocumentInvoiceCodeNumber#s, @EInvoiceSubmissionDocumentIsRejected#s, @EInvoiceSubmissionDocumentRejectedErrorCode#s, @EInvoiceSubmissionDocumentRejectedErrorMessage#s, @EInvoiceSubmissionDocumentRejectedErrorTarget#s, @EInvoiceSubmissionDocumentRejectedErrorDetails#s, @EInvoiceSubmissionRequestDate#t, @EInvoiceSubmissionRequestBy#s, @EInvoiceSubmissionRequestBody#s, @EInvoiceSubmissionResponseDate#t, @EInvoiceSubmissionResponseBy#s, @EInvoiceSubmissionResponseBody#s, @EInvoiceSubmissionResponseIsError#s, @EInvoiceSubmissionResponseErrorHttpStatusCode#s, @EInvoiceSubmissionResponseErrorCode#s, @EInvoiceSubmissionResponseErrorMessage#s, @EInvoiceSubmissionResponseErrorTarget#s, @EInvoiceSubmissionResponseErrorDetails#s, @EInvoiceProcessLog#s, @EInvoiceProcessBy#s, @EInvoiceProcessName#s, @EInvoiceProcessStartDate#t, @EInvoiceProcessEndDate#t")
                Dim scriptError As String = String.Empty
                Try
                    cmd.SetParameter("AcEInvoiceConsolidateMID", AcEInvoiceConsolidateMID, True)
                    ' As in the transaction version, the _UpdateTo argument is bound to the plain
                    ' AcEInvoiceDocumentFlowID placeholder.
                    cmd.SetParameter("AcEInvoiceDocumentFlowID", AcEInvoiceDocumentFlowID_UpdateTo, True)
                    cmd.SetParameter("AcEInvoiceDocumentStatusID", AcEInvoiceDocumentStatusID, True)
                    cmd.SetParameter("AcEInvoiceDocumentOverallStatusID", AcEInvoiceDocumentOverallStatusID, True)
                    cmd.SetParameter("EInvoiceSubmissionUUID", EInvoiceSubmissionUUID, True)
                    cmd.SetParameter("EInvoiceValidationUUID", EInvoiceValidationUUID, True)
                    cmd.SetParameter("EInvoiceSubmissionDocumentUUID", EInvoiceSubmissionDocumentUUID, True)
                    cmd.SetParameter("EInvoiceSubmissionDocumentInvoiceCodeNumber", EInvoiceSubmissionDocumentInvoiceCodeNumber, True)
                    cmd.SetParameter("EInvoiceSubmissionDocumentIsRejected", EInvoiceSubmissionDocumentIsRejected, True)
                    cmd.SetParameter("EInvoiceSubmissionDocumentRejectedErrorCode", EInvoiceSubmissionDocumentRejectedErrorCode, True)
                    cmd.SetParameter("EInvoiceSubmissionDocumentRejectedErrorMessage", EInvoiceSubmissionDocumentRejectedErrorMessage, True)
                    cmd.SetParameter("EInvoiceSubmissionDocumentRejectedErrorTarget", EInvoiceSubmissionDocumentRejectedErrorTarget, True)
                    cmd.SetParameter("EInvoiceSubmissionDocumentRejectedErrorDetails", EInvoiceSubmissionDocumentRejectedErrorDetails, True)
                    ' Request and response dates are passed without the year-1 check, so the
                    ' caller must supply real timestamps.
                    cmd.SetParameter("EInvoiceSubmissionRequestDate", EInvoiceSubmissionRequestDate)
                    cmd.SetParameter("EInvoiceSubmissionRequestBy", EInvoiceSubmissionRequestBy, True)
                    cmd.SetParameter("EInvoiceSubmissionRequestBody", EInvoiceSubmissionRequestBody, True)
                    cmd.SetParameter("EInvoiceSubmissionResponseDate", EInvoiceSubmissionResponseDate)
                    cmd.SetParameter("EInvoiceSubmissionResponseBy", EInvoiceSubmissionResponseBy, True)
                    cmd.SetParameter("EInvoiceSubmissionResponseBody", EInvoiceSubmissionResponseBody, True)
                    cmd.SetParameter("EInvoiceSubmissionResponseIsError", EInvoiceSubmissionResponseIsError, True)
                    cmd.SetParameter("EInvoiceSubmissionResponseErrorHttpStatusCode", EInvoiceSubmissionResponseErrorHttpStatusCode, True)
                    cmd.SetParameter("EInvoiceSubmissionResponseErrorCode", EInvoiceSubmissionResponseErrorCode, True)
                    cmd.SetParameter("EInvoiceSubmissionResponseErrorMessage", EInvoiceSubmissionResponseErrorMessage, True)
                    cmd.SetParameter("EInvoiceSubmissionResponseErrorTarget", EInvoiceSubmissionResponseErrorTarget, True)
                    cmd.SetParameter("EInvoiceSubmissionResponseErrorDetails", EInvoiceSubmissionResponseErrorDetails, True)
                    cmd.SetParameter("EInvoiceProcessLog", EInvoiceProcessLog, True)
                    cmd.SetParameter("EInvoiceProcessBy", EInvoiceProcessBy, True)
                    cmd.SetParameter("EInvoiceProcessName", EInvoiceProcessName, True)
                    cmd.SetParameter("EInvoiceProcessStartDate", EInvoiceProcessStartDate)
                    cmd.SetParameter("EInvoiceProcessEndDate", EInvoiceProcessEndDate)
                    ' result is the ExecuteNonQueryCommand return value, or stays False if any
                    ' earlier step threw.
                    result = cmd.ExecuteNonQueryCommand(conn)
                    conn.Close()
                Catch ex As Exception
                    result = False
                End Try
            Catch ex As Exception

            End Try

            Return result
        End Using
    End Function

    ''' <summary>
    ''' Consolidate counterpart of the transaction get-submission writer. It stores the status-query
    ''' result for one AcEInvoiceConsolidateM record through
    ''' pfAcEInvoiceConsolidateM_GetSubmission_Update, with the same parameter set and the same rule
    ''' that unset optional date-times become NULL. Returns False on any exception.
    ''' </summary>
    Public Shared Function DoAcEInvoiceConsolidateM_GetSubmission_Update(ByVal AcEInvoiceConsolidateMID As String, ByVal AcEInvoiceDocumentFlowID As String,
                                                                      ByVal AcEInvoiceDocumentStatusID As String, AcEInvoiceDocumentOverallStatusID As String,
                                                                      ByVal EInvoiceSubmissionUUID As String, ByVal EInvoiceValidationUUID As String,
                                                                      ByVal EInvoiceValidationDateTime As Date, ByVal EInvoiceValidationDate As Date, ByVal EInvoiceValidationLink As String,
                                                                      ByVal EInvoiceGetSubmissionRequestDate As Date,
                                                                      ByVal EInvoiceGetSubmissionRequestBy As String, ByVal EInvoiceGetSubmissionRequestBody As String,
                                                                      ByVal EInvoiceGetSubmissionResponseDate As Date, ByVal EInvoiceGetSubmissionResponseBy As String,
                                                                      ByVal EInvoiceGetSubmissionResponseBody As String, ByVal EInvoiceGetSubmissionResponseIsError As String,
                                                                      ByVal EInvoiceGetSubmissionResponseErrorHttpStatusCode As String, ByVal EInvoiceGetSubmissionResponseErrorCode As String,
                                                                      ByVal EInvoiceGetSubmissionResponseErrorMessage As String, ByVal EInvoiceGetSubmissionResponseErrorTarget As String,
                                                                      ByVal EInvoiceGetSubmissionResponseErrorDetails As String, ByVal EInvoiceGetSubmissionOutputSubmissionUUID As String,
                                                                      ByVal EInvoiceGetSubmissionOutputDocumentCount As Integer,
                                                                      ByVal EInvoiceGetSubmissionOutputDateTimeReceived As Date, ByVal EInvoiceGetSubmissionOutputOverallStatus As String,
                                                                      ByVal EInvoiceGetSubmissionOutputDocumentUUID As String, ByVal EInvoiceGetSubmissionOutputDocumentSubmissionUUID As String,
                                                                      ByVal EInvoiceGetSubmissionOutputDocumentLongID As String, ByVal EInvoiceGetSubmissionOutputDocumentInternalID As String,
                                                                      ByVal EInvoiceGetSubmissionOutputDocumentTypeName As String, ByVal EInvoiceGetSubmissionOutputDocumentTypeVersionName As String,
                                                                      ByVal EInvoiceGetSubmissionOutputDocumentIssuerTIN As String, ByVal EInvoiceGetSubmissionOutputDocumentIssuerName As String,
                                                                      ByVal EInvoiceGetSubmissionOutputDocumentReceiverID As String, ByVal EInvoiceGetSubmissionOutputDocumentReceiverName As String,
                                                                      ByVal EInvoiceGetSubmissionOutputDocumentDateTimeIssued As Date, ByVal EInvoiceGetSubmissionOutputDocumentDateTimeReceived As Date,
                                                                      ByVal EInvoiceGetSubmissionOutputDocumentDateTimeValidated As Date, ByVal EInvoiceGetSubmissionOutputDocumentTotalSales As Decimal,
                                                                      ByVal EInvoiceGetSubmissionOutputDocumentTotalDiscount As Decimal, ByVal EInvoiceGetSubmissionOutputDocumentNetAmount As Decimal,
                                                                      ByVal EInvoiceGetSubmissionOutputDocumentTotal As Decimal, ByVal EInvoiceGetSubmissionOutputDocumentStatus As String,
                                                                      ByVal EInvoiceGetSubmissionOutputCancelDateTime As Date, ByVal EInvoiceGetSubmissionOutputRejectRequestDateTime As Date,
                                                                      ByVal EInvoiceGetSubmissionOutputDocumentStatusReason As String, ByVal EInvoiceGetSubmissionOutputDocumentCreatedByUserID As String,
                                                                      ByVal EInvoiceProcessLog As String,
                                                                      ByVal EInvoiceProcessBy As String, ByVal EInvoiceProcessName As String,
                                                                      ByVal EInvoiceProcessStartDate As Date, ByVal EInvoiceProcessEndDate As Date,
                                                                      ByVal paramAcDbConnection As AcDBConnection) As Boolean
        Dim result As Boolean = False

        Using conn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                conn.Open()

                ' Suffixes and order mirror the transaction get-submission command: #d only for
                ' EInvoiceValidationDate, #t for the other dates, and #n for the count and the
                ' four amounts.
                Dim cmd As New SymeTra("EXEC pfAcEInvoiceConsolidateM_GetSubmission_Update @AcEInvoiceConsolidateMID#s, @AcEInvoiceDocumentFlowID#s, @AcEInvoiceDocumentStatusID#s, @AcEInvoiceDocumentOverallStatusID#s, @EInvoiceSubmissionUUID#s, @EInvoiceValidationUUID#s, @EInvoiceValidationDateTime#t, @EInvoiceValidationDate#d, @EInvoiceValidationLink#s, @EInvoiceGetSubmissionRequestDate#t, @EInvoiceGetSubmissionRequestBy#s, @EInvoiceGetSubmissionRequestBody#s, @EInvoiceGetSubmissionResponseDate#t, @EInvoiceGetSubmissionResponseBy#s, @EInvoiceGetSubmissionResponseBody#s, @EInvoiceGetSubmissionResponseIsError#s, @EInvoiceGetSubmissionResponseErrorHttpStatusCode#s, @EInvoiceGetSubmissionResponseErrorCode#s, @EInvoiceGetSubmissionResponseErrorMessage#s, @EInvoiceGetSubmissionResponseErrorTarget#s, @EInvoiceGetSubmissionResponseErrorDetails#s, @EInvoiceGetSubmissionOutputSubmissionUUID#s, @EInvoiceGetSubmissionOutputDocumentCount#n, @EInvoiceGetSubmissionOutputDateTimeReceived#t, @EInvoiceGetSubmissionOutputOverallStatus#s, @EInvoiceGetSubmissionOutputDocumentUUID#s, @EInvoiceGetSubmissionOutputDocumentSubmissionUUID#s, @EInvoiceGetSubmissionOutputDocumentLongID#s, @EInvoiceGetSubmissionOutputDocumentInternalID#s, @EInvoiceGetSubmissionOutputDocumentTypeName#s, @EInvoiceGetSubmissionOutputDocumentTypeVersionName#s, @EInvoiceGetSubmissionOutputDocumentIssuerTIN#s, @EInvoiceGetSubmissionOutputDocumentIssuerName#s, @EInvoiceGetSubmissionOutputDocumentReceiverID#s, @EInvoiceGetSubmissionOutputDocumentReceiverName#s, @EInvoiceGetSubmissionOutputDocumentDateTimeIssued#t, @EInvoiceGetSubmissionOutputDocumentDateTimeReceived#t, @EInvoiceGetSubmissionOutputDocumentDateTimeValidated#t, @EInvoiceGetSubmissionOutputDocumentTotalSales#n, @EInvoiceGetSubmissionOutputDocumentTotalDiscount#n, @EInvoiceGetSubmissionOutputDocumentNetAmount#n, @EInvoiceGetSubmissionOutputDocumentTotal#n, @EInvoiceGetSubmissionOutputDocumentStatus#s, @EInvoiceGetSubmissionOutputCancelDateTime#t, @EInvoiceGetSubmissionOutputRejectRequestDateTime#t, @EInvoiceGetSubmissionOutputDocumentStatusReason#s, @EInvoiceGetSubmissionOutputDocumentCreatedByUserID#s, @EInvoiceProcessLog#s, @EInvoiceProcessBy#s, @EInvoiceProcessName#s, @EInvoiceProcessStartDate#t, @EInvoiceProcessEndDate#t")
                Dim scriptError As String = String.Empty
                Try
                    With cmd
                        .SetParameter("AcEInvoiceConsolidateMID", AcEInvoiceConsolidateMID, True)
                        .SetParameter("AcEInvoiceDocumentFlowID", AcEInvoiceDocumentFlowID, True)
                        .SetParameter("AcEInvoiceDocumentStatusID", AcEInvoiceDocumentStatusID, True)
                        .SetParameter("AcEInvoiceDocumentOverallStatusID", AcEInvoiceDocumentOverallStatusID, True)
                        .SetParameter("EInvoiceSubmissionUUID", EInvoiceSubmissionUUID, True)
                        .SetParameter("EInvoiceValidationUUID", EInvoiceValidationUUID, True)

                        If IsDate(EInvoiceValidationDateTime) Then
                            ' An unset Date arrives as the year-1 default, whose text contains
                            ' "0001", so it is replaced with DBNull.Value and the procedure
                            ' receives NULL.
                            If EInvoiceValidationDateTime.ToString.Contains("0001") Then
                                .SetParameter("EInvoiceValidationDateTime", DBNull.Value)
                            Else
                                .SetParameter("EInvoiceValidationDateTime", EInvoiceValidationDateTime)
                            End If
                        Else
                            .SetParameter("EInvoiceValidationDateTime", DBNull.Value)
                        End If

                        If IsDate(EInvoiceValidationDate) Then
                            ' Same conversion for the date-only validation value bound to #d.
                            If EInvoiceValidationDate.ToString.Contains("0001") Then
                                .SetParameter("EInvoiceValidationDate", DBNull.Value)
                            Else
                                .SetParameter("EInvoiceValidationDate", EInvoiceValidationDate)
                            End If
                        Else
                            .SetParameter("EInvoiceValidationDate", DBNull.Value)
                        End If

                        .SetParameter("EInvoiceValidationLink", EInvoiceValidationLink, True)

                        ' These four request and response timestamps skip the year-1 check and are
                        ' stored exactly as passed.
                        .SetParameter("EInvoiceGetSubmissionRequestDate", EInvoiceGetSubmissionRequestDate)
                        .SetParameter("EInvoiceGetSubmissionRequestBy", EInvoiceGetSubmissionRequestBy, True)
                        .SetParameter("EInvoiceGetSubmissionRequestBody", EInvoiceGetSubmissionRequestBody, True)
                        .SetParameter("EInvoiceGetSubmissionResponseDate", EInvoiceGetSubmissionResponseDate)
                        .SetParameter("EInvoiceGetSubmissionResponseBy", EInvoiceGetSubmissionResponseBy, True)
                        .SetParameter("EInvoiceGetSubmissionResponseBody", EInvoiceGetSubmissionResponseBody, True)
                        .SetParameter("EInvoiceGetSubmissionResponseIsError", EInvoiceGetSubmissionResponseIsError, True)
                        .SetParameter("EInvoiceGetSubmissionResponseErrorHttpStatusCode", EInvoiceGetSubmissionResponseErrorHttpStatusCode, True)
                        .SetParameter("EInvoiceGetSubmissionResponseErrorCode", EInvoiceGetSubmissionResponseErrorCode, True)
                        .SetParameter("EInvoiceGetSubmissionResponseErrorMessage", EInvoiceGetSubmissionResponseErrorMessage, True)
                        .SetParameter("EInvoiceGetSubmissionResponseErrorTarget", EInvoiceGetSubmissionResponseErrorTarget, True)
                        .SetParameter("EInvoiceGetSubmissionResponseErrorDetails", EInvoiceGetSubmissionResponseErrorDetails, True)
                        .SetParameter("EInvoiceGetSubmissionOutputSubmissionUUID", EInvoiceGetSubmissionOutputSubmissionUUID, True)
                        ' The Integer document count is sent as a number; 0 stays 0.
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentCount", EInvoiceGetSubmissionOutputDocumentCount)

                        If IsDate(EInvoiceGetSubmissionOutputDateTimeReceived) Then
                            ' The submission-level received time gets the same default-to-NULL
                            ' check as the document-level times below.
                            If EInvoiceGetSubmissionOutputDateTimeReceived.ToString.Contains("0001") Then
                                .SetParameter("EInvoiceGetSubmissionOutputDateTimeReceived", DBNull.Value)
                            Else
                                .SetParameter("EInvoiceGetSubmissionOutputDateTimeReceived", EInvoiceGetSubmissionOutputDateTimeReceived)
                            End If
                        Else
                            .SetParameter("EInvoiceGetSubmissionOutputDateTimeReceived", DBNull.Value)
                        End If

                        .SetParameter("EInvoiceGetSubmissionOutputOverallStatus", EInvoiceGetSubmissionOutputOverallStatus, True)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentUUID", EInvoiceGetSubmissionOutputDocumentUUID, True)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentSubmissionUUID", EInvoiceGetSubmissionOutputDocumentSubmissionUUID, True)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentLongID", EInvoiceGetSubmissionOutputDocumentLongID, True)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentInternalID", EInvoiceGetSubmissionOutputDocumentInternalID, True)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentTypeName", EInvoiceGetSubmissionOutputDocumentTypeName, True)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentTypeVersionName", EInvoiceGetSubmissionOutputDocumentTypeVersionName, True)

                        .SetParameter("EInvoiceGetSubmissionOutputDocumentIssuerTIN", EInvoiceGetSubmissionOutputDocumentIssuerTIN, True)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentIssuerName", EInvoiceGetSubmissionOutputDocumentIssuerName, True)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentReceiverID", EInvoiceGetSubmissionOutputDocumentReceiverID, True)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentReceiverName", EInvoiceGetSubmissionOutputDocumentReceiverName, True)

                        If IsDate(EInvoiceGetSubmissionOutputDocumentDateTimeIssued) Then
                            ' Issued, received and validated document times each turn the year-1
                            ' default into NULL independently, so a mix of set and unset values is
                            ' stored faithfully.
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

                        ' Amounts are Decimal and have no "missing" marker; the Decimal default of
                        ' 0 is stored as a real zero.
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentTotalSales", EInvoiceGetSubmissionOutputDocumentTotalSales)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentTotalDiscount", EInvoiceGetSubmissionOutputDocumentTotalDiscount)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentNetAmount", EInvoiceGetSubmissionOutputDocumentNetAmount)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentTotal", EInvoiceGetSubmissionOutputDocumentTotal)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentStatus", EInvoiceGetSubmissionOutputDocumentStatus, True)

                        If IsDate(EInvoiceGetSubmissionOutputCancelDateTime) Then
                            ' Cancel and reject-request times become NULL unless the caller passed
                            ' a real value.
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

                        .SetParameter("EInvoiceGetSubmissionOutputDocumentStatusReason", EInvoiceGetSubmissionOutputDocumentStatusReason, True)
                        .SetParameter("EInvoiceGetSubmissionOutputDocumentCreatedByUserID", EInvoiceGetSubmissionOutputDocumentCreatedByUserID, True)

                        .SetParameter("EInvoiceProcessLog", EInvoiceProcessLog, True)
                        .SetParameter("EInvoiceProcessBy", EInvoiceProcessBy, True)
                        .SetParameter("EInvoiceProcessName", EInvoiceProcessName, True)
                        .SetParameter("EInvoiceProcessStartDate", EInvoiceProcessStartDate)
                        .SetParameter("EInvoiceProcessEndDate", EInvoiceProcessEndDate)
                        ' result comes from ExecuteNonQueryCommand within the With block; an
                        ' exception in any binding above sends control to the inner catch, which
                        ' sets False.
                        result = .ExecuteNonQueryCommand(conn)
                    End With

                    conn.Close()
                Catch ex As Exception
                    result = False
                End Try
            Catch ex As Exception

            End Try

            Return result
        End Using
    End Function

    ''' <summary>
    ''' Consolidate counterpart of the details-log writer. It records only process-log fields for
    ''' one AcEInvoiceConsolidateM record through pfAcEInvoiceConsolidateM_GetDocumentDetails_Update
    ''' and leaves flow and status out of the call. Returns False on any exception.
    ''' </summary>
    Public Shared Function DoAcEInvoiceConsolidateM_GetDocumentDetails_Update(ByVal AcEInvoiceConsolidateMID As String,
                                                                      ByVal EInvoiceProcessLog As String,
                                                                      ByVal EInvoiceProcessBy As String, ByVal EInvoiceProcessName As String,
                                                                      ByVal EInvoiceProcessStartDate As Date, ByVal EInvoiceProcessEndDate As Date,
                                                                      ByVal paramAcDbConnection As AcDBConnection) As Boolean
        Dim result As Boolean = False

        Using conn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                conn.Open()

                Dim cmd As New SymeTra("EXEC pfAcEInvoiceConsolidateM_GetDocumentDetails_Update @AcEInvoiceConsolidateMID#s, @EInvoiceProcessLog#s, @EInvoiceProcessBy#s, @EInvoiceProcessName#s, @EInvoiceProcessStartDate#t, @EInvoiceProcessEndDate#t")
                Dim scriptError As String = String.Empty
                Try
                    cmd.SetParameter("AcEInvoiceConsolidateMID", AcEInvoiceConsolidateMID, True)
                    cmd.SetParameter("EInvoiceProcessLog", EInvoiceProcessLog, True)
                    cmd.SetParameter("EInvoiceProcessBy", EInvoiceProcessBy, True)
                    cmd.SetParameter("EInvoiceProcessName", EInvoiceProcessName, True)
                    cmd.SetParameter("EInvoiceProcessStartDate", EInvoiceProcessStartDate)
                    cmd.SetParameter("EInvoiceProcessEndDate", EInvoiceProcessEndDate)
                    ' The result is the value ExecuteNonQueryCommand reports, once all six
                    ' parameters are bound in placeholder order.
                    result = cmd.ExecuteNonQueryCommand(conn)
                    conn.Close()
                Catch ex As Exception
                    result = False
                End Try
            Catch ex As Exception

            End Try

            Return result
        End Using
    End Function

    ''' <summary>
    ''' Consolidate counterpart of the cancel writer. It stores the new flow and status, the cancel
    ''' reason, request and response details and a process-log entry for one AcEInvoiceConsolidateM
    ''' record through pfAcEInvoiceConsolidateM_CancelDocument_Update. Request and response dates
    ''' are stored as passed, and any failure returns False.
    ''' </summary>
    Public Shared Function DoAcEInvoiceConsolidateM_CancelDocument_Update(ByVal AcEInvoiceConsolidateMID As String, ByVal AcEInvoiceDocumentFlowID As String,
                                                                          ByVal AcEInvoiceDocumentStatusID As String, AcEInvoiceDocumentOverallStatusID As String,
                                                                          ByVal EInvoiceCancelReason As String, ByVal EInvoiceCancelRequestDate As Date, ByVal EInvoiceCancelRequestBy As String,
                                                                          ByVal EInvoiceCancelRequestBody As String, ByVal EInvoiceCancelResponseDate As Date,
                                                                          ByVal EInvoiceCancelResponseBy As String, ByVal EInvoiceCancelResponseBody As String,
                                                                          ByVal EInvoiceCancelResponseIsError As String, ByVal EInvoiceCancelResponseErrorHttpStatusCode As String,
                                                                          ByVal EInvoiceCancelResponseErrorCode As String, ByVal EInvoiceCancelResponseErrorMessage As String,
                                                                          ByVal EInvoiceCancelResponseErrorTarget As String, ByVal EInvoiceCancelResponseErrorDetails As String,
                                                                          ByVal EInvoiceProcessLog As String, ByVal EInvoiceProcessBy As String, ByVal EInvoiceProcessName As String,
                                                                          ByVal EInvoiceProcessStartDate As Date, ByVal EInvoiceProcessEndDate As Date,
                                                                          ByVal paramAcDbConnection As AcDBConnection) As Boolean
        Dim result As Boolean = False

        Using conn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                conn.Open()

                ' The placeholder order matches the transaction cancel command, with the
                ' consolidate ID in first position.
                Dim cmd As New SymeTra("EXEC pfAcEInvoiceConsolidateM_CancelDocument_Update @AcEInvoiceConsolidateMID#s, @AcEInvoiceDocumentFlowID#s, @AcEInvoiceDocumentStatusID#s, @AcEInvoiceDocumentOverallStatusID#s, @EInvoiceCancelReason#s, @EInvoiceCancelRequestDate#t, @EInvoiceCancelRequestBy#s, @EInvoiceCancelRequestBody#s, @EInvoiceCancelResponseDate#t, @EInvoiceCancelResponseBy#s, @EInvoiceCancelResponseBody#s, @EInvoiceCancelResponseIsError#s, @EInvoiceCancelResponseErrorHttpStatusCode#s, @EInvoiceCancelResponseErrorCode#s, @EInvoiceCancelResponseErrorMessage#s, @EInvoiceCancelResponseErrorTarget#s, @EInvoiceCancelResponseErrorDetails#s, @EInvoiceProcessLog#s, @EInvoiceProcessBy#s, @EInvoiceProcessName#s, @EInvoiceProcessStartDate#t, @EInvoiceProcessEndDate#t")
                Dim scriptError As String = String.Empty
                Try
                    cmd.SetParameter("AcEInvoiceConsolidateMID", AcEInvoiceConsolidateMID, True)
                    cmd.SetParameter("AcEInvoiceDocumentFlowID", AcEInvoiceDocumentFlowID, True)
                    cmd.SetParameter("AcEInvoiceDocumentStatusID", AcEInvoiceDocumentStatusID, True)
                    cmd.SetParameter("AcEInvoiceDocumentOverallStatusID", AcEInvoiceDocumentOverallStatusID, True)
                    cmd.SetParameter("EInvoiceCancelReason", EInvoiceCancelReason, True)
                    cmd.SetParameter("EInvoiceCancelRequestDate", EInvoiceCancelRequestDate)
                    cmd.SetParameter("EInvoiceCancelRequestBy", EInvoiceCancelRequestBy, True)
                    cmd.SetParameter("EInvoiceCancelRequestBody", EInvoiceCancelRequestBody, True)
                    cmd.SetParameter("EInvoiceCancelResponseDate", EInvoiceCancelResponseDate)
                    cmd.SetParameter("EInvoiceCancelResponseBy", EInvoiceCancelResponseBy, True)
                    cmd.SetParameter("EInvoiceCancelResponseBody", EInvoiceCancelResponseBody, True)
                    cmd.SetParameter("EInvoiceCancelResponseIsError", EInvoiceCancelResponseIsError, True)
                    cmd.SetParameter("EInvoiceCancelResponseErrorHttpStatusCode", EInvoiceCancelResponseErrorHttpStatusCode, True)
                    cmd.SetParameter("EInvoiceCancelResponseErrorCode", EInvoiceCancelResponseErrorCode, True)
                    cmd.SetParameter("EInvoiceCancelResponseErrorMessage", EInvoiceCancelResponseErrorMessage, True)
                    cmd.SetParameter("EInvoiceCancelResponseErrorTarget", EInvoiceCancelResponseErrorTarget, True)
                    cmd.SetParameter("EInvoiceCancelResponseErrorDetails", EInvoiceCancelResponseErrorDetails, True)
                    cmd.SetParameter("EInvoiceProcessLog", EInvoiceProcessLog, True)
                    cmd.SetParameter("EInvoiceProcessBy", EInvoiceProcessBy, True)
                    cmd.SetParameter("EInvoiceProcessName", EInvoiceProcessName, True)
                    cmd.SetParameter("EInvoiceProcessStartDate", EInvoiceProcessStartDate)
                    cmd.SetParameter("EInvoiceProcessEndDate", EInvoiceProcessEndDate)
                    ' The return value is the ExecuteNonQueryCommand report, or False if opening,
                    ' binding or execution throws.
                    result = cmd.ExecuteNonQueryCommand(conn)
                    conn.Close()
                Catch ex As Exception
                    result = False
                End Try
            Catch ex As Exception

            End Try

            Return result
        End Using
    End Function

    ''' <summary>
    ''' Builds a link to the self-service portal that carries the document number, tenant ID and
    ''' configuration ID as one encrypted query value. The three values are joined as
    ''' "doc||tenant||config", for example "INV1||T1||C1", then encrypted by Encrypt_QRParam into
    ''' Base64 and URL-encoded. The result is appended as ?d=..., giving
    ''' "portalUrl?d=&lt;encoded&gt;". Reading it back takes the reverse steps: URL-decode, then
    ''' Decrypt_QRParam, then split on "||".
    ''' </summary>
    Public Shared Function DoConstructEInvoiceSEPSelfServiceUrl(ByVal paramEInvoiceSelfServicePortalUrl As String, ByVal paramDocumentNo As String,
                                                                ByVal paramEInvoiceSEPTenantID As String, ByVal paramEInvoiceSEPGalsaRoConfigurationID As String) As String
        Dim result As String = String.Empty

        'EINVOICE SELF SERVICE URL
        Dim EInvoiceSelfServicePortalUrlParamEncrypted As String = HttpUtility.UrlEncode(Encrypt_QRParam(String.Format("{0}||{1}||{2}", paramDocumentNo, paramEInvoiceSEPTenantID, paramEInvoiceSEPGalsaRoConfigurationID)))
        ' URL encoding is applied after Base64 because Base64 output can contain '+', '/' and '='.
        ' HttpUtility.UrlEncode turns these into %2b, %2f and %3d, so the value survives as a
        ' single query-string parameter. The portal URL is used as given, with "?d=" appended
        ' directly.
        Dim EInvoiceSelfServicePortalUrl = String.Format("{0}?d={1}", paramEInvoiceSelfServicePortalUrl, EInvoiceSelfServicePortalUrlParamEncrypted)

        ' The value returned is the built URL; no network call is made, so the method cannot fail
        ' on connectivity.
        Return EInvoiceSelfServicePortalUrl
    End Function


    ''' <summary>
    ''' The key and IV are shared by Encrypt_QRParam and Decrypt_QRParam, so the same literals must
    ''' be used wherever links are built and read. Each literal's UTF-8 byte count must be a valid
    ''' AES size, 16, 24 or 32 bytes for the key and exactly 16 for the IV; otherwise assigning
    ''' aes.Key or aes.IV throws when a method first runs.
    ''' </summary>
    Private Shared ReadOnly Key As Byte() = Encoding.UTF8.GetBytes("<AES_KEY_16BYTE>")
    ''' <summary>
    ''' The IV is fixed rather than generated per call, so encrypting the same text always produces
    ''' the same output; Decrypt_QRParam depends on this, because no IV travels with the ciphertext.
    ''' </summary>
    Private Shared ReadOnly IV As Byte() = Encoding.UTF8.GetBytes("<AES_IV_16_BYTE>")

    ''' <summary>
    ''' Encrypts text with AES using the shared Key and IV and returns Base64. Aes.Create defaults
    ''' to CBC mode with PKCS7 padding, so the ciphertext length is the next multiple of 16 bytes
    ''' strictly above the UTF-8 length. For example, a 12-byte string gives 16 bytes (24 Base64
    ''' characters), and a 16-byte string gives 32 bytes (44 characters). An empty string still
    ''' produces one padding block.
    ''' </summary>
    Public Shared Function Encrypt_QRParam(plainText As String) As String
        Using aes As Aes = Aes.Create()
            aes.Key = Key
            aes.IV = IV
            Dim encryptor As ICryptoTransform = aes.CreateEncryptor(aes.Key, aes.IV)
            Using ms As New MemoryStream()
                Using cs As New CryptoStream(ms, encryptor, CryptoStreamMode.Write)
                    ' StreamWriter writes UTF-8 by default, and Decrypt_QRParam's StreamReader
                    ' reads UTF-8 by default, so non-ASCII document numbers round-trip correctly.
                    Using sw As New StreamWriter(cs)
                        sw.Write(plainText)
                    End Using
                End Using
                ' ToArray is read only after the StreamWriter and CryptoStream Usings have closed.
                ' Disposing the CryptoStream is what flushes the final padded block, so reading
                ' the MemoryStream any earlier would return truncated ciphertext.
                Return Convert.ToBase64String(ms.ToArray())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Reverses Encrypt_QRParam with the same Key and IV and returns the original text. The input
    ''' must be plain Base64: a value taken from a link built by
    ''' DoConstructEInvoiceSEPSelfServiceUrl has to be URL-decoded first. Invalid Base64 throws
    ''' FormatException from Convert.FromBase64String, and data encrypted under another key or IV
    ''' normally fails padding removal with a CryptographicException; neither is caught here.
    ''' </summary>
    Public Shared Function Decrypt_QRParam(cipherText As String) As String
        Using aes As Aes = Aes.Create()
            aes.Key = Key
            aes.IV = IV
            Dim decryptor As ICryptoTransform = aes.CreateDecryptor(aes.Key, aes.IV)
            Using ms As New MemoryStream(Convert.FromBase64String(cipherText))
                Using cs As New CryptoStream(ms, decryptor, CryptoStreamMode.Read)
                    Using sr As New StreamReader(cs)
                        ' ReadToEnd pulls all decrypted bytes through the CryptoStream, which
                        ' strips the PKCS7 padding at the end, so the returned string has no
                        ' trailing padding bytes.
                        Return sr.ReadToEnd()
                    End Using
                End Using
            End Using
        End Using
    End Function

    'EINVOICE CLASS (ALL EINVOICE DOC HANDLE IS HERE)
    Public Shared Function GetEInvoiceTransaction_PendingSubmissionDocument(ByVal paramAcCompanyID As String, ByVal paramAcDbConnection As AcDBConnection) As DataTable
        ' Returns the transactions of one company that
        ' pfGetEInvoiceTransactionForPendingSubmission lists as pending submission, for a caller
        ' to work through. Errors are swallowed, so a failure looks the same as an empty queue:
        ' the empty table created here.
        Dim odt As New DataTable

        Using conn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                conn.Open()

                ' The company ID is the only filter passed; which statuses count as pending is
                ' decided by the procedure, not in this method.
                Dim cmd As New SymeTra("EXEC pfGetEInvoiceTransactionForPendingSubmission @AcCompanyID#s ")
                cmd.SetParameter("AcCompanyID", paramAcCompanyID, True)
                odt = cmd.ExecuteDataTable(conn)
                conn.Close()
            Catch ex As Exception

            End Try

            Return odt
        End Using
    End Function

    Public Shared Function GetEInvoiceTransaction_ConsolidateInvoice_PendingSubmissionDocument(ByVal paramAcCompanyID As String, ByVal paramAcDbConnection As AcDBConnection) As DataTable
        ' Consolidate-invoice counterpart of the pending-submission reader, calling
        ' pfGetEInvoiceTransactionConsolidateInvoiceForPendingSubmission for one company. Failures
        ' are swallowed and return the empty table.
        Dim odt As New DataTable

        Using conn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                conn.Open()

                Dim cmd As New SymeTra("EXEC pfGetEInvoiceTransactionConsolidateInvoiceForPendingSubmission @AcCompanyID#s ")
                cmd.SetParameter("AcCompanyID", paramAcCompanyID, True)
                odt = cmd.ExecuteDataTable(conn)
                conn.Close()
            Catch ex As Exception

            End Try

            Return odt
        End Using
    End Function

    Public Shared Function GetEInvoiceTransaction_UpdateSubmissionExpired(ByVal paramAcCompanyID As String, ByVal paramSubmissionExpiredDays As Integer, ByVal paramAcDbConnection As AcDBConnection) As Boolean
        ' Asks pfGetEInvoiceTransaction_UpdateSubmissionExpired to update expired submissions for
        ' one company, passing the number of days as an Integer bound to an #n placeholder. The
        ' expiry rule itself lives in the procedure. Returns False if opening or execution throws,
        ' otherwise the ExecuteNonQueryCommand result.
        Dim result As Boolean = False

        Using conn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                conn.Open()

                Dim cmd As New SymeTra("EXEC pfGetEInvoiceTransaction_UpdateSubmissionExpired @AcCompanyID#s, @SubmissionExpiredDays#n ")
                cmd.SetParameter("AcCompanyID", paramAcCompanyID, True)
                ' The day count is passed as given; this method neither rejects zero or negative
                ' values nor applies a default.
                cmd.SetParameter("SubmissionExpiredDays", paramSubmissionExpiredDays)
                result = cmd.ExecuteNonQueryCommand(conn)
                conn.Close()
            Catch ex As Exception

            End Try

            Return result
        End Using
    End Function

    Public Shared Function GetEInvoiceTransaction_ConsolidatedInvoice_UpdateSubmissionExpired(ByVal paramAcCompanyID As String, ByVal paramAcDbConnection As AcDBConnection) As Boolean
        ' Expiry update for consolidated invoices that calls
        ' pfGetEInvoiceTransactionForPendingSubmission_UpdateSubmissionExpired with the company ID
        ' only. Unlike the transaction version, it passes no day count, so any threshold comes
        ' from the procedure. Failures return False.
        Dim result As Boolean = False

        Using conn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                conn.Open()

                Dim cmd As New SymeTra("EXEC pfGetEInvoiceTransactionForPendingSubmission_UpdateSubmissionExpired @AcCompanyID#s ")
                cmd.SetParameter("AcCompanyID", paramAcCompanyID, True)
                result = cmd.ExecuteNonQueryCommand(conn)
                conn.Close()
            Catch ex As Exception

            End Try

            Return result
        End Using
    End Function

    Public Shared Function GetEInvoiceTransaction_ForInProgressAccepted(ByVal paramAcCompanyID As String, ByVal paramAcDbConnection As AcDBConnection) As DataTable
        ' Returns one company's transactions that pfGetEInvoiceTransactionForInProgressAccepted
        ' lists, for a caller to follow up on. Errors are swallowed, so an empty table can mean
        ' none found or a failed query.
        Dim odt As New DataTable

        Using conn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                conn.Open()

                Dim cmd As New SymeTra("EXEC pfGetEInvoiceTransactionForInProgressAccepted @AcCompanyID#s ")
                cmd.SetParameter("AcCompanyID", paramAcCompanyID, True)
                odt = cmd.ExecuteDataTable(conn)
                conn.Close()
            Catch ex As Exception

            End Try

            Return odt
        End Using
    End Function

    Public Shared Function GetEInvoiceTransaction_ConsolidateInvoice_ForInProgressAccepted(ByVal paramAcCompanyID As String, ByVal paramAcDbConnection As AcDBConnection) As DataTable
        ' Consolidate-invoice counterpart of the in-progress reader, calling
        ' pfGetEInvoiceTransactionConsolidateInvoiceForInProgressAccepted for one company. It uses
        ' the same rule: an empty table on any failure, and the procedure's rows otherwise.
        Dim odt As New DataTable

        Using conn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                conn.Open()

                Dim cmd As New SymeTra("EXEC pfGetEInvoiceTransactionConsolidateInvoiceForInProgressAccepted @AcCompanyID#s ")
                cmd.SetParameter("AcCompanyID", paramAcCompanyID, True)
                odt = cmd.ExecuteDataTable(conn)
                conn.Close()
            Catch ex As Exception

            End Try

            Return odt
        End Using
    End Function

End Class
