' Stand-in for FlexCel.Core (TMS FlexCel, not available here): the cell value types and the column
' name helper that SmartExcelLib reads with.
Namespace Global.FlexCel.Core

    ''' <summary>
    ''' A formula cell: Result is the value it last calculated to.
    ''' </summary>
    Public Class TFormula
        Public Property Result As Object
    End Class

    ''' <summary>
    ''' The text of a cell as shown, with its number format applied.
    ''' </summary>
    Public Class TRichString
        Public Sub New(ByVal paramValue As String)
            Value = If(paramValue, String.Empty)
        End Sub

        Public ReadOnly Property Value As String

        Public Overrides Function ToString() As String
            Return Value
        End Function
    End Class

    Public NotInheritable Class FlxConsts
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The spreadsheet letters of a 1-based column: 1 gives "A", 26 "Z", 27 "AA".
        ''' </summary>
        Public Shared Function EncodeColumn(ByVal paramColumn As Integer) As String
            Dim strColumn As String = String.Empty
            Dim myRest As Integer = paramColumn
            While myRest > 0
                myRest -= 1
                strColumn = ChrW(AscW("A"c) + myRest Mod 26) & strColumn
                myRest \= 26
            End While
            Return strColumn
        End Function
    End Class

End Namespace
