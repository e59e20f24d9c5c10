' Copies four kinds of master records (card packages, member income codes, customers and customer
' ship-to addresses) from the parent database into the local database. Each class follows the same
' two phases inside its DoSyncData override, after the base DoSyncData has run. First it reads
' changed rows from the parent through a select stored procedure into a DataTable. Then it opens
' the local connection and calls an add-or-update stored procedure once per row, updating the
' shared progress bar and text as it goes. Errors in either phase are caught, set SyncStatus to
' Failed and are appended to SyncErrorLog rather than rethrown. The shared state comes from
' SmartSyncBase: myDBConnection, pbarMaster, SyncStatus and SyncErrorLog.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Frmwk.SmartAccLibrary.SmartLoginV2
''' <summary>
''' Syncs card package rows. It is tagged with the AcINCardPackage sync ID so the base class can
''' tell this sync type apart.
''' </summary>
Public Class SyncAcINCardPackage
    Inherits SmartSyncBase

    ''' <summary>
    ''' Passes both arguments to the base implementation unchanged, so a run behaves exactly as
    ''' SmartSyncBase defines it.
    ''' </summary>
    Public Overrides Sub RunProcess(ByVal paramAcDBConnection As AcDBConnection, paramSyncTriggerMethod As SmartSyncBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)
    End Sub
    Public Sub New()
        ' Set in the constructor, so the ID is already in place before RunProcess is called on the
        ' instance.
        AcClientSocketSyncID = AcClientSocketSyncIDEnum.AcINCardPackage
    End Sub

    Protected Overrides Sub DoSyncData()
        ' The base step runs before any connection is opened here.
        MyBase.DoSyncData()

        ' Holds the rows between the read phase and the write phase. If the read fails, it keeps
        ' only the rows read before the failure, often none, so the write loop may run zero times.
        Dim dtSyncImpl As New DataTable
        ' Reads come from the parent database. Writes go to the local DBConnectionString opened
        ' below.
        Dim ConSAAC As New SqlClient.SqlConnection(myDBConnection.ParentDBConnectionString)
        Try
            ConSAAC.Open()

            'Run SP to sync staging data from SAAC
            Using CommandSAAC As New SqlClient.SqlDataAdapter("pfSyncIMSAcINCardPackageSelect", ConSAAC)
                CommandSAAC.SelectCommand.CommandType = CommandType.StoredProcedure
                ' 600 seconds, so each select may run for up to ten minutes before it times out.
                CommandSAAC.SelectCommand.CommandTimeout = 600
                With CommandSAAC.SelectCommand.Parameters
                    .AddWithValue("AcClientSocketID", myDBConnection.AcClientSocketSubCompID)
                    ' The flag is sent as the text "Y". Together with LastSyncDate, it asks the
                    ' procedure for changed rows only, not a full copy.
                    .AddWithValue("IsUpdateOnly", "Y")
                    .AddWithValue("LastSyncDate", GetLastSyncDateByType())
                End With
                ' The connection was opened explicitly, so Fill leaves it open afterwards. The
                ' Finally block is what closes it.
                CommandSAAC.Fill(dtSyncImpl)
            End Using

        Catch ex As Exception
            ' The failure is recorded but not rethrown, so the write phase below still runs over
            ' whatever dtSyncImpl holds.
            Me.SyncStatus = SyncStatusEnum.Failed
            Me.SyncErrorLog.AppendLine(ex.Message)
        Finally
            ' This runs on both success and failure. Close on a connection that never opened does
            ' nothing.
            ConSAAC.Close()
        End Try

        Dim Con As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Try
            SetProgressText("Sync INCard Package...")
            Dim curCount As Integer = 0
            Dim totalCount As Integer = dtSyncImpl.Rows.Count
            ' The maximum equals the row count, and Position is reset, so one increment per row
            ' fills the bar exactly. With zero rows, both stay at 0.
            pbarMaster.Properties.Maximum = totalCount
            pbarMaster.Position = 0

            Con.Open()
            For Each row As DataRow In dtSyncImpl.Rows

                curCount += 1
                ' With 3 rows, the text reads "[1 / 3]", then "[2 / 3]", then "[3 / 3]". The
                ' counter is incremented before the text is formatted, so it is 1-based.
                SetProgressText(String.Format("Sync INCard Package [{0} / {1}]...", curCount.ToString, totalCount.ToString))
                pbarMaster.Position += 1
                ' Lets pending window messages be processed so the form repaints during a loop
                ' that otherwise blocks the UI thread.
                Application.DoEvents()

                ' Each row gets a fresh command on the one open connection, with no transaction.
                ' Rows written before a failing row stay in the local database.
                Using cmd As New SqlClient.SqlCommand("pfSyncIMSAcINCardPackageAddNewUpdateExists", Con)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandTimeout = 600
                    With cmd.Parameters
                        ' ToString turns a DBNull column into an empty string, so text parameters
                        ' are never sent as SQL NULL.
                        .AddWithValue("AcINCardPackageID", row("AcINCardPackageID").ToString)
                        .AddWithValue("AcINCardPackageDesc", row("AcINCardPackageDesc").ToString)
                        .AddWithValue("PackageCode", row("PackageCode").ToString)
                        ' Passed without conversion, so the parameter type is inferred from
                        ' whatever object the column holds.
                        .AddWithValue("PackageImage", row("PackageImage"))
                        .AddWithValue("CardType", row("CardType").ToString)
                        .AddWithValue("MemberLevel", row("MemberLevel").ToString)
                        .AddWithValue("PriceLevel", row("PriceLevel").ToString)
                        .AddWithValue("DiscountLevel", row("DiscountLevel").ToString)
                        .AddWithValue("StampEnable", row("StampEnable").ToString)
                        .AddWithValue("CreateBy", row("CreateBy").ToString)
                        ' Convert.ToDateTime throws on DBNull. A row with no CreateDate or
                        ' EditDate ends the whole loop through the Catch below.
                        .AddWithValue("CreateDate", Convert.ToDateTime(row("CreateDate")))
                        .AddWithValue("EditBy", row("EditBy").ToString)
                        .AddWithValue("EditDate", Convert.ToDateTime(row("EditDate")))
                        ' Convert.ToInt32 also throws on DBNull, so Stamp must be present on every
                        ' row.
                        .AddWithValue("Stamp", Convert.ToInt32(row("Stamp")))
                    End With
                    cmd.ExecuteNonQuery()
                End Using
            Next

        Catch ex As Exception
            ' Any exception here stops the remaining rows. The count already written is not
            ' recorded, only the message.
            Me.SyncStatus = SyncStatusEnum.Failed
            Me.SyncErrorLog.AppendLine(ex.Message)
        Finally
            Con.Close()
        End Try

    End Sub

