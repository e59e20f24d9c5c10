''' <summary>
''' The document note editor. Its note box holds the note as HTML (HtmlText); the e-mail senders
''' load a body into it and hand the box to SmartRichEditMailMessageExporter.
''' </summary>
Public Class SmartAccDocumentNote
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Text box that keeps the note's HTML; it shows the HTML source.
    ''' </summary>
    Public Class DocumentNoteBox
        Inherits System.Windows.Forms.TextBox

        Public Property HtmlText As String
            Get
                Return Me.Text
            End Get
            Set(value As String)
                Me.Text = value
            End Set
        End Property
    End Class

    Friend WithEvents txtDocumentNote As DocumentNoteBox

    Public Sub New()
        Me.txtDocumentNote = New DocumentNoteBox With {.Multiline = True, .ScrollBars = ScrollBars.Both, .Dock = DockStyle.Fill}
        Me.Controls.Add(Me.txtDocumentNote)
    End Sub
End Class
