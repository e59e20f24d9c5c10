Imports System.Data.SqlClient
Public Class SymeTra
#Region "private & public Properties"
    Private FDtMaster As DataTable
    Public Property DtMaster() As DataTable
        Get
            Return FDtMaster
        End Get
        Set(ByVal value As DataTable)
            FDtMaster = value
        End Set
    End Property
    Private FSQL As String
    ''' <summary>
    ''' Assigning SQL rebuilds DtParameter from scratch with the current StartChar and EndChar.
    ''' Changing either marker later has no effect until SQL is assigned again.
    ''' </summary>
    Public Property SQL() As String
        Get
            Return FSQL
        End Get
        Set(ByVal value As String)
            FSQL = value
            ' Clearing first means each assignment yields exactly one row per placeholder found in
            ' the new text, with no rows left over from an earlier SQL.
            DtParameter.Rows.Clear()
            ParseParameters(SQL, Me.StartChar, Me.EndChar)
        End Set
    End Property
    ''' <summary>
    ''' Working buffer for GenerateScript. Each Replace call rewrites it in place, removing one
    ''' placeholder at a time.
    ''' </summary>
    Private FGeneratedScript As String
    Private Property GeneratedScript() As String
        Get
            Return FGeneratedScript
        End Get
        Set(ByVal value As String)
            FGeneratedScript = value
        End Set
    End Property

    ''' <summary>
    ''' Separate working buffer for GenerateScriptWithoutDateBinding, so the two generators never
    ''' disturb each other's text.
    ''' </summary>
    Private FGeneratedScriptWithoutDateBinding As String
    Private Property GeneratedScriptWithoutDateBinding() As String
        Get
            Return FGeneratedScriptWithoutDateBinding
        End Get
        Set(ByVal value As String)
            FGeneratedScriptWithoutDateBinding = value
        End Set
    End Property
    Private FDtParameter As DataTable
    ''' <summary>
    ''' One row per placeholder occurrence, in text order, with columns ParameterName, Type (the
    ''' char after EndChar) and Value. Value is null until a SetParameter call fills it, and it
    ''' stores the SQL literal exactly as it will be spliced in.
    ''' </summary>
    Public Property DtParameter() As DataTable
        Get
            Return FDtParameter
        End Get
        Set(ByVal value As DataTable)
            FDtParameter = value
        End Set
    End Property
    Private FStartChar As Char
    Public Property StartChar() As Char
        Get
            Return FStartChar
        End Get
        Set(ByVal value As Char)
            FStartChar = value
        End Set
    End Property
    Private FEndChar As Char
    Public Property EndChar() As Char
        Get
            Return FEndChar
        End Get
        Set(ByVal value As Char)
            FEndChar = value
        End Set
    End Property
#End Region


    ''' <summary>
    ''' The markers and the table must exist before SQL is assigned, because the SQL setter clears
    ''' DtParameter and parses with StartChar and EndChar.
    ''' </summary>
    Public Sub New(ByVal sSql As String)
        StartChar = "@"c
        EndChar = "#"c
        DtParameter = New DataTable("sqlParameter")
        With DtParameter
            .Columns.Add("ParameterName", GetType(String))
            .Columns.Add("Type", GetType(Char))
            .Columns.Add("Value", GetType(String))
        End With
        ' Going through the property rather than the field triggers parsing, so a new instance
        ' already lists its placeholders.
        SQL = sSql
    End Sub

    Private Sub ParseParameters(ByVal SqlString As String, ByVal startChar As Char, ByVal endChar As Char)
        Dim ParamName As String = ""
        Dim sLen As Integer = SqlString.Length
        Dim i, j, StartPos, EndPos As Integer
        Dim chType As Char
        Try
            ' The outer loop keeps going after a match, so every placeholder is recorded. A name
            ' used twice produces two rows.
            For i = 0 To sLen - 1
                SqlString.Substring(i, 1)
                If SqlString.Substring(i, 1) = startChar Then
                    StartPos = i
                    EndPos = -1
                    ' Meeting another StartChar before any EndChar abandons this candidate, so a
                    ' stray '@' without '#' adds no row.
                    For j = i + 1 To sLen - 1
                        If SqlString.Substring(j, 1) = startChar Then
                            Exit For
                        End If
                        If SqlString.Substring(j, 1) = endChar Then
                            EndPos = j
                            ' If EndChar is the last character, this Substring throws. The Catch
                            ' then shows a message, and parsing stops with only the rows found so
                            ' far.
                            chType = CChar(SqlString.Substring(j + 1, 1))
                            Exit For
                        End If
                    Next
                    If EndPos <> -1 Then
                        ParamName = SqlString.Substring(StartPos + 1, EndPos - (StartPos + 1))
                        SetParameterName(ParamName, chType)
                    End If
                End If
            Next
        Catch excp As System.Exception
            MessageBox.Show("Exception with message: " + excp.Message, "Command Error ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a row with Value left null. The Replace methods' "Value Is Not Null" filter therefore
    ''' skips it until SetParameter runs.
    ''' </summary>
    Private Sub SetParameterName(ByVal parameterName As String, ByVal parameterType As Char)
        Try
            Dim newRow As DataRow = DtParameter.NewRow
            newRow("ParameterName") = parameterName
            newRow("Type") = parameterType
            DtParameter.Rows.Add(newRow)
        Catch excp As System.Exception
            MessageBox.Show("Exception with message: " + excp.Message, "Command Error ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Replaces at most one placeholder in GeneratedScript, the first one in the text whose name
    ''' matches. GenerateScript calls this once per DtParameter row, so a name that occurs twice is
    ''' replaced twice, each call taking the next remaining occurrence.
    ''' </summary>
    Private Sub Replace(ByVal ParameterName As String, Optional ByVal IsExecuteToDatabase As Boolean = False)
        ' A quote in the name would end the quoted literal in the DataTable.Select filter built
        ' below, so such names are left untouched.
        If ParameterName.Contains("'") Then Return

        Dim sqlstr As String = GeneratedScript
        Dim ParamName As String = ""
        Dim sLen As Integer = sqlstr.Length
        Dim i, j, StartPos, EndPos As Integer
        Dim chType As Char
        Try
            For i = 0 To sLen - 1
                sqlstr.Substring(i, 1)
                If sqlstr.Substring(i, 1) = StartChar Then
                    StartPos = i
                    EndPos = -1
                    For j = i + 1 To sLen - 1
                        If sqlstr.Substring(j, 1) = StartChar Then
                            Exit For
                        End If
                        If sqlstr.Substring(j, 1) = EndChar Then
                            EndPos = j
                            chType = CChar(sqlstr.Substring(j + 1, 1))
                            Exit For
                        End If
                    Next
                    If EndPos <> -1 Then
                        ParamName = sqlstr.Substring(StartPos + 1, EndPos - (StartPos + 1))
                        Dim rows() As DataRow
                        ' Looks up the given name rather than the placeholder just found. Only a
                        ' row that already holds a value qualifies, and with duplicate rows
                        ' rows(0) is the one carrying it.
                        Dim srow As String = String.Format("ParameterName='{0}' And Value Is Not Null", ParameterName)
                        rows = DtParameter.Select(srow)
                        ' With no valued row for this name, the scan ends at once and every
                        ' occurrence of the placeholder stays in the text.
                        If rows.Length = 0 Then Exit For
                        ' Placeholders for other names are skipped, and the scan moves on to the
                        ' next StartChar.
                        If rows(0)("ParameterName").ToString = ParamName Then
                            Dim fieldvalue As String = CStr(rows(0)("Value"))
                            ' Only when executing: a value starting with a quote, such as 'abc',
                            ' becomes N'abc', the SQL Server Unicode string literal form.
                            If IsExecuteToDatabase Then
                                If fieldvalue.Length > 0 Then
                                    If fieldvalue.Substring(0, 1).ToString = "'" Then
                                        fieldvalue = "N" + fieldvalue
                                    End If
                                End If
                            End If
                            ' Inserting before removing keeps StartPos and EndPos valid. For
                            ' "x=@A#n" with value 5, StartPos=2 and EndPos=4. Inserting at 6 gives
                            ' "x=@A#n5", and removing 4 characters from 2 gives "x=5".
                            Me.GeneratedScript = Me.GeneratedScript.Insert(EndPos + 2, fieldvalue)
                            Me.GeneratedScript = Me.GeneratedScript.Remove(StartPos, EndPos - StartPos + 2)
                            ' Stopping after one replacement matters because StartPos and EndPos
                            ' were measured on sqlstr, the text before this edit.
                            Exit For
                        End If
                    End If
                End If
            Next
        Catch excp As System.Exception
            MessageBox.Show("Exception with message: " + excp.Message, "Command Error ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Works like Replace but on GeneratedScriptWithoutDateBinding. It also forces fixed literals
    ''' for two access-location parameters.
    ''' </summary>
    Private Sub ReplaceWithoutDateBinding(ByVal ParameterName As String, Optional ByVal IsExecuteToDatabase As Boolean = False)
        If ParameterName.Contains("'") Then Return

        Dim sqlstr As String = GeneratedScriptWithoutDateBinding
        Dim ParamName As String = ""
        Dim sLen As Integer = sqlstr.Length
        Dim i, j, StartPos, EndPos As Integer
        Dim chType As Char
        Try
            For i = 0 To sLen - 1
                sqlstr.Substring(i, 1)
                If sqlstr.Substring(i, 1) = StartChar Then
                    StartPos = i
                    EndPos = -1
                    For j = i + 1 To sLen - 1
                        If sqlstr.Substring(j, 1) = StartChar Then
                            Exit For
                        End If
                        If sqlstr.Substring(j, 1) = EndChar Then
                            EndPos = j
                            chType = CChar(sqlstr.Substring(j + 1, 1))
                            Exit For
                        End If
                    Next
                    If EndPos <> -1 Then
                        ParamName = sqlstr.Substring(StartPos + 1, EndPos - (StartPos + 1))
                        Dim rows() As DataRow
                        Dim srow As String = String.Format("ParameterName='{0}' And Value Is Not Null", ParameterName)
                        rows = DtParameter.Select(srow)
                        If rows.Length = 0 Then Exit For
                        If rows(0)("ParameterName").ToString = ParamName Then
                            Dim fieldvalue As String = CStr(rows(0)("Value"))

                            ' These overrides apply only after the name passes the "Value Is Not
                            ' Null" lookup above, so the parameter still needs some value set for
                            ' them to take effect.
                            If ParameterName = "AccessibleLocationIsFiltered" Then
                                fieldvalue = "'N'"
                            ElseIf ParameterName = "AccessibleLocationFilter" Then
                                fieldvalue = "''"
                            End If

                            If IsExecuteToDatabase Then
                                If fieldvalue.Length > 0 Then
                                    If fieldvalue.Substring(0, 1).ToString = " '" Then
                                        fieldvalue = "N" + fieldvalue
                                    End If
                                End If
                            End If
                            ' Same insert-then-remove splice as Replace, applied to this
                            ' generator's own buffer.
                            Me.GeneratedScriptWithoutDateBinding = Me.GeneratedScriptWithoutDateBinding.Insert(EndPos + 2, fieldvalue)
                            Me.GeneratedScriptWithoutDateBinding = Me.GeneratedScriptWithoutDateBinding.Remove(StartPos, EndPos - StartPos + 2)
                            Exit For
                        End If
                    End If
                End If
            Next
        Catch excp As System.Exception
            MessageBox.Show("Exception with message: " + excp.Message, "Command Error ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Dispatches an untyped value by the placeholder's type code. DBNull becomes the bare literal
    ''' NULL. Other values are converted and passed on to the typed overloads: 's' to the String
    ''' overload, 'n' and 'l' to Decimal, 'd' and 't' to Date. Only the first row with this name
    ''' receives the value.
    ''' </summary>
    Public Sub SetParameter(ByVal ParamName As String, ByVal ParamValue As Object)
        Try
            Dim rows() As DataRow
            Dim srow As String = String.Format("ParameterName='{0}'", ParamName)
            rows = DtParameter.Select(srow)
            If rows.Length > 0 Then
                ' The type code is taken from the text, so a placeholder like @X#s and one like
                ' @X#S behave the same.
                Select Case rows(0)("Type").ToString
                    Case "s", "S"
                        If IsDBNull(ParamValue) Then
                            rows(0)("value") = String.Format("{0}", "NULL")
                        Else
                            SetParameter(ParamName, ParamValue.ToString)
                        End If
                    Case "n", "N"
                        If IsDBNull(ParamValue) Then
                            rows(0)("value") = "NULL"
                        Else
                            Dim dec As Decimal = Convert.ToDecimal(ParamValue)
                            SetParameter(ParamName, dec)
                        End If
                    Case "l", "L"
                        If IsDBNull(ParamValue) Then
                            rows(0)("value") = "NULL"
                        Else
                            ' Type 'l' goes through Int64 first, which rejects fractional or
                            ' out-of-range values. In the Decimal overload, 'l' falls to Case
                            ' Else, so 42 is stored as '42'.
                            Dim dec As Decimal = CType(Convert.ToInt64(ParamValue), Decimal)
                            SetParameter(ParamName, dec)
                        End If
                    Case "d", "D"
                        If IsDBNull(ParamValue) Then
                            rows(0)("value") = "NULL"
                        Else
                            Dim tempParam As Date = Convert.ToDateTime(ParamValue)
                            SetParameter(ParamName, tempParam)
                        End If
                    Case "t", "T"
                        If IsDBNull(ParamValue) Then
                            rows(0)("value") = "NULL"
                        Else
                            Dim tempParam As Date = Convert.ToDateTime(ParamValue)
                            SetParameter(ParamName, tempParam)
                        End If
                    Case Else
                        If IsDBNull(ParamValue) Then
                            rows(0)("value") = "NULL"
                        Else
                            ' Any other type code is stored as a quoted string with embedded
                            ' quotes doubled, so O'Neil becomes 'O''Neil'.
                            rows(0)("value") = String.Format("'{0}'", ParamValue.ToString.Replace("'", "''"))
                        End If
                End Select
            Else
                ' An unknown name leaves the table untouched and shows the full SQL, which makes
                ' it easier to see which placeholders were parsed.
                MessageBox.Show(String.Format("Parameter {0} is not exists in the command.{1}{1}{2}", ParamName, vbCrLf, SQL), "Command Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch excp As System.Exception
            MessageBox.Show(String.Format("Exception with message: {0}{1}{1}{2}", excp.Message, vbCrLf, SQL), "Command Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Nothing is treated as an empty string. With ReplaceQuote False, the text is stored verbatim
    ''' and a string placeholder is not wrapped in quotes, so the caller must supply a complete
    ''' literal.
    ''' </summary>
    Public Sub SetParameter(ByVal ParamName As String, ByVal ParamValue As String, Optional ByVal ReplaceQuote As Boolean = True)
        Try
            Dim rows() As DataRow
            Dim srow As String = String.Format("ParameterName='{0}'", ParamName)
            rows = DtParameter.Select(srow)
            If rows.Length > 0 Then
                Dim v As String = String.Empty
                If ParamValue Is Nothing Then ParamValue = String.Empty
                If ReplaceQuote Then
                    v = ParamValue.Replace("'", "''")
                Else
                    v = ParamValue
                End If
                Select Case rows(0)("Type").ToString
                    Case "s", "S"
                        If ReplaceQuote Then
                            rows(0)("value") = String.Format("'{0}'", v)
                        Else
                            rows(0)("value") = String.Format("{0}", v)
                        End If
                    Case "n", "N"
                        ' Numeric placeholders take the text as given, with no quoting or
                        ' validation.
                        rows(0)("value") = v
                    Case "d", "D"
                        Dim tempParam As Date = New Date
                        ' DateTime.Parse uses the current culture. Text that does not parse
                        ' throws, the Catch shows a message, and the previous value stays.
                        tempParam = DateTime.Parse(v)
                        ' Dates are written as 'yyyy-MM-dd' and date-times as 'yyyy-MM-dd
                        ' HH:mm:ss', so the spliced literal does not depend on the machine's
                        ' regional format.
                        rows(0)("value") = String.Format("'{0}'", tempParam.ToString("yyyy-MM-dd"))
                    Case "t", "T"
                        Dim tempParam As Date = New Date
                        tempParam = DateTime.Parse(v)
                        rows(0)("value") = String.Format("'{0}'", tempParam.ToString("yyyy-MM-dd HH:mm:ss"))
                    Case Else
                        rows(0)("value") = String.Format("'{0}'", v)
                End Select
            Else
                MessageBox.Show(String.Format("Parameter {0} is not exists in the command ", ParamName), "Command Error ", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch excp As System.Exception
            MessageBox.Show("Exception with message: " + excp.Message, "Command Error ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    Public Sub SetParameter(ByVal ParamName As String, ByVal ParamValue As Date)
        Try
            Dim rows() As DataRow
            Dim srow As String = String.Format("ParameterName='{0}'", ParamName)
            rows = DtParameter.Select(srow)
            If rows.Length > 0 Then
                Select Case rows(0)("Type").ToString
                    Case "s", "S"
                        ' For string and other types, the date is formatted with the current
                        ' culture's default pattern rather than a fixed one.
                        rows(0)("value") = String.Format("'{0}'", ParamValue)
                    Case "n", "N"
                        ' Assigning a Date to the string Value column stores its culture-dependent
                        ' text unquoted.
                        rows(0)("value") = ParamValue
                    Case "d", "D"
                        rows(0)("value") = String.Format("'{0}'", ParamValue.ToString("yyyy-MM-dd"))
                    Case "t", "T"
                        rows(0)("value") = String.Format("'{0}'", ParamValue.ToString("yyyy-MM-dd HH:mm:ss"))
                    Case Else
                        rows(0)("value") = String.Format("'{0}'", ParamValue)
                End Select
            Else
                MessageBox.Show(String.Format("Parameter {0} is not exists in the command ", ParamName), "Command Error ", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch excp As System.Exception
            MessageBox.Show("Exception with message: " + excp.Message, "Command Error ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    Public Sub SetParameter(ByVal ParamName As String, ByVal ParamValue As Integer)
        Try
            Dim rows() As DataRow
            Dim srow As String = String.Format("ParameterName='{0}'", ParamName)
            rows = DtParameter.Select(srow)
            If rows.Length > 0 Then
                Select Case rows(0)("Type").ToString
                    Case "s", "S"
                        rows(0)("value") = String.Format("'{0}'", ParamValue)
                    Case "n", "N"
                        ' A numeric placeholder gets the integer's text, unquoted.
                        rows(0)("value") = ParamValue
                    Case "d", "D"
                        rows(0)("value") = String.Format("'{0}'", ParamValue.ToString("yyyy-MM-dd"))
                    Case "t", "T"
                        rows(0)("value") = String.Format("'{0}'", ParamValue.ToString("yyyy-MM-dd HH:mm:ss"))
                    Case Else
                        rows(0)("value") = String.Format("'{0}'", ParamValue)
                End Select
            Else
                MessageBox.Show(String.Format("Parameter {0} is not exists in the command ", ParamName), "Command Error ", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch excp As System.Exception
            MessageBox.Show("Exception with message: " + excp.Message, "Command Error ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    Public Sub SetParameter(ByVal ParamName As String, ByVal ParamValue As Decimal)
        Try
            Dim rows() As DataRow
            Dim srow As String = String.Format("ParameterName='{0}'", ParamName)
            rows = DtParameter.Select(srow)
            If rows.Length > 0 Then
                Select Case rows(0)("Type").ToString
                    Case "s", "S"
                        rows(0)("value") = String.Format("'{0}'", ParamValue)
                    Case "n", "N"
                        ' Invariant culture keeps the decimal point a '.', so 1234.5 becomes
                        ' 1234.5 and not 1234,5 under a comma locale.
                        rows(0)("value") = ParamValue.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    Case "d", "D"
                        rows(0)("value") = String.Format("'{0}'", ParamValue.ToString("yyyy-MM-dd"))
                    Case "t", "T"
                        rows(0)("value") = String.Format("'{0}'", ParamValue.ToString("yyyy-MM-dd HH:mm:ss"))
                    Case Else
                        ' Here String.Format uses the current culture and adds quotes.
                        rows(0)("value") = String.Format("'{0}'", ParamValue)
                End Select
            Else
                MessageBox.Show(String.Format("Parameter {0} is not exists in the command ", ParamName), "Command Error ", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch excp As System.Exception
            MessageBox.Show("Exception with message: " + excp.Message, "Command Error ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Fills placeholders in caller-supplied text using the names and values parsed from SQL.
    ''' Placeholders in sqlstr that SQL did not contain, or that have no value, are left as written.
    ''' </summary>
    Public Function GenerateScript(ByVal sqlstr As String, Optional ByVal IsExecuteToDatabase As Boolean = False) As String
        GeneratedScript = sqlstr
        Try
            For Each newRow As DataRow In Me.DtParameter.Rows
                Replace(CStr(newRow("ParameterName")), IsExecuteToDatabase)
            Next
        Catch excp As System.Exception
            MessageBox.Show("Exception with message: " + excp.Message, "Command Error ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Return GeneratedScript
    End Function

    ''' <summary>
    ''' Starts from SQL and calls Replace once per parameter row in table order. Placeholders
    ''' without a value remain in the returned text.
    ''' </summary>
    Public Function GenerateScript(Optional ByVal IsExecuteToDatabase As Boolean = False) As String
        GeneratedScript = SQL
        Try
            For Each newRow As DataRow In Me.DtParameter.Rows
                Replace(CStr(newRow("ParameterName")), IsExecuteToDatabase)
            Next
        Catch excp As System.Exception
            MessageBox.Show("Exception with message: " + excp.Message, "Command Error ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Return GeneratedScript
    End Function

    ''' <summary>
    ''' Produces SQL with the DateFrom, DateTo and AsAtDate placeholders left unreplaced. It never
    ''' adds the N prefix, because it passes False.
    ''' </summary>
    Public Function GenerateScriptWithoutDateBinding() As String
        GeneratedScriptWithoutDateBinding = SQL
        Try
            ' This DataTable.Select filter drops the three date parameters, so
            ' ReplaceWithoutDateBinding is never called for them.
            Dim newRows() As DataRow = Me.DtParameter.Select("ParameterName NOT IN ('DateFrom', 'DateTo', 'AsAtDate')")

            For Each newRow As DataRow In newRows
                ReplaceWithoutDateBinding(CStr(newRow("ParameterName")), False)
            Next
        Catch excp As System.Exception
            MessageBox.Show("Exception with message: " + excp.Message, "Command Error ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Return GeneratedScriptWithoutDateBinding
    End Function

    ''' <summary>
    ''' Runs the generated text as a query and returns every row. There is no Catch here, so SQL
    ''' errors propagate to the caller, unlike the message boxes used elsewhere.
    ''' </summary>
    Public Function ExecuteDataTable(ByVal paramMyConnection As SqlConnection) As DataTable
        Dim retDT As New DataTable
        ' GenerateScript() is called with its default of False, so string values are sent without
        ' the N prefix.
        Using sqlcommand As New SqlCommand(GenerateScript(), paramMyConnection)
            sqlcommand.CommandType = CommandType.Text
            ' Ten minutes, in seconds.
            sqlcommand.CommandTimeout = 600
            Using odapt As New SqlDataAdapter(sqlcommand)
                odapt.Fill(retDT)
            End Using
        End Using
        Return retDT
    End Function
    ''' <summary>
    ''' Returns True only if ExecuteNonQuery finishes. Any failure throws instead of returning
    ''' False, and the connection is expected to be open already.
    ''' </summary>
    Public Function ExecuteNonQueryCommand(ByVal paramMyConnection As SqlConnection) As Boolean
        Dim result As Boolean = False
        Using sqlcommand As New SqlCommand(GenerateScript(), paramMyConnection)
            sqlcommand.CommandType = CommandType.Text
            sqlcommand.CommandTimeout = 600
            sqlcommand.ExecuteNonQuery()
            result = True
        End Using
        Return result
    End Function
End Class
