Namespace SmartStoragePlatform

    Public NotInheritable Class SspDatabase

        ''' <summary>
        ''' Must be set before any SymeTra here runs; opening a connection with an empty string
        ''' fails.
        ''' </summary>
        Public Shared Property ConnectionString As String = String.Empty

        Private Sub New()
        End Sub

    End Class

End Namespace
