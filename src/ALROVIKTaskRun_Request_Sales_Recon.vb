' For every row in AcALROVIKStore with IsActive 'Y', loads that store's connection settings into
' the class properties and walks day by day from its SalesReconSyncDate up to yesterday. Each day
' goes to DoRequestSalesRecon, which builds a one-item request list (store code, capture "POS",
' date) and passes it to DoD3RequestALROVIKSalesRecon. That method has the manager write the date
' back as the store's sync date. Failures are added to SyncErrorLog and set SyncStatus to Failed:
' a failing day does not stop the day loop, and a failing store row skips only that store.
Imports System.Data.SqlClient

Public Class ALROVIKTaskRun_Request_Sales_Recon
    Inherits ALROVIKTaskBase
    ''' <summary>
    ''' Replaced at the start of each DoSyncData run by a connection on myDBConnection's string, and
    ''' closed in that method's Finally block.
    ''' </summary>
    Dim myConnection As SqlConnection = New SqlConnection()
    ''' <summary>
    ''' Only forwards to the base implementation and adds nothing of its own.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    ''' <summary>
    ''' Backing fields for the per-store properties below; DoSyncData overwrites all six from each
    ''' store row, so they describe only the store currently being processed, which is what
    ''' DoGetALROVIKAccessToken reads.
    ''' </summary>
    Private FACMMStoreID As String
    Private FBaseURL As String
    Private FClientID As String
    Private FClientPassword As String
    Private FGetAccessTokenEndPoint As String
    Private FRequestSalesReconEndPoint As String
    Public Property ALROVIKStoreID As String
        Get
            Return FACMMStoreID
        End Get
        Set(value As String)
            FACMMStoreID = value
        End Set
    End Property
    Public Property BaseURL As String
        Get
            Return FBaseURL
        End Get
        Set(value As String)
            FBaseURL = value
        End Set
    End Property
    Public Property ClientID As String
        Get
            Return FClientID
        End Get
        Set(value As String)
            FClientID = value
        End Set
    End Property
    Public Property ClientPassword As String
        Get
            Return FClientPassword
        End Get
        Set(value As String)
            FClientPassword = value
        End Set
    End Property
    Public Property GetAccessTokenEndPoint As String
        Get
            Return FGetAccessTokenEndPoint
        End Get
        Set(value As String)
            FGetAccessTokenEndPoint = value
        End Set
    End Property
    Public Property RequestSalesReconEndPoint As String
        Get
            Return FRequestSalesReconEndPoint
        End Get
        Set(value As String)
            FRequestSalesReconEndPoint = value
        End Set
    End Property

    Public Sub New()
        MyBase.New()
        ' Identifies this task to the base class as the sales recon request task.
        AcALROVIKTaskMID = ALROVIKTaskEnum.ALROVIK_REQUEST_SALES_RECON
    End Sub
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim dt As DataTable

        myConnection = New SqlConnection(myDBConnection.DBConnectionString)
        myConnection.Open()

        dt = New DataTable()

        Try
            ' Only stores flagged 'Y' are loaded; the 600-second timeout covers the whole fill.
            Using da As SqlDataAdapter = New SqlDataAdapter(
                    "SELECT * FROM AcALROVIKStore WHERE IsActive = 'Y'",
                    myConnection
                )
                da.SelectCommand.CommandType = CommandType.Text
                da.SelectCommand.CommandTimeout = 600
                da.Fill(dt)
            End Using

            For Each drStore As DataRow In dt.Rows
              ' A separate Try per store lets the remaining stores run when one row's values or
              ' requests fail.
              Try
                ' ToString turns a DBNull column into an empty string rather than throwing, so
                ' missing settings pass through as empty text.
                ALROVIKStoreID = drStore("AcALROVIKStoreID").ToString
                BaseURL = drStore("BaseUrl").ToString
                ClientID = drStore("ClientID").ToString
                ClientPassword = drStore("ClientPassword").ToString
                GetAccessTokenEndPoint = drStore("GetAccessTokenEndPoint").ToString
                RequestSalesReconEndPoint = drStore("SalesReconEndPoint").ToString

                Dim StoreCode As String = drStore("StoreCode").ToString

                ' The date is parsed from its string form. A null column gives an empty string
                ' that CDate rejects, and the exception skips this store only.
                Dim SyncDate As DateTime = CDate(drStore("SalesReconSyncDate").ToString)

                ' Comparing .Date ignores any time part, and today is never requested: a sync date
                ' two days before today makes exactly two calls, then stops.
                While SyncDate.Date < Date.Today

                    lblProgress.Text = String.Format("Requesting Sales Recon for {0}", SyncDate.ToString("yyyy-MM-dd"))
                    ' Lets the label repaint and the UI respond while this loop runs on the UI
                    ' thread.
                    Application.DoEvents()

                    ' Exceptions inside this call are caught there, so the date still advances and
                    ' the next day is tried.
                    DoRequestSalesRecon(ALROVIKStoreID, StoreCode, SyncDate)
                    SyncDate = SyncDate.AddDays(1)

                End While
              Catch ex As System.Exception
                lblProgress.Text = "Process completed with errors."
                SyncErrorLog.AppendLine(ex.Message)
                SyncStatus = SyncStatusEnum.Failed
                Application.DoEvents()
              End Try
            Next

        Catch ex As System.Exception
            lblProgress.Text = "Process completed with errors."
            SyncErrorLog.AppendLine(ex.Message)
            SyncStatus = SyncStatusEnum.Failed
        Finally
            myConnection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Each call produces one request entity for one store and one day; it ends with "Process
    ''' completed." on the label, which later days or errors overwrite.
    ''' </summary>
    Private Sub DoRequestSalesRecon(paramALROVIKStoreID As String, paramStoreCode As String, paramSalesReconDate As DateTime)
        Try
            Dim AcALROVIKManager As New ALROVIKManager(myDBConnection.DBConnectionString)

            ' The yyyy-MM-dd text is used both in the request entity and, parsed back with CDate,
            ' as the new sync date.
            Dim ReconDate As String = paramSalesReconDate.ToString("yyyy-MM-dd")
            Dim salesReconList As New List(Of ALROVIK_RequestSalesRecon_Entity)

            Dim SalesReconEntity As New ALROVIK_RequestSalesRecon_Entity

            SalesReconEntity.store = paramStoreCode
            SalesReconEntity.salesCapture = "POS"
            SalesReconEntity.salesTransDate = ReconDate

            salesReconList.Add(SalesReconEntity)

            DoD3RequestALROVIKSalesRecon(AcALROVIKManager, salesReconList, paramALROVIKStoreID, ReconDate)

            lblProgress.Text = "Process completed."
            Application.DoEvents()
        Catch ex As Exception
            lblProgress.Text = "Process completed with errors."
            SyncErrorLog.AppendLine(ex.Message)
            SyncStatus = SyncStatusEnum.Failed
            Application.DoEvents()
        End Try
    End Sub

    ''' <summary>
    ''' Builds the URL as BaseURL, a slash, then GetAccessTokenEndPoint, so base "a" and endpoint
    ''' "b" give "a/b". Item1 of the result flags success and Item2 carries the payload. The token
    ''' is the response entity on success; on any failure, whether Item2 is a response object or a
    ''' string, an empty string is returned.
    ''' </summary>
    Private Async Function DoGetALROVIKAccessToken(paramManager As ALROVIKManager) As Task(Of String)
        Dim EndpointURL As String = String.Format("{0}/{1}", BaseURL, GetAccessTokenEndPoint)
        Dim ALROVIKAccessToken As String = String.Empty


        Dim SyncResult = Await paramManager.CallApiGetAccessTokenAsync(New ALROVIK_GetAccessToken With {.username = ClientID, .password = ClientPassword}, EndpointURL)

        ' 1) Success path
        If (SyncResult.Item1) Then
            Dim response = DirectCast(SyncResult.Item2, ALROVIK_API_Response)
            ALROVIKAccessToken = response.entity
        Else
            Dim rt = SyncResult.Item2

            ' 2) Known failure with response
            If TypeOf rt Is ALROVIK_API_Response Then
                Dim response = DirectCast(rt, ALROVIK_API_Response)
                If (response.messages.fields.Count > 0) Then
                End If

                ' 3) Failure without response
            ElseIf TypeOf rt Is String Then
                Dim strResp = DirectCast(rt, String)
            End If
        End If
        Return ALROVIKAccessToken
    End Function

    Private Sub DoD3RequestALROVIKSalesRecon(paramManager As ALROVIKManager, paramSalesReconList As List(Of ALROVIK_RequestSalesRecon_Entity), paramALROVIKStoreID As String, paramReconDate As String)
        ' The date string round-trips through CDate here, so it must stay in a form CDate accepts.
        paramManager.DoSaveToDatabase_Update_Sales_Recon_Sync_Date(paramALROVIKStoreID, CDate(paramReconDate))
    End Sub

End Class