End Class
''' <summary>
''' Syncs member income code rows with the same read-then-write pattern. It sends only ID,
''' description and audit columns.
''' </summary>
Public Class SyncAcMemberIncome
    Inherits SmartSyncBase

    Public Overrides Sub RunProcess(ByVal paramAcDBConnection As AcDBConnection, paramSyncTriggerMethod As SmartSyncBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)
    End Sub
    Public Sub New()
        ' Gives this sync type its own ID, distinct from the card package sync.
        AcClientSocketSyncID = AcClientSocketSyncIDEnum.AcMemberIncome
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' An empty table after a failed read makes the loop below write nothing. The status is
        ' already Failed in that case.
        Dim dtSyncImpl As New DataTable
        Dim ConSAAC As New SqlClient.SqlConnection(myDBConnection.ParentDBConnectionString)
        Try
            ConSAAC.Open()

            'Run SP to sync staging data from SAAC
            Using CommandSAAC As New SqlClient.SqlDataAdapter("pfSyncIMSAcMemberIncomeSelect", ConSAAC)
                CommandSAAC.SelectCommand.CommandType = CommandType.StoredProcedure
                CommandSAAC.SelectCommand.CommandTimeout = 600
                With CommandSAAC.SelectCommand.Parameters
                    .AddWithValue("AcClientSocketID", myDBConnection.AcClientSocketSubCompID)
                    .AddWithValue("IsUpdateOnly", "Y")
                    ' The last sync date comes from the base class, so only rows changed since
                    ' then should be returned.
                    .AddWithValue("LastSyncDate", GetLastSyncDateByType())
                End With
                CommandSAAC.Fill(dtSyncImpl)
            End Using

        Catch ex As Exception
            Me.SyncStatus = SyncStatusEnum.Failed
            Me.SyncErrorLog.AppendLine(ex.Message)
        Finally
            ConSAAC.Close()
        End Try

        Dim Con As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Try
            SetProgressText("Sync Member Income...")
            Dim curCount As Integer = 0
            ' Fixed before the loop, so the displayed total does not change while rows are
            ' written.
            Dim totalCount As Integer = dtSyncImpl.Rows.Count
            pbarMaster.Properties.Maximum = totalCount
            pbarMaster.Position = 0

            Con.Open()
            For Each row As DataRow In dtSyncImpl.Rows

                curCount += 1
                SetProgressText(String.Format("Sync Member Income [{0} / {1}]...", curCount.ToString, totalCount.ToString))
                pbarMaster.Position += 1
                Application.DoEvents()

                ' The local procedure is called once per row. Whether it inserts or updates is
                ' decided inside the procedure, not here.
                Using cmd As New SqlClient.SqlCommand("pfSyncIMSAcMemberIncomeAddNewUpdateExists", Con)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandTimeout = 600
                    With cmd.Parameters
                        .AddWithValue("AcMemberIncomeID", row("AcMemberIncomeID").ToString)
                        .AddWithValue("AcMemberIncomeDesc", row("AcMemberIncomeDesc").ToString)
                        .AddWithValue("CreateBy", row("CreateBy").ToString)
                        ' A null date throws here and stops the loop, just as for card packages.
                        .AddWithValue("CreateDate", Convert.ToDateTime(row("CreateDate")))
                        .AddWithValue("EditBy", row("EditBy").ToString)
                        .AddWithValue("EditDate", Convert.ToDateTime(row("EditDate")))
                        .AddWithValue("Stamp", Convert.ToInt32(row("Stamp")))
                    End With
                    cmd.ExecuteNonQuery()
                End Using
            Next

        Catch ex As Exception
            ' Failures from both phases append to the same SyncErrorLog, so one run can log two
            ' messages.
            Me.SyncStatus = SyncStatusEnum.Failed
            Me.SyncErrorLog.AppendLine(ex.Message)
        Finally
            Con.Close()
        End Try

    End Sub

