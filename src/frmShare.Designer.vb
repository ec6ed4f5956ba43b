Partial Class frmShare
    Inherits System.Windows.Forms.Form

    Private ReadOnly _card As New CardPanel()
    Private ReadOnly lblTitle As New Label()
    Private ReadOnly lblSub As New Label()
    Private ReadOnly txtIntro As New TextBox()
    Private WithEvents cmdCopy As New Button()
    Private ReadOnly lblCopied As New Label()
    Private ReadOnly picQr As New PictureBox()
    Private ReadOnly lblQr As New Label()
    Private ReadOnly lblUrl As New Label()
    Private WithEvents cmdClose As New Button()

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then picQr.Image?.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class
