/*
 * Exercises the DSI imager on the test camera. It covers identity held in the camera's EEPROM,
 * frame sizes and capture through both processor lists, and settings kept between imagers. It also
 * covers colour balance, binning and the control dialog. Camera is also used by the other test
 * classes. It opens device "0", and when the chip recorded there is not the one asked for, it
 * writes the new chip and opens the camera again. Because exposure, gain and offset persist from
 * one imager to the next, tests that change them set them back before disposing.
 */
using System;
using System.Collections;
using System.Linq;
using System.Windows.Forms;
using Valvinex.Imager;
using Valvinex.Imaging;
using Xunit;

public class DsiImagerTests : SettingsTest
{
    /// <summary>The DSI imager on the camera stand-in, with the given chip written to its EEPROM.</summary>
    public static DSI Camera(string ccd)
    {
        var dsi = new DSI();
        Assert.Equal(AImager.ErrorCode.NoError, dsi.InitImager("0"));
        // The chip is written to the EEPROM, then the imager is disposed and a fresh one
        // initialised, so the frame geometry follows the new chip.
        if (dsi.CCDNumber != ccd)
        {
            dsi.CCDNumber = ccd;
            dsi.Dispose();
            dsi = new DSI();
            Assert.Equal(AImager.ErrorCode.NoError, dsi.InitImager("0"));
        }
        return dsi;
    }

    [Fact]
    public void BlankCameraGetsASerialNumberAndTheDefaultChip()
    {
        var dsi = new DSI();
        Assert.Equal(new[] { "DSI1" }, dsi.ImagerList());
        Assert.Equal(AImager.ErrorCode.NoError, dsi.InitImager("0"));
        // All 128 EEPROM bytes from offset 0 are set to 0xFF, so the next open sees a blank
        // camera. It must then give it a serial number other than all ones or zero, the default
        // chip and the name "None".
        dsi.dsi.SetEepromData(Enumerable.Repeat((byte)0xFF, 128).ToArray(), 0);
        dsi.Dispose();

        dsi = new DSI();
        // The name from ImagerList is accepted in place of the index "0".
        Assert.Equal(AImager.ErrorCode.NoError, dsi.InitImager("DSI1"));
        Assert.NotEqual(ulong.MaxValue, dsi.SerialNum);
        Assert.NotEqual(0UL, dsi.SerialNum);
        Assert.Equal("ICX404AK", dsi.CCDNumber);
        Assert.Equal("None", dsi.Name);
        Assert.True(dsi.IsColor);
        Assert.False(dsi.binCapable);
        ulong serial = dsi.SerialNum;
        dsi.Name = "Guider";
        dsi.Dispose();

        // The serial number and name written at the last open are read back from the camera.
        dsi = new DSI();
        dsi.InitImager("0");
        Assert.Equal(serial, dsi.SerialNum);
        Assert.Equal("Guider", dsi.Name);
        Assert.Equal("105", dsi.Version);
        dsi.Dispose();
    }

