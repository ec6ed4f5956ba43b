' Queues the pending-update step to run later on the form's UI thread, and declares a holder for
' one guide block's controls.
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Private Sub QueueApplyPendingUpdate()
        ' BeginInvoke returns at once, so ApplyPendingUpdate runs after the current handler
        ' finishes; the form's window handle must already exist.
        Me.BeginInvoke(New Action(AddressOf ApplyPendingUpdate))
    End Sub

    Private NotInheritable Class GuideBlock
        Public Badge As System.Windows.Forms.PictureBox
        Public Icon As System.Windows.Forms.PictureBox
        Public Title As System.Windows.Forms.Label
        Public Body As System.Windows.Forms.Label
    End Class

End Class
