' Loads an Excel workbook through FlexCel into a DataSet of string tables, one per sheet, then
' reshapes it into DatasetForProcessing, where the first row of a sheet supplies the column names
' and the remaining rows become the data. DoImportFile fills the private FDatasetImported, then
' calls DoDatasetForProcessing for the first sheet only, or, through the three-argument overload
' with bImportAll set, DoDatasetAllForProcessing for every sheet. Both datasets are replaced on
' each import. Failures are not thrown to the caller; each one is appended to ErrMessage as text,
' so callers must check ErrMessage after importing.
Imports FlexCel.Core
Imports FlexCel.XlsAdapter

Public Class SmartExcelLib
    Private FDatasetImported As DataSet
    Private FDatasetForProcessing As DataSet
    Private FErrMessage As New SmartAccErrMsgList
    ''' <summary>
    ''' Set only while DoImportFileEncrypted runs and read by the two-argument DoImportFile when it
    ''' opens the file; Nothing otherwise.
    ''' </summary>
    Private FOpenPassword As String

    Public Property DatasetForProcessing As DataSet
        Get
            Return FDatasetForProcessing
        End Get
        Set(ByVal value As DataSet)
            FDatasetForProcessing = value
        End Set
    End Property

    Public Property ErrMessage As SmartAccErrMsgList
        Get
            Return FErrMessage
        End Get
        Set(ByVal value As SmartAccErrMsgList)
            ' Replacing the list changes where later import errors are collected; this class only
            ' adds to it, so messages accumulate across imports.
            FErrMessage = value
        End Set
    End Property

    ''' <summary>
    ''' Errors are added to ErrMessage.
    ''' </summary>
    Public Sub DoImportFile(ByVal FileName As String, ByVal Formatted As Boolean)
        Try
            Dim xls As New XlsFile(False)
            xls.Password = FOpenPassword
            xls.Open(FileName)

            ' A new DataSet on each call, so tables from an earlier import are discarded; sheet i
            ' becomes table "Sheet" & i whatever the sheet's real name is.
            FDatasetImported = New DataSet("Import")
            Dim sheets = xls.SheetCount
            For i = 1 To sheets
                xls.ActiveSheet = i

                Dim Dt = FDatasetImported.Tables.Add("Sheet" & i.ToString)
                Dt.BeginLoadData()
                Try
                    ' ColCount is read for the active sheet, so each table gets as many columns as
                    ' its own sheet, named by column letter (A, B, ...).
                    Dim col = xls.ColCount
                    Dim rw As String()

                    For c = 1 To col
                        Dt.Columns.Add(FlxConsts.EncodeColumn(c), GetType(String))
                    Next
                    ' One buffer of length col serves every row; Array.Clear resets it so cells
                    ' missing from a row stay Nothing instead of keeping the previous row's
                    ' values.
                    rw = New String(col - 1) {}


                    For r = 1 To xls.RowCount
                        Array.Clear(rw, 0, rw.Length)
                        ' Walks only the cells stored in the row, by index; ColFromIndex maps an
                        ' index to its real column, e.g. a row with cells only in B and D has
                        ' ColCountInRow 2, index 2 gives column 4 (rw(3)) and index 1 gives column
                        ' 2 (rw(1)).
                        For c = xls.ColCountInRow(r) To 1 Step -1
                            Dim c1 = xls.ColFromIndex(r, c)
                            If (Formatted = True) Then
                                ' Formatted mode takes the text as Excel displays it, with number
                                ' formats applied.
                                Dim rs As TRichString = xls.GetStringFromCell(r, c1)

                                rw(c1 - 1) = rs.Value
                            Else
                                Dim idx As Integer = 0
                                ' Raw mode reads by cell index; a formula cell returns a TFormula,
                                ' and its stored Result is used rather than the formula text.
                                Dim value As Object = xls.GetCellValueIndexed(r, c, idx)
                                If TypeOf (value) Is TFormula Then
                                    Dim formula As TFormula = CType(value, TFormula)
                                    rw(c1 - 1) = Convert.ToString(formula.Result)
                                Else
                                    rw(c1 - 1) = Convert.ToString(value)
                                End If
                            End If
                        Next

                        Dt.Rows.Add(rw)
                    Next
                Finally
                    ' EndLoadData in Finally restores normal notification and constraint checking
                    ' even if loading a row fails.
                    Dt.EndLoadData()
                End Try
            Next

            ' Exceptions raised during the conversion are caught and recorded inside
            ' DoDatasetForProcessing, so they never reach this Catch.
            DoDatasetForProcessing()

        Catch ex As Exception
            FErrMessage.Add(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' DoImportFile for a workbook that opens with a password (Nothing opens a plain one).
    ''' </summary>
    Public Sub DoImportFileEncrypted(ByVal FileName As String, ByVal Formatted As Boolean, ByVal Password As String)
        ' The password lives in the shared field only for this call; Finally clears it so a later
        ' plain DoImportFile does not open with it, even if the import throws.
        FOpenPassword = Password
        Try
            DoImportFile(FileName, Formatted)
        Finally
            FOpenPassword = Nothing
        End Try
    End Sub

    Private Sub DoDatasetForProcessing()
        FDatasetForProcessing = New DataSet

        Dim Dt = FDatasetForProcessing.Tables.Add()
        Dt.BeginLoadData()
        Try
            ' Row 0 of Sheet1 is the header row; if the sheet has no rows this throws, the error
            ' is recorded and the output table stays empty.
            Dim dr = FDatasetImported.Tables("Sheet1").Rows(0)

            'Create the columns first
            For Each dc As DataColumn In FDatasetImported.Tables("Sheet1").Columns
                ' Columns with an empty or missing header are dropped, since a missing cell holds
                ' DBNull, whose text is empty. Two equal headers make Columns.Add throw, which
                ' ends the whole conversion in the Catch.
                If Not String.IsNullOrEmpty(dr(dc).ToString) Then
                    Dt.Columns.Add(dr(dc).ToString, GetType(String))
                End If
            Next

            ' Skips the first row, which already supplied the headers.
            Dim bIsHeader As Boolean = True
            For Each sdr As DataRow In FDatasetImported.Tables("Sheet1").Rows
                If bIsHeader = True Then
                    bIsHeader = False
                    Continue For
                End If

                Dim ndr = Dt.NewRow
                ' Each kept column takes the value of the source column that gave its header.
                Dim k As Integer = 0
                For Each dc As DataColumn In FDatasetImported.Tables("Sheet1").Columns
                    If Not String.IsNullOrEmpty(dr(dc).ToString) Then
                        ' k advances only for kept columns, so it follows the order in which the
                        ' columns were added above; e.g. headers Id, blank, Name and row 1, x, Bob
                        ' give Id=1, Name=Bob.
                        ndr(k) = sdr(dc)
                        k += 1
                    End If
                Next
                Dt.Rows.Add(ndr)
            Next

        Catch ex As Exception
            FErrMessage.Add("Error while doing DoDatasetForProcessing")
            FErrMessage.Add(ex.ToString)
        Finally
            Dt.EndLoadData()
        End Try
    End Sub

    ''' <summary>
    ''' Same sheet loading as the two-argument DoImportFile but without the password step;
    ''' bImportAll chooses between converting only Sheet1 or every sheet.
    ''' </summary>
    Public Sub DoImportFile(ByVal FileName As String, ByVal Formatted As Boolean, ByVal bImportAll As Boolean)
        Try
            Dim xls As New XlsFile(False)
            xls.Open(FileName)

            FDatasetImported = New DataSet("Import")
            Dim sheets = xls.SheetCount
            For i = 1 To sheets
                xls.ActiveSheet = i

                Dim Dt = FDatasetImported.Tables.Add("Sheet" & i.ToString)
                Dt.BeginLoadData()
                Try
                    Dim col = xls.ColCount
                    Dim rw As String()

                    For c = 1 To col
                        Dt.Columns.Add(FlxConsts.EncodeColumn(c), GetType(String))
                    Next
                    rw = New String(col - 1) {}


                    For r = 1 To xls.RowCount
                        Array.Clear(rw, 0, rw.Length)
                        For c = xls.ColCountInRow(r) To 1 Step -1
                            Dim c1 = xls.ColFromIndex(r, c)
                            If (Formatted = True) Then
                                Dim rs As TRichString = xls.GetStringFromCell(r, c1)

                                rw(c1 - 1) = rs.Value
                            Else
                                Dim idx As Integer = 0
                                Dim value As Object = xls.GetCellValueIndexed(r, c, idx)
                                If TypeOf (value) Is TFormula Then
                                    Dim formula As TFormula = CType(value, TFormula)
                                    rw(c1 - 1) = Convert.ToString(formula.Result)
                                Else
                                    rw(c1 - 1) = Convert.ToString(value)
                                End If
                            End If
                        Next

                        Dt.Rows.Add(rw)
                    Next
                Finally
                    Dt.EndLoadData()
                End Try
            Next
            If bImportAll Then
                DoDatasetAllForProcessing()
            Else
                DoDatasetForProcessing()
            End If

        Catch ex As Exception
            FErrMessage.Add(ex.ToString)
        End Try
    End Sub

    Private Sub DoDatasetAllForProcessing()
        FDatasetForProcessing = New DataSet

        Try
            For Each sourceTable As DataTable In FDatasetImported.Tables
                ' Output tables keep the Sheet1, Sheet2, ... names of the imported tables.
                Dim Dt = FDatasetForProcessing.Tables.Add(sourceTable.TableName)
                Dt.BeginLoadData()

                Try
                    ' Each sheet uses its own first row as headers; a failure in one sheet is
                    ' logged with its name, the loop moves on to the next sheet, and the failed
                    ' table keeps whatever columns and rows were added before the error.
                    Dim dr = sourceTable.Rows(0)
                    'Create the columns first
                    For Each dc As DataColumn In sourceTable.Columns
                        If Not String.IsNullOrEmpty(dr(dc).ToString) Then
                            Dt.Columns.Add(dr(dc).ToString, GetType(String))
                        End If
                    Next

                    Dim bIsHeader As Boolean = True
                    For Each sdr As DataRow In sourceTable.Rows
                        If bIsHeader = True Then
                            bIsHeader = False
                            Continue For
                        End If

                        Dim ndr = Dt.NewRow
                        Dim k As Integer = 0
                        For Each dc As DataColumn In sourceTable.Columns
                            If Not String.IsNullOrEmpty(dr(dc).ToString) Then
                                ndr(k) = sdr(dc)
                                k += 1
                            End If
                        Next
                        Dt.Rows.Add(ndr)
                    Next

                Catch ex As Exception
                    FErrMessage.Add($"Error processing sheet '{sourceTable.TableName}'")
                    FErrMessage.Add(ex.ToString)
                Finally
                    Dt.EndLoadData()
                End Try
            Next

        Catch ex As Exception
            FErrMessage.Add("Error while doing DoDatasetForProcessing")
            FErrMessage.Add(ex.ToString)
        End Try
    End Sub

End Class
