/*
 * Finds the intensity-weighted centre of an image region and keeps it in fields, along with a
 * threshold, the peak value and a quality figure, for the properties to read after ProcessImage
 * returns. ProcessImage does no work when the image checksum, the ROI reference and the ROI text
 * all match the previous call. Otherwise it makes two passes over the region. The first sums the
 * pixels to get their mean, which becomes the threshold, and records the peak. The second weights
 * each pixel by how far it lies above that threshold (below it when Inverse is set), clipped at
 * zero, and averages the coordinates by those weights.
 */
using System;

namespace Valvinex.Imaging
{
    public class Centroid : IImageProcessable
    {
        #region Members
        /// <summary>
        /// Backing delegates for the events below; their add and remove accessors are Synchronized,
        /// so they lock on this instance while the handler list changes.
        /// </summary>
        private RedisplayImageHandler OnRedisplayEvent;
        private ProcessingCompleteHandler OnProcessCompleteEvent;
        private Valvinex.Imager.AImager.StatusHandler OnStatusEvent;

        /// <summary>
        /// Image, ROI and ROI text from the last computed call; with lastCheckSum they decide
        /// whether the next call may return early.
        /// </summary>
        private ValvinexImage lastImage = null;
        private ROI lastROI = null;
        private string lastBounds = null;

        private int maxMonoTableValue = 0;
        private int minMonoTableValue = 0;
        private double xCentroid = 0;
        private double yCentroid = 0;
        private double threshold = 0;
        private int lastCheckSum = 0;
        
        /// <summary>
        /// Percentage of MaxIntensity by which the pixel at the truncated centroid differs from the
        /// threshold; 0 when no pixel carries weight.
        /// </summary>
        private int quality = 0;
        /// <summary>
        /// When true, pixels below the threshold carry the weight instead of pixels above it.
        /// </summary>
        private bool inverse = false;
        #endregion

        #region construct
        public Centroid()
        {
            inverse = false;

        }
        #endregion
        #region Events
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

        
        #region Members

        #region Properties

        public ValvinexImage LastImage
        {
            get { return lastImage; }
        }

        public ROI LastROI
        {
            get { return lastROI; }
        }
        public int MaxMonoTableValue
        {
            get { return maxMonoTableValue; }
        }
        public int MinMonoTableValue
        {
            get { return minMonoTableValue; }
        }
        public double XCentroid
        {
            get { return xCentroid; }
        }
        public double YCentroid
        {
            get { return yCentroid; }
        }

        public double Threshold
        {
            get { return threshold; }
        }
        #endregion
        #endregion

        #region IImageProcessable Members
        /// <summary>
        /// Has no setup to do; earlier results and the early-return state of ProcessImage are kept
        /// across calls.
        /// </summary>
        public int InitProcess()
        {
            return 0;
        }

