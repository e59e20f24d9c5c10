Namespace Encryption

    ''' <summary>
    ''' Bytes to encrypt or decrypt, set from and read as text or Base64. Text uses the
    ''' Windows-1252 code page, so values stored by earlier versions read back the same.
    ''' </summary>
    Public Class Data
        Private FBytes As Byte()
        Private Shared ReadOnly FEncoding As System.Text.Encoding = System.Text.Encoding.GetEncoding(1252)

        Public Sub New()
        End Sub

        Public Sub New(ByVal paramBytes As Byte())
            FBytes = paramBytes
        End Sub

        Public Sub New(ByVal paramText As String)
            FBytes = FEncoding.GetBytes(paramText)
        End Sub

        Public Property Bytes As Byte()
            Get
                If FBytes Is Nothing Then Return New Byte() {}
                Return FBytes
            End Get
            Set(ByVal value As Byte())
                FBytes = value
            End Set
        End Property

        ''' <summary>
        ''' An empty string sets no bytes and reads back as an empty string.
        ''' </summary>
        Public Property Base64 As String
            Get
                If FBytes Is Nothing OrElse FBytes.Length = 0 Then Return String.Empty
                Return Convert.ToBase64String(FBytes)
            End Get
            Set(ByVal value As String)
                If String.IsNullOrEmpty(value) Then
                    FBytes = Nothing
                Else
                    FBytes = Convert.FromBase64String(value)
                End If
            End Set
        End Property

        Public Function ToBase64() As String
            Return Me.Base64
        End Function

        ''' <summary>
        ''' The text up to the first zero byte.
        ''' </summary>
        Public Overrides Function ToString() As String
            If FBytes Is Nothing Then Return String.Empty
            Dim myEnd As Integer = Array.IndexOf(FBytes, CByte(0))
            If myEnd < 0 Then myEnd = FBytes.Length
            Return FEncoding.GetString(FBytes, 0, myEnd)
        End Function
    End Class

End Namespace
