/*
 * Tests CMos against the native libcmosImagerMFC.so, reading that library's own control values
 * through P/Invoke to check what CMos wrote. The tests cover version parsing, exposure clamping,
 * gain and offset scaling, exposure mode, and frames passed through the raw and processed image
 * processor lists. They also cover dark subtraction, a frame kept when the driver shuts down
 * mid-exposure, and shutdown on Dispose. Several tests finish by setting ExposureTime to 0.1,
 * which leaves that value as the saved exposure in the shared settings.
 */
using System;
using System.Collections;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using Valvinex.Imager;
using Valvinex.Imaging;
using Xunit;

public class CmosTests : SettingsTest
{
    // The driver stand-in itself, to see what CMos left in it.
    [DllImport("libcmosImagerMFC.so")]
    static extern bool GetImagerControl(uint control, out int val, out sbyte auto);

    [DllImport("libcmosImagerMFC.so")]
    static extern uint GetImage(out ulong buffer, out uint width, out uint height, out uint bpp);

    [DllImport("libcmosImagerMFC.so")]
    static extern void ShutdownImager();

    /// <summary>
    /// Fails the test if the control cannot be read. Control 0 holds offset, 1 gain and 4 exposure
    /// in milliseconds.
    /// </summary>
    static int Driver(uint control)
    {
        Assert.True(GetImagerControl(control, out int val, out _));
        return val;
    }

    /// <summary>
    /// Opens LPI1, the one imager listed, and fails the test unless it initialises without error.
    /// </summary>
    static CMos Camera()
    {
        var cmos = new CMos();
        Assert.Equal(AImager.ErrorCode.NoError, cmos.InitImager("LPI1"));
        return cmos;
    }

    [Fact]
    public void DriverVersionMakesTheImagerReady()
    {
        var cmos = new CMos();
        Assert.True(cmos.Ready);
        // Revision 2 matches the Rev:2 field of the version text.
        Assert.Equal(2u, cmos.Revision);
        Assert.Equal("Ver:1 Rev:2 On:2026-12-15 What:LPI camera stand-in", cmos.Version);
        Assert.Equal("LPI", cmos.Name);
    }

    [Fact]
    public void ListsOneCameraAndStartsWithTheSavedExposureUpToOneSecond()
    {
        TestEnv.Settings.Exposure = 0.25;
        var cmos = new CMos();
        Assert.Equal(new[] { "LPI1" }, cmos.ImagerList());
        Assert.Equal(AImager.ImagerStatusType.Idle, cmos.ImagerStatus);
        // The saved 0.25 s reaches the driver as 250 ms.
        Assert.Equal(250, Driver(4));
        Assert.Equal(0.25, cmos.ExposureTime);

        TestEnv.Settings.Exposure = 5;
        cmos = Camera();
        // A saved 5 s is clamped to 1 s, and the clamped value is written back to the settings.
        Assert.Equal(1, cmos.ExposureTime);
        Assert.Equal(1000, Driver(4));
        Assert.Equal(1, TestEnv.Settings.Exposure);
        cmos.ExposureTime = 0.1;
    }

    [Fact]
    public void ExposureModeGainAndOffsetGoThroughTheDriversRanges()
    {
        CMos cmos = Camera();
        cmos.Gain = 0.5;
        // 0.5 × 1023 = 511.5 is stored as 511, so Gain reads back as 511/1023 rather than 0.5.
        Assert.Equal(511, Driver(1));
        Assert.Equal(511.0 / 1023, cmos.Gain);
        cmos.Offset = 0.2;
        // 0.2 × 255 = 51 goes to the driver, while Offset reads back as the 0.2 that was set.
        Assert.Equal(51, Driver(0));
        Assert.Equal(0.2, cmos.Offset);
        cmos.ExposureSetting = AImager.ExposureType.AutoExposure;
        cmos.ExposureTime = 0.125;
        // Auto exposure sets control 4's auto flag along with its 125 ms value.
        Assert.True(GetImagerControl(4, out int exposure, out sbyte auto));
        Assert.Equal(125, exposure);
        Assert.Equal(1, auto);
        cmos.ExposureSetting = AImager.ExposureType.Timed;
        Assert.Equal(AImager.ExposureType.Timed, cmos.ExposureSetting);
        // Switching back to Timed keeps the exposure time.
        Assert.Equal(0.125, cmos.ExposureTime);
        cmos.Gain = 0.25;
        cmos.ExposureTime = 0.1;
    }

