/*
 * Round-trip tests of ValvinexImage files. Every FileType is saved and loaded again, both mono and
 * colour. Further tests cover unsigned 16-bit FITS, FITS header keywords and reopening a file into
 * an existing image. They also cover a four-plane FITS cube written byte by byte and a bitmap
 * whose rows need padding. TestImage gives every pixel a distinct level, so a shifted or swapped
 * pixel shows. AssertPlane compares two planes, flattened by Pixels.Plane, by their largest
 * difference against a tolerance set by how lossy the format is.
 */
using System;
using System.Collections;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using Valvinex.Imager;
using Valvinex.Imaging;
using Xunit;

public class ImageFilesTests : SettingsTest
{
    /// <summary>A 12x6 image with a different level at every pixel, mono or colour.</summary>
    static ValvinexImage TestImage(bool colour)
    {
        var image = new ValvinexImage(12, 6, 12);
        image.MaxIntensity = 255;
        // The levels run from 10 at (0,0) to 10 + 33 + 150 = 193 at (11,5), inside the 0 to 255
        // range.
        Pixels.Fill(image.ImageData, image, (x, y) => 10 + 3 * x + 30 * y);
        if (colour)
        {
            image.IsColor = true;
            // Red falls from 200 to 150 down the rows; green runs from 20 to 185 and blue from 100
            // to 180.
            Pixels.Fill(image.ImageDataRed, image, (x, y) => 200 - 10 * y);
            Pixels.Fill(image.ImageDataGreen, image, (x, y) => 20 + 15 * x);
            Pixels.Fill(image.ImageDataBlue, image, (x, y) => 100 + 5 * x + 5 * y);
            // Comb runs after the colour planes are filled, and the luminance plane compared in
            // the tests is read after it.
            image.math(ValvinexImage.mathType.Comb, 0);
        }
        image.LoStretch = 0;
        image.HiStretch = 255;
        return image;
    }

    static void AssertPlane(double[] expected, double[] actual, double tolerance, string what)
    {
        Assert.Equal(expected.Length, actual.Length);
        // The lengths are checked first, so Zip pairs every pixel; the worst absolute difference
        // is reported in the failure message.
        double worst = expected.Zip(actual, (e, a) => Math.Abs(e - a)).Max();
        Assert.True(worst <= tolerance, what + ": off by " + worst);
    }

    [Theory]
    [InlineData(false)]
    [InlineData(true)]
    public void SavesAndLoadsEveryFileType(bool colour)
    {
        string dir = TestEnv.Dir(colour ? "colour-files" : "mono-files");
        ValvinexImage image = TestImage(colour);
        double[] lum = Pixels.Plane(image.ImageData, image);
        double[][] rgb = colour ? new[] { Pixels.Plane(image.ImageDataRed, image), Pixels.Plane(image.ImageDataGreen, image), Pixels.Plane(image.ImageDataBlue, image) } : null;

        foreach (ValvinexImage.FileType type in Enum.GetValues(typeof(ValvinexImage.FileType)))
        {
            string file = Path.Combine(dir, "shot" + ValvinexImage.FileTypeExt(type));
            Assert.Equal(0, image.SaveToFile(file, type));
            // Every FITS variant shares the .fts extension, so this check catches them all.
            bool fits = ValvinexImage.FileTypeExt(type) == ".fts";
            // Fits and FitsInt save a colour image as one file a channel plus luminance.
            bool split = colour && (type == ValvinexImage.FileType.Fits || type == ValvinexImage.FileType.FitsInt);
            var loaded = new ValvinexImage(split ? Path.Combine(dir, "shotL.fts") : file);
            Assert.True(loaded.isValid, type + " " + loaded.errorMessage);
            Assert.Equal(image.Width, loaded.Width);
            Assert.Equal(image.Height, loaded.Height);
            // Bitmap files come back in colour; JPEG and GIF keep the levels only roughly.
            double tolerance = type == ValvinexImage.FileType.Jpeg ? 24 : type == ValvinexImage.FileType.Gif ? 40 : fits ? 0 : 1;
            // Bitmap files always load in colour; a FITS file loads in colour only for a colour
            // image that was not split, such as the three-plane cube.
            Assert.Equal(!fits || (colour && !split), loaded.IsColor);
            if (!fits || colour && !split)
            {
                if (colour)
                {
                    AssertPlane(rgb[0], Pixels.Plane(loaded.ImageDataRed, loaded), tolerance, type + " red");
                    AssertPlane(rgb[1], Pixels.Plane(loaded.ImageDataGreen, loaded), tolerance, type + " green");
                    AssertPlane(rgb[2], Pixels.Plane(loaded.ImageDataBlue, loaded), tolerance, type + " blue");
                }
                else
                    AssertPlane(lum, Pixels.Plane(loaded.ImageDataRed, loaded), tolerance, type + " grey");
            }
            // The luminance plane is allowed one level more than the channels.
            AssertPlane(lum, Pixels.Plane(loaded.ImageData, loaded), tolerance + 1, type + " luminance");
            if (split)
                foreach (string channel in new[] { "R", "G", "B" })
                    AssertPlane(rgb["RGB".IndexOf(channel)], Pixels.Plane(new ValvinexImage(Path.Combine(dir, "shot" + channel + ".fts")).ImageData, loaded), 0, type + " " + channel);
        }
    }

