/*
 * Unit tests for single-frame processors, each called directly through ProcessImage with an
 * optional region: Stats, Histogram, Centroid and its moving region, Focus, KernelFilter. The file
 * also covers ExposureInc's stepping and ValvinexImageCollection's keyed storage. Frames are
 * written and read back through the Pixels helpers, so expected figures are computed from the same
 * arrays the processors read. Some processor objects are reused across calls, which tests how they
 * treat a new region or accumulate figures.
 */
using System;
using System.Collections;
using System.Linq;
using Valvinex.Imaging;
using Xunit;

public class ProcessorTests
{
    /// <summary>
    /// Values rise by 1521 per pixel in row-major order. Index x + 8y runs from 0 to 31, so pixels
    /// span 100 to 100 + 1521·31 = 47251.
    /// </summary>
    static ValvinexImage Ramp()
    {
        var image = new ValvinexImage(8, 4, 8);
        image.MaxIntensity = 65535;
        Pixels.Fill(image.ImageData, image, (x, y) => 100 + 1521 * (x + 8 * y));
        return image;
    }

    [Fact]
    public void StatsOfAFrameAndOfARegion()
    {
        var image = Ramp();
        double[] all = Pixels.Plane(image.ImageData, image);
        var stats = new Stats();
        Assert.Equal(0, stats.InitProcess());
        stats.ProcessImage(ref image, null);
        Assert.Equal(100, stats.MinValue);
        Assert.Equal(47251, stats.MaxValue);
        Assert.Equal(all.Average(), stats.Avg, 6);
        // The divisor 31 is n − 1 for the 32 pixels, so Stats reports the sample deviation.
        Assert.Equal(Math.Sqrt(all.Sum(v => Math.Pow(v - all.Average(), 2)) / 31), stats.StdDev, 6);

        // The expected region takes x in [2, 6) and y in [1, 3), so XMax and YMax are exclusive;
        // the last two arguments are the 8×4 frame size. Its 8 pixels run from index 10 (15310) to
        // index 21 (32041).
        var roi = new ROI(2, 1, 6, 3, 8, 4);
        double[] region = Enumerable.Range(0, 32).Where(i => i % 8 >= 2 && i % 8 < 6 && i / 8 >= 1 && i / 8 < 3).Select(i => all[i]).ToArray();
        stats.ProcessImage(ref image, roi);
        Assert.Equal((int)region.Min(), stats.MinValue);
        Assert.Equal((int)region.Max(), stats.MaxValue);
        Assert.Equal(region.Average(), stats.Avg, 6);
        // Stats keeps the very ROI object it was handed, not a copy.
        Assert.Same(roi, stats.LastROI);

        // Byte-swapped pixels are read swapped for every figure: 0x0100 and 0x0200 are 1 and 2.
        var swapped = new ValvinexImage(4, 1, 4) { ByteSwap = true };
        Pixels.Fill(swapped.ImageData, swapped, (x, y) => 256 * (1 + x % 2));
        stats.ProcessImage(ref swapped, null);
        Assert.Equal(1, stats.MinValue);
        Assert.Equal(2, stats.MaxValue);
        Assert.Equal(1.5, stats.Avg, 9);
        // Read as 1, 2, 1, 2, the mean is 1.5. The squared deviations add to 1, and 1/(4 − 1)
        // gives the 1/3 under the root.
        Assert.Equal(Math.Sqrt(1.0 / 3), stats.StdDev, 9);
    }

    [Fact]
    public void HistogramTableExtremesMeanAndDeviation()
    {
        var image = new ValvinexImage(4, 2, 4);
        // A maximum of 255 gives a table of 256 slots, one per level.
        image.MaxIntensity = 255;
        double[] values = { 3, 3, 5, 7.9, -4, 300, 5, 5 };
        System.Runtime.InteropServices.Marshal.Copy(values, 0, image.ImageData, 8);
        var histogram = new Histogram();
        histogram.ProcessImage(ref image, null);
        Assert.Equal(256, histogram.MonoTable.Length);
        // Fractions truncate, negatives count as 0 and values above the maximum are left out.
        Assert.Equal(1, histogram.MonoTable[0]);
        Assert.Equal(2, histogram.MonoTable[3]);
        Assert.Equal(3, histogram.MonoTable[5]);
        Assert.Equal(1, histogram.MonoTable[7]);
        Assert.Equal(7, histogram.MonoTable.Sum());
        // MaxSlotValue is the largest count in any slot: three pixels at 5.
        Assert.Equal(3, histogram.MaxSlotValue);
        // Min and max here are the lowest and highest occupied slots, 0 (from −4) and 7 (from
        // 7.9).
        Assert.Equal(0, histogram.MinMonoTableValue);
        Assert.Equal(7, histogram.MaxMonoTableValue);
        double[] counted = { 0, 3, 3, 5, 5, 5, 7 };
        Assert.Equal(counted.Average(), histogram.Avg, 9);
        // This divides by n = 7, the population deviation, unlike the n − 1 in Stats.
        Assert.Equal(Math.Sqrt(counted.Sum(v => Math.Pow(v - counted.Average(), 2)) / 7), histogram.StdDev, 9);
    }

