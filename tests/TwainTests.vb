''' <summary>
''' Tests the Twain class with the handle of a form that is never shown. Scan turns off the source's
''' interface, sets colour, resolution, unit and the frame's right and bottom edges, requires
''' StartScan to return 0, and returns the image. The tests then check image sizes, which come from
''' the frame size times the resolution, and check pixel colours for each colour type. The last test
''' cancels a scan from another thread while StartScan is running.
''' </summary>
Public Class TwainTests
    Implements IDisposable

    Private ReadOnly Window As New Form()

    Private Function NewTwain() As Twain
        Return New Twain(Window.Handle)
    End Function

    Private Function Scan(ByVal colour As Twain.TWAIN_CLASS_COLOURTYPE, ByVal resolution As Short,
                          ByVal right As Integer, ByVal bottom As Integer,
                          Optional ByVal unit As Twain.TWAIN_CLASS_UNIT = Twain.TWAIN_CLASS_UNIT.twINCHES) As Bitmap
        Dim scanner As Twain = NewTwain()
        scanner.ShowInterface = False
        scanner.ColorType = colour
        scanner.Resolution = resolution
        scanner.UnitType = unit
        scanner.Right = right
        scanner.Bottom = bottom
        Assert.Equal(0, scanner.StartScan())
        Return CType(scanner.Image, Bitmap)
    End Function

    Private Shared Function Pixels(ByVal image As Bitmap) As IEnumerable(Of Color)
        Return From y In Enumerable.Range(0, image.Height) From x In Enumerable.Range(0, image.Width)
               Select image.GetPixel(x, y)
    End Function

    <Fact>
    Public Sub SelectSourceChoosesTheStandInSource()
        Dim scanner As Twain = NewTwain()
        Assert.Equal(0, scanner.SelectSource())
        Assert.Equal("Stand-in Flatbed Scanner", scanner.SourceID.ProductName)
    End Sub

    <Fact>
    Public Sub StartScanWithTheSourcesDialogTakesTheWholeGlass()
        Dim scanner As Twain = NewTwain()
        Assert.Equal(0, scanner.StartScan())
        ' When the source's own dialog is used and no frame is set, the image has the full 425 by
        ' 550 size.
        Assert.Equal(New Size(425, 550), scanner.Image.Size)
    End Sub

    <Fact>
    Public Sub GreyScanOfAFrameCarriesTheDemoMark()
        Dim image As Bitmap = Scan(Twain.TWAIN_CLASS_COLOURTYPE.twGREY, 100, 2, 3)
        ' 2 by 3 inches at 100 dpi gives 200 by 300 pixels.
        Assert.Equal(New Size(200, 300), image.Size)
        Assert.Equal(Color.Black.ToArgb(), image.GetPixel(100, 120).ToArgb())
        Dim corner As Color = image.GetPixel(199, 299)
        Assert.True(corner.R = corner.G AndAlso corner.G = corner.B AndAlso corner.R > 40)
        ' Even in a grey scan, at least one strongly red pixel must appear.
        Assert.Contains(Pixels(image), Function(c) c.R > 200 AndAlso c.G < 60 AndAlso c.B < 60)
    End Sub

    <Fact>
    Public Sub ColourAndBlackAndWhiteScans()
        Dim colour As Bitmap = Scan(Twain.TWAIN_CLASS_COLOURTYPE.twRGB, 100, 2, 3)
        Dim corner As Color = colour.GetPixel(199, 299)
        Assert.Equal({59, 69, 128}, {CInt(corner.R), CInt(corner.G), CInt(corner.B)})

        Dim bw As Bitmap = Scan(Twain.TWAIN_CLASS_COLOURTYPE.twBW, 50, 8, 11)
        ' 8 by 11 inches at 50 dpi gives 400 by 550 pixels.
        Assert.Equal(New Size(400, 550), bw.Size)
        Assert.Equal(Color.Black.ToArgb(), bw.GetPixel(5, 5).ToArgb())
        Assert.Equal(Color.White.ToArgb(), bw.GetPixel(399, 549).ToArgb())
        ' Only grey pixels are checked, and each must be pure black or pure white; coloured pixels
        ' are left out.
        Dim greys = Pixels(bw).Where(Function(c) c.R = c.G AndAlso c.G = c.B)
        Assert.All(greys, Sub(c) Assert.Contains(CInt(c.R), {0, 255}))
    End Sub

    <Fact>
    Public Sub FramesInOtherUnitsAndPastTheGlass()
        ' 5 by 10 cm at 100 dpi is 5/2.54×100 ≈ 196.9 and 10/2.54×100 ≈ 393.7, which round to 197
        ' by 394.
        Assert.Equal(New Size(197, 394), Scan(Twain.TWAIN_CLASS_COLOURTYPE.twGREY, 100, 5, 10,
                                              Twain.TWAIN_CLASS_UNIT.twCENTIMETERS).Size)
        ' 10 by 12 inches at 50 dpi would be 500 by 600, but the image stops at 425 by 550.
        Assert.Equal(New Size(425, 550), Scan(Twain.TWAIN_CLASS_COLOURTYPE.twGREY, 50, 10, 12).Size)
    End Sub

    <Fact>
    Public Sub AResolutionBelow72LeavesTheSourcesOwn()
        ' At 30 dpi the requested resolution is not applied: 2 by 3 inches come out as 100 by 150,
        ' which is 50 pixels per inch.
        Assert.Equal(New Size(100, 150), Scan(Twain.TWAIN_CLASS_COLOURTYPE.twGREY, 30, 2, 3).Size)
    End Sub

    <Fact>
    Public Sub CancelOperationDuringAScanTakesNoImage()
        Dim scanner As Twain = NewTwain()
        ' Cancels from another thread about 100 ms into the scan; StartScan still returns 0, but
        ' no image is kept.
        Dim canceller As New Thread(Sub()
                                        Thread.Sleep(100)
                                        scanner.CancelOperation()
                                    End Sub)
        canceller.Start()
        Assert.Equal(0, scanner.StartScan())
        Assert.Null(scanner.Image)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Window.Dispose()
    End Sub
End Class
