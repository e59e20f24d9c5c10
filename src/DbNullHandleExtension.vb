''' <summary>
''' Maps a DBNull value to Nothing and returns any other value unchanged.
''' </summary>
Public Module DbNullHandleExtension
    Public Function HandleDbNull(dbRecord As Object) As Object
        If Not IsDBNull(dbRecord) Then Return dbRecord
        Return Nothing
    End Function
End Module
