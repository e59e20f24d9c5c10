' Stands in for DevExpress (DevExpress.XtraWizard): a wizard that shows one page at a time under a
' header with the page's title and description, with Back, Next (Finish on the last page) and Cancel
' buttons that raise NextClick, FinishClick and CancelClick.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports DevExpress.Utils

Namespace Global.DevExpress.XtraWizard

    Public Enum WizardStyle
        WizardAero
    End Enum

    Public Class BaseWizardPage
        Inherits Panel

        Friend Overridable ReadOnly Property Description As String
            Get
                Return String.Empty
            End Get
        End Property
    End Class

    Public Class WizardPage
        Inherits BaseWizardPage

        Public Property DescriptionText As String = String.Empty

        Friend Overrides ReadOnly Property Description As String
            Get
                Return DescriptionText
            End Get
        End Property
    End Class

    Public Class WelcomeWizardPage
        Inherits BaseWizardPage

        Public Property IntroductionText As String = String.Empty

        Friend Overrides ReadOnly Property Description As String
            Get
                Return IntroductionText
            End Get
        End Property
    End Class

    Public Class CompletionWizardPage
        Inherits BaseWizardPage
    End Class

    Public Class WizardCommandButtonClickEventArgs
        Inherits EventArgs

        Private ReadOnly FPage As BaseWizardPage

        Public Sub New(ByVal paramPage As BaseWizardPage)
            FPage = paramPage
        End Sub

        Public ReadOnly Property Page As BaseWizardPage
            Get
                Return FPage
            End Get
        End Property

        ''' <summary>
        ''' Set by a handler to stay on the page.
        ''' </summary>
        Public Property Handled As Boolean
    End Class

    Public Delegate Sub WizardCommandButtonClickEventHandler(ByVal sender As Object, ByVal e As WizardCommandButtonClickEventArgs)

    Public Class WizardControl
        Inherits Panel
        Implements ISupportInitialize

        Private ReadOnly FPages As New DxCollection(Of BaseWizardPage)()
        Private ReadOnly FHeader As New Panel() With {.Dock = DockStyle.Top, .Height = 64}
        Private ReadOnly FTitle As New Label() With {.Dock = DockStyle.Top, .Height = 24, .Font = New Font(SystemFonts.DefaultFont.FontFamily, 11.0!, FontStyle.Bold)}
        Private ReadOnly FDescription As New Label() With {.Dock = DockStyle.Fill}
        Private ReadOnly FButtonBar As New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .Height = 40, .FlowDirection = FlowDirection.RightToLeft}
        Private ReadOnly FCancelButton As New Button() With {.Text = "Cancel", .AutoSize = True}
        Private ReadOnly FNextButton As New Button() With {.Text = "Next >", .AutoSize = True}
        Private ReadOnly FBackButton As New Button() With {.Text = "< Back", .AutoSize = True}
        Private FSelectedIndex As Integer = -1

        Public Event NextClick As WizardCommandButtonClickEventHandler
        Public Event FinishClick As CancelEventHandler
        Public Event CancelClick As CancelEventHandler

        Public Sub New()
            FHeader.Controls.Add(FDescription)
            FHeader.Controls.Add(FTitle)
            FButtonBar.Controls.AddRange(New Control() {FCancelButton, FNextButton, FBackButton})
            Controls.Add(FHeader)
            Controls.Add(FButtonBar)
            AddHandler FNextButton.Click, AddressOf NextButton_Click
            ' Back moves one page straight back with no event a handler could cancel, unlike
            ' DevExpress, which raises PrevClick first; on the first page ShowPage rejects index
            ' -1 and nothing changes.
            AddHandler FBackButton.Click, Sub(sender, e) ShowPage(FSelectedIndex - 1)
            AddHandler FCancelButton.Click, Sub(sender, e) RaiseEvent CancelClick(Me, New CancelEventArgs())
        End Sub

        Public ReadOnly Property Pages As DxCollection(Of BaseWizardPage)
            Get
                Return FPages
            End Get
        End Property

        Private ReadOnly Property SelectedPage As BaseWizardPage
            Get
                If FSelectedIndex < 0 OrElse FSelectedIndex >= FPages.Count Then Return Nothing
                Return FPages(FSelectedIndex)
            End Get
        End Property

        ''' <summary>
        ''' ImageWidth and WizardStyle are only stored; the layout built in the constructor ignores
        ''' both, unlike DevExpress, where they change how the wizard looks.
        ''' </summary>
        Public Property ImageWidth As Integer
        Public Property WizardStyle As WizardStyle

        ''' <summary>
        ''' Keeps the header and the button bar docked before the pages, which fill the rest.
        ''' </summary>
        Protected Overrides Sub OnControlAdded(ByVal e As ControlEventArgs)
            MyBase.OnControlAdded(e)
            If TypeOf e.Control Is BaseWizardPage Then
                e.Control.Dock = DockStyle.Fill
                e.Control.Visible = (SelectedPage Is e.Control)
                FHeader.SendToBack()
                FButtonBar.SendToBack()
            End If
        End Sub

        Private Sub NextButton_Click(ByVal sender As Object, ByVal e As EventArgs)
            Dim myPage As BaseWizardPage = SelectedPage
            If myPage Is Nothing Then Exit Sub
            If FSelectedIndex = FPages.Count - 1 Then
                RaiseEvent FinishClick(Me, New CancelEventArgs())
                Exit Sub
            End If
            Dim myArgs As New WizardCommandButtonClickEventArgs(myPage)
            RaiseEvent NextClick(Me, myArgs)
            If Not myArgs.Handled Then ShowPage(FSelectedIndex + 1)
        End Sub

        Private Sub ShowPage(ByVal paramIndex As Integer)
            If paramIndex < 0 OrElse paramIndex >= FPages.Count Then Exit Sub
            FSelectedIndex = paramIndex
            Dim myPage As BaseWizardPage = FPages(paramIndex)
            For Each myOther As BaseWizardPage In FPages
                myOther.Visible = (myOther Is myPage)
            Next
            FTitle.Text = If(String.IsNullOrEmpty(myPage.Text), Text, myPage.Text)
            FDescription.Text = myPage.Description
            FBackButton.Enabled = (paramIndex > 0)
            FNextButton.Text = If(paramIndex = FPages.Count - 1, "Finish", "Next >")
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            ShowPage(If(FSelectedIndex < 0, 0, FSelectedIndex))
        End Sub
    End Class

End Namespace
