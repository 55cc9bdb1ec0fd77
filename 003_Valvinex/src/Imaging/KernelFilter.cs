/*
 * Convolves an image with one of four fixed 3x3 kernels chosen through FiltType, or passes it
 * through when NoFilter is selected. ProcessImage counts calls and filters only once the count
 * reaches Delay. It writes the result into a reused output image of the same size, covering the
 * intensity plane and, for color images, the red, green and blue planes, then replaces the
 * caller's image reference with that output. Border pixels are copied unchanged, and every
 * interior pixel becomes the weighted sum of its 3x3 neighbourhood.
 */
using System;
using System.Windows.Forms;
using Valvinex.Imager;

namespace Valvinex.Imaging
{
    /// <summary>
    /// applies a 3x3 convolution kernel (edge enhancement) to an image
    /// </summary>
    public class KernelFilter : IImageProcessable
    {
        #region IimageProcessable memebers
        /// <summary>
        /// LastImage event to update the image for real time displays
        /// </summary>
        public ValvinexImage LastImage { get { return lastImage; } }

        /// <summary>
        /// The name comes from the last FiltType assignment.
        /// </summary>
        public override string ToString()
        {
            return filtName;
        }

        public enum filterType
        {
            NoFilter = 0,
            EdgeEnhanceHard,
            EdgeEnhanceMed,
            EdgeEnhanceLow,
            EdgesOnly
        }
        // Process n number of frames
        private int delay;
        private string filtName;
        private filterType filtType;
        /// <summary>
        /// Output image owned by the filter and reused across frames; callers receive a reference
        /// to it, so the next filtered frame overwrites the pixels they were given.
        /// </summary>
        private ValvinexImage iCopy;
        private ValvinexImage lastImage;
        // 3x3 filter kernel stored row by row
        private double[] filter = null;
        public event RedisplayImageHandler OnRedisplay;
        public event ProcessingCompleteHandler OnProcessComplete;
        public event AImager.StatusHandler OnStatus;
        #endregion
        //--------------------------------------------------------------------
        public int Delay
        {
            get { return this.delay; }
            set { this.delay = value; }
        }

        public filterType FiltType
        {
            get { return filtType; }
            set
            {
                this.filtType = value;
                // Hard, Med and Low sum to 1, so a flat area keeps its value, while Edges Only
                // sums to 0 and turns a flat area to 0. NoFilter clears the kernel, which makes
                // ProcessImage pass images through.
                switch (filtType)
                {
                    case filterType.EdgeEnhanceHard:
                        filter = new double[9] { -1, -1, -1, -1, 9, -1, -1, -1, -1 };
                        filtName = "Edge Enhance Hard";
                        break;
                    case filterType.EdgeEnhanceMed:
                        filter = new double[9] { 0, -1, 0, -1, 5, -1, 0, -1, 0 };
                        filtName = "Edge Enhance Med";
                        break;
                    case filterType.EdgeEnhanceLow:
                        filter = new double[9] { 1, -2, 1, -2, 5, -2, 1, -2, 1 };
                        filtName = "Edge Enhance Low";
                        break;
                    case filterType.EdgesOnly:
                        filter = new double[9] { -1, -1, -1, -1, 8, -1, -1, -1, -1 };
                        filtName = "Edges Only";
                        break;
                    case filterType.NoFilter:
                        filter = null;
                        filtName = "No Filter";
                        break;
                }
            }
        }
        //--------------------------------------------------------------------
        public KernelFilter(filterType type, int del)
        {
            // Assigning through the property builds the kernel and name; workFilt is allocated
            // once to hold the per-call kernel copy.
            FiltType = type;
            delay = del;
            workFilt = new double[9];
        }

        private double[] workFilt;

        /** 
        adjPix holds the offsets into the linear pixel buffer of the 3x3
        neighbourhood around a pixel, in the same order as the filter values:

            | -(W+1) | -W | -(W-1) |
            |   -1   |  0 |   +1   |
            |  W-1   |  W |  W+1   |

        where W is the image width.
        **/
        int[] adjPix;
        /// <summary>
        /// Call counter compared with Delay; InitProcess sets it to 1, and each ProcessImage
        /// increments it before the test.
        /// </summary>
        int iCnt;
        /// <summary>
        /// resets the frame counter
        /// </summary>
        /// <returns></returns>
        public int InitProcess()
        {
            iCnt = 1;
            return 0;
        }