    [Fact]
    public void TakesFramesThroughItsProcessorListsAndSubtractsItsDark()
    {
        TestEnv.Settings.DarkDir = TestEnv.Dir("cmos-darks");
        CMos cmos = Camera();
        cmos.ExposureTime = 0.3;
        var raw = new Histogram();
        var stats = new Stats();
        cmos.TheRawImageProcessorList = new ArrayList { raw };
        cmos.TheImageProcessorList = new ArrayList { stats };
        var frames = new ImageCatcher(cmos);
        // With false a single frame is taken. The runs started with true continue until
        // StopImaging or AbortImaging.
        cmos.BeginImaging(false);
        Assert.True(frames.WaitFor(1));
        ImageCatcher.WaitIdle(cmos);
        ValvinexImage frame = frames.Images[0];
        Assert.Equal(320, frame.Width);
        Assert.Equal(240, frame.Height);
        Assert.True(frame.IsColor);
        Assert.Equal(0.3, frame.theStats.Exposure);
        // The raw processor list receives the same image object that is later delivered as the
        // frame.
        Assert.Same(frame, raw.LastImage);
        Assert.InRange(stats.Avg, 20, 40);
        // The frame as a dark for this exposure: the next frames come out near black.
        Assert.Equal(0, frame.SaveToFile(Path.Combine(TestEnv.Settings.DarkDir, "LPIDark0000.3_.fts"), ValvinexImage.FileType.FitsRaw, false));
        // With subtraction on, the saved frame is taken off each new frame. That brings the
        // average from the 20–40 range down to 0–5.
        cmos.DarkSubEnabled = true;
        cmos.BeginImaging(true);
        Assert.True(frames.WaitFor(3));
        cmos.StopImaging();
        ImageCatcher.WaitIdle(cmos);
        Assert.True(cmos.DarkSubEnabled);
        Assert.InRange(stats.Avg, 0, 5);
        cmos.BeginImaging(true);
        Assert.True(frames.WaitFor(frames.Images.Count + 1));
        // AbortImaging returns NoError while continuous imaging is running.
        Assert.Equal(AImager.ErrorCode.NoError, cmos.AbortImaging());
        cmos.ExposureTime = 0.1;
    }

    [Fact]
    public void AFrameIsKeptWhenTheDriverFailsWhileItSettles()
    {
        CMos cmos = Camera();
        var frames = new ImageCatcher(cmos);
        // Above a second, the next frames are fetched again while the sensor settles; the
        // driver goes away meanwhile.
        cmos.ExposureTime = 1.1;
        cmos.BeginImaging(false);
        System.Threading.Thread.Sleep(300);
        ShutdownImager();
        Assert.True(frames.WaitFor(1));
        ImageCatcher.WaitIdle(cmos);
        // The frame fetched before is kept, not a black one from the failed fetch.
        ValvinexImage frame = frames.Images[0];
        Assert.True(Pixels.Plane(frame.ImageData, frame).Min() > 0);
        cmos.ExposureTime = 0.1;
    }

    [Fact]
    public void ControlDialogComesFromTheDriverAndDisposeShutsItDown()
    {
        CMos cmos = Camera();
        int asked = Driver(5);
        cmos.ControlDialog(null);
        cmos.ControlDialog(null);
        // Two ControlDialog calls raise control 5 by three.
        Assert.Equal(asked + 3, Driver(5));
        // GetImage returns 0 while the driver is running and 1 once Dispose has shut it down.
        Assert.Equal(0u, GetImage(out _, out _, out _, out _));
        cmos.Dispose();
        Assert.Equal(1u, GetImage(out _, out _, out _, out _));
    }
}
