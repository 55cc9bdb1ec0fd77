using System;
using System.Windows.Forms;

namespace Valvinex.Imaging
{
	/// <summary>
	/// Combine multiple images into a mosaic.
	/// </summary>
	public class Drizzle: Valvinex.Imaging.IImageProcessable, IDisposable, ITrackRegion
	{
		/// <summary>
		/// Combined image created during Imager session.
		/// </summary>
		private ValvinexImage combineImage;

		/// <summary>
		/// Controls if image areas are tracked.
		/// </summary>
		private bool track;
	    /// <summary>
	    /// Track name.
	    /// </summary>
	    public string Name;

		/// <summary>
		/// Minimum allowable quality measurement for consideration to include in combination.
		/// </summary>
		private double quality = 0.5;
		/// <summary>
		/// Controls if combinumg is done as each image is taken.
		/// </summary>
		public	bool comb;

		/// <summary>
		/// Number of images still to be collected while settling.
		/// </summary>
		private int settleCnt;

		/// <summary>
		/// Reference locations and angle.
		/// </summary>
		protected	double refX,refY,refA;
		/// <summary>
		/// Offset to apply to current to align with reference location and angle.
		/// </summary>
		protected	double dX,dY,dA;
		/// <summary>
		/// Nymber of images processed.
		/// </summary>
		private int imageCount;


		// Settings

		/// <summary>
		/// Pixel fraction for combination.
		/// </summary>
		private double pixFrac;

		/// <summary>
		/// Gets or sets the fractional pixel size.
		/// </summary>
		/// <value>The size of the pixels.</value>
		public double PixFrac
		{
			get
			{
				return pixFrac;
			}
			set
			{
				// Kept between MinPixFrac and MaxPixFrac; a zero drop size would make the drop
				// area zero.
				pixFrac = value;
				if (pixFrac > MaxPixFrac) pixFrac = MaxPixFrac;
				else
					if (pixFrac < MinPixFrac) pixFrac = MinPixFrac;
			}
		}


		/// <summary>
		/// Gets the maximum allowed Pixel Size.
		/// </summary>
		/// <value>The maximum Pixel Size.</value>
		public double MaxPixFrac
		{
			get
			{
				return 1;
			}
		}

		/// <summary>
		/// Gets the minimum allowable Pixel Size.
		/// </summary>
		/// <value>The minimum Pixel Size.</value>
		public double MinPixFrac
		{
			get
			{
				return 0.001;
			}
		}

		/// <summary>
		/// Scale of images being stacked.
		/// </summary>
		private double scale;
		/// <summary>
		/// Gets or sets the scale.
		/// </summary>
		/// <value>The scale.</value>
		public double Scale
		{
			get
			{
				return scale;
			}
			set
			{
				// Kept between MinScale and MaxScale; the output pixel is scale times an input
				// pixel, so 0.333 gives roughly three times the resolution.
				scale = value;
				if (scale > MaxScale) scale = MaxScale;
				else
					if (scale < MinScale) scale = MinScale;
			}
		}


		/// <summary>
		/// Gets the maximum allowed image Scale.
		/// </summary>
		/// <value>The maximum image Scale.</value>
		public double MaxScale
		{
			get
			{
				return 1;
			}
		}

		/// <summary>
		/// Gets the minimum allowable image Scale.
		/// </summary>
		/// <value>The minimum image Scale.</value>
		public double MinScale
		{
			get
			{
				return 0.333;
			}
		}
		/// <summary>
		/// Size of resulting image.
		/// </summary>
		private double mosaicScale;
		/// <summary>
		/// Gets or sets the scale.
		/// </summary>
		/// <value>The scale.</value>
		public double MosaicScale
		{
			get
			{
				return mosaicScale;
			}
			set
			{
				// Kept between 1 and 2, the mosaic's size relative to the frame.
				mosaicScale = value;
				if (mosaicScale > MaxMosaicScale) mosaicScale = MaxMosaicScale;
				else
					if (mosaicScale < MinMosaicScale) mosaicScale = MinMosaicScale;
			}
		}

		/// <summary>
		/// Gets the maximum allowed image mosaicScale.
		/// </summary>
		/// <value>The maximum image mosaicScale.</value>
		public double MaxMosaicScale
		{
			get
			{
				return 2;
			}
		}

