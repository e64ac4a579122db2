''' <summary>
''' Tests the FingerPrint control by writing the greyscale image it polls to a temporary PGM file,
''' whose path the constructor puts in PB_SENSOR_IMAGE. NewFingerPrint creates the control while a
''' timer clicks away its About box. Poll hooks every event into Seen and starts polling on a shown
''' form. Place then writes a ridge pattern, or deleting the file lifts the finger, and WaitFor
''' pumps messages until the expected text appears in Seen. Seen is shared by the event handlers and
''' ClickClose, and WaitFor clears it after each match. Dispose removes the file and clears the
''' variable, so no later test inherits a sensor.
''' </summary>
Public Class FingerPrintTests
    Implements IDisposable

    Private Const Rows As Integer = 200
    Private Const Columns As Integer = 256
    ''' <summary>
    ''' A random name, so separate runs never share a sensor file; only Place creates the file, so
    ''' until it is called the sensor is empty.
    ''' </summary>
    Private ReadOnly Sensor As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & ".pgm")
    Private ReadOnly Window As New Form()
    Private ReadOnly Seen As New List(Of String)

    Public Sub New()
        ' xUnit makes a new instance for each test, so every test starts with its own sensor path
        ' set before any control is created.
        Environment.SetEnvironmentVariable("PB_SENSOR_IMAGE", Sensor)
    End Sub

    ''' <summary>
    ''' Runs what shows the About box, clicking its Close button as its user would.
    ''' </summary>
    Private Sub ClosingTheAboutBox(ByVal shows As Action)
        ' A 50 ms interval closes the box quickly; this timer ticks only while the About box pumps
        ' this thread's messages, which is during shows().
        Dim closer As New System.Windows.Forms.Timer()
        closer.Interval = 50
        AddHandler closer.Tick, Sub() ClickClose()
        closer.Start()
        shows()
        closer.Dispose()
    End Sub

    Private Function NewFingerPrint() As FingerPrint
        Dim control As FingerPrint = Nothing
        ClosingTheAboutBox(Sub() control = New FingerPrint())
        Return control
    End Function

    ''' <summary>
    ''' Puts the control on the form and starts polling.
    ''' </summary>
    Private Sub Poll(ByVal control As FingerPrint)
        AddHandler control.FingerIn, Sub() Seen.Add("in")
        AddHandler control.FingerOut, Sub() Seen.Add("out")
        ' Errors are recorded as the number, a space and the description, which is the form the
        ' strings passed to WaitFor use, e.g. "9 Too much pressure.".
        AddHandler control.Errors, Sub(number, description) Seen.Add(number & " " & description)
        control.Interval = 50
        Window.Controls.Add(control)
        Window.Show()
        control.Enabled = True
    End Sub

    Private Sub ClickClose()
        For Each open As Form In Application.OpenForms
            If TypeOf open Is Normedex.AboutForm AndAlso open.Visible Then
                ' Records the sizes of the box's background image and icon, using Size.ToString's
                ' "{Width=…, Height=…}" form, which the first test compares.
                Seen.Add(String.Format("about {0} {1}", open.BackgroundImage.Size, open.Icon.Size))
                open.Controls.OfType(Of Button)().Single(Function(b) b.Text = "Close").PerformClick()
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Pumps the message loop, so that the polling timer ticks, until something is seen.
    ''' </summary>
    Private Sub WaitFor(ByVal what As String)
        Dim clock As Stopwatch = Stopwatch.StartNew()
        ' Gives up after 5 seconds, and the Assert.Contains below then fails and shows what was
        ' seen. Clearing afterwards means an event recorded before this match cannot satisfy a
        ' later wait.
        While Not Seen.Contains(what) AndAlso clock.ElapsedMilliseconds < 5000
            Application.DoEvents()
            Thread.Sleep(10)
        End While
        Assert.Contains(what, Seen)
        Seen.Clear()
    End Sub

    ''' <summary>
    ''' Lays a finger on the sensor: straight ridges at the angle given, 8 pixels apart, where
    ''' covered says the finger is, of grey levels from ridge and valley.
    ''' </summary>
    Private Sub Place(ByVal degrees As Double, Optional ByVal ridge As Integer = 0, Optional ByVal valley As Integer = 200,
                      Optional ByVal ridgeShare As Double = 0.5, Optional ByVal covered As Func(Of Integer, Integer, Boolean) = Nothing)
        ' A binary PGM header: "P5", the width, the height and the maximum grey level, then one
        ' newline before raw bytes, row by row.
        Dim header As Byte() = Text.Encoding.ASCII.GetBytes(String.Format("P5 {0} {1} 255" & vbLf, Columns, Rows))
        Dim pixels(Rows * Columns - 1) As Byte
        Dim angle As Double = degrees * Math.PI / 180
        For y As Integer = 0 To Rows - 1
            For x As Integer = 0 To Columns - 1
                ' The wave has a period of 8 pixels along the given angle; at 0 degrees it depends
                ' on x alone, so the ridges run vertically, e.g. x=0 gives 1 and x=2 gives
                ' cos(π/2)=0.
                Dim wave As Double = Math.Cos(2 * Math.PI * (x * Math.Cos(angle) + y * Math.Sin(angle)) / 8)
                Dim onFinger As Boolean = covered Is Nothing OrElse covered(x, y)
                ' Pixels with a wave above cos(π·ridgeShare) get the ridge level. At 0.5 the
                ' threshold is 0, so x mod 8 of 7, 0 or 1 is ridge (3 of 8 columns). At 0.9 it is
                ' about -0.95, so every column except x mod 8 = 4 is ridge. At 0.2 it is about
                ' 0.81, so only x mod 8 = 0 is ridge. Uncovered pixels are 255.
                pixels(y * Columns + x) = CByte(If(Not onFinger, 255, If(wave > Math.Cos(Math.PI * ridgeShare), ridge, valley)))
            Next
        Next
        ' The whole image is written under another name before it takes the sensor path.
        File.WriteAllBytes(Sensor & ".new", header.Concat(pixels).ToArray())
        File.Delete(Sensor)
        File.Move(Sensor & ".new", Sensor)
    End Sub

    Private Shared Function Painted(ByVal control As FingerPrint) As Bitmap
        Dim picture As New Bitmap(control.Width, control.Height)
        control.DrawToBitmap(picture, New Rectangle(0, 0, control.Width, control.Height))
        Return picture
    End Function

    <Fact>
    Public Sub TheAboutBoxShowsOnCreationAndOnAbout()
        Dim control As FingerPrint = NewFingerPrint()
        ' Creating the control alone shows the About box once.
        Assert.Equal({"about {Width=16, Height=16} {Width=16, Height=16}"}, Seen)
        ' Calling About shows it again, so it adds a second entry.
        ClosingTheAboutBox(AddressOf control.About)
        Assert.Equal(2, Seen.Count)
    End Sub

    <Fact>
    Public Sub WithoutAReaderTheControlIsEmptyAndPollingSaysSo()
        ' Clearing the variable before creation gives a control with no reader; it has zero size,
        ' and polling then reports error 1 and sets Status to 1.
        Environment.SetEnvironmentVariable("PB_SENSOR_IMAGE", Nothing)
        Dim control As FingerPrint = NewFingerPrint()
        Assert.Equal(New Size(0, 0), control.Size)
        Poll(control)
        WaitFor("1 There is no reader connected.")
        Assert.Equal(1, control.Status)
    End Sub

    <Fact>
    Public Sub AFingerIsPaintedUntilItIsLifted()
        Dim control As FingerPrint = NewFingerPrint()
        Assert.Equal(New Size(Columns, Rows), control.Size)
        ' Status is 255 while no finger is on the sensor, and 0 after FingerIn.
        Assert.Equal(255, control.Status)
        Poll(control)
        Place(0)
        WaitFor("in")
        Assert.Equal(0, control.Status)
        Dim picture As Bitmap = Painted(control)
        Assert.Equal(Color.Black.ToArgb(), picture.GetPixel(1, 10).ToArgb())
        Assert.Equal(Color.White.ToArgb(), picture.GetPixel(2, 10).ToArgb())
        control.SizeMode = PictureBoxSizeMode.StretchImage
        control.Size = New Size(2 * Columns, 2 * Rows)
        ' When stretched to twice the size, painted x=2 comes from image column 1, which is a
        ' ridge, so it is black.
        Assert.Equal(Color.Black.ToArgb(), Painted(control).GetPixel(2, 10).ToArgb())

        ' Deleting the file lifts the finger, which raises FingerOut, puts Status back to 255 and
        ' paints the old ridge pixel in BackColor.
        File.Delete(Sensor)
        WaitFor("out")
        Assert.Equal(255, control.Status)
        Assert.Equal(control.BackColor.ToArgb(), Painted(control).GetPixel(1, 10).ToArgb())
    End Sub

    <Fact>
    Public Sub PoorFingersRaiseErrors()
        Dim control As FingerPrint = NewFingerPrint()
        Poll(control)
        ' About 7 of every 8 columns are dark here, so the control reports too much pressure. The
        ' next pattern, 1 of 8 dark on pure white, gets "Little pressure". A low contrast of 100
        ' against 150 then gets 254.
        Place(0, ridgeShare:=0.9)
        WaitFor("9 Too much pressure.")
        Place(0, ridgeShare:=0.2, valley:=255)
        WaitFor("10 Little pressure.")
        Place(0, ridge:=100, valley:=150)
        WaitFor("254 No better quality.")
        Assert.Equal(254, control.Status)
        ' Each covered rule leaves the finger on only one half of the sensor, and the control
        ' names that side in the error.
        Place(0, covered:=Function(x, y) y >= 100)
        WaitFor("11 Too much low.")
        Place(0, covered:=Function(x, y) y < 100)
        WaitFor("12 Too much up.")
        Place(0, covered:=Function(x, y) x < 128)
        WaitFor("14 Too much on the left.")
        Place(0, covered:=Function(x, y) x >= 128)
        WaitFor("13 Too much to right.")
        ' A full pattern still raises FingerIn after all the errors, so the errors did not stop
        ' the polling.
        Place(0)
        WaitFor("in")
    End Sub

    <Fact>
    Public Sub VerifyFingerMatchesTheSameFingerUpToTheSecurityLevel()
        Dim control As FingerPrint = NewFingerPrint()
        Poll(control)
        Place(0)
        WaitFor("in")
        Dim template As Byte() = control.TemplateData
        Assert.Contains(template, Function(b) b <> 0)
        template(0) = 255
        ' Changing the returned array leaves the control's template as it was, so TemplateData
        ' hands out a separate array.
        Assert.NotEqual(template, control.TemplateData)
        template = control.TemplateData
        Assert.True(control.VerifyFinger(template))

        ' With the default level, a 60-degree pattern does not match the 0-degree template and a
        ' 10-degree one does.
        For Each finger In {60.0, 10.0}
            File.Delete(Sensor)
            WaitFor("out")
            Place(finger)
            WaitFor("in")
            Assert.Equal(finger = 10.0, control.VerifyFinger(template))
        Next
        control.SecurityLevel = 1
        ' Level 1 rejects the 10-degree finger that the default level accepted.
        Assert.False(control.VerifyFinger(template))
        control.SecurityLevel = 8
        ' Setting 8 leaves the level at 1, and setting Quality to 128 reads back 64.
        Assert.Equal(1, control.SecurityLevel)
        control.Quality = 128
        Assert.Equal(64, control.Quality)

        Assert.False(control.VerifyFinger(New Byte(template.Length - 1) {}))
        ' Seen holds only this error, because the last WaitFor cleared the record.
        Assert.Equal({"4 The template is invalid."}, Seen)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Window.Dispose()
        ' File.Delete does not throw when the file is already gone, for example after a test
        ' lifted the finger.
        File.Delete(Sensor)
        Environment.SetEnvironmentVariable("PB_SENSOR_IMAGE", Nothing)
    End Sub
End Class
