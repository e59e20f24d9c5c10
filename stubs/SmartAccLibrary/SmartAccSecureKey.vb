' Stand-in for SmartAccLibrary.SmartAccSecureKey, the maker's shared library (not available here).
' The real class hands out the maker's own TripleDES key and IV, a secret that is not had here and
' is not invented: this stand-in reads both from the program's settings instead, the appSettings
' keys "SmartTripleDesKey" (24 or 16 characters) and "SmartTripleDesIV" (8 characters) of
' ValbeRo.exe.config. Either comes back empty when it is not set.
Imports System.Configuration

Namespace Global.SmartAccLibrary

    Public NotInheritable Class SmartAccSecureKey

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The TripleDES key from the setting "SmartTripleDesKey"; empty when not set.
        ''' </summary>
        Public Shared Function SmartTripleDesKey() As String
            Return If(ConfigurationManager.AppSettings("SmartTripleDesKey"), String.Empty)
        End Function

        ''' <summary>
        ''' The TripleDES IV from the setting "SmartTripleDesIV"; empty when not set.
        ''' </summary>
        Public Shared Function SmartTripleDesIV() As String
            Return If(ConfigurationManager.AppSettings("SmartTripleDesIV"), String.Empty)
        End Function

    End Class

End Namespace
