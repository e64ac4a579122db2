''' <summary>
''' Starts Debian's pyftpdlib on 127.0.0.1 over a fresh folder, and stops it.
''' </summary>
Public Class FtpServer
    Implements IDisposable

    ''' <summary>
    ''' A new random folder serves as the server's root, so Stored reads exactly what the server
    ''' wrote.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Public ReadOnly Port As Integer
    Private ReadOnly Server As Process

    Public Sub New()
        Directory.CreateDirectory(Folder)
        Port = FreePort()
        ' pyftpdlib options: -i sets the listen address, -p the port, -w allows writes, -u and -P
        ' the only login, and -d the root folder.
        Dim info As New ProcessStartInfo("/usr/bin/python3", String.Format(
            "-m pyftpdlib -i 127.0.0.1 -p {0} -w -u user -P secret -d {1}", Port, Folder))
        info.UseShellExecute = False
        info.RedirectStandardError = True
        Server = Process.Start(info)
        ' Reading stderr asynchronously keeps the redirected pipe from filling up and stalling the
        ' server while it logs.
        Server.BeginErrorReadLine()
        ' Up to 100 attempts, 100 ms apart, wait for the server to accept TCP connections; if none
        ' succeeds, the constructor still returns and the first Login fails.
        For i As Integer = 1 To 100
            Try
                Using client As New TcpClient("127.0.0.1", Port)
                    Exit For
                End Using
            Catch ex As SocketException
                Thread.Sleep(100)
            End Try
        Next
    End Sub

    Public Shared Function FreePort() As Integer
        Dim random As New Random()
        Do
            ' Candidates lie from 20000 to 31999, since Random.Next(12000) excludes 12000.
            Dim candidate As Integer = 20000 + random.Next(12000)
            Try
                Dim listener As New TcpListener(IPAddress.Loopback, candidate)
                ' A port counts as free if it can be bound on loopback and released again; a
                ' SocketException just moves on to another random candidate.
                listener.Start()
                listener.Stop()
                Return candidate
            Catch ex As SocketException
            End Try
        Loop
    End Function

    Public Function Login(Optional ByVal password As String = "secret") As FTP
        Dim client As New FTP()
        client.RemoteHost = "127.0.0.1"
        client.RemotePort = Port
        client.RemoteUser = "user"
        client.RemotePassword = password
        ' Connect must succeed exactly when the password is the right one; with a wrong password
        ' the unconnected client is still returned, so its LastMessage can be read.
        Assert.Equal(password = "secret", client.Connect())
        Return client
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Waiting for the killed process to exit before deleting keeps the server from holding the
        ' folder open.
        Server.Kill()
        Server.WaitForExit()
        Directory.Delete(Folder, True)
    End Sub
End Class

