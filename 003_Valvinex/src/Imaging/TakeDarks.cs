/*
 * Takes averaged dark frames over a range of exposure times, one frame per ProcessImage call.
 * InitProcess must run first: it sets the imager to timed exposure at FirstExp with gain 1,
 * remembers the prior exposure, creates the dark directory and may clear old dark files.
 * ProcessImage then runs a state machine. ExposureSettle copies the first frame into
 * currDarkFrame. Acquire adds later frames until NumPerExp are stacked, divides, saves the mean
 * and steps the exposure with ExposureInc. Once past LastExp it restores the exposure, raises
 * OnProcessComplete with the last dark frame and goes Idle, where further images are ignored.
 */
using System;
using System.IO;

namespace Valvinex.Imaging
{
    public class TakeDarks : IImageProcessable
    {

        /// <summary>
        /// Backing delegates for the events below, whose accessors are Synchronized on this
        /// instance.
        /// </summary>
        private RedisplayImageHandler OnRedisplayEvent;
        private ProcessingCompleteHandler OnProcessCompleteEvent;
        private Valvinex.Imager.AImager.StatusHandler OnStatusEvent;

        public string Name;
        private Histogram histo;
        public Valvinex.Imager.AImager Imager;
        enum states {findOffset, ExposureSettle, Acquire, Done, Idle};
        private double firstExp;
        private double lastExp;
        public int NumPerExp;
        private bool deleteExisting;

        private double currExp;

        private double restoreExp;
 
        private int currNum;
        private int settleCount;
        /// <summary>
        /// Steps exposures by a factor of 2 to the power 0.5 once the constructors set IncVal.
        /// </summary>
        private ExposureInc expInc;

        private DateTime lastTime;

        /// <summary>
        /// Current step of the state machine; InitProcess starts it at ExposureSettle, and Idle has
        /// no case in ProcessImage.
        /// </summary>
        private states currState;
        private ValvinexImage currDarkFrame;
        private UserSettings userSettings;
        
        private double saveRed;
        private double saveBlue;


        private double oFact;//offset reduction factor.
         
        #region events
        
        public event RedisplayImageHandler OnRedisplay
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add { OnRedisplayEvent += value; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove { OnRedisplayEvent -= value; }
        }
        public event ProcessingCompleteHandler OnProcessComplete
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add { OnProcessCompleteEvent += value; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove { OnProcessCompleteEvent -= value; }
        }

        public event Valvinex.Imager.AImager.StatusHandler OnStatus
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add { OnStatusEvent += value; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove { OnStatusEvent -= value; }
        }

        #endregion 

        #region Attributes

        #region Members
        public override string ToString()
        {
            if (Name != null)
                return Name;
            else 
                return base.ToString();
        }

        /// <summary>
        /// Between saves this is the running sum of the frames taken so far, not their mean; after
        /// the final save it is the last averaged dark.
        /// </summary>
        public ValvinexImage LastImage
        {
            get
            {
                return currDarkFrame;
            }
        }


        public string ImagerName = "";


        #endregion

        public TakeDarks(Valvinex.Imager.AImager im, double First, double Last, int Num)
        {
            expInc = new ExposureInc();
            expInc.IncVal = .5;
            histo = new Histogram();
            Imager = im;
            FirstExp = First;
            LastExp = Last;
            NumPerExp = Num;
        }

        /// <summary>
        /// Defaults to exposures from 1 to 30, with 5 frames averaged at each.
        /// </summary>
        public TakeDarks( Valvinex.Imager.AImager im)
        {
            expInc = new ExposureInc();
            expInc.IncVal = .5;
            histo = new Histogram();
            Imager = im;
            FirstExp = 1.0;
            LastExp = 30;
            NumPerExp = 5;
        }


        public double FirstExp
        {
            get { return firstExp; }
            set { firstExp = value; }
        }

        public double LastExp
        {
            get { return lastExp; }
            set { lastExp = value; }
        }


        public bool DeleteExisting
        {
            get { return deleteExisting; }
            set { deleteExisting = value; }
        }
        #endregion

