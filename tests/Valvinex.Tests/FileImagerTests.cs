/*
 * Replays image files through the file imager. Each file in FileList is read in turn into a frame
 * that passes the raw processor list, then the main list, and then goes out through OnNewImage.
 * The handler skips events with null arguments, and ImageCatcher counts the end of the run in
 * Ends, which must come exactly once. A second test checks that a frame the raw list drops never
 * reaches the main list or the catcher, while the end is still reported.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Valvinex.Imager;
using Valvinex.Imaging;
using Xunit;

public class FileImagerTests : SettingsTest
{
    [Fact]
    public void ReplaysFilesThroughBothProcessorListsAndMarksTheEnd()
    {
        string dir = TestEnv.Dir("replay");
        var files = new List<string>();
        // Files of two sizes and two formats, read into one image in turn.
        foreach (var (level, width, type) in new[] { (40, 48, ValvinexImage.FileType.Png), (120, 64, ValvinexImage.FileType.Jpeg), (200, 48, ValvinexImage.FileType.Png) })
        {
            // The height is two thirds of the width by integer division: 48 gives 32 and 64 gives
            // 42.
            var image = new ValvinexImage(width, width * 2 / 3, width);
            image.math(ValvinexImage.mathType.Copy, level);
            string file = Path.Combine(dir, "frame" + level + ValvinexImage.FileTypeExt(type));
            Assert.Equal(0, image.SaveToFile(file, type));
            files.Add(file);
        }
        var imager = new FileImager();
        Assert.Equal(AImager.ErrorCode.NoError, imager.InitImager(null));
        var raw = new Histogram();
        // An edge filter in the main list makes a new image, so the image handed on must be the
        // filter's own, not the one the raw list saw.
        var filter = new KernelFilter(KernelFilter.filterType.EdgeEnhanceHard, 0);
        filter.InitProcess();
        imager.TheRawImageProcessorList = new ArrayList { raw };
        imager.TheImageProcessorList = new ArrayList { filter };
        imager.FileList = files.ToArray();
        var levels = new List<double>();
        var names = new List<string>();
        var sizes = new List<string>();
        imager.OnNewImage += (s, e) =>
        {
            if (e == null)
                return;
            // The raw histogram measures each frame before the filter, so even the JPEG's flat
            // level reads back as exactly 40, 120 and 200.
            levels.Add(raw.Avg);
            names.Add(imager.CurrentImageName);
            sizes.Add(e.theImage.Width + "x" + e.theImage.Height);
            // The main list's filter hands on its own image.
            Assert.Same(filter.LastImage, e.theImage);
        };
        var frames = new ImageCatcher(imager);
        imager.BeginImaging(false);
        Assert.True(frames.WaitFor(3));
        Assert.True(frames.WaitForEnd());
        Assert.Equal(AImager.ImagerStatusType.Idle, imager.ImagerStatus);
        Assert.Equal(new double[] { 40, 120, 200 }, levels);
        Assert.Equal(files, names);
        Assert.Equal(new[] { "48x32", "64x42", "48x32" }, sizes);
        // The wait gives a second end time to arrive, which would be caught by the count below.
        System.Threading.Thread.Sleep(300);
        Assert.Equal(1, frames.Ends);
    }

    [Fact]
    public void AFrameThatTheRawListDropsGoesNoFurther()
    {
        string dir = TestEnv.Dir("dropped");
        // Three identical star images named 0.png to 2.png.
        string[] files = Enumerable.Range(0, 3).Select(i => Path.Combine(dir, i + ".png")).ToArray();
        foreach (string file in files)
            Pixels.Star(20, 20, 2).SaveToFile(file, ValvinexImage.FileType.Png);
        var imager = new FileImager();
        imager.InitImager(null);
        // The time lapse passes two frames, then waits an hour and drops the third.
        imager.TheRawImageProcessorList = new ArrayList { new TimeLaps(TimeSpan.Zero, TimeSpan.FromHours(1), TimeSpan.Zero, new ArrayList()) };
        imager.TheImageProcessorList = new ArrayList { new Histogram() };
        imager.FileList = files;
        var frames = new ImageCatcher(imager);
        imager.BeginImaging(false);
        // The end is still reported after the third frame is dropped; only two frames reach the
        // catcher, and none of them is null.
        Assert.True(frames.WaitForEnd());
        Assert.Equal(2, frames.Images.Count);
        Assert.DoesNotContain(null, frames.Images);
    }
}
