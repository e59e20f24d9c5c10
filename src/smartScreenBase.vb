''' <summary>
''' A base form that holds a SmartObjectID string. The parameterless constructor sets the window
''' icon from resources. The other constructor stores the ID and replaces the caption only when a
''' non-empty one is given.
''' </summary>
Public Class smartScreenBase
#Region "Declarations"
    Private FSmartObjectID As String
#End Region

#Region "Properties"
    Property SmartObjectID() As String
        Get
            Return FSmartObjectID
        End Get
        Set(ByVal value As String)
            FSmartObjectID = value
        End Set
    End Property
#End Region

#Region "Procedures"
    Public Sub New()
        InitializeComponent()
        Me.Icon = My.Resources.iCclientsocket_64
    End Sub

    Public Sub New(ByVal strObjectID As String, ByVal strCaption As String)
        InitializeComponent()

        FSmartObjectID = strObjectID
        If Not String.IsNullOrEmpty(strCaption) Then
            Me.Text = strCaption
        End If

    End Sub
#End Region

End Class