End Class

''' <summary>
''' Syncs customer rows. The select and insert procedure names can be replaced per connection, and
''' empty optional dates are mapped to fixed sentinel dates.
''' </summary>
Public Class SyncAcCustomer
    Inherits SmartSyncBase

    Public Overrides Sub RunProcess(ByVal paramAcDBConnection As AcDBConnection, paramSyncTriggerMethod As SmartSyncBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)
    End Sub
    Public Sub New()
        ' Uses the Customer sync ID, which the ship-to address sync below also sets.
        AcClientSocketSyncID = AcClientSocketSyncIDEnum.Customer
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim dtSyncImpl As New DataTable
        Dim ConSAAC As New SqlClient.SqlConnection(myDBConnection.ParentDBConnectionString)
        Try
            ConSAAC.Open()

            ' Chosen after the parent connection opens, so a failure reading these settings is
            ' caught and logged like a select failure.
            Dim strScript As String = String.Empty
            ' Only the exact text "Y" enables the custom procedure. Any other value, including
            ' "y", falls back to the default name.
            If myDBConnection.IsEnableCustomizeCustomerSelectScript = "Y" Then
                strScript = myDBConnection.CustomizeCustomerSelectScript
            Else
                strScript = "pfSyncIMSAcCustomerSelect"
            End If

            'Run SP to sync staging data from SAAC
            Using CommandSAAC As New SqlClient.SqlDataAdapter(strScript, ConSAAC)
                ' Because the command type is StoredProcedure, a custom value must be a procedure
                ' name, not SQL text.
                CommandSAAC.SelectCommand.CommandType = CommandType.StoredProcedure
                CommandSAAC.SelectCommand.CommandTimeout = 600
                With CommandSAAC.SelectCommand.Parameters
                    .AddWithValue("AcClientSocketID", myDBConnection.AcClientSocketSubCompID)
                    .AddWithValue("IsUpdateOnly", "Y")
                    .AddWithValue("LastSyncDate", GetLastSyncDateByType())
                End With
                CommandSAAC.Fill(dtSyncImpl)
            End Using

        Catch ex As Exception
            Me.SyncStatus = SyncStatusEnum.Failed
            Me.SyncErrorLog.AppendLine(ex.Message)
        Finally
            ConSAAC.Close()
        End Try

        Dim Con As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Try
            SetProgressText("Sync Customer...")
            Dim curCount As Integer = 0
            Dim totalCount As Integer = dtSyncImpl.Rows.Count
            pbarMaster.Properties.Maximum = totalCount
            pbarMaster.Position = 0

            Con.Open()

            ' The name is resolved once, before the loop, so every row uses the same procedure.
            Dim InsertScript As String = String.Empty
            ' A custom insert procedure must declare every parameter added below. SQL Server
            ' rejects a call that passes parameters the procedure does not declare.
            If myDBConnection.IsEnableCustomizeCustomerInsertScript = "Y" Then
                InsertScript = myDBConnection.CustomizeCustomerInsertScript
            Else
                InsertScript = "pfSyncIMSAcCustomerAddNewUpdateExists"
            End If

            For Each row As DataRow In dtSyncImpl.Rows

                curCount += 1
                SetProgressText(String.Format("Sync Customer [{0} / {1}]...", curCount.ToString, totalCount.ToString))
                pbarMaster.Position += 1
                Application.DoEvents()

                Using cmd As New SqlClient.SqlCommand(InsertScript, Con)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandTimeout = 600
                    With cmd.Parameters
                        .AddWithValue("AcCustomerID", row("AcCustomerID").ToString)
                        .AddWithValue("AcCustomerName", row("AcCustomerName").ToString)
                        .AddWithValue("AcTermID", row("AcTermID").ToString)
                        .AddWithValue("AcAreaID", row("AcAreaID").ToString)
                        .AddWithValue("AcCusGroupID", row("AcCusGroupID").ToString)
                        .AddWithValue("AcCusUDGroupID", row("AcCusUDGroupID").ToString)
                        .AddWithValue("BillingAddress1", row("BillingAddress1").ToString)
                        .AddWithValue("BillingAddress2", row("BillingAddress2").ToString)
                        .AddWithValue("BillingAddress3", row("BillingAddress3").ToString)
                        .AddWithValue("BillingAddress4", row("BillingAddress4").ToString)
                        .AddWithValue("BillingTel1", row("BillingTel1").ToString)
                        .AddWithValue("BillingTel2", row("BillingTel2").ToString)
                        .AddWithValue("BillingFax1", row("BillingFax1").ToString)
                        .AddWithValue("BillingFax2", row("BillingFax2").ToString)
                        .AddWithValue("BillingPostalCode", row("BillingPostalCode").ToString)
                        .AddWithValue("BillingContact1", row("BillingContact1").ToString)
                        .AddWithValue("BillingContact2", row("BillingContact2").ToString)
                        .AddWithValue("BillingEmail", row("BillingEmail").ToString)
                        .AddWithValue("BillingHomePage", row("BillingHomePage").ToString)
                        ' Flags such as IsActive are passed as text, exactly as the parent returns
                        ' them.
                        .AddWithValue("IsActive", row("IsActive").ToString)
                        .AddWithValue("Notes", row("Notes").ToString)
                        .AddWithValue("CreateBy", row("CreateBy").ToString)
                        .AddWithValue("CreateDate", Convert.ToDateTime(row("CreateDate")))
                        .AddWithValue("EditBy", row("EditBy").ToString)
                        .AddWithValue("EditDate", Convert.ToDateTime(row("EditDate")))
                        .AddWithValue("Stamp", Convert.ToInt32(row("Stamp")))
                        'Begin Retail Enhancement v3
                        .AddWithValue("AcCustomerNickName", row("AcCustomerNickName").ToString)
                        ' A DBNull date gives an empty string, so a missing birth date is sent as
                        ' 1 January 1899 instead of throwing in Convert.ToDateTime.
                        If row("DateOfBirth").ToString = String.Empty Then
                            .AddWithValue("DateOfBirth", New Date(1899, 1, 1))
                        Else
                            .AddWithValue("DateOfBirth", Convert.ToDateTime(row("DateOfBirth")))
                        End If
                        .AddWithValue("IsMember", row("IsMember").ToString)
                        .AddWithValue("Gender", row("Gender").ToString)
                        .AddWithValue("MemberNo", row("MemberNo").ToString)
                        .AddWithValue("MobileNo", row("MobileNo").ToString)
                        .AddWithValue("IdentityNo", row("IdentityNo").ToString)
                        If row("MemberJoinDate").ToString = String.Empty Then
                            .AddWithValue("MemberJoinDate", New Date(1899, 1, 1))
                        Else
                            .AddWithValue("MemberJoinDate", Convert.ToDateTime(row("MemberJoinDate")))
                        End If
                        ' An empty expiry date becomes 1 January 3000, a far-future value, unlike
                        ' the 1899 value used for the other empty dates.
                        If row("MemberExpireDate").ToString = String.Empty Then
                            .AddWithValue("MemberExpireDate", New Date(3000, 1, 1))
                        Else
                            .AddWithValue("MemberExpireDate", Convert.ToDateTime(row("MemberExpireDate")))
                        End If
                        If row("MemberMarriageDate").ToString = String.Empty Then
                            .AddWithValue("MemberMarriageDate", New Date(1899, 1, 1))
                        Else
                            .AddWithValue("MemberMarriageDate", Convert.ToDateTime(row("MemberMarriageDate")))
                        End If
                        .AddWithValue("AcMemberEthnicID", row("AcMemberEthnicID").ToString)
                        .AddWithValue("AcMemberIncomeID", row("AcMemberIncomeID").ToString)
                        .AddWithValue("AcMemberOccupationID", row("AcMemberOccupationID").ToString)
                        ' The point balance and accumulated points are converted with
                        ' Convert.ToDecimal, which throws on DBNull. A null here stops the loop.
                        .AddWithValue("MemberPointBalance", Convert.ToDecimal(row("MemberPointBalance")))
                        .AddWithValue("MemberPointAccumulated", Convert.ToDecimal(row("MemberPointAccumulated")))
                        .AddWithValue("PriceCode", row("PriceCode").ToString)
                        'End Retail Enhancement v3
                        .AddWithValue("AcSalesmanID", row("AcSalesmanID").ToString)

                        .AddWithValue("AcCurrencyID", row("AcCurrencyID").ToString)
                        .AddWithValue("IsAllowPrintStatement", row("IsAllowPrintStatement").ToString)
                        .AddWithValue("IsAllowExceedCreditTerm", row("IsAllowExceedCreditTerm").ToString)
                        .AddWithValue("IsAllowExceedCreditLimit", row("IsAllowExceedCreditLimit").ToString)
                        ' Credit limit and balance are sent as text produced with the invariant
                        ' culture, not as numbers.
                        .AddWithValue("LocalCreditLimit", Convert.ToString(row("LocalCreditLimit"), System.Globalization.CultureInfo.InvariantCulture))
                        ' For a value of 1234.5, this yields "1234.5" even where the current
                        ' culture writes "1234,5". A null column yields an empty string.
                        .AddWithValue("LocalBalanceAmount", Convert.ToString(row("LocalBalanceAmount"), System.Globalization.CultureInfo.InvariantCulture))
                        .AddWithValue("IsGSTRegister", row("IsGSTRegister").ToString)
                        .AddWithValue("GSTRegisterNumber", row("GSTRegisterNumber").ToString)

                        .AddWithValue("BusinessRegisterNumber", row("BusinessRegisterNumber").ToString)
                        .AddWithValue("AcTaxID", row("AcTaxID").ToString)
                        .AddWithValue("IsAllowCreditSalesForPOS", row("IsAllowCreditSalesForPOS").ToString)
                        .AddWithValue("AcCustomerIDParentID", row("AcCustomerIDParentID").ToString)
                        .AddWithValue("MemberNotes", row("MemberNotes").ToString)
                        ' The card package ID is passed as plain text. Nothing here checks that
                        ' the package sync has already run.
                        .AddWithValue("AcINCardPackageID", row("AcINCardPackageID").ToString)

                        'begin Malaysia SST
                        .AddWithValue("TaxSLTRegistrationNo", row("TaxSLTRegistrationNo").ToString)
                        .AddWithValue("TaxSVTRegistrationNo", row("TaxSVTRegistrationNo").ToString)
                        .AddWithValue("AcTaxIDSST", row("AcTaxIDSST").ToString)
                        .AddWithValue("SSTExemptionCertNumber", row("SSTExemptionCertNumber").ToString)
                        'end Malaysia SST

                    End With
                    ' Runs the default or custom insert procedure for this row, on the connection
                    ' opened before the loop.
                    cmd.ExecuteNonQuery()
                End Using
            Next

        Catch ex As Exception
            ' A failure in any row ends the customer loop. Earlier customers stay written because
            ' there is no transaction.
            Me.SyncStatus = SyncStatusEnum.Failed
            Me.SyncErrorLog.AppendLine(ex.Message)
        Finally
            Con.Close()
        End Try

    End Sub

