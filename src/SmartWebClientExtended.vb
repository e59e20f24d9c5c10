' Extends WebClient so that each request it creates carries a settable timeout, 30 minutes by
' default, and sets BaseAddress from the constructor argument.
Imports System
Imports System.Net

Public Class SmartWebClientExtended 
    Inherits WebClient

    Private FTimeout As Integer = 30 * 60 * 1000 '1800000
    Public Property Timeout As Integer
        Get
            Return FTimeout
        End Get
        Set(value As Integer)
            FTimeout = value
        End Set
    End Property

    Public Sub New(ByVal address As Uri)
        MyBase.New

        Me.GetWebRequest(address)
        Me.BaseAddress = address.ToString()
    End Sub

    Public Sub New(ByVal address As String)
        MyBase.New

        Me.GetWebRequest(New Uri(address))
        Me.BaseAddress = address
    End Sub

    Protected Overrides Function GetWebRequest(ByVal address As Uri) As WebRequest
        Dim result As WebRequest = MyBase.GetWebRequest(address)
        ' Applied here because WebClient builds a new WebRequest for each call, so a change to
        ' Timeout affects only requests made after it.
        result.Timeout = FTimeout
        Return result
    End Function
End Class
