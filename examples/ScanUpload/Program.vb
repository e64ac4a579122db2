''' <summary>
''' Scans a page without the source's dialog and uploads it by FTP, then prints the remote file's
''' size.
''' </summary>
Public Module Program
    Function Main(ByVal args As String()) As Integer
        ' Exactly eleven arguments, in the order of the usage line; a wrong count exits with 2,
        ' while scan or FTP failures exit with 1.
        If args.Length <> 11 Then
            Console.WriteLine("usage: ScanUpload HOST PORT USER PASSWORD REMOTE-NAME DPI BW|GREY|RGB LEFT TOP RIGHT BOTTOM")
            Return 2
        End If
        Dim window As New Form()
        Dim scanner As New Twain(window.Handle)
        Console.WriteLine("SelectSource: {0} ({1})", scanner.SelectSource(), scanner.SourceID.ProductName)
        scanner.ShowInterface = False
        scanner.Resolution = CShort(args(5))
        ' The colour word gets "tw" in front and is parsed ignoring case, so "grey" selects
        ' twGREY; a word that names no member makes Enum.Parse throw.
        scanner.ColorType = CType([Enum].Parse(GetType(Twain.TWAIN_CLASS_COLOURTYPE), "tw" & args(6), True), Twain.TWAIN_CLASS_COLOURTYPE)
        ' The frame edges are in the source's units; with DPI 100 and a frame of 0 0 2 3, the FTP
        ' test expects a page of 200 by 300 pixels.
        scanner.Left = CInt(args(7))
        scanner.Top = CInt(args(8))
        scanner.Right = CInt(args(9))
        scanner.Bottom = CInt(args(10))
        Dim result As Integer = scanner.StartScan()
        Console.WriteLine("StartScan: {0}", result)
        ' A non-zero StartScan result ends the run before any FTP connection is made.
        If result <> 0 Then Return 1
        Console.WriteLine("Scanned {0} by {1} pixels", scanner.Image.Width, scanner.Image.Height)

        Dim client As New FTP()
        client.RemoteHost = args(0)
        client.RemotePort = CInt(args(1))
        client.RemoteUser = args(2)
        client.RemotePassword = args(3)
        AddHandler client.TransferProgress, Sub(sender, progress) Console.WriteLine(
            "TransferProgress: {0} bytes sent, {1} remaining", progress.BytesSend, progress.BytesRemaining)
        ' OrElse skips the upload when Connect fails, and LastMessage is printed for whichever of
        ' the two steps failed.
        If Not client.Connect() OrElse Not client.Upload(args(4), scanner.Image) Then
            Console.WriteLine("FTP failed: {0}", client.LastMessage)
            Return 1
        End If
        Console.WriteLine("Remote size of {0}: {1} bytes", args(4), client.GetFileSize(args(4)))
        client.CloseConnection()
        Return 0
    End Function
End Module
