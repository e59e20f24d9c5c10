' Defines the program's own exception type and a string collection that converts to and from one
' line-feed-joined text. The exception adds a format helper and supports serialization; the
' collection adds bulk copy to and from arrays.
Imports System.Runtime.Serialization

<Serializable()>
Public Class SmartAccException
    Inherits Exception

    Public Sub New(ByVal sMessage As String)
        MyBase.New(sMessage)
    End Sub

    Public Sub New()
        MyBase.New
    End Sub

    Public Sub New(ByVal sMessage As String,
   ByVal e As Exception)
        MyBase.New(sMessage, e)
    End Sub

    ''' <summary>
    ''' Lets serialization rebuild the exception, together with the Serializable attribute.
    ''' </summary>
    Protected Sub New(info As SerializationInfo, context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    ''' <summary>
    ''' Formats the message first, so CreateFmt("Bad {0}", 5) carries "Bad 5".
    ''' </summary>
    Public Shared Function CreateFmt(ByVal sFmt As String, ByVal ParamArray args() As Object) As SmartAccException
        Return New SmartAccException(String.Format(sFmt, args))
    End Function
End Class

Public Class SmartAccStringCollection
    Inherits System.Collections.Specialized.StringCollection

    Property Text As String
        Get
            ' Setting an empty string back yields one empty item, not an empty collection.
            If Me.Count = 0 Then Return String.Empty

            ' Joins with line feeds and no trailing separator, so "a" and "b" give "a", LF, "b".
            Dim sb As New System.Text.StringBuilder(10)
            sb.Append(Me.Item(0))
            For Idx As Integer = 1 To Me.Count - 1
                sb.Append(ControlChars.Lf)
                sb.Append(Me.Item(Idx))
            Next
            Return sb.ToString()
        End Get
        Set(value As String)
            Me.Clear()
            ' Split on the line feeds the getter writes, so items containing spaces stay
            ' whole, and adjacent separators give empty items.
            Me.AddRange(value.Split(ControlChars.Lf))
        End Set
    End Property

    Sub Assign(src As System.Collections.Specialized.StringCollection)
        Me.Clear()
        If src.Count > 0 Then
            Dim arr(src.Count - 1) As String
            src.CopyTo(arr, 0)
            Me.AddRange(arr)
        End If
    End Sub

    Function ToArray() As String()
        ' An empty collection gives a zero-length array rather than Nothing.
        Dim arr(Me.Count - 1) As String
        If Me.Count > 0 Then
            Me.CopyTo(arr, 0)
        End If
        Return arr
    End Function
End Class