''' <summary>
''' xUnit shares one FtpServer across all tests in this class, so the tests use distinct file names
''' in the same folder.
''' </summary>
Public Class FtpTests
    Implements IClassFixture(Of FtpServer)

    Private ReadOnly Server As FtpServer
    ''' <summary>
    ''' xUnit makes a new instance for each test, so Progress starts empty in every test.
    ''' </summary>
    Private ReadOnly Progress As New List(Of TransferProgressEvent)

    Public Sub New(ByVal server As FtpServer)
        Me.Server = server
    End Sub

    Private Function Login() As FTP
        Dim client As FTP = Server.Login()
        ' Only clients from this Login record progress; clients taken straight from Server.Login
        ' record nothing.
        AddHandler client.TransferProgress, Sub(sender, evt) Progress.Add(evt)
        Return client
    End Function

    Private Function Stored(ByVal name As String) As Byte()
        Return File.ReadAllBytes(Path.Combine(Server.Folder, name))
    End Function

    Private Shared Function Bytes(ByVal count As Integer) As Byte()
        ' The values cycle 0 to 250, e.g. Bytes(300) ends with 0 to 48 after one full cycle.
        Return Enumerable.Range(0, count).Select(Function(i) CByte(i Mod 251)).ToArray()
    End Function

    <Fact>
    Public Sub ConnectRefusesAWrongPasswordAndSaysWhy()
        Dim client As FTP = Server.Login("wrong")
        Assert.StartsWith("530", client.LastMessage)
        ' Right after the refusal, a login with the right password still succeeds.
        Server.Login().CloseConnection()
    End Sub

    <Fact>
    Public Sub UploadOfABlockOrLessEndsWithNothingRemaining()
        Dim client As FTP = Login()
        Assert.True(client.Upload("short.bin", Bytes(11)))
        Assert.Equal(Bytes(11), Stored("short.bin"))
        ' 11 bytes fit in one block, so the last report has all 11 sent and nothing remaining.
        Assert.Equal({11, 0}, {Progress.Last.BytesSend, Progress.Last.BytesRemaining})
        Assert.Equal(11L, client.GetFileSize("short.bin"))
    End Sub

    <Fact>
    Public Sub UploadOfManyBlocksReportsEachBlock()
        Dim client As FTP = Login()
        client.BlockSize = 16
        Assert.True(client.Upload("long.bin", Bytes(40)))
        Assert.Equal(Bytes(40), Stored("long.bin"))
        ' 40 bytes in blocks of 16 leave 24, then 8, then 0, and a further report also says 0, so
        ' there are four reports in all.
        Assert.Equal({24, 8, 0, 0}, Progress.Select(Function(p) p.BytesRemaining).ToArray())
    End Sub

    <Fact>
    Public Sub UploadOfALocalFile()
        Dim local As String = Path.GetTempFileName()
        File.WriteAllBytes(local, Bytes(300))
        ' The local file is held open for reading with FileShare.Read, so Upload succeeds while
        ' another reader has it open.
        Using reader As New FileStream(local, FileMode.Open, FileAccess.Read, FileShare.Read)
            Assert.True(Login().Upload(local, "local.bin"))
        End Using
        Assert.Equal(Bytes(300), Stored("local.bin"))
        Assert.False(Login().Upload(local & ".missing", "missing.bin"))
        File.Delete(local)
    End Sub

    <Fact>
    Public Sub UploadOfAnImageTakesTheFormatFromTheExtension()
        Dim client As FTP = Login()
        Dim picture As New Bitmap(8, 6)
        ' The leading bytes each stored file must start with; the .dat name, which matches none of
        ' the other extensions, still gets a fixed format.
        Dim signatures As New Dictionary(Of String, Byte()) From {
            {"p.png", {137, 80, 78, 71}}, {"p.jpg", {255, 216}}, {"p.gif", {71, 73, 70}},
            {"p.tif", {73, 73, 42}}, {"p.dat", {66, 77}}}
        For Each pair In signatures
            Assert.True(client.Upload(pair.Key, CType(picture, Image)))
            Assert.Equal(pair.Value, Stored(pair.Key).Take(pair.Value.Length).ToArray())
        Next
    End Sub

    <Fact>
    Public Sub DownloadLeavesLaterCommandsTheirOwnReplies()
        ' 8 << 20 is 8,388,608 bytes, a download far longer than one block.
        File.WriteAllBytes(Path.Combine(Server.Folder, "a.txt"), Bytes(8 << 20))
        File.WriteAllBytes(Path.Combine(Server.Folder, "big.bin"), Bytes(20000))
        Dim client As FTP = Login()
        Assert.Equal(Bytes(8 << 20), client.Download("a.txt"))
        Assert.Equal({8 << 20, 0}, {Progress.Last.BytesSend, Progress.Last.BytesRemaining})
        File.WriteAllBytes(Path.Combine(Server.Folder, "empty.bin"), {})
        Assert.Empty(client.Download("empty.bin"))
        ' Gives any reply the downloads left unread time to arrive, so a command below that read
        ' such a reply would see a wrong answer.
        Thread.Sleep(200) ' any reply left unread has arrived by now
        Assert.Equal(20000L, client.GetFileSize("big.bin"))
        Assert.True(client.RenameFile("big.bin", "renamed.bin"))
        Assert.True(client.DeleteFile("renamed.bin"))
        Assert.False(File.Exists(Path.Combine(Server.Folder, "renamed.bin")))
        ' For a missing file, Download gives Nothing, GetFileSize gives 0, and Delete and Rename
        ' give False.
        Assert.Null(client.Download("absent.bin"))
        Assert.Equal(0L, client.GetFileSize("absent.bin"))
        Assert.False(client.DeleteFile("absent.bin"))
        Assert.False(client.RenameFile("absent.bin", "other.bin"))
    End Sub

    <Fact>
    Public Sub DownloadImageDecodesTheStoredPicture()
        Dim picture As New Bitmap(7, 5)
        picture.SetPixel(3, 2, Color.Red)
        picture.Save(Path.Combine(Server.Folder, "red.png"), ImageFormat.Png)
        Dim client As FTP = Login()
        Dim image As Bitmap = CType(client.DownloadImage("red.png"), Bitmap)
        Assert.Equal(New Size(7, 5), image.Size)
        Assert.Equal(Color.Red.ToArgb(), image.GetPixel(3, 2).ToArgb())
        Assert.NotEmpty(Progress)
        Assert.Equal(0L, client.GetFileSize("absent.png"))
    End Sub

    <Fact>
    Public Sub GetFileListNamesTheFolder()
        File.WriteAllBytes(Path.Combine(Server.Folder, "listed.txt"), Bytes(3))
        Dim names As String() = Login().GetFileList(".")
        ' Names are trimmed because listed lines may carry trailing whitespace.
        Assert.Contains("listed.txt", names.Select(Function(n) n.Trim()))
        Directory.CreateDirectory(Path.Combine(Server.Folder, "many"))
        ' 10,000 names make a long listing, and the count checks that every one was read.
        For i As Integer = 1 To 10000
            File.WriteAllBytes(Path.Combine(Server.Folder, "many", String.Format("listed-in-a-long-folder-{0}.txt", i)), {})
        Next
        Assert.Equal(10000, Login().GetFileList("many").Count(Function(n) n.Trim() <> ""))
    End Sub

    <Fact>
    Public Sub DirectoriesAreCreatedEnteredAndRemoved()
        Dim client As FTP = Login()
        Assert.True(client.CreateDirectory("sub"))
        ' Creating a folder that already exists fails, and after ChangeDirectory an upload lands
        ' inside "sub".
        Assert.False(client.CreateDirectory("sub"))
        Assert.True(client.ChangeDirectory("sub"))
        Assert.True(client.Upload("inner.bin", Bytes(4)))
        Assert.Equal(Bytes(4), Stored(Path.Combine("sub", "inner.bin")))
        Assert.True(client.DeleteFile("inner.bin"))
        Assert.True(client.ChangeDirectory(".."))
        Assert.False(client.ChangeDirectory("absent"))
        Assert.True(client.RemoveDirectory("sub"))
        Assert.False(Directory.Exists(Path.Combine(Server.Folder, "sub")))
        Assert.False(client.RemoveDirectory("sub"))
    End Sub

    <Fact>
    Public Sub AfterCloseConnectionNothingIsSent()
        Dim client As FTP = Login()
        client.CloseConnection()
        ' 221 is the server's reply to closing the session, and after it every command fails
        ' without sending anything.
        Assert.StartsWith("221", client.LastMessage)
        Assert.False(client.Upload("late.bin", Bytes(3)))
        Assert.Null(client.Download("late.bin"))
        Assert.False(client.CreateDirectory("late"))
    End Sub

    <Fact>
    Public Sub TheScanUploadExampleUploadsTheScan()
        ' Runs the example's Main against this server: 2 by 3 inches at 100 dpi should give a 200
        ' by 300 pixel page.
        Assert.Equal(0, ScanUpload.Program.Main({"127.0.0.1", CStr(Server.Port), "user", "secret", "page.png", "100", "GREY", "0", "0", "2", "3"}))
        Using page As Image = Image.FromFile(Path.Combine(Server.Folder, "page.png"))
            Assert.Equal(New Size(200, 300), page.Size)
        End Using
    End Sub

    <Fact>
    Public Sub TimeoutEndsAConnectToAServerThatNeverAnswers()
        ' This listener accepts TCP connections but never sends a greeting, so Connect can only
        ' end through the 300 ms Timeout. Running it on a task turns a hang into a failure after 5
        ' seconds.
        Dim silent As New TcpListener(IPAddress.Loopback, FtpServer.FreePort())
        silent.Start()
        Dim client As New FTP()
        client.RemoteHost = "127.0.0.1"
        client.RemotePort = CType(silent.LocalEndpoint, IPEndPoint).Port
        client.Timeout = 300
        Dim connecting As Task(Of Boolean) = Task.Run(Function() client.Connect())
        Assert.True(connecting.Wait(5000))
        Assert.False(connecting.Result)
        silent.Stop()
    End Sub
End Class
