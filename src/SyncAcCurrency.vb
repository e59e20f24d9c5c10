''' <summary>
''' Copies currency records from the parent database into the database behind DBConnectionString.
''' DoSyncData first fills dtHeader from the parent's select procedure. It then opens a second
''' connection and sends each row to an add-or-update procedure, advancing the progress label and
''' bar once per row. A failure in either phase sets SyncStatus to Failed and appends the message to
''' SyncErrorLog instead of throwing. The constructor tags the instance with the currency sync ID,
''' and RunProcess adds nothing to the base call.
''' </summary>
Public Class SyncAcCurrency
    Inherits SmartSyncBase

    Public Overrides Sub RunProcess(paramAcDBConnection As AcDBConnection, paramSyncTriggerMethod As SmartSyncBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        MyBase.New()
        Me.AcClientSocketSyncID = AcClientSocketSyncIDEnum.AcCurrency
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim dtHeader As New DataTable

        Dim conn As New SqlClient.SqlConnection(myDBConnection.ParentDBConnectionString)
        Try
            conn.Open()
            Using ad As New SqlClient.SqlDataAdapter("pfSyncIMSAcCurrencySelect", conn)
                ad.SelectCommand.CommandType = CommandType.StoredProcedure
                ad.SelectCommand.CommandTimeout = 600
                With ad.SelectCommand.Parameters
                    .AddWithValue("AcClientSocketID", Me.myDBConnection.AcClientSocketSubCompID)
                    ' IsUpdateOnly is always "Y" here, so this class never sends any other value
                    ' for this flag.
                    .AddWithValue("IsUpdateOnly", "Y")
                    .AddWithValue("LastSyncDate", Me.GetLastSyncDateByType)
                End With
                ad.Fill(dtHeader)
            End Using
        Catch ex As Exception
            ' A failed read leaves dtHeader empty, so the write phase still opens its connection
            ' but loops zero times.
            Me.SyncStatus = SmartSyncBase.SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            conn.Close()
        End Try

        Dim otherConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Try
            Me.SetProgressText("Sync Currency...")
            Dim iSeq As Integer = 0
            Dim maxMaster As Integer = dtHeader.Rows.Count
            pbarMaster.Properties.Maximum = maxMaster
            pbarMaster.Position = 0

            otherConn.Open()
            For Each dr1 As DataRow In dtHeader.Rows
                iSeq += 1
                ' iSeq rises before the label is set, so 3 rows show [1 / 3] through [3 / 3], and
                ' Position ends at Maximum.
                Me.SetProgressText($"Sync Currency [{iSeq.ToString} / {maxMaster.ToString}]...")
                pbarMaster.Position += 1
                Application.DoEvents()

                Using comm As New SqlClient.SqlCommand("pfSyncIMSAcCurrencyAddNewUpdateExists", otherConn)
                    comm.CommandType = CommandType.StoredProcedure
                    comm.CommandTimeout = 600
                    With comm.Parameters
                        .AddWithValue("AcCurrencyID", dr1("AcCurrencyID").ToString)
                        .AddWithValue("AcCurrencyDesc", dr1("AcCurrencyDesc").ToString)
                        .AddWithValue("CurrencySymbol", dr1("CurrencySymbol").ToString)
                        .AddWithValue("CreateBy", dr1("CreateBy").ToString)
                        .AddWithValue("CreateDate", Convert.ToDateTime(dr1("CreateDate")))
                        .AddWithValue("EditBy", dr1("EditBy").ToString)
                        ' A null EditDate fails the conversion with a cast error, and the loop
                        ' stops.
                        .AddWithValue("EditDate", Convert.ToDateTime(dr1("EditDate")))
                        ' Stamp is sent as text here, while the other classes in this set convert
                        ' their Stamp to Int32.
                        .AddWithValue("Stamp", dr1("Stamp").ToString)
                        .AddWithValue("CurrencyRate", Convert.ToDecimal(dr1("CurrencyRate")))
                    End With
                    ' No transaction is opened in this method, so if a row fails, earlier rows
                    ' stay written and later rows are skipped.
                    comm.ExecuteNonQuery()
                End Using
            Next

        Catch ex As Exception
            Me.SyncStatus = SmartSyncBase.SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            otherConn.Close()
        End Try
    End Sub

End Class
