using System;
using System.Collections;
using System.IO;
using System.Threading;
using Valvinex;
using Valvinex.Imager;
using Valvinex.Imaging;

// Starts the DSI imager on the camera stand-in with a histogram in its processor list, takes one
// frame and saves it as a PNG file in the folder given (default: the temporary folder).
class Program
{
    static void Main(string[] args)
    {
        new UserSettings().RemoteOn = true;
        string file = Path.Combine(args.Length > 0 ? args[0] : Path.GetTempPath(), "dsi-frame.png");
        var dsi = new DSI();
        if (dsi.InitImager("0") != AImager.ErrorCode.NoError)
        {
            Console.WriteLine("no camera");
            return;
        }
        Console.WriteLine("camera {0}, CCD {1}, serial {2:X}", dsi.ImagerList()[0], dsi.CCDNumber, dsi.SerialNum);
        dsi.ExposureTime = 0.05;
        var histogram = new Histogram();
        dsi.TheImageProcessorList = new ArrayList { histogram };
        var done = new ManualResetEvent(false);
        dsi.OnNewImage += (sender, e) =>
        {
            ValvinexImage frame = e.theImage;
            Console.WriteLine("frame {0}x{1}, colour: {2}, levels {3}..{4}, mean {5:F1}", frame.Width, frame.Height, frame.IsColor,
                histogram.MinMonoTableValue, histogram.MaxMonoTableValue, histogram.Avg);
            // Display stretch from the darkest to the brightest level.
            frame.LoStretch = histogram.MinMonoTableValue;
            frame.HiStretch = histogram.MaxMonoTableValue;
            frame.SaveToFile(file, ValvinexImage.FileType.Png);
            Console.WriteLine("saved " + file);
            done.Set();
        };
        dsi.BeginImaging(false);
        done.WaitOne(30000);
        dsi.Dispose();
    }
}
