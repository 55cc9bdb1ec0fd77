using System;
using System.Collections;
using System.Threading;
using Valvinex.Imaging;
namespace Valvinex.Imager
{
	/// <summary>
	/// Summary description for Imager.
	/// </summary>
	public abstract class AImager
	{

		/// <summary>
		/// Error codes returned by imager interface routines
		/// </summary>
		public enum ErrorCode 
		{
			/// <summary>
			/// GOOD, no errors
			/// </summary>
			NoError = 0, 
			
			/// <summary>
			/// ERRORS
			/// </summary>
			/// <remarks>General error</remarks>
			ImagerError,

			/// <summary>
			/// Command string was not proper
			/// </summary>
			UnrecognizedCommandString,
			
			/// <summary>
			/// Response string from imager was not recognized as a proper response
			/// </summary>
			UnrecognizedResposeString,

			/// <summary>
			/// Data received more than internal buffer can handle
			/// </summary>
			ResponseBufferFull,

			/// <summary>
			/// Some general error when trying to parse a prpoper command
			/// </summary>
			ErrorParsingCommand,

			/// <summary>
			/// Could not establish a good communication path with the imager
			/// </summary>
			ConnectionError,


			/// <summary>
			/// The requested port cannot be connected to
			/// </summary>
			BadConnection,

			/// <summary>
			/// General fault when sending command to imager
			/// </summary>
			CommandError,

			/// <summary>
			/// Imager did not finish command within the alloted time
			/// </summary>
			CommandTimeout,

			/// <summary>
			/// Exposure type setting not recognized
			/// </summary>
			UnknownExposureType,

			/// <summary>
			/// ADC readout channel setting not recognized
			/// </summary>
			UnknownADCtype,

			/// <summary>
			/// Scale/Filter method not recognized
			/// </summary>
			UnknownSFMethodType,

			/// <summary>
			/// Stream initialization error
			/// </summary>
			StreamAllocateError,

			/// <summary>
			/// Could not start streaming data from the imager
			/// </summary>
			StreamStartError
		};

		/// <summary>
		/// Used to specify binning mode of imager
		/// </summary>
		public struct BinningType 
		{
			/// <summary>
			/// The constructor writes these fields directly, so new BinningType(0, 2) keeps x as 0.
			/// Only the X and Y setters turn 0 into 1.
			/// </summary>
			private uint x, y;

			/// <summary>
			/// Create a binning type
			/// </summary>
			/// <param name="xBin">horizontal binning</param>
			/// <param name="yBin">vertical binning</param>
			public BinningType(uint xBin, uint yBin)
			{
				// There is no clamp here, unlike the property setters.
				x = xBin;
				y = yBin;
			}

			/// <summary>
			/// Horizontal binning
			/// </summary>
			public uint X
			{
				get { return x; }
				set 
				{ 
					// Zero is stored as 1, and uint rules out negatives. For example, X = 0 gives
					// 1 and X = 3 gives 3.
					if (value > 0) 
						x = value; 
					else x = 1; 
				}
			}

			/// <summary>
			/// Vertical binning
			/// </summary>
			public uint Y
			{
				get { return y; }
				set 
				{ 
					if (value > 0)
						y = value; 
					else y = 1; 
				}
			}


			/// <summary>
			/// Write binning info as a string
			/// </summary>
			/// <returns>"X X Y"</returns>
			public override string ToString()
			{
				// Binning of 2 by 2 prints "2 X 2".
				return string.Format("{0:D} X {1:D}", x, y);
			}
		};

		/// <summary>
		/// Used to specify a region of interest 
		/// </summary>
		public struct ROItype
		{
			/// <summary>
			/// Specifies the x pixel position for the start of the image
			/// </summary>
			public uint X1; 
			
			/// <summary>
			/// Specifies the y pixel position for the start of the image
			/// </summary>
			public uint Y1;

			/// <summary>
			/// Specifies the width of the image		
			/// </summary>
			public uint X2;
			
