using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;
using Microsoft.Win32;
using Valvinex;
using Valvinex.Imager;
using Valvinex.Imaging;

[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]

/// <summary>
/// Fresh settings for the test run: remote mode on (no message boxes), and image and dark
/// folders of its own.
/// </summary>
static class TestEnv
{
    public static readonly string Root = Path.Combine(Path.GetTempPath(), "valvinex-tests", Guid.NewGuid().ToString("N"));
    public static readonly UserSettings Settings;

    static TestEnv()
    {
        Registry.CurrentUser.DeleteSubKeyTree(@"Software\Valvinex Inst\Envisage", false);
        Settings = new UserSettings();
        Settings.RemoteOn = true;
        Settings.ImageDir = Dir("images");
        Settings.DarkDir = Dir("darks");
    }

    /// <summary>A new empty folder under the run's folder.</summary>
    public static string Dir(string name)
    {
        string dir = Path.Combine(Root, name);
        if (Directory.Exists(dir))
            Directory.Delete(dir, true);
        Directory.CreateDirectory(dir);
        return dir;
    }
}

/// <summary>Tests that use the settings: TestEnv is set up before the first of them runs.</summary>
public abstract class SettingsTest
{
    protected SettingsTest()
    {
        System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(TestEnv).TypeHandle);
    }
}

/// <summary>Collects the images an imager raises and waits for them.</summary>
class ImageCatcher
{
    public readonly List<ValvinexImage> Images = new List<ValvinexImage>();
    public int Ends;

    public ImageCatcher(AImager imager)
    {
        imager.OnNewImage += (sender, e) =>
        {
            lock (Images)
            {
                if (e == null)
                    Ends++;
                else
                    Images.Add(e.theImage);
                Monitor.PulseAll(Images);
            }
        };
    }

    public bool WaitFor(int count, int seconds = 20)
    {
        DateTime end = DateTime.Now.AddSeconds(seconds);
        lock (Images)
        {
            while (Images.Count < count && DateTime.Now < end)
                Monitor.Wait(Images, 100);
            return Images.Count >= count;
        }
    }

    public bool WaitForEnd(int seconds = 20)
    {
        DateTime end = DateTime.Now.AddSeconds(seconds);
        lock (Images)
        {
            while (Ends == 0 && DateTime.Now < end)
                Monitor.Wait(Images, 100);
            return Ends > 0;
        }
    }

    public static void WaitIdle(AImager imager, int seconds = 20)
    {
        DateTime end = DateTime.Now.AddSeconds(seconds);
        while (imager.ImagerStatus != AImager.ImagerStatusType.Idle && DateTime.Now < end)
            Thread.Sleep(20);
        Xunit.Assert.Equal(AImager.ImagerStatusType.Idle, imager.ImagerStatus);
    }
}

/// <summary>Reads and writes an image's planes, and draws test images.</summary>
static class Pixels
{
    public static double[] Plane(IntPtr data, ValvinexImage image)
    {
        var values = new double[image.Width * image.Height];
        Marshal.Copy(data, values, 0, values.Length);
        return values;
    }

    public static void Fill(IntPtr data, ValvinexImage image, Func<int, int, double> value)
    {
        double[] values = Enumerable.Range(0, image.Width * image.Height).Select(i => value(i % image.Width, i / image.Width)).ToArray();
        Marshal.Copy(values, 0, data, values.Length);
    }

    /// <summary>A mono frame with a round star of the given width (sigma) on a flat background.</summary>
    public static ValvinexImage Star(double x, double y, double sigma, int width = 64, int height = 48, double peak = 20000, double background = 1000)
    {
        var image = new ValvinexImage(width, height, width);
        image.MaxIntensity = 65535;
        Fill(image.ImageData, image, (i, j) => background + peak * Math.Exp(-((i - x) * (i - x) + (j - y) * (j - y)) / (2 * sigma * sigma)));
        return image;
    }
}
