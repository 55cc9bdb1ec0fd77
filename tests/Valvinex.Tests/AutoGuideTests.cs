using System;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading;
using Valvinex.Imaging;
using Valvinex.ScopeConnect;
using Xunit;

public class AutoGuideTests : SettingsTest
{
    static AutoGuide Guider()
    {
        TestEnv.Settings.Com = 9;
        return new AutoGuide { TheScope = new Autostar { RemoteOn = true } };
    }

    [Theory]
    [InlineData("LX2001", "2.1b", true)]
    [InlineData("LX2001", "1.6e", false)]
    [InlineData("Autostar", "26Ea", false)]
    [InlineData("ETX", "1.0", false)]
    public void CheckTelescopeConnectsOnTheSettingsPortAndChecksTheFirmware(string product, string version, bool supported)
    {
        using (TelescopeStandIn.Serial("COM9", product, version))
        {
            AutoGuide guide = Guider();
            // The version is read the same where a comma separates decimals.
            CultureInfo culture = CultureInfo.CurrentCulture;
            CultureInfo.CurrentCulture = new CultureInfo("de-DE");
            try
            {
                Assert.Equal(supported, guide.CheckTelescope());
            }
            finally
            {
                CultureInfo.CurrentCulture = culture;
            }
            Assert.True(guide.TheScope.Connected);
            guide.TheScope.DisConnect();
        }
        Assert.False(new AutoGuide().CheckTelescope());
        Assert.False(Guider().CheckTelescope());
    }

    /// <summary>
    /// A star that the mount moves: west pulses move it left and north pulses down the frame, 10
    /// pixels for the guider's 1804 ms calibration pulse (15 pixels by its reckoning at 800 mm).
    /// Drawn in whole numbers, so that frames that differ only by a shift give equal sums.
    /// </summary>
    class Sky
    {
        public double X = 64, Y = 48;
        int seen;

        public ValvinexImage Frame()
        {
            var image = new ValvinexImage(128, 96, 128);
            image.MaxIntensity = 65535;
            Pixels.Fill(image.ImageData, image, (i, j) => Math.Round(1000 + 20000 * Math.Exp(-((i - X) * (i - X) + (j - Y) * (j - Y)) / 4.5)));
            return image;
        }

        public void Move(TelescopeStandIn scope)
        {
            string[] log = scope.Commands;
            foreach (Match m in log.Skip(seen).Select(l => Regex.Match(l, @"^:Mg([nsew])(\d+)#$")).Where(m => m.Success))
            {
                double step = int.Parse(m.Groups[2].Value) * 10.0 / 1804;
                switch (m.Groups[1].Value)
                {
                    case "w": X -= step; break;
                    case "e": X += step; break;
                    case "n": Y += step; break;
                    case "s": Y -= step; break;
                }
            }
            seen = log.Length;
        }
    }

    [Fact]
    public void CalibratesThenGuidesADriftingStarBack()
    {
        using (var scope = TelescopeStandIn.Serial("COM9", "Autostar", "30Ab"))
        {
            AutoGuide guide = Guider();
            guide.Roi = new ROI(48, 32, 80, 64, 128, 96);
            guide.Cent = new Centroid();
            Assert.Equal(1, guide.InitProcess());
            Assert.True(guide.CheckTelescope());
            var sky = new Sky();
            // Calibrated again after guiding has cut the longest correction below a second.
            for (int run = 0; run < 2; run++)
            {
                guide.Calibrated = false;
                Assert.Equal(0, guide.InitProcess());
                double worst = 0;
                for (int frame = 0; frame < 90; frame++)
                {
                    bool guiding = guide.CurState == AutoGuide.state.guide;
                    if (guiding)
                    {
                        // The sky drifts, and the guider must bring the star back.
                        sky.X += 0.3;
                        sky.Y += 0.2;
                    }
                    ValvinexImage image = sky.Frame();
                    guide.ProcessImage(ref image, null);
                    Thread.Sleep(60);
                    sky.Move(scope);
                    if (frame >= 60)
                        worst = Math.Max(worst, Math.Sqrt(Math.Pow(sky.X - guide.RefX, 2) + Math.Pow(sky.Y - guide.RefY, 2)));
                }
                Assert.True(guide.Calibrated);
                Assert.Equal(AutoGuide.state.guide, guide.CurState);
                // West moves the star left, the mirror of the frame's x, and north down it.
                Assert.True(guide.RevUD);
                Assert.InRange(worst, 0, 2);
            }
            guide.TheScope.DisConnect();
        }
    }
}