			/// <summary>
			/// Specifies the height of the image		
			/// </summary>
			public uint Y2;	

			/// <summary>
			/// Create a read out area
			/// </summary>
			/// <param name="X1"> x pixel position for the start of the image</param>
			/// <param name="Y1">y pixel position for the start of the image</param>
			/// <param name="X2">The width of the image</param>
			/// <param name="Y2">The height of the image</param>
			public ROItype(uint X1, uint Y1, uint X2, uint Y2)
			{
				// X2 and Y2 hold the width and height, not the far corner, so the area covers
				// X1..X1+X2-1.
				this.X1 = X1;
				this.X2 = X2;
				this.Y1 = Y1;
				this.Y2 = Y2;	
            }

			/// <summary>
			/// Write ROI as string in format "x,y Org: Width X Height"
			/// </summary>
			/// <returns></returns>
			public override string ToString()
			{
				// The origin is shown only when it is not 0,0. (0,0,640,480) gives "640Wid X
				// 480Hig", and (10,20,100,50) gives "10,20 Org: 100Wid X 50Hig".
				if (X1 == 0 && Y1 == 0) 
					return string.Format("{0:D}Wid X {1:D}Hig", X2, Y2);
				else return string.Format("{0:D},{1:D} Org: {2:D}Wid X {3:D}Hig",
					X1, Y1, X2, Y2);
			}
		}


		/// <summary>
		/// Used to identify imager state
		/// </summary>
		public enum ImagerStatusType
		{
			/// <summary>
			/// No imager 
			/// </summary>
			NoImager = 0, 
			
			/// <summary>
			/// Imager connected but not doing anything
			/// </summary>
			Idle,

			/// <summary>
			/// Imager currently taking and image
			/// </summary>
			Imaging,

			/// <summary>
			/// Not certain what state the imager is in
			/// </summary>
			Error,

			/// <summary>
			/// Imager is currently in the process of finding itself and controlling itself.
			/// </summary>
			Initializing
		};

		/// <summary>
		/// Used to identify the type of exposure
		/// </summary>
		public enum ExposureType 
		{
			/// <summary>
			/// Unknown/Undefined
			/// </summary>
			None = 0, 
			
			/// <summary>
			/// Timed exposure operation
			/// </summary>
			Timed = 1, 
			
			/// <summary>
			/// Exposure controlled internally by imager
			/// </summary>
			ManualInternal = 4,

			/// <summary>
			/// Exposure signal given externally
			/// </summary>
			ManualExternal = 8, 
			
			/// <summary>
			/// Timed exposure with positive going shutter signal
			/// </summary>
			ManualTimedPos = 16, 
			
			/// <summary>
			/// Timed exposure with negative going shutter signal
			/// </summary>
			ManualTimedNeg = 32, 
			
			/// <summary>
			/// Automatic exposure
			/// </summary>
			AutoExposure = 100 
		};

		/// <summary>
		/// Used to specify the analogue -> digital signal path
		/// </summary>
		public enum ADCtype 
		{
			/// <summary>
			/// ISA Imager => 345kHz
			/// </summary>
			WedgeHiSpd = 1, 
			
			/// <summary>
			/// ISA Imager => 45kHz = low noise option
			/// </summary>
			WedgeLoSpd = 2, 
			
			/// <summary>
			///  old USB Imager => 10kHz = 12 bit A/D IMX007-IMX011 cameras only
			/// </summary>
			Bits12 = 3,

			/// <summary>
			/// USB2 Imager with 16bit ADC, 115kHz
			/// </summary>
			Bits16 = 4
		};

		/// <summary>
		/// Used to set and specify the fan speed option
		/// </summary>
		public enum FanSpeedType 
		{
			/// <summary>
			/// Fan Off
			/// </summary>
			Off = 0, 
			
			/// <summary>
			/// Fan on low
			/// </summary>
			Low = 1, 
			
