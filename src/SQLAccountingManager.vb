' Wraps a late-bound COM accounting server. The constructor only stores the DCF path, database,
' user and password. DoInitializeConnection creates the server object once in FMyComServer and
' logs in. The query methods run SQL through the server's DBManager and copy each record into an
' ADO.NET table. FIsConnected is the shared flag each query checks, and when it is False the query
' forces a re-login. DoReleaseConnection logs out, drops the object and ends the server processes,
' so the next query builds the connection again from scratch.
Imports System
Imports DevExpress.XtraEditors
Imports DevExpress.Utils


Partial Public Class SQLAccountingManager
    'Live Data
    Private FSQLAccDCFFullName As String
    Private FSQLAccDBName As String
    Private FSQLAccUserName As String
    Private FSQLAccUserPassword As String
    Private FSQLAccounting_BuildNo As String 
    ''' <summary>
    ''' Mirrors the server's IsLogin only as of the last DoInitializeConnection or
    ''' DoReleaseConnection call; the query methods trust it to decide whether to log in again.
    ''' </summary>
    Private FIsConnected As Boolean
    ''' <summary>
    ''' Late-bound COM object, so members such as IsLogin, Login and DBManager are resolved at run
    ''' time and a mistake in a member name shows up only when that line executes.
    ''' </summary>
    Private FMyComServer As Object

    Public ReadOnly Property MyComServer As Object
        Get
            Return FMyComServer
        End Get
    End Property

    ReadOnly Property SQLAccDCFFullName As String
        Get
            Return FSQLAccDCFFullName 
        End Get 
    End Property

    ReadOnly Property SQLAccDBName As String
        Get
            Return FSQLAccDBName 
        End Get 
    End Property

    ReadOnly Property SQLAccUserName As String
        Get
            Return FSQLAccUserName 
        End Get 
    End Property

    ReadOnly Property SQLAccUserPassword As String
        Get
            Return FSQLAccUserPassword 
        End Get 
    End Property

    ReadOnly Property SQLAccounting_BuildNo As String
        Get 
            Return FSQLAccounting_BuildNo
        End Get 
    End Property

    ReadOnly Property IsConnected As Boolean
        Get 
            Return FIsConnected
        End Get 
    End Property

    ''' <summary>
    ''' Only stores the login details; no COM object exists and no login happens until
    ''' DoInitializeConnection runs.
    ''' </summary>
    Public Sub New(paramSQLAccDCFFullName As String, paramSQLAccDBName As String, paramSQLAccUserName As String, paramSQLAccUserPassword As String)
        FSQLAccDCFFullName = paramSQLAccDCFFullName
        FSQLAccDBName = paramSQLAccDBName
        FSQLAccUserName = paramSQLAccUserName
        FSQLAccUserPassword = paramSQLAccUserPassword
        FIsConnected = False
    End Sub

    ''' <summary>
    ''' Logs in to the SQL Accounting COM server with the DCF, database, user and password held
    ''' here, and returns IsConnected. With paramIsReLogin a session the server already has (for
    ''' example one opened on another database) is logged out first. A failure leaves IsConnected
    ''' False and is not reported.
    ''' </summary>
    Public Function DoInitializeConnection(Optional paramIsReLogin As Boolean = False) As Boolean
        Try
            ' The object is created once and reused across logins; only DoReleaseConnection sets
            ' it back to Nothing.
            If FMyComServer Is Nothing Then
                FMyComServer = CreateObject("SQLAcc.BizApp")
            End If
            If paramIsReLogin AndAlso FMyComServer.IsLogin Then
                FMyComServer.Logout()
            End If
            ' After a logout, or on a fresh object, IsLogin is False and Login runs; with a live
            ' session and no re-login request, that session is kept as it is.
            If Not FMyComServer.IsLogin Then
                FMyComServer.Login(FSQLAccUserName, FSQLAccUserPassword, FSQLAccDCFFullName, FSQLAccDBName)
            End If
            ' The flag is read back from the server rather than assumed, so a Login that returns
            ' without an error but opens no session still reports False.
            FIsConnected = FMyComServer.IsLogin
        Catch ex As Exception
            FIsConnected = False
        End Try
        Return FIsConnected
    End Function

    Public Sub DoReleaseConnection()
        Try
            If Not FMyComServer Is Nothing Then
                ' The flag is cleared before Logout so that IsConnected is False even if a later
                ' step throws; any exception skips the remaining steps and is ignored.
                FIsConnected = False 
                FMyComServer.Logout()
                FMyComServer = Nothing  
                ' Ends every process named SQLAcc on the machine, including ones this instance did
                ' not start.
                For Each P As Process In Process.GetProcessesByName("SQLAcc")
                    P.Kill             
                Next
            End If
        Catch ex As Exception

        End Try    
    End Sub

    ''' <summary>
    ''' Same record copy and progress reporting as the first DoQueryToDatatable, but the table named
    ''' Result is wrapped in a DataSet also named Result.
    ''' </summary>
    Public Function DoQueryToDataset(paramSQL As String, ByRef strError As String, ByRef paramLabelStatus As LabelControl, ByRef paramProgressBar As ProgressBarControl) As DataSet
        Dim myResult As DataSet = Nothing
        ' A cleared flag forces a re-login, which logs out any existing session first; the Boolean
        ' result of that call is not checked here.
        If IsConnected = False Then
            DoInitializeConnection(true)
        End If
        Dim Q As Object = FMyComServer.DBManager.NewDataSet(paramSQL)
        ' When NewDataSet yields Nothing, the method returns Nothing rather than an empty table.
        If (Q IsNot Nothing) Then 
            myResult = New DataSet("Result")
            myResult.Tables.Add("Result")
            For I As Integer = 0 To Q.Fields.Count -1
                ' Columns.Add with only a name creates String columns, so each field value is
                ' stored in its string form; two fields with the same name would make Add throw.
                myResult.Tables("Result").Columns.Add(Q.Fields.Items(I).FieldName)
            Next

            Dim NoOfRecord As Integer = Q.RecordCount()
            Dim NoOfRead As Integer = 0
            paramProgressBar.Position = 0
            ' Maximum is the record count and Position moves once per row; for example, 3 records
            ' give positions 1, 2, 3 and labels [1/3] to [3/3].
            paramProgressBar.Properties.Maximum = NoOfRecord
            paramLabelStatus.Text = string.Format("Retrieving data...")
            Application.DoEvents()
            Q.DisableControls
            Q.First()    
            While (Not Q.eof())
                NoOfRead += 1
                paramProgressBar.Position += 1
                paramLabelStatus.Text = string.Format("Retrieving data...[{0}/{1}]", NoOfRead.ToString(), NoOfRecord.ToString()) 
                ' DoEvents lets the label and the bar repaint inside the loop, and it also
                ' processes any other queued UI input while rows are being read.
                Application.DoEvents()

                Dim myRow As DataRow = myResult.Tables("Result").NewRow()
                For Each tmpColumn As DataColumn In myResult.Tables("Result").Columns
                    ' Each cell is looked up by column name, and this works because the columns
                    ' were named from the field names above.
                    myRow(tmpColumn) =  Q.FindField(tmpColumn.ColumnName).Value
                Next
                myResult.Tables("Result").Rows.Add(myRow)
                Q.Next 
            End While

        Else
            myResult = Nothing
        End If
        Return myResult
    End Function

    Public Function DoQueryToDatatable(paramSQL As String, ByRef strError As String, ByRef paramLabelStatus As LabelControl, ByRef paramProgressBar As ProgressBarControl) As DataTable
        Dim myResult As DataTable = Nothing
        If IsConnected = False Then
            DoInitializeConnection(true)
        End If
        Dim Q As Object = FMyComServer.DBManager.NewDataSet(paramSQL)
        If (Q IsNot Nothing) Then 
            myResult = New DataTable("Result")
            For I As Integer = 0 To Q.Fields.Count -1
                myResult.Columns.Add(Q.Fields.Items(I).FieldName)
            Next

            Dim NoOfRecord As Integer = Q.RecordCount()
            Dim NoOfRead As Integer = 0
            paramProgressBar.Position = 0
            paramProgressBar.Properties.Maximum = NoOfRecord
            paramLabelStatus.Text = string.Format("Retrieving data...")
            Application.DoEvents()
            Q.DisableControls
            Q.First()    
            ' If Eof is already true after First, the loop never runs and the table keeps its
            ' columns with no rows.
            While (Not Q.eof())
                NoOfRead += 1
                paramProgressBar.Position += 1
                paramLabelStatus.Text = string.Format("Retrieving data...[{0}/{1}]", NoOfRead.ToString(), NoOfRecord.ToString()) 
                Application.DoEvents()

                Dim myRow As DataRow = myResult.NewRow()
                For Each tmpColumn As DataColumn In myResult.Columns
                    myRow(tmpColumn) =  Q.FindField(tmpColumn.ColumnName).Value
                Next
                myResult.Rows.Add(myRow)
                Q.Next 
            End While

        Else
            myResult = Nothing
        End If
        Return myResult
    End Function


    ''' <summary>
    ''' Same copy as the overload above, for callers that have no status label or progress bar to
    ''' update.
    ''' </summary>
    Public Function DoQueryToDatatable(paramSQL As String, ByRef strError As String) As DataTable
        Dim myResult As DataTable = Nothing
        If IsConnected = False Then
            DoInitializeConnection(true)
        End If
        Dim Q As Object = FMyComServer.DBManager.NewDataSet(paramSQL)
        If (Q IsNot Nothing) Then 
            myResult = New DataTable("Result")
            For I As Integer = 0 To Q.Fields.Count -1
                myResult.Columns.Add(Q.Fields.Items(I).FieldName)
            Next

            Dim NoOfRecord As Integer = Q.RecordCount()
            Dim NoOfRead As Integer = 0
            Application.DoEvents()
            Q.DisableControls
            Q.First()    
            While (Not Q.eof())
                NoOfRead += 1

                Dim myRow As DataRow = myResult.NewRow()
                For Each tmpColumn As DataColumn In myResult.Columns
                    myRow(tmpColumn) =  Q.FindField(tmpColumn.ColumnName).Value
                Next
                myResult.Rows.Add(myRow)
                Q.Next 
            End While


        Else
            myResult = Nothing
        End If
        Return myResult
    End Function

End Class