        #region IImageProcessable Members
        public int InitProcess()
        {
            // Each start creates a new UserSettings, whose DarkDir holds the saved files.
            userSettings = new UserSettings();

            currExp = FirstExp;
            currNum = 0;
            settleCount = 0;
            currState = states.ExposureSettle;
            oFact = 1.0;
            Imager.ExposureSetting = Valvinex.Imager.AImager.ExposureType.Timed;
            // Saved before it is overwritten, so that Acquire can restore it when the last
            // exposure is done.
            restoreExp = Imager.ExposureTime;
            Imager.ExposureTime = FirstExp;
            Imager.Gain = 1;
            lastTime = DateTime.Now; 
            if (OnStatusEvent != null)
                OnStatusEvent(String.Format("Dark Frame :1"));

            if (!Directory.Exists(userSettings.DarkDir))
            {
                Directory.CreateDirectory(userSettings.DarkDir);
            }

            if (deleteExisting)
            {
                DirectoryInfo di = new DirectoryInfo(userSettings.DarkDir);
                // The pattern matches every name genFileName builds for this imager, whatever the
                // exposure, temperature or binning.
                string srchStr = String.Format("{0}Dark*{1}", ImagerName, ValvinexImage.FileTypeExt(ValvinexImage.FileType.Fits3P));
                FileInfo[] fiArr = di.GetFiles(srchStr);
                foreach (FileInfo fi in fiArr)
                {
                    File.Delete(fi.FullName);
                }
            }

            lastTime = DateTime.Now;
            histo.InitProcess();
            
            return 0;

        }