			/// <summary>
			/// Fan on mid
			/// </summary>
			Med = 2, 
			
			/// <summary>
			/// Fan on high
			/// </summary>
			High = 3 
		};

		/// <summary>
		/// Specified vertical cleaning timing options
		/// </summary>
		public enum vertTiming 
		{
			/// <summary>
			/// High speed
			/// </summary>
			HiSpeed, 
			
			/// <summary>
			/// Low noise
			/// </summary>
			LoNoise, 
			
			/// <summary>
			/// Overlapping
			/// </summary>
			Overlap, 
			
			/// <summary>
			/// Automatically select
			/// </summary>
			Auto
		};

		/// <summary>
		/// Delegate for handling new images
		/// </summary>
		public delegate void ImageHandler(object Imager, ImageEventArgs imageRef);

		/// <summary>
		/// Delegate for telling there is a new fan speed
		/// </summary>
		public delegate void FanSpeedHandler(object Imager, EventArgs args);

		/// <summary>
		/// Delegate for telling the GUI the CCD temperature has changed
		/// </summary>
		public delegate void CCDTempHandler(AImager imgr, double temp);

		/// <summary>
		/// Delegate for telling the GUI the heat sink temperature has changed
		/// </summary>
		public delegate void HeatsinkTempHandler(object Imager, EventArgs args);

		/// <summary>
		/// Delegate for telling the GUI the TEC power setting has changed
		/// </summary>
		public delegate void TECPowerHandler(object Imager, EventArgs args);

		/// <summary>
		/// new status has been received
		/// </summary>
		public delegate void StatusHandler(string stat);

		/// <summary>
		/// The mosaic type to use
		/// </summary>
 		public ValvinexImage.MosaicType mosaic;

		/// <summary>
		/// A list of Image Processors to be used with the imager
		/// </summary>
		public ArrayList TheImageProcessorList;

		/// <summary>
		/// A list of Image Processors to be used with the imager
		/// </summary>
		public ArrayList TheRawImageProcessorList;


		/// <summary>
		/// Each image imager runs in its own thread
		/// </summary>
		protected Thread myThread;

		/// <summary>
		/// Tracks lastError generated by imager
		/// </summary>
		protected ErrorCode lastError;

		/// <summary>
		/// Flag to specify if imager settings have changed
		/// </summary>
		protected bool imagerSettingsChanged;

		/// <summary>
		/// Which exposure mode to use
		/// </summary>
		protected ExposureType exposureSetting;

		/// <summary>
		/// Imager is currently working
		/// </summary>
		protected ImagerStatusType imagerStatus; 

		/// <summary>
		/// THe Exposure Time to use
		/// </summary>
		protected double exposureTime; 

		/// <summary>
		/// Current binning mode
		/// </summary>
		protected BinningType binning; 

		/// <summary>
		/// Current ROI being used to read out imager
		/// </summary>
		protected ROItype rOI; 

		/// <summary>
		/// Maximum readout area of imager
		/// </summary>
		protected ROItype maxImageSize; 

		/// <summary>
		/// Temperature Stabilization power 
		/// </summary>
		protected double limitCoolingPower; 

		/// <summary>
		/// No. of pictures to take in one exposure
		/// </summary>
		protected int exposureCount;

		/// <summary>
		/// Set when cooler is active
		/// </summary>
		protected bool coolerOn;

		/// <summary>
		/// Modified Flush feature On/Off
		/// </summary>
		protected bool modifiedFlushOn;

		/// <summary>
		/// Current fan speed
		/// </summary>
		protected FanSpeedType fanSpeed;

		/// <summary>
		/// How the CCD handles cleaning shifts
		/// </summary>
		protected vertTiming verticalTiming;

		/// <summary>
		/// Set if imager has a color sensor
		/// </summary>
		protected bool isColor;

		/// <summary>
		/// Analog to Digital readout speed
		/// </summary>
		protected ADCtype aDCSelect; //analogue to digital readout speed

