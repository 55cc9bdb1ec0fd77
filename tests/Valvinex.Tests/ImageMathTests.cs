using System;
using System.Linq;
using System.Runtime.InteropServices;
using Valvinex.Imaging;
using Xunit;

public class ImageMathTests
{
    [Theory]
    [InlineData(ValvinexImage.mathType.ColorRGB, 100, 100)]
    [InlineData(ValvinexImage.mathType.ColorHoot, 100, 150)]
    public void ColourFromTheMosaicStopsAtTheRightEdge(ValvinexImage.mathType type, double red, double green)
    {
        // A flat mosaic but for a bright first column, which the last column of the row above
        // must not reach.
        var image = new ValvinexImage(8, 4, 8);
        image.IsColor = true;
        double[] raw = Enumerable.Range(0, 32).Select(i => i % 8 == 0 ? 10000.0 : 100.0).ToArray();
        Marshal.Copy(raw, 0, image.ImageDataRaw, raw.Length);
        image.math(type, 0);
        var reds = new double[32];
        var greens = new double[32];
        Marshal.Copy(image.ImageDataRed, reds, 0, 32);
        Marshal.Copy(image.ImageDataGreen, greens, 0, 32);
        for (int row = 0; row < 4; row++)
        {
            Assert.Equal(red, reds[row * 8 + 7]);
            Assert.Equal(green, greens[row * 8 + 7]);
        }
    }

    [Fact]
    public void NtscColourIsTheSameFromTheFirstCall()
    {
        // Smoothing reads only chroma already worked out in this call, so a second call on the
        // same frame gives the same colours; and every pixel gets one.
        var image = new ValvinexImage(16, 12, 16);
        image.IsColor = true;
        double[] raw = Enumerable.Range(0, 16 * 12).Select(i => 1000 + 300 * (i % 2) + 500 * (i / 16 % 2) + 10 * (i % 16) + 7.0 * (i / 16)).ToArray();
        Marshal.Copy(raw, 0, image.ImageDataRaw, raw.Length);
        var first = new double[raw.Length];
        var second = new double[raw.Length];
        image.math(ValvinexImage.mathType.ColorNTSC, 0);
        Marshal.Copy(image.ImageDataRed, first, 0, raw.Length);
        image.math(ValvinexImage.mathType.ColorNTSC, 0);
        Marshal.Copy(image.ImageDataRed, second, 0, raw.Length);
        Assert.Equal(first, second);
        Assert.DoesNotContain(0.0, first);
    }
}