		/// <summary>
		/// Gets the minimum allowable image mosaicScale.
		/// </summary>
		/// <value>The minimum image mosaicScale.</value>
		public double MinMosaicScale
		{
			get
			{
				return 1;
			}
		}
		/// <summary>
		/// Gets or sets the scope tracking object.
		/// </summary>
		/// <value>The scope tracking object.</value>
		public IScopeTracking ScopeTrack
		{
			get 
			{ 
				return scopeTrack; 
			}
			set 
			{ 
				scopeTrack = value; 
			}
		}

		/// <summary>
		/// Scope tracking object.
		/// </summary>
		private IScopeTracking scopeTrack;

		/// <summary>
		/// ImageQuality fiter for recalculation of image region.
		/// </summary>
		private Focus ImageQuality;

		/// <summary>
		/// Redisplay the image indicator.
		/// </summary>
		private RedisplayImageHandler redisplayEvent = null;

		/// <summary>
		/// Event which is called when processing is complete.
		/// </summary>
		private ProcessingCompleteHandler completeEvent = null;

		/// <summary>
		/// Redisplays the image.
		/// </summary>
		public event RedisplayImageHandler OnRedisplay	
		{
			add
			{
				lock(this)
				{
					redisplayEvent += value;			
				}
			}	
			remove
			{
				lock(this)
				{
					redisplayEvent -= value;			
				}
			}
		}

		/// <summary>
		/// Gets an event to indicate processing is complete.
		/// </summary>
		public event ProcessingCompleteHandler OnProcessComplete	
		{
			add
			{
				lock(this)
				{
					completeEvent += value;			
				}
			}	
			remove
			{
				lock(this)
				{
					completeEvent -= value;			
				}
			}
		}

		/// <summary>
		/// Status output event.
		/// </summary>
		private Valvinex.Imager.AImager.StatusHandler statusEvent = null;
		/// <summary>
		/// Status output event.
		/// </summary>
		public event Valvinex.Imager.AImager.StatusHandler OnStatus
		{
			add
			{
				lock(this)
				{
					statusEvent += value;			
				}
			}
			remove
			{
				lock(this)
				{
					statusEvent -= value;			
				}
			}
		}
		/// <summary>
		/// Flag for scope control.
		/// </summary>
		private bool scopeControl = false;

		/// <summary>
		/// Drizzle constructor.
		/// </summary>
		public Drizzle()
		{
			track = true;
	  		roi = null;
			ImageQuality = new Focus();
			userSettings = new UserSettings();
			InitProcess();
		}
		/// <summary>
		/// Gets or sets a value indicating whether to use tracking on regions.
		/// </summary>
		/// <value>
		///   <c>true</c> if track; otherwise, <c>false</c>.
		/// </value>
		public bool Track
		{
			get
			{
				return track;
			}
			set
			{
				track = value;
			}
		}
		/// <summary>
		/// Provides the track name.
		/// </summary>
		public override string ToString()
		{
			if (Name != null) return Name;
			return base.ToString ();
		}

		/// <summary>
		/// Gets or sets the quality of images to be combined.
		/// </summary>
		/// <value>The quality.</value>
		public double Quality
		{
			get
			{
				return quality*100;
			}
			set
			{
				// Values above 1 are taken as percentages and values up to 1 as fractions, so 50
				// and 0.5 both set a threshold of one half.
				if (value > 1)
				{
					quality = value/100;
				}
				else
				{
					quality = value;
				}
			}
		}
		/// <summary>
		/// Number of images to collect regardless of qualtiy
		/// </summary>
		/// <value>The settle.</value>
		public int Settle
		{
			set
			{
				settle = value;
			}
			get
			{
				return settle;
			}
		}

