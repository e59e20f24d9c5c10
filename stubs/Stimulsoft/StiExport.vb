' Stand-in for Stimulsoft.Report.Export's settings (Stimulsoft Reports, not available here), and
' the plain PDF writer the stand-in StiReport exports with: Courier text lines on A4 pages.
Imports System.IO
Imports System.Text

Namespace Global.Stimulsoft.Report.Export

    Public Class StiExportSettings
    End Class

    ''' <summary>
    ''' This stub's StiPdfExportSettings has no properties, while Stimulsoft's has PDF options such
    ''' as font embedding and image resolution. Whatever settings object is passed,
    ''' StiReport.ExportDocument here never reads it.
    ''' </summary>
    Public Class StiPdfExportSettings
        Inherits StiExportSettings
    End Class

    Public Class StiExcelExportSettings
        Inherits StiExportSettings

        ''' <summary>The stand-in writes no page breaks to Excel either way.</summary>
        Public Property ExportPageBreaks As Boolean
    End Class

    ''' <summary>
    ''' Writes text lines as a PDF 1.4 file with the standard Courier font (no embedded fonts):
    ''' lines longer than a page is wide are wrapped, and the pages follow one another.
    ''' </summary>
    Friend NotInheritable Class StiPlainPdf
        Private Const PageWidth As Integer = 595
        Private Const PageHeight As Integer = 842
        Private Const Margin As Integer = 40
        Private Const FontSize As Integer = 8
        Private Const LineHeight As Integer = 10
        ' Courier is 0.6 em wide per character.
        Private Const CharsPerLine As Integer = CInt((PageWidth - 2 * Margin) / (FontSize * 0.6))
        Private Const LinesPerPage As Integer = (PageHeight - 2 * Margin) \ LineHeight

        Private Sub New()
        End Sub

        Public Shared Sub Write(ByVal paramFileName As String, ByVal paramLines As IEnumerable(Of String))
            Dim myLines As New List(Of String)
            For Each strLine As String In paramLines
                Dim strRest As String = If(strLine, String.Empty)
                Do
                    myLines.Add(If(strRest.Length > CharsPerLine, strRest.Substring(0, CharsPerLine), strRest))
                    strRest = If(strRest.Length > CharsPerLine, strRest.Substring(CharsPerLine), String.Empty)
                Loop While strRest.Length > 0
            Next
            Dim myPageCount As Integer = Math.Max(1, (myLines.Count + LinesPerPage - 1) \ LinesPerPage)

            Using myOut As New MemoryStream()
                Dim myOffsets As New List(Of Long)
                Dim myWrite = Sub(paramText As String) WriteBytes(myOut, Latin1(paramText))
                Dim myBeginObject = Sub()
                                        myOffsets.Add(myOut.Position)
                                        myWrite(String.Format("{0} 0 obj" & vbLf, myOffsets.Count))
                                    End Sub
                myWrite("%PDF-1.4" & vbLf)
                ' 1: catalog, 2: page tree, 3: font, then a page and its content per page.
                myBeginObject()
                myWrite("<< /Type /Catalog /Pages 2 0 R >>" & vbLf & "endobj" & vbLf)
                Dim strKids As New StringBuilder()
                For i As Integer = 0 To myPageCount - 1
                    strKids.AppendFormat("{0} 0 R ", 4 + 2 * i)
                Next
                myBeginObject()
                myWrite(String.Format("<< /Type /Pages /Kids [{0}] /Count {1} >>" & vbLf & "endobj" & vbLf, strKids.ToString().Trim(), myPageCount))
                myBeginObject()
                myWrite("<< /Type /Font /Subtype /Type1 /BaseFont /Courier /Encoding /WinAnsiEncoding >>" & vbLf & "endobj" & vbLf)
                For i As Integer = 0 To myPageCount - 1
                    myBeginObject()
                    myWrite(String.Format("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 {0} {1}] /Resources << /Font << /F1 3 0 R >> >> /Contents {2} 0 R >>" & vbLf & "endobj" & vbLf, PageWidth, PageHeight, 5 + 2 * i))
                    Dim strContent As New StringBuilder()
                    strContent.AppendFormat("BT /F1 {0} Tf {1} TL {2} {3} Td" & vbLf, FontSize, LineHeight, Margin, PageHeight - Margin - FontSize)
                    For j As Integer = i * LinesPerPage To Math.Min(myLines.Count, (i + 1) * LinesPerPage) - 1
                        strContent.Append("(").Append(EscapeText(myLines(j))).Append(") Tj T*").Append(vbLf)
                    Next
                    strContent.Append("ET")
                    Dim myContent As Byte() = Latin1(strContent.ToString())
                    myBeginObject()
                    myWrite(String.Format("<< /Length {0} >>" & vbLf & "stream" & vbLf, myContent.Length))
                    WriteBytes(myOut, myContent)
                    myWrite(vbLf & "endstream" & vbLf & "endobj" & vbLf)
                Next
                Dim myXref As Long = myOut.Position
                myWrite(String.Format("xref" & vbLf & "0 {0}" & vbLf & "0000000000 65535 f" & vbCrLf, myOffsets.Count + 1))
                For Each myOffset As Long In myOffsets
                    myWrite(myOffset.ToString("0000000000") & " 00000 n" & vbCrLf)
                Next
                myWrite(String.Format("trailer" & vbLf & "<< /Size {0} /Root 1 0 R >>" & vbLf & "startxref" & vbLf & "{1}" & vbLf & "%%EOF" & vbLf, myOffsets.Count + 1, myXref))
                File.WriteAllBytes(paramFileName, myOut.ToArray())
            End Using
        End Sub

        Private Shared Function EscapeText(ByVal paramText As String) As String
            Return paramText.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)").Replace(vbTab, "    ").Replace(vbCr, " ").Replace(vbLf, " ")
        End Function

        ''' <summary>One byte a character; a character beyond Latin-1 becomes "?".</summary>
        Private Shared Function Latin1(ByVal paramText As String) As Byte()
            Dim myBytes(paramText.Length - 1) As Byte
            For i As Integer = 0 To paramText.Length - 1
                myBytes(i) = If(AscW(paramText(i)) < 256, CByte(AscW(paramText(i))), CByte(AscW("?"c)))
            Next
            Return myBytes
        End Function

        Private Shared Sub WriteBytes(ByVal paramStream As Stream, ByVal paramBytes As Byte())
            paramStream.Write(paramBytes, 0, paramBytes.Length)
        End Sub
    End Class

End Namespace
