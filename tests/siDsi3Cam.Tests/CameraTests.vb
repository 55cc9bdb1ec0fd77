Imports siDsi3Cam
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class CameraTests
    Public Sub New()
        ' The settings come first: remote mode on before any camera is made.
        TestEnv.Prepare()
    End Sub

    Private Shared Function Connected() As Camera
        Dim cam As New Camera()
        Assert.True(cam.Connect(0))
        Return cam
    End Function

    Private Shared Sub Take(ByVal cam As Camera, ByVal seconds As Double, Optional ByVal disconnect As Boolean = False)
        Assert.True(cam.TakeRawImage(seconds))
        If disconnect Then cam.Disconnect()
        Dim waited As Integer = 0
        Do While Not cam.ImageReady() AndAlso waited < 1000
            Threading.Thread.Sleep(20)
            waited += 1
        Loop
        Assert.True(cam.ImageReady())
    End Sub

    <Fact>
    Public Sub FindsTheCameraAndItsChip()
        Dim cam As New Camera()
        Assert.Equal(1, cam.NumCameras)
        Dim names As String() = Nothing
        Assert.True(cam.GetDeviceList(names))
        Assert.Equal({"DSI1"}, names)
        Dim width, height As Integer
        Dim ccd As String = "", model As String = "", name As String = ""
        Assert.True(cam.GetCCDInfo(0, width, height, ccd, model, name))
        Assert.Equal(508, width)
        Assert.Equal(488, height)
        Assert.Equal("ICX404AK", ccd)
        Assert.Equal("Color DSI 1", model)
        Assert.False(cam.GetCCDInfo(1, width, height, ccd, model, name))
        Assert.True(cam.Connect(0))
        Assert.Equal(508, cam.CameraXSize)
        Assert.Equal(488, cam.CameraYSize)
        Assert.Equal("USB2", cam.DsiBusSpeed)
        cam.Disconnect()
        Assert.Equal("Error", cam.DsiBusSpeed)
        Assert.False(cam.Connect(2))
    End Sub

    <Fact>
    Public Sub TakesAnImageReadsItsPixelsAndShowsIt()
        Dim cam As Camera = Connected()
        Assert.Null(cam.GetBitmap())
        For Each seconds As Double In {0.04, 0.25}
            Take(cam, seconds)
            ' At gain 1, half an ADU an electron: bias 2000 at offset 0, sky of 4000 electrons a
            ' second, and the brightest star, 400000 a second, 0.4 pixel off (152, 146) each way.
            ' The sky is taken as the mean of 10 x 10 pixels, above the noise of any one of them.
            Dim sky As Double = Enumerable.Range(0, 100).Average(Function(i) cam.Pixel(i Mod 10, i \ 10))
            Assert.Equal(2000 + 2000 * seconds, sky, 30.0)
            Assert.Equal(2000 + (400000 * Math.Exp(-0.32 / 4.5) + 4000) * seconds * 0.5, cam.Pixel(152, 146), 800.0)
            ' The bitmap shows the same frame on a 0..65535 stretch.
            Dim shown As Drawing.Bitmap = cam.GetBitmap()
            Assert.Equal(508, shown.Width)
            Assert.Equal(488, shown.Height)
            For Each xy As Integer() In {New Integer() {5, 5}, New Integer() {152, 146}, New Integer() {500, 480}}
                Assert.Equal(Fix(cam.Pixel(xy(0), xy(1)) * (255.0 / 65535.0)), CDbl(shown.GetPixel(xy(0), xy(1)).R))
            Next
        Next
        ' Disconnected during an exposure, the image still ends, and no other is started.
        Take(cam, 0.3, disconnect:=True)
        Assert.False(cam.TakeRawImage(0.01))
    End Sub

    <Fact>
    Public Sub ReadsAndSetsTheCameraSettings()
        Dim cam As Camera = Connected()
        Assert.Equal("LowNoise = 0", cam.GetReadoutModes(0))
        Assert.Equal({"Slow = 0", "Fast = 1"}, cam.GetReadoutSpeeds)
        Assert.Equal("CcdVddOn = 1", cam.GetVddModes(1))
        Assert.Equal("RepeatedFlushVNotInverted = 2", cam.GetFlushModes(2))
        Assert.Equal({"Not Used = 0", "MechanicalShutter = 1", "StrobingReadoutMode = 2"}, cam.GetExposureModes)
        ' With the defaults overridden, the image is taken in the exposure mode set here.
        cam.OverrideDefaultSettings = True
        cam.DsiExposureMode = 2
        Take(cam, 0.001)
        cam.DsiExposureMode = 0
        Dim text As String = ""
        Assert.True(cam.ReadDsiSettings(text))
        Assert.Contains("ExposureMode=2", text)
        Assert.Equal(2, cam.DsiExposureMode)
        cam.OverrideDefaultSettings = False
        cam.DsiGain = 0.5
        cam.DsiOffset = 0.2
        Take(cam, 0.05)
        Assert.True(cam.ReadDsiSettings(text))
        Assert.Contains("ExposureTime=500" & vbLf & "Gain=32" & vbLf & "Offset=51", text)
        Assert.Equal(32 / 63.0, cam.DsiGain)
        Assert.Equal(1, cam.DsiExposureMode)
        Assert.True(cam.ResetDsi())
    End Sub

    <Fact>
    Public Sub WithoutAConnectedCameraNothingIsTaken()
        Dim cam As New Camera()
        Assert.False(cam.TakeRawImage(0.01))
        Dim text As String = ""
        Assert.False(cam.ReadDsiSettings(text))
        Assert.NotEqual("Error", text)
        Assert.False(cam.ResetDsi())
        Assert.Null(cam.GetBitmap())
    End Sub

    <Fact>
    Public Sub SavesTheRegionAsAFitsFile()
        Dim cam As Camera = Connected()
        Take(cam, 0.01)
        cam.StartX = 10
        cam.StartY = 20
        cam.NumX = 30
        cam.NumY = 15
        Dim file As String = TestEnv.File("region.fits")
        Assert.True(cam.SaveImage(file, 0.01))
        Dim fits As New classFitsIO()
        Assert.True(fits.ReadFits(file))
        Assert.Equal(30, fits.Width)
        Assert.Equal(15, fits.Height)
        Assert.Equal(0.01, fits.ExposureTime)
        Assert.Equal(cam.Pixel(10, 20), fits.PixelInt(0, 0))
        Assert.Equal(cam.Pixel(39, 34), fits.PixelInt(29, 14))
        ' A region past the chip's edge keeps only what lies on the chip.
        cam.StartX = cam.CameraXSize - 5
        Assert.True(cam.SaveImage(file, 0.01))
        Assert.True(fits.ReadFits(file))
        Assert.Equal(cam.Pixel(cam.CameraXSize - 1, 20), fits.PixelInt(4, 0))
        Assert.Equal(0, fits.PixelInt(5, 0))
        ' One that starts left of and above the chip starts at its corner.
        cam.StartX = -4
        cam.StartY = -2
        Assert.True(cam.SaveImage(file, 0.01))
        Assert.True(fits.ReadFits(file))
        Assert.Equal(cam.Pixel(0, 0), fits.PixelInt(0, 0))
        Assert.Equal(cam.Pixel(29, 14), fits.PixelInt(29, 14))
    End Sub
End Class
