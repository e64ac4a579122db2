Imports System
Imports System.Net.Sockets
Imports System.Net
Imports System.IO
Imports System.Text
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Imaging

''' <summary>
''' Carries the progress counts raised by FTP's TransferProgress event; both values are fixed when
''' the object is built.
''' </summary>
Public Class TransferProgressEvent
    Inherits EventArgs
    Private m_bytesSent As Integer
    Private m_bytesRemaining As Integer

    Public Sub New(ByVal bytesSent As Integer, ByVal bytesRemaining As Integer)
        m_bytesSent = bytesSent
        m_bytesRemaining = bytesRemaining
    End Sub

    ''' <summary>
    ''' The value passed here is a running total for the whole transfer, not the size of the last
    ''' block, because Upload and Download both pass their accumulated byte counts.
    ''' </summary>
    Public ReadOnly Property BytesSend() As Integer
        Get
            Return m_bytesSent
        End Get
    End Property

    Public ReadOnly Property BytesRemaining() As Integer
        Get
            Return m_bytesRemaining
        End Get
    End Property
End Class

<ToolboxBitmap(GetType(FTP), "ftp.bmp")> Public Class FTP
    ''' <summary>
    ''' The sender is typed as FTP rather than Object, so handlers can read LastMessage or other
    ''' properties without a cast.
    ''' </summary>
    Public Delegate Sub TransferProgressEventHandler(ByVal Sender As FTP, ByVal evt As TransferProgressEvent)

    Public Event TransferProgress As TransferProgressEventHandler
    Dim m_sRemoteHost As String = ""
    Dim m_sRemoteUser As String = ""
    Dim m_sRemotePassword As String = ""
    ''' <summary>
    ''' 21 is the standard FTP control port; the data port is not set here but is taken from each
    ''' PASV reply.
    ''' </summary>
    Dim m_iRemotePort As Integer = 21
    ''' <summary>
    ''' Socket timeouts are in milliseconds, so 1200000 gives each send or receive 20 minutes before
    ''' it throws. The value is copied onto each socket only when that socket is created, so
    ''' changing Timeout does not affect sockets that are already open.
    ''' </summary>
    Dim m_iTimeOut As Integer = 1200000
    ''' <summary>
    ''' Upload sends the data in pieces of this size. Download sizes its receive buffer from it as
    ''' well.
    ''' </summary>
    Dim m_BlockSize As Int32 = 8192
    ''' <summary>
    ''' Holds reply text that ReadLine has received but not yet finished parsing. It is cleared once
    ''' a complete final reply line has been taken from it.
    ''' </summary>
    Dim sMSG As String = ""
    Dim ASCII As Encoding = Encoding.ASCII
    ''' <summary>
    ''' The control connection. It is Nothing when not connected, and every public operation checks
    ''' this first and returns False, Nothing or 0.
    ''' </summary>
    Dim objSock As Socket
    ''' <summary>
    ''' Holds the last complete reply line (including its trailing CR) or the full text of the last
    ''' caught exception. Download, GetFileSize, GetFileList and CreateDataSocket parse it directly
    ''' after a command.
    ''' </summary>
    Dim sLastMsg As String = ""

    <Description("Return or set the timeout for send or receive data.")> _
    Public Property Timeout() As Integer
        Get
            Return m_iTimeOut
        End Get
        Set(ByVal Value As Integer)
            m_iTimeOut = Value
        End Set
    End Property

    <Description("Return last FTP message.")> _
    Public ReadOnly Property LastMessage() As String
        Get
            Return sLastMsg
        End Get
    End Property

    <Description("Return or set the FTP remote host address.")> _
    Public Property RemoteHost() As String
        Get
            Return m_sRemoteHost
        End Get
        Set(ByVal Value As String)
            m_sRemoteHost = Value
        End Set
    End Property

    <Description("Return or set the FTP remote port.")> _
    Public Property RemotePort() As Integer
        Get
            Return m_iRemotePort
        End Get
        Set(ByVal Value As Integer)
            m_iRemotePort = Value
        End Set
    End Property

    <Description("Return or set the FTP remote server password.")> _
    Public Property RemotePassword() As String
        Get
            Return m_sRemotePassword
        End Get
        Set(ByVal Value As String)
            m_sRemotePassword = Value
        End Set
    End Property

    <Description("Return or set the FTP remove server username.")> _
    Public Property RemoteUser() As String
        Get
            Return m_sRemoteUser
        End Get
        Set(ByVal Value As String)
            m_sRemoteUser = Value
        End Set
    End Property

    <Description("Return ors set the send/receive block size.")> _
    Public Property BlockSize() As Int32
        Get
            Return m_BlockSize
        End Get
        Set(ByVal Value As Int32)
            m_BlockSize = Value
        End Set
    End Property

    <Description("Connect to FTP remote server.")> _
    Public Function Connect() As Boolean
        Dim iRetCode As Long
        Dim ipdpServer As IPEndPoint

        Try
            ' The same Timeout value is applied to both directions, so a slow greeting or a
            ' stalled reply fails only after the full timeout has passed.
            objSock = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            objSock.SendTimeout = m_iTimeOut
            objSock.ReceiveTimeout = m_iTimeOut
            ' Only the first address returned by the DNS lookup is tried. Any lookup or connect
            ' failure lands in the Catch and returns False.
            ipdpServer = New IPEndPoint(Dns.Resolve(m_sRemoteHost).AddressList(0), m_iRemotePort)
            objSock.Connect(ipdpServer)
            iRetCode = ReadLine()
            ' 220 is the server's ready greeting. On any other reply the connection is closed
            ' through CloseConnection, which sends QUIT first.
            If iRetCode <> 220 Then
                CloseConnection()
                Return False
            End If

            iRetCode = SendCommand("USER " & m_sRemoteUser)
            ' 331 means a password is required, and 230 means the user is already logged in. Any
            ' other reply drops the socket without sending QUIT.
            If (iRetCode <> 331) And (iRetCode <> 230) Then
                objSock.Close()
                objSock = Nothing
                Return False
            End If

            ' PASS is skipped when USER already returned 230. 202 is accepted alongside 230 as a
            ' successful login.
            If iRetCode <> 230 Then
                iRetCode = SendCommand("PASS " & m_sRemotePassword)
                If (iRetCode <> 230) And (iRetCode <> 202) Then
                    objSock.Close()
                    objSock = Nothing
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception
            ' Callers only get False, so the exception text is kept for LastMessage.
            sLastMsg = ex.ToString
            If Not (objSock Is Nothing) Then objSock.Close()
            objSock = Nothing
            Return False
        End Try
    End Function

    <Description("Close connection.")> _
    Public Sub CloseConnection()
        Try
            If Not (objSock Is Nothing) Then
                ' QUIT's reply is read and discarded. If the send throws, the Catch skips Close,
                ' so objSock stays set.
                SendCommand("QUIT")
                objSock.Close()
                objSock = Nothing
            End If
        Catch e As Exception
            sLastMsg = e.ToString
        End Try
    End Sub

    <Description("Upload data to FTP server.")> _
    Public Function Upload(ByRef sRemoteFileName As String, ByRef bytes As Byte()) As Boolean
        Dim Offset As Long
        Dim iRetCode As Long
        Dim objData As Socket
        Dim TotBytesSent As Integer = 0
        Dim BytesToSend As Integer
        BytesToSend = m_BlockSize
        ' A VB upper bound of m_BlockSize gives BlockSize+1 elements. The buffer is reused for
        ' every chunk, and only its first BytesToSend bytes go out.
        Dim DataToSend(m_BlockSize) As Byte

        Try

            If (objSock Is Nothing) Then Return False

            iRetCode = SendCommand("TYPE I")
            If iRetCode <> 200 Then Return False

            ' PASV has to be answered before STOR, because the server expects the client to
            ' connect to the advertised port for the transfer.
            objData = CreateDataSocket()
            If objData Is Nothing Then Return False

            iRetCode = SendCommand("STOR " & sRemoteFileName)
            ' 125 and 150 both mean the server is ready to receive the data; any other reply
            ' aborts the upload.
            If (iRetCode <> 125) And (iRetCode <> 150) Then
                objData.Close()
                Return False
            End If

            ' Data no larger than one block goes out in a single Send, and one progress event is
            ' raised with nothing remaining.
            If bytes.Length <= m_BlockSize Then
                iRetCode = objData.Send(bytes)
                If iRetCode <> bytes.Length Then Return False
                RaiseEvent TransferProgress(Me, New TransferProgressEvent(iRetCode, 0))
            Else
                ' For example, 20000 bytes with a block size of 8192 are sent at offsets 0, 8192
                ' and 16384. The last pass trims BytesToSend to 20000 - 16384 = 3616. Once
                ' trimmed, BytesToSend keeps that smaller value.
                For Offset = 0 To bytes.Length Step m_BlockSize
                    If Offset + BytesToSend > bytes.Length Then
                        BytesToSend = bytes.Length - Offset
                    End If
                    Buffer.BlockCopy(bytes, Offset, DataToSend, 0, BytesToSend)
                    iRetCode = objData.Send(DataToSend, BytesToSend, SocketFlags.None)
                    ' A short send is treated as failure. The data socket is left open on this
                    ' path.
                    If iRetCode <> BytesToSend Then Return False

                    TotBytesSent += iRetCode
                    RaiseEvent TransferProgress(Me, New TransferProgressEvent(TotBytesSent, bytes.Length - TotBytesSent))
                Next
                ' A closing event always reports the full length with zero remaining, after the
                ' per-block events.
                RaiseEvent TransferProgress(Me, New TransferProgressEvent(bytes.Length, 0))
            End If

            ' Closing the data connection marks the end of the file for the server. Its completion
            ' reply (226 or 250) is then read from the control connection.
            If objData.Connected Then objData.Close()
            objData = Nothing

            iRetCode = ReadLine()
            If (iRetCode <> 226) And (iRetCode <> 250) Then Return False

            Return True

        Catch ex As Exception
            sLastMsg = ex.ToString
            Return False
        End Try
    End Function

    Public Function Upload(ByRef sLocalFileName As String, ByRef sRemoteFileName As String) As Boolean
        Dim dimFileLength As Long
        Dim bytesBuffer() As Byte
        Dim fsFileStream As FileStream
        Try
            If File.Exists(sLocalFileName) = False Then Return False
            dimFileLength = New FileInfo(sLocalFileName).Length
            ' An upper bound of length-1 gives exactly length bytes. A zero-length file gives an
            ' empty array, which Upload then sends as one empty block.
            ReDim bytesBuffer(dimFileLength - 1)
            fsFileStream = New FileStream(sLocalFileName, FileMode.Open, FileAccess.Read)
            ' The whole file is read into memory with one Read call before anything is sent.
            fsFileStream.Read(bytesBuffer, 0, dimFileLength)
            ' Passing a Byte() picks the byte-array overload, which does the actual transfer.
            Return Upload(sRemoteFileName, bytesBuffer)
        Catch ex As Exception
            sLastMsg = ex.ToString
            Return False
        Finally
            If IsNothing(fsFileStream) = False Then
                fsFileStream.Close()
                fsFileStream = Nothing
            End If
        End Try
    End Function

    Public Function Upload(ByRef sRemoteFileName As String, ByRef img As Image) As Boolean
        Dim str As MemoryStream
        Dim ext As String
        Dim imgF As ImageFormat
        Dim bytes() As Byte

        ' The format is chosen from the remote name's extension, ignoring case. For example
        ' "scan.jpg" becomes ".JPG" and is saved as Jpeg, while "scan.jpeg" or "scan.tiff" match
        ' no branch and are saved as Bmp.
        ext = Path.GetExtension(sRemoteFileName).ToUpper()

        If ext = ".GIF" Then
            imgF = ImageFormat.Gif
        ElseIf ext = ".TIF" Then
            imgF = ImageFormat.Tiff
        ElseIf ext = ".JPG" Then
            imgF = ImageFormat.Jpeg
        ElseIf ext = ".PNG" Then
            imgF = ImageFormat.Png
        Else
            imgF = ImageFormat.Bmp
        End If

        Try
            str = New MemoryStream
            ' The image is encoded fully into memory, and the resulting bytes are then uploaded
            ' like any other data.
            img.Save(str, imgF)
            bytes = str.ToArray
            Return Upload(sRemoteFileName, bytes)
        Catch ex As Exception
            sLastMsg = ex.ToString
            Return False
        Finally
            If IsNothing(str) = False Then
                str.Close()
                str = Nothing
            End If
        End Try
    End Function

    <Description("Download data from FTP server.")> _
    Public Function Download(ByRef sRemoteFileName As String) As Byte()
        Dim bytes() As Byte
        Dim DataBuffer(m_BlockSize) As Byte
        Dim dimFileLength As Long = 0
        Dim iRetCode As Long
        Dim objData As Socket
        Dim TotBytesRec As Integer = 0

        Try
            ' Every failure path returns Nothing, so a caller can tell a failed download from an
            ' empty file, which returns a zero-length array.
            If objSock Is Nothing Then Return Nothing

            iRetCode = SendCommand("TYPE I")
            If iRetCode <> 200 Then Return Nothing

            objData = CreateDataSocket()
            If objData Is Nothing Then Return Nothing

            ' SIZE gives 0 for an empty file or when the server lacks it; RETR decides.
            dimFileLength = GetFileSize(sRemoteFileName)

            iRetCode = SendCommand("RETR " & sRemoteFileName)
            ' 226 is accepted here because a server may finish a small transfer and report
            ' completion in the same reply.
            If (iRetCode <> 125) And (iRetCode <> 150) And (iRetCode <> 226) Then
                objData.Close()
                Return Nothing
            End If

            Dim ms As New MemoryStream()

            Do
                Array.Clear(DataBuffer, 0, DataBuffer.Length)
                iRetCode = objData.Receive(DataBuffer, DataBuffer.Length, 0)
                ' Receive returns 0 when the server closes the data connection, which is how the
                ' end of the file is detected.
                If iRetCode < 1 Then Exit Do
                TotBytesRec = TotBytesRec + iRetCode
                ' The remaining count is computed from the SIZE result. When SIZE returned 0, this
                ' value does not reflect the real file size.
                RaiseEvent TransferProgress(Me, New TransferProgressEvent(TotBytesRec, dimFileLength - TotBytesRec))
                ms.Write(DataBuffer, 0, iRetCode)
            Loop

            ' The final event reports the SIZE value as the bytes sent, not the number actually
            ' received.
            RaiseEvent TransferProgress(Me, New TransferProgressEvent(dimFileLength, 0))

            bytes = ms.ToArray
            ms.Close()
            ms = Nothing

            If objData.Connected Then objData.Close()
            objData = Nothing

            ' The closing reply follows the data, unless it came with RETR's reply.
            If Not sLastMsg.StartsWith("226") Then
                iRetCode = ReadLine()
                If (iRetCode <> 226) And (iRetCode <> 250) Then Return Nothing
            End If

            Return bytes
        Catch ex As Exception
            sLastMsg = ex.ToString
            Return Nothing
        End Try
    End Function

    Public Function DownloadImage(ByRef sRemoteFileName As String) As Image
        Dim str As MemoryStream
        Try
            Dim bytes() As Byte
            bytes = Download(sRemoteFileName)
            ' Nothing from Download means failure, and an empty array means an empty remote file.
            ' Both give Nothing here, because an image cannot be built from zero bytes.
            If IsNothing(bytes) = False Then
                If bytes.Length = 0 Then Return Nothing
                str = New MemoryStream(bytes.Length)
                str.Write(bytes, 0, bytes.Length)
                str.Position = 0

                Dim img As Image = System.Drawing.Image.FromStream(str)
                ' The image reads from the stream for as long as it lives, so it is left open.
                str = Nothing

                Return img
            Else
                Return Nothing
            End If
        Catch ex As Exception
            sLastMsg = ex.ToString
            Return Nothing
        Finally
            If IsNothing(str) = False Then
                str.Close()
                str = Nothing
            End If
        End Try
    End Function

    <Description("Change FTP remote directory.")> _
    Public Function ChangeDirectory(ByRef sDirName As String) As Boolean
        Dim iRetCode As Long
        Try
            If objSock Is Nothing Then Return False
            ' A request for "." succeeds without sending anything to the server.
            If sDirName.Equals(".") Then Return True
            iRetCode = SendCommand("CWD " & sDirName)
            ' Only 250 counts as success.
            If (iRetCode <> 250) Then Return False
            Return True
        Catch ex As Exception
            sLastMsg = ex.ToString
            Return False
        End Try
    End Function

    <Description("Delete file form FTP remote directory.")> _
    Public Function DeleteFile(ByRef sFileName As String) As Boolean
        Dim iRetCode As Long
        Try
            If objSock Is Nothing Then Return False
            iRetCode = SendCommand("DELE " & sFileName)
            If (iRetCode <> 250) Then Return False
            Return True
        Catch ex As Exception
            sLastMsg = ex.ToString
            Return False
        End Try
    End Function

    <Description("Rename file form FTP remote directory.")> _
    Public Function RenameFile(ByRef sOldFileName As String, ByRef sNewFileName As String) As Boolean
        Dim iRetCode As Long
        Try
            If objSock Is Nothing Then Return False
            ' A rename takes two commands in order. RNTO is sent only after RNFR returns 350,
            ' meaning the server is waiting for the new name.
            iRetCode = SendCommand("RNFR " & sOldFileName)
            If (iRetCode <> 350) Then Return False
            iRetCode = SendCommand("RNTO " & sNewFileName)
            If (iRetCode <> 250) Then Return False
            Return True
        Catch ex As Exception
            sLastMsg = ex.ToString
            Return False
        End Try
    End Function

    <Description("Create directory to FTP remote server.")> _
    Public Function CreateDirectory(ByRef sDirName As String) As Boolean
        Dim iRetCode As Long
        Try
            If objSock Is Nothing Then Return False
            iRetCode = SendCommand("MKD " & sDirName)
            ' 257 is the reply for a created directory. Any other code, including an error for an
            ' existing directory, returns False.
            If (iRetCode <> 257) Then Return False
            Return True
        Catch ex As Exception
            sLastMsg = ex.ToString
            Return False
        End Try
    End Function

    <Description("Remove directory from FTP remote server.")> _
    Public Function RemoveDirectory(ByRef sDirName As String) As Boolean
        Dim iRetCode As Long
        Try
            If objSock Is Nothing Then Return False
            iRetCode = SendCommand("RMD " & sDirName)
            If iRetCode <> 250 Then Return False
            Return True
        Catch ex As Exception
            sLastMsg = ex.ToString
            Return False
        End Try
    End Function

    <Description("Return size of a file located on FTP remote server.")> _
    Public Function GetFileSize(ByRef sFileName As String) As Long
        Dim size As Long = 0
        Dim iRetCode As Long

        Try
            If objSock Is Nothing Then Return 0

            iRetCode = SendCommand("SIZE " & sFileName)
            If iRetCode = 213 Then
                ' A reply of "213 12345\r" becomes "12345\r" after skipping the code and space.
                ' Long.Parse accepts the trailing CR as white space. A reply that fails to parse
                ' falls into the Catch and returns 0.
                size = Long.Parse(sLastMsg.Substring(4))
            End If

            Return size

        Catch ex As Exception
            sLastMsg = ex.ToString
            Return 0
        End Try
    End Function

    <Description("Return list of files located on FTP remote server.")> _
    Public Function GetFileList(ByRef sMask As String) As String()
        Dim Data As Array
        ' Unlike Download, the listing buffer is fixed at 8193 bytes rather than following
        ' BlockSize. No TYPE command is sent, so the listing uses whatever mode the connection is
        ' already in.
        Dim DataBuffer(8192) As Byte
        Dim strList As String = String.Empty
        Dim iRetCode As Long
        Dim objData As Socket

        Try
            If objSock Is Nothing Then Return Nothing

            objData = CreateDataSocket()
            If objData Is Nothing Then Return Nothing
            iRetCode = SendCommand("NLST " & sMask)
            If (iRetCode <> 150) And (iRetCode <> 125) And (iRetCode <> 226) Then
                objData.Close()
                Return Nothing
            End If

            Do
                Array.Clear(DataBuffer, 0, DataBuffer.Length)
                iRetCode = objData.Receive(DataBuffer, DataBuffer.Length, 0)
                ' The decode runs before the end check, so the final zero-length read appends
                ' nothing.
                strList &= ASCII.GetString(DataBuffer, 0, iRetCode)
                If iRetCode < 1 Then Exit Do
            Loop

            If objData.Connected Then objData.Close()
            objData = Nothing

            ' As with RETR, the closing reply may have come with NLST's.
            If Not sLastMsg.StartsWith("226") Then
                iRetCode = ReadLine()
                ' Only 226 is accepted here, whereas Download also accepts 250.
                If iRetCode <> 226 Then Return Nothing
            End If

            ' The text is split on LF only. Names keep a trailing CR when the server ends lines
            ' with CRLF, and a listing that ends in LF yields an empty last element.
            Data = strList.Split(ControlChars.Lf)

            Return Data

        Catch ex As Exception
            sLastMsg = ex.ToString
            Return Nothing
        End Try
    End Function

    Private Function SendCommand(ByVal sCommand As String) As Long
        ' Any CR or LF is removed so that a name or argument cannot split one command into several
        ' lines. CRLF is then added as the terminator.
        sCommand = sCommand.Replace(vbCr, "").Replace(vbLf, "")
        sCommand &= vbNewLine
        Dim ByteCommand() As Byte = ASCII.GetBytes(sCommand)
        objSock.Send(ByteCommand, ByteCommand.Length, 0)
        ' The reply code is returned. 0 means reading or parsing failed, and that never matches an
        ' expected code, so callers treat it as failure.
        Return ReadLine()
    End Function

    Private Function ReadLine(Optional ByVal bClearMsg As Boolean = False) As Long
        ' An upper bound of 512 gives a 513-byte buffer. Reading stops at the first Receive that
        ' fills less than the whole buffer.
        Dim sBuffer(512) As Byte
        Dim iBytes As Integer
        Dim iRetCode As Long
        Dim Temp As Array

        If bClearMsg = True Then sMSG = ""

        Try
            Do
                Array.Clear(sBuffer, 0, sBuffer.Length)
                iBytes = objSock.Receive(sBuffer, sBuffer.Length, 0)
                sMSG &= ASCII.GetString(sBuffer, 0, iBytes)
                If iBytes < sBuffer.Length Then Exit Do
            Loop

            Temp = sMSG.Split(ControlChars.Lf)
            ' Received text ends with LF, so the last piece after splitting is empty and the one
            ' before it is the last complete line. For example, "220 Ready\r\n" splits into "220
            ' Ready\r" and "", and index Length-2 picks "220 Ready\r".
            If (sMSG.Length > 2) Then
                sMSG = CStr(Temp.GetValue(Temp.Length - 2))
            Else
                sMSG = CStr(Temp.GetValue(0))
            End If

            ' A fourth character other than a space, as in "220-Welcome", marks a line inside a
            ' multi-line reply. The method then reads again with sMSG cleared until a line with a
            ' space after the code arrives.
            If Not sMSG.Substring(3, 1).Equals(" ") Then Return ReadLine(True)

            ' The first three characters are the numeric code. A line shorter than four characters
            ' throws inside Substring, and the Catch returns 0.
            iRetCode = Long.Parse(sMSG.Substring(0, 3))
            sLastMsg = sMSG
            sMSG = ""
            Return iRetCode
        Catch ex As Exception
            sLastMsg = ex.ToString
            Return 0
        End Try
    End Function

    Private Function CreateDataSocket() As Socket

        Dim sIPAddress(6) As String
        Dim dataHost As String
        Dim dataPort As Long
        Dim ipdpDtp As IPEndPoint
        Dim objSocket As Socket
        Dim iRetCode As Long

        Try
            iRetCode = SendCommand("PASV")

            If iRetCode <> 227 Then Return Nothing

            ' The 227 reply carries "(h1,h2,h3,h4,p1,p2)". Splitting on commas and trimming
            ' through "(" and from ")" leaves six numbers. The split result replaces the array
            ' declared above.
            sIPAddress = Me.sLastMsg.Split(","c)
            sIPAddress(0) = sIPAddress(0).Remove(0, sIPAddress(0).IndexOf("(") + 1)
            sIPAddress(5) = sIPAddress(5).Substring(0, sIPAddress(5).IndexOf(")"))

            dataHost = sIPAddress(0) + "." + sIPAddress(1) + "." + sIPAddress(2) + "." + sIPAddress(3)
            ' The port is sent as two bytes, high first. For example, p1=19 and p2=136 give
            ' 19*256+136 = 5000.
            dataPort = CLng(sIPAddress(4)) * 256 + CLng(sIPAddress(5))

            objSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            objSocket.SendTimeout = m_iTimeOut
            objSocket.ReceiveTimeout = m_iTimeOut
            ' The data connection goes to the host the server advertised, not to RemoteHost, and
            ' it gets the same timeouts as the control socket.
            ipdpDtp = New IPEndPoint(Dns.Resolve(dataHost).AddressList(0), dataPort)
            objSocket.Connect(ipdpDtp)

            Return objSocket
        Catch ex As Exception
            sLastMsg = ex.ToString
            Return Nothing
        End Try

    End Function

End Class