		/// <summary>
		/// Gets the drizzle image count.
		/// </summary>
		/// <value>The count of combined images.</value>
		public int ImageCount
		{
			get
			{
				return imageCount;
			}
		}
		/// <summary>
		/// Works out how far the mosaic may move the field in each direction and the four corner
		/// targets the telescope is steered to. The margin grows with mosaicScale: with scale 2 and
		/// a 480-row frame it is 260 pixels.
		/// </summary>
		private void setMosaicLimits(ValvinexImage image)
		{
			int margin = (int)((mosaicScale-1) * (image.Height/2.0) + 20);
			// With two stars, the side where the second star lies needs extra room equal to their
			// separation so both stay inside the frame.
			if (Cent2 != null)
			{
				if (centroid.YCentroid < centroid2.YCentroid)
				{
					// limitTrack keeps each tracked region at least half an ROI from the edge.
					limitTop = Math.Max(limitTrack,(int) centroid.YCentroid - margin);
					limitBottom = Math.Max(limitTrack+(int) (centroid2.YCentroid-centroid.YCentroid),image.Height-(int) centroid.YCentroid - margin);
				}
				else
				{
					limitTop = Math.Max(limitTrack+(int) (centroid.YCentroid-centroid2.YCentroid),(int) centroid.YCentroid - margin);
					limitBottom = Math.Max(limitTrack,image.Height-(int) centroid.YCentroid - margin);
				}
				if (centroid2.XCentroid < centroid.XCentroid)
				{
					limitLeft = Math.Max(limitTrack+(int) (centroid.XCentroid-centroid2.XCentroid),(int) centroid.XCentroid - margin);
					limitRight = Math.Max(limitTrack,image.Width-(int) centroid.XCentroid - margin);
				}
				else
				{
					limitLeft = Math.Max(limitTrack,(int) centroid.XCentroid - margin);
					limitRight = Math.Max(limitTrack+(int) (centroid2.XCentroid-centroid.XCentroid),image.Width-(int) centroid.XCentroid - margin);
				}

			}
			else
			{
				limitTop = Math.Max(limitTrack,(int) centroid.YCentroid - margin);
				limitBottom = Math.Max(limitTrack,image.Height-(int) centroid.YCentroid - margin);
				limitLeft = Math.Max(limitTrack,(int) centroid.XCentroid - margin);
				limitRight = Math.Max(limitTrack,image.Width-(int) centroid.XCentroid - margin);
			}
			// The corners go top-right, bottom-right, bottom-left, top-left and are visited in
			// that order.
			targets = new target[4];
			targets[0].x = image.Width-limitRight;
			targets[0].y = limitTop;
			targets[1].x = image.Width-limitRight;
			targets[1].y = image.Height-limitBottom;
			targets[2].x = limitLeft;
			targets[2].y = image.Height-limitBottom;
			targets[3].x = limitLeft;
			targets[3].y = limitTop;
		}
		/// <summary>
		/// Process an image with drizzle.
		/// </summary>
		/// <param name="image">Image to process</param>
		/// <param name="roi">Region of interest to use with image</param>
		public void ProcessImage(ref ValvinexImage image, ROI roi)
		{		
			if (image == null) return;
			// The first frame of a session fixes the mosaic size, the reference star positions and
			// angle, and the corner targets.
			if (imageCount == 0)
			{
				// The mosaic is mosaicScale/scale times the frame. Example: 640x480 with
				// mosaicScale 2 and scale 0.5 gives 2560x1920.
				int combineWidth =  (int)Math.Round(image.Width * mosaicScale / scale);
				int combineHeight = (int)Math.Round(image.Height * mosaicScale / scale);
				// An existing combined image of the same size is kept, so its weights carry over
				// into the new session.
				if (combineImage == null || combineImage.Width != combineWidth || combineImage.Height != combineHeight)
				{
					if (combineImage != null)
						combineImage.Dispose();
					combineImage = new ValvinexImage(combineWidth, combineHeight, combineWidth);
					combineImage.MaxIntensity = image.MaxIntensity;
					combineImage.HiStretch = image.HiStretch;
					combineImage.LoStretch = image.LoStretch;
					combineImage.Gamma = image.Gamma;
				}
				if (this.roi != null && centroid != null)
				{
					centroid.ProcessImage(ref image, this.roi);
					refX = centroid.XCentroid;
					refY = centroid.YCentroid;
					if (centroid2 != null)
					{
						centroid2.ProcessImage(ref image, roi2);
						refA = Math.Atan2(centroid2.YCentroid-centroid.YCentroid,centroid2.XCentroid-centroid.XCentroid);
					}
					else
						refA = 0;
				}
				else
				{
					refX = combineImage.Width/2;
					refY = combineImage.Height/2;
				}
				if (centroid != null)
				{
					setMosaicLimits (image);
				}
				try
				{
					if (scopeTrack != null)
					{
						// Telescope guiding is switched off when the tracker's imager is not the
						// camera that made this frame; the camera name is compared after its first
						// hyphen, and any failure reading the names also switches guiding off.
						if (scopeTrack.SelectedImagerName != image.theStats.camera.Substring(image.theStats.camera.IndexOf("-")+1))
						{
							scopeControl = false;
						}
					}
				}
				catch
				{
					scopeControl = false;
				}
			}
			if (!calculateShift(image, out dX, out dY, out dA))
			{
				if (statusEvent != null)
				{
					statusEvent((iQual * 100).ToString("0")+"% "+imageCount.ToString()+" Skipped");
				}
				// A skipped frame is returned as null so the caller does not show it; an accepted
				// one is replaced by the mosaic.
				image = null;
			}
			else
			{
				DOBOX(image,dX,dY,dA);
				imageCount++;
				combineImage.theStats.numStacked = imageCount;
				if (statusEvent != null)
				{
					statusEvent((iQual * 100).ToString("0")+"% "+imageCount.ToString()+" Added");
				}
				image = combineImage;
			}

			// When the telescope is within targetLimit of its current target, the next corner is
			// sent; after the last corner, every later frame raises the completion event. Without a
			// tracking star there are no corners to steer to.
			if (scopeControl && targets != null)
			{
				if (scopeTrack.TargetDistance < targetLimit)
				{
					if (scopeTargetCurrent < targets.Length)
					{
						scopeTrack.SetTargetLocation (targets[scopeTargetCurrent].x,targets[scopeTargetCurrent].y);
						scopeTargetCurrent++;
					}
					else
					{
						//Signal that processing is complete
						if (completeEvent != null)
							completeEvent(this,null);
					}
				}
			}
		}

