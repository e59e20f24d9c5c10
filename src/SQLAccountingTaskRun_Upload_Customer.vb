' Uploads customer records from the local SQL Server database to an external accounting system
' reached through a COM server. The constructor fixes the task ID, which DoSyncData later sends to
' a stored procedure along with the project ID and the last sync date, while RunProcess only hands
' control to the base class. DoSyncData first loads the rows to send into a DataTable, then walks
' them one at a time. A customer is created in the AR_Customer business object when its code is
' not found there, and edited otherwise. Failures in the query, in a single row or in the loop are
' recorded through SyncStatus and SyncErrorLog rather than thrown.
Imports ValbeRo.SQLAccountingTaskBase
Imports System.Data.SqlClient

Public Class SQLAccountingTaskRun_Upload_Customer
    Inherits SQLAccountingTaskBase

    ''' <summary>
    ''' Adds no behaviour of its own; the COM server and trigger method pass straight to the base
    ''' implementation.
    ''' </summary>
    Public Overrides Sub RunProcess(ByRef paramComServer As Object, ByVal paramSyncTriggerMethod As SQLAccountingTaskBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramComServer, paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        MyBase.New()
        ' This value is sent as the AcSQLAccTaskID parameter when DoSyncData selects the customers
        ' to upload.
        Me.AcSQLAccTaskID = SQLAccountingTaskEnum.SQLACC_UPLOAD_CUSTOMER
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' dt is created before the Try. If the query fails, the upload loop below still gets an
        ' empty table and runs zero times instead of failing on a missing table.
        Dim dt As New DataTable
        ' A separate connection is built from the shared connection string, and the Finally block
        ' closes it whether or not the fill succeeds.
        Dim myDBConnection1 As New SqlConnection(Me.myDBConnection.DBConnectionString)
        Try
            myDBConnection1.Open()
            Using dad As New SqlDataAdapter("pfSyncSQLAccAcCustomerSelect", myDBConnection1)
                dad.SelectCommand.CommandType = CommandType.StoredProcedure
                ' Allows the procedure up to 600 seconds, ten minutes, to return its rows.
                dad.SelectCommand.CommandTimeout = 600
                With dad.SelectCommand.Parameters
                    .AddWithValue("AcSQLAccProjectMID", Me.AcSQLAccProjectMID)
                    .AddWithValue("AcSQLAccTaskID", Me.AcSQLAccTaskID)
                    ' IsUpdateOnly is sent as the fixed value "Y". LastSyncDate comes from the
                    ' base class's GetLastSyncDateByType.
                    .AddWithValue("IsUpdateOnly", "Y")
                    .AddWithValue("LastSyncDate", Me.GetLastSyncDateByType)
                End With
                dad.Fill(dt)
            End Using
        Catch ex As Exception
            ' A query failure marks the run Failed and logs the message but does not leave the
            ' method. The second phase then finds no rows to upload.
            Me.SyncStatus = SyncStatusEnum.Failed
            Me.SyncErrorLog.AppendLine(ex.Message)
        Finally
            myDBConnection1.Close()
        End Try

        Try
            SetProgressText("Upload Customer...")
            Dim ictr As Integer = 0
            Dim imax As Integer = dt.Rows.Count
            ' The bar's maximum equals the row count, and each row below advances it by one, so it
            ' is full after the last row.
            pbarMaster.Properties.Maximum = imax
            pbarMaster.Position = 0

            Dim compcode As String = Me.AcCompanyID
            Dim dbcode As String = String.Empty
            For Each dr2 As DataRow In dt.Rows
                ictr += 1
                ' ictr is 1-based and counts rows already reached. For example, the third of 25
                ' rows shows "Upload Customer [3 / 25]...".
                SetProgressText(String.Format("Upload Customer [{0} / {1}]...", ictr.ToString, imax.ToString))
                pbarMaster.Position += 1
                ' Pumps pending window messages so the progress text and bar can repaint during
                ' what may be a long loop.
                Application.DoEvents()

                ' Each row has its own Try, so one bad customer is logged and the loop moves on to
                ' the next.
                Try

                    ' The business object and its two datasets are looked up again for every row.
                    ' MainDataSet holds the customer header fields and cdsBranch holds the address
                    ' and contact fields.
                    Dim MainOBJ As Object = MyComServer.BizObjects.Find("AR_Customer")
                    Dim DS As Object = MainOBJ.DataSets.Find("MainDataSet")
                    Dim DS_Branch As Object = MainOBJ.DataSets.Find("cdsBranch")

                    Dim CustomerCode As String = dr2("AcCustomerID").ToString

                    ' Only the rightmost 10 characters are kept. For example, "CUST0000012345" (14
                    ' characters) becomes Substring(4), which is "0000012345".
                    If CustomerCode.Length > 10 Then
                        CustomerCode = CustomerCode.Substring(CustomerCode.Length - 10)
                    End If

                    Dim CompanyName As String = dr2("AcCustomerName").ToString

                    Dim CompanyName2 As String = String.Empty
                    If Not dr2("AcCustomerNickName") Is Nothing Then
                        CompanyName2 = dr2("AcCustomerNickName").ToString
                    End If

                    Dim CompanyCategory As String = dr2("AcCusGroupID").ToString
                    Dim Area As String = dr2("AcAreaID").ToString
                    Dim Agent As String = dr2("AcSalesmanID").ToString
                    Dim CreditTerm As String = dr2("AcTermID").ToString

                    ' LocalCreditLimit must convert to Decimal. If the conversion throws, the row
                    ' goes to its Catch and nothing is saved for that customer.
                    Dim CreditLimit As Decimal = Convert.ToDecimal(dr2("LocalCreditLimit"))
                    Dim OverdueLimit As Decimal = 0
                    ' Every uploaded customer gets an overdue limit of 0 and this same currency
                    ' code. The overdue limit is written only when a customer is created.
                    Dim CurrencyCode As String = "----"

                    ' The comparison is case-sensitive. Only an exact "Y" allows exceeding the
                    ' limit; "y", "N" or an empty value do not.
                    Dim AllowExceedCreditLimit As Boolean = dr2("IsAllowExceedCreditLimit").ToString.Equals("Y")

                    Dim BRN As String = String.Empty
                    If Not dr2("BusinessRegisterNumber") Is Nothing Then
                        BRN = dr2("BusinessRegisterNumber").ToString
                    End If

                    Dim TaxExemptNo As String = String.Empty
                    If Not dr2("SSTExemptionCertNumber") Is Nothing Then
                        TaxExemptNo = dr2("SSTExemptionCertNumber").ToString
                    End If


                    Dim GSTNo As String = String.Empty
                    If Not dr2("GSTRegisterNumber") Is Nothing Then
                        GSTNo = dr2("GSTRegisterNumber").ToString
                    End If

                    Dim Remark As String = String.Empty
                    If Not dr2("MemberNotes") Is Nothing Then
                        Remark = dr2("MemberNotes").ToString
                    End If

                    ' An exact "Y" in IsActive gives status "A". Any other value gives "I".
                    Dim ACTIVESTATUS As String = "A"
                    If dr2("IsActive").ToString.Equals("Y") Then
                        ACTIVESTATUS = "A"
                    Else
                        ACTIVESTATUS = "I"
                    End If

                    ' FindKeyByRef returns DBNull when no customer has this code. That result
                    ' selects the create branch; any other result is the key used to open the
                    ' existing record.
                    Dim vkey As Object = MainOBJ.FindKeyByRef("Code", CustomerCode)

                    If IsDBNull(vkey) Then
                        ' The create path also writes Code, OverdueLimit and the branch name
                        ' "BILLING". The edit path below leaves these fields as they are already
                        ' stored.
                        MainOBJ.[New]()
                        DS.FindField("Code").AsString = CustomerCode
                        DS.FindField("CompanyName").AsString = CompanyName
                        DS.FindField("Status").value = ACTIVESTATUS
                        DS.FindField("CompanyName2").AsString = CompanyName2
                        DS.FindField("CompanyCategory").AsString = CompanyCategory
                        DS.FindField("Area").AsString = Area
                        DS.FindField("Agent").AsString = Agent
                        DS.FindField("CreditTerm").AsString = CreditTerm
                        DS.FindField("CreditLimit").value = CreditLimit
                        DS.FindField("OverdueLimit").value = OverdueLimit
                        DS.FindField("CurrencyCode").AsString = CurrencyCode
                        If AllowExceedCreditLimit = True Then
                            DS.FindField("AllowExceedCreditLimit").AsString = "T"
                        Else
                            DS.FindField("AllowExceedCreditLimit").AsString = "F"
                        End If
                        DS.FindField("BRN").AsString = BRN
                        DS.FindField("TaxExemptNo").AsString = TaxExemptNo
                        DS.FindField("GSTNo").AsString = GSTNo
                        DS.FindField("Remark").AsString = Remark
                        ' The branch dataset is put into edit mode on its current row, filled, and
                        ' posted before the main object is saved. Each billing field falls back to
                        ' an empty string in the Else branch.
                        DS_Branch.Edit()
                        DS_Branch.FindField("Code").AsString = CustomerCode
                        DS_Branch.FindField("BRANCHNAME").AsString = "BILLING"
                        If Not dr2("BillingAddress1") Is Nothing Then
                            DS_Branch.FindField("ADDRESS1").AsString = dr2("BillingAddress1").ToString
                        Else
                            DS_Branch.FindField("ADDRESS1").AsString = String.Empty
                        End If
                        If Not dr2("BillingAddress2") Is Nothing Then
                            DS_Branch.FindField("ADDRESS2").AsString = dr2("BillingAddress2").ToString
                        Else
                            DS_Branch.FindField("ADDRESS2").AsString = String.Empty
                        End If
                        If Not dr2("BillingAddress3") Is Nothing Then
                            DS_Branch.FindField("ADDRESS3").AsString = dr2("BillingAddress3").ToString
                        Else
                            DS_Branch.FindField("ADDRESS3").AsString = String.Empty
                        End If
                        If Not dr2("BillingAddress4") Is Nothing Then
                            DS_Branch.FindField("ADDRESS4").AsString = dr2("BillingAddress4").ToString
                        Else
                            DS_Branch.FindField("ADDRESS4").AsString = String.Empty
                        End If
                        If Not dr2("BillingContact1") Is Nothing Then
                            DS_Branch.FindField("ATTENTION").AsString = dr2("BillingContact1").ToString
                        Else
                            DS_Branch.FindField("ATTENTION").AsString = String.Empty
                        End If
                        If Not dr2("BillingTel1") Is Nothing Then
                            DS_Branch.FindField("PHONE1").AsString = dr2("BillingTel1").ToString
                        Else
                            DS_Branch.FindField("PHONE1").AsString = String.Empty
                        End If
                        If Not dr2("BillingTel2") Is Nothing Then
                            DS_Branch.FindField("PHONE2").AsString = dr2("BillingTel2").ToString
                        Else
                            DS_Branch.FindField("PHONE2").AsString = String.Empty
                        End If
                        If Not dr2("BillingFax1") Is Nothing Then
                            DS_Branch.FindField("FAX1").AsString = dr2("BillingFax1").ToString
                        Else
                            DS_Branch.FindField("FAX1").AsString = String.Empty
                        End If
                        If Not dr2("BillingFax2") Is Nothing Then
                            DS_Branch.FindField("FAX2").AsString = dr2("BillingFax2").ToString
                        Else
                            DS_Branch.FindField("FAX2").AsString = String.Empty
                        End If
                        If Not dr2("BillingEmail") Is Nothing Then
                            DS_Branch.FindField("EMAIL").AsString = dr2("BillingEmail").ToString
                        Else
                            DS_Branch.FindField("EMAIL").AsString = String.Empty
                        End If
                        DS_Branch.Post()

                    Else
                        ' The found key is loaded into the Code parameter, Open loads that
                        ' customer, and Edit allows its fields to change. Code itself is not
                        ' rewritten on this path.
                        MainOBJ.Params.Find("Code").AsString = vkey
                        MainOBJ.Open()
                        MainOBJ.Edit()
                        DS.FindField("CompanyName").AsString = CompanyName
                        DS.FindField("Status").AsString = ACTIVESTATUS
                        DS.FindField("CompanyName2").AsString = CompanyName2
                        DS.FindField("CompanyCategory").AsString = CompanyCategory
                        DS.FindField("Area").AsString = Area
                        DS.FindField("Agent").AsString = Agent
                        DS.FindField("CreditTerm").AsString = CreditTerm
                        DS.FindField("CreditLimit").value = CreditLimit
                        DS.FindField("CurrencyCode").AsString = CurrencyCode
                        If AllowExceedCreditLimit = True Then
                            DS.FindField("AllowExceedCreditLimit").AsString = "T"
                        Else
                            DS.FindField("AllowExceedCreditLimit").AsString = "F"
                        End If
                        DS.FindField("BRN").AsString = BRN
                        DS.FindField("TaxExemptNo").AsString = TaxExemptNo
                        DS.FindField("GSTNo").AsString = GSTNo
                        DS.FindField("Remark").AsString = Remark
                        ' The same billing fields as on the create path are written here, except
                        ' BRANCHNAME, so the existing branch name is kept.
                        DS_Branch.Edit()
                        DS_Branch.FindField("Code").AsString = CustomerCode
                        If Not dr2("BillingAddress1") Is Nothing Then
                            DS_Branch.FindField("ADDRESS1").AsString = dr2("BillingAddress1").ToString
                        Else
                            DS_Branch.FindField("ADDRESS1").AsString = String.Empty
                        End If
                        If Not dr2("BillingAddress2") Is Nothing Then
                            DS_Branch.FindField("ADDRESS2").AsString = dr2("BillingAddress2").ToString
                        Else
                            DS_Branch.FindField("ADDRESS2").AsString = String.Empty
                        End If
                        If Not dr2("BillingAddress3") Is Nothing Then
                            DS_Branch.FindField("ADDRESS3").AsString = dr2("BillingAddress3").ToString
                        Else
                            DS_Branch.FindField("ADDRESS3").AsString = String.Empty
                        End If
                        If Not dr2("BillingAddress4") Is Nothing Then
                            DS_Branch.FindField("ADDRESS4").AsString = dr2("BillingAddress4").ToString
                        Else
                            DS_Branch.FindField("ADDRESS4").AsString = String.Empty
                        End If
                        If Not dr2("BillingContact1") Is Nothing Then
                            DS_Branch.FindField("ATTENTION").AsString = dr2("BillingContact1").ToString
                        Else
                            DS_Branch.FindField("ATTENTION").AsString = String.Empty
                        End If
                        If Not dr2("BillingTel1") Is Nothing Then
                            DS_Branch.FindField("PHONE1").AsString = dr2("BillingTel1").ToString
                        Else
                            DS_Branch.FindField("PHONE1").AsString = String.Empty
                        End If
                        If Not dr2("BillingTel2") Is Nothing Then
                            DS_Branch.FindField("PHONE2").AsString = dr2("BillingTel2").ToString
                        Else
                            DS_Branch.FindField("PHONE2").AsString = String.Empty
                        End If
                        If Not dr2("BillingFax1") Is Nothing Then
                            DS_Branch.FindField("FAX1").AsString = dr2("BillingFax1").ToString
                        Else
                            DS_Branch.FindField("FAX1").AsString = String.Empty
                        End If
                        If Not dr2("BillingFax2") Is Nothing Then
                            DS_Branch.FindField("FAX2").AsString = dr2("BillingFax2").ToString
                        Else
                            DS_Branch.FindField("FAX2").AsString = String.Empty
                        End If
                        If Not dr2("BillingEmail") Is Nothing Then
                            DS_Branch.FindField("EMAIL").AsString = dr2("BillingEmail").ToString
                        Else
                            DS_Branch.FindField("EMAIL").AsString = String.Empty
                        End If
                        DS_Branch.Post()
                    End If
                    ' Both paths end here. Save commits the header fields and the posted branch
                    ' row together, then close releases the object before the next row looks it up
                    ' again.
                    MainOBJ.Save()
                    MainOBJ.close()

                Catch ex As Exception
                    ' Nothing here sets SyncStatus back, so one failed row leaves the whole run
                    ' marked Failed even if later rows succeed.
                    Me.SyncStatus = SyncStatusEnum.Failed
                    Me.SyncErrorLog.AppendLine(ex.Message)
                End Try
            Next dr2

        Catch ex As Exception
            ' Catches errors outside the per-row Try, such as those from the progress bar or text
            ' updates. Any rows not yet reached are then skipped.
            Me.SyncStatus = SyncStatusEnum.Failed
            Me.SyncErrorLog.AppendLine(ex.Message)
        End Try

    End Sub

End Class
