''' <summary>
''' Copies card package rows from the parent database into the local database in two phases.
''' DoSyncData first calls the base DoSyncData, then fills a DataTable through a select procedure on
''' the parent connection. It then opens the local connection and runs an add-or-update procedure
''' once per row while moving the progress bar. Errors in either phase set SyncStatus to Failed and
''' append the message to SyncErrorLog instead of being thrown.
''' </summary>
Public Class SyncAcINCardPackage
    Inherits SmartSyncBase

    Public Overrides Sub RunProcess(paramAcDBConnection As AcDBConnection, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)
    End Sub

    Sub New()
        AcClientSocketSyncID = AcClientSocketSyncIDEnum.AcINCardPackage
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim dtSource As New DataTable

        Dim SqlConnection1 As New SqlClient.SqlConnection(myDBConnection.ParentDBConnectionString)
        Try
            SqlConnection1.Open()

            ' The procedure decides which rows come back from the sub-company ID, the fixed
            ' IsUpdateOnly of "Y" and the value from GetLastSyncDateByType.
            Using SqlDataAdapter1 As New SqlClient.SqlDataAdapter("pfSyncIMSAcINCardPackageSelect", SqlConnection1)
                SqlDataAdapter1.SelectCommand.CommandType = CommandType.StoredProcedure
                SqlDataAdapter1.SelectCommand.CommandTimeout = 600

                With SqlDataAdapter1.SelectCommand.Parameters
                    .AddWithValue("AcClientSocketID", myDBConnection.AcClientSocketSubCompID)
                    .AddWithValue("IsUpdateOnly", "Y")
                    .AddWithValue("LastSyncDate", Me.GetLastSyncDateByType)
                End With

                SqlDataAdapter1.Fill(dtSource)
            End Using

        Catch ex As Exception
            ' The error is recorded rather than thrown, so the write phase still runs with
            ' whatever dtSource holds.
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            SqlConnection1.Close()
        End Try

        Dim SqlConnection2 As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Try
            SetProgressText("Sync INCard Package...")
            Dim iPos As Integer = 0
            ' With 15 rows, the progress text runs from [1 / 15] to [15 / 15], matching the bar's
            ' Maximum.
            Dim iMax As Integer = dtSource.Rows.Count
            Me.pbarMaster.Properties.Maximum = iMax
            Me.pbarMaster.Position = 0

            SqlConnection2.Open()

            For Each R As DataRow In dtSource.Rows

                iPos += 1
                SetProgressText($"Sync INCard Package [{iPos.ToString } / {iMax.ToString }]...")
                Me.pbarMaster.Position += 1
                Application.DoEvents()

                ' Each row gets its own command on the shared local connection, and no transaction
                ' is opened here.
                Using SqlCommand1 As New SqlClient.SqlCommand("pfSyncIMSAcINCardPackageAddNewUpdateExists", SqlConnection2)
                    SqlCommand1.CommandType = CommandType.StoredProcedure
                    SqlCommand1.CommandTimeout = 600

                    With SqlCommand1.Parameters
                        .AddWithValue("AcINCardPackageID", R.Item("AcINCardPackageID").ToString)
                        .AddWithValue("AcINCardPackageDesc", R.Item("AcINCardPackageDesc").ToString)
                        .AddWithValue("PackageCode", R.Item("PackageCode").ToString)
                        ' The image is passed as the raw column object, not through ToString, so
                        ' its own type is kept and a DBNull goes as a database null.
                        .AddWithValue("PackageImage", R.Item("PackageImage"))
                        .AddWithValue("CardType", R.Item("CardType").ToString)
                        .AddWithValue("MemberLevel", R.Item("MemberLevel").ToString)
                        .AddWithValue("PriceLevel", R.Item("PriceLevel").ToString)
                        .AddWithValue("DiscountLevel", R.Item("DiscountLevel").ToString)
                        .AddWithValue("StampEnable", R.Item("StampEnable").ToString)
                        .AddWithValue("CreateBy", R.Item("CreateBy").ToString)
                        ' Convert.ToDateTime and Convert.ToInt32 throw on DBNull, so these three
                        ' columns must be present.
                        .AddWithValue("CreateDate", Convert.ToDateTime(R.Item("CreateDate")))
                        .AddWithValue("EditBy", R.Item("EditBy").ToString)
                        .AddWithValue("EditDate", Convert.ToDateTime(R.Item("EditDate")))
                        .AddWithValue("Stamp", Convert.ToInt32(R.Item("Stamp")))
                    End With
                    SqlCommand1.ExecuteNonQuery()
                End Using

            Next

        Catch ex As Exception
            ' The catch sits outside the loop, so the first failing row skips all later rows while
            ' earlier ones stay written.
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            SqlConnection2.Close()
        End Try

    End Sub


End Class
