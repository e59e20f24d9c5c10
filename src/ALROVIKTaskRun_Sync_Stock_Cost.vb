' Copies item costs from the parent database into the local one. It takes this task's last sync
' date for the project and a batch of "INSERT INTO #Location" statements, one per local location
' ID. Both go to pfALROVIK_AcStockCostSelect on the parent connection. Each returned row is then
' written locally with pfALROVIK_IntegrateStockCostAddNewUpdateExists. Unlike the balance sync, no
' recalculation step follows. Row failures are logged and skipped, while other failures end the
' run; either sets SyncStatus to Failed, and both connections are closed in Finally.
Imports System.Data.SqlClient

Public Class ALROVIKTaskRun_Sync_Stock_Cost
    Inherits ALROVIKTaskBase

    Dim myConnection As SqlConnection = New SqlConnection()
    Dim myParentConnection As SqlConnection = New SqlConnection()
    ''' <summary>
    ''' Used as the sync date when no task row exists for this project.
    ''' </summary>
    Dim LastSyncDate As DateTime = "1900-01-01"

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    Public Sub New()
        MyBase.New()
        ' Identifies this task to the base class as the stock cost integration.
        AcALROVIKTaskMID = ALROVIKTaskEnum.ALROVIK_STOCK_COST_INTEGRATION
    End Sub
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim strValueList As String

        Try
            lblProgress.Text = "Synchronizing cost..."
            pbarMaster.Position = 0
            Application.DoEvents()

            myConnection = New SqlConnection(myDBConnection.DBConnectionString)
            myConnection.Open()

            'Get last sync date
            Using dt As New DataTable
                Using da As New SqlDataAdapter("SELECT LastSyncDate FROM AcALROVIKProjectTaskAs WHERE AcALROVIKTaskMID='ALROVIK_STOCK_COST_INTEGRATION' AND AcALROVIKProjectMID = @AcALROVIKProjectMID", myConnection)
                    da.SelectCommand.CommandType = CommandType.Text
                    da.SelectCommand.CommandTimeout = 10 * 60
                    da.SelectCommand.Parameters.Add("@AcALROVIKProjectMID", SqlDbType.NVarChar).Value = AcALROVIKProjectMID
                    da.Fill(dt)
                End Using
                If dt.Rows.Count > 0 Then
                    ' A DBNull in the first column makes CDate throw and fails the whole run
                    ' through the outer Catch.
                    LastSyncDate = CDate(dt.Rows(0).Item(0))
                End If
            End Using

            'Filter Location
            strValueList = String.Empty
            Using dt As New DataTable
                ' Reopens the local connection if it is no longer open before the location query.
                If myConnection.State <> ConnectionState.Open Then
                    myConnection.Open()
                End If

                Using da As New SqlDataAdapter("Select AcLocationID From AcLocation", myConnection)
                    da.SelectCommand.CommandType = CommandType.Text
                    da.SelectCommand.CommandTimeout = 10 * 60
                    da.Fill(dt)
                End Using

                For Each dr As DataRow In dt.Rows
                    ' Quotes in each ID are doubled so it stays one SQL literal, e.g. O'K becomes
                    ' 'O''K'; no locations leave the filter empty.
                    strValueList = strValueList & "INSERT INTO #Location SELECT " & "'" & CType(dr.Item(0).ToString, String).Replace("'", "''") & "'" & ";"
                Next
            End Using

            myParentConnection = New SqlConnection(myDBConnection.ParentDBConnectionString)
            myParentConnection.Open()

            Using dt As New DataTable
                Using da As New SqlDataAdapter("pfALROVIK_AcStockCostSelect", myParentConnection)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.CommandTimeout = 10 * 60
                    da.SelectCommand.Parameters.Add("@FilterValue", SqlDbType.NVarChar).Value = strValueList
                    da.SelectCommand.Parameters.Add("@LastSyncDate", SqlDbType.DateTime).Value = LastSyncDate
                    da.Fill(dt)
                End Using

                ' The local connection must be open before the per-row integration calls below.
                If myConnection.State <> ConnectionState.Open Then
                    myConnection.Open()
                End If

                pbarMaster.Properties.Maximum = dt.Rows.Count
                pbarMaster.Position = 0

                Dim RecCount As Integer = dt.Rows.Count
                Dim RecLoop As Integer = 0

                For Each dr As DataRow In dt.Rows

                    RecLoop = RecLoop + 1
                    lblProgress.Text = "Synchronizing cost..." & RecLoop.ToString & " of " & RecCount.ToString
                    pbarMaster.Position += 1
                    Application.DoEvents()

                    ' A per-row Try lets the remaining costs sync after one row fails.
                    Try
                        Dim CmdICSyncInsert As New SqlCommand("pfALROVIK_IntegrateStockCostAddNewUpdateExists", myConnection) With {
                            .CommandType = CommandType.StoredProcedure,
                            .CommandTimeout = 10 * 60
                        }
                        CmdICSyncInsert.Parameters.Add("ItemCode", SqlDbType.NVarChar).Value = FormatCSVDelimeter(dr("ItemCode").ToString)
                        ' Empty cost text becomes "0" and ".25" becomes "0.25" before SqlClient
                        ' converts it to Decimal on execute; unconvertible text fails only this
                        ' row.
                        CmdICSyncInsert.Parameters.Add("ItemCost", SqlDbType.Decimal).Value = FormatCSVNumeric(dr("ItemCost").ToString)
                        CmdICSyncInsert.ExecuteNonQuery()

                    Catch ex As Exception
                        lblProgress.Text = String.Format("Failed to sync cost. {0}", ex.Message)
                        DoAddLog(lblProgress.Text)
                        SyncErrorLog.AppendLine(lblProgress.Text)
                        SyncStatus = SyncStatusEnum.Failed
                    End Try
                Next
            End Using

        Catch ex As Exception
            lblProgress.Text = String.Format("Failed to sync cost. {0}", ex.Message)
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
    ''' Restores commas from the "**#" marker and trims spaces.
    ''' </summary>
    Private Function FormatCSVDelimeter(strValue As String) As String
        strValue = CType(strValue, String).Replace("**#", ",")
        Return strValue.Trim
    End Function
    ''' <summary>
    ''' Checks for empty text before reading Chars(0), so an empty value never raises an index
    ''' error.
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
    ''' Returns the cleaned text before the first hyphen, or the whole cleaned value when there is
    ''' no hyphen.
    ''' </summary>
    Private Function FormatCSVSubstring(strValue As String) As String
        Dim strRecord() As String = CType(strValue, String).Split("-")
        Return FormatCSVDelimeter(strRecord(0))
    End Function
#End Region

End Class