    [Fact]
    public void TakesSingleAndContinuousFramesThroughItsProcessors()
    {
        var dsi = Camera("ICX404AK");
        var histogram = new Histogram();
        // A processor in the main list sees each finished frame, so its LastImage is the very
        // object the catcher received.
        dsi.TheImageProcessorList = new ArrayList { histogram };
        var frames = new ImageCatcher(dsi);

        Assert.Equal(AImager.ErrorCode.NoError, dsi.BeginImaging(false));
        Assert.True(frames.WaitFor(1));
        ImageCatcher.WaitIdle(dsi);
        ValvinexImage frame = frames.Images[0];
        // 508 sensor columns widened for the chip's non-square pixels, less 4, rounded up to 4.
        Assert.Equal(648, frame.Width);
        Assert.Equal(488, frame.Height);
        Assert.True(frame.IsColor);
        Assert.Same(frame, histogram.LastImage);
        // The stand-in's bias at offset 0.5 is 2000.
        Assert.InRange(histogram.Avg, 1900, 2100);
        // Its CCD reads 20 C, recorded with no handler on OnCCDTempChange.
        Assert.Equal(20, frame.theStats.temperature);
        Assert.Single(frames.Images);

        // Continuous capture keeps delivering frames until it is stopped, and Live stays true
        // meanwhile.
        dsi.BeginImaging(true);
        Assert.True(frames.WaitFor(4));
        Assert.True(dsi.Live);
        dsi.StopImaging();
        ImageCatcher.WaitIdle(dsi);
        // No frame may arrive in the 300 ms after StopImaging and idle.
        int count = frames.Images.Count;
        System.Threading.Thread.Sleep(300);
        Assert.Equal(count, frames.Images.Count);

        dsi.BeginImaging(true);
        Assert.True(frames.WaitFor(count + 1));
        // Abort leaves the imager idle at once, with no wait.
        Assert.Equal(AImager.ErrorCode.NoError, dsi.AbortImaging());
        Assert.Equal(AImager.ImagerStatusType.Idle, dsi.ImagerStatus);
        // Disconnected and initialised again, it opens the camera anew.
        dsi.disconnect();
        Assert.Equal(AImager.ErrorCode.NoError, dsi.InitImager("0"));
        count = frames.Images.Count;
        dsi.BeginImaging(false);
        Assert.True(frames.WaitFor(count + 1, 5));
        ImageCatcher.WaitIdle(dsi);

        // A time lapse in either list passes two frames, then waits an hour: the frames it drops
        // go no further.
        foreach (bool raw in new[] { true, false })
        {
            var lapse = new ArrayList { new TimeLaps(TimeSpan.Zero, TimeSpan.FromHours(1), TimeSpan.Zero, new ArrayList()) };
            // One list holds the time lapse and the other is cleared, so each pass tests one list
            // alone.
            dsi.TheRawImageProcessorList = raw ? lapse : null;
            dsi.TheImageProcessorList = raw ? null : lapse;
            count = frames.Images.Count;
            dsi.BeginImaging(true);
            Assert.True(frames.WaitFor(count + 2));
            System.Threading.Thread.Sleep(1000);
            dsi.StopImaging();
            ImageCatcher.WaitIdle(dsi);
            // Exactly two frames, though continuous capture ran for another second after them.
            Assert.Equal(count + 2, frames.Images.Count);
        }
        dsi.Dispose();
    }

    [Fact]
    public void ExposureGainAndOffsetAreKeptInTheUserSettings()
    {
        var dsi = Camera("ICX404AK");
        dsi.Gain = 0.25;
        dsi.Offset = 0.625;
        dsi.ExposureTime = 0.02;
        dsi.Dispose();
        // A new imager reads the saved gain, offset and exposure back.
        dsi = Camera("ICX404AK");
        Assert.Equal(0.25, dsi.Gain);
        Assert.Equal(0.625, dsi.Offset);
        Assert.Equal(0.02, dsi.ExposureTime);
        // A long saved exposure comes back as 1 s, so the first frame does not stall.
        dsi.ExposureTime = 30;
        dsi.Dispose();
        dsi = Camera("ICX404AK");
        Assert.Equal(1, dsi.ExposureTime);
        // Set back to the values the other tests expect, since they persist.
        dsi.ExposureTime = 0.001;
        dsi.Gain = 1;
        dsi.Offset = 0.5;
        dsi.Dispose();
    }

    [Fact]
    public void ColourBalanceIsTakenFromTheNextImage()
    {
        var dsi = Camera("ICX404AK");
        // Asked for before the first frame, the balance waits for it.
        dsi.RedGreenScl = 3;
        dsi.ColorBalNextImage = true;
        var frames = new ImageCatcher(dsi);
        bool balanced = false;
        dsi.OnColorBalChange += () => balanced = true;
        // The balance is asked for before imaging starts, so it is taken from the first frame.
        dsi.BeginImaging(true);
        Assert.True(frames.WaitFor(1));
        // Asked for again mid-run, so a second balance comes from a later frame before the run is
        // aborted.
        dsi.RedGreenScl = 3;
        dsi.ColorBalNextImage = true;
        Assert.True(frames.WaitFor(4));
        dsi.AbortImaging();
        Assert.True(balanced);
        // The synthetic sky is grey, so the balance comes out near one.
        Assert.InRange(dsi.RedGreenScl, 0.8, 1.25);
        Assert.InRange(dsi.BlueGreenScl, 0.8, 1.25);
        dsi.Dispose();
    }

