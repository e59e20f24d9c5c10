Imports System.Data
Imports Microsoft.VisualBasic.FileIO

''' <summary>
''' Reads a comma-separated file into a DataTable whose columns come from the first line.
''' </summary>
Public Class SmartCSVLib

    Public Function LoadCsvToDataTable(filePath As String) As DataTable
        Dim dt As New DataTable()

        Using parser As New TextFieldParser(filePath)
            parser.TextFieldType = FieldType.Delimited
            parser.SetDelimiters(",")
            parser.HasFieldsEnclosedInQuotes = True ' Enable this for handling quoted strings

            ' Use the first row as headers and start from the second row for data
            If Not parser.EndOfData Then
                ' Read the header row to ensure columns are created
                Dim headers As String() = parser.ReadFields()

                ' Create columns based on the first row's headers
                For Each header As String In headers
                    ' A repeated header name throws, because column names in a DataTable must be
                    ' unique.
                    dt.Columns.Add(header)
                Next
            End If

            ' Read the remaining rows (starting from the second row)
            While Not parser.EndOfData
                Dim row As String() = parser.ReadFields()
                ' Fields fill columns by position, all as strings. A row with more fields than
                ' headers throws, and a shorter row leaves its remaining columns DBNull.
                dt.Rows.Add(row)
            End While
        End Using

        ' An empty file returns a table with no columns and no rows.
        Return dt
    End Function

End Class