		/// <summary>
		/// set if imager is currently actively in a live imaging state 
		/// </summary>
		protected bool live;

		/// <summary>
		/// set if next image to be taken should compute offsets/scaling to balance color components
		/// </summary>
		protected bool colorBalNextImage;


		//Image display settings
		/// <summary>
		/// Black scale
		/// </summary>
		protected double loStretch; 

		/// <summary>
		/// White scale
		/// </summary>
		protected double hiStretch;

		/// <summary>
		/// Current displayed image's gamma
		/// </summary>
		protected double gamma;
	
		/// <summary>
		/// The Current imager temperature set point
		/// </summary>
		protected double tempSetPoint = -99;

		/// <summary>
		/// The current CCD temperature
		/// </summary>
		protected double CCDtemp = -99;

		/// <summary>
		/// Current temperature of the heat sink
		/// </summary>
		protected double tempHeatSink = -99;

		/// <summary>
		/// COoler power level
		/// </summary>
		protected double tECPower = 0;

		/// <summary>
		/// Camera gain
		/// </summary>
		protected double gain = 1.0;

		/// <summary>
		/// Camera Offset
		/// </summary>
		protected double offset = 0.5;


		/// <summary>
		/// Set to abort the current imaging
		/// </summary>
		protected Boolean abort;

		/// <summary>
		/// Use dark subtraction
		/// </summary>
		protected DarkSub darkSub;

		/// <summary>
		/// If true, DarkSub object will be created by setting DarkSubEnabled
		/// </summary>
		protected bool darkSubEnabled;

		/// <summary>
		/// Color Balance reference - used to scale red relative to green
		/// </summary>
		protected double redGreenScl = 1;

		/// <summary>
		/// Color Balance reference - used to scale blue relative to green
		/// </summary>
		protected double blueGreenScl = 1;


		/// <summary>
		/// A reference to the image settings information structure
		/// </summary>
		protected UserSettings userSettings;

		/// <summary>
		/// Use AutoStretch
		/// </summary>
		public bool AutoStretch = true;

		/// <summary>
		/// AutoStretch Type
		/// </summary>
		public int AutoStretchVal = 1;

		/// <summary>
		/// Set this to true if the image is monochrome
		/// </summary>
		public bool Mono = false;

		/// <summary>
		/// Event that is raised when a new image is available.
		/// </summary>
		public event ImageHandler OnNewImage;

		/// <summary>
		/// Event that is raised when a new status is available.
		/// </summary>
		public virtual event StatusHandler OnStatus;

		/// <summary>
		/// Nothing in this class raises this event.
		/// </summary>
		public event FanSpeedHandler OnFanSpeedChange;

		public virtual event CCDTempHandler OnCCDTempChange;

		public virtual event HeatsinkTempHandler OnTempHeatsinkChange;

		public event TECPowerHandler OnTECPowerChange;


		/// <summary>
		/// Raised from the imaging thread, so handlers run on that thread and must marshal to the
		/// UI thread themselves before touching Windows Forms controls.
		/// </summary>
		protected void SendOnNewImage(object obj, ImageEventArgs args)
		{
			OnNewImage?.Invoke(obj, args);
		}

		/// <summary>
		/// With no subscribers the status string is dropped.
		/// </summary>
		protected void SendOnStatus(string stat)
		{
			OnStatus?.Invoke(stat);
		}


		protected string name = "";

		/// <summary>
		/// Constructor
		/// </summary>
		public AImager()
		{
			// The imager starts as NoImager. BeginImaging starts a thread only from Idle, so a
			// subclass's InitImager must move the status to Idle first.
			imagerStatus = ImagerStatusType.NoImager;
			binning = new BinningType(1, 1);
			exposureTime =  0.0;
			// Percent of maximum, so the cooler starts unrestricted.
			limitCoolingPower = 100;
			tempSetPoint = -99;
			tempHeatSink = -99;
			CCDtemp = -99;
			tECPower = 0;
			coolerOn = false;
			exposureSetting = ExposureType.None;
			// One shot per exposure unless it is changed.
			exposureCount = 1;
			modifiedFlushOn = false;
			fanSpeed = FanSpeedType.Off;
		}

