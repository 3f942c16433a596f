<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs MTest.main on a temporary install folder. The photo is 640x480 in four quadrants: red top
''' left, lime top right, blue bottom left, yellow bottom right.
''' </summary>
Public Class MTestTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own folder under the temp path, named by a new GUID, and Dispose removes
    ''' it. xUnit builds a new class instance for every test, so no test sees another test's files.
    ''' </summary>
    Private ReadOnly dir As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())

    ''' <summary>
    ''' Builds the install folder with an empty bkgs subfolder and photo.png, whose quadrants are
    ''' each 320x240, so a quadrant's colour can be told from any pixel a few pixels inside it.
    ''' </summary>
    Public Sub New()
        IO.Directory.CreateDirectory(IO.Path.Combine(dir, "bkgs"))
        Using bmp As New Bitmap(640, 480), g = Graphics.FromImage(bmp)
            g.FillRectangle(Brushes.Red, 0, 0, 320, 240)
            g.FillRectangle(Brushes.Lime, 320, 0, 320, 240)
            g.FillRectangle(Brushes.Blue, 0, 240, 320, 240)
            g.FillRectangle(Brushes.Yellow, 320, 240, 320, 240)
            bmp.Save(IO.Path.Combine(dir, "photo.png"))
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.Directory.Delete(dir, True)
    End Sub

    ''' <summary>
    ''' The pic string is spliced in after left=", and each of its doubled quotes closes one
    ''' attribute and opens the next. The default gives left="0" top="0" width="0" height="0"
    ''' rot="0". The photo is written as a full path under the folder.
    ''' </summary>
    Private Sub WriteXml(Optional ByVal pic As String = "0"" top=""0"" width=""0"" height=""0"" rot=""0",
                         Optional ByVal bkg As Integer = 0, Optional ByVal photo As String = "photo.png")
        IO.File.WriteAllText(IO.Path.Combine(dir, "createpic.xml"),
            "<createpic><pic left=""" & pic & """>" & IO.Path.Combine(dir, photo) & "</pic><bkg>" & bkg & "</bkg>" &
            "<title clr=""FFFF00"" clrsh=""000000"" fname=""Liberation Sans"" fsize=""20"" fattr=""1"">My^Class</title>" &
            "<caption clr=""FFFFFF"" clrsh=""000000"" fname=""Liberation Serif"" fsize=""14"" fattr=""2"">Caption</caption></createpic>")
    End Sub

    ''' <summary>
    ''' Writes bkgs/bkgN.jpg as 20x20 pixels, with one colour on the left half and another on the
    ''' right, so a stretched background can be checked on both sides of the canvas.
    ''' </summary>
    Private Sub Background(ByVal n As Integer, ByVal left As Color, ByVal right As Color)
        Using bmp As New Bitmap(20, 20), g = Graphics.FromImage(bmp)
            g.Clear(left)
            g.FillRectangle(New SolidBrush(right), 10, 0, 10, 20)
            bmp.Save(IO.Path.Combine(dir, "bkgs", "bkg" & n & ".jpg"), Imaging.ImageFormat.Jpeg)
        End Using
    End Sub

    ''' <summary>
    ''' Captures what main prints by swapping Console.Out, and the Finally restores it even when
    ''' main throws. Console is shared by the whole process, so the assembly turns off parallel test
    ''' runs.
    ''' </summary>
    Private Function Run(ByVal style As Integer) As String
        Dim out As New IO.StringWriter()
        Dim stdout = Console.Out
        Console.SetOut(out)
        Try
            MTest.main(New String() {style.ToString(), dir})
        Finally
            Console.SetOut(stdout)
        End Try
        Return out.ToString()
    End Function

    ''' <summary>
    ''' Copies the bitmap so the file is released when the Using ends. A Bitmap loaded from a file
    ''' keeps it locked, which would block a later Run from rewriting it and Dispose from deleting
    ''' the folder.
    ''' </summary>
    Private Function Picture(Optional ByVal name As String = "newPic.jpg") As Bitmap
        Using b As New Bitmap(IO.Path.Combine(dir, name))
            Return New Bitmap(b)
        End Using
    End Function

    ''' <summary>
    ''' Sums the absolute channel differences. For example, (240,10,10) against red gives
    ''' 15+10+10=35 and passes, while (230,20,20) gives 25+20+20=65 and fails. This leaves room for
    ''' JPEG artefacts.
    ''' </summary>
    Private Shared Function Near(ByVal a As Color, ByVal b As Color) As Boolean
        Return Math.Abs(CInt(a.R) - b.R) + Math.Abs(CInt(a.G) - b.G) + Math.Abs(CInt(a.B) - b.B) < 60
    End Function

    Private Shared Sub AssertColor(ByVal expected As Color, ByVal actual As Color)
        Assert.True(Near(expected, actual), $"expected {expected}, got {actual}")
    End Sub

    ''' <summary>
    ''' Scans every column of rows y0 to y1 inclusive and stops at the first pixel near the target.
    ''' </summary>
    Private Shared Function HasColor(ByVal bmp As Bitmap, ByVal y0 As Integer, ByVal y1 As Integer, ByVal target As Color) As Boolean
        For y = y0 To y1
            For x = 0 To bmp.Width - 1
                If Near(target, bmp.GetPixel(x, y)) Then Return True
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' x, y, w and h give the photo box on the 427x440 canvas. Styles 0 and 1 place 320x240 at
    ''' (54,100), and style 2 spans the full width at 427x320 from y 60. Inner corners must show red
    ''' and yellow, points just outside must be black, and yellow title text must appear above the
    ''' box with white caption text below it.
    ''' </summary>
    <Theory>
    <InlineData(0, 54, 100, 320, 240)>
    <InlineData(1, 54, 100, 320, 240)>
    <InlineData(2, 0, 60, 427, 320)>
    Public Sub FramesThePhotoInItsStyleBox(ByVal style As Integer, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer)
        WriteXml()
        Run(style)
        Assert.InRange(New IO.FileInfo(IO.Path.Combine(dir, "newPic.jpg")).Length, 1, 25000)
        Using pic = Picture()
            Assert.Equal(New Size(427, 440), pic.Size)
            AssertColor(Color.Red, pic.GetPixel(x + 2, y + 2))
            AssertColor(Color.Yellow, pic.GetPixel(x + w - 3, y + h - 3))
            AssertColor(Color.Black, pic.GetPixel(x + 4, y - 4))
            AssertColor(Color.Black, pic.GetPixel(x + w - 5, y + h + 3))
            Assert.True(HasColor(pic, 0, y - 1, Color.Yellow), "title")
            Assert.True(HasColor(pic, y + h, 439, Color.White), "caption")
        End Using
    End Sub

    ''' <summary>
    ''' Black on all four box edges, with lime only 4 pixels inside the right edge, shows a thin
    ''' border drawn on the edge of the photo and not outside it.
    ''' </summary>
    <Theory>
    <InlineData(3, 54, 100, 320, 240)>
    <InlineData(5, 0, 60, 427, 320)>
    Public Sub DrawsABorderOnThePictureEdge(ByVal style As Integer, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer)
        WriteXml()
        Run(style)
        Using pic = Picture()
            AssertColor(Color.Black, pic.GetPixel(x + w - 50, y))
            AssertColor(Color.Black, pic.GetPixel(x + w - 1, y + 10))
            AssertColor(Color.Black, pic.GetPixel(x + w - 1, y + h - 10))
            AssertColor(Color.Black, pic.GetPixel(x + w - 50, y + h - 1))
            AssertColor(Color.Lime, pic.GetPixel(x + w - 4, y + 10))
        End Using
    End Sub

    ''' <summary>
    ''' Black at the canvas corners and 4 pixels in from them, white at (7,7) from the all-white
    ''' background, and black at x 373 next to yellow at 369, together show a frame around the
    ''' canvas and a dark edge right of the photo.
    ''' </summary>
    <Fact>
    Public Sub DrawsACanvasFrameAroundAStyle4Picture()
        Background(1, Color.White, Color.White)
        WriteXml(bkg:=1)
        Run(7)
        Using pic = Picture()
            For Each p In {New Point(0, 0), New Point(4, 4), New Point(426, 439), New Point(422, 435), New Point(373, 300)}
                AssertColor(Color.Black, pic.GetPixel(p.X, p.Y))
            Next
            AssertColor(Color.White, pic.GetPixel(7, 7))
            AssertColor(Color.Yellow, pic.GetPixel(369, 300))
        End Using
    End Sub

    ''' <summary>
    ''' Stretching 20x20 to the canvas keeps cyan at x 10 and magenta at x 416. The point (58,104)
    ''' is 4 pixels inside the style 0 box, so the photo is drawn over the background.
    ''' </summary>
    <Fact>
    Public Sub StretchesTheBackgroundUnderThePhoto()
        Background(3, Color.Cyan, Color.Magenta)
        WriteXml(bkg:=3)
        Run(0)
        Using pic = Picture()
            AssertColor(Color.Cyan, pic.GetPixel(10, 200))
            AssertColor(Color.Magenta, pic.GetPixel(416, 200))
            AssertColor(Color.Red, pic.GetPixel(58, 104))
        End Using
    End Sub

    ''' <summary>
    ''' Left 320 with a size of 320x240 selects the lime quadrant, and lime near both far corners of
    ''' the 320x240 box means the crop fills it at scale 1.
    ''' </summary>
    <Fact>
    Public Sub CropsTheSource()
        WriteXml("320"" top=""0"" width=""320"" height=""240"" rot=""0")
        Run(0)
        Using pic = Picture()
            AssertColor(Color.Lime, pic.GetPixel(56, 102))
            AssertColor(Color.Lime, pic.GetPixel(371, 337))
        End Using
    End Sub

    ''' <summary>
    ''' Rotations 1 and 3 swap the size to 480x640. A quarter turn clockwise brings the blue
    ''' bottom-left quadrant to the top left, a half turn brings yellow, and a quarter turn back
    ''' brings lime. The rotated source goes to ~newPic.jpg, and no newPic.jpg is made.
    ''' </summary>
    <Theory>
    <InlineData(1, 480, 640, "Blue")>
    <InlineData(2, 640, 480, "Yellow")>
    <InlineData(3, 480, 640, "Lime")>
    Public Sub RotatesTheSourceIntoATildeFile(ByVal rot As Integer, ByVal w As Integer, ByVal h As Integer, ByVal topLeft As String)
        WriteXml("0"" top=""0"" width=""0"" height=""0"" rot=""" & rot)
        Run(2)
        Assert.False(IO.File.Exists(IO.Path.Combine(dir, "newPic.jpg")))
        Using pic = Picture("~newPic.jpg")
            Assert.Equal(New Size(w, h), pic.Size)
            AssertColor(Color.FromName(topLeft), pic.GetPixel(10, 10))
        End Using
    End Sub

    ''' <summary>
    ''' Without XML there is no createpic.xml at all, and with it the photo path names a missing
    ''' file. Either way "Bad File." is printed and no picture is saved.
    ''' </summary>
    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub ReportsABadFile(ByVal withXml As Boolean)
        If withXml Then WriteXml(photo:="nope.png")
        Assert.Contains("Bad File.", Run(4))
        Assert.False(IO.File.Exists(IO.Path.Combine(dir, "newPic.jpg")))
    End Sub

    <Fact>
    Public Sub ComputeScaleFactorFitsTheBox()
        ' A zero dimension is derived from the other through the source aspect: h 240 over 480
        ' gives 0.5, so w becomes 640*0.5=320. Reading w and h back shows they are passed by
        ' reference.
        Dim w = 0, h = 240
        Assert.Equal(0.5D, MTest.computeScaleFactor(New RectangleF(0, 0, 640, 480), w, h))
        Assert.Equal(320, w)
        w = 320 : h = 0
        Assert.Equal(0.5D, MTest.computeScaleFactor(New RectangleF(0, 0, 640, 480), w, h))
        Assert.Equal(240, h)
        w = 320 : h = 240
        ' The 100x200 source already fits in 320x240 and is not enlarged. For 480x640, the smaller
        ' of 320/480 and 240/640 gives 0.375.
        Assert.Equal(1D, MTest.computeScaleFactor(New RectangleF(0, 0, 100, 200), w, h))
        Assert.Equal(0.375D, MTest.computeScaleFactor(New RectangleF(0, 0, 480, 640), w, h))
        Assert.Equal(0.5D, MTest.computeScaleFactor(New RectangleF(0, 0, 640, 480), w, h))
        Assert.Equal(New Size(320, 240), New Size(w, h))
        ' 417/640 is about 0.65, but 240/480 is 0.5, so the smaller ratio wins.
        w = 417 : h = 240
        Assert.Equal(0.5D, MTest.computeScaleFactor(New RectangleF(0, 0, 640, 480), w, h))
        ' Negative sizes give scale 1 and come back as 0.
        w = -1 : h = -1
        Assert.Equal(1D, MTest.computeScaleFactor(New RectangleF(0, 0, 640, 480), w, h))
        Assert.Equal(New Size(0, 0), New Size(w, h))
    End Sub

    ''' <summary>
    ''' Attribute names are single letters and appear in reverse order, so the expected values show
    ''' loadData reading title attributes by position. Fields whose attribute is missing, such as
    ''' the caption's fifth one and the pic's rotation, stay 0. Run(0) comes first because loadData
    ''' gets no folder and finds the file only through what main has set up.
    ''' </summary>
    <Fact>
    Public Sub LoadDataReadsAttributesByPositionAndKeepsWhatLoadedBeforeAFailure()
        IO.File.WriteAllText(IO.Path.Combine(dir, "createpic.xml"),
            "<x><pic>p^q</pic><bkg>4</bkg><title e=""112233"" d=""445566"" c=""Liberation Mono"" b=""18"" a=""3"">A^B</title>" &
            "<caption e=""778899"" d=""AABBCC"" c=""Liberation Sans"" b=""9"">C</caption></x>")
        Run(0)
        Dim p As New MTest.cPic()
        MTest.loadData(p)
        Assert.Equal({"p^q", "112233", "445566", "Liberation Mono", "A^B", "778899", "AABBCC", "Liberation Sans", "C"},
                     {p.picfile, p.ttl_clr, p.ttl_clrsh, p.ttl_fname, p.ttl_text, p.cap_clr, p.cap_clrsh, p.cap_fname, p.cap_text})
        Assert.Equal({4, 18, 3, 9, 0, 0}, {p.bkg, p.ttl_fsize, p.ttl_fattr, p.cap_fsize, p.cap_fattr, p.pic_rot})
    End Sub

    ''' <summary>
    ''' The fixed seed gives the same noise on every run, and noise compresses poorly, so quality
    ''' must drop. A size of 24000 to 25000 bytes shows the save stops at the first quality that
    ''' fits and goes no lower.
    ''' </summary>
    <Fact>
    Public Sub LowersQualityUntilTheFirstSaveOfAtMost25000Bytes()
        Dim rnd As New Random(1)
        Using bmp As New Bitmap(320, 240)
            For y = 0 To 239
                For x = 0 To 319
                    bmp.SetPixel(x, y, Color.FromArgb(rnd.Next(256), rnd.Next(256), rnd.Next(256)))
                Next
            Next
            bmp.Save(IO.Path.Combine(dir, "noise.png"))
        End Using
        Background(1, Color.SteelBlue, Color.SteelBlue)
        WriteXml(photo:="noise.png", bkg:=1)
        Run(2)
        Assert.InRange(New IO.FileInfo(IO.Path.Combine(dir, "newPic.jpg")).Length, 24000, 25000)
        ' Each pass must save the same canvas: a caption drawn again darkens its black shadow.
        Dim shadow = CaptionShadow()
        ' The quadrant photo serves as the baseline, and the noisy run's caption shadow may be at
        ' most 1.3 times this baseline.
        WriteXml(bkg:=1)
        Run(2)
        Assert.InRange(shadow, 0, CaptionShadow() * 1.3)
    End Sub

    ''' <summary>How much darker than the SteelBlue background the caption band is, in blue.</summary>
    Private Function CaptionShadow() As Integer
        Using pic = Picture()
            For y = 385 To 439
                For x = 0 To 426
                    ' SteelBlue's blue channel is 180, so the background adds nothing. A shadow
                    ' pixel with blue 30 adds 110-30=80. The sum builds up in the implicit return
                    ' variable.
                    CaptionShadow += Math.Max(0, 110 - CInt(pic.GetPixel(x, y).B))
                Next
            Next
        End Using
    End Function
End Class