		/// <summary>
		/// Initializes the stacking.
		/// </summary>
		/// <returns>Non-zero on error</returns>
		public int InitProcess()
		{
			imageCount = 0;
			settleCnt = settle;
			totalImages = 0;
			if (scopeTrack!=null)
			{
				// The warning is not shown when remote operation is on.
				if (!scopeTrack.Tracking && !userSettings.RemoteOn)
				{
					DialogResult result = MessageBox.Show ("Drizzle will not guide the telescope. Press OK to continue otherwise press CANCEL and go to the Telescope tab and start tracking then press Start again","Telescope not tracking",MessageBoxButtons.OKCancel);
					if (result != DialogResult.OK) 
					{
						return 1;
					}
				}
			}
			if (scopeTrack == null || !scopeTrack.Tracking)
			{
				scopeControl = false;
			}
			else
			{
				scopeControl = true;
				scopeTargetCurrent = 0;
			}
			return 0;
		}

		struct target
		{
			public double x;
			public double y;
		}
		private target[] targets;
		private int scopeTargetCurrent;
		private UserSettings userSettings;
		/// <summary>
		/// Get the last combined image.
		/// </summary>
		/// <value>The last image.</value>
		public ValvinexImage LastImage
		{
			get
			{
				return combineImage;
			}
		}
		/// <summary>
		/// Performs application defined tasks associated with freeing, releasing, or
		/// resetting unmanaged resources.
		/// </summary>
		public void Dispose()
		{
           if (combineImage != null)
	             combineImage.Dispose();
			combineImage = null;
		}
		private int limitTop;
		private int limitBottom;
		private int limitLeft;
		private int limitRight;
		/// <summary>
		/// Gets or sets center tracking object.
		/// </summary>
		/// <value>The cent.</value>
		public	Centroid Cent
		{
			get
			{
				return centroid;
			}
			set
			{
				centroid = value;
			}
		}
		/// <summary>
		/// Gets or sets center tracking object.
		/// </summary>
		/// <value>The cent.</value>
		public	Centroid Cent2
		{
			get
			{
				return centroid2;
			}
			set
			{
				centroid2 = value;
			}
		}
		/// <summary>
		/// Tracking object for location alignment.
		/// </summary>
		protected	Centroid centroid;
		/// <summary>
		/// Tracking object for angle alignment.
		/// </summary>
		protected	Centroid centroid2;

