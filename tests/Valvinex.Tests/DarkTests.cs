using System.Collections;
using System.IO;
using System.Linq;
using System.Threading;
using Valvinex.Imager;
using Valvinex.Imaging;
using Xunit;

public class DarkTests : SettingsTest
{
    [Fact]
    public void DarksTakenOnTheCameraAreFoundAndSubtracted()
    {
        TestEnv.Settings.DarkDir = TestEnv.Dir("camera-darks");
        DSI dsi = DsiImagerTests.Camera("ICX404AK");
        dsi.Name = "Darks";
        dsi.ExposureTime = 0.3;
        var darks = new TakeDarks(dsi, 0.5, 0.7, 2) { ImagerName = dsi.Name };
        var done = new ManualResetEvent(false);
        darks.OnProcessComplete += (s, e) => done.Set();
        Assert.Equal(0, darks.InitProcess());
        dsi.TheRawImageProcessorList = new ArrayList { darks };
        dsi.BeginImaging(true);
        Assert.True(done.WaitOne(30000));
        dsi.AbortImaging();
        dsi.TheRawImageProcessorList = null;
        // One dark per exposure, 0.5 s and 0.7 s, at the stand-in's 20 C, and the exposure put back.
        Assert.Equal(new[] { "DarksDark0000.5_020.0_.fts", "DarksDark0000.7_020.0_.fts" },
            Directory.GetFiles(TestEnv.Settings.DarkDir).Select(Path.GetFileName).OrderBy(n => n).ToArray());
        Assert.Equal(0.3, dsi.ExposureTime);

        dsi.ExposureTime = 0.5;
        dsi.DarkSubEnabled = true;
        Assert.True(dsi.DarkSubEnabled);
        var frames = new ImageCatcher(dsi);
        dsi.BeginImaging(false);
        Assert.True(frames.WaitFor(1));
        ImageCatcher.WaitIdle(dsi);
        // Bias and sky, 2000 and 1000, are gone with the dark; only noise is left.
        Assert.InRange(frames.Images[0].calc(ValvinexImage.calcType.avg, ValvinexImage.plainType.luminance), 0, 60);

        // No dark for this exposure: subtraction switches itself off (bias 2000, sky 400).
        dsi.ExposureTime = 0.2;
        dsi.BeginImaging(false);
        Assert.True(frames.WaitFor(2));
        ImageCatcher.WaitIdle(dsi);
        Assert.False(dsi.DarkSubEnabled);
        Assert.InRange(frames.Images[1].calc(ValvinexImage.calcType.avg, ValvinexImage.plainType.luminance), 2300, 2500);
        dsi.ExposureTime = 0.001;
        dsi.Dispose();
    }

    [Fact]
    public void DarkOfTheNearestTemperatureAndTheSameBinningIsUsed()
    {
        string dir = TestEnv.Settings.DarkDir = TestEnv.Dir("named-darks");
        foreach (var dark in new[] { ("CamDark0001.0_010.0_.fts", 100.0), ("CamDark0001.0_020.0_.fts", 200.0),
            ("CamDark0001.0_020.0_BX2BY2.fts", 300.0), ("CamDark0002.0_020.0_.fts", 400.0), ("OtherDark0001.0_020.0_.fts", 500.0),
            ("CamDark0003.0_.fts", 600.0) })
            SaveDark(Path.Combine(dir, dark.Item1), dark.Item2);
        var imager = new FileImager();
        var sub = new DarkSub { ImagerName = "Cam", ImagerTemp = 18, MaxTempDiff = 5, Imager = imager };
        Assert.Equal(200, Subtracted(sub, 1));
        Assert.True(sub.DarkFound);
        sub.ImagerTemp = 12;
        Assert.Equal(100, Subtracted(sub, 1));
        imager.Binning = new AImager.BinningType(2, 2);
        sub.ImagerTemp = 18;
        Assert.Equal(300, Subtracted(sub, 1));
        // Too far from every dark's temperature.
        sub.ImagerTemp = 30;
        Assert.Equal(0, Subtracted(sub, 1));
        Assert.False(sub.DarkFound);
        // With no temperature known, the dark's name gives no binning, and a retaken dark is used.
        sub.ImagerTemp = -99;
        Assert.Equal(600, Subtracted(sub, 3));
        SaveDark(Path.Combine(dir, "CamDark0003.0_.fts"), 700);
        Assert.Equal(700, Subtracted(sub, 3));
    }

    static void SaveDark(string file, double level)
    {
        var image = new ValvinexImage(8, 4, 8);
        image.math(ValvinexImage.mathType.Copy, level);
        Assert.Equal(0, image.SaveToFile(file, ValvinexImage.FileType.FitsRaw, false));
    }

    /// <summary>What the dark took from a sloping frame, so that a pixel copied from its neighbour would show.</summary>
    static double Subtracted(DarkSub sub, double exposure)
    {
        var frame = new ValvinexImage(8, 4, 8);
        System.Runtime.InteropServices.Marshal.Copy(Enumerable.Range(1000, 32).Select(v => (double)v).ToArray(), 0, frame.ImageData, 32);
        frame.theStats.Exposure = exposure;
        sub.ProcessImage(ref frame, null);
        return 1015.5 - frame.calc(ValvinexImage.calcType.avg, ValvinexImage.plainType.luminance);
    }
}