End Class

''' <summary>
''' Syncs customer ship-to addresses from the parent database with the same two-phase pattern as the
''' other sync classes.
''' </summary>
Public Class SyncAcCusShipToAddress
    Inherits SmartSyncBase

    Public Overrides Sub RunProcess(ByVal paramAcDBConnection As AcDBConnection, paramSyncTriggerMethod As SmartSyncBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)
    End Sub
    Public Sub New()
        ' Sets the same Customer sync ID that SyncAcCustomer uses.
        AcClientSocketSyncID = AcClientSocketSyncIDEnum.Customer
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim dtSyncImpl As New DataTable
        Dim ConSAAC As New SqlClient.SqlConnection(myDBConnection.ParentDBConnectionString)
        Try
            ConSAAC.Open()

            'Run SP to sync staging data from SAAC
            Using CommandSAAC As New SqlClient.SqlDataAdapter("pfSyncIMSAcCusShipToAddressSelect", ConSAAC)
                CommandSAAC.SelectCommand.CommandType = CommandType.StoredProcedure
                CommandSAAC.SelectCommand.CommandTimeout = 600
                With CommandSAAC.SelectCommand.Parameters
                    .AddWithValue("AcClientSocketID", myDBConnection.AcClientSocketSubCompID)
                    .AddWithValue("IsUpdateOnly", "Y")
                    ' The last sync date is read from the base class, as in the other syncs.
                    .AddWithValue("LastSyncDate", GetLastSyncDateByType())
                End With
                CommandSAAC.Fill(dtSyncImpl)
            End Using

        Catch ex As Exception
            Me.SyncStatus = SyncStatusEnum.Failed
            Me.SyncErrorLog.AppendLine(ex.Message)
        Finally
            ConSAAC.Close()
        End Try

        Dim Con As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Try
            SetProgressText("Sync Customer Shipping Address...")
            Dim curCount As Integer = 0
            Dim totalCount As Integer = dtSyncImpl.Rows.Count
            pbarMaster.Properties.Maximum = totalCount
            pbarMaster.Position = 0

            Con.Open()
            ' Rows are written in the order the select procedure returned them.
            For Each row As DataRow In dtSyncImpl.Rows

                curCount += 1
                SetProgressText(String.Format("Sync Customer Shipping Address [{0} / {1}]...", curCount.ToString, totalCount.ToString))
                pbarMaster.Position += 1
                Application.DoEvents()

                Using cmd As New SqlClient.SqlCommand("pfSyncIMSAcCusShipToAddressAddNewUpdateExists", Con)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandTimeout = 600
                    With cmd.Parameters
                        .AddWithValue("AcCusShipToAddressID", row("AcCusShipToAddressID").ToString)
                        .AddWithValue("AcCustomerID", row("AcCustomerID").ToString)
                        ' The display sequence is sent as text, not converted to a number.
                        .AddWithValue("ItemDisplaySeq", row("ItemDisplaySeq").ToString)
                        .AddWithValue("ShipToAddress1", row("ShipToAddress1").ToString)
                        .AddWithValue("ShipToAddress2", row("ShipToAddress2").ToString)
                        .AddWithValue("ShipToAddress3", row("ShipToAddress3").ToString)
                        .AddWithValue("ShipToAddress4", row("ShipToAddress4").ToString)
                        .AddWithValue("ShipToPhone1", row("ShipToPhone1").ToString)
                        .AddWithValue("ShipToPhone2", row("ShipToPhone2").ToString)
                        .AddWithValue("ShipToFax", row("ShipToFax").ToString)
                        .AddWithValue("ShipToContact1", row("ShipToContact1").ToString)
                        .AddWithValue("ShipToContact2", row("ShipToContact2").ToString)
                        .AddWithValue("ShipToAttention", row("ShipToAttention").ToString)
                        .AddWithValue("CreateBy", row("CreateBy").ToString)
                        .AddWithValue("CreateDate", Convert.ToDateTime(row("CreateDate")))
                        .AddWithValue("EditBy", row("EditBy").ToString)
                        .AddWithValue("EditDate", Convert.ToDateTime(row("EditDate")))
                        ' Stamp, CreateDate and EditDate must be non-null here too, or the
                        ' conversions throw and end the loop.
                        .AddWithValue("Stamp", Convert.ToInt32(row("Stamp")))
                    End With
                    cmd.ExecuteNonQuery()
                End Using
            Next

        Catch ex As Exception
            ' The same failure handling applies: status Failed, message appended, no rethrow.
            Me.SyncStatus = SyncStatusEnum.Failed
            Me.SyncErrorLog.AppendLine(ex.Message)
        Finally
            ' Closes the local connection whether the loop finished or stopped early.
            Con.Close()
        End Try

    End Sub

End Class
