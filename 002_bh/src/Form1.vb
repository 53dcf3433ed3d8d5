' Sends a dropped file to one remote receiver over TCP port 15055, using a black circle on the
' form to show the current state. The receiver name is held in SendName. It is filled either by a
' UDP broadcast on the same port, which starts on a double-click, or by the menu item's input box.
' The drag handlers check SendName before accepting a drop, setDropFile stores the first dropped
' path in FN, and TransFile streams that file. rePaint_back draws into an off-screen bitmap, and
' the Paint handler copies that bitmap to the window.
Imports System.IO
Imports System.Text
Imports System.Net
Imports System.Net.Sockets

Public Class Form1

    Public Sub New()
        MyBase.new()

        'この呼び出しは Windows フォーム デザイナで必要です。
        InitializeComponent()

        'InitializeComponent() 呼び出しの後で初期化を追加します。

    End Sub

    Private imgForm As Image
    Private gForm As Graphics
    Private thTCPC As String
    Private FN As String
    Private SendName As String
    Private Title As String = "黒穴"

    ''' <summary>
    ''' Broadcasts a one-byte datagram, waits one second, then reads without blocking. A name is
    ''' kept only when the first datagram's sender resolves to the local host name and a second
    ''' datagram is waiting. Any other first sender sets SendName to "", and if nothing arrived at
    ''' all SendName is left as it was.
    ''' </summary>
    Public Sub Sch_siro()
        Dim udpCl As UDPClient2
        Dim RemoteIpEndPoint As IPEndPoint
        Dim receiveBytes, sendBytes As Byte()
        Try
            ' The client binds the same port it broadcasts to, so its own broadcast is among the
            ' datagrams it receives.
            udpCl = New UDPClient2(15055)
            ReDim sendBytes(0)
            udpCl.Send(sendBytes, sendBytes.Length, "255.255.255.255", 15055)
            System.Threading.Thread.Sleep(1000)
            receiveBytes = udpCl.Receive(RemoteIpEndPoint)
            If Not (receiveBytes Is Nothing) Then
                SendName = Dns.Resolve(RemoteIpEndPoint.Address.ToString).HostName
                If UCase(SendName) = UCase(System.Net.Dns.GetHostName) Then
                    receiveBytes = udpCl.Receive(RemoteIpEndPoint)
                    If Not (receiveBytes Is Nothing) Then
                        SendName = Dns.Resolve(RemoteIpEndPoint.Address.ToString).HostName
                    Else
                        SendName = ""
                    End If
                Else
                    SendName = ""
                End If
            End If
        Catch ex As Exception
            MsgBox("その他のエラーです" + vbCrLf + ex.ToString, MsgBoxStyle.Exclamation)
        Finally
            If Not udpCl Is Nothing Then
                udpCl.Close()
            End If
            udpCl = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Sends one byte with the length of the UTF-16 file name, then eight bytes of file size lowest
    ''' byte first. Next comes a 1025-byte block holding the name padded with zeros, and then the
    ''' contents in chunks of up to 1025 bytes. The Do loop runs once, and every path leaves through
    ''' Exit Do so that Finally closes the file and the socket.
    ''' </summary>
    Public Sub TransFile(ByVal FileName As String, ByVal SendPCName As String)
        Dim FNbyte(), ReadByte(), LenByte() As Byte
        Dim i, r As Integer
        Dim inputStream As FileStream
        Dim ClientSocket As TcpClient
        Dim NetworkStream1 As NetworkStream
        Dim FSize As Long
        Dim tstr As String

        Do
            Try
                ' An upper bound of 1024 gives 1025 elements, which is the size of both the name
                ' block and each data chunk.
                ReDim ReadByte(1024)
                FNbyte = Encoding.Unicode.GetBytes(Path.GetFileName(FileName))
                ReDim LenByte(7)
                inputStream = New FileStream(FileName, FileMode.Open, FileAccess.Read) '読込オープン
                ClientSocket = New System.Net.Sockets.TcpClient(SendPCName, 15055)
                NetworkStream1 = ClientSocket.GetStream
                FSize = FileLen(FileName) 'ファイル長
                For i = 0 To LenByte.Length - 1
                    ' Example: a size of 70000 (0x11170) gives the bytes 0x70, 0x11, 0x01 followed
                    ' by five zeros.
                    LenByte(i) = CByte((FSize >> (i * 8)) And 255)
                Next
                ' A name longer than 255 bytes makes CByte throw, and that exception ends in the
                ' general catch.
                NetworkStream1.WriteByte(CByte(FNbyte.Length))
                NetworkStream1.Write(LenByte, 0, LenByte.Length)
                Array.Copy(FNbyte, ReadByte, FNbyte.Length)
                NetworkStream1.Write(ReadByte, 0, ReadByte.Length)
                r = inputStream.Read(ReadByte, 0, ReadByte.Length)
                Do While r <> 0
                    NetworkStream1.Write(ReadByte, 0, r)
                    ' A short read is taken as the end of the file; when the size is an exact
                    ' multiple of 1025, the loop instead ends on the next read, which returns
                    ' zero.
                    If r < ReadByte.Length Then Exit Do
                    r = inputStream.Read(ReadByte, 0, ReadByte.Length)
                Loop
                Exit Do
            Catch ex As System.Net.Sockets.SocketException
                tstr = "転送先の白穴に接続出来ません"
                Exit Do
            Catch ex As IOException
                tstr = "転送ファイルの読み込みでエラーが発生しました"
                Exit Do
            Catch ex As Exception
                tstr = "その他のエラーです" + vbCrLf + ex.ToString
                Exit Do
            Finally
                If Not inputStream Is Nothing Then
                    inputStream.Close()
                End If
                If Not ClientSocket Is Nothing Then
                    ClientSocket.Close()
                End If
                inputStream = Nothing
                ClientSocket = Nothing
            End Try
        Loop
        If tstr <> "" Then
            MsgBox(tstr, MsgBoxStyle.Exclamation)
        End If
        rePaint_back(50)
    End Sub

    ''' <summary>
    ''' Draws a white field with a centred black circle whose diameter is the shorter client side
    ''' minus twice sp, so a smaller sp gives a bigger circle. Example: a 300 by 200 client with sp
    ''' 50 gives d = 100, drawn at (100, 50).
    ''' </summary>
    Public Sub rePaint_back(ByVal sp As Integer)
        Dim h, w, d As Integer
        w = Me.ClientSize.Width
        h = Me.ClientSize.Height
        ' A zero-sized client area would make the Bitmap constructor throw, so drawing is skipped.
        If w > 0 And h > 0 Then
            If Not gForm Is Nothing Then gForm.Dispose()
            If Not imgForm Is Nothing Then imgForm.Dispose()
            imgForm = New Bitmap(w, h)
            If w < h Then
                d = w - (sp * 2)
            Else
                d = h - (sp * 2)
            End If
            gForm = Graphics.FromImage(imgForm)
            gForm.FillRectangle(Brushes.White, 0, 0, w, h)
            gForm.FillEllipse(Brushes.Black, CInt((w / 2) - (d / 2)), CInt((h / 2) - (d / 2)), d, d)
            Me.Refresh()
        End If
        Application.DoEvents()
    End Sub

    Private Sub Form1_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        ' Until rePaint_back has run there is no bitmap to copy.
        If Not imgForm Is Nothing Then
            e.Graphics.DrawImage(imgForm, 0, 0)
        End If
    End Sub

    Private Sub Form1_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        rePaint_back(50)
    End Sub

    Private Sub Form1_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles MyBase.DragEnter
        ' Only files are accepted, and only once a receiver is set.
        If SendName <> "" And e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Copy
            ' Sp 30 enlarges the circle while a file is over the form, and DragLeave restores 50.
            rePaint_back(30)
        End If
    End Sub

    Private Sub Form1_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles MyBase.DragDrop
        If SendName <> "" Then
            ' Sp 10 keeps the largest circle for the length of the transfer.
            Call rePaint_back(10)
            setDropFile(e)
            Call TransFile(FN, SendName)
            Call rePaint_back(50)
        End If
    End Sub

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        setTitle()
        rePaint_back(50)
    End Sub

    Public Sub setDropFile(ByVal e As System.Windows.Forms.DragEventArgs)
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            ' Only the first path of a multi-file drop is kept.
            Me.FN = e.Data.GetData(DataFormats.FileDrop)(0)
        End If
    End Sub

    Public Sub setTitle()
        ' Nothing compares equal to "" in Visual Basic, so before any search the title shows the
        ' receiver as unset.
        If SendName = "" Then
            Me.Text = Title & " [転送先未設定]"
        Else
            Me.Text = Title & " [" & SendName & "]"
        End If
        Me.Refresh()
    End Sub

    Private Sub Form1_DragLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.DragLeave
        rePaint_back(50)
    End Sub

    Private Sub Form1_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.DoubleClick
        ' DoEvents shows the searching title before Sch_siro holds the UI thread for one second.
        Me.Text = Title & " [転送先検索中...]"
        Application.DoEvents()
        Sch_siro()
        Application.DoEvents()
        setTitle()
    End Sub

    Private Sub MenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem1.Click
        ' Cancelling the box returns "", which clears the receiver.
        SendName = InputBox("転送先の名前かIPアドレスを入力して下さい", "転送先の直接指定", SendName)
        setTitle()
    End Sub

    Private Class UDPClient2
        Inherits UdpClient

        Sub New(ByVal port As Integer)
            MyBase.New(port)
        End Sub

        ''' <summary>
        ''' Returns Nothing when no datagram is queued, instead of waiting as the base Receive
        ''' would.
        ''' </summary>
        Public Overloads Function Receive(ByRef remoteEP As IPEndPoint) As Byte()
            If Me.Client.Available Then
                Return MyBase.Receive(remoteEP)
            End If
        End Function
    End Class
End Class