		/// <summary>
		/// Is the imager abortable?
		/// </summary>
		public virtual bool Abortable
		{
			get {return false;}
		}

		/// <summary>
		/// Imager black scaling
		/// </summary>
		public virtual double LoStretch
		{
			get {return loStretch;}
			set {loStretch = value;}
		}

		/// <summary>
		/// Imager white scaling
		/// </summary>
		public virtual double HiStretch
		{
			get { return hiStretch; }
			set { hiStretch = value; }
		}


		/// <summary>
		/// Image gamma
		/// </summary>
		public virtual double Gamma
		{
			get { return gamma; }
			set { gamma = value; }
		}

		/// <summary>
		/// Return a string that contains the version of this driver
		/// </summary>
		public abstract string Version
			{get;}

		/// <summary>
		/// The serial number, unique identifier, of the camera.
		/// </summary>
		public virtual ulong SerialNum
		{
			get { return 0; }
		}

		/// <summary>
		/// A User specified camera number
		/// </summary>
		public virtual string CCDNumber
		{
			get {return"Unspecified";}
			set {}
		}

		/// <summary>
		/// Set a name for this imager
		/// </summary>
		public virtual string Name 
		{
			get { return name; }
			set { name = value; }
		}

		/// <summary>
		/// The name to give an unnamed imager for DarkSub load/save
		/// </summary>
		public static string NoName
		{
			get { return "emaNoN"; }
		}

		/// <summary>
		/// Returns the current image from the imager.  This can return
		/// null and it should be checked before being used.
		/// </summary>
		public abstract ValvinexImage CurrentImage
		{
			get;
		}
		
		/// <summary>
		/// If true, DarkSub object will be created by setting DarkSubEnabled
		/// </summary>
		public bool DarkSubEnabled
		{
			get { return darkSubEnabled; }
			set 
			{ 
				// Enabling succeeds only when the dark directory holds a matching file, and
				// otherwise quietly leaves it false. The DarkSub is created once and then reused.
				// It takes its ImagerName from Name at that moment, so later renames do not reach
				// it.
				if (value && CheckDarkDir())
				{
					darkSubEnabled = true;
					if (darkSub == null)
					{
						darkSub = new DarkSub();
						darkSub.ImagerName = this.Name;
					}
				}
				else darkSubEnabled = false;
			}
		}

		/// <summary>
		/// Check if a Dark exists
		/// </summary>
		public bool CheckDarkDir()
		{
			// userSettings must be set before this runs, or this line throws
			// NullReferenceException.
			if (!System.IO.Directory.Exists(userSettings.DarkDir))
				return false;
			System.IO.DirectoryInfo inDirInfo = new System.IO.DirectoryInfo(userSettings.DarkDir);
			// The pattern is Name + "Dark*" + the Fits3P extension, so it matches only files for
			// this imager name. An empty Name matches every dark file.
			System.IO.FileInfo[] inFileInfo = inDirInfo.GetFiles(String.Format("{0}Dark*{1}",
				this.Name, ValvinexImage.FileTypeExt(Imaging.ValvinexImage.FileType.Fits3P)));
			if (inFileInfo.Length == 0)
				return false;
			return true;
		}

		/// <summary>
		/// This method should be execute idempotently to cleanup the of the driver.  
		/// After this method we have every right to expect
		/// that this driver will never be used again.
		/// </summary>
		public virtual void Dispose()
			{}
		
		/// <summary>
		/// This method should be called whenever the user has no more
		/// use for this imager.  Upon entrance here, we will be dealing
		/// with a fully ready to image thread that must be cleanly
		/// shutdown before we leave this method.
		/// </summary>
		public virtual void disconnect()
			{}

