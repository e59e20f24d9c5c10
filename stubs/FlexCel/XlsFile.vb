' Stand-in for FlexCel.XlsAdapter.XlsFile (TMS FlexCel, not available here), read side only:
' ExcelDataReader reads the .xls/.xlsx file (a password-protected one with Password set), and
' ExcelNumberFormat gives a cell's text as its number format shows it. Rows and columns are
' 1-based; the "index" of a cell is its position among the non-empty cells of its row.
Imports System.Globalization
Imports System.IO
Imports ExcelDataReader
Imports FlexCel.Core

Namespace Global.FlexCel.XlsAdapter

    Public Class XlsFile

        ''' <summary>One stored cell: its 1-based column, value and number format.</summary>
        Private Class XlsCell
            Public Column As Integer
            Public Value As Object
            Public NumberFormat As String
        End Class

        Private FSheets As New List(Of List(Of List(Of XlsCell)))
        Private FActiveSheet As Integer = 1

        Shared Sub New()
            ' .xls files keep their text in code pages that net48 knows only through this provider.
            System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)
        End Sub

        Public Sub New(ByVal paramAllowOverwritingFiles As Boolean)
        End Sub

        ''' <summary>
        ''' The password to open an encrypted workbook with; Nothing for a plain one.
        ''' </summary>
        Public Property Password As String

        Public Sub Open(ByVal paramFileName As String)
            Dim mySheets As New List(Of List(Of List(Of XlsCell)))
            Using myStream As New FileStream(paramFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Using myReader As IExcelDataReader = ExcelReaderFactory.CreateReader(myStream, New ExcelReaderConfiguration With {.Password = Password})
                    Do
                        Dim myRows As New List(Of List(Of XlsCell))
                        While myReader.Read()
                            Dim myCells As New List(Of XlsCell)
                            For i As Integer = 0 To myReader.FieldCount - 1
                                Dim myValue As Object = myReader.GetValue(i)
                                If myValue IsNot Nothing AndAlso Not IsDBNull(myValue) Then
                                    myCells.Add(New XlsCell With {.Column = i + 1, .Value = myValue, .NumberFormat = myReader.GetNumberFormatString(i)})
                                End If
                            Next
                            myRows.Add(myCells)
                        End While
                        ' Trailing rows without a cell are not part of the used range.
                        While myRows.Count > 0 AndAlso myRows(myRows.Count - 1).Count = 0
                            myRows.RemoveAt(myRows.Count - 1)
                        End While
                        mySheets.Add(myRows)
                    Loop While myReader.NextResult()
                End Using
            End Using
            FSheets = mySheets
            FActiveSheet = 1
        End Sub

        Public ReadOnly Property SheetCount As Integer
            Get
                Return FSheets.Count
            End Get
        End Property

        ''' <summary>The 1-based sheet the other members read.</summary>
        Public Property ActiveSheet As Integer
            Get
                Return FActiveSheet
            End Get
            Set(ByVal value As Integer)
                If value < 1 OrElse value > FSheets.Count Then Throw New ArgumentOutOfRangeException("ActiveSheet")
                FActiveSheet = value
            End Set
        End Property

        Private ReadOnly Property Rows As List(Of List(Of XlsCell))
            Get
                Return FSheets(FActiveSheet - 1)
            End Get
        End Property

        Public ReadOnly Property RowCount As Integer
            Get
                Return Rows.Count
            End Get
        End Property

        ''' <summary>The last used column of the active sheet.</summary>
        Public ReadOnly Property ColCount As Integer
            Get
                Dim myMax As Integer = 0
                For Each myRow As List(Of XlsCell) In Rows
                    If myRow.Count > 0 Then myMax = Math.Max(myMax, myRow(myRow.Count - 1).Column)
                Next
                Return myMax
            End Get
        End Property

        ''' <summary>How many non-empty cells the row has.</summary>
        Public Function ColCountInRow(ByVal paramRow As Integer) As Integer
            If paramRow < 1 OrElse paramRow > Rows.Count Then Return 0
            Return Rows(paramRow - 1).Count
        End Function

        ''' <summary>The column of the paramIndex-th non-empty cell of the row.</summary>
        Public Function ColFromIndex(ByVal paramRow As Integer, ByVal paramIndex As Integer) As Integer
            Return Rows(paramRow - 1)(paramIndex - 1).Column
        End Function

        ''' <summary>
        ''' The value of the paramIndex-th non-empty cell of the row. paramXF (the cell format
        ''' index) is given back as the cell's index.
        ''' </summary>
        Public Function GetCellValueIndexed(ByVal paramRow As Integer, ByVal paramIndex As Integer, ByRef paramXF As Integer) As Object
            paramXF = paramIndex
            Return Rows(paramRow - 1)(paramIndex - 1).Value
        End Function

        ''' <summary>The text of the cell at (row, column) as its number format shows it.</summary>
        Public Function GetStringFromCell(ByVal paramRow As Integer, ByVal paramColumn As Integer) As TRichString
            If paramRow < 1 OrElse paramRow > Rows.Count Then Return New TRichString(String.Empty)
            Dim myCell As XlsCell = Rows(paramRow - 1).Find(Function(c) c.Column = paramColumn)
            If myCell Is Nothing Then Return New TRichString(String.Empty)
            Return New TRichString(FormatCell(myCell))
        End Function

        Private Shared Function FormatCell(ByVal paramCell As XlsCell) As String
            Dim myValue As Object = paramCell.Value
            If TypeOf myValue Is String Then Return DirectCast(myValue, String)
            If TypeOf myValue Is Boolean Then Return If(DirectCast(myValue, Boolean), "TRUE", "FALSE")
            If Not String.IsNullOrEmpty(paramCell.NumberFormat) Then
                Dim myFormat As New ExcelNumberFormat.NumberFormat(paramCell.NumberFormat)
                If myFormat.IsValid Then Return myFormat.Format(myValue, CultureInfo.CurrentCulture)
            End If
            Return Convert.ToString(myValue, CultureInfo.CurrentCulture)
        End Function

    End Class

End Namespace