    [Fact]
    public void BinsOnChipsThatCanAndNotOnOthers()
    {
        // This chip is monochrome and can bin, unlike the colour ICX404AK.
        var dsi = Camera("ICX098BL");
        Assert.True(dsi.binCapable);
        Assert.False(dsi.IsColor);
        var frames = new ImageCatcher(dsi);
        // Sets the mode, checks the binning followed it, then takes one frame and checks its size.
        void TakeFrame(Dsi.DsiExposureMode mode, uint binning, int width, int height)
        {
            dsi.ExpMode = mode;
            Assert.Equal(binning, dsi.Binning.X);
            dsi.BeginImaging(false);
            Assert.True(frames.WaitFor(frames.Images.Count + 1));
            ImageCatcher.WaitIdle(dsi);
            Assert.Equal(width, frames.Images.Last().Width);
            Assert.Equal(height, frames.Images.Last().Height);
        }
        // 2x2 binning halves the 640x492 normal frame to 320x246.
        TakeFrame(Dsi.DsiExposureMode.Binned, 2, 320, 246);
        TakeFrame(Dsi.DsiExposureMode.Normal, 1, 640, 492);
        dsi.Dispose();

        dsi = Camera("ICX404AK");
        Assert.False(dsi.binCapable);
        // On a chip that cannot bin, Binned mode leaves the binning at 1.
        dsi.ExpMode = Dsi.DsiExposureMode.Binned;
        Assert.Equal(1u, dsi.Binning.X);
        dsi.Dispose();
    }

    [Fact]
    public void ControlDialogShowsAndSetsTheImagersState()
    {
        var dsi = Camera("ICX098BL");
        dsi.Gain = 0.5;
        var owner = new Form();
        // The dialog is owned by the given form, which lets the test find it through OwnedForms.
        dsi.ControlDialog(owner);
        var dialog = Assert.IsType<DSIControlDialog>(Assert.Single(owner.OwnedForms));
        Assert.Equal(dsi.Name, dialog.Text);
        // With no label given, Field returns the status text, which names the chip.
        Assert.Contains("ICX098BL", Field(dialog, null).Text);
        var gain = (NumericUpDown)Field(dialog, "Gain");
        Assert.Equal(0.5m, gain.Value);
        Assert.True(Field(dialog, "Binning 2x2").Enabled);
        // Changing a control writes through to the imager straight away.
        gain.Value = 0.75m;
        Assert.Equal(0.75, dsi.Gain);
        ((CheckBox)Field(dialog, "Binning 2x2")).Checked = true;
        Assert.Equal(2u, dsi.Binning.X);
        // Closed by the user, the dialog is only hidden, and opens again.
        dialog.Close();
        Assert.False(dialog.Visible);
        dsi.ControlDialog(owner);
        Assert.True(dialog.Visible);
        // Reopening shows the same hidden dialog again rather than creating a second one.
        Assert.Single(owner.OwnedForms);
        owner.Dispose();
        // The dialog had switched binning on, so normal mode is restored before the imager is
        // disposed.
        dsi.ExpMode = Dsi.DsiExposureMode.Normal;
        dsi.Dispose();
    }

    /// <summary>The control beside a label in the dialog; with no label, the status text.</summary>
    static Control Field(Form dialog, string label)
    {
        // The dialog's first control is a table whose children run label, field, label, field; its
        // first child is the status text.
        Control table = dialog.Controls[0];
        if (label == null)
            return table.Controls[0];
        // The loop stops one short of the end so that i + 1 stays inside the table; a label that
        // is not found throws with its text.
        for (int i = 0; i < table.Controls.Count - 1; i++)
            if (table.Controls[i] is Label && table.Controls[i].Text == label)
                return table.Controls[i + 1];
        throw new ArgumentException(label);
    }
}

