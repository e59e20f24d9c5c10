Public Class GivadoCategoryHelper
    ' This is a static singleton instance of GivadoCategoryHelper.
    Private Shared _instance As New GivadoCategoryHelper()

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Returns the shared instance. New is public, so separate instances can still be created.
    ''' </summary>
    Public Shared Function GetInstance() As GivadoCategoryHelper
        Return _instance
    End Function
End Class
