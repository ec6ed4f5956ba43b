Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Private Async Sub ApplyAndRestart(ByVal upd As AutoUpdate.UpdateInfo, ByVal manual As Boolean)
        If AutoUpdate.Apply(upd) Then
            '새 버전을 외부 프로세스로 먼저 시작시키고, 시작이 확인되면 본 Form 을 닫는다.
            '시작 확인(프로세스 대기)은 UI 스레드를 막지 않도록 백그라운드에서 수행한다.
            _updateRestarting = True
            Dim p = AutoUpdate.RestartApp(upd.Version)
            If p Is Nothing Then
                AutoUpdate.Rollback(upd)
                _updateRestarting = False
                ShowUpdateNotice(Nothing, 0)
                If manual Then Info("새 버전을 실행하지 못해 원래 버전으로 되돌렸습니다. 나중에 다시 시도하십시오.")
            Else
                Dim ok As Boolean
                ' Disposing releases only the process handle; the started process keeps running.
                Using p
                    _restartWaiting = True
                    Try
                        ok = Await Task.Run(Function() AutoUpdate.WaitForStarted(p, 20000))
                    Finally
                        _restartWaiting = False
                    End Try
                End Using
                ' The wait can last up to 20 seconds. A close asked meanwhile is put off until
                ' here (FormClosing), so the rollback below still runs; the check guards a form
                ' disposed some other way.
                If IsDisposed Then Return
                If ok Then
                    Close() '다음 버전의 프로그램을 시작시켰으니 본 프로그램은 종료된다.
                Else
                    AutoUpdate.Rollback(upd)
                    _updateRestarting = False
                    ShowUpdateNotice(Nothing, 0)
                    If manual Then Info("새 버전이 시작하지 못해 원래 버전으로 되돌렸습니다. 나중에 다시 시도하십시오.")
                    If _closeAfterRestart Then Close()
                End If
            End If
        Else
            ' Failures show a message only for manual updates; automatic ones just clear the
            ' notice.
            ShowUpdateNotice(Nothing, 0)
            If manual Then Info("업데이트를 적용하지 못했습니다. 나중에 다시 시도하십시오.")
        End If
    End Sub

    Private Structure SpeedSample
        Public Time As Double
        Public Stat As BackupEngine.Stats
    End Structure

End Class
