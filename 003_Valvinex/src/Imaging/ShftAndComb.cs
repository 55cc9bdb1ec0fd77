using System;
using System.Drawing;
using System.Drawing.Imaging;
using Valvinex.Imager;
using System.Windows.Forms;
using Win32;

namespace Valvinex.Imaging
{
    /// <summary>
    /// Stacks frames onto the first accepted frame, shifting each by its centroid offset from the
    /// reference position, and drops frames whose focus value is below the quality threshold.
    /// </summary>
    public class ShftAndComb : IImageProcessable, IDisposable, ITrackRegion
    {
        private RedisplayImageHandler OnRedisplayImage;
        private ProcessingCompleteHandler OnProcessEnd;
        private Imager.AImager.StatusHandler OnStatusUpdate;
        private int settle = 5;

        private ValvinexImage combineImage;
        private ValvinexImage displayImage;

        private bool track; //Should Center be updated each instance?
        public string Name;

        private double quality;
        public bool comb;
        private int settleCnt;
        private Focus ImageQuality;

        //Region of Interest
        protected ROI roi;
        //Initial reference point based on centroid
        protected double refX;
        protected double refY;

        protected Centroid centroid;

        protected int dX, dY;  //difference between current image and reference frame

        private int imageCount;
        private bool evalOnly;
        private double dT;
        private double iQual;
        private double hiDt;
        private double loDt;
        private int totalImages;

        //This indicates that the initial reference spot is a dark spot, not a bright
        //spot on a dark background.  A dark spot has a Negative PDF example 0,65535,0,65535
        private bool darkSpot;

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

        public event Imager.AImager.StatusHandler OnStatus
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add { OnStatusUpdate += value; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove { OnStatusUpdate -= value; }
        }

        public bool Track
        {
            get { return (track); }
            set { track = value; }
        }

        // Clean up 
        public void Dispose()
        {
            // Clean up Dibs
            if (combineImage != null) combineImage.Dispose();
            combineImage = null;
            if (displayImage != null) displayImage.Dispose();
            displayImage = null;
        }

        public override string ToString()
        {
            if (Name != null)
                return (Name);
            else
                return (base.ToString());
        }
        public ValvinexImage LastImage { get { return (displayImage); } }

        /// <summary>
        /// Stored as a fraction 0..1 but exposed as a percent, so setting 50 stores 0.5. Zero turns
        /// off the quality reject test.
        /// </summary>
        public double Quality
        {
            get { return (quality * 100); }
            set { quality = value / 100; }
        }

        public int SettleCnt
        {
            get { return settleCnt; }
        }

        public int Settle
        {
            get { return settle; }
            set { settle = value; }
        }

        public ShftAndComb()
        {
            track = true;
            roi = null;
            quality = 0.5;
            ImageQuality = new Focus();
            evalOnly = false;
            InitProcess();
        }
        public ShftAndComb(ROI r)
        {
            track = true;
            roi = r;
            quality = 0.5;
            ImageQuality = new Focus();
            evalOnly = false;
            InitProcess();
        }

        public ROI Roi
        {
            get { return (roi); }
            set { roi = value; }
        }

        public Centroid Cent
        {
            get { return (centroid); }
            set { centroid = value; }
        }
        /// Initialize the Image processing for the centroids.

        public int InitProcess()
        {
            imageCount = 0;		// no images yet
            // Settling restarts on each init, so the focus range is learnt again for each run.
            settleCnt = settle;
            totalImages = 0;
            return (0);
        }

        public int ImageCount
        {
            get { return (imageCount); }
        }

        public bool EvalOnly
        {
            get { return (evalOnly); }
            set { evalOnly = value; }
        }
        /// <summary>
        /// Image Processor calls this routine for each image.
        /// </summary>
        /// <param name="image">Current Image to process</param>
        /// <param name="roiNotUsed">roi not used, the object's own roi is used</param>