    [Fact]
    public void SixteenBitFilesKeepTheWholeUnsignedRange()
    {
        var image = new ValvinexImage(8, 2, 8);
        // Levels reach 7 * 9000 + 535 = 63535, well above 32767, so signed 16-bit storage would
        // not hold them.
        Pixels.Fill(image.ImageData, image, (x, y) => x * 9000 + y * 535);
        string file = Path.Combine(TestEnv.Dir("int"), "wide.fts");
        // A save into a missing folder fails, and leaves the next save free to succeed.
        Assert.Equal(115, image.SaveToFile(Path.Combine(file, "missing", "wide.fts"), ValvinexImage.FileType.FitsInt));
        Assert.Equal(0, image.SaveToFile(file, ValvinexImage.FileType.FitsInt));
        var loaded = new ValvinexImage(file);
        AssertPlane(Pixels.Plane(image.ImageData, image), Pixels.Plane(loaded.ImageData, loaded), 0, "16-bit");
        // The highest stretch is the file's largest level, 63535.
        Assert.Equal(63535, loaded.HiStretch);
    }

    [Fact]
    public void LoadedFitsHeaderGivesObjectCentreAndKeywords()
    {
        // The object name in the settings goes into the header on save; it is cleared afterwards,
        // so the loaded name can only come from the file.
        TestEnv.Settings.ObjectName = "M42";
        var image = TestImage(false);
        image.theStats.Exposure = 2.5;
        string file = Path.Combine(TestEnv.Dir("header"), "m42.fts");
        Assert.Equal(0, image.SaveToFile(file, ValvinexImage.FileType.Fits));
        TestEnv.Settings.ObjectName = "";
        // The centre keywords are added to the saved file with the FITS library, and closing must
        // return 0 for them to be written.
        var fits = new Csfitsio();
        fits.CallFitsOpenFile(file, Csfitsio.ioMode.READWRITE);
        fits.CallFitsUpdateKey("CTRRA", "05 35 17.3", "centre right ascension");
        fits.CallFitsUpdateKey("CTRDEC", "-05 23 28", "centre declination");
        Assert.Equal(0, fits.CallFitsCloseFile());

        var loaded = new ValvinexImage(file);
        Assert.Equal("M42", loaded.objectName().Trim());
        Assert.Equal("05 35 17.3", loaded.centerRightAscension().Trim());
        Assert.Equal("-05 23 28", loaded.centerDeclination().Trim());
        Assert.StartsWith("EXPTIME =", loaded.cardFor("EXPTIME"));
        Assert.Equal(2.5, loaded.doubleFor("EXPTIME"));
        Assert.Equal(1, loaded.doubleFor("SNAPSHOT"));
        // A missing keyword gives an empty string rather than an error.
        Assert.Equal("", loaded.cardFor("NOSUCHKEY"));
        Assert.Contains("OBJECT  = 'M42", loaded.header());
        // A bitmap opened into the same image has no header.
        string png = Path.ChangeExtension(file, ".png");
        Assert.Equal(0, image.SaveToFile(png, ValvinexImage.FileType.Png));
        // Opening a bitmap into the image that held the FITS file drops the old header.
        Assert.True(loaded.Open(png));
        Assert.Equal("", loaded.objectName());
        Assert.Equal("", loaded.centerDeclination());
    }

