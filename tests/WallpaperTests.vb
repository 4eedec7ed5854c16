' Calls the library as the desktop gadget does: through IComInterface, on the object that
' CreateObject makes by its COM name.
Public Class WallpaperTests
    Implements IDisposable

    Private ReadOnly folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(folder, True)
    End Sub

    Private Shared Function Gadget() As IComInterface
        Return CType(CreateObject("WallpaperGadget.Wallpaper"), IComInterface)
    End Function

    ''' <summary>
    ''' Makes a picture in two colours: the left half in the first if it is wider than high, else
    ''' the top half.
    ''' </summary>
    Private Function Picture(width As Integer, height As Integer, first As Color, second As Color) As String
        Dim file As String = Path.Combine(folder, "picture.png")
        Using bitmap As New Bitmap(width, height), gr As Graphics = Graphics.FromImage(bitmap)
            gr.Clear(second)
            gr.FillRectangle(New SolidBrush(first), 0, 0, If(width > height, width \ 2, width), If(width > height, height, height \ 2))
            bitmap.Save(file, ImageFormat.Png)
        End Using
        Return file
    End Function

    ''' <summary>
    ''' Checks the colour of the output at each x, y pair.
    ''' </summary>
    Private Sub AssertColour(expected As Color, output As String, ParamArray xy() As Integer)
        Using image As New Bitmap(Path.Combine(folder, output))
            For i As Integer = 0 To xy.Length - 1 Step 2
                Assert.Equal(expected.ToArgb(), image.GetPixel(xy(i), xy(i + 1)).ToArgb())
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ScaleImageFitsLandscapeToTheWidthWithBandsAboveAndBelow()
        Gadget().ScaleImage(Picture(1600, 900, Color.Red, Color.Blue), Path.Combine(folder, "scaled.bmp"), 1280, 1024)
        Using image As Image = Image.FromFile(Path.Combine(folder, "scaled.bmp"))
            Assert.Equal(ImageFormat.Bmp, image.RawFormat)
            Assert.Equal(New Size(1280, 1024), image.Size)
        End Using
        ' 1280x720, drawn from row 152 to row 871
        AssertColour(SystemColors.Desktop, "scaled.bmp", 640, 148, 640, 876)
        AssertColour(Color.Red, "scaled.bmp", 10, 160, 630, 860)
        AssertColour(Color.Blue, "scaled.bmp", 650, 160, 1270, 860)
    End Sub

    <Fact>
    Public Sub ScaleImageFitsPortraitToTheHeightWithBandsAtTheSides()
        Gadget().ScaleImage(Picture(600, 900, Color.Green, Color.Yellow), Path.Combine(folder, "scaled.bmp"), 1280, 720)
        ' 480x720, drawn from column 400 to column 879
        AssertColour(SystemColors.Desktop, "scaled.bmp", 390, 360, 890, 360)
        AssertColour(Color.Green, "scaled.bmp", 410, 10, 870, 350)
        AssertColour(Color.Yellow, "scaled.bmp", 410, 370, 870, 710)
    End Sub

    <Fact>
    Public Sub CropImageCoversTheWholeOutput()
        Gadget().CropImage(Picture(600, 900, Color.Green, Color.Yellow), Path.Combine(folder, "cropped.bmp"), 1280, 720)
        ' 1280x1920, drawn from row -600, so the halves meet at row 360. The outermost columns are
        ' left out, as smoothing blends the picture's edges.
        AssertColour(Color.Green, "cropped.bmp", 1, 0, 1278, 0, 640, 350)
        AssertColour(Color.Yellow, "cropped.bmp", 1, 719, 1278, 719, 640, 370)
    End Sub

    <Fact>
    Public Sub OutputTakesTheScreenSizeWhenNoneIsGivenAndOtherEndingsGiveJpeg()
        Dim source As String = Picture(600, 900, Color.Green, Color.Yellow)
        Gadget().ScaleImage(source, Path.Combine(folder, "scaled.jpg"))
        Gadget().CropImage(source, Path.Combine(folder, "cropped.jpg"))
        For Each output As String In {"scaled.jpg", "cropped.jpg"}
            Using image As Image = Image.FromFile(Path.Combine(folder, output))
                Assert.Equal(ImageFormat.Jpeg, image.RawFormat)
                Assert.Equal(Screen.PrimaryScreen.Bounds.Size, image.Size)
            End Using
        Next
    End Sub

    <Fact>
    Public Sub SetWallpaperKeepsThePictureInTheProfile()
        Dim source As String = Picture(600, 900, Color.Green, Color.Yellow)
        Environment.SetEnvironmentVariable("DESKTOP_PROFILE", Path.Combine(folder, "desktop.profile"))
        Gadget().SetWallpaper(source)
        Assert.Equal("Wallpaper=" & source, File.ReadAllText(Path.Combine(folder, "desktop.profile")).TrimEnd())
    End Sub

    <Fact>
    Public Sub PlayVideoTakesTheOneDeviceUntilStopVideo()
        Dim video As String = Path.Combine(folder, "video.mpg")
        File.WriteAllBytes(video, New Byte(99) {})
        Dim wallpaper As IComInterface = Gadget()
        wallpaper.StopVideo() ' none open: harmless
        Assert.Equal(0, wallpaper.PlayVideo(video))
        Assert.Equal(-1, wallpaper.PlayVideo(video))
        wallpaper.StopVideo()
        Assert.Equal(0, wallpaper.PlayVideo(video))
        wallpaper.StopVideo()
        Assert.Equal(-1, wallpaper.PlayVideo(Path.Combine(folder, "missing.mpg")))
    End Sub
End Class
