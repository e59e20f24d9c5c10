''' <summary>
''' Copies customer ship-to address rows from the parent database into the local database in two
''' phases. DoSyncData first calls the base DoSyncData, then reads rows through a select procedure
''' on the parent connection into a DataTable. It then writes each row through an add-or-update
''' procedure on the local connection while advancing the progress bar. A failure in either phase
''' sets SyncStatus to Failed and appends the message to SyncErrorLog instead of throwing.
''' </summary>
Public Class SyncAcCusShipToAddress
    Inherits SmartSyncBase

    Public Overrides Sub RunProcess(paramAcDBConnection As AcDBConnection, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)
    End Sub

    Sub New()
        ' The ship-to sync uses the same Customer sync ID as the customer sync, not an ID of its
        ' own.
        AcClientSocketSyncID = AcClientSocketSyncIDEnum.Customer
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim dtSource As New DataTable

        Dim SqlConnection1 As New SqlClient.SqlConnection(myDBConnection.ParentDBConnectionString)
        Try
            SqlConnection1.Open()

            ' Which rows come back is decided by the procedure, from the sub-company ID, a fixed
            ' IsUpdateOnly of "Y" and the value GetLastSyncDateByType returns; the timeout is in
            ' seconds.
            Using SqlDataAdapter1 As New SqlClient.SqlDataAdapter("pfSyncIMSAcCusShipToAddressSelect", SqlConnection1)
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
            ' The error is recorded rather than thrown, so execution still reaches the write phase
            ' with whatever dtSource holds.
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            SqlConnection1.Close()
        End Try

        Dim SqlConnection2 As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Try
            SetProgressText("Sync Customer Shipping Address...")
            Dim iPos As Integer = 0
            ' With 40 rows, the text runs from [1 / 40] to [40 / 40] and the bar's Position ends
            ' at its Maximum of 40.
            Dim iMax As Integer = dtSource.Rows.Count
            Me.pbarMaster.Properties.Maximum = iMax
            Me.pbarMaster.Position = 0

            SqlConnection2.Open()

            For Each R As DataRow In dtSource.Rows

                iPos += 1
                SetProgressText($"Sync Customer Shipping Address [{iPos.ToString } / {iMax.ToString }]...")
                Me.pbarMaster.Position += 1
                ' DoEvents lets pending window messages, such as repainting the progress text, run
                ' between rows.
                Application.DoEvents()

                Using SqlCommand1 As New SqlClient.SqlCommand("pfSyncIMSAcCusShipToAddressAddNewUpdateExists", SqlConnection2)
                    SqlCommand1.CommandType = CommandType.StoredProcedure
                    SqlCommand1.CommandTimeout = 600

                    With SqlCommand1.Parameters
                        .AddWithValue("AcCusShipToAddressID", R.Item("AcCusShipToAddressID").ToString)
                        .AddWithValue("AcCustomerID", R.Item("AcCustomerID").ToString)
                        .AddWithValue("ItemDisplaySeq", R.Item("ItemDisplaySeq").ToString)
                        .AddWithValue("ShipToAddress1", R.Item("ShipToAddress1").ToString)
                        .AddWithValue("ShipToAddress2", R.Item("ShipToAddress2").ToString)
                        .AddWithValue("ShipToAddress3", R.Item("ShipToAddress3").ToString)
                        .AddWithValue("ShipToAddress4", R.Item("ShipToAddress4").ToString)
                        .AddWithValue("ShipToPhone1", R.Item("ShipToPhone1").ToString)
                        .AddWithValue("ShipToPhone2", R.Item("ShipToPhone2").ToString)
                        .AddWithValue("ShipToFax", R.Item("ShipToFax").ToString)
                        .AddWithValue("ShipToContact1", R.Item("ShipToContact1").ToString)
                        .AddWithValue("ShipToContact2", R.Item("ShipToContact2").ToString)
                        .AddWithValue("ShipToAttention", R.Item("ShipToAttention").ToString)
                        .AddWithValue("CreateBy", R.Item("CreateBy").ToString)
                        ' Convert.ToDateTime and Convert.ToInt32 throw on DBNull, so a null date
                        ' or Stamp ends the loop through the catch, while null text columns become
                        ' empty strings.
                        .AddWithValue("CreateDate", Convert.ToDateTime(R.Item("CreateDate")))
                        .AddWithValue("EditBy", R.Item("EditBy").ToString)
                        .AddWithValue("EditDate", Convert.ToDateTime(R.Item("EditDate")))
                        .AddWithValue("Stamp", Convert.ToInt32(R.Item("Stamp")))
                    End With
                    SqlCommand1.ExecuteNonQuery()
                End Using

            Next

        Catch ex As Exception
            ' The catch is outside the loop, so a failing row skips every row after it, and rows
            ' already written are not rolled back here.
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            SqlConnection2.Close()
        End Try

    End Sub


End Class
