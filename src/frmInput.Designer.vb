Partial Class frmInput
    Inherits System.Windows.Forms.Form

    Private ReadOnly lblPrompt As New Label()
    Private ReadOnly txtValue As New TextBox()
    Private ReadOnly cmdOK As New Button()
    Private ReadOnly cmdCancel As New Button()
End Class
