' Opens a URL through StartShell and fetches a URL's text asynchronously. ReadUrlAsync races both
' the response and the body read against a delay of the same length, and abandons the request when
' the delay wins. It retries once after 100 ms when the first attempt fails without any server
' response. The caught failures yield an empty string.
Imports System.IO
Imports System.Net

Public Module WebHelper

    Public Sub NavigateUrl(url As String, Optional data As String = "")
        If String.IsNullOrEmpty(url) Then Exit Sub

        ' Appends data as a query string without escaping: "page" plus "a=1" gives "page?a=1", and
        ' "page?x=1" gives "page?x=1&a=1".
        If Not String.IsNullOrEmpty(data) Then url &= If(url.Contains("?"), "&", "?") & data

        StartShell(url, "")  '//웹 브라우저로 주소 이동
    End Sub

    '//== Async 를 이용한 간단한 Web 접속: 지속적인 접속 처리시 사용하면 응답 Lag 발생으로 사용 불가
    Public Async Function ReadUrlAsync(url As String, Optional maxWaitSecond As Double = 5) As Task(Of String)
        Dim retry = 0
Retry:

        Try
            Dim req = CType(WebRequest.Create(url), HttpWebRequest)
            ' maxWaitSecond is in seconds: the default 5 gives 5000 ms, reused for both waits
            ' below.
            req.Timeout = CInt(1000 * maxWaitSecond)
            req.ReadWriteTimeout = req.Timeout
            req.CachePolicy = New Cache.RequestCachePolicy(Cache.RequestCacheLevel.NoCacheNoStore)
            req.UserAgent = AppGlobals.AppTitle
            Dim resTask = req.GetResponseAsync
            ' Racing against Task.Delay bounds the wait no matter how the request's own Timeout
            ' treats the asynchronous call.
            If Await Task.WhenAny(resTask, Task.Delay(req.Timeout)).ConfigureAwait(True) IsNot resTask Then
                '중단한 요청의 실패는 여기서 받아 둔다(받지 않으면 오류 기록에 남는다).
                Dim abandoned As Task = resTask.ContinueWith(Function(t) t.Exception, TaskContinuationOptions.OnlyOnFaulted)
                req.Abort() : Return String.Empty
            End If

            Using res As WebResponse = Await resTask.ConfigureAwait(True), stream = res.GetResponseStream
                ' Decodes with Encoding.Default, not any charset the server announces.
                Using sr As New StreamReader(stream, System.Text.Encoding.Default)
                    Dim textTask = sr.ReadToEndAsync
                    If Await Task.WhenAny(textTask, Task.Delay(req.Timeout)).ConfigureAwait(True) IsNot textTask Then
                        Dim abandoned As Task = textTask.ContinueWith(Function(t) t.Exception, TaskContinuationOptions.OnlyOnFaulted)
                        req.Abort() : Return String.Empty
                    End If
                    Return Await textTask.ConfigureAwait(True)  '//텍스트 반환
                End Using
            End Using
        Catch ex As WebException
            '//서버와의 접속 불가(사전 Off 및 응답없음)
            If retry = 0 AndAlso ex.Response Is Nothing Then
                '//다시 시도
            Else
                ' An HTTP error response, or any WebException on the second attempt, ends here;
                ' only a first failure with no response falls through to the retry.
                Return String.Empty
            End If
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UriFormatException OrElse TypeOf ex Is NotSupportedException OrElse TypeOf ex Is ObjectDisposedException
            Return String.Empty
        End Try

        Await Task.Delay(100).ConfigureAwait(True)
        retry += 1
        ' At most two attempts: retry is 1 after the first failure, and the second attempt returns
        ' from inside the Try or its Catch.
        If retry <= 1 Then GoTo Retry

        Return String.Empty
    End Function

End Module
