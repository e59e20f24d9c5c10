' Runs SQL against one SQL Server database whose connection string is fixed when the object is
' built. Each public method opens its own connection, runs a single command with a one-hour
' timeout, and closes the connection before returning. Most methods execute caller-built SQL and
' discard any result. Two run a fixed stored-procedure call with no input, and DoDatatable returns
' query rows in a DataTable. Every method returns a Boolean and, on any exception, writes the
' message into the ByRef error string instead of throwing. The class enforces no order between
' calls.
Imports System.Data.SqlClient
Public Class SmartXilnexDataManager
#Region "Variable Declaration"
    ''' <summary>
    ''' Set once by the constructor and read by every method to open a fresh connection, so no
    ''' connection object lives between calls.
    ''' </summary>
    Private FDBConnectionString As String
    Private Const BATCH_COMMIT_COUNT As Integer = 5000
    ''' <summary>
    ''' Applied as SqlCommand.CommandTimeout, which is in seconds, so 3600 gives each command one
    ''' hour; a longer run raises an exception that the catch turns into a False result.
    ''' </summary>
    Private Const COMMAND_TIME_OUT As Integer = 3600
#End Region

#Region "Control Method"
    ''' <summary>
    ''' The string is not checked here, so an empty or malformed value only surfaces later, when a
    ''' method's Open fails inside its Try and returns False with the message.
    ''' </summary>
    Sub New(paramDBConnectionString As String)
        Me.FDBConnectionString = paramDBConnectionString
    End Sub
#End Region