        public void ProcessImage(ref ValvinexImage image, ROI roi)
        {
            switch(currState)
            {
                // Restores the exposure and both colour scales, then waits in ExposureSettle for
                // the next frame.
                case states.findOffset: //find black off set.
                    // get offset
                    Imager.ExposureTime = currExp;
                    Imager.RedGreenScl = saveRed;//restore from am offset find.
                    Imager.BlueGreenScl = saveBlue;
                    currState = states.ExposureSettle;
                    lastTime = DateTime.Now; 
                    if (OnStatusEvent != null)
                        OnStatusEvent(String.Format("Dark Frame :1"));
            
                    break;
    
                case states.ExposureSettle:
                    if (settleCount > 0)
                        settleCount--;

                    Imager.ExposureTime = currExp;

                    // The frame arriving now is the first of the stack, so it is copied rather
                    // than added.
                    currNum = 1; //image will be the first file.
            
                    // The buffer is reallocated only when it is missing or a different size; the
                    // copy below overwrites it either way.
                    if (currDarkFrame == null || currDarkFrame.Width != image.Width || currDarkFrame.Height != image.Height)
                        currDarkFrame = new ValvinexImage(image.Width, image.Height, image.Width);
            
                    currDarkFrame.math(ValvinexImage.mathType.Copy, image, 0, 0);
                    currDarkFrame.MaxIntensity = image.MaxIntensity;

                    currState = states.Acquire;
                    if (OnStatusEvent != null)
                        OnStatusEvent(String.Format("Dark Frame :" + (currNum + 1).ToString()));
                    // With NumPerExp of 1 the single frame is already complete, so control jumps
                    // straight to the save in Acquire.
                    if (currNum != NumPerExp)
                        break;
                    //have to check num next time through because of offset
                    goto case states.Acquire;
            
                case states.Acquire:
                    // Each pass adds one frame; once the count reaches NumPerExp, the loop repeats
                    // so that the stack is averaged and saved in the same call. A NumPerExp below
                    // 1 never equals currNum, so nothing is saved.
                    do
                    {
                        if (currNum == NumPerExp)
                        {
                            // Dividing the sum by the frame count gives the mean dark frame.
                            currDarkFrame.math(ValvinexImage.mathType.Div, currNum, false);
                            // Stats come from the newest frame, with numStacked set to the number
                            // of frames averaged.
                            currDarkFrame.theStats = image.theStats;

                        
                            currDarkFrame.theStats.numStacked = currNum;
                            string fName = genFileName();

                            //  Look don't confuse the mono display binary with raw binary
                            currDarkFrame.SaveToFile(fName, ValvinexImage.FileType.FitsRaw, false);

                            if (OnStatusEvent != null)
                                OnStatusEvent(String.Format("Saving :{0}", Path.GetFileName(fName)));

                            double currExpInc = expInc.incExp(currExp);
                            // The next exposure is used only if it is no more than half a step
                            // past LastExp and actually differs from the current one; this also
                            // ends the run once incExp is held at MaxExp. With the defaults the
                            // exposures are 1, 1.41, 2, 2.83, 4, 5.66, 8, 11.31, 15, 21.21 and 30.
                            // The step after 30 is 42.43, which is past 30 + 12.43 / 2 = 36.21, so
                            // the run ends.
                            if (currExpInc <= lastExp + ((expInc.incExp(lastExp) - lastExp) / 2) && currExpInc != currExp)
                            {
                                Imager.ExposureTime = currExp = currExpInc;

                                if (OnStatusEvent != null)
                                    OnStatusEvent(String.Format("Exposure :" + currExp.ToString("F2")));

                                // A new buffer for the next exposure; ExposureSettle copies the
                                // next frame into it.
                                currDarkFrame = new ValvinexImage(image.Width, image.Height, image.Width);


                                currNum = 0;
                                settleCount = 0;
                                currState = states.ExposureSettle;
                                return;
                            }
                            // Puts back the exposure that InitProcess saved.
                            Imager.ExposureTime = restoreExp;
                            if (OnStatusEvent != null)
                                OnStatusEvent(String.Format("Dark Frames Done"));

                            //Display the last image before return (this taken dark );

                            if (OnProcessCompleteEvent != null)
                                OnProcessCompleteEvent(this, new Valvinex.Imager.ImageEventArgs(currDarkFrame));

                            currState = states.Idle;

                            return;
                        }

                        // Later frames are summed into the buffer; the division happens at save
                        // time.
                        currDarkFrame.math(ValvinexImage.mathType.Add, image, 0, 0, true);
                        currNum++;
                    }
                    while (currNum == NumPerExp);
                    if (OnStatusEvent != null)
                        OnStatusEvent(String.Format("Dark Frame :" + (currNum + 1).ToString()));
                    break;
            }
        }
        #endregion

        private string genFileName()
        {
            // When CCDTemp equals -99, the temperature is left out of the name.
            if (Imager.CCDTemp == -99)
            {
                return Path.Combine(userSettings.DarkDir, string.Format("{0}Dark{1}{2}", ImagerName, 
                    currExp.ToString("0000.0_"),  ValvinexImage.FileTypeExt(ValvinexImage.FileType.Fits3P)));
            }

            // Example: ImagerName Cam, exposure 2.83 and CCDTemp -10 give CamDark0002.8_-010.0_
            // plus the extension; with 2 x 2 binning, BX2BY2 goes before the extension.
            if (Imager.Binning.X == 1 && Imager.Binning.Y == 1)
            {
                return Path.Combine(userSettings.DarkDir, string.Format("{0}Dark{1}{2}{3}", ImagerName,
                    currExp.ToString("0000.0_"), Imager.CCDTemp.ToString("000.0_"),
                    ValvinexImage.FileTypeExt(ValvinexImage.FileType.Fits3P)));
            }
            return Path.Combine(userSettings.DarkDir, string.Format("{0}Dark{1}{2}BX{3}BY{4}{5}", ImagerName,  currExp.ToString("0000.0_"),
                 Imager.CCDTemp.ToString("000.0_"), Imager.Binning.X.ToString(), Imager.Binning.Y.ToString(),
                 ValvinexImage.FileTypeExt(ValvinexImage.FileType.Fits3P)));
        }

        private void sendStatus(string stat)
        {
            if (OnStatusEvent != null)
                OnStatusEvent(stat);
        }

    }
}
