using System;
using System.Drawing;
using System.Drawing.Imaging;
using Valvinex.Imager;
using System.IO;
using Win32;

namespace Valvinex.Imaging
{
    //
    /// Perform an Image processing sequence to convert camera gain to elecrons.
    // Algorithm is  based on the following principles
    // Var = (Avg * Gain) + CCDNoise
    // Avg = Average pixel value of an image
    // Var = Noise for an image
    // Gain = Scale factor.
    // 
    // Process.
    // 1. Adjust camera offset such that Avg offset is near 2000 ADU
    // 2. Take pairs of flat field images at increasing exposures.
    // 3. Take and Image and subtract it from the other each stored.
    // 4. Calculate linear regression Var=Avg*Gain+CCDNoise
    // 5. Slope of this line is K(ADU/Electrons).  CCDNoise is the Noise
    //    in ADU.
    //    CCDNoise(electrons) = CCDNoise(ADU) * K.  (Convert to electrons)
    // 6. All results to fle "Photo Xfer.txt" in UserSettings.ImageDir
    //    This file is a CSV File for spreadsheet analysis.

    public class PhotonXfer : IImageProcessable
    {
        /// <summary>
        /// States advance in declared order; Idle and any unknown state make ProcessImage do
        /// nothing.
        /// </summary>
        private enum states { ExposureSettle, FindOffset, GetFlats, ProcessFlats, ProcessPhotonXfer, Idle };

        //LastExp is exposure of last step. 
        //ExpCnt is number of steps
        //limits are Pass/Fail, H for HighGain, L for Low
        //Lin = Percent Linearity
        //Noise Noise at given temperature and linear region
        //  Gain = ADU/e.  Noise = Electrons
        public double LastExp;   //Exposure for last iteration
        public int ExpCnt;     //Number of Exposures to measue
        private double loGain, hiGain;
        private double hiNoise;
        private double loLin, hiLin;
        private bool tempSense;

        public Imager.AImager Imager;

        //Event Handlers
        private RedisplayImageHandler OnRedisplayImage;
        private ProcessingCompleteHandler OnProcessEnd;
        private Imager.AImager.StatusHandler OnStatusUpdate;

        //Current Exsposure, counters
        private double currExp;		//Current Exposure in seconds
        private int flatNum;		//Current Flat Exposure
        private int expNum;			//Current Flat Set (of 2)
        private ValvinexImage[] flatImage = new ValvinexImage[2];	//Current flats
        private double[] flat1Array, flat2Array, sdF1_F2;
        private double[] avF1_F2;
        //Linear Regression results

        private double[] MN;
        private double[] MN_Bias;
        private double[] SD;

        private double Gain;
        private double SigDN;
        private double SigE;
        private double Lin;


        //Photon transer steps
        private states currState;

        private double expInc;

        private LightPrompt lpOn;
        private LightPrompt lpOff;

        private bool hg;

        private double offset;
        private double targetOffset;
        private double oFact;

        Histogram histo;

        private UserSettings userSettings = new UserSettings();

        //Parameter 
        //LastExp  : Ending Exposure time in seconds.  will do N steps between
        //			 give a valid exposure time.
        //ExpCnt	: Number of exposures to do, (Steps)
        //pf_lim	: Pass/Fail limits for various chacteristics.
        public PhotonXfer(Imager.AImager im, double Last, int cnt,
            double p_loGain, double p_hiGain, double p_hiNoise,
            double p_loLin, double p_hiLin, bool temp)
        {
            ExpCnt = cnt;
            Imager = im;
            LastExp = Last;
            loGain = p_loGain;
            hiGain = p_hiGain;
            hiNoise = p_hiNoise;
            loLin = p_loLin;
            hiLin = p_hiLin;
            tempSense = temp;

            lpOn = new LightPrompt(true, Imager.Name);
            lpOff = new LightPrompt(false, Imager.Name);
        }

        //Event Handler add/remove accessors
        public event RedisplayImageHandler OnRedisplay
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add { OnRedisplayImage += value; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove { OnRedisplayImage -= value; }
        }

        public event ProcessingCompleteHandler OnProcessComplete
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add { OnProcessEnd += value; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove { OnProcessEnd -= value; }
        }

        public event AImager.StatusHandler OnStatus
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add { OnStatusUpdate += value; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove { OnStatusUpdate -= value; }
        }