    [Fact]
    public void MonoFitsOpenedAfterAColourOneOfTheSameSizeIsMono()
    {
        string dir = TestEnv.Dir("reopen");
        string cube = Path.Combine(dir, "cube.fts"), mono = Path.Combine(dir, "mono.fts");
        // Fits3P writes the colour image as one cube file rather than one file per channel.
        Assert.Equal(0, TestImage(true).SaveToFile(cube, ValvinexImage.FileType.Fits3P));
        var grey = TestImage(false);
        Assert.Equal(0, grey.SaveToFile(mono, ValvinexImage.FileType.Fits));
        var image = new ValvinexImage(cube);
        Assert.True(image.IsColor);
        // The same size as the cube, so only the file's own plane count can turn IsColor off.
        Assert.True(image.Open(mono));
        Assert.False(image.IsColor);
        AssertPlane(Pixels.Plane(grey.ImageData, grey), Pixels.Plane(image.ImageData, image), 0, "mono");
    }

    [Fact]
    public void FourthPlaneOfACubeIsItsLuminance()
    {
        // A cube of four 2x2 planes written by hand: each plane holds its number times ten.
        var header = new StringBuilder();
        // Each card is padded to 80 characters, and BITPIX -64 means 64-bit floats, here for 2 x 2
        // pixels in 4 planes.
        foreach (string card in new[] { "SIMPLE  =                    T", "BITPIX  =                  -64", "NAXIS   =                    3",
            "NAXIS1  =                    2", "NAXIS2  =                    2", "NAXIS3  =                    4", "END" })
            header.Append(card.PadRight(80));
        // One 2880-byte header block and one data block; the 16 values fill 128 bytes, and the
        // rest stays zero.
        byte[] bytes = new byte[2880 * 2];
        Encoding.ASCII.GetBytes(header.ToString().PadRight(2880)).CopyTo(bytes, 0);
        for (int i = 0; i < 16; i++)
        {
            // Value i is pixel i % 4 of plane i / 4 + 1: i = 13 gives 10 * 4 + 1 = 41.
            byte[] value = BitConverter.GetBytes((double)(10 * (i / 4 + 1) + i % 4));
            // FITS stores numbers big-endian, so the machine's little-endian bytes are reversed.
            Array.Reverse(value);
            value.CopyTo(bytes, 2880 + 8 * i);
        }
        string file = Path.Combine(TestEnv.Dir("cube4"), "four.fits");
        File.WriteAllBytes(file, bytes);
        var image = new ValvinexImage(file);
        // The cube loads as colour; its first plane goes to red and its fourth becomes the
        // luminance.
        Assert.True(image.IsColor);
        Assert.Equal(new double[] { 10, 11, 12, 13 }, Pixels.Plane(image.ImageDataRed, image));
        Assert.Equal(new double[] { 40, 41, 42, 43 }, Pixels.Plane(image.ImageData, image));
    }

    [Fact]
    public void BitmapOfAWidthThatIsNotAMultipleOfFourIsNotSkewed()
    {
        string file = Path.Combine(TestEnv.Dir("odd"), "odd.png");
        // Five 24-bit pixels make a 15-byte row, which a bitmap pads to 16, so reading rows
        // without the padding would shift each row by one byte more than the last.
        using (var source = new Bitmap(5, 3, PixelFormat.Format24bppRgb))
        {
            for (int x = 0; x < 5; x++)
                for (int y = 0; y < 3; y++)
                    source.SetPixel(x, y, Color.FromArgb(40 * x, 60 * y, 10 + 20 * x + 20 * y));
            source.Save(file, ImageFormat.Png);
        }
        var image = new ValvinexImage(file);
        // The displayed bitmap must match the source pixel for pixel, in all three channels.
        Bitmap shown = image.TheBitmap;
        for (int x = 0; x < 5; x++)
            for (int y = 0; y < 3; y++)
                Assert.Equal(Color.FromArgb(40 * x, 60 * y, 10 + 20 * x + 20 * y).ToArgb(), shown.GetPixel(x, y).ToArgb());
    }
}
