' Shows a marquee wait form on its own background thread, and the calling thread controls it
' through one shared object. ProgressShow resets that state and starts a new thread.
' ProgressUpdate changes the text under a lock, and ProgressHide clears the text and sets a flag
' under the same lock. The thread's loop copies the text to the form until the flag is set, then
' closes and disposes the form. Because SharedData is Shared, every caller drives the same state.
Imports System.Threading
Imports DevExpress.XtraEditors

Public Class SmartWaitProgress
    Private Class SharedObject
        Public ReadyToHideMarquee As Boolean
        Public ProgressText As String
    End Class
    Private Shared FInstance As SmartWaitProgress
    Private Shared SharedData As New SharedObject

    Public Shared Function Instance() As SmartWaitProgress
        ' Creates the instance on the first call, and later calls return that same object.
        If FInstance Is Nothing Then FInstance = New SmartWaitProgress
        Return FInstance
    End Function

    Public Sub ProgressShow(Optional ByVal ProgressText As String = "")
        SharedData.ReadyToHideMarquee = False
        SharedData.ProgressText = ProgressText
        StartMarqueeThread()
    End Sub

    Public Sub ProgressUpdate(ByVal ProgressText As String)
        SyncLock SharedData
            SharedData.ProgressText = ProgressText
        End SyncLock
        Application.DoEvents()
    End Sub

    Public Sub ProgressHide()
        SyncLock SharedData
            SharedData.ProgressText = String.Empty
            SharedData.ReadyToHideMarquee = True
        End SyncLock
        Application.DoEvents()
    End Sub

    Protected Overridable Sub StartMarqueeThread()
        Dim tThread As New Thread(AddressOf ShowMarqueeForm)
        tThread.IsBackground = True
        tThread.Start()
    End Sub

    Protected Overridable Sub ShowMarqueeForm()
        ' The form belongs to this worker thread, so the loop below must pump its messages with
        ' DoEvents, because Application.Run is never called here.
        Dim MarqueeForm As New SmartWaitProgressForm : MarqueeForm.Show() : MarqueeForm.Update()

        While True
            SyncLock SharedData
                If SharedData.ProgressText = String.Empty Then
                    MarqueeForm.mpBar.Text = String.Empty
                Else
                    MarqueeForm.mpBar.Text = SharedData.ProgressText
                End If
                ' Leaving the While inside SyncLock releases the lock before the form is closed.
                If SharedData.ReadyToHideMarquee Then Exit While
            End SyncLock
            System.Windows.Forms.Application.DoEvents()
        End While
        MarqueeForm.Close()
        MarqueeForm.Dispose()
    End Sub
End Class