        public void ProcessImage(ref ValvinexImage image, ROI roiNotUsed)
        {
            if (image == null)
                return;

            //Processing initial image
            //The first image is the base images and everything is added to it.
            if (imageCount == 0)
            {
                // Buffers are reused while frame size is unchanged; a size change reallocates both
                // so the shift maths stays inside the image.
                if (combineImage == null
                    || combineImage.Width != image.Width || combineImage.Height != image.Height)
                {
                    // The running sum is this object's own; the display image may still be held
                    // by the caller and is left to the collector.
                    if (combineImage != null)
                        combineImage.Dispose();
                    combineImage = new ValvinexImage(image.Width, image.Height, image.Width);
                    combineImage.HiStretch = image.HiStretch;
                    combineImage.LoStretch = image.LoStretch;

                    displayImage = new ValvinexImage(image.Width, image.Height, image.Width);
                    displayImage.HiStretch = image.HiStretch;
                    displayImage.LoStretch = image.LoStretch;
                    displayImage.Gamma = image.Gamma;
                }

                //if we are tracking find the real centroid
                if (roi != null)
                {
                    // Without Cent a centroid is made here, as calculateShift does.
                    if (centroid == null)
                        centroid = new Centroid { Inverse = darkSpot };
                    centroid.ProcessImage(ref image, roi);
                    refX = centroid.XCentroid;
                    refY = centroid.YCentroid;
                }

                combineImage.math(ValvinexImage.mathType.Copy, image, 0, 0);
                displayImage.math(ValvinexImage.mathType.Copy, image, 0, 0);
                combineImage.theStats = image.theStats;
                displayImage.theStats = image.theStats;
                // The caller's reference is replaced by the internal display buffer, so later
                // processes see the stack, not the raw frame.
                image = displayImage;

                imageCount = 1;
                combineImage.theStats.numStacked = imageCount;

                if (OnStatusUpdate != null) OnStatusUpdate("Initial image created");

                // The first frame is run through calculateShift only to seed the focus range; its
                // result is ignored and it is always stacked.
                calculateShift(image, out dX, out dY);
                return;
            }

            if (calculateShift(image, out dX, out dY))
            {
                combineImage.theStats.numStacked = imageCount;
                if (comb)
                {
                    // Comb mode adds the frame and rebuilds the stack's luminance from its
                    // colour planes.
                    combineImage.math(ValvinexImage.mathType.Add, image, dX, dY);
                    combineImage.math(ValvinexImage.mathType.Comb, 0);
                }
                else
                    combineImage.math(ValvinexImage.mathType.Add, image, dX, dY);
                // Display is the running sum divided by the count, so after 4 frames it shows
                // their average while combineImage keeps the raw sum.
                imageCount++;
                combineImage.theStats = image.theStats;
                // Create Display image
                displayImage.theStats = image.theStats;
                combineImage.theStats.numStacked = displayImage.theStats.numStacked = imageCount;
                displayImage.math(ValvinexImage.mathType.Copy, combineImage, 0, 0);
                displayImage.math(ValvinexImage.mathType.Div, imageCount);
                displayImage.HiStretch = image.HiStretch;
                displayImage.LoStretch = image.LoStretch;
                displayImage.Gamma = image.Gamma;


                if (OnStatusUpdate != null) OnStatusUpdate((iQual * 100).ToString("0") + "% " +
                        imageCount.ToString() + " Added");
                // In eval only mode the raw frame passes on unchanged, but it is still added to
                // the stack.
                if (!evalOnly) image = displayImage;
            }
            else // image isn't used
            {
                if (OnStatusUpdate != null) OnStatusUpdate((iQual * 100).ToString("0") + "% " +
                        imageCount.ToString() + " Skipped");
                image = null;
            }

        }
        public int IQual
        {
            get { return ((int)(iQual * 100)); }
        }
        /// <summary>
        /// Calculate Offset of imaqe relative to the base image in this process.
        /// </summary>
        /// <param name="image">Image to calulate position of</param>
        /// <param name="x">x offset relative to original frame</param>
        /// <param name="y">y offset relative to original frame</param>
        /// <returns>boolen, true if the image is usable</returns>

        protected virtual bool calculateShift(ValvinexImage image, out int x, out int y)
        {
            totalImages++;

            // Atempt tracking if we have a Centroid or a roi.
            if (roi != null || centroid != null)
            {
                if (centroid == null)
                    centroid = new Centroid { Inverse = darkSpot };

                if (roi != null)
                    centroid.ProcessImage(ref image, roi);

                // Offset is the reference minus the current centroid, truncated toward zero, so a
                // drift of 2.7 pixels shifts by 2.
                x = (int)(refX - centroid.XCentroid);
                y = (int)(refY - centroid.YCentroid);
                // Moving the roi to the new centroid keeps the star inside it as it drifts between
                // frames.
                if (track && roi != null)
                    roi.MoveTo((int)centroid.XCentroid, (int)centroid.YCentroid);
            }
            else
            {
                x = 0; y = 0;
            }
            ImageQuality.ProcessImage(ref image, roi);
            dT = ImageQuality.FocusValue;

            // The very first frame only starts the focus range and is never accepted by this test.
            if (totalImages == 1)
            {
                loDt = hiDt = dT;
                return false;
            }
            if (settleCnt > 0)
            {
                settleCnt--;
                if (dT < loDt) loDt = dT;
                if (dT > hiDt) hiDt = dT;

                // Short exposures wait out the full settle count to build the range; exposures of
                // a second or more are judged after one settle frame.
                if (settleCnt > 0 && image.theStats.Exposure < 1.0)  // Allow 1 frame for <1 sec
                    return false;
            }
            // Quality is this frame's focus value scaled into the observed range, so lo 100, hi
            // 200 and dT 175 give 0.75.
            iQual = (dT - loDt) / (hiDt - loDt);
            if (iQual < 0.01) iQual = 0.01;		// show 1% as 0

            // If increment is very small, try to reset range on no selects
            if ((hiDt - loDt) < (hiDt * 0.10))
            {
                if (dT < loDt) loDt = dT;
                if (dT > hiDt) hiDt = dT;
                if ((hiDt - loDt) < (hiDt * 0.10))
                    return (true);
            }

            else if (settleCnt == 0 && image.theStats.Exposure >= 1.0
                    && ((hiDt - loDt) > (hiDt * 0.5)))
            {
                // Start High again, assume this was a scope Jiggle
                settleCnt = settle;
                totalImages = 0;
                return (true);
            }
            if(quality != 0 && iQual < quality)
                return(false);
            return (true);
        }
        public bool DarkSpot
        {
            get { return darkSpot; }
            set
            {
                darkSpot = value;
                if (centroid != null) centroid.Inverse = darkSpot;
            }
        }
    }
}
