' Copies salesman records, including contact, address, status and commission fields, from the
' parent database into the local database. After the base step, DoSyncData loads rows from a
' parent stored procedure filtered by sub-company ID and the last sync date. It then opens a local
' connection and runs one write procedure per row, updating the progress text and bar each time.
' Any exception in the read or write phase sets SyncStatus to Failed and appends its message to
' SyncErrorLog. Execution continues to the write phase even when the read failed.
Imports DevExpress.Office.Utils
Imports FlexCel.Core
Imports FlexCel.XlsAdapter
Imports Newtonsoft.Json.Linq
Imports BoostApiSDK
Imports DevExpress.XtraEditors
Imports System.IO.Compression

Public Class SyncAcSalesman
    Inherits SmartSyncBase

    ''' <summary>
    ''' Only forwards to the base implementation.
    ''' </summary>
    Public Overrides Sub RunProcess(paramAcDBConnection As AcDBConnection, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)

    End Sub

    Public Sub New()
        ' The constructor sets only the salesman sync ID.
        AcClientSocketSyncID = AcClientSocketSyncIDEnum.AcSalesman
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim dt As New DataTable()
        Dim myParentDBConn As New SqlClient.SqlConnection(myDBConnection.ParentDBConnectionString)
        Try
            myParentDBConn.Open()
            Using adapter As New SqlClient.SqlDataAdapter("pfSyncIMSAcSalesmanSelect", myParentDBConn)
                adapter.SelectCommand.CommandType = CommandType.StoredProcedure
                adapter.SelectCommand.CommandTimeout = 600
                With adapter.SelectCommand.Parameters
                    .AddWithValue("AcClientSocketID", myDBConnection.AcClientSocketSubCompID)
                    ' The flag goes as the string "Y".
                    .AddWithValue("IsUpdateOnly", "Y")
                    .AddWithValue("LastSyncDate", GetLastSyncDateByType())
                End With
                ' Fill adds the result columns; a later row lookup by a missing column name throws
                ' inside the write loop.
                adapter.Fill(dt)
            End Using

        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            ' dt may be empty or partial after this, and the write phase still runs on it.
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            myParentDBConn.Close()
        End Try

        Dim myDBConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Try
            SetProgressText("Sync Salesman...")
            Dim c As Integer = 0
            ' With 5 fetched rows, the bar maximum is 5 and each pass adds one, reaching 5 after
            ' the last row.
            Dim m As Integer = dt.Rows.Count

            pbarMaster.Properties.Maximum = m
            pbarMaster.Position = 0

            myDBConn.Open()

            For Each row As DataRow In dt.Rows
                c += 1
                SetProgressText(String.Format("Sync Salesman [{0} / {1}]...", c.ToString, m.ToString))

                pbarMaster.Position += 1
                ' Keeps the form responsive while each row is written synchronously.
                Application.DoEvents()

                Using cmd As New SqlClient.SqlCommand("pfSyncIMSAcSalesmanAddNewUpdateExists", myDBConn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandTimeout = 600

                    With cmd.Parameters
                        ' Each text field goes through ToString, so DBNull becomes an empty string
                        ' rather than a SQL null.
                        .AddWithValue("AcSalesmanID", row("AcSalesmanID").ToString)
                        .AddWithValue("AcSalesmanName", row("AcSalesmanName").ToString)
                        .AddWithValue("AcSalesmanGroupID", row("AcSalesmanGroupID").ToString)
                        .AddWithValue("SmPhoneNumber", row("SmPhoneNumber").ToString)
                        .AddWithValue("SmEmail", row("SmEmail").ToString)
                        .AddWithValue("SmCountry", row("SmCountry").ToString)
                        .AddWithValue("SmRegion", row("SmRegion").ToString)
                        .AddWithValue("SmCity", row("SmCity").ToString)
                        .AddWithValue("SmPostalCode", row("SmPostalCode").ToString)
                        .AddWithValue("SmAddress", row("SmAddress").ToString)
                        .AddWithValue("SmNotes", row("SmNotes").ToString)
                        .AddWithValue("CreateBy", row("CreateBy").ToString)
                        ' DBNull here makes Convert.ToDateTime throw, ending the loop at this row.
                        .AddWithValue("CreateDate", Convert.ToDateTime(row("CreateDate")))
                        .AddWithValue("EditBy", row("EditBy").ToString)
                        .AddWithValue("EditDate", Convert.ToDateTime(row("EditDate")))
                        ' Stamp is passed as text, unlike the integer conversion used for other
                        ' types' stamps.
                        .AddWithValue("Stamp", row("Stamp").ToString)
                        ' Active is sent as whatever text the column holds.
                        .AddWithValue("Active", row("Active").ToString)
                        ' Convert.ToDecimal throws on DBNull, so every row needs a commission
                        ' value; a value such as 2.5 is passed as the decimal 2.5.
                        .AddWithValue("CommissionPercentage", Convert.ToDecimal(row("CommissionPercentage")))
                    End With
                    cmd.ExecuteNonQuery()
                End Using
            Next
        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            ' Rows written before the failure are kept, since no transaction spans the loop.
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            ' Runs on every path, including when Open itself failed.
            myDBConn.Close()
        End Try

    End Sub

End Class
