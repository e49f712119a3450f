' Runs the built HttpProxyAuth.dll as a child process, the way a user starts it, and plays the
' upstream proxy with a listener on 127.0.0.1.
Public Class RelayTests
    '
    Const Started As String = "認証プロキシとの中継を開始しました。"
    Const Header As String = "Proxy-Authorization:Basic dXNlcjpwQHNz"   '  Base64 of "user:p@ss"
    Const Answer As String = "HTTP/1.1 200 OK" & vbCrLf & "Content-Length: 2" & vbCrLf & vbCrLf & "ok"
    Const Request As String = "GET http://example.test/ HTTP/1.1" & vbCrLf & "Host: example.test" & vbCrLf _
        & "User-Agent: test" & vbCrLf & "Accept: */*" & vbCrLf & vbCrLf
    '
    <Fact>
    Public Sub NoArgumentPrintsUsageAndEnds()
        Using run As New ProgramRun()
            Dim lines As String() = run.WaitForExit().Split(vbLf)
            Assert.Equal("引数が誤っています。", lines(0))
            Assert.Equal("(形式)HttpProxyAuth ""user:pass@ProxyName:Port"" [MyPort] [DspY_N]", lines(1))
        End Using
    End Sub
    '
    <Fact>
    Public Sub StartPrintsSettingsAndListens()
        Dim port As Integer = FreePort()
        Using up As New Upstream, run As New ProgramRun("user:p@ss@127.0.0.1:" & up.Port, port.ToString())
            Dim text As String = run.WaitFor(Started)
            Assert.Contains("認証プロキシサーバ = 127.0.0.1:" & up.Port & vbLf _
                & "ユーザ:パスワード  = user:****" & vbLf _
                & "ローカルポート     = " & port & vbLf _
                & "コンソール表示有無 = 0" & vbLf & Started, text)
            Using client As New TcpClient
                client.Connect(IPAddress.Loopback, port)
            End Using
        End Using
    End Sub
    '
    <Fact>
    Public Sub RelaySplicesHeaderAfterRequestLineAndPassesAnswerBack()
        Dim r = Relay("user:p@ss@", "", {Request}, Request.Length + Header.Length + 2)
        Assert.Equal(Request.Insert(Request.IndexOf(vbCrLf), vbCrLf & Header), r.Upstream)
        Assert.Equal(Answer, r.Client)
        ' Another client that stops reading a long answer holds up no one else.
        r = Relay("user:p@ss@", "", {Request}, Request.Length + Header.Length + 2, flood:=16 * 1024 * 1024)
        Assert.Equal(Answer, r.Client)
    End Sub
    '
    <Theory>
    <InlineData("")>
    <InlineData("user:p@ss@")>
    Public Sub RelayForwardsUnchangedWithoutCredentialsOrForOtherMethods(ByVal account As String)
        ' With credentials only GET, POST and CONNECT get the header; HEAD is one of the others.
        Dim req As String = If(account = "", Request, "HEAD" & Request.Substring(3))
        Dim r = Relay(account, "", {req}, req.Length)
        Assert.Equal(req, r.Upstream)
        Assert.Equal(Answer, r.Client)
    End Sub
    '
    <Fact>
    Public Sub RequestLineSplitOverReadsGetsHeaderOnceAndBodyIsUntouched()
        Dim parts As String() = {"POST http://example.test/ HTTP/1.1",
            vbCrLf & "Host: example.test" & vbCrLf & "Content-Length: 10" & vbCrLf & vbCrLf,
            "a=1" & vbCrLf & "b=2" & vbCrLf}
        Dim r = Relay("user:p@ss@", "", parts, String.Concat(parts).Length + Header.Length + 2)
        Assert.Equal(parts(0) & vbCrLf & Header & parts(1) & parts(2), r.Upstream)
    End Sub
    '
    <Fact>
    Public Sub DisplayPrintsEachChunkMaskedAndCut()
        ' The client's chunk is shown as read, before the header is spliced in.
        Dim shownRequest As String = Request.Replace(vbCrLf, "??").Substring(0, 68) & ".."
        Dim shownAnswer As String = Answer.Replace(vbCrLf, "??")
        Dim pattern As String = "^\d\d:\d\d:\d\d " & Regex.Escape(shownRequest) & "$(.|\n)*^\d\d:\d\d:\d\d " & Regex.Escape(shownAnswer) & "$"
        Dim r = Relay("user:p@ss@", "1", {Request}, Request.Length + Header.Length + 2, pattern)
        Assert.Contains("コンソール表示有無 = 1", r.Output)
        Assert.Matches(New Regex(pattern, RegexOptions.Multiline), r.Output)
    End Sub
    '
    <Fact>
    Public Sub StartupErrorsAreReported()
        ' An empty MyPort keeps 8080 and still takes DspY_N; the proxy check fails before any
        ' port is opened.
        Using run As New ProgramRun("127.0.0.1:" & FreePort(), "", "1")
            Dim text As String = run.WaitForExit()
            Assert.Contains("ローカルポート     = 8080" & vbLf & "コンソール表示有無 = 1", text)
            Assert.Contains("認証プロキシサーバへの接続に失敗しました。", text)
            Assert.DoesNotContain(Started, text)
        End Using
        ' The upstream's own port is the local port that is already taken.
        Using up As New Upstream, run As New ProgramRun("127.0.0.1:" & up.Port, up.Port.ToString())
            Dim text As String = run.WaitForExit()
            Assert.Contains("ローカルポートのオープンに失敗しました。", text)
            Assert.DoesNotContain(Started, text)
        End Using
    End Sub
    '
    ' Starts the program in front of a new upstream, sends the parts from one client with a pause
    ' between them so each is read on its own, and returns what the upstream received (up to
    ' upstreamLength bytes), what came back to the client, and the program's output once it
    ' matches shown. With flood, a first client sends the same request, is answered with that
    ' many bytes and stops reading after the first.
    Private Function Relay(ByVal account As String, ByVal dsp As String, ByVal parts As String(),
                           ByVal upstreamLength As Integer, Optional ByVal shown As String = Started,
                           Optional ByVal flood As Integer = 0) As (Upstream As String, Client As String, Output As String)
        Dim port As Integer = FreePort()
        Using up As New Upstream, run As New ProgramRun(account & "127.0.0.1:" & up.Port, port.ToString(), dsp), stalled As New TcpClient
            run.WaitFor(Started)
            If flood > 0 Then
                up.Serve(upstreamLength, New String("x"c, flood))
                stalled.ReceiveTimeout = 10000
                stalled.Connect(IPAddress.Loopback, port)
                stalled.GetStream().Write(Encoding.ASCII.GetBytes(String.Concat(parts)))
                stalled.GetStream().ReadByte()
            End If
            Dim received As Task(Of String) = up.Serve(upstreamLength, Answer)
            Using client As New TcpClient
                client.NoDelay = True
                client.Connect(IPAddress.Loopback, port)
                Dim stm As NetworkStream = client.GetStream()
                stm.ReadTimeout = 10000
                For Each part As String In parts
                    Dim bytes As Byte() = Encoding.ASCII.GetBytes(part)
                    stm.Write(bytes, 0, bytes.Length)
                    Thread.Sleep(300)
                Next
                Dim back As New StreamReader(stm, Encoding.ASCII)
                Dim answered As String = back.ReadToEnd()
                Return (received.Result, answered, run.WaitFor(shown))
            End Using
        End Using
    End Function
    '
    Private Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Return port
    End Function
