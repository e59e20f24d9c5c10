Imports System.Windows.Forms

''' <summary>
''' The main window's Process Manager: with no connection in ValbeRo.dat it offers setup; with one
''' it opens the process manager, and a second click brings the same one to the front.
''' </summary>
<Xunit.Collection("SettingsFile")>
Public Class MainWindowTests

    <Fact>
    Public Sub ProcessManager_OffersSetupWithoutAConnection_AndKeepsOneProcessManagerOpen()
        Dim strFile As String = SetupScreenTests.NewSettingsFile()
        Dim myAnswered As New List(Of String)
        Using frmMain As New dpm00000()
            frmMain.Show()
            Using myTimer As Timer = SetupScreenTests.AnswerModalForms(
                Sub(frmBox)
                    myAnswered.Add(frmBox.Text)
                    frmBox.DialogResult = DialogResult.No
                End Sub)
                ProcessManagerButton(frmMain).PerformClick()
            End Using
            ' Only the question was asked; answered No, nothing opens.
            Assert.Equal({frmMain.Text}, myAnswered)
            Assert.Empty(Application.OpenForms.OfType(Of dpm20030ProcessManager)())

            SmartClientEmbeddedDB.Instance().MyDataset.Tables("AcDBConnection").Rows.Add("C1")
            SmartClientEmbeddedDB.Instance().DoSaveXML()
            ProcessManagerButton(frmMain).PerformClick()
            Dim frmManager As dpm20030ProcessManager = Assert.Single(Application.OpenForms.OfType(Of dpm20030ProcessManager)())
            ' With another window in front, the second click brings the same process manager back.
            Dim frmOther As New Form With {.MdiParent = frmMain}
            frmOther.Show()
            ProcessManagerButton(frmMain).PerformClick()
            Assert.Same(frmManager, Assert.Single(Application.OpenForms.OfType(Of dpm20030ProcessManager)()))
            Assert.Same(frmManager, frmMain.ActiveMdiChild)
        End Using
        File.Delete(strFile)
    End Sub

    ''' <summary>
    ''' The Process Manager button the ribbon shows, as a user clicks it.
    ''' </summary>
    Private Shared Function ProcessManagerButton(ByVal frmMain As dpm00000) As ToolStripItem
        Return frmMain.RibbonControl.TabPages.Cast(Of TabPage)().SelectMany(Function(p) p.Controls.OfType(Of ToolStrip)()) _
            .SelectMany(Function(s) s.Items.Cast(Of ToolStripItem)()).First(Function(i) i.Text = frmMain.biDownloadUpload.Caption)
    End Function

End Class