		/// <summary>
		/// Region of interest.
		/// </summary>
		protected	ROI	roi;
		/// <summary>
		/// Region of interest.
		/// </summary>
		protected	ROI	roi2;
		/// <summary>
		/// Gets or sets the region of interest.
		/// </summary>
		/// <value>The region of interest.</value>
		public ROI Roi
		{
			get
			{
				return roi;
			}
			set
			{
				// limitTrack is half the largest side of the regions, so a tracked region stays
				// fully inside the frame.
				roi = value;
				if (roi!=null)
				{
					if (roi2 == null)
					{
						limitTrack = Math.Max(roi.XSize,roi.YSize)/2;
					}
					else
					{
						limitTrack = Math.Max(Math.Max(roi.XSize,roi.YSize),Math.Max(roi2.XSize,roi2.YSize))/2;
					}
				}
			}
		}
		/// <summary>
		/// Gets or sets the region of interest.
		/// </summary>
		/// <value>The region of interest.</value>
		public ROI Roi2
		{
			get
			{
				return roi2;
			}
			set
			{
				roi2 = value;
				if (roi != null && roi2 != null)
				{
					limitTrack = Math.Max(Math.Max(roi.XSize,roi.YSize),Math.Max(roi2.XSize,roi2.YSize))/2;
				}
			}
		}

		private double dT;
		private double iQual;
		private double hiDt;
		private double loDt;
		/// <summary>
		/// Gets the current image quality measurement.
		/// </summary>
		/// <value>The image quality.</value>
		public int IQual 
		{
			get
			{
				return (int) (iQual * 100);
			}
		}
		private int totalImages;
		private int NHIT;
		private int settle = 5;
		private double targetLimit = 10;
		private int limitTrack = 90;

