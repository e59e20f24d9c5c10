' Stand-in for Stimulsoft.Base.StiLicense (Stimulsoft Reports, not available here). The licence key
' stays a plain property that the program sets: nothing checks it and none is made.
Namespace Global.Stimulsoft.Base

    Public NotInheritable Class StiLicense
        Private Sub New()
        End Sub

        Public Shared Property Key As String
    End Class

End Namespace
