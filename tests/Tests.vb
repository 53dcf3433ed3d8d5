Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

'白穴と黒穴のフォームを、利用者と同じメニュー・ボタン・ドラッグで動かすテスト
Public Class Holes
    Implements IDisposable

    ''' <summary>
    ''' xUnit creates a new Holes for every test, so each test gets freshly shown forms and its own
    ''' empty temp folder.
    ''' </summary>
    Private ReadOnly siro As New Siro
    Private ReadOnly kuro As New Kuro
    ''' <summary>
    ''' The trailing "/" lets the tests build paths by plain concatenation, as in dir &amp;
    ''' "ok.txt".
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()) & "/"

    ''' <summary>
    ''' The constructor waits until something listens on TCP port 15055, so no test sends before the
    ''' receiver is ready, and fails if that takes longer than 10 seconds.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(dir)
        siro.Show()    'Load で待受スレッドが始まる
        kuro.Show()
        Assert.True(WaitFor(Function() Listening()))
    End Sub

    ''' <summary>
    ''' Waiting here until the port is released lets the next test's constructor start a listener on
    ''' the same fixed port, which is also why test parallelization is turned off for the assembly.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        kuro.Close()
        siro.Close()   '待受スレッドが終わり、ポートが空くまで待つ
        Assert.True(WaitFor(Function() Not Listening()))
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub TwoDroppedFilesArriveInTheSaveFolder()
        SetFolder(dir)
        Answer("localhost", AddressOf kuro.MenuItem1.PerformClick)
        Dim src = Directory.CreateDirectory(dir & "src").FullName & "/"
        For Each f In New String() {"a.txt", "白穴へ.bin"}
            ' The upper bound is 1025 times the name length, so the arrays hold 5126 bytes for
            ' "a.txt" (5 chars) and 7176 for "白穴へ.bin" (7 chars); seeding Random with the length
            ' makes the contents repeatable.
            Dim data(1025 * f.Length) As Byte
            Call New Random(f.Length).NextBytes(data)
            File.WriteAllBytes(src & f, data)
            Assert.Equal(DragDropEffects.Copy, kuro.DropFile(src & f))
            ' Waiting for the full length as well as existence keeps the byte comparison from
            ' running on a file still being written.
            Assert.True(WaitFor(Function() File.Exists(dir & f) AndAlso New FileInfo(dir & f).Length = data.Length))
            Assert.Equal(data, File.ReadAllBytes(dir & f))
        Next
        ' Fails if the receiver form redrew from the receiving thread at any point while the two
        ' files arrived.
        Assert.False(siro.RefreshedFromAnotherThread)
    End Sub

    <Fact>
    Public Sub NamesWithAFolderPartOrEmptyAreNotWritten()
        SetFolder(dir)
        Dim outside = Path.GetRandomFileName()
        ' A name with a parent-folder part and an empty name must both be dropped; the last assert
        ' checks that nothing escaped one level up, into the temp folder.
        Send("../" & outside, {1, 2, 3})
        Send("", {4, 5, 6})
        Call New TcpClient("localhost", 15055).Close()   '何も送らずに閉じる接続
        Send("ok.txt", {7})   '順に処理されるので、これが届けば前の三つも済んでいる
        Assert.True(WaitFor(Function() File.Exists(dir & "ok.txt") AndAlso New FileInfo(dir & "ok.txt").Length = 1))
        ' After the four connections, ok.txt must be the only entry in the save folder.
        Assert.Equal({dir & "ok.txt"}, Directory.GetFileSystemEntries(dir))
        Assert.False(File.Exists(Path.Combine(Path.GetTempPath(), outside)))
    End Sub

    <Fact>
    Public Sub SearchDatagramIsAnswered()
        ' One byte is sent to port 15055, and exactly one byte must come back to the same client.
        Using u As New UdpClient("localhost", 15055)
            u.Send({0}, 1)
            Assert.True(WaitFor(Function() u.Available > 0))
            Assert.Equal(1, u.Receive(Nothing).Length)
        End Using
    End Sub

    <Fact>
    Public Sub CancelKeepsTheFolderAndOkTakesTheBox()
        ' The first open shows the default folder, Cancel hides the panel and discards the typed
        ' text, and only OK through SetFolder keeps a new folder.
        siro.MenuItem1.PerformClick()
        Assert.True(siro.Panel1.Visible)
        Assert.Equal("\Storage Card\", siro.TextBox1.Text)
        siro.TextBox1.Text = dir
        siro.Button2.PerformClick()   'キャンセル
        Assert.False(siro.Panel1.Visible)
        siro.MenuItem1.PerformClick()
        Assert.Equal("\Storage Card\", siro.TextBox1.Text)
        SetFolder(dir)
        siro.MenuItem1.PerformClick()
        Assert.Equal(dir, siro.TextBox1.Text)
    End Sub

    <Fact>
    Public Sub CancelInTheInputBoxClearsTheReceiver()
        ' With no receiver set, the title shows the unset marker and drops are refused with None.
        Assert.Equal("黒穴 [転送先未設定]", kuro.Text)
        Assert.Equal(DragDropEffects.None, kuro.DropFile("x"))
        Answer("localhost", AddressOf kuro.MenuItem1.PerformClick)
        Assert.Equal("黒穴 [localhost]", kuro.Text)
        Answer(Nothing, AddressOf kuro.MenuItem1.PerformClick)
        Assert.Equal("黒穴 [転送先未設定]", kuro.Text)
        Assert.Equal(DragDropEffects.None, kuro.DropFile("x"))
    End Sub

    <Fact>
    Public Sub ClosingEndsTheListenerAndFreesThePort()
        ' Closing only the receiver form must end its listener; binding new TCP and UDP listeners
        ' to the port afterwards proves that both sockets were freed.
        siro.Close()
        Assert.True(WaitFor(Function() Not Listening()))
        Dim listener As New TcpListener(IPAddress.Any, 15055)
        listener.Start()
        listener.Stop()
        Call New UdpClient(15055).Close()
    End Sub

    '保存先の欄に folder を入れて OK を押す
    Private Sub SetFolder(ByVal folder As String)
        siro.MenuItem1.PerformClick()
        siro.TextBox1.Text = folder
        siro.Button1.PerformClick()
    End Sub

    '黒穴と同じ見出しで、name と data を白穴に送る (名前の欄は二つに分かれて届く)
    Private Shared Sub Send(ByVal name As String, ByVal data As Byte())
        ' The header is one byte with the name's UTF-16 byte count (for example 12 for "ok.txt"),
        ' an 8-byte length from BitConverter, and a 1025-byte name field that stays zero past the
        ' name.
        Dim nameBytes(1024) As Byte
        Dim n = Text.Encoding.Unicode.GetBytes(name, 0, name.Length, nameBytes, 0)
        Using c As New TcpClient("localhost", 15055), s = c.GetStream()
            s.WriteByte(CByte(n))
            s.Write(BitConverter.GetBytes(CLng(data.Length)), 0, 8)
            s.Write(nameBytes, 0, 500)
            Threading.Thread.Sleep(200)   'その間に白穴は前半だけを読む
            s.Write(nameBytes, 500, nameBytes.Length - 500)
            s.Write(data, 0, data.Length)
        End Using
    End Sub
End Class

Public Module Helpers
    'cond が成り立つまで (最長 10 秒) メッセージを処理しながら待つ
    Public Function WaitFor(ByVal cond As Func(Of Boolean)) As Boolean
        ' DoEvents runs this thread's message loop while waiting, so form timers and marshalled
        ' updates can happen on the thread the forms were created on.
        Dim limit = Now.AddSeconds(10)
        Do Until cond()
            If Now > limit Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Return True
    End Function

    Public Function Listening() As Boolean
        Return NetworkInformation.IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpListeners().Any(Function(p) p.Port = 15055)
    End Function

    'click で開いた入力ボックスやメッセージボックスに text を入れて OK を押す (text が Nothing ならキャンセル)
    Public Sub Answer(ByVal text As String, ByVal click As Action)
        ' A WinForms Timer ticks through the message loop, so it still fires while click() sits in
        ' a modal dialog's loop; the first open form with an AcceptButton is taken as the dialog,
        ' and the timer stops before answering so the dialog is answered once.
        Using t As New Timer With {.Interval = 100}
            AddHandler t.Tick, Sub()
                                   For Each box As Form In Application.OpenForms
                                       If box.AcceptButton Is Nothing Then Continue For
                                       t.Stop()
                                       If text Is Nothing Then   'キャンセル、メッセージボックスなら OK
                                           ' A box without a CancelButton, such as a message box
                                           ' with only OK, gets its OK button pressed.
                                           Call If(box.CancelButton, box.AcceptButton).PerformClick()
                                       Else
                                           box.Controls.OfType(Of TextBox)().First().Text = text
                                           box.AcceptButton.PerformClick()
                                       End If
                                       Exit For
                                   Next
                               End Sub
            t.Start()
            click()
        End Using
    End Sub
End Module

'白穴のフォーム: 受信スレッドから描き直されたかを覚える
Public Class Siro
    Inherits wh.Form1

    ''' <summary>
    ''' Refresh sets this flag whenever it is called off the UI thread, and nothing clears it for
    ''' the form's lifetime.
    ''' </summary>
    Public RefreshedFromAnotherThread As Boolean

    Public Overrides Sub Refresh()
        If InvokeRequired Then RefreshedFromAnotherThread = True
        MyBase.Refresh()
    End Sub
End Class

'黒穴のフォームに、利用者のドラッグ＆ドロップとダブルクリックを渡す
Public Class Kuro
    Inherits bh.Form1

    Public Function DropFile(ByVal file As String) As DragDropEffects
        ' Builds a FileDrop holding one path that allows every effect, with key state and
        ' coordinates at zero.
        Dim e As New DragEventArgs(New DataObject(DataFormats.FileDrop, New String() {file}), 0, 0, 0, DragDropEffects.All, DragDropEffects.None)
        OnDragEnter(e)
        ' The drop runs only when DragEnter accepted, and the returned effect shows whether the
        ' form took the file.
        If e.Effect <> DragDropEffects.None Then OnDragDrop(e)
        Return e.Effect
    End Function

    Public Sub DoubleClickWindow()
        OnDoubleClick(EventArgs.Empty)
    End Sub
End Class

'検索: tests/run が白穴を別のネットワーク名前空間に置き、その白穴のアドレスを hosts で siro と名付けてから走らせる
<Trait("Netns", "Search")>
Public Class Search
    <Fact>
    Public Sub DoubleClickFindsTheReceiver()
        ' This test builds its own Kuro because it runs outside Holes; the title must then name
        ' the host that answered the search.
        Using kuro As New Kuro
            kuro.Show()
            kuro.DoubleClickWindow()
            Assert.Equal("黒穴 [siro]", kuro.Text)
        End Using
    End Sub
End Class

'検索の失敗: tests/run が黒穴側の名前空間から経路を消してから走らせる
<Trait("Netns", "NoRoute")>
Public Class SearchWithoutRoute
    <Fact>
    Public Sub FailedSearchIsReportedAndFreesThePort()
        Using kuro As New Kuro
            kuro.Show()
            Answer(Nothing, AddressOf kuro.DoubleClickWindow)   'ブロードキャストが送れないと知らせる箱を閉じる
            Assert.Equal("黒穴 [転送先未設定]", kuro.Text)
            ' After the failed search, no UDP listener may remain on port 15055.
            Assert.False(NetworkInformation.IPGlobalProperties.GetIPGlobalProperties().GetActiveUdpListeners().Any(Function(p) p.Port = 15055))
        End Using
    End Sub
End Class
