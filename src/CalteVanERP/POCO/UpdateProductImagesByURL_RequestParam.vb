Namespace CalteVanERP.POCO

    Public Class UpdateProductImagesByURL_RequestParam

        ''' <summary>
        ''' current value : is  "1"
        ''' True or if 1 is passed, the products are cleaned up from the existing images. Otherwise, the images just gets added.
        ''' </summary>
        Public ReadOnly Property replace_existing As Integer
        ''' <summary>
        ''' The service expects these entries to be image URLs. If Nothing is passed, the list is
        ''' serialized as null.
        ''' </summary>
        Public Property image_urls As String()


        Public Sub New(isReplaceExisting As Boolean, image_urls As String())
            ' The property is read-only and defaults to 0, so passing False sends replace_existing
            ' 0 and the images are added to the existing ones.
            If isReplaceExisting = True Then
                _replace_existing = 1
            End If
            Me.image_urls = image_urls
        End Sub
    End Class

End Namespace
