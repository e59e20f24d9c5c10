' Copies stock movement rows from the parent database into the local database, limited to rows
' after the task's last sync date and to the local locations. DoSyncData first reads LastSyncDate
' and every AcLocation ID over the local connection. It passes both to a select procedure on the
' parent connection. It then sends each returned row, cleaned by the CSV helpers, to an
' add-or-update procedure on the local connection. A failing row is logged and marks the run
' Failed, but the loop goes on. A failure before the loop ends the whole run. Both connections are
' closed at the end.
Imports System.Data.SqlClient
Imports FlexCel.Core
Imports FlexCel.Pdf
Imports FlexCel.Render
Imports FlexCel.Report
Imports FlexCel.XlsAdapter
Imports DevExpress.Data
Imports DevExpress.Utils
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraEditors
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraSpreadsheet.Export.Xls
Imports System.Data.OleDb


Public Class ALROVIKTaskRun_Sync_Stock_Movement
    Inherits ALROVIKTaskBase

    ''' <summary>
    ''' These are fields, not locals, so the Finally block can close both. They start as unopened
    ''' instances, so Close still works if an error happens before they are replaced.
    ''' </summary>
    Dim myConnection As New SqlConnection
    Dim myParentConnection As New SqlConnection

    ''' <summary>
    ''' VB converts this string to a Date. It stays the filter value when the task table has no row
    ''' for this project.
    ''' </summary>
    Dim LastSyncDate As Date = "1900-01-01"

    Public Sub New()
        MyBase.New()
        Me.AcALROVIKTaskMID = ALROVIKTaskEnum.ALROVIK_STOCK_MOVEMENT_INTEGRATION
    End Sub

    Public Overrides Sub RunProcess(ByVal paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Try
            lblProgress.Text = "Synchronizing movement..."
            pbarMaster.Position = 0
            ' Lets the form repaint the label and bar before the blocking queries start.
            Application.DoEvents()
            myConnection = New SqlConnection(myDBConnection.DBConnectionString)
            myConnection.Open()
            Using dtTemp As New DataTable
                Using da As New SqlDataAdapter("SELECT LastSyncDate FROM AcALROVIKProjectTaskAs WHERE AcALROVIKTaskMID='ALROVIK_STOCK_MOVEMENT_INTEGRATION' AND AcALROVIKProjectMID = @AcALROVIKProjectMID", myConnection)
                    da.SelectCommand.CommandType = CommandType.Text
                    da.SelectCommand.CommandTimeout = 600
                    da.SelectCommand.Parameters.Add("@AcALROVIKProjectMID", SqlDbType.NVarChar).Value = AcALROVIKProjectMID.ToString
                    da.Fill(dtTemp)
                End Using
                ' With no matching row, LastSyncDate keeps its current value: the field default,
                ' or the date read by an earlier run of this instance.
                If dtTemp.Rows.Count > 0 Then
                    LastSyncDate = dtTemp.Rows(0)(0)
                End If
            End Using
            Dim strLocationList As String = String.Empty

            Using dtTemp As New DataTable
                If myConnection.State <> ConnectionState.Open Then
                    myConnection.Open()
                End If
                Using da As New SqlDataAdapter("Select AcLocationID From AcLocation", myConnection)
                    da.SelectCommand.CommandType = CommandType.Text
                    da.SelectCommand.CommandTimeout = 600
                    da.Fill(dtTemp)
                End Using

                For Each Row As DataRow In dtTemp.Rows
                    ' Builds one SQL script for the parent procedure. For example, IDs A01 and O'K
                    ' give "INSERT INTO #Location SELECT 'A01';INSERT INTO #Location SELECT
                    ' 'O''K';". The quote is doubled so the ID stays a string literal. No
                    ' locations gives an empty string.
                    strLocationList &= "INSERT INTO #Location SELECT '" & Row.Item(0).ToString.Replace("'", "''") & "';"
                Next
            End Using

            myParentConnection = New SqlConnection(myDBConnection.ParentDBConnectionString)
            myParentConnection.Open()

            Using dt As New DataTable
                Using da As New SqlDataAdapter("pfALROVIK_AcStockMovementSelect", myParentConnection)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.CommandTimeout = 600
                    da.SelectCommand.Parameters.Add("@FilterValue", SqlDbType.NVarChar).Value = strLocationList
                    da.SelectCommand.Parameters.Add("@LastSyncDate", SqlDbType.DateTime).Value = LastSyncDate
                    da.Fill(dt)
                End Using
                If myConnection.State <> ConnectionState.Open Then
                    myConnection.Open()
                End If
                ' The maximum is set to the row count, so one step per row fills the bar exactly.
                pbarMaster.Properties.Maximum = dt.Rows.Count
                pbarMaster.Position = 0
                Dim intCurrCount As Integer = dt.Rows.Count
                Dim intIncrement As Integer = 0
                For Each dr As DataRow In dt.Rows
                    intIncrement += 1
                    lblProgress.Text = "Synchronizing movement..." & intIncrement.ToString & " of " & intCurrCount.ToString
                    pbarMaster.Position += 1
                    Application.DoEvents()

                    ' The per-row Try stops one bad row from ending the run. The status still
                    ' becomes Failed.
                    Try
                        Dim sqlCmd As New SqlCommand("pfALROVIK_IntegrateStockMovementAddNewUpdateExists", myConnection)
                        sqlCmd.CommandType = CommandType.StoredProcedure
                        sqlCmd.CommandTimeout = 600

                        sqlCmd.Parameters.Add("ItemCode", SqlDbType.NVarChar).Value = FormatCSVDelimeter(dr("ItemCode").ToString)
                        sqlCmd.Parameters.Add("Outlet", SqlDbType.NVarChar).Value = FormatCSVDelimeter(dr("Outlet").ToString)
                        ' The quantity goes in as text, and SqlClient converts it to Decimal when
                        ' the command runs. A value that cannot convert fails only this row.
                        sqlCmd.Parameters.Add("ItemQuantity", SqlDbType.Decimal).Value = FormatCSVNumeric(dr("ItemQuantity").ToString)
                        sqlCmd.Parameters.Add("DocumentDate", SqlDbType.Date).Value = dr("DocumentDate")

                        sqlCmd.ExecuteNonQuery()
                    Catch ex As Exception
                        lblProgress.Text = $"Failed to sync movement. {ex.Message}"
                        DoAddLog(lblProgress.Text)
                        SyncErrorLog.AppendLine(lblProgress.Text)
                        SyncStatus = ALROVIKTaskBase.SyncStatusEnum.Failed
                    End Try
                Next
            End Using

        Catch ex As Exception
            ' Reached when reading the sync date, the locations or the parent rows fails. No rows
            ' are then integrated.
            lblProgress.Text = $"Failed to sync movement. {ex.Message}"
            DoAddLog(lblProgress.Text)
            SyncErrorLog.AppendLine(lblProgress.Text)
            SyncStatus = ALROVIKTaskBase.SyncStatusEnum.Failed
        Finally
            ' Closing a connection that was never opened is allowed, so this is fine whichever
            ' step failed.
            myConnection.Close()
            myParentConnection.Close()
        End Try


    End Sub

    ''' <summary>
    ''' Turns every "**#" back into a comma, then trims. For example, " A**#B " gives "A,B".
    ''' </summary>
    Private Function FormatCSVDelimeter(ByVal strValue As String) As String
        'will convert **# into ,
        strValue = strValue.ToString.Replace("**#", ",")

        Return strValue.Trim
    End Function

    ''' <summary>
    ''' Examples: "" gives "0", ".75" gives "0.75", and "12" or "-.5" pass through unchanged. The
    ''' empty case is checked first, so Chars(0) always has a character to read.
    ''' </summary>
    Private Function FormatCSVNumeric(ByVal strValue As String) As String
        If strValue.ToString = String.Empty Then
            strValue = "0"
        Else
            If strValue.Chars(0).ToString = "." Then
                strValue = "0" & strValue
            End If
        End If
        Return strValue
    End Function

    ''' <summary>
    ''' Keeps the text before the first "-" and cleans it. For example, "ABC-01**#2" gives "ABC",
    ''' and a value with no dash is cleaned whole.
    ''' </summary>
    Private Function FormatCSVSubstring(ByVal strValue As String) As String
        Dim strRetVAl() As String = strValue.ToString.Split("-")
        Return FormatCSVDelimeter(strRetVAl(0))
    End Function


End Class