		/// <summary>
		/// Stop imaging, but in such a way that may allow a partial image
		/// </summary>
		public AImager.ErrorCode StopImaging()
		{
			// This only clears live. The running thread finishes its current image and then stops
			// on its own.
			this.live = false;
			return ErrorCode.NoError;
		}

		/// <summary>
		/// Start imaging
		/// </summary>
		/// <param name="continuous">set to true to continously take images, false to only take one image</param>
		/// <returns>NoError</returns>
		public AImager.ErrorCode BeginImaging(bool continuous)
		{
			// These are reset even when already imaging, so calling this mid-run changes the
			// continuous mode of the running capture without starting a second thread.
			this.live = continuous;
			this.abort = false;
			// There is never a second thread. Outside Idle this does nothing more and still
			// returns NoError.
			if (imagerStatus == ImagerStatusType.Idle)
			{
				imagerStatus = ImagerStatusType.Imaging;
				CreateImagingThread();
			}
			return ErrorCode.NoError;
		}

		/// <summary>
		/// Start the thread to do our image reading off
		/// </summary>
		private void CreateImagingThread()
		{
			myThread = new Thread(new ThreadStart(imageThread));
			// Lowest priority keeps capture from starving the user interface.
			myThread.Priority = ThreadPriority.Lowest;
			myThread.Start();
		}

		/// <summary>
		/// Abort the imager while it is busy
		/// </summary>
		/// <returns></returns>
		public virtual ErrorCode AbortImaging()
		{
			// This blocks the caller until the imaging thread sets the status back to Idle. Every
			// imageThread must therefore end by setting Idle, including after an abort, or this
			// loop never returns.
			if (imagerStatus == ImagerStatusType.Imaging)
			{
				live = false;
				this.abort = true;
				// Polls every 10 ms.
				while (imagerStatus != ImagerStatusType.Idle) 
				{
					Thread.Sleep(10);
				}				
			}
			return ErrorCode.NoError;
		}

		/// <summary>
		/// Keeps track of the last imager error that occured
		/// </summary>
		public ErrorCode LastError
		{
			get {return lastError;}
		}
		
		/// <summary>
		/// Get the current status of the imager.
		/// </summary>
		public virtual ImagerStatusType ImagerStatus
		{
			get { return imagerStatus; }
		}
		
		/// <summary>
		/// The Exposure Time to use
		/// </summary>
		public virtual double ExposureTime
		{
			get { return exposureTime; }
			set 
			{
			exposureTime = value; }
		}

		/// <summary>
		/// Current mode Binning
		/// </summary>
		public virtual BinningType Binning
		{
			get { return binning; }
			set 
			{
			// Only Binning raises imagerSettingsChanged, and the other setters leave it alone.
			binning = value;
			imagerSettingsChanged = true;}
		}
		
		/// <summary>
		/// Current mode Region of Interest
		/// </summary>
		public virtual ROItype ROI
		{
			get { return rOI; }
			set 
			{
			 rOI = value;}
		}
		
		/// <summary>
		/// Max Image Height for current binning mode
		/// </summary>
		public virtual ROItype MaxImageSize
		{
			// Read-only here, so subclasses fill maxImageSize.
			get { return maxImageSize; }
		}
		
		/// <summary>
		/// Limit temperature cooling power in percent of max
		/// </summary>
		public virtual double LimitCoolingPower
		{
			get { return limitCoolingPower; }
			set
			{
				limitCoolingPower = value;
			}
		}
		
		/// <summary>
		/// Get\Set Temperature Setpoint
		/// </summary>
		public virtual double TempSetPoint
		{
			get { return tempSetPoint; }
			set 
			{
				tempSetPoint  = value;
			}
		}

		/// <summary>
		/// Get CCD Temperature
		/// </summary>
		public virtual double CCDTemp
		{
			get { return CCDtemp; }
		}