		/// <summary>
		/// Calculate offset and angle between current image and reference image.
		/// </summary>
		/// <param name="image">The image.</param>
		/// <param name="x">Location offset in the X direction.</param>
		/// <param name="y">Location ofset in the Y direction.</param>
		/// <param name="a">Offset of angle.</param>
		/// <returns></returns>
		protected virtual bool calculateShift(ValvinexImage image, out double x, out double y, out double a)
		{
			totalImages++;
			// The offset is the reference position minus the current centroid, so adding it moves
			// the frame back onto the first frame's star; the angle uses the line from the first
			// to the second tracked star. Both a region and a centroid are needed to track; without
			// them the frame is not shifted.
			if (roi != null && centroid != null)
			{
				// Each frame's own stars are found, as ShftAndComb does.
				centroid.ProcessImage(ref image, roi);
				if (centroid2 != null)
					centroid2.ProcessImage(ref image, roi2);
				x = refX-centroid.XCentroid;
				y = refY-centroid.YCentroid;
				if (centroid2 != null)
				{
					a = refA-Math.Atan2(centroid2.YCentroid-centroid.YCentroid,centroid2.XCentroid-centroid.XCentroid);
				}
				else
					a = 0;
			}
			else
			{
				x = 0;
				y = 0;
				a = 0;
			}

			ImageQuality.ProcessImage(ref image, roi);
			dT = ImageQuality.FocusValue;
			// The first frame after init or a restart only seeds the low/high focus range and is
			// always accepted, since no quality can be computed from one value.
			if (totalImages == 1)
			{
				loDt = hiDt = dT;
				return true;
			}
			// During settling each frame widens the focus range; short exposures with a nonzero
			// threshold are held back until the last settle frame, while long exposures are still
			// added.
			if (settleCnt > 0)
			{
				settleCnt--;
				if (dT<loDt) loDt = dT;
				if (dT>hiDt) hiDt = dT;
				if (settleCnt > 0 && image.theStats.Exposure < 1 && quality != 0)
				{
					return false;
				}
			}
			// Quality is the focus value's position within the low..high range seen so far, so 0
			// means the worst frame and 1 the best. Example: lo 40, hi 60, current 55 gives 0.75;
			// it is floored at 0.01 so the status text never reads below 1%.
			iQual = (dT-loDt)/(hiDt-loDt);
			if (iQual < 0.01) iQual = 0.01;
			// When the spread is under a tenth of the high value, focus is treated as steady: the
			// range is widened by this frame and, if still narrow, the frame is accepted without
			// the quality test.
			if (hiDt - loDt < hiDt * 0.1)
			{
				if (dT<loDt) loDt = dT;
				if (dT>hiDt) hiDt = dT;
				if (hiDt - loDt < hiDt * 0.1)
				{
					return true;
				}
			}
			else
			{
				// With settling done and exposures of a second or more, a spread over half the
				// high value restarts settling: settleCnt is reloaded and totalImages cleared so
				// the next frame becomes the new low/high seed.
				if (settleCnt == 0 && image.theStats.Exposure >= 1 && hiDt-loDt > hiDt*0.5)
				{
					settleCnt = settle;
					totalImages = 0;
					return true;
				}
			}
			// A quality threshold of zero disables rejection, so every frame that gets this far is
			// combined.
			if (quality != 0 && iQual < quality)
			{
				return false;
			}
			return true;
		}
		/// <summary>
		/// Drizzle each input pixel onto the combined image: the pixel is shrunk to pixFrac of its
		/// size, rotated by ROT, shifted by XSH,YSH and scaled by 1/scale, and its flux is spread
		/// over the output pixels it overlaps, weighted by the overlap area.
		/// </summary>
		unsafe private void DOBOX(ValvinexImage imageIn, double XSH, double YSH, double ROT)
		{
			double* PIMP = null, PIMG = null, PIMB = null, IMEP = null, IMEG = null, IMEB = null, IMpix = null, IMPIX = null, IMEGW = null;
			// Once any colour frame arrives the mosaic becomes colour; grey frames added later
			// leave its colour planes untouched.
			if (imageIn.IsColor && !combineImage.IsColor)
				combineImage.IsColor = true;
			if (imageIn.IsColor)
			{
				PIMP = (double*) combineImage.ImageDataRed.ToPointer();
				PIMG = (double*) combineImage.ImageDataGreen.ToPointer();
				PIMB = (double*) combineImage.ImageDataBlue.ToPointer();
				IMEP = (double*) imageIn.ImageDataRed.ToPointer();
				IMEG = (double*) imageIn.ImageDataGreen.ToPointer();
				IMEB = (double*) imageIn.ImageDataBlue.ToPointer();
			}
			IMpix = (double*) imageIn.ImageData.ToPointer();
			IMPIX = (double*) combineImage.ImageData.ToPointer();
			IMEGW = (double*) combineImage.ImageDataWei.ToPointer();

			// Pixel centres are taken relative to the reference star, so the rotation turns the
			// frame about that star.
			double RPX = refX + 0.5;
			double CLY = refY + 0.5;
			CLY = -CLY;
			double SINA =  Math.Sin(ROT);
			double COSA = Math.Cos(ROT);
			double XSHR = XSH/scale;
			double YSHR = YSH/scale;
			double PIXIR = 1/scale;
			double PIXJR = 1/scale;
			// Each input pixel covers PIXIR*PIXJR output pixels, so values are multiplied by the
			// inverse to keep surface brightness. Example: scale 0.5 makes each input pixel 2x2
			// output pixels and PIXSH is 0.25.
			double PIXSH = 1/(PIXIR*PIXJR);
			double COSPIX = PIXIR*COSA;
			double SINPIX = PIXIR*SINA;
			double COSPJR = PIXJR*COSA;
			double SINPJR = PIXJR*SINA;
			// The reference star is placed so that the frame centre lands on the mosaic centre. The
			// drop corners count input pixel IS from IS to IS+1, BOXER output pixel J from J-0.5 to
			// J+0.5, hence the half pixel taken off.
			double XCORN = combineImage.Width/2.0 + (refX - imageIn.Width/2.0) * PIXIR - 0.5;
			double YCORN = combineImage.Height/2.0 + (refY - imageIn.Height/2.0) * PIXJR - 0.5;
			double XROT = XSHR + XCORN;
			double YROT = YSHR + YCORN;
			// Half the side of the shrunken drop; pixFrac 1 keeps the whole pixel.
			double PXHLF = 0.5 * pixFrac;

			for (int JS=0;JS<imageIn.Height;JS++)
			{
				CLY++;
				{
					double CLX = -RPX;
					for (int IS=0;IS<imageIn.Width;IS++)
					{
						CLX++;
						int l = IS + JS*imageIn.Width;
						double[] X = new double[] {CLX - PXHLF, CLX + PXHLF, CLX + PXHLF, CLX - PXHLF};
						double[] Y = new double[] {CLY + PXHLF, CLY + PXHLF, CLY - PXHLF, CLY - PXHLF};
						double[] XX = new double[4];
						double[] YY = new double[4];
						for (int J=0;J<4;J++)
						{
							XX[J] = XROT + COSPIX*X[J] - SINPJR * Y[J];
							YY[J] = YROT + SINPIX*X[J] + COSPJR * Y[J];
						}
						// DET is the area of the transformed drop, so dividing the overlap by it
						// gives the fraction of this drop falling in each output pixel.
						double DET = 0.5 * ((XX[1] - XX[3]) * (YY[0] - YY[2]) - (XX[0] - XX[2]) * (YY[1] - YY[3]));
						NHIT = 0;
						// The rounded bounding box of the drop limits the output pixels that need
						// an overlap test.
						int IYL	= (int)Math.Round(Math.Min(Math.Min(YY[0],YY[1]),Math.Min(YY[2],YY[3])));
						int IYH	= (int)Math.Round(Math.Max(Math.Max(YY[0],YY[1]),Math.Max(YY[2],YY[3])));
						int IXL	= (int)Math.Round(Math.Min(Math.Min(XX[0],XX[1]),Math.Min(XX[2],XX[3])));
						int IXH	= (int)Math.Round(Math.Max(Math.Max(XX[0],XX[1]),Math.Max(XX[2],XX[3])));
						for (int JJ=IYL;JJ<=IYH;JJ++)
						{
							for (int J=IXL;J<=IXH;J++)
							{
								int IOUT = J + JJ*combineImage.Width;
								// Drops landing outside the mosaic are dropped rather than wrapped
								// into another row.
								if (J>=0 && J<combineImage.Width && JJ >= 0 && JJ < combineImage.Height)
								{
									double DAREA;
									BOXER(J, JJ, XX, YY, out DAREA);
									if (DAREA > 0)
									{
										DAREA /= DET;
										NHIT++;
										//Do combine stacking
										double f1 = IMEGW[IOUT];
										double f2 = IMpix[l]*PIXSH;
										double r2 = 0;
										double g2 = 0;
										double b2 = 0;
										if (imageIn.IsColor)
										{
											r2 = IMEP[l]*PIXSH;
											g2 = IMEG[l]*PIXSH;
											b2 = IMEB[l]*PIXSH;
										}
										// A zero weight marks an output pixel never written in
										// this session, so it takes the value directly; otherwise
										// the new value is blended as a running weighted mean.
										if (f1 == 0)
										{
											IMPIX[IOUT] = f2;
											IMEGW[IOUT] = DAREA;
											if (imageIn.IsColor)
											{
												PIMP[IOUT] = r2;
												PIMG[IOUT] = g2;
												PIMB[IOUT] = b2;
											}
										}
										else
										{
											IMPIX[IOUT] = (IMPIX[IOUT] * f1+DAREA*f2)/(f1+DAREA);
											IMEGW[IOUT] = f1 + DAREA;
											if (imageIn.IsColor)
											{
												PIMP[IOUT] = (PIMP[IOUT] * f1+DAREA*r2)/(f1+DAREA);
												PIMG[IOUT] = (PIMG[IOUT] * f1+DAREA*g2)/(f1+DAREA);
												PIMB[IOUT] = (PIMB[IOUT] * f1+DAREA*b2)/(f1+DAREA);
											}
										}
									}
								}
							}
						}
					}
				}
			}
		}
		/// <summary>
		/// Overlap area between output pixel (IS,JS) and the quadrilateral X,Y, found by summing
		/// the signed edge areas in corner order; the corners must be in a consistent winding for
		/// the sum to be positive.
		/// </summary>
		private void BOXER(int IS, int JS, double[] X, double[] Y, out double DAREA)
		{
			//IS and JS are current pixel location
			// X and Y are 4 corners of parallegram image area
			// Compute area of pixel covered by the parallelagram
			double[] XX=new double[4];
			double[] YY=new double[4];
			for (int I=0;I<4;I++)
			{
				// Shifting by the pixel index and half a pixel puts the pixel's square at 0..1 in
				// both axes, as SGAREA expects.
				XX[I] = X[I] - IS + 0.5;
				YY[I] = Y[I] - JS + 0.5;
			}

			double DA = 0;
			for (int II=0;II<3;II++)
			{
				DA += SGAREA(XX[II],YY[II],XX[II+1],YY[II+1],IS,JS);
			}
			DA += SGAREA(XX[3],YY[3],XX[0],YY[0],IS,JS);
			DAREA = DA;
		}
		/// <summary>
		/// Signed area under the segment from (X1,Y1) to (X2,Y2), clipped to the unit square, with
		/// coordinates already relative to the pixel corner. Segments running right to left give
		/// negative area, so summing the four edges of a quadrilateral gives the area of overlap.
		/// </summary>
		private double SGAREA(double X1,double Y1,double X2,double Y2, int IS, int JS)
		{
			double DX = X2 - X1;
			// A vertical edge has no width and adds no area.
			if (DX == 0)
			{
				return 0;
			}
			double lowX, highX;
			if (X1 < X2)
			{
				lowX = X1;
				highX = X2;
			}
			else
			{
				lowX = X2;
				highX = X1;
			}
			// test for pixels not reached by line
			if (lowX >= 1) return 0;
			if (highX <= 0) return 0;
			double TMP	= Math.Max(lowX,0);
			double TMPX	= Math.Min(highX,1);
			// how much of DX is actually active in this pixel
			bool NEGDX = (DX) < 0;
			double DYDX = (Y2-Y1)/DX;
			double C	= Y1 - DYDX*X1;
			double YTMP	= (DYDX * TMP+C);
			double YTMPX	= (DYDX * TMPX+C);
			if (YTMP <= 0 && YTMPX <= 0)
			{
				// Wholly below pixel
				return 0;
			}
			// fix line into pixel
			if (YTMP < 0)
			{
				YTMP = 0;
				TMP	= -C/DYDX;
			}
			if (YTMPX < 0)
			{
				YTMPX = 0;
				TMPX = -C/DYDX;
			}

			// Entirely above the pixel: the clipped strip is a full-height rectangle of width
			// TMPX-TMP.
			if (YTMP >= 1 && YTMPX >= 1)
			{	// wholly mas
				if (NEGDX) return TMP-TMPX;
				return TMPX-TMP;
			}
			else if (YTMP <= 1 && YTMPX <= 1)
			{	// wholly clear
				if (NEGDX) return 0.5*(TMP-TMPX)*(YTMPX+YTMP);
				return 0.5*(TMPX-TMP)*(YTMPX+YTMP);
			}
			// culminating or originating trapezoid
			double YCROSS = (1-C)/DYDX;
			if (YTMP < 1)
			{
				if (NEGDX) return -(0.5*(YCROSS-TMP)*(1+YTMP)+TMPX-YCROSS);
				return 0.5*(YCROSS-TMP)*(1+YTMP)+TMPX-YCROSS;
			}
			if (NEGDX) return -(0.5*(TMPX-YCROSS)*(1+YTMPX)+YCROSS-TMP);
			return 0.5*(TMPX-YCROSS)*(1+YTMPX)+YCROSS-TMP;
		}
	}

	/// <summary>
	/// Interface for region of interest image sizing.
	/// </summary>
	public interface IROISelect
	{
		/// <summary>
		///Set XY for region of interest.
		/// </summary>
		/// <param name="X">The x.</param>
		/// <param name="Y">The y.</param>
		void SetXY(int X, int Y);
		/// <summary>
		///Set Width and height for region of interest.
		/// </summary>
		/// <param name="W">The w.</param>
		/// <param name="H">The h.</param>
		void SetWH(int W, int H);
	}
	/// <summary>
	/// Interface to allow imaging objects to track a region of the image.
	/// </summary>
	public interface ITrackRegion
	{
		/// <summary>
		/// Gets or sets the tracking object for location.
		/// </summary>
		/// <value>The cent.</value>
		Centroid Cent
		{
			set;
			get;
		}
		/// <summary>
		/// Gets or sets the region of interest.
		/// </summary>
		/// <value>The region of interest.</value>
		ROI Roi
		{
			set;
			get;
		}
	}
}
