' Stands in for the SQL Accounting program's COM server (ProgId "SQLAcc.BizApp"), which the
' program reaches with CreateObject. There is no SQL Accounting program here: Login records the
' session without checking the credentials, queries return an empty data set, and a business
' object finds no record and refuses to save, so nothing is invented.
Imports System.Runtime.InteropServices

Namespace Global.SQLAcc

    <ProgId("SQLAcc.BizApp")>
    Public Class BizApp

        Private FIsLogin As Boolean
        Private FDBManager As New DBManager(Me)
        Private FBizObjects As New BizObjects(Me)

        Public ReadOnly Property IsLogin As Boolean
            Get
                Return FIsLogin
            End Get
        End Property

        Public ReadOnly Property DBManager As DBManager
            Get
                Return FDBManager
            End Get
        End Property

        Public ReadOnly Property BizObjects As BizObjects
            Get
                Return FBizObjects
            End Get
        End Property

        ''' <summary>
        ''' Opens the session. The user, password, DCF and database can only be checked by the
        ''' accounting program itself, so they are taken as given.
        ''' </summary>
        Public Sub Login(paramUserName As String, paramPassword As String, paramDCF As String, paramDBName As String)
            FIsLogin = True
        End Sub

        Public Sub Logout()
            FIsLogin = False
        End Sub

        Friend Sub CheckLogin()
            If Not FIsLogin Then Throw New COMException("Not logged in to SQL Accounting.")
        End Sub
    End Class

    Public Class DBManager
        Private ReadOnly FServer As BizApp

        Friend Sub New(paramServer As BizApp)
            FServer = paramServer
        End Sub

        ''' <summary>
        ''' Runs a query against the accounting database. No such database is reachable here, so
        ''' the result is always an empty data set.
        ''' </summary>
        Public Function NewDataSet(paramSQL As String) As DataSet
            FServer.CheckLogin()
            Return New DataSet()
        End Function
    End Class

    Public Class BizObjects
        Private ReadOnly FServer As BizApp

        Friend Sub New(paramServer As BizApp)
            FServer = paramServer
        End Sub

        Public Function Find(paramName As String) As BizObject
            FServer.CheckLogin()
            Return New BizObject(paramName)
        End Function
    End Class

    ''' <summary>
    ''' A business object (document or master file). It holds the values the program writes into
    ''' its data sets, but there is no accounting database to keep them in.
    ''' </summary>
    Public Class BizObject
        Private ReadOnly FName As String
        Private ReadOnly FDataSets As New NamedList(Of DataSet)(Function(n) New DataSet())
        Private ReadOnly FParams As New NamedList(Of Field)(Function(n) New Field(n))

        Friend Sub New(paramName As String)
            FName = paramName
        End Sub

        Public ReadOnly Property DataSets As NamedList(Of DataSet)
            Get
                Return FDataSets
            End Get
        End Property

        Public ReadOnly Property Params As NamedList(Of Field)
            Get
                Return FParams
            End Get
        End Property

        ''' <summary>
        ''' Finds the key of the record whose field has this value: with no accounting database
        ''' there is none, which the accounting program reports as a null key.
        ''' </summary>
        Public Function FindKeyByRef(paramFieldName As String, paramValue As Object) As Object
            Return DBNull.Value
        End Function

        Public Sub [New]()
        End Sub

        Public Sub Edit()
        End Sub

        Public Sub Open()
            Throw New COMException(String.Format("SQL Accounting is not available: {0} record not found.", FName))
        End Sub

        Public Sub Save()
            Throw New COMException(String.Format("SQL Accounting is not available: {0} not saved.", FName))
        End Sub

        Public Sub Delete()
            Throw New COMException(String.Format("SQL Accounting is not available: {0} not deleted.", FName))
        End Sub

        Public Sub Close()
        End Sub
    End Class

    ''' <summary>
    ''' The accounting program's Find-by-name collections (DataSets, Params, Fields).
    ''' </summary>
    Public Class NamedList(Of T)
        Private ReadOnly FItems As New Dictionary(Of String, T)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly FMake As Func(Of String, T)

        Friend Sub New(paramMake As Func(Of String, T))
            FMake = paramMake
        End Sub

        Public Function Find(paramName As String) As T
            Dim myItem As T = Nothing
            If Not FItems.TryGetValue(paramName, myItem) Then
                myItem = FMake(paramName)
                FItems.Add(paramName, myItem)
            End If
            Return myItem
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return FItems.Count
            End Get
        End Property

        Public ReadOnly Property Items(paramIndex As Integer) As T
            Get
                Return FItems.Values.ElementAt(paramIndex)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A client data set: a query result or a business object's master/detail rows. With no
    ''' accounting database behind it, it has no records; the fields keep what is written to them.
    ''' </summary>
    Public Class DataSet
        Private ReadOnly FFields As New NamedList(Of Field)(Function(n) New Field(n))

        Public ReadOnly Property Fields As NamedList(Of Field)
            Get
                Return FFields
            End Get
        End Property

        Public Function RecordCount() As Integer
            Return 0
        End Function

        Public Function Eof() As Boolean
            Return True
        End Function

        Public Function FindField(paramName As String) As Field
            Return FFields.Find(paramName)
        End Function

        Public Sub First()
        End Sub

        Public Sub [Next]()
        End Sub

        Public Sub Append()
        End Sub

        Public Sub Post()
        End Sub

        Public Sub DisableControls()
        End Sub

        Public Sub EnableControls()
        End Sub
    End Class

    Public Class Field
        Private ReadOnly FFieldName As String

        Friend Sub New(paramFieldName As String)
            FFieldName = paramFieldName
        End Sub

        Public ReadOnly Property FieldName As String
            Get
                Return FFieldName
            End Get
        End Property

        Public Property Value As Object = DBNull.Value

        Public Property AsString As String
            Get
                Return If(IsDBNull(Value) OrElse Value Is Nothing, String.Empty, Convert.ToString(Value))
            End Get
            Set(value As String)
                Me.Value = value
            End Set
        End Property

        Public Property AsFloat As Double
            Get
                Return If(IsDBNull(Value) OrElse Value Is Nothing, 0.0, Convert.ToDouble(Value))
            End Get
            Set(value As Double)
                Me.Value = value
            End Set
        End Property
    End Class

End Namespace