		/// <summary>
		/// Read Temperature Sink Current (C)
		/// </summary>
		public virtual double TempHeatSink
		{
			get { return tempHeatSink; }
		}

		/// <summary>
		/// Read the Current TEC Power.
		/// </summary>
		public virtual double TECPower
		{
			get { return tECPower; }
		}
		
		/// <summary>
		/// Turn Cooler Off or On
		/// </summary>
		public virtual bool CoolerOn
		{
			get { return coolerOn; }
			set { coolerOn = value; }
		}

		/// <summary>
		/// The exposure mode
		/// </summary>
		public virtual ExposureType ExposureSetting
		{
			get { return exposureSetting; }
			set { exposureSetting = value; }
		}

		/// <summary>
		/// The number of shots to take for an exposure
		/// </summary>
		public virtual int ExposureCount
		{
			get { return exposureCount; }
			set { exposureCount = value; }
		}
		
		/// <summary>
		/// Set ModifiedFlush ON\OFF
		/// </summary>
		public virtual bool ModifiedFlushOn
		{
			get { return modifiedFlushOn; }
			set { modifiedFlushOn = value; }
		}

		/// <summary>
		/// Fan Speed
		/// </summary>
		public virtual FanSpeedType FanSpeed
		{
			get { return fanSpeed; }
			set { fanSpeed = value; }
		}

		/// <summary>
		/// Camera gain
		/// </summary>
		public virtual double Gain
		{
			get { return gain; }
			set { gain = value; }
		}

		/// <summary>
		/// Camera offset
		/// </summary>
		public virtual double Offset
		{
			get { return offset; }
			set { offset = value; }
		}

		/// <summary>
		/// Readout Timing Setting
		/// </summary>
		public virtual vertTiming VerticalTiming
		{
			get { return verticalTiming; }
			set { verticalTiming = value; }
		}
		
		/// <summary>
		/// Does this imager have color pixels?
		/// </summary>
		public virtual bool IsColor
		{
			// Read-only, so a subclass sets isColor.
			get { return isColor; }
		}

		/// <summary>
		/// Set image readout speed
		/// </summary>
		public virtual ADCtype ADCSelect
		{
			get { return aDCSelect; }
			set { aDCSelect = value; }
		}

		/// <summary>
		/// Is the imager in continuous mode?
		/// </summary>
		public virtual bool Live
		{
			// Cleared by StopImaging and AbortImaging, and set only through BeginImaging.
			get { return live;}
		}

		/// <summary>
		/// This method should take some amount of time to initialize any of it local
		/// data structures. This method needs to be called and must return without
		/// error before we can do anything else.
		/// </summary>
		public abstract ErrorCode InitImager(string ImagerName);
		
		/// <summary>
		/// Recieve a list of possible imager settings 
		/// </summary>
		/// <returns></returns>
		public abstract string[] ImagerList();

		/// <summary>
		/// This method could be called by the client of this imager to present
		/// instances of this device with an opportunity to present some form of
		/// user interface for controling the properties of this device.
		/// </summary>
		/// <param name="parent">Form that is calling this method and that should be placed
		///  in an owner relationship.</param>
		public abstract void ControlDialog(System.Windows.Forms.Form parent);

		/// <summary>
		/// This is the primary way for defining an action that an imager can take.
		/// </summary>
		protected abstract void imageThread();
		
		/// <summary>
		/// Tell the camera to compute and use ColorBalance
		/// </summary>
		public virtual bool ColorBalNextImage
		{
			get { return colorBalNextImage; }
			set { colorBalNextImage = value; }
		}

		/// <summary>
		/// Get or set the red/green color balance scaling ratio
		/// </summary>
		public virtual double RedGreenScl
		{
			get { return redGreenScl; }
			set { redGreenScl = value; }
		}

		/// <summary>
		/// Get or set the blue/green color balance scaling ratio
		/// </summary>
		public virtual double BlueGreenScl
		{
			get { return blueGreenScl; }
			set { blueGreenScl = value; }
		}
	}
}
