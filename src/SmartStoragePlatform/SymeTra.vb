' Wraps a ValbeRo command object so that each execution opens its own SQL Server connection from
' SspDatabase.ConnectionString and closes it afterwards. Parameters pass straight through to the
' wrapped command, and no connection exists until an Execute method runs.
Imports System.Data.SqlClient

Namespace SmartStoragePlatform

    Public Class SymeTra

        ''' <summary>
        ''' The Global prefix is required because inside this namespace a plain SymeTra
        ''' resolves to this wrapper class.
        ''' </summary>
        Private ReadOnly FCommand As Global.ValbeRo.SymeTra

        Public Sub New(paramSQL As String)
            FCommand = New Global.ValbeRo.SymeTra(paramSQL)
        End Sub

        Public Sub SetParameter(paramName As String, paramValue As Object)
            FCommand.SetParameter(paramName, paramValue)
        End Sub

        Public Function ExecuteDataTable() As DataTable
            Dim result As DataTable
            ' The Using block disposes the connection even if the query throws, so no connection
            ' outlives a single call.
            Using conn As New SqlConnection(SspDatabase.ConnectionString)
                conn.Open()
                result = FCommand.ExecuteDataTable(conn)
            End Using
            Return result
        End Function

        Public Function ExecuteNonQueryCommand() As Boolean
            Dim result As Boolean
            Using conn As New SqlConnection(SspDatabase.ConnectionString)
                conn.Open()
                result = FCommand.ExecuteNonQueryCommand(conn)
            End Using
            Return result
        End Function

    End Class

End Namespace
