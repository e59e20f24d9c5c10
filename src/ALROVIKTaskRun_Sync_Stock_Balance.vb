' Copies stock closing balances from the parent database into the local one. It reads this task's
' last sync date for the current project, then builds a text batch of one "INSERT INTO #Location"
' statement per local AcLocation ID. Both are passed to pfALROVIK_AcStockClosingSelect on the
' parent connection. Each returned row is then written locally through
' pfALROVIK_IntegrateStockClosingAddNewUpdateExists, and pfRecalculateStockBalance runs once when
' any rows came back. A failing row is logged and skipped; any other failure ends the run. Both
' paths set SyncStatus to Failed, and both connections are closed in Finally.
Imports System.Data.SqlClient

Public Class ALROVIKTaskRun_Sync_Stock_Balance
    Inherits ALROVIKTaskBase

    Dim myConnection As SqlConnection = New SqlConnection()
    Dim myParentConnection As SqlConnection = New SqlConnection()
    ''' <summary>
    ''' Converted from a string literal at construction; this value is used whenever the task row
    ''' lookup returns no rows.
    ''' </summary>
    Dim LastSyncDate As DateTime = "1900-01-01"

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    Public Sub New()
        MyBase.New()
        AcALROVIKTaskMID = ALROVIKTaskEnum.ALROVIK_STOCK_BALANCE_INTEGRATION
    End Sub
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim strValueList As String

        Try
            lblProgress.Text = "Synchronizing balance..."
            pbarMaster.Position = 0
            Application.DoEvents()

            myConnection = New SqlConnection(myDBConnection.DBConnectionString)
            myConnection.Open()

            'Get last sync date
            Using dt As New DataTable
                Using da As New SqlDataAdapter("SELECT LastSyncDate FROM AcALROVIKProjectTaskAs WHERE AcALROVIKTaskMID='ALROVIK_STOCK_BALANCE_INTEGRATION' AND AcALROVIKProjectMID = @AcALROVIKProjectMID", myConnection)
                    da.SelectCommand.CommandType = CommandType.Text
                    da.SelectCommand.CommandTimeout = 10 * 60
                    da.SelectCommand.Parameters.Add("@AcALROVIKProjectMID", SqlDbType.NVarChar).Value = AcALROVIKProjectMID
                    da.Fill(dt)
                End Using
                If dt.Rows.Count > 0 Then
                    ' Only the first row's first column is read; a DBNull here makes CDate throw,
                    ' which the outer Catch turns into a failed run.
                    LastSyncDate = CDate(dt.Rows(0).Item(0))
                End If
            End Using

            'Filter Location
            strValueList = String.Empty
            Using dt As New DataTable
                If myConnection.State <> ConnectionState.Open Then
                    myConnection.Open()
                End If

                Using da As New SqlDataAdapter("Select AcLocationID From AcLocation", myConnection)
                    da.SelectCommand.CommandType = CommandType.Text
                    da.SelectCommand.CommandTimeout = 10 * 60
                    da.Fill(dt)
                End Using

                For Each dr As DataRow In dt.Rows
                    ' Single quotes in IDs are doubled so each ID stays one SQL literal. For
                    ' example, IDs A and O'K give "INSERT INTO #Location SELECT 'A';INSERT INTO
                    ' #Location SELECT 'O''K';". With no locations, the filter is an empty string.
                    strValueList = strValueList & "INSERT INTO #Location SELECT " & "'" & CType(dr.Item(0).ToString, String).Replace("'", "''") & "'" & ";"
                Next
            End Using

            myParentConnection = New SqlConnection(myDBConnection.ParentDBConnectionString)
            myParentConnection.Open()

            Using dt As New DataTable
                Using da As New SqlDataAdapter("pfALROVIK_AcStockClosingSelect", myParentConnection)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.CommandTimeout = 10 * 60
                    ' The whole location batch travels as one NVarChar parameter value.
                    da.SelectCommand.Parameters.Add("@FilterValue", SqlDbType.NVarChar).Value = strValueList
                    da.SelectCommand.Parameters.Add("@LastSyncDate", SqlDbType.DateTime).Value = LastSyncDate
                    da.Fill(dt)
                End Using

                If myConnection.State <> ConnectionState.Open Then
                    myConnection.Open()
                End If

                ' The bar's maximum equals the row count, so the per-row increment ends exactly at
                ' full.
                pbarMaster.Properties.Maximum = dt.Rows.Count
                pbarMaster.Position = 0

                Dim RecCount As Integer = dt.Rows.Count
                Dim RecLoop As Integer = 0

                For Each dr As DataRow In dt.Rows

                    RecLoop = RecLoop + 1
                    lblProgress.Text = "Synchronizing balance..." & RecLoop.ToString & " of " & RecCount.ToString
                    pbarMaster.Position += 1
                    Application.DoEvents()

                    ' A per-row Try keeps one bad row from stopping the rest of the balances.
                    Try
                        Dim CmdICSyncInsert As New SqlCommand("pfALROVIK_IntegrateStockClosingAddNewUpdateExists", myConnection) With {
                            .CommandType = CommandType.StoredProcedure,
                            .CommandTimeout = 10 * 60
                        }
                        CmdICSyncInsert.Parameters.Add("ItemCode", SqlDbType.NVarChar).Value = FormatCSVDelimeter(dr("ItemCode").ToString)
                        CmdICSyncInsert.Parameters.Add("Outlet", SqlDbType.NVarChar).Value = FormatCSVDelimeter(dr("Outlet").ToString)
                        ' The numeric text is normalised first; SqlClient converts it to Decimal
                        ' on execute, so text that cannot convert fails only this row.
                        CmdICSyncInsert.Parameters.Add("ItemQuantity", SqlDbType.Decimal).Value = FormatCSVNumeric(dr("ItemQuantity").ToString)
                        ' A DBNull DocumentDate makes this cast throw, and the row is logged as
                        ' failed.
                        CmdICSyncInsert.Parameters.Add("DocumentDate", SqlDbType.Date).Value = CType(dr("DocumentDate"), Date)
                        CmdICSyncInsert.ExecuteNonQuery()

                    Catch ex As Exception
                        lblProgress.Text = String.Format("Failed to sync balance. {0}", ex.Message)
                        DoAddLog(lblProgress.Text)
                        SyncErrorLog.AppendLine(lblProgress.Text)
                        SyncStatus = SyncStatusEnum.Failed
                    End Try
                Next

                'Run recalculate stock balance SP
                If dt.Rows.Count > 0 Then
                    Try
                        Dim CmdICSyncInsert As New SqlCommand("pfRecalculateStockBalance", myConnection) With {
                            .CommandType = CommandType.StoredProcedure,
                            .CommandTimeout = 10 * 60
                        }
                        CmdICSyncInsert.ExecuteNonQuery()

                    Catch ex As Exception
                        lblProgress.Text = String.Format("Failed to calculate balance. {0}", ex.Message)
                        DoAddLog(lblProgress.Text)
                        SyncErrorLog.AppendLine(lblProgress.Text)
                        SyncStatus = SyncStatusEnum.Failed
                    End Try
                End If
            End Using
        Catch ex As Exception
            lblProgress.Text = String.Format("Failed to sync balance. {0}", ex.Message)
            DoAddLog(lblProgress.Text)
            SyncErrorLog.AppendLine(lblProgress.Text)
            SyncStatus = SyncStatusEnum.Failed
        Finally
            myConnection.Close()
            myParentConnection.Close()
        End Try
    End Sub

#Region "Functions"
    ''' <summary>
    ''' Turns the "**#" marker back into a comma and trims the ends, e.g. " A**#B " becomes "A,B".
    ''' </summary>
    Private Function FormatCSVDelimeter(strValue As String) As String
        strValue = CType(strValue, String).Replace("**#", ",")
        Return strValue.Trim
    End Function
    ''' <summary>
    ''' The empty check comes first so Chars(0) never indexes an empty string. Empty becomes "0" and
    ''' ".5" becomes "0.5"; anything else, such as "-.5", is returned unchanged.
    ''' </summary>
    Private Function FormatCSVNumeric(strValue As String) As String
        If strValue.ToString = String.Empty Then
            strValue = "0"
        ElseIf strValue.Chars(0).ToString = "." Then
            strValue = "0" & strValue
        End If
        Return strValue
    End Function
    ''' <summary>
    ''' Keeps the text before the first hyphen, then applies the delimiter cleanup, e.g. "AB**#C-12"
    ''' gives "AB,C".
    ''' </summary>
    Private Function FormatCSVSubstring(strValue As String) As String
        Dim strRecord() As String = CType(strValue, String).Split("-")
        Return FormatCSVDelimeter(strRecord(0))
    End Function
#End Region

End Class
