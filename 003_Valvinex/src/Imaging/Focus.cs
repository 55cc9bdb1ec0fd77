using System;
using Valvinex.Imager;

namespace Valvinex.Imaging
{
	/// <summary>
	/// computes a focus quality value from the pixel gradients in a region of interest
	/// </summary>

	public class Focus : IImageProcessable
	{
        public event RedisplayImageHandler OnRedisplay;
        public event ProcessingCompleteHandler OnProcessComplete;
        public event AImager.StatusHandler OnStatus;
        private ValvinexImage lastImage;
        public ValvinexImage LastImage { get { return lastImage; } }

        private int rAvgCnt;
        private int dTi;
        private bool rdDone;
        private double [] dT;
        //-------------------------------------------------------------------------------

        /** focus value given the Roi
         */
        public Focus()
		{
			// Default running-average window of 5 focus samples.
			rAvgCnt = 5;
            InitProcess();
        }

        public int InitProcess()
        {
            dT = new double[rAvgCnt];
            dTi = 0;
            rdDone = false;
            return 0;
        }

        /** ProcessImage
         * 
         * \param image the image of interest.
         * \param roi the rectangular area of interest, or null for a default area near the image centre.
         * 
         **/


        unsafe public void ProcessImage(ref ValvinexImage image, ROI roi)
        {
            ROI r = roi;

            if(roi == null)
            {
                int xc, yc;
                // The default region is a square one fifth of the image in each direction, ending
                // at the image centre. For 1000x800 it spans x 300..500 and y 240..400.
                xc = image.Width / 2 - image.Width / 5;
                yc = image.Height / 2 - image.Height / 5;
                r = new ROI(xc, yc, xc+image.Width/5, yc+image.Height/5, image.Width, image.Height);
            }

            // get at the image data
            double* p = (double*)image.ImageData.ToPointer();
            int min_i = r.XMin + r.YMin * image.Pitch;
            // The scan stops two rows early, so the +Pitch neighbour stays inside the buffer.
            int max_i = r.XMax - 1 + (r.YMax - 2) * image.Pitch; // so we never run past the buffer for 2D slope calc
            double AVG = 0;
            double maxv = 0;
            double minv = 65535;

            //get focus value for 2d pixel based slope calc
            int tid;
            // get average
            for (tid = min_i; tid < max_i; tid++)
            {
                // The linear scan crosses whole rows, so each index is converted back to x,y and
                // tested against the region.
                if (r.IsWithin(tid % image.Pitch, tid / image.Pitch))
                {
                    AVG += Math.Abs(p[tid] - p[tid + 1]);
                    AVG += Math.Abs(p[tid] - p[tid + image.Pitch]);
                    if (p[tid] > maxv) maxv = p[tid];
                    if (p[tid] < minv) minv = p[tid];
                }
            }
            // Mean of the absolute horizontal and vertical differences, used below as the slope to
            // remove.
            AVG /= (r.NumPix * 2);


            // get tuned focus 
            dT[dTi] = 0;
            int i;
            for (i = min_i; i < max_i; i++)
            {
                // calc pixel differential with that slope removed
                if (r.IsWithin(i % image.Pitch, i / image.Pitch))
                {
                    dT[dTi] += Math.Pow(p[i] - p[i + 1] - AVG, 2);
                    dT[dTi] += Math.Pow(p[i] - p[i + image.Pitch] - AVG, 2);
                }
            }
            // RMS of the differences with the slope removed, divided again by the pixel count, so
            // the value falls as the region gets larger.
            dT[dTi] = (Math.Sqrt(dT[dTi] / (r.NumPix * 2))) / r.NumPix;
            // Images whose maximum is near 255 are treated as 8-bit and scaled by 1000; anything
            // higher is scaled by 10.
            if (image.MaxIntensity < 255 +5) 
                dT[dTi] *= 1000;
            else 
                dT[dTi] *= 10;  // 16 bit images are more than twice as low unless we ampify this value more
            dTi++;
            // A ring buffer: once it wraps, rdDone makes the average use all rAvgCnt entries.
            if (dTi == rAvgCnt) 
            {
                dTi = 0;
                rdDone = true;
            }
            lastImage = image;
        }
        public double AvgFocusValue
        {
            get 
            {
                double avg = 0;
                int cnt = (rdDone) ? rAvgCnt : dTi;

                for (int i = 0; i < cnt; i++)
                    avg += dT[i];
                // Before the first ProcessImage, cnt is 0 and the result is NaN (0/0).
                return avg / cnt;
            }
        }
        public double FocusValue
        {
            get
            {
                // dTi points to the next slot, so the newest sample is one behind, wrapping to the
                // end of the array.
                if (dTi == 0)
                    return dT[rAvgCnt - 1];
                else
                    return dT[dTi - 1];
            }
        }
        public int RunningAvgCnt
        {
            set
            {
                rAvgCnt = value;
                // Changing the window size discards all samples collected so far.
                InitProcess();
            }
        }

  }

}