#Region "Database Save"
    ''' <summary>
    ''' Executes caller-supplied SQL text and returns True only if ExecuteNonQuery finishes without
    ''' an exception. On success paramErrorLog is left untouched, so a caller reusing the same
    ''' variable should clear it first.
    ''' </summary>
    Public Function DoSaveToDatabase_AcXilnexStockBrand(paramQuery As String, ByRef paramErrorLog As String) As Boolean
        Dim bResult As Boolean = False
        Dim oSQLConnect As SqlConnection

        oSQLConnect = New SqlConnection(FDBConnectionString)
        Using oSQLConnect
            Try
                ' Open sits inside the Try, so a failure to connect is reported through
                ' paramErrorLog like a failure of the SQL itself.
                oSQLConnect.Open()

                Using oSQLcommand As New SqlCommand(paramQuery, oSQLConnect)
                    oSQLcommand.CommandType = CommandType.Text
                    oSQLcommand.CommandTimeout = COMMAND_TIME_OUT
                    ' The affected-row count is discarded, so a statement that changes zero rows
                    ' still counts as success.
                    oSQLcommand.ExecuteNonQuery()
                End Using

                bResult = True
            Catch ex As Exception
                ' Only the message is kept; the exception type and stack are dropped, and the
                ' exception never reaches the caller.
                paramErrorLog = ex.Message
                bResult = False
            Finally
                ' Runs on both the success and the failure path; the enclosing Using then disposes
                ' the connection as well.
                oSQLConnect.Close()
            End Try
        End Using

        Return bResult
    End Function

    ''' <summary>
    ''' Same open, execute, close sequence and the same error reporting as the stock-brand method;
    ''' only the method name differs.
    ''' </summary>
    Public Function DoSaveToDatabase_AcXilnexStockCategory(paramQuery As String, ByRef paramErrorLog As String) As Boolean
        Dim bResult As Boolean = False
        Dim oSQLConnect As SqlConnection

        oSQLConnect = New SqlConnection(FDBConnectionString)
        Using oSQLConnect
            Try
                oSQLConnect.Open()

                Using oSQLcommand As New SqlCommand(paramQuery, oSQLConnect)
                    oSQLcommand.CommandType = CommandType.Text
                    oSQLcommand.CommandTimeout = COMMAND_TIME_OUT
                    oSQLcommand.ExecuteNonQuery()
                End Using

                bResult = True
            Catch ex As Exception
                paramErrorLog = ex.Message
                bResult = False
            Finally
                oSQLConnect.Close()
            End Try
        End Using

        Return bResult
    End Function
    ''' <summary>
    ''' Identical in behaviour to the other caller-SQL save methods: one statement batch, one
    ''' connection, True or False with the message.
    ''' </summary>
    Public Function DoSaveToDatabase_AcXilnexStockDivision(paramQuery As String, ByRef paramErrorLog As String) As Boolean
        Dim bResult As Boolean = False
        Dim oSQLConnect As SqlConnection

        oSQLConnect = New SqlConnection(FDBConnectionString)
        Using oSQLConnect
            Try
                oSQLConnect.Open()

                Using oSQLcommand As New SqlCommand(paramQuery, oSQLConnect)
                    oSQLcommand.CommandType = CommandType.Text
                    oSQLcommand.CommandTimeout = COMMAND_TIME_OUT
                    oSQLcommand.ExecuteNonQuery()
                End Using

                bResult = True
            Catch ex As Exception
                paramErrorLog = ex.Message
                bResult = False
            Finally
                oSQLConnect.Close()
            End Try
        End Using

        Return bResult
    End Function
    ''' <summary>
    ''' Identical in behaviour to the other caller-SQL save methods.
    ''' </summary>
    Public Function DoSaveToDatabase_AcXilnexStockType(paramQuery As String, ByRef paramErrorLog As String) As Boolean
        Dim bResult As Boolean = False
        Dim oSQLConnect As SqlConnection

        oSQLConnect = New SqlConnection(FDBConnectionString)
        Using oSQLConnect
            Try
                oSQLConnect.Open()

                Using oSQLcommand As New SqlCommand(paramQuery, oSQLConnect)
                    oSQLcommand.CommandType = CommandType.Text
                    oSQLcommand.CommandTimeout = COMMAND_TIME_OUT
                    oSQLcommand.ExecuteNonQuery()
                End Using

                bResult = True
            Catch ex As Exception
                paramErrorLog = ex.Message
                bResult = False
            Finally
                oSQLConnect.Close()
            End Try
        End Using

        Return bResult
    End Function
    ''' <summary>
    ''' Identical in behaviour to the other caller-SQL save methods.
    ''' </summary>
    Public Function DoSaveToDatabase_AcXilnexOutlet(paramQuery As String, ByRef paramErrorLog As String) As Boolean
        Dim bResult As Boolean = False
        Dim oSQLConnect As SqlConnection

        oSQLConnect = New SqlConnection(FDBConnectionString)
        Using oSQLConnect
            Try
                oSQLConnect.Open()

                Using oSQLcommand As New SqlCommand(paramQuery, oSQLConnect)
                    oSQLcommand.CommandType = CommandType.Text
                    oSQLcommand.CommandTimeout = COMMAND_TIME_OUT
                    oSQLcommand.ExecuteNonQuery()
                End Using

                bResult = True
            Catch ex As Exception
                paramErrorLog = ex.Message
                bResult = False
            Finally
                oSQLConnect.Close()
            End Try
        End Using

        Return bResult
    End Function
    ''' <summary>
    ''' Takes no SQL from the caller and always runs the same stored-procedure call. The call works
    ''' on whatever data is already in the database when it is invoked.
    ''' </summary>
    Public Function DoSaveToDatabase_Apply_AcXilnexOutlet(ByRef paramErrorLog As String) As Boolean
        Dim bResult As Boolean = False
        Dim oSQLConnect As SqlConnection
        Dim sQuery As String

        ' Because CommandType stays Text, the procedure is invoked through an EXEC batch rather
        ' than by setting the command to a procedure name, and no parameters are passed.
        sQuery = "EXEC pfAcXilnexOutlet_GenerateAcLocation"

        oSQLConnect = New SqlConnection(FDBConnectionString)
        Using oSQLConnect
            Try
                oSQLConnect.Open()

                Using oSQLcommand As New SqlCommand(sQuery, oSQLConnect)
                    oSQLcommand.CommandType = CommandType.Text
                    oSQLcommand.CommandTimeout = COMMAND_TIME_OUT
                    oSQLcommand.ExecuteNonQuery()
                End Using

                bResult = True
            Catch ex As Exception
                paramErrorLog = ex.Message
                bResult = False
            Finally
                oSQLConnect.Close()
            End Try
        End Using

        Return bResult
    End Function
    ''' <summary>
    ''' Identical in behaviour to the other caller-SQL save methods.
    ''' </summary>
    Public Function DoSaveToDatabase_AcXilnexStockBarcode(paramQuery As String, ByRef paramErrorLog As String) As Boolean
        Dim bResult As Boolean = False
        Dim oSQLConnect As SqlConnection

        oSQLConnect = New SqlConnection(FDBConnectionString)
        Using oSQLConnect
            Try
                oSQLConnect.Open()

                Using oSQLcommand As New SqlCommand(paramQuery, oSQLConnect)
                    oSQLcommand.CommandType = CommandType.Text
                    oSQLcommand.CommandTimeout = COMMAND_TIME_OUT
                    oSQLcommand.ExecuteNonQuery()
                End Using

                bResult = True
            Catch ex As Exception
                paramErrorLog = ex.Message
                bResult = False
            Finally
                oSQLConnect.Close()
            End Try
        End Using

        Return bResult
    End Function
    ''' <summary>
    ''' Like the outlet apply method, this runs one fixed stored-procedure call with no caller input
    ''' and reports only success or the error message.
    ''' </summary>
    Public Function DoSaveToDatabase_Apply_XilnexStock(ByRef paramErrorLog As String) As Boolean
        Dim bResult As Boolean = False
        Dim oSQLConnect As SqlConnection
        Dim sQuery As String

        sQuery = "EXEC pfImportXilnexStock_AcStockCompanyAddNewUpdateExists"

        oSQLConnect = New SqlConnection(FDBConnectionString)
        Using oSQLConnect
            Try
                oSQLConnect.Open()

                Using oSQLcommand As New SqlCommand(sQuery, oSQLConnect)
                    oSQLcommand.CommandType = CommandType.Text
                    oSQLcommand.CommandTimeout = COMMAND_TIME_OUT
                    oSQLcommand.ExecuteNonQuery()
                End Using

                bResult = True
            Catch ex As Exception
                paramErrorLog = ex.Message
                bResult = False
            Finally
                oSQLConnect.Close()
            End Try
        End Using

        Return bResult
    End Function
    ''' <summary>
    ''' General-purpose form of the save methods for any statement that returns no rows to the
    ''' caller.
    ''' </summary>
    Public Function DoExecuteNonQuery(paramQuery As String, ByRef paramErrorLog As String) As Boolean
        Dim bResult As Boolean = False
        Dim oSQLConnect As SqlConnection

        oSQLConnect = New SqlConnection(FDBConnectionString)
        Using oSQLConnect
            Try
                oSQLConnect.Open()

                Using oSQLcommand As New SqlCommand(paramQuery, oSQLConnect)
                    oSQLcommand.CommandType = CommandType.Text
                    oSQLcommand.CommandTimeout = COMMAND_TIME_OUT
                    oSQLcommand.ExecuteNonQuery()
                End Using

                bResult = True
            Catch ex As Exception
                paramErrorLog = ex.Message
                bResult = False
            Finally
                oSQLConnect.Close()
            End Try
        End Using

        Return bResult
    End Function
    ''' <summary>
    ''' Runs a query and hands its rows back through the ByRef paramResult. If an exception occurs
    ''' before the assignment, paramResult keeps whatever the caller passed in, so the Boolean must
    ''' be checked before the table is used.
    ''' </summary>
    Public Function DoDatatable(paramQuery As String, ByRef paramResult As DataTable, ByRef paramErrorLog As String) As Boolean
        Dim bResult As Boolean = False
        Dim oSQLConnect As SqlConnection

        oSQLConnect = New SqlConnection(FDBConnectionString)
        Using oSQLConnect
            Try
                oSQLConnect.Open()

                Using oSQLcommand As New SqlCommand(paramQuery, oSQLConnect)
                    oSQLcommand.CommandType = CommandType.Text
                    oSQLcommand.CommandTimeout = COMMAND_TIME_OUT
                    Using oDataAdapter As New SqlDataAdapter(oSQLcommand)
                        Using oDataTable As New DataTable
                            ' The connection is already open, so Fill uses it as is. A query that
                            ' matches no rows still returns True, with zero rows in the table.
                            oDataAdapter.Fill(oDataTable)
                            ' paramResult is set to the same table that Fill loaded; no copy is
                            ' made here.
                            paramResult = oDataTable
                        End Using
                    End Using
                End Using

                bResult = True
            Catch ex As Exception
                paramErrorLog = ex.Message
                bResult = False
            Finally
                oSQLConnect.Close()
            End Try
        End Using

        Return bResult
    End Function
#End Region
End Class
