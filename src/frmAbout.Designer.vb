Partial Class frmAbout
    Inherits System.Windows.Forms.Form

    Private ReadOnly picIcon As New PictureBox()
    Private ReadOnly lblTitle As New Label()
    Private ReadOnly lblVersion As New Label()
    Private WithEvents lnkHome As New LinkLabel()
    Private ReadOnly cmdClose As New Button()
End Class
