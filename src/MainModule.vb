' Runs a local relay that accepts TCP connections on the loopback interface and tunnels each one
' to an upstream authenticating HTTP proxy, inserting a Basic Proxy-Authorization header into
' outgoing requests. Main parses the command line "user:pass@server:port [localPort] [display]",
' fills the module-level settings, makes a test connection to the upstream proxy, opens the
' listener and starts ServerThread. ServerThread blocks on AcceptTcpClient and builds one
' ClientTcpIp per accepted socket. That object opens its own upstream connection and moves bytes
' both ways with two self-renewing asynchronous reads. Main writes the module fields before the
' thread starts, and after that they are only read.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module MainModule
    '
    ' ベースはソケット通信(認証プロキシ用)をローカルポートで受けて転送する
    ' ローカル用、リモート用にそれぞれコールバックとして起動して対応するよう改造したものです。
    '
    '  １行５０文字以内に無理矢理してます。
    '  「//ローカル用認証系」の所でProxy-Authorization: Basic user:passの必要なヘッダーを付けて送ります
    '
    Dim MyListener As TcpListener
    '
    Dim ProxyServer As String = ""  '  ないとエラーになるけど
    Dim ProxyPort As Integer = 0    '  ゼロはないのでエラーになる
    '
    Dim MyUserPass As String = ""   '  "Proxy-Authorization: Basic user:pass " の形
    ''' <summary>
    ''' Keeps the raw "user:pass" only for the masked echo at startup; the header actually sent is
    ''' built from it into MyUserPass.
    ''' </summary>
    Dim MyUserPass_Org As String = ""   '  "user:pass" の形
    ''' <summary>
    ''' Used when the second argument is absent; the port is bound on the loopback address only.
    ''' </summary>
    Dim LocalPort As Integer = 8080
    ''' <summary>
    ''' Any non-zero value turns on the per-chunk traffic echo in both callbacks.
    ''' </summary>
    Dim ConsoleDsp As Integer = 0
    '
    Dim ErrorLine As Integer = 0
    '


    ' メイン処理
    Sub Main()

        Try
            Dim myCmd As String = ""
            Dim myPort As String = ""
            Dim myDsp As String = ""
            '
            Dim myArgs As String() = Environment.GetCommandLineArgs()
            ' Element 0 is the program path, so a bound below 1 means no arguments were given; the
            ' usage text is printed and End stops the process.
            If UBound(myArgs) < 1 Then
                Console.WriteLine("引数が誤っています。" & vbCrLf _
                & "(形式)HttpProxyAuth ""user:pass@ProxyName:Port""" _
                & " [MyPort] [DspY_N]" & vbCrLf _
                & "(例..)HttpProxyAuth ""user:pass@localhost:8080""" & vbCrLf _
                & "(例..)HttpProxyAuth ""user:pass@localhost:8080"" 8888" & vbCrLf _
                & "(例..)HttpProxyAuth ""user:pass@localhost:8080"" 8888 1")
                End
            End If
            ' Missing optional arguments stay "", which keeps the defaults below.
            If UBound(myArgs) >= 1 Then myCmd = myArgs(1)
            If UBound(myArgs) >= 2 Then myPort = myArgs(2)
            If UBound(myArgs) >= 3 Then myDsp = myArgs(3)
            '
            ' myCmd = user:pass@localhost:8080 の形
            '
            Dim pat As String = myCmd
            ' Without "@" a prefix is added so the whole text is the server part and the user part
            ' is empty; MyUserPass then stays "" and no header is ever inserted. Example:
            ' "localhost:8080" becomes "@localhost:8080" and p1 = 0.
            If pat.LastIndexOf("@") < 0 Then pat = "@" & pat
            ' LastIndexOf keeps an "@" inside the password in the user part: "u:p@ss@host:80"
            ' gives user "u:p@ss" and server "host:80".
            Dim p1 As Integer = pat.LastIndexOf("@")
            '
            Dim userServer As String() = {"", ""}
            userServer(0) = pat.Substring(0, p1)
            userServer(1) = pat.Substring(p1 + 1)
            '
            Dim serverPort As String() = Split(userServer(1) & ":", ":")
            '
            If userServer(0) <> "" Then
                MyUserPass_Org = userServer(0)
                ' The ASCII bytes of user:pass are Base64-encoded into a header line without a
                ' line ending; the CRLF is added in front of it when it is inserted into a
                ' request.
                Dim Byt As Byte() = System.Text.Encoding.ASCII.GetBytes(MyUserPass_Org)
                MyUserPass = "Proxy-Authorization:Basic " & Convert.ToBase64String(Byt)
            End If
            ' serverPort comes from splitting the server part with an extra ":" appended, so index
            ' 1 always exists: "localhost" gives {"localhost",""} and "localhost:8080" gives
            ' {"localhost","8080",""}.
            If serverPort(0) <> "" Then
                ProxyServer = serverPort(0)
            End If
            If serverPort(1) <> "" Then
                ' Val reads leading digits only, so non-numeric text yields 0.
                ProxyPort = Val(serverPort(1))
            End If
            If myPort <> "" Then
                LocalPort = Val(myPort)
            End If
            If myDsp <> "" Then
                ConsoleDsp = Val(myDsp)
            End If
            '
            Dim dspUserPass As String = MyUserPass_Org
            ' Everything after the first colon is hidden: "user:secret" prints as "user:****";
            ' text without a colon is printed as is.
            If dspUserPass.IndexOf(":") >= 0 Then dspUserPass = dspUserPass.Substring(0, dspUserPass.IndexOf(":") + 1) & "****"
            Console.WriteLine("認証プロキシサーバ = " & ProxyServer & ":" & ProxyPort)
            Console.WriteLine("ユーザ:パスワード  = " & dspUserPass)
            Console.WriteLine("ローカルポート     = " & LocalPort)
            Console.WriteLine("コンソール表示有無 = " & ConsoleDsp)

            ' ErrorLine marks the step now running so the SocketException handler can tell an
            ' upstream connect failure (901) from a local listener failure (902 to 904).
            ErrorLine = 901
            ' This one-off connection only checks that the upstream proxy is reachable before
            ' listening; each client later gets its own connection.
            Dim MyClnt As New TcpClient
            MyClnt.Connect(ProxyServer, ProxyPort)
            MyClnt.Close()

            '  ローカルポートオープン
            ErrorLine = 902
            Dim myEndPoint As New System.Net.IPEndPoint(System.Net.IPAddress.Loopback, LocalPort)
            ErrorLine = 903
            MyListener = New TcpListener(myEndPoint)
            MyListener.Start()
            ErrorLine = 904

            'ThreadStartオブジェクトの作成
            Dim ts As New ThreadStart(AddressOf ServerThread)
            'Threadオブジェクトの作成
            Dim MyThread As New Thread(ts)
            'スレッドの開始
            MyThread.Start()
            ' Main returns after this, and the process keeps running because the new thread is a
            ' foreground thread by default.
            ErrorLine = 0
            Console.WriteLine("認証プロキシとの中継を開始しました。")
        Catch ex As System.Net.Sockets.SocketException
            ' There is no End in this branch; the accept thread has not been started at any of
            ' these steps, so Main returns and the program exits after the message.
            If ErrorLine = 901 Then
                Console.WriteLine("認証プロキシサーバへの接続に失敗しました。")
            ElseIf ErrorLine = 902 Or ErrorLine = 903 Or ErrorLine = 904 Then
                Console.WriteLine("ローカルポートのオープンに失敗しました。")
            End If
            Console.WriteLine("<SYSTEM ERROR>" & ex.Message & vbCrLf & ex.StackTrace)
        Catch ex As Exception
            Console.WriteLine("<SYSTEM ERROR>" & ex.Message & vbCrLf & ex.StackTrace)
            End
        End Try
    End Sub
    '
    Private Sub ServerThread()
        Try
            ' The loop ends only when AcceptTcpClient throws; after the message, no further
            ' connections are accepted.
            While True
                Dim MyClientTcpIp As Object
                MyClientTcpIp = New ClientTcpIp(MyListener.AcceptTcpClient, ProxyServer, ProxyPort, MyUserPass)
            End While
        Catch ex As Exception
            Console.WriteLine("<SYSTEM ERROR>" & ex.Message & vbCrLf & ex.StackTrace)
        End Try
    End Sub
    '
    '   ローカルに接続されたＴＣＰ/ＩＰアプリと認証プロキシ用のクラス
    '   対応する認証プロキシのサーバ名とポートを指示する
    Public Class ClientTcpIp
        '
        '  初回メモリー確保
        Public Sub New(ByVal myCliant As TcpClient, ByVal myPsvr As String, ByVal myPpot As Integer, ByVal myUpas As String)
            Try
                ' "no" is shared by all instances, so each connection gets the next number in
                ' creation order.
                no += 1

                AP.INo = no
                AP.Upas = myUpas
                AP.AFlg = False
                AP.CSck = myCliant
                AP.CStm = AP.CSck.GetStream()
                '
                AP.PSck = New TcpClient
                ' The upstream connect runs synchronously on the accept thread, so a slow connect
                ' delays accepting the next client.
                AP.PSck.Connect(myPsvr, myPpot)
                AP.PStm = AP.PSck.GetStream()
                '
                AP.Cbuf = New Byte(10239) {}
                AP.Pbuf = New Byte(10239) {}
                '
                AP.PStm.BeginRead(AP.Pbuf, 0, AP.Pbuf.Length, New AsyncCallback(AddressOf ProxyCallback), AP)
                AP.CStm.BeginRead(AP.Cbuf, 0, AP.Cbuf.Length, New AsyncCallback(AddressOf ClientCallback), AP)
            Catch ex As System.IO.IOException
                '  接続が閉じられた時の通常の例外　それ以外は
                '  「通信ホストによって強制的に切断されています。」
                '  「Cannot access a disposed object.
                '   Object name: 'System.Net.Sockets.NetworkStream'.」
                AllClose("New1")
            Catch ex As Exception
                Console.WriteLine("<SYSTEM ERROR>" & ex.Message & vbCrLf & ex.StackTrace)
                ' AllClose checks each field for Nothing, so it can clean up whatever this
                ' constructor opened before failing.
                AllClose("New2")
            End Try
        End Sub
        '
        '  終了処理
        Protected Sub AllClose(ByVal msg As String)
            ' Streams are closed before their sockets, and then every field is set to Nothing. A
            ' read still pending on the other side then completes into the Nothing guard of its
            ' callback, which calls AllClose again; by then every field is Nothing, so nothing
            ' more is closed.
            Try
                If AP.CStm IsNot Nothing Then AP.CStm.Close()
                If AP.CSck IsNot Nothing Then AP.CSck.Close()
                If AP.PStm IsNot Nothing Then AP.PStm.Close()
                If AP.PSck IsNot Nothing Then AP.PSck.Close()
                AP.CStm = Nothing
                AP.CSck = Nothing
                AP.Cbuf = Nothing
                AP.PStm = Nothing
                AP.PSck = Nothing
                AP.Pbuf = Nothing
                AP.Upas = Nothing
                GC.Collect()
            Catch ex As Exception
                Console.WriteLine("<SYSTEM ERROR>" & ex.Message & vbCrLf & ex.StackTrace)
            End Try
        End Sub
        '
        '  ローカル用認証系
        Private Sub ClientCallback(ByVal ar As System.IAsyncResult)
            ' LockObj belongs to this connection, so its two callbacks run one at a time and a
            ' blocked write holds up no other connection.
            SyncLock LockObj
                Try
                    '
                    If AP.CStm Is Nothing Or AP.CSck Is Nothing Or AP.Cbuf Is Nothing _
                      Or AP.PStm Is Nothing Or AP.PSck Is Nothing Or AP.Pbuf Is Nothing Then
                        AllClose("CEnd1")
                        Exit Sub
                    End If
                    '
                    If AP.CSck.Connected = False Or AP.PSck.Connected = False Then
                        AllClose("CEnd2")
                        Exit Sub
                    End If
                    '
                    '  以下データの中継
                    Dim size As Integer = AP.CStm.EndRead(ar)
                    If size > 0 Then
                        Dim bf1 As Byte() = New Byte(size - 1) {}
                        Array.Copy(AP.Cbuf, bf1, size)
                        '  デバッグ用
                        If ConsoleDsp <> 0 Then
                            Dim bf2 As Byte() = New Byte(size - 1) {}
                            Array.Copy(bf1, bf2, bf1.Length)
                            Dim ii As Integer
                            For ii = 0 To bf1.Length - 1
                                If bf1(ii) < 32 Or bf1(ii) > 126 Then
                                    bf2(ii) = 63
                                Else
                                    bf2(ii) = bf1(ii)
                                End If
                            Next
                            If bf2.Length > 70 Then
                                ReDim Preserve bf2(69)
                                bf2(68) = 46
                                bf2(69) = 46
                            End If
                            Console.WriteLine(Now.ToString("HH:mm:ss") & " " & System.Text.Encoding.ASCII.GetString(bf2))
                        End If
                        '  この間"Proxy-Authorization: Basic user:pass" を追加する（メモリーコピー）
                        '  メモリコピーは時間掛かるけど、いいことにしよう
                        If AP.Upas <> "" Then
                            If MyStartWith(bf1, "GET") Or MyStartWith(bf1, "POST") Or MyStartWith(bf1, "CONNECT") Then
                                AP.AFlg = True
                            End If
                        End If
                        ' AFlg stays True when this chunk has no CRLF, so the header goes in at
                        ' the first CRLF of a later chunk. A CRLF is only found if it starts
                        ' before the last three bytes of the chunk.
                        If AP.AFlg = True Then
                            Dim zc As Integer = -1
                            Dim ii As Integer
                            For ii = 0 To bf1.Length - 1
                                If ii >= bf1.Length - 3 Then Exit For
                                If bf1(ii + 0) = 13 Then
                                    If bf1(ii + 1) = 10 Then
                                        zc = ii
                                        Exit For
                                    End If
                                End If
                            Next
                            ' The chunk is split at the first CRLF, and CRLF plus the header is
                            ' placed between the two parts. Example: "GET / HTTP/1.1\r\nHost:
                            ' x\r\n\r\n" has zc = 14, bf1_0 is the 14-byte request line, and bf1_1
                            ' starts with the original CRLF. The result is the request line, CRLF,
                            ' the header, then "\r\nHost: x\r\n\r\n".
                            If zc >= 0 Then
                                Dim bf1_0 As Byte() = New Byte(zc - 1) {}
                                Dim bf1_1 As Byte() = New Byte(bf1.Length - bf1_0.Length - 1) {}
                                Array.Copy(bf1, 0, bf1_0, 0, bf1_0.Length)
                                Array.Copy(bf1, zc, bf1_1, 0, bf1_1.Length)
                                Dim myu As String = vbCrLf & AP.Upas
                                Dim bf1_2 As Byte() = System.Text.Encoding.ASCII.GetBytes(myu)
                                ReDim bf1(bf1_0.Length + bf1_1.Length + bf1_2.Length - 1)
                                Array.Copy(bf1_0, 0, bf1, 0, bf1_0.Length)
                                Array.Copy(bf1_2, 0, bf1, bf1_0.Length, bf1_2.Length)
                                Array.Copy(bf1_1, 0, bf1, bf1_0.Length + bf1_2.Length, bf1_1.Length)
                                AP.AFlg = False
                            End If
                        End If
                        '
                        AP.PStm.Write(bf1, 0, bf1.Length)
                        AP.CStm.BeginRead(AP.Cbuf, 0, AP.Cbuf.Length, New AsyncCallback(AddressOf ClientCallback), AP)
                    Else
                        AllClose("CEnd3")
                    End If
                Catch ex As System.IO.IOException
                    '  接続が閉じられた時の通常の例外　それ以外は
                    '  「通信ホストによって強制的に切断されています。」
                    '  「Cannot access a disposed object.
                    '   Object name: 'System.Net.Sockets.NetworkStream'.」
                    AllClose("CEnd4")
                Catch ex As Exception
                    Console.WriteLine("<SYSTEM ERROR>" & ex.Message & vbCrLf & ex.StackTrace)
                    AllClose("CEnd5")
                Finally
                End Try
            End SyncLock
        End Sub
        '
        '  リモート用認証系
        Private Sub ProxyCallback(ByVal ar As System.IAsyncResult)
            SyncLock LockObj
                Try
                    '
                    If AP.CStm Is Nothing Or AP.CSck Is Nothing Or AP.Cbuf Is Nothing _
                      Or AP.PStm Is Nothing Or AP.PSck Is Nothing Or AP.Pbuf Is Nothing Then
                        AllClose("PEnd1")
                        Exit Sub
                    End If
                    '
                    If AP.CSck.Connected = False Or AP.PSck.Connected = False Then
                        AllClose("PEnd2")
                        Exit Sub
                    End If
                    '
                    '  以下データの中継
                    Dim size As Integer = AP.PStm.EndRead(ar)
                    ' Responses from the upstream proxy are forwarded to the client unchanged; a
                    ' size of 0 means the proxy closed its side.
                    If size > 0 Then
                        Dim bf1 As Byte() = New Byte(size - 1) {}
                        Array.Copy(AP.Pbuf, bf1, size)
                        '  デバッグ用
                        If ConsoleDsp <> 0 Then
                            Dim bf2 As Byte() = New Byte(size - 1) {}
                            Array.Copy(bf1, bf2, bf1.Length)
                            Dim ii As Integer
                            For ii = 0 To bf1.Length - 1
                                If bf1(ii) < 32 Or bf1(ii) > 126 Then
                                    bf2(ii) = 63
                                Else
                                    bf2(ii) = bf1(ii)
                                End If
                            Next
                            If bf2.Length > 70 Then
                                ReDim Preserve bf2(69)
                                bf2(68) = 46
                                bf2(69) = 46
                            End If
                            Console.WriteLine(Now.ToString("HH:mm:ss") & " " & System.Text.Encoding.ASCII.GetString(bf2))
                        End If
                        ' As on the client side, the next read is started only after the write
                        ' returns, which keeps the response bytes in order.
                        AP.CStm.Write(bf1, 0, bf1.Length)
                        AP.PStm.BeginRead(AP.Pbuf, 0, AP.Pbuf.Length, New AsyncCallback(AddressOf ProxyCallback), AP)
                    Else
                        AllClose("PEnd3")
                    End If
                Catch ex As System.IO.IOException
                    '  接続が閉じられた時の通常の例外　それ以外は
                    '  「通信ホストによって強制的に切断されています。」
                    '  「Cannot access a disposed object.
                    '   Object name: 'System.Net.Sockets.NetworkStream'.」
                    AllClose("PEnd4")
                Catch ex As Exception
                    Console.WriteLine("<SYSTEM ERROR>" & ex.Message & vbCrLf & ex.StackTrace)
                    AllClose("PEnd5")
                Finally
                End Try
            End SyncLock
        End Sub
        '
        Private Function MyStartWith(ByVal dat As Byte(), ByVal cmd As String) As Boolean
            ' The bytes are compared one by one with the character codes of cmd, case-sensitively.
            ' Example: "GET /" matches "GET", but a 2-byte chunk "GE" returns False on the length
            ' check.
            If dat.Length < cmd.Length Then Return False
            Dim ii As Integer
            For ii = 0 To cmd.Length - 1
                If dat(ii) <> Asc(cmd.Substring(ii, 1)) Then Return False
            Next
            Return True
        End Function
        '
        Private Structure AsyncParam
            Public INo As Integer
            Public Upas As String
            Public AFlg As Boolean
            Public CSck As TcpClient
            Public CStm As NetworkStream
            Public PSck As TcpClient
            Public PStm As NetworkStream
            Public Cbuf As Byte()
            Public Pbuf As Byte()
        End Structure
        '
        Private Shared no As Integer = 0
        Private LockObj As New Object
        '
        Private AP As AsyncParam
    End Class

End Module
