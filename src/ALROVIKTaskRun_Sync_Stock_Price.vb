' Copies stock price rows from the parent database into the local database, limited to rows after
' the task's last sync date and to the local locations. DoSyncData first reads LastSyncDate and
' every AcLocation ID over the local connection. It passes both to a select procedure on the
' parent connection. It then sends each row's item, outlet and six price columns to an
' add-or-update procedure on the local connection. A failing row is logged and marks the run
' Failed, but the loop goes on. A setup failure ends the run. Both connections are closed at the
' end.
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


Public Class ALROVIKTaskRun_Sync_Stock_Price
    Inherits ALROVIKTaskBase

    ''' <summary>
    ''' These are class fields, so the Finally block can reach them. They start as unopened
    ''' instances, so Close works even if an error comes before they are replaced.
    ''' </summary>
    Dim myConnection As New SqlConnection
    Dim myParentConnection As New SqlConnection

    ''' <summary>
    ''' This string is converted to a Date. It is used as the filter when no task row exists for
    ''' this project.
    ''' </summary>
    Dim LastSyncDate As Date = "1900-01-01"

    Public Sub New()
        MyBase.New()
        Me.AcALROVIKTaskMID = ALROVIKTaskEnum.ALROVIK_STOCK_PRICE_INTEGRATION
    End Sub

    Public Overrides Sub RunProcess(ByVal paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Try
            ' 4.Then Run : pfALROVIK_IntegrateStockLocationAddNewUpdateExists
            lblProgress.Text = "Synchronizing price..."
            pbarMaster.Position = 0
            ' Repaints the label and bar before the long queries block the form.
            Application.DoEvents()
            myConnection = New SqlConnection(myDBConnection.DBConnectionString)
            myConnection.Open()
            Using dtTemp As New DataTable
                Using da As New SqlDataAdapter("SELECT LastSyncDate FROM AcALROVIKProjectTaskAs WHERE AcALROVIKTaskMID='ALROVIK_STOCK_PRICE_INTEGRATION' AND AcALROVIKProjectMID = @AcALROVIKProjectMID", myConnection)
                    da.SelectCommand.CommandType = CommandType.Text
                    da.SelectCommand.CommandTimeout = 600
                    da.SelectCommand.Parameters.Add("@AcALROVIKProjectMID", SqlDbType.NVarChar).Value = AcALROVIKProjectMID.ToString
                    da.Fill(dtTemp)
                End Using
                ' If no row is found, LastSyncDate keeps its current value: the field default, or
                ' the date from an earlier run of this instance.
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
                    ' Each location ID becomes its own INSERT into #Location, with single quotes
                    ' doubled so the ID stays a literal. For example, "O'K" becomes SELECT 'O''K'.
                    ' The whole script goes to the parent procedure as @FilterValue.
                    strLocationList &= "INSERT INTO #Location SELECT '" & Row.Item(0).ToString.Replace("'", "''") & "';"
                Next
            End Using

            myParentConnection = New SqlConnection(myDBConnection.ParentDBConnectionString)
            myParentConnection.Open()

            ' The filled table holds the parent rows to integrate. Each row must have ItemCode,
            ' Outlet and the price columns read below. A missing column throws inside the per-row
            ' Try.
            Using dt As New DataTable
                Using da As New SqlDataAdapter("pfALROVIK_AcStockLocationSelect", myParentConnection)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.CommandTimeout = 600
                    da.SelectCommand.Parameters.Add("@FilterValue", SqlDbType.NVarChar).Value = strLocationList
                    da.SelectCommand.Parameters.Add("@LastSyncDate", SqlDbType.DateTime).Value = LastSyncDate
                    da.Fill(dt)
                End Using
                ' Makes sure the local connection is open before the integration loop writes to
                ' it.
                If myConnection.State <> ConnectionState.Open Then
                    myConnection.Open()
                End If
                pbarMaster.Properties.Maximum = dt.Rows.Count
                pbarMaster.Position = 0
                Dim intCurrCount As Integer = dt.Rows.Count
                Dim intIncrement As Integer = 0
                For Each dr As DataRow In dt.Rows
                    intIncrement += 1
                    lblProgress.Text = "Synchronizing price..." & intIncrement.ToString & " of " & intCurrCount.ToString
                    pbarMaster.Position += 1
                    Application.DoEvents()

                    ' Each row has its own Try, so one rejected row is logged and the remaining
                    ' rows still run.
                    Try
                        Dim sqlCmd As New SqlCommand("pfALROVIK_IntegrateStockLocationAddNewUpdateExists", myConnection)
                        sqlCmd.CommandType = CommandType.StoredProcedure
                        sqlCmd.CommandTimeout = 600

                        ' Item and outlet codes may carry "**#" for a comma. This is decoded and
                        ' trimmed before the lookup.
                        sqlCmd.Parameters.Add("ItemCode", SqlDbType.NVarChar).Value = FormatCSVDelimeter(dr("ItemCode").ToString)
                        sqlCmd.Parameters.Add("Outlet", SqlDbType.NVarChar).Value = FormatCSVDelimeter(dr("Outlet").ToString)
                        ' Each price goes in as text. Empty becomes "0", and ".5" becomes "0.5".
                        ' SqlClient converts it to Decimal when the command runs, and text that
                        ' cannot convert fails only this row.
                        sqlCmd.Parameters.Add("Price1", SqlDbType.Decimal).Value = FormatCSVNumeric(dr("Price1").ToString)
                        sqlCmd.Parameters.Add("Price3", SqlDbType.Decimal).Value = FormatCSVNumeric(dr("Price3").ToString)
                        sqlCmd.Parameters.Add("Price4", SqlDbType.Decimal).Value = FormatCSVNumeric(dr("Price4").ToString)
                        sqlCmd.Parameters.Add("Price5", SqlDbType.Decimal).Value = FormatCSVNumeric(dr("Price5").ToString)
                        sqlCmd.Parameters.Add("Price6", SqlDbType.Decimal).Value = FormatCSVNumeric(dr("Price6").ToString)
                        sqlCmd.Parameters.Add("Price7", SqlDbType.Decimal).Value = FormatCSVNumeric(dr("Price7").ToString)

                        sqlCmd.ExecuteNonQuery()
                    Catch ex As Exception
                        lblProgress.Text = $"Failed to sync price. {ex.Message}"
                        DoAddLog(lblProgress.Text)
                        SyncErrorLog.AppendLine(lblProgress.Text)
                        SyncStatus = ALROVIKTaskBase.SyncStatusEnum.Failed
                    End Try
                Next
            End Using

        Catch ex As Exception
            ' Reached when a setup step fails: the sync date read, the location read, or the
            ' parent fetch. Nothing is integrated then.
            lblProgress.Text = $"Failed to sync price. {ex.Message}"
            DoAddLog(lblProgress.Text)
            SyncErrorLog.AppendLine(lblProgress.Text)
            SyncStatus = ALROVIKTaskBase.SyncStatusEnum.Failed
        Finally
            ' Close does nothing harmful on a connection that was never opened, so this is fine at
            ' any failure point.
            myConnection.Close()
            myParentConnection.Close()
        End Try


    End Sub

    ''' <summary>
    ''' Reverses the comma encoding. Every "**#" becomes ",", and then spaces are trimmed, so "
    ''' 10**#20 " gives "10,20".
    ''' </summary>
    Private Function FormatCSVDelimeter(ByVal strValue As String) As String
        'will convert **# into ,
        strValue = strValue.ToString.Replace("**#", ",")

        Return strValue.Trim
    End Function

    ''' <summary>
    ''' Pads values that start with a dot, so ".25" gives "0.25". Empty text gives "0". The empty
    ''' check comes first, so Chars(0) never reads an empty string.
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
    ''' Splits on "-" and cleans only the first part. For example, "P01-X" gives "P01", and "P01"
    ''' stays "P01".
    ''' </summary>
    Private Function FormatCSVSubstring(ByVal strValue As String) As String
        Dim strRetVAl() As String = strValue.ToString.Split("-")
        Return FormatCSVDelimeter(strRetVAl(0))
    End Function


End Class