End Class
'
' The upstream proxy: accepts on a free port of 127.0.0.1, skips the program's startup check
' connection, records what the relay sends and answers.
Friend Class Upstream
    Implements IDisposable
    Private ReadOnly Listener As New TcpListener(IPAddress.Loopback, 0)
    '
    Public Sub New()
        Listener.Start()
    End Sub
    '
    Public ReadOnly Property Port As Integer
        Get
            Return CType(Listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property
    '
    Public Function Serve(ByVal length As Integer, ByVal answer As String) As Task(Of String)
        Return Task.Run(Function()
                            Do
                                Using conn As TcpClient = Listener.AcceptTcpClient()
                                    Dim stm As NetworkStream = conn.GetStream()
                                    stm.ReadTimeout = 10000
                                    Dim got As New MemoryStream
                                    Dim buf As Byte() = New Byte(4095) {}
                                    Do While got.Length < length
                                        Dim size As Integer = stm.Read(buf, 0, buf.Length)
                                        If size = 0 Then Exit Do
                                        got.Write(buf, 0, size)
                                    Loop
                                    If got.Length > 0 Then
                                        Dim bytes As Byte() = Encoding.ASCII.GetBytes(answer)
                                        stm.Write(bytes, 0, bytes.Length)
                                        Return Encoding.ASCII.GetString(got.ToArray())
                                    End If
                                End Using
                            Loop
                        End Function)
    End Function
    '
    Public Sub Dispose() Implements IDisposable.Dispose
        Listener.Stop()
    End Sub
End Class
'
' The program as a child process, its output gathered line by line. Dispose ends it, since the
' relay thread keeps it running.
Friend Class ProgramRun
    Implements IDisposable
    Private ReadOnly Proc As Process
    Private ReadOnly Output As New StringBuilder
    '
    Public Sub New(ByVal ParamArray args As String())
        Dim info As New ProcessStartInfo("dotnet")
        info.ArgumentList.Add(Path.Combine(AppContext.BaseDirectory, "HttpProxyAuth.dll"))
        For Each arg As String In args
            info.ArgumentList.Add(arg)
        Next
        info.RedirectStandardOutput = True
        info.StandardOutputEncoding = Encoding.UTF8
        Proc = Process.Start(info)
        AddHandler Proc.OutputDataReceived, Sub(sender, e)
                                                SyncLock Output
                                                    If e.Data IsNot Nothing Then Output.Append(e.Data & vbLf)
                                                End SyncLock
                                            End Sub
        Proc.BeginOutputReadLine()
    End Sub
    '
    ' Waits up to 20 seconds for the output to match the pattern, then returns the output.
    Public Function WaitFor(ByVal pattern As String) As String
        Dim limit As DateTime = DateTime.Now.AddSeconds(20)
        Do
            Dim text As String
            SyncLock Output
                text = Output.ToString()
            End SyncLock
            If Regex.IsMatch(text, pattern, RegexOptions.Multiline) Or DateTime.Now > limit Then Return text
            Thread.Sleep(50)
        Loop
    End Function
    '
    Public Function WaitForExit() As String
        Assert.True(Proc.WaitForExit(20000), "the program did not end")
        Proc.WaitForExit()
        Return WaitFor("")
    End Function
    '
    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Proc.HasExited Then Proc.Kill(True)
        Proc.WaitForExit()
        Proc.Dispose()
    End Sub
End Class