        /// <summary>
        /// Reads ImageData as doubles laid out in rows of Pitch values, so pixel (x, y) sits at x +
        /// y * Pitch; the image reference is stored but never replaced.
        /// </summary>
        unsafe public void ProcessImage(ref ValvinexImage image, ROI roi)
        {
            // is this a recalc of the same image?
            int myChkSum = image.CheckSum();
            
            // If an image has the same checksum as the previous one and the same ROI at the same
            // bounds, the earlier centroid, threshold and quality are kept without recomputing.
            // Callers move their ROI in place, so its bounds are compared as well.
            string bounds = roi == null ? null : roi.ToString();
            if (myChkSum == lastCheckSum && roi == lastROI && bounds == lastBounds)
                return;
            lastCheckSum = myChkSum;
            lastBounds = bounds;

            // save  state 
            lastImage = image;
            lastROI = roi;
            unsafe
            {
                double* imData = (double *)image.ImageData.ToPointer();

                // now find the centroid.  Subtract a threshold and find the remaining weight trailing the aim star
                // should be mostly on one side of the star.
                threshold = 0;
                maxMonoTableValue = 0;
                double mono;
                int i, j, jj;

                // be sure roi valid for this image
                ROI myRoi = roi;
                // A null ROI, or one whose HighestX or HighestY exceeds the image size, is
                // replaced for this call by a rectangle over the whole image; lastROI still holds
                // the caller's roi.
                if ((roi == null) ||             // no roi defined 
                    (roi.HighestX > lastImage.Width) ||      // got a roi, but
                    (roi.HighestY > lastImage.Height))       // roi is not reference to this image
                {
                    // create ROI of entire image - leave roi alone
                    myRoi = new ROI(0, 0, lastImage.Width, lastImage.Height, lastImage.Width, lastImage.Height);
                }

                for (i = myRoi.YMin; i < myRoi.YMax; i++)
                {
                    jj = (i * image.Pitch);

                    for (j = myRoi.XMin; j < myRoi.XMax; j++)	// idx zeros based, the== ok
                    {
                        // Only the caller's own ROI is shape-tested with IsWithin; with the
                        // whole-image fallback, every pixel of the rectangle counts.
                        if (myRoi == roi)
                            if (roi.IsWithin(j, i) == false)
                                continue;
                    
                            
                        mono = imData[(j + jj)];

                        if (mono > maxMonoTableValue) maxMonoTableValue = (int)mono;

                        threshold += mono;
                    }
                }
                // Mean level over NumPix pixels. Example: three counted pixels of 10, 10 and 40
                // with NumPix 3 give a threshold of 20.
                threshold = threshold / myRoi.NumPix;
                double totalWeight = 0.0, xWeight = 0.0, yWeight = 0.0;
                int k, kk, l;
                for (k = myRoi.YMin; k < myRoi.YMax; k++)
                {
                    kk = (k * image.Pitch);

                    for (l = myRoi.XMin; l < myRoi.XMax; l++)	// idx zeros based, the== ok
                    {
                        if (myRoi == roi)
                            if (roi.IsWithin(l, k) == false)
                                continue;
                        if (inverse == false)
                            mono = imData[(l + kk)] - threshold;
                        else  // inverse subtract from threshold.
                            mono = threshold - imData[(l + kk)];

                        // Clipping stops pixels on the other side of the threshold from pulling
                        // the centre away; in the example the weights become 0, 0 and 20.
                        if (mono < 0) mono = 0;
                        
                        totalWeight += mono;
                        xWeight += (l - myRoi.XMin) * mono;
                        yWeight += (k - myRoi.YMin) * mono;
                    }
                }
                if (totalWeight != 0.0)
                {
                    // Example: if the only weight, 20, lies at column XMin + 2, then xWeight is 40
                    // and xc is 40 / 20 + XMin = XMin + 2.
                    double xc = xWeight / totalWeight + myRoi.XMin;

                    double yc = yWeight / totalWeight + myRoi.YMin;

                    xCentroid = xc;
                    yCentroid = yc;

                    // Example: a centroid pixel of 40, a threshold of 20 and MaxIntensity 100 give
                    // (40 - 20) / 100 * 100 = 20.
                    quality = (int)(Math.Abs(imData[((int)xc + (int)yc * image.Pitch)] - threshold) / image.MaxIntensity * 100);
                }
                else // everything is zero center it
                {
                    quality = 0;
                    // With no weight, as for a flat region, a centroid still at (0, 0) moves to
                    // the region centre; any earlier centroid is kept.
                    if (xCentroid == 0 && yCentroid == 0)
                    {
                        xCentroid = myRoi.XMin + myRoi.XSize / 2;
                        yCentroid = myRoi.YMin + myRoi.YSize / 2;
                    }
                }
            } // unsafe      
        }
        #endregion
        public int Quality
        {
            get { return quality; }
        }

        /// <summary>
        /// Changing Inverse alone does not force a new result: a repeat call with the same checksum
        /// and ROI still returns before computing.
        /// </summary>
        public bool Inverse
        {
            set { inverse = value; }
            get { return inverse; }
        }
    }
}