        //----------------
        //InitProcess
        //Intialize Class variables.
        //----------------
        public int InitProcess()
        {

            // At least 5 exposure steps are required, and ExpCnt - 1 is used as a divisor below.
            if (Imager == null || ExpCnt < 5) return (1);
            // Make sure we have a temperature setting before we start
            if (tempSense && Imager.CCDTemp == -99)
            {
                new PassFail(false, "Temperature Sensor Bad", Imager.Name).ShowDialog();
                return (1);
            }
            //currExp starts at 1 second, or 1 ms for short last exposures.

            if (LastExp > 1)
            {
                // Steps run linearly from the start exposure to LastExp; LastExp 10 with 10 steps
                // gives 1 s, 2 s, up to 10 s.
                expInc = (LastExp - 1) / (ExpCnt - 1);
                currExp = 1;
            }
            else
            {
                // Below one second the start is 1 ms and the step is LastExp/(ExpCnt-1), so the
                // final exposure ends 1 ms above LastExp.
                expInc = (LastExp) / (ExpCnt - 1);
                currExp = 0.001;
            }
            Imager.ExposureTime = currExp;
            flatNum = 0;
            expNum = 0;
            //Next thing called after settling time is done.
            currState = states.ExposureSettle;

            flat1Array = new double[ExpCnt];
            flat2Array = new double[ExpCnt];
            sdF1_F2 = new double[ExpCnt];
            avF1_F2 = new double[ExpCnt];

            //Set gain to 1 and offset to low level to find valid offset.
            Imager.Gain = 1.0;
            Imager.Offset = 0.5;
            // hg selects the divisor used when stepping the offset below.
            if (!tempSense && Imager is Valvinex.Imager.DSI)
            {
                ((Valvinex.Imager.DSI)Imager).HighGain = false;
                hg = false;
            }
            else
                hg = true;


            if (histo == null)
                histo = new Histogram();
            oFact = 0.01;

            // Make sure Light Box is turned off
            lpOff.ShowDialog();

            return (0);
        }

