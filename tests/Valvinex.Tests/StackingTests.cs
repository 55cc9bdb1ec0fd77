using System;
using System.Collections.Generic;
using System.Linq;
using Valvinex.Imaging;
using Xunit;

public class StackingTests
{
    static double Peak(ValvinexImage image) => Pixels.Plane(image.ImageData, image).Max();

    [Fact]
    public void ShiftAndAddStacksOnTheTrackedStarAndDropsBlurredFrames()
    {
        var roi = new ROI(10, 10, 40, 34, 64, 48);
        var stack = new ShftAndComb(roi) { Settle = 1, Quality = 50 };
        Assert.Equal(0, stack.InitProcess());
        var passed = new List<ValvinexImage>();
        // The star drifts two pixels right and one down a frame; the fourth frame is blurred.
        // Shifts are truncated toward zero, so the first frame's star sits a little short of
        // the pixel grid that the others keep.
        for (int i = 0; i < 5; i++)
        {
            double sigma = i == 3 ? 4 : 1.5, start = i == 0 ? -0.05 : 0;
            ValvinexImage frame = Pixels.Star(24 + 2 * i + start, 20 + i + start, sigma, peak: 45000 / (sigma * sigma));
            stack.ProcessImage(ref frame, null);
            passed.Add(frame);
        }
        Assert.Null(passed[3]);
        Assert.All(new[] { 0, 1, 2, 4 }, i => Assert.Same(stack.LastImage, passed[i]));
        Assert.Equal(4, stack.ImageCount);
        Assert.Equal(4, stack.LastImage.theStats.numStacked);
        // The average of the aligned frames keeps the star, as sharp, where the first frame had it.
        var centroid = new Centroid();
        ValvinexImage stacked = stack.LastImage;
        centroid.ProcessImage(ref stacked, new ROI(14, 10, 34, 30, 64, 48));
        Assert.Equal(24, centroid.XCentroid, 1);
        Assert.Equal(20, centroid.YCentroid, 1);
        Assert.InRange(Peak(stacked), 20500, 21000);
        // The region followed the star to its last position, (32, 24), to the pixel.
        Assert.InRange(roi.XCent, 31, 32);
        Assert.InRange(roi.YCent, 23, 24);
    }

    [Fact]
    public void CombModeAddsColourFramesAndRebuildsTheLuminance()
    {
        var stack = new ShftAndComb { Settle = 1, Quality = 0, comb = true };
        stack.InitProcess();
        ValvinexImage frame = null;
        for (int i = 0; i < 3; i++)
        {
            frame = Pixels.Star(30, 20, 1.5);
            frame.IsColor = true;
            Pixels.Fill(frame.ImageDataRed, frame, (x, y) => 300);
            Pixels.Fill(frame.ImageDataGreen, frame, (x, y) => 600);
            Pixels.Fill(frame.ImageDataBlue, frame, (x, y) => 900);
            stack.ProcessImage(ref frame, null);
        }
        Assert.Equal(3, stack.ImageCount);
        Assert.All(Pixels.Plane(frame.ImageData, frame), v => Assert.Equal(600, v, 6));
        Assert.All(Pixels.Plane(frame.ImageDataBlue, frame), v => Assert.Equal(900, v, 6));
    }

    class Tracker : IScopeTracking
    {
        public readonly List<(double, double)> Targets = new List<(double, double)>();
        public bool Tracking => true;
        public void SetTargetLocation(double x, double y) => Targets.Add((x, y));
        public double CurX => 0;
        public double CurY => 0;
        public double TargetX => 0;
        public double TargetY => 0;
        public double TargetDistance => 0;
        public string SelectedImagerName => "Cam";
    }

    [Fact]
    public void DrizzleCombinesFramesOnAFinerMosaicAndSteersToItsCorners()
    {
        var roi = new ROI(34, 20, 54, 40, 64, 48);
        var centroid = new Centroid();
        var tracker = new Tracker();
        var drizzle = new Drizzle { Scale = 0.5, MosaicScale = 1, PixFrac = 1, Quality = 0, Roi = roi, Cent = centroid, ScopeTrack = tracker };
        bool complete = false;
        drizzle.OnProcessComplete += (s, e) => complete = true;
        Assert.Equal(0, drizzle.InitProcess());
        for (int i = 0; i < 6; i++)
        {
            // The guide star in the region, moving a pixel right a frame, and a wide faint glow
            // at the top left, on a background that brightens a little a frame.
            ValvinexImage frame = Pixels.Star(44 + i, 30, 1.5);
            Pixels.Fill(frame.ImageData, frame, (x, y) => 1000 + 10 * i + 20000 * Math.Exp(-((x - 44 - i) * (x - 44 - i) + (y - 30) * (y - 30)) / 4.5) + 3000 * Math.Exp(-((x - 10) * (x - 10) + (y - 10) * (y - 10)) / 72));
            frame.theStats.camera = "DSI-Cam";
            drizzle.ProcessImage(ref frame, null);
            Assert.Same(drizzle.LastImage, frame);
        }
        ValvinexImage mosaic = drizzle.LastImage;
        Assert.Equal(128, mosaic.Width);
        Assert.Equal(96, mosaic.Height);
        Assert.Equal(6, drizzle.ImageCount);
        // The first centroid is the region's star, the reference that all frames are aligned on:
        // every frame's star lands on the same mosaic pixel, at twice its place in the frame,
        // which holds the mean of the six peaks (a quarter of the level, for a quarter pixel).
        // The frame covers the whole mosaic.
        double[] plane = Pixels.Plane(mosaic.ImageData, mosaic);
        Assert.Equal(60 * 128 + 88, Array.IndexOf(plane, plane.Max()));
        Assert.Equal(Enumerable.Range(0, 6).Average(i => 21000 + 10 * i) / 4, plane[60 * 128 + 88], 3);
        Assert.DoesNotContain(0.0, plane);
        // Four corners, one a frame, then completion.
        Assert.Equal(4, tracker.Targets.Count);
        Assert.Equal(tracker.Targets[0].Item1, tracker.Targets[1].Item1);
        Assert.Equal(tracker.Targets[1].Item2, tracker.Targets[2].Item2);
        Assert.Equal(tracker.Targets[2].Item1, tracker.Targets[3].Item1);
        Assert.Equal(tracker.Targets[3].Item2, tracker.Targets[0].Item2);
        Assert.True(complete);
    }

    [Fact]
    public void DrizzleWithoutARegionOrACentroidStacksFramesUnshifted()
    {
        var tracker = new Tracker();
        foreach (var drizzle in new[] { new Drizzle { Roi = new ROI(10, 5, 30, 25, 64, 48), ScopeTrack = tracker }, new Drizzle { Cent = new Centroid() } })
        {
            drizzle.Scale = 1;
            drizzle.MosaicScale = 1;
            drizzle.PixFrac = 1;
            drizzle.Quality = 0;
            Assert.Equal(0, drizzle.InitProcess());
            for (int i = 0; i < 2; i++)
            {
                ValvinexImage frame = Pixels.Star(20, 15, 1.5);
                frame.theStats.camera = "DSI-Cam";
                drizzle.ProcessImage(ref frame, null);
            }
            Assert.Equal(2, drizzle.ImageCount);
            double[] plane = Pixels.Plane(drizzle.LastImage.ImageData, drizzle.LastImage);
            Assert.Equal(15 * 64 + 20, Array.IndexOf(plane, plane.Max()));
        }
        // Tracking, but with no star to track, it steers nowhere.
        Assert.Empty(tracker.Targets);
    }
}
