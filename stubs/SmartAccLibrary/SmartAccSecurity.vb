' Stand-in for SmartAccLibrary.SmartAcc.Security.SmartAccSecurity, the maker's string encryption
' (not available here). TripleDES (CBC, PKCS7) through the framework: the key and IV strings are
' taken as their UTF-8 bytes, the text as UTF-8, and the cipher text is Base64. Encrypt then
' Decrypt with the same key and IV gives the text back.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace Global.SmartAccLibrary.SmartAcc.Security

    Public Class SmartAccSecurity

        Private ReadOnly FKey As Byte()
        Private ReadOnly FIV As Byte()

        Public Sub New(ByVal paramKey As String, ByVal paramIV As String)
            FKey = Encoding.UTF8.GetBytes(If(paramKey, String.Empty))
            FIV = Encoding.UTF8.GetBytes(If(paramIV, String.Empty))
        End Sub

        Public Function Encrypt(ByVal paramText As String) As String
            Using myTripleDes As TripleDES = CreateTripleDes()
                Using myEncryptor As ICryptoTransform = myTripleDes.CreateEncryptor()
                    Dim myBytes As Byte() = Encoding.UTF8.GetBytes(If(paramText, String.Empty))
                    Return Convert.ToBase64String(myEncryptor.TransformFinalBlock(myBytes, 0, myBytes.Length))
                End Using
            End Using
        End Function

        Public Function Decrypt(ByVal paramCipherText As String) As String
            Using myTripleDes As TripleDES = CreateTripleDes()
                Using myDecryptor As ICryptoTransform = myTripleDes.CreateDecryptor()
                    Dim myBytes As Byte() = Convert.FromBase64String(If(paramCipherText, String.Empty))
                    Return Encoding.UTF8.GetString(myDecryptor.TransformFinalBlock(myBytes, 0, myBytes.Length))
                End Using
            End Using
        End Function

        Private Function CreateTripleDes() As TripleDES
            If FKey.Length = 0 OrElse FIV.Length = 0 Then
                Throw New InvalidOperationException("The TripleDES key or IV is not set (appSettings SmartTripleDesKey / SmartTripleDesIV).")
            End If
            Dim myTripleDes As TripleDES = TripleDES.Create()
            myTripleDes.Mode = CipherMode.CBC
            myTripleDes.Padding = PaddingMode.PKCS7
            myTripleDes.Key = FKey
            myTripleDes.IV = FIV
            Return myTripleDes
        End Function

    End Class

End Namespace
