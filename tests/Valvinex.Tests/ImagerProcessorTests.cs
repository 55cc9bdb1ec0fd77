/*
 * Tests for processors that sit in an imager's processor list: continuous saving, time lapse and
 * auto-adjust. Frames writes small star PNGs into a folder that is emptied on each call. Replay
 * feeds those files through a FileImager with the given processors attached, and waits until the
 * imager raises its end event. The time-lapse test instead calls each processor by hand in a loop,
 * and the auto-adjust test runs a DSI camera. The SettingsTest base sets up TestEnv first, so
 * ImageDir points under the run's own temp folder.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using Valvinex.Imager;
using Valvinex.Imaging;
using Xunit;

public class ImagerProcessorTests : SettingsTest
{
    /// <summary>
    /// Frame i puts the star at x = 20 + i, so no two files hold the same pixels; calling this
    /// again deletes the earlier files.
    /// </summary>
    static string[] Frames(int count)
    {
        string dir = TestEnv.Dir("frames");
        return Enumerable.Range(1, count).Select(i =>
        {
            string file = Path.Combine(dir, "f" + i + ".png");
            Pixels.Star(20 + i, 20, 2, peak: 200, background: 20).SaveToFile(file, ValvinexImage.FileType.Png);
            return file;
        }).ToArray();
    }

    /// <summary>
    /// Every call replaces the imager's processor list, so only the processors passed here see the
    /// frames.
    /// </summary>
    static void Replay(string[] files, params IImageProcessable[] processors)
    {
        var imager = new FileImager();
        imager.InitImager(null);
        imager.FileList = files;
        imager.TheImageProcessorList = new ArrayList(processors);
        // The catcher subscribes before BeginImaging so the end event cannot fire first;
        // WaitForEnd returns false after 20 seconds, and the assert then fails.
        var frames = new ImageCatcher(imager);
        imager.BeginImaging(false);
        Assert.True(frames.WaitForEnd());
    }

    [Fact]
    public void ContinSaveSavesEveryFrameUnderANumberedName()
    {
        // The chained assignment points ImageDir at a fresh folder and keeps its path for listing
        // the files later.
        string images = TestEnv.Settings.ImageDir = TestEnv.Dir("saved");
        string[] files = Frames(2);
        var save = new ContinSave("night", ValvinexImage.FileType.Png, false);
        Assert.Equal(0, save.InitProcess());
        Replay(files, save);
        Assert.Equal(2, save.ImageCount);
        // The name is the run number followed by the frame number. Here it is run 0001, frame
        // 0002, the last of the two frames.
        Assert.Equal("night0001-0002", save.FileName);
        Assert.NotNull(save.LastImage);
        // A second run takes the next free number; a folder in the name is made under ImageDir.
        save.InitProcess();
        var sub = new ContinSave("m42\\night", ValvinexImage.FileType.Fits, false);
        sub.InitProcess();
        Replay(files, save, sub);
        // GetFiles lists only the top folder, so the files saved under m42 stay out of this list.
        // Two runs of two frames give four names.
        Assert.Equal(new[] { "night0001-0001.png", "night0001-0002.png", "night0002-0001.png", "night0002-0002.png" },
            Directory.GetFiles(images).Select(Path.GetFileName).OrderBy(n => n));
        // The frames are colour, so each is saved as red, green, blue and luminance files.
        Assert.Equal(8, Directory.GetFiles(Path.Combine(images, "m42"), "night*0001-000?.fts").Length);
        // The plane's letter follows the base name, as in nightL0001-0002.fts. The pattern above
        // therefore matches four planes for each of the two frames: 8 files.
        Assert.True(File.Exists(Path.Combine(images, "m42", "nightL0001-0002.fts")));
        // Reloading the last PNG checks that the file on disk reads back as an image.
        Assert.True(new ValvinexImage(Path.Combine(images, "night0002-0002.png")).isValid);
        // Overwriting keeps a single file.
        var one = new ContinSave("last", ValvinexImage.FileType.Png, true);
        one.InitProcess();
        Replay(files, one);
        Assert.Single(Directory.GetFiles(images, "last*"));
        // Without numbers, a second run saves under the same name as the first.
        for (int run = 0; run < 2; run++)
            Replay(files, new ContinSave("plain", ValvinexImage.FileType.Png, false, true));
        // The fourth constructor argument drops the numbers, so both runs write the same file
        // name.
        Assert.Single(Directory.GetFiles(images, "plain*"));
        // A frame that cannot be saved, as a folder that is not empty holds its name, is
        // reported as status.
        string taken = Directory.CreateDirectory(Path.Combine(images, "busyR.fts")).FullName;
        // The file inside keeps the folder from being empty, so the red plane's busyR.fts cannot
        // take its place.
        File.WriteAllText(Path.Combine(taken, "in"), "");
        var busy = new ContinSave("busy", ValvinexImage.FileType.Fits, true, true);
        string status = null;
        // Only the last status message is kept; the assert checks that it reports the save error.
        busy.OnStatus += s => status = s;
        Replay(files, busy);
        Assert.StartsWith("File save Error", status);
    }

    [Fact]
    public void TimeLapseAlternatesImagingAndWaitingAndRestartsTheOthers()
    {
        var list = new ArrayList();
        // The list given to TimeLaps is the one it is placed in, with AutoAdjust after it. This
        // lets time lapse reach the processors that follow it.
        var timeLapse = new TimeLaps(TimeSpan.FromMilliseconds(300), TimeSpan.FromMilliseconds(300), TimeSpan.FromMilliseconds(1000), list);
        var adjust = new AutoAdjust(new FileImager());
        list.Add(timeLapse);
        list.Add(adjust);
        int inits = 0;
        // Two "init" statuses are expected: one from the InitProcess call below, and one when time
        // lapse restarts the others for its second imaging period.
        adjust.OnStatus += s => { if (s == "init") inits++; };
        bool complete = false;
        timeLapse.OnProcessComplete += (s, e) => complete = true;
        Assert.Equal(0, timeLapse.InitProcess());
        Assert.Equal(0, adjust.InitProcess());

        var passed = new List<bool>();
        DateTime end = DateTime.Now.AddSeconds(1.5);
        while (DateTime.Now < end)
        {
            ValvinexImage frame = Pixels.Star(20, 20, 2);
            foreach (IImageProcessable processor in list)
            {
                processor.ProcessImage(ref frame, null);
                // A processor that sets the frame to null withholds it. Breaking here keeps later
                // processors from seeing a frame that was dropped.
                if (frame == null)
                    break;
            }
            passed.Add(frame != null);
            // Sampling every 30 ms gives roughly fifty samples over the 1.5 s loop, enough to see
            // each phase.
            Thread.Sleep(30);
        }
        // Frames pass, none while waiting, pass again in the second period, then none.
        string runs = string.Concat(passed.Select(p => p ? "I" : "w"));
        // The anchored pattern needs at least one passed frame in each imaging period and at least
        // one dropped frame after each.
        Assert.Matches("^I+w+I+w+$", runs);
        Assert.Equal(2, inits);
        Assert.True(complete);
        Assert.Equal(TimeLaps.state.end, timeLapse.CurState);
    }

    [Fact]
    public void AutoAdjustBringsTheDarkAndBrightLevelsIntoTheirBands()
    {
        DSI dsi = DsiImagerTests.Camera("ICX254AL");
        var adjust = new AutoAdjust(dsi);
        var done = new ManualResetEvent(false);
        adjust.OnProcessComplete += (s, e) => done.Set();
        Assert.Equal(0, adjust.InitProcess());
        dsi.TheImageProcessorList = new ArrayList { adjust };
        dsi.BeginImaging(true);
        // Waits up to 60 s for AutoAdjust to report that it is done.
        Assert.True(done.WaitOne(60000));
        ValvinexImage last = adjust.LastImage;
        dsi.AbortImaging();
        dsi.TheImageProcessorList = null;
        var histogram = new Histogram();
        histogram.ProcessImage(ref last, null);
        // The darkest occupied histogram slot must fall between 5000 and 5000·1.414.
        Assert.InRange(histogram.MinMonoTableValue, 5000, 5000 * 1.414);
        // The brightest level must reach 70% of 65535. The one exception is when exposure has
        // risen to 1 s or more.
        Assert.True(histogram.MaxMonoTableValue >= 65535 * 0.7 || adjust.Exposure >= 1.0);
        // AutoAdjust must leave its final offset and exposure set on the camera.
        Assert.Equal(adjust.Offset, dsi.Offset);
        Assert.Equal(adjust.Exposure, dsi.ExposureTime);
        dsi.ExposureTime = 0.001;
        dsi.Offset = 0.5;
        dsi.Dispose();
    }
}
