/*
 * Drives the application's modal dialogs with no user present and checks what they show.
 * DialogCloser polls the open forms from a pool-thread timer every 300 ms and, for each visible
 * modal form, queues a close onto that form's own thread, noting the form in Closed. The tests
 * show LightPrompt and PassFail directly. They then run a photon transfer measurement on the
 * camera, which must raise two light prompts and a passing PassFail in turn. The gain and read
 * noise it finds are read back from its text file and from the camera.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using Valvinex.Imager;
using Valvinex.Imaging;
using Xunit;

/// <summary>Closes the modal dialogs that come up, from a timer, and notes them.</summary>
sealed class DialogCloser : IDisposable
{
    /// <summary>
    /// Written by the queued delegates on the dialogs' thread and read by the test after ShowDialog
    /// returns, so additions are made under a lock on the list.
    /// </summary>
    public readonly List<Form> Closed = new List<Form>();
    /// <summary>
    /// Kept so that Dispose can stop the polling; until then it keeps closing every modal dialog
    /// that appears.
    /// </summary>
    readonly System.Threading.Timer timer;

    public DialogCloser()
    {
        // The callback runs on a pool thread, so it touches each form only through BeginInvoke;
        // the first tick comes 300 ms after construction.
        timer = new System.Threading.Timer(_ =>
        {
            // A copy is taken because OpenForms changes while dialogs close.
            foreach (Form form in Application.OpenForms.Cast<Form>().ToArray())
                if (form.Modal && form.Visible && form.IsHandleCreated)
                    form.BeginInvoke((MethodInvoker)(() =>
                    {
                        // Two ticks can queue the same form before it closes; by the second run it
                        // is hidden, so it is noted only once.
                        if (!form.Visible)
                            return;
                        lock (Closed)
                            Closed.Add(form);
                        // On a modal form, setting DialogResult ends ShowDialog, which then
                        // returns OK.
                        form.DialogResult = DialogResult.OK;
                    }));
        }, null, 300, 300);
    }

    public void Dispose()
    {
        timer.Dispose();
    }
}

public class DialogTests : SettingsTest
{
    /// <summary>
    /// Single fails the test when no label, or more than one label, contains the text.
    /// </summary>
    static Label Message(Form dialog, string start) =>
        dialog.Controls.OfType<Label>().Single(l => l.Text.Contains(start));

    [Fact]
    public void LightPromptAndPassFailOpenAndClose()
    {
        using (var closer = new DialogCloser())
        {
            // ShowDialog blocks here until the closer's next tick closes the dialog.
            var on = new LightPrompt(true, "DSI1");
            Assert.Equal(DialogResult.OK, on.ShowDialog());
            Assert.Equal("DSI1", on.Text);
            Assert.NotNull(on.Icon);
            Assert.Equal(Color.Red, Message(on, "TURN LIGHT ON").ForeColor);
            var off = new LightPrompt(false, "DSI1");
            Assert.Equal(DialogResult.OK, off.ShowDialog());
            Assert.Equal(Color.Black, Message(off, "TURN LIGHT OFF").ForeColor);

            var bad = new PassFail(false, "Gain = 9 - FAIL", "DSI1");
            Assert.Equal(DialogResult.OK, bad.ShowDialog());
            Assert.Equal(Color.Red, Message(bad, "BAD").ForeColor);
            Assert.Equal("Gain = 9 - FAIL", Message(bad, "Gain").Text);
            // One entry for each of the three dialogs shown, so no dialog was closed twice.
            Assert.Equal(3, closer.Closed.Count);
        }
    }

    [Fact]
    public void PhotonTransferMeasuresTheCameraAndRecordsTheResult()
    {
        string images = TestEnv.Settings.ImageDir = TestEnv.Dir("ptc");
        DSI dsi = DsiImagerTests.Camera("ICX254AL");
        // The stand-in gives 2 electrons per ADU and 6 ADU, 12 electrons, of read noise at full
        // gain: limits around those pass.
        var ptc = new PhotonXfer(dsi, 0.5, 5, 1.9, 2.1, 13, -10, 10, false);
        var done = new ManualResetEvent(false);
        ptc.OnProcessComplete += (s, e) => done.Set();
        using (var closer = new DialogCloser())
        {
            // InitProcess returns only after the first light prompt has been shown and closed, so
            // by then exactly one dialog is recorded.
            Assert.Equal(0, ptc.InitProcess());
            Assert.IsType<LightPrompt>(Assert.Single(closer.Closed));
            // As a raw-image processor it sees every frame of the continuous run, and it signals
            // `done` through OnProcessComplete when it finishes.
            dsi.TheRawImageProcessorList = new ArrayList { ptc };
            dsi.BeginImaging(true);
            Assert.True(done.WaitOne(60000));
            dsi.AbortImaging();
            dsi.TheRawImageProcessorList = null;
            // The second light prompt and the result dialog both come during the run, in that
            // order.
            Assert.Equal(new[] { "LightPrompt", "LightPrompt", "PassFail" }, closer.Closed.Select(f => f.GetType().Name));
            Assert.Equal(Color.Green, Message(closer.Closed[2], "GOOD").ForeColor);
        }
        string line = File.ReadAllText(Path.Combine(images, "Photo Xfer.txt"));
        string[] fields = line.Split(',');
        // The results line holds each value in the field after its label, so IndexOf plus one
        // picks the value, e.g. the field after "Gain:".
        double gain = double.Parse(fields[Array.IndexOf(fields, "Gain:") + 1]);
        double noise = double.Parse(fields[Array.IndexOf(fields, "SigE:") + 1]);
        Assert.Equal(2.0, gain, 0.1);
        Assert.Equal(12, noise, 0.6);
        // The same results are also stored on the camera and read back as strings.
        Assert.Equal(gain, double.Parse(dsi.readPTCGain()), 0.01);
        Assert.Equal(noise, double.Parse(dsi.readPTCNoise()), 0.01);
        Assert.Contains("Chip,ICX254AL", line);
        Assert.Equal(10, Directory.GetFiles(images, "PT_*Flat?.fts").Length);
        // The exposure carries into the next imager through the user settings, so it is put back
        // short for the tests that follow.
        dsi.ExposureTime = 0.001;
        dsi.Dispose();
    }

    [Fact]
    public void PhotonTransferNeedsFiveExposures()
    {
        DSI dsi = DsiImagerTests.Camera("ICX254AL");
        // With four exposures InitProcess refuses to start and returns 1 rather than 0.
        Assert.Equal(1, new PhotonXfer(dsi, 0.5, 4, 1, 3, 20, -10, 10, false).InitProcess());
        dsi.Dispose();
    }
}
