' Stand-in for FlexCel.Report.FlexCelReport (TMS FlexCel, not available here). FlexCel fills the
' <#table.field> tags of a template; nothing served does that, so this stand-in writes each table
' given to AddTable to a worksheet of its own name (a header row of column names, then the rows),
' through ClosedXML. An .xlsx/.xlsm template is the starting workbook (its sheets of those names
' are overwritten); any other template (.xls) gives a new workbook. The output is .xlsx content
' whatever its file name.
Imports System.IO
Imports ClosedXML.Excel

Namespace Global.FlexCel.Report

    Public Class FlexCelReport

        Private ReadOnly FTables As New List(Of KeyValuePair(Of String, DataTable))

        Public Sub New(ByVal paramAllowOverwritingFiles As Boolean)
        End Sub

        Public Sub AddTable(ByVal paramTableName As String, ByVal paramTable As DataTable)
            FTables.Add(New KeyValuePair(Of String, DataTable)(paramTableName, paramTable))
        End Sub

        Public Sub Run(ByVal paramTemplateFile As String, ByVal paramOutputFile As String)
            If Not File.Exists(paramTemplateFile) Then Throw New FileNotFoundException("Template not found: " & paramTemplateFile, paramTemplateFile)
            Dim strExtension As String = Path.GetExtension(paramTemplateFile).ToLowerInvariant()
            Using myWorkbook As XLWorkbook = If(strExtension = ".xlsx" OrElse strExtension = ".xlsm", New XLWorkbook(paramTemplateFile), New XLWorkbook())
                For Each myEntry As KeyValuePair(Of String, DataTable) In FTables
                    WriteSheet(myWorkbook, SheetName(myEntry.Key), myEntry.Value)
                Next
                ' Saved through a stream, so any output file name (such as .xls) is accepted.
                Using myStream As New MemoryStream()
                    myWorkbook.SaveAs(myStream)
                    File.WriteAllBytes(paramOutputFile, myStream.ToArray())
                End Using
            End Using
        End Sub

        Private Shared Sub WriteSheet(ByVal paramWorkbook As XLWorkbook, ByVal paramSheetName As String, ByVal paramTable As DataTable)
            Dim mySheet As IXLWorksheet = Nothing
            If paramWorkbook.Worksheets.TryGetWorksheet(paramSheetName, mySheet) Then
                mySheet.Clear()
            Else
                mySheet = paramWorkbook.Worksheets.Add(paramSheetName)
            End If
            For c As Integer = 0 To paramTable.Columns.Count - 1
                mySheet.Cell(1, c + 1).Value = paramTable.Columns(c).ColumnName
            Next
            For r As Integer = 0 To paramTable.Rows.Count - 1
                For c As Integer = 0 To paramTable.Columns.Count - 1
                    Dim myValue As Object = paramTable.Rows(r)(c)
                    If Not IsDBNull(myValue) Then mySheet.Cell(r + 2, c + 1).Value = myValue
                Next
            Next
        End Sub

        ''' <summary>
        ''' A worksheet name Excel accepts: at most 31 characters, none of : \ / ? * [ ].
        ''' </summary>
        Private Shared Function SheetName(ByVal paramName As String) As String
            Dim strName As String = If(paramName, String.Empty)
            For Each myChar As Char In ":\/?*[]"
                strName = strName.Replace(myChar, "_"c)
            Next
            If strName.Length = 0 Then strName = "Sheet"
            Return If(strName.Length > 31, strName.Substring(0, 31), strName)
        End Function

    End Class

End Namespace