        //--------
        //ProcessImage
        // Perform a Import, from ImageProcess class.
        // First the offset is adjusted, then pairs of flats are taken at increasing
        // exposures.  After processing of flat1, flat2, we store their averages and the
        // noise of their difference.  When expCnt sets are done the Linear fit is
        // calculated and the Pass/Fail report is shown.
        //-------
        public void ProcessImage(ref ValvinexImage image, ROI roi)
        {
            string gainStat;
            string NoiseStat;
            string LinStat;
            ValvinexImage.plainType pt;

            switch (currState)
            {
                //Initial State do nothing
                default:
                    return;


                //get images, skip first as the scope get him ready for changes to exposure etc
                case states.ExposureSettle:
                    // The first frame after a change of exposure is discarded and only moves the
                    // state on: to the offset search at the start, to the next pair afterwards.
                    currState = expNum == 0 ? states.FindOffset : states.GetFlats;
                    //No images on settle
                    break;
                case states.FindOffset:
                    histo.ProcessImage(ref image, null);
                    offset = Imager.Offset;
                    targetOffset = 2000;
                    // Offset is adjusted until the histogram minimum lies between 1000 and
                    // 2000*1.5 ADU, or until the step factor has run down or the offset reaches
                    // zero.
                    if ((histo.MinMonoTableValue < targetOffset / 2 ||
                        histo.MinMonoTableValue > (targetOffset * 1.5))
                        && offset != 0 && oFact > 0.005)
                    {
                        // The step is proportional to the error and shrinks by 0.001 each
                        // adjustment, so the offset converges instead of oscillating.
                        offset += (targetOffset - histo.MinMonoTableValue) / (hg ? 1200 : 600) * oFact;
                        if (oFact > 0.005 && histo.MinMonoTableValue != 0)
                            oFact -= 0.001;
                        if (offset < 0) offset = 0;
                        Imager.Offset = offset;
                        if (OnStatusUpdate != null)
                            OnStatusUpdate("Adj offset:" + offset.ToString("F3"));
                    }
                    else
                    {
                        currState = states.GetFlats;
                        if (OnStatusUpdate != null)
                            OnStatusUpdate(string.Format("Flat{0} @{1} Sec", flatNum + 1,
                                currExp.ToString("F3")));
                    }
                    break;
                //Get the 2 Flat iamges, one at a time, and store them.
                case states.GetFlats:
                    if (flatImage[0] == null)
                    {
                        flatImage[0] = new ValvinexImage(image.Width, image.Height, image.Width);
                        flatImage[1] = new ValvinexImage(image.Width, image.Height, image.Width);
                    }
                    flatImage[flatNum].math(ValvinexImage.mathType.Copy, image, 0, 0);
                    flatImage[flatNum].MaxIntensity = image.MaxIntensity;
                    // The exposure is in the file name, so pairs at different exposures do not
                    // overwrite each other.
                    flatImage[flatNum].SaveToFile(Path.Combine(userSettings.ImageDir, "PT_" + currExp.ToString("00.00") +
                        "Flat" + (flatNum + 1) + ".fts"),
                        ValvinexImage.FileType.FitsRaw, false);
                    flatNum++;
                    if (flatNum == 2)
                    {
                        currState = states.ProcessFlats;
                        goto case states.ProcessFlats;
                    }
                    else if (OnStatusUpdate != null)
                        OnStatusUpdate(String.Format("Flat{0} @{1} Sec", flatNum + 1,
                            currExp.ToString("F3")));

                    break;

                //Process the two stored flats, then raise the exposure time
                //and collect another set.
                case states.ProcessFlats:
                    // The light box prompt appears while processing the first pair; that first
                    // pair is therefore taken with the light off and acts as the bias point for
                    // MN_Bias.
                    if (expNum == 0)
                        lpOn.ShowDialog();
                    //Image1 min-max, image2 
                    if (flatImage[0].hasRaw())
                        pt = ValvinexImage.plainType.raw;
                    else
                        pt = ValvinexImage.plainType.luminance;
                    flat1Array[expNum] = flatImage[0].calc(ValvinexImage.calcType.avg, pt);
                    flat2Array[expNum] = flatImage[1].calc(ValvinexImage.calcType.avg, pt);

                    // Subtracting the two flats of one exposure removes fixed-pattern structure,
                    // leaving shot and read noise in the difference.
                    flatImage[0].math(ValvinexImage.mathType.Sub, flatImage[1], 0, 0);
                    if (pt == ValvinexImage.plainType.raw)
                        flatImage[0].SaveToFile(Path.Combine(userSettings.ImageDir, "PT_" + currExp.ToString("00.00")
                            + "Flat1-2.fts"),
                            ValvinexImage.FileType.FitsRaw, false);
                    else
                        flatImage[0].SaveToFile(Path.Combine(userSettings.ImageDir, "PT_" + currExp.ToString("00.00")
                            + "Flat1-2.fts"),
                            ValvinexImage.FileType.Fits, false);
                    // Taken after the subtraction, so this is the deviation of the difference
                    // image, not of either flat. calc counts only non-negative samples, so the
                    // difference is first raised above zero, which leaves its deviation as it is.
                    flatImage[0].math(ValvinexImage.mathType.Add, 65536);
                    sdF1_F2[expNum] = flatImage[0].calc(ValvinexImage.calcType.sd, pt);
                    flatNum = 0;
                    expNum++;
                    if (expNum == ExpCnt)
                    {
                        currState = states.ProcessPhotonXfer;
                        goto case states.ProcessPhotonXfer;
                    }
                    else
                    {
                        // The exposure is raised only after a full pair is processed, so both
                        // flats of a pair share one exposure.
                        currExp += expInc;
                        Imager.ExposureTime = currExp;
                        currState = states.ExposureSettle;
                        if (OnStatusUpdate != null)
                            OnStatusUpdate(String.Format("Flat{0} @{1} Sec", flatNum + 1,
                                currExp.ToString("F3")));
                    }
                    break;
                case states.ProcessPhotonXfer:
                    //Do lin analysis and dialog report.
                    //Setup X (Flat 1+Flat2)/2-Flat1
                    //		  Y  Sf1-f2)^2/2 Note f1-f2 has sub processing reducing noise by another SCRT(2)
                    //Calc linest for slope for whole line, and n-1 line for Lin.

                    MN = new double[ExpCnt];
                    MN_Bias = new double[ExpCnt];

                    SD = new double[ExpCnt];

                    for (int i = 0; i < ExpCnt; i++)
                    {
                        //Y and X values, 
                        MN[i] = (flat1Array[i] + flat2Array[i]) / 2.0;
                        MN_Bias[i] = MN[i] - MN[0];
                        // The difference of two frames doubles the variance, so squaring the
                        // deviation and halving it gives the variance of one frame.
                        SD[i] = Math.Pow(sdF1_F2[i], 2.0) / 2.0;
                    }
                    // Arguments are passed as (Y, X), so this fits mean above bias against
                    // per-frame variance; the regression skips index 0, the bias pair.
                    Gain = Linest(MN_Bias, SD, 1, ExpCnt);
                    // Read noise in ADU comes from the dark pair, divided by the square root of 2
                    // for the same difference-image reason.
                    SigDN = sdF1_F2[0] / Math.Sqrt(2.0);
                    SigE = Gain * SigDN;
                    // Linearity is the percent change in slope when the highest exposure is left
                    // out; a gain of 2.0 dropping to 1.9 gives 5%.
                    Lin = (Gain - Linest(MN_Bias, SD, 1, ExpCnt - 1)) / Gain
                        * 100;

                    bool pass = true;
                    if (Gain >= loGain && Gain <= hiGain)
                        gainStat = "PASS";
                    else
                    {
                        gainStat = "FAIL";
                        pass = false;
                    }

                    // Above 25 C the noise limit rises by 2.1 per degree; a temperature of -99 is
                    // treated as no reading and uses 25.
                    if (SigE <= hiNoise +
                        ((Imager.CCDTemp != -99 && Imager.CCDTemp > 25 ? Imager.CCDTemp : 25) - 25) * 2.1)
                        NoiseStat = "PASS";
                    else
                    {
                        NoiseStat = "FAIL";
                        pass = false;
                    }

                    if (Lin <= hiLin && Lin >= loLin)
                        LinStat = "PASS";
                    else
                    {
                        LinStat = "FAIL";
                        pass = false;
                    }
                    //save for analysis:Gain vs Temperature
                    string lin = "F1:";
                    for (int i = 0; i < ExpCnt; i++)
                        lin += String.Format(",{0}", flat1Array[i].ToString("F4"));
                    lin += ",F2:";
                    for (int i = 0; i < ExpCnt; i++)
                        lin += String.Format(",{0}", flat2Array[i].ToString("F4"));
                    lin += ",SD";
                    for (int i = 0; i < ExpCnt; i++)
                        lin += String.Format(",{0}", sdF1_F2[i].ToString("F4"));
                    lin += String.Format(",Gain:,{0},{1},SigDN:,{2},SigE:,{3},{4},Lin:,{5},{6}",
                        Gain.ToString("F2"), gainStat, SigDN.ToString("F2"),
                        SigE.ToString("F4"), NoiseStat, Lin.ToString("F1"),
                        LinStat);
                    lin += String.Format(",SN,{0},Temp,{1},Chip,{2},Exp,{3},{4}", Imager.SerialNum.ToString("X"),
                        Imager.CCDTemp.ToString("F1"), Imager.CCDNumber, LastExp.ToString("F2"),
                        DateTime.Now.ToString("g"));
                    lin += "\r\n";
                    // Each run appends one CSV line so results from repeated tests and
                    // temperatures build up in one file.
                    using (FileStream s = File.Open(Path.Combine(userSettings.ImageDir, "Photo Xfer.txt"),
                        System.IO.FileMode.Append, System.IO.FileAccess.Write, System.IO.FileShare.Read))
                    {
                        Byte[] B = new System.Text.UTF8Encoding(true).GetBytes(lin);
                        s.Write(B, 0, B.Length);
                    }
                    if (Imager is Valvinex.Imager.DSI)
                    {
                        Valvinex.Imager.DSI dsi = (Valvinex.Imager.DSI)Imager;
                        dsi.writePTCGain(Gain);
                        dsi.writePTCNoise(SigE);
                        dsi.writePTCTemp(Imager.CCDTemp);
                    }

                    //Generate Dialog Report.
                    new PassFail(pass, string.Format("Gain   = {0} - {1}\nNoise  = {2} - {3}\nLinear = {4} - {5}\n\n{6}",
                        Gain.ToString("F2"), gainStat, SigE.ToString("F2"),
                        NoiseStat, Lin.ToString("F1"), LinStat, Imager.Name),
                        Imager.Name).ShowDialog();

                    if (OnProcessEnd != null)
                        OnProcessEnd(this, null);
                    currState = states.Idle;
                    break;
            }
        }

        /// <summary>
        /// Linear Regression for X,Y values.
        /// </summary>
        /// <param name="Y">Dependent Values</param>
        /// <param name="X">Independent Values</param>
        /// <returns>Slope of Line of best fit (Least Sqauers)</returns>
        //calcualte Slope based on linear Regression.
        private double Linest(double[] Y, double[] X)
        {
            return Linest(Y, X, 0, Y.Length);
        }
        private double Linest(double[] Y, double[] X, int start, int end)
        {
            double AvgX = 0, AvgY = 0, Nom = 0, Den = 0;

            if (end > Y.Length)
                end = Y.Length;

            for (int i = start; i < end; i++)
            {
                AvgX += X[i]; AvgY += Y[i];
            }
            // Fitting fewer than two points divides by zero and the result is not a number.
            AvgX /= end - start; AvgY /= end - start;
            for (int i = start; i < end; i++)
            {
                Nom += (X[i] - AvgX) * (Y[i] - AvgY);
                Den += Math.Pow(X[i] - AvgX, 2.0);
            }
            return Nom / Den;
        }

        public ValvinexImage LastImage { get { return (null); } }
    }
}
