Imports System.IO
Imports System.Security.Cryptography

Namespace Encryption

    ''' <summary>
    ''' Rijndael encryption of Data with one key, in CBC mode. The key is zero-padded to the
    ''' algorithm's next legal size (or cut to its largest); with the fixed initialization vector,
    ''' the same key always gives the same output, which is what stored values rely on.
    ''' </summary>
    Public Class Symmetric
        Private Const DefaultInitializationVector As String = "%1Az=-@qT"

        Public Enum Provider
            Rijndael
        End Enum

        Private FCrypto As SymmetricAlgorithm

        ''' <summary>
        ''' Rijndael with the default initialization vector, the one provider and vector the callers use.
        ''' </summary>
        Public Sub New(ByVal paramProvider As Provider, ByVal paramUseDefaultInitializationVector As Boolean)
            FCrypto = New RijndaelManaged
            FCrypto.IV = FitBytes(New Data(DefaultInitializationVector).Bytes, FCrypto.BlockSize \ 8)
        End Sub

        Public Function Encrypt(ByVal paramData As Data, ByVal paramKey As Data) As Data
            SetKey(paramKey)
            Using myStream As New MemoryStream
                Using myCrypto As New CryptoStream(myStream, FCrypto.CreateEncryptor(), CryptoStreamMode.Write)
                    myCrypto.Write(paramData.Bytes, 0, paramData.Bytes.Length)
                End Using
                Return New Data(myStream.ToArray)
            End Using
        End Function

        Public Function Decrypt(ByVal paramEncryptedData As Data, ByVal paramKey As Data) As Data
            SetKey(paramKey)
            Using myStream As New MemoryStream
                Using myCrypto As New CryptoStream(New MemoryStream(paramEncryptedData.Bytes), FCrypto.CreateDecryptor(), CryptoStreamMode.Read)
                    myCrypto.CopyTo(myStream)
                End Using
                Return New Data(myStream.ToArray)
            End Using
        End Function

        Private Sub SetKey(ByVal paramKey As Data)
            Dim myLength As Integer = paramKey.Bytes.Length
            Dim mySize As Integer = 0
            For Each myLegal As KeySizes In FCrypto.LegalKeySizes
                For myBits As Integer = myLegal.MinSize To myLegal.MaxSize Step Math.Max(myLegal.SkipSize, 8)
                    If myBits \ 8 >= myLength AndAlso (mySize = 0 OrElse myBits \ 8 < mySize) Then mySize = myBits \ 8
                    If myLegal.SkipSize = 0 Then Exit For
                Next
            Next
            If mySize = 0 Then mySize = FCrypto.LegalKeySizes(0).MaxSize \ 8
            FCrypto.Key = FitBytes(paramKey.Bytes, mySize)
        End Sub

        Private Shared Function FitBytes(ByVal paramBytes As Byte(), ByVal paramLength As Integer) As Byte()
            Dim myBytes(paramLength - 1) As Byte
            Array.Copy(paramBytes, myBytes, Math.Min(paramBytes.Length, paramLength))
            Return myBytes
        End Function
    End Class

End Namespace
