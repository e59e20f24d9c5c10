''' <summary>
''' Small borderless window with a moving (marquee) bar, shown by SmartWaitProgress while a long
''' step runs. The text set on mpBar is shown above the bar.
''' </summary>
Public Class SmartWaitProgressForm
    Inherits System.Windows.Forms.Form

    Friend WithEvents mpBar As System.Windows.Forms.ProgressBar
    Private lblText As System.Windows.Forms.Label

    Public Sub New()
        Me.lblText = New System.Windows.Forms.Label With {.Dock = DockStyle.Top, .Height = 24, .TextAlign = ContentAlignment.MiddleCenter}
        Me.mpBar = New System.Windows.Forms.ProgressBar With {.Dock = DockStyle.Bottom, .Height = 22, .Style = ProgressBarStyle.Marquee, .MarqueeAnimationSpeed = 30}
        Me.FormBorderStyle = FormBorderStyle.None
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ShowInTaskbar = False
        Me.TopMost = True
        Me.ClientSize = New Size(320, 56)
        Me.Padding = New Padding(6)
        Me.Controls.Add(Me.mpBar)
        Me.Controls.Add(Me.lblText)
    End Sub

    Private Sub mpBar_TextChanged(sender As Object, e As EventArgs) Handles mpBar.TextChanged
        Me.lblText.Text = Me.mpBar.Text
    End Sub
End Class
