''' <summary>글자 한 줄을 입력받는 창(UiHelper.InputText). [확인]이면 입력한 글자가 Value 에 있다.</summary>
Partial Public Class frmInput
    Inherits Form

    ''' <summary>
    ''' Positions here are 96 DPI starting values. The vertical positions of the box and buttons are
    ''' worked out again in frmInput_Load, once the wrapped height of the prompt is known.
    ''' </summary>
    Public Sub New(prompt As String, title As String, defaultValue As String)
        SuspendLayout()

        Font = New Font("맑은 고딕", 9.0F)
        Text = title
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ClientSize = New Size(480, 150)

        ' A height of 0 lets the prompt wrap at the box width and grow downward.
        lblPrompt.AutoSize = True
        lblPrompt.MaximumSize = New Size(448, 0)
        lblPrompt.Text = prompt
        lblPrompt.Location = New Point(16, 16)

        txtValue.Text = defaultValue
        txtValue.SetBounds(16, 70, 448, 23)

        cmdOK.Text = "확인(&O)"
        cmdOK.SetBounds(278, 106, 90, 30)
        cmdOK.DialogResult = DialogResult.OK
        cmdCancel.Text = "취소(&C)"
        cmdCancel.SetBounds(374, 106, 90, 30)
        cmdCancel.DialogResult = DialogResult.Cancel
        AcceptButton = cmdOK
        CancelButton = cmdCancel

        Controls.AddRange(New Control() {lblPrompt, txtValue, cmdOK, cmdCancel})
        AutoScaleDimensions = New SizeF(96.0F, 96.0F)
        AutoScaleMode = AutoScaleMode.Dpi
        ResumeLayout(False)
        PerformLayout()
    End Sub

    ''' <summary>
    ''' Returns the box text whichever button closed the dialog, so callers should read it only
    ''' after an OK result.
    ''' </summary>
    Public ReadOnly Property Value As String
        Get
            Return txtValue.Text
        End Get
    End Property

    Private Sub frmInput_Load(sender As Object, e As EventArgs) Handles Me.Load
        Icon = UiHelper.LoadIcon("App.ico", 0)
        ' 안내 글이 여러 줄이면 입력 칸과 단추를 그만큼 아래로 내린다.
        UiHelper.FitLabel(lblPrompt, lblPrompt.MaximumSize.Width)
        ' Each control is stacked under the one above. At 96 DPI, a prompt ending at 50 puts the
        ' box at 62 to 85, the buttons at 99 to 129, and the client height at 143.
        txtValue.Top = lblPrompt.Bottom + 12
        cmdOK.Top = txtValue.Bottom + 14
        cmdCancel.Top = cmdOK.Top
        ClientSize = New Size(ClientSize.Width, cmdOK.Bottom + 14)
        UiHelper.SetFormCenter(Me, TryCast(Owner, Form))
        Win11Theme.Apply(Me)
        ' The box gets focus with its default text selected, so typing replaces that text at once.
        ActiveControl = txtValue
        txtValue.SelectAll()
    End Sub
End Class
