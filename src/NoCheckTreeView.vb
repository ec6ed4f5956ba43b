''' <summary>
''' 노드마다 체크박스를 뺄 수 있는 트리뷰. 뺀 노드는 마우스로도 키보드로도 체크되지 않는다.
''' 체크박스는 한 번 클릭했을 때만 바뀐다(더블클릭으로 두 번 바뀌지 않는다).
''' </summary>
Public Class NoCheckTreeView
    Inherits TreeView

    Private Const WM_LBUTTONDBLCLK As Integer = &H203
    Private ReadOnly _noCheck As New HashSet(Of TreeNode)()

    Public Sub New()
        ' 체크박스를 뺀 노드는 글자를 그릴 때 체크박스 자리를 배경색으로 덮는다.
        DrawMode = TreeViewDrawMode.OwnerDrawText
    End Sub

    Public Sub HideCheckBox(node As TreeNode)
        If node Is Nothing Then Return
        _noCheck.Add(node)
        Invalidate()
    End Sub

    '트리에서 지운 노드를 잊는다.
    Public Sub ForgetNode(node As TreeNode)
        _noCheck.Remove(node)
    End Sub

    Protected Overrides Sub OnBeforeCheck(e As TreeViewCancelEventArgs)
        If _noCheck.Contains(e.Node) Then e.Cancel = True
        MyBase.OnBeforeCheck(e)
    End Sub

    Protected Overrides Sub OnDrawNode(e As DrawTreeNodeEventArgs)
        If CheckBoxes AndAlso _noCheck.Contains(e.Node) AndAlso Not e.Bounds.IsEmpty Then
            ' 체크박스는 노드 그림(이미지 폭 + 3) 바로 왼쪽의 20 칸 안에 있다.
            Dim imageWidth As Integer = If(ImageList Is Nothing, 0, ImageList.ImageSize.Width + 3)
            Using br As New SolidBrush(BackColor)
                e.Graphics.FillRectangle(br, e.Bounds.Left - imageWidth - 20, e.Bounds.Top, 20, e.Bounds.Height)
            End Using
        End If
        ' 선택된 노드는 글자 칸을 선택 색으로 칠하고 글자를 직접 쓴다.
        e.DrawDefault = Not e.Node.IsSelected
        If e.Node.IsSelected AndAlso Not e.Bounds.IsEmpty Then
            Dim back As Color = If(Focused, SystemColors.Highlight, SystemColors.Control)
            Dim fore As Color = If(Focused, SystemColors.HighlightText, SystemColors.ControlText)
            Using br As New SolidBrush(back)
                e.Graphics.FillRectangle(br, e.Bounds)
            End Using
            TextRenderer.DrawText(e.Graphics, e.Node.Text, If(e.Node.NodeFont, Font), e.Bounds, fore,
                                  TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine Or TextFormatFlags.NoPrefix)
        End If
        MyBase.OnDrawNode(e)
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' 체크박스 위의 더블클릭은 버린다: 첫 클릭으로 이미 한 번 바뀌었다.
        If m.Msg = WM_LBUTTONDBLCLK AndAlso HitTest(PointToClient(MousePosition)).Location = TreeViewHitTestLocations.StateImage Then Return
        MyBase.WndProc(m)
    End Sub

End Class
