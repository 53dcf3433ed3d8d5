Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.ComponentModel

Public Class Form1

    Public Sub New()
        MyBase.New()

        'この呼び出しは Windows フォーム デザイナで必要です。
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Off-screen bitmap that holds the drawn background; Form1_Paint copies it onto the form and
    ''' rePaint_back rebuilds it at the current client size.
    ''' </summary>
    Private imgForm As Image
    Private gForm As Graphics
    ''' <summary>
    ''' Set to "wait" when the listener thread starts and to "close" by either closing handler; the
    ''' thread checks it once per polling pass, so it stops only after any transfer in progress
    ''' ends.
    ''' </summary>
    Private thTCPC As String   'TCP接続の状態 wait,connect,close
    ''' <summary>
    ''' Directory that the received file name is appended to by plain concatenation, so it must end
    ''' with a backslash; Button3_Click adds one.
    ''' </summary>
    Private PutDir As String   '転送ファイルの保存先

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        PutDir = "\Storage Card\"  '転送ファイルの保存先
        ' Starts the listener thread before the first background is drawn, so the form can show
        ' before any client connects.
        Dim thTCP As New System.Threading.Thread( _
            New System.Threading.ThreadStart(AddressOf subTCPConnection))
        thTCP.Start()    'TCPスレッド開始
        rePaint_back(50)   '背景描画
    End Sub

    Private Sub Form1_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        '-- 描画する --
        If imgForm IsNot Nothing Then
            e.Graphics.DrawImage(imgForm, 0, 0)
        End If
    End Sub

    ''' <summary>
    ''' Draws a white circle centred on a black field, with diameter equal to the shorter client
    ''' side minus 2 * sp. For example, at 240x320 with sp = 50, d = 140 and the circle's top-left
    ''' corner is (50, 90). A value of 0 for sp leaves the field all black.
    ''' </summary>
    Public Sub rePaint_back(ByVal sp As Integer)
        '-- 円再描画 --
        If Me.InvokeRequired Then   '受信スレッドからの呼び出しはフォームのスレッドで行う (閉じた後は描かない)
            ' BeginInvoke queues the same call on the form's thread and returns without waiting,
            ' so the listener thread is not blocked while drawing.
            If Me.IsHandleCreated Then Me.BeginInvoke(New Action(Of Integer)(AddressOf rePaint_back), sp)
            Return
        End If
        Dim d As Integer
        Dim w As Integer = Me.ClientSize.Width
        Dim h As Integer = Me.ClientSize.Height
        If w > 0 And h > 0 Then
            ' The old graphics and bitmap are released before a new one is made for the new size.
            If gForm IsNot Nothing Then gForm.Dispose()
            If imgForm IsNot Nothing Then imgForm.Dispose()
            imgForm = New Bitmap(w, h)
            If w < h Then
                d = w - sp * 2
            Else
                d = h - sp * 2
            End If
            gForm = Graphics.FromImage(imgForm)
            gForm.FillRectangle(Brushes.Black, 0, 0, w, h)
            If sp > 0 Then
                gForm.FillEllipse(Brushes.White, CInt(w / 2 - d / 2), CInt(h / 2 - d / 2), d, d)
            End If
            Me.Refresh()
        End If
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Runs on its own thread and polls in a loop. Each pass it accepts at most one pending TCP
    ''' client and answers at most one queued UDP datagram, then sleeps 50 ms.
    ''' </summary>
    Public Sub subTCPConnection()       'TCP接続
        Dim msg As String        'メッセージ
        Dim UDPServer As UDPClient2    'UDPサーバオブジェクト
        Dim remoteEP As IPEndPoint
        Dim udp_rcv As Byte()       'UDP受信データ
        Dim PutFile As String
        Dim nFileSize As Long       'ファイルサイズ
        Dim nRcvSize As Long        '受信済みサイズ
        Dim port As Integer = 15055   'ポート番号の設定
        Dim ipadd As IPAddress = System.Net.IPAddress.Any '任意のIPアドレスからの接続を受け付ける
        Dim listener As TcpListener
        Dim client As TcpClient
        Dim ns As NetworkStream

        ' VB array bounds are inclusive, so this buffer holds 1025 bytes.
        Dim data As Byte() = New Byte(1024) {}
        Dim size As Integer
        Dim outputStream As System.IO.FileStream

        Try
            thTCPC = "wait"
            listener = New TcpListener(ipadd, port)
            listener.Start()
            UDPServer = New UDPClient2(port)

            While True
                'データがあるか調べてみる
                If listener.Pending() = True Then
                    client = listener.AcceptTcpClient()
                    ns = client.GetStream()
                    ' A radius margin of 10 makes the circle larger while a transfer is running,
                    ' and 50 restores it afterwards.
                    rePaint_back(10)     '円再描画

                    'ファイル名のバイト数の読み込み
                    Dim FileNameByteNum As Integer = ns.ReadByte()

                    'ファイルサイズの読み込み
                    size = ReadFull(ns, data, 8)
                    ' The 8 size bytes are read as little-endian. For example, bytes 00 04 00 00
                    ' 00 00 00 00 give 4 * 256 = 1024.
                    For size = 0 To 7
                        nFileSize += data(size) * (256 ^ size)
                    Next
                    'ファイル名の読み込み
                    size = ReadFull(ns, data, data.Length)
                    ' The name is decoded as UTF-16 from the first FileNameByteNum bytes of the
                    ' block. If ReadByte returned -1 because the stream ended, Math.Max turns that
                    ' into an empty name, which IsPlainFileName rejects.
                    PutFile = System.Text.Encoding.Unicode.GetString(data, 0, Math.Max(FileNameByteNum, 0))
                    If IsPlainFileName(PutFile) Then
                        outputStream = New FileStream(PutDir & PutFile, FileMode.Create)

                        'ファイルの読み込み
                        size = ns.Read(data, 0, data.Length)
                        ' Copies chunks until the declared size has been reached or the sender
                        ' closes the stream, where Read returns 0.
                        While (size <> 0)
                            outputStream.Write(data, 0, size)
                            nRcvSize = nRcvSize + size
                            If nRcvSize >= nFileSize Then
                                Exit While
                            End If
                            size = ns.Read(data, 0, data.Length)
                        End While

                        outputStream.Close()
                    End If
                    ns.Close()
                    client.Close()
                    rePaint_back(50)     '円再描画

                End If

                'データがあるか調べてみる
                udp_rcv = UDPServer.Receive(remoteEP)
                If udp_rcv IsNot Nothing Then        '受信あり
                    Dim sendbytes As Byte() = New Byte(0) {}
                    ' Each datagram is answered with a single zero byte sent back to its source
                    ' endpoint.
                    UDPServer.Send(sendbytes, sendbytes.Length, remoteEP)
                End If

                If thTCPC = "close" Then
                    Exit While
                End If
                ' The 50 ms sleep sets both the polling rate and how long it takes to notice a
                ' "close" request.
                System.Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(50)
            End While

        Catch ex As System.Net.Sockets.SocketException
            msg = "転送元の黒穴に接続出来ません"
        Catch ex As System.IO.IOException
            msg = "転送ファイルの書き込みでエラーが発生しました"
        Catch ex As Exception
            msg = "その他のエラーです" + vbNewLine + ex.ToString
        Finally
            If outputStream IsNot Nothing Then
                outputStream.Close()
            End If
            If ns IsNot Nothing Then
                ns.Close()
            End If
            If client IsNot Nothing Then
                client.Close()
            End If
            outputStream = Nothing
            ns = Nothing
            client = Nothing
            If listener IsNot Nothing Then
                listener.Stop()
            End If
            listener = Nothing
            If UDPServer IsNot Nothing Then
                UDPServer.Close()
            End If
            UDPServer = Nothing
        End Try

        ' msg is set only by the catch blocks, so a normal close shows no message box.
        If msg <> "" Then
            MsgBox(msg, vbExclamation)
            rePaint_back(0)               'エラーの場合背景描画
        End If
    End Sub

    'count バイト揃うか、接続が閉じるまで読む
    Private Shared Function ReadFull(ByVal ns As NetworkStream, ByVal data As Byte(), ByVal count As Integer) As Integer
        Dim n As Integer
        Do
            ' The function's own name acts as the running total of bytes read, starting at 0.
            ' Reading continues until count bytes are in or the connection closes, so the result
            ' can be smaller than count.
            n = ns.Read(data, ReadFull, count - ReadFull)
            ReadFull += n
        Loop While n > 0 And ReadFull < count
    End Function

    ''' <summary>
    ''' Accepts only a bare file name. Names that are empty, "." or "..", that contain invalid
    ''' characters, or that carry a directory part are refused. For example, "sub\x.txt" fails
    ''' because Path.GetFileName gives "x.txt".
    ''' </summary>
    Private Shared Function IsPlainFileName(ByVal name As String) As Boolean
        If name Is Nothing OrElse name.Length = 0 OrElse name = "." OrElse name = ".." Then
            Return False
        End If
        If name.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then
            Return False
        End If
        Return Path.GetFileName(name) = name
    End Function

    Private Class UDPClient2
        Inherits UdpClient

        Public Sub New(ByVal port As Integer)
            MyBase.New(port)

        End Sub

        ''' <summary>
        ''' Checks the socket's Available count first, so the loop can poll without blocking while
        ''' it waits for UDP data.
        ''' </summary>
        Public Overloads Function Receive(ByRef remoteEP As IPEndPoint) As Byte()
            If Client.Available = 0 Then
                Return Nothing
            Else
                Return MyBase.Receive(remoteEP)
            End If
        End Function
    End Class

    Private Sub MenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem1.Click
        ' The text box is loaded from the current setting. Editing it changes nothing until
        ' Button1 commits it.
        TextBox1.Text = PutDir    '設定表示
        Panel1.Visible = True      '設定を表示
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Panel1.Visible = False    '設定を非表示
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        OpenFileDialog1.InitialDirectory = TextBox1.Text   '以前、選択されていたディレクトリをカレントにする
        If OpenFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then 'ダイアログの表示    
            ' The directory of whichever file the user picks becomes the setting, with the
            ' trailing backslash that PutDir needs.
            TextBox1.Text = System.IO.Path.GetDirectoryName(OpenFileDialog1.FileName) & "\"  'ディレクトリを表示 
        End If
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        PutDir = TextBox1.Text '設定の変更
        Panel1.Visible = False    '設定を非表示
    End Sub

    Private Sub Form1_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' This only asks the listener thread to stop; the form closes without waiting for it.
        thTCPC = "close"
    End Sub

    Private Sub MenuItem2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem2.Click
        thTCPC = "close"
        Application.Exit()    '閉じる
    End Sub

    Private Sub Form1_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        ' The bitmap is rebuilt at the new client size with the idle margin of 50.
        rePaint_back(50)   '背景描画
    End Sub

End Class