    [Fact]
    public void CentroidFindsTheStarInItsRegionAndTheRegionFollowsIt()
    {
        var roi = new ROI(10, 5, 30, 25, 64, 48);
        var centroid = new Centroid();
        var image = Pixels.Star(20.3, 15.6, 2);
        centroid.ProcessImage(ref image, roi);
        Assert.Equal(20.3, centroid.XCentroid, 1);
        Assert.Equal(15.6, centroid.YCentroid, 1);
        Assert.InRange(centroid.Quality, 20, 40);

        // MoveTo takes the truncated centroid (20, 15) as the new centre and keeps the region 20
        // pixels wide and tall.
        roi.MoveTo((int)centroid.XCentroid, (int)centroid.YCentroid);
        Assert.Equal(20, roi.XCent);
        Assert.Equal(15, roi.YCent);
        // A second star outside the region is not seen.
        image = Pixels.Star(23.6, 18.2, 2);
        // The second, brighter star at (55, 40) lies outside the region, which spans 10–30 by 5–25
        // after the move.
        Pixels.Fill(image.ImageData, image, (x, y) => 1000 + 20000 * Math.Exp(-((x - 23.6) * (x - 23.6) + (y - 18.2) * (y - 18.2)) / 8) + 30000 * Math.Exp(-((x - 55) * (x - 55) + (y - 40) * (y - 40)) / 8));
        centroid.ProcessImage(ref image, roi);
        Assert.Equal(23.6, centroid.XCentroid, 1);
        Assert.Equal(18.2, centroid.YCentroid, 1);
        // The same frame in the same region moved round the other star gives that star.
        roi.MoveTo(55, 40);
        centroid.ProcessImage(ref image, roi);
        Assert.Equal(55, centroid.XCentroid, 1);
        Assert.Equal(40, centroid.YCentroid, 1);
        // The same frame in a new region round the first star gives that star again.
        centroid.ProcessImage(ref image, new ROI(14, 8, 34, 28, 64, 48));
        Assert.Equal(23.6, centroid.XCentroid, 1);
        Assert.Equal(18.2, centroid.YCentroid, 1);
        // Near the edge the region keeps its size inside the frame.
        roi.MoveTo(3, 46);
        // Centred on (3, 46), a 20-pixel region would span −7 to 13 and 36 to 56; it is pushed
        // back to 0–20 and 28–48.
        Assert.Equal(new[] { 0, 20, 28, 48 }, new[] { roi.XMin, roi.XMax, roi.YMin, roi.YMax });
        // A region from a larger frame gives way to the whole frame, where every pixel counts.
        image = Pixels.Star(33.2, 12.6, 2);
        // This region's own frame is 128×96, not the image's 64×48. It also lies wholly away from
        // the star.
        centroid.ProcessImage(ref image, new ROI(40, 30, 90, 60, 128, 96));
        Assert.Equal(33.2, centroid.XCentroid, 1);
        Assert.Equal(12.6, centroid.YCentroid, 1);
    }

    [Fact]
    public void FocusFigureRisesAsTheStarSharpens()
    {
        var focus = new Focus();
        var figures = new double[3];
        int i = 0;
        foreach (double sigma in new[] { 3.0, 1.8, 0.9 })
        {
            // The same light, in a smaller spot.
            var image = Pixels.Star(25, 20, sigma, peak: 18000 / (sigma * sigma));
            focus.ProcessImage(ref image, null);
            figures[i++] = focus.FocusValue;
        }
        Assert.True(figures[0] < figures[1] && figures[1] < figures[2], string.Join(" ", figures));
        // AvgFocusValue averages every figure this Focus instance has produced, so it accumulates
        // across calls.
        Assert.Equal(figures.Average(), focus.AvgFocusValue, 9);
    }

