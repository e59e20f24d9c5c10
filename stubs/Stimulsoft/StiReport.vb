' Stand-in for Stimulsoft.Report.StiReport (Stimulsoft Reports, not available here). No served
' package lays out .mrt templates, so this is a plain renderer: Load keeps the template and reads
' the components it names (from an XML template), Render turns the registered data into text
' lines (the report name, then each table: its name, a header of column names and its rows), and
' ExportDocument writes them as a PDF, or writes each table to a worksheet of an .xlsx (ClosedXML).
Imports System.IO
Imports System.Xml
Imports System.Xml.Linq
Imports ClosedXML.Excel
Imports Stimulsoft.Report.Components
Imports Stimulsoft.Report.Export

Namespace Global.Stimulsoft.Report

    Public Enum StiExportFormat
        Pdf = 1
        Excel = 2
    End Enum

    Public Enum StiReportLanguageType
        VB = 1
    End Enum

    Public Class StiReport

        Private ReadOnly FDataSets As New List(Of DataSet)
        Private ReadOnly FComponents As New List(Of StiComponent)
        Private FTemplate As Byte()
        Private FLines As List(Of String)

        Public Property EngineVersion As Engine.StiEngineVersion
        Public Property ScriptLanguage As StiReportLanguageType
        Public Property ReportAlias As String
        Public Property ReportName As String

        ''' <summary>Registers the tables of the data set. paramFlag is accepted and not used.</summary>
        Public Sub RegData(ByVal paramDataSet As DataSet, Optional ByVal paramFlag As Boolean = False)
            FDataSets.Add(paramDataSet)
        End Sub

        ''' <summary>
        ''' Keeps the template. The components of an XML template are the elements with a "type"
        ''' attribute inside a "Components" element; a RichText one gives its DataColumn.
        ''' </summary>
        Public Sub Load(ByVal paramTemplate As Byte())
            FTemplate = paramTemplate
            FComponents.Clear()
            Try
                Dim myDocument As XDocument = XDocument.Load(New MemoryStream(paramTemplate))
                For Each myElement As XElement In myDocument.Descendants()
                    Dim myType As XAttribute = myElement.Attribute("type")
                    If myType Is Nothing OrElse myElement.Parent Is Nothing OrElse myElement.Parent.Name.LocalName <> "Components" Then Continue For
                    If myType.Value = "RichText" Then
                        FComponents.Add(New StiRichText With {.DataColumn = CStr(myElement.Element("DataColumn"))})
                    Else
                        FComponents.Add(New StiComponent())
                    End If
                Next
            Catch ex As XmlException
                ' A template that is not XML names no components here.
            End Try
        End Sub

        Public Function GetComponents() As List(Of StiComponent)
            Return FComponents
        End Function

        ''' <summary>Lays out the registered data as text lines. paramShowProgress is accepted and not used.</summary>
        Public Sub Render(Optional ByVal paramShowProgress As Boolean = False)
            Dim myLines As New List(Of String) From {If(String.IsNullOrEmpty(ReportName), ReportAlias, ReportName), String.Empty}
            For Each myTable As DataTable In Tables()
                myLines.Add("[" & myTable.TableName & "]")
                myLines.Add(String.Join(" | ", myTable.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName)))
                For Each myRow As DataRow In myTable.Rows
                    myLines.Add(String.Join(" | ", myRow.ItemArray.Select(Function(v) Convert.ToString(v))))
                Next
                myLines.Add(String.Empty)
            Next
            FLines = myLines
        End Sub

        Public Sub ExportDocument(ByVal paramFormat As StiExportFormat, ByVal paramFileName As String, ByVal paramSettings As StiExportSettings)
            If paramFormat = StiExportFormat.Excel Then
                ExportExcel(paramFileName)
            Else
                If FLines Is Nothing Then Render(False)
                StiPlainPdf.Write(paramFileName, FLines)
            End If
        End Sub

        Private Function Tables() As List(Of DataTable)
            Return FDataSets.Where(Function(d) d IsNot Nothing).SelectMany(Function(d) d.Tables.Cast(Of DataTable)()).ToList()
        End Function

        ''' <summary>Each table on a worksheet of its name: a header row, then its rows.</summary>
        Private Sub ExportExcel(ByVal paramFileName As String)
            Using myWorkbook As New XLWorkbook()
                For Each myTable As DataTable In Tables()
                    Dim strName As String = myTable.TableName
                    For Each myChar As Char In ":\/?*[]"
                        strName = strName.Replace(myChar, "_"c)
                    Next
                    If strName.Length > 31 Then strName = strName.Substring(0, 31)
                    If strName.Length = 0 OrElse myWorkbook.Worksheets.Contains(strName) Then strName = "Sheet" & (myWorkbook.Worksheets.Count + 1).ToString()
                    Dim mySheet As IXLWorksheet = myWorkbook.Worksheets.Add(strName)
                    For c As Integer = 0 To myTable.Columns.Count - 1
                        mySheet.Cell(1, c + 1).Value = myTable.Columns(c).ColumnName
                    Next
                    For r As Integer = 0 To myTable.Rows.Count - 1
                        For c As Integer = 0 To myTable.Columns.Count - 1
                            If Not IsDBNull(myTable.Rows(r)(c)) Then mySheet.Cell(r + 2, c + 1).Value = myTable.Rows(r)(c)
                        Next
                    Next
                Next
                ' A workbook needs one sheet even when no data was registered.
                If myWorkbook.Worksheets.Count = 0 Then myWorkbook.Worksheets.Add("Sheet1")
                Using myStream As New MemoryStream()
                    myWorkbook.SaveAs(myStream)
                    File.WriteAllBytes(paramFileName, myStream.ToArray())
                End Using
            End Using
        End Sub

    End Class

End Namespace