        unsafe public void ProcessImage(ref ValvinexImage image, ROI roiNotUsed)
        {
            // With Delay 3 after InitProcess, the first call raises the count to 2 and passes the
            // image through, and the second and later calls filter it.
            iCnt++;
            if (filter != null && iCnt >= delay)
            {
                filter.CopyTo(workFilt, 0);
                // The output image and neighbour offsets are rebuilt only when the size changes;
                // the offsets use Width, matching the y * Width indexing below.
                if (iCopy == null || iCopy.Width != image.Width || iCopy.Height != image.Height)
                {
                    // do stuff just once
                    iCopy = new ValvinexImage(image.Width, image.Height, image.Pitch);
                    adjPix = new int[9] {
					    -(image.Width+1), -image.Width, -(image.Width-1),
					    -1, 0, 1,
					    image.Width-1, image.Width, image.Width+1
				    };
                }
                // Display and statistics settings are copied from the input on every call, so the
                // output differs from the input only in its pixels.
                iCopy.IsColor = image.IsColor;
                iCopy.MaxIntensity = image.MaxIntensity;
                iCopy.theStats = image.theStats;
                iCopy.HiStretch = image.HiStretch;
                iCopy.LoStretch = image.LoStretch;
                iCopy.Gamma = image.Gamma;


                double* r, g, b;
                r = g = b = null;

                double* p = (double*)image.ImageData.ToPointer();
                if (image.IsColor)
                {
                    r = (double*)image.ImageDataRed.ToPointer();
                    g = (double*)image.ImageDataGreen.ToPointer();
                    b = (double*)image.ImageDataBlue.ToPointer();
                }
                double* fp = (double*)iCopy.ImageData.ToPointer();
                double* rp, gp, bp;
                rp = gp = bp = null;
                if (image.IsColor)
                {
                    rp = (double*)iCopy.ImageDataRed.ToPointer();
                    gp = (double*)iCopy.ImageDataGreen.ToPointer();
                    bp = (double*)iCopy.ImageDataBlue.ToPointer();
                }
                int y, x;
                for (y = 0; y < image.Height; y++)
                {
                    int index = y * image.Width;
                    for (x = 0; x < image.Width; x++)
                    {
                        // The outer ring of pixels has no full neighbourhood, because offsets such
                        // as -(W+1) would leave the buffer or wrap to another row.
                        if (y == 0 || y == (image.Height - 1) ||
                            x == 0 || x == (image.Width - 1))
                        {
                            // on an edge so don't do anything
                            fp[x + index] = p[x + index];
                            if (image.IsColor)
                            {
                                rp[x + index] = r[x + index];
                                gp[x + index] = g[x + index];
                                bp[x + index] = b[x + index];
                            }
                        }
                        else
                        {
                            // we are at least 1 pixel away from edge
                            // so modifiy the current pixel based on all attached pixels
                            fp[x + index] = weightedSum(x + index, p);
                            if (image.IsColor)
                            {
                                rp[x + index] = weightedSum(x + index, r);
                                gp[x + index] = weightedSum(x + index, g);
                                bp[x + index] = weightedSum(x + index, b);
                            }
                        }
                    }
                }

                // The caller's reference and lastImage now point to the filter's output; bmpValid
                // is cleared after its pixels change.
                lastImage = image = iCopy;
                iCopy.bmpValid = false;
            }
            else
                lastImage = image;
        }

        /// <summary>
        /// Multiplies each neighbour by the matching kernel weight; with the Med kernel, a pixel of
        /// 100 whose four side neighbours are 80 gives 5*100 - 4*80 = 180.
        /// </summary>
        unsafe private double weightedSum(int index, double* buffer)
        {
            double sum = 0.0;

            for (int i = 0; i < 9; i++)
            {
                sum += (workFilt[i] * buffer[index + adjPix[i]]);
            }

            return sum;
        }
    }
}