    [Theory]
    [InlineData(KernelFilter.filterType.EdgeEnhanceHard, 8200, 100)]
    [InlineData(KernelFilter.filterType.EdgeEnhanceMed, 4600, 100)]
    [InlineData(KernelFilter.filterType.EdgeEnhanceLow, 4600, 100)]
    [InlineData(KernelFilter.filterType.EdgesOnly, 7200, 0)]
    public void KernelFilterAppliesItsKernelAfterTheDelay(KernelFilter.filterType type, double peak, double flat)
    {
        var filter = new KernelFilter(type, 3);
        filter.InitProcess();
        var image = new ValvinexImage(8, 8, 8);
        Pixels.Fill(image.ImageData, image, (x, y) => x == 4 && y == 4 ? 1000 : 100);
        ValvinexImage frame = image;
        // The first call hands back the input frame untouched; only the second call returns a new,
        // filtered image.
        filter.ProcessImage(ref frame, null);
        Assert.Same(image, frame);
        filter.ProcessImage(ref frame, null);
        Assert.NotSame(image, frame);
        double[] result = Pixels.Plane(frame.ImageData, frame);
        Assert.Equal(peak, result[4 + 8 * 4]);
        // At (1, 1) every neighbour is 100. An enhance kernel leaves 100 and edges only gives 0,
        // as weights summing to one or to zero would.
        Assert.Equal(flat, result[1 + 8 * 1]);
        // The corner pixel keeps its 100 under every kernel, even edges only, so the frame's
        // border is not filtered.
        Assert.Equal(100, result[0]);
    }

    [Fact]
    public void KernelFilterWithoutAFilterPassesTheFrameOn()
    {
        var filter = new KernelFilter(KernelFilter.filterType.NoFilter, 0);
        filter.InitProcess();
        var image = Ramp();
        ValvinexImage frame = image;
        filter.ProcessImage(ref frame, null);
        // With no filter, even the first call passes the same frame through.
        Assert.Same(image, frame);
        Assert.Equal("No Filter", filter.ToString());
    }

    [Fact]
    public void ExposureStepsUpAndDownBetweenItsLimits()
    {
        var inc = new ExposureInc();
        // By default one step multiplies or divides the exposure by √2.
        Assert.Equal(Math.Sqrt(2), inc.incExp(1), 9);
        Assert.Equal(1, inc.decExp(Math.Sqrt(2)), 9);
        // Steps near a reference value land on it.
        Assert.Equal(15, inc.incExp(10));
        Assert.Equal(60, inc.decExp(80));
        Assert.Equal(3600, inc.incExp(3000));
        Assert.Equal(0.0001, inc.decExp(0.00012));
        // A reference value above the maximum is not stepped to.
        inc.MaxExp = 800;
        // From 700 a step would go past 800, and it stops at the maximum.
        Assert.Equal(800, inc.incExp(700));
        inc.IncVal = 1;
        // With IncVal set to 1, a step from 2 doubles to 4, and IncVal reads back as it was set.
        Assert.Equal(4, inc.incExp(2), 9);
        Assert.Equal(1, inc.IncVal, 9);
    }

    [Fact]
    public void ImageCollectionHoldsImagesByName()
    {
        var images = new ValvinexImageCollection();
        ValvinexImage light = Ramp(), dark = Ramp(), flat = Ramp();
        images.Add("light", light);
        // Adding an existing key neither throws nor replaces the value; the first image stays.
        images.Add("light", dark);
        images["dark"] = dark;
        Assert.Same(light, images["light"]);
        Assert.Same(dark, images["dark"]);
        // A missing key reads as null rather than throwing.
        Assert.Null(images["flat"]);
        images["light"] = flat;
        Assert.Same(flat, images["light"]);
        // Key order is not fixed, so the keys are sorted before comparing.
        Assert.Equal(new[] { "dark", "light" }, images.Keys.Cast<string>().OrderBy(k => k));
        images.Remove("dark");
        // Removing an absent key does not throw.
        images.Remove("dark");
        Assert.False(images.Contains("dark"));
        Assert.Equal(1, images.Count);
        // Through IDictionary, a value that is not an image or a key that is not a string throws
        // ArgumentException.
        Assert.Throws<ArgumentException>(() => ((IDictionary)images).Add("text", "not an image"));
        Assert.Throws<ArgumentException>(() => ((IDictionary)images).Add(7, light));
    }
}
