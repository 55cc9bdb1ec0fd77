/*
 * Runs telescope autoguiding as a per-frame state machine: each call to ProcessImage finds the
 * star centroid, re-centres the ROI on it and then acts according to curState. InitProcess must
 * run first; it zeroes the reference and shift sums and picks calibration or guiding. An
 * uncalibrated run goes through backlash, startCal, waitMov, setCal and yCal, which learn the
 * image angle and scale of a West move and the sign of a North move. After that it enters guide,
 * which turns centroid drift into timed moves sent through theScope. imageCount and sentCorrection
 * are shared per-state counters, and every state change resets them. CheckTelescope separately
 * connects to the mount and checks its product and firmware.
 */
using System;
using System.Windows.Forms;
using System.Runtime.CompilerServices;
using Valvinex;
using Dsi;

namespace Valvinex.Imaging
{
	public class AutoGuide: IImageProcessable, IDisposable, ITrackRegion
	{		

		public enum state
		{
			idle,
			backlash,
			blWait,
			yCal,
			startCal,
			waitMov,
			setCal,
			guide
		}
	
		//readonly data
		private const double calTime = 3000; //ms
		private const double calShiftStart = 15; //pix
		/// <summary>
		/// Number of frames averaged for the reference and shifted centroids; with 1, each average
		/// is a single frame.
		/// </summary>
		private const double avgCnt = 1; //#
		private const double UpperLim = 2000;
		private const double LowerLim = -2000;
		private const double blShft = 8;
		
		/// <summary>
		/// Upper bound on any single move in ms; the guide state recalculates it from the ROI size,
		/// and that value stays in force for later calibrations.
		/// </summary>
		private int MaxCorTime = 5000; //ms
		
		//events
		[field: NonSerialized] private RedisplayImageHandler redisplayEvent;
		/// <summary>
		/// Synchronized accessors lock the instance, so subscribing and unsubscribing from other
		/// threads does not race.
		/// </summary>
		public event RedisplayImageHandler OnRedisplay
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add{redisplayEvent += value;}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove{redisplayEvent -= value;}
		}
		[field: NonSerialized] private ProcessingCompleteHandler completeEvent;
		public event ProcessingCompleteHandler OnProcessComplete
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add{completeEvent += value;}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove{completeEvent -= value;}
		}
		
		[field: NonSerialized] private Valvinex.Imager.AImager.StatusHandler StatEvent;
		public event Valvinex.Imager.AImager.StatusHandler OnStatus
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add{StatEvent += value;}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove{StatEvent -= value;}
		}
		
		private ScopeConnect.Autostar theScope = null;
		public ScopeConnect.Autostar TheScope
		{
			get {return theScope;}
			set {theScope = value;}
		}
		
		public bool Calibrated
		{
			get {return calibrated;}
			set {calibrated = value;}
		}
		
		private UserSettings userSettings;
		
		private bool calibrated;
		public bool RevUD = false;
		public bool RevLR = false;
		
		private double pixSize;
		
		//Fields
		private int serPortNum;
		public string Name;
		protected ROI roi;
		protected Centroid centroid;
		private int fl;
		/// <summary>
		/// Starts idle, so ProcessImage returns without moving the scope until InitProcess has
		/// chosen a state.
		/// </summary>
		private state curState = state.idle;
		private double secPerPix;
		private ValvinexImage lastImage;
		/// <summary>
		/// Per-state frame counter; every transition resets it to 0, or to 1 when yCal enters
		/// guide, so the next state can tell its first frame apart.
		/// </summary>
		private int imageCount;
		private double refX;
		private double refY;
		private double shftX;
		private double shftY;
		/// <summary>
		/// Number of frames still to skip while the last commanded move settles; states count it
		/// down once per frame.
		/// </summary>
		private int sentCorrection = 0;
		private double corrGain = 0.5;
		private double calShift;
		private double angle;
		private double mag;
		private bool XPlus;
		private bool YPlus;
		private int shftExt;
		private DateTime BLT;
		private TimeSpan maxBLT = new TimeSpan (0, 0, 10);
		private TimeSpan blWaitTime = new TimeSpan (0, 0, 3);
		private double blX;
		private double blY;
		private bool upsidedown = false;
		private double eTime;
		/// <summary>
		/// Length in ms of the last calibration move; yCal reuses the value set in startCal, so its
		/// North moves match the West calibration move.
		/// </summary>
		private double milSec;
		private double difPix;
						
		//Constructors
		public AutoGuide()
		{
			// Focal length and port are loaded from saved settings; pixSize defaults to 0.007 in
			// the same units as fl.
			userSettings = new UserSettings();
			fl = userSettings.FocalLeng;
			serPortNum = userSettings.Com;
			pixSize = 0.007;
			calibrated = false;
		}
		
		public void Dispose()
		{
		}
		
		public double PixSize
		{
			get{return pixSize;}
			set{pixSize = value;}
		}
		
		public int SerPortNum
		{
			get{return serPortNum;}
			set
			{
				// Only ports 1 to 255 are accepted and saved to settings; other values are
				// silently ignored.
				if(value>0 && value <256)
				{
					serPortNum = value;
					userSettings.Com = serPortNum;
				}
			}
		}
		public override string ToString()
		{
			if(Name!=null)
			{
				return Name;
			}
			return base.ToString();
		}
		
		public ROI Roi
		{
			get {return roi;}
			set{roi = value;}
		}
		public Centroid Cent
		{
			get{return centroid;}
			set{centroid = value;}
		}
		public int Fl
		{
			get{return fl;}
			// Non-positive focal lengths are ignored; accepted ones are saved to settings.
			set{if(value > 0)
			{
				fl = value;
				userSettings.FocalLeng = fl;
			}}
		}
		
		public void GoIdle()
		{
			curState = state.idle;
		}
		
		public state CurState
		{
			get{return curState;}
		}
		
		public int InitProcess()
		{
			// Returns 1 without changing state if the scope is missing or disconnected or no
			// centroid finder is set; returns 0 when guiding or calibration has started.
			if(theScope==null || ! theScope.Connected || centroid==null)
			{
				return 1;
			}
				
			imageCount = 0;
			// 206264.8 is arcseconds per radian, so the numerator is the angular size of one
			// pixel; e.g. pixSize 0.007 and fl 1000 give 1.444", and dividing by 15 gives 0.0963,
			// so a 15-pixel shift becomes a 1444 ms move.
			secPerPix = (206264.80624709636 * 2 * Math.Atan(pixSize/2/fl))/calShiftStart;
			
			// The reference and shift values are sums that startCal and setCal add to, so they
			// must start at zero; zero refs also make guide capture the current centroid.
			refX=refY=shftX=shftY=0;
			if(calibrated)
			{
				curState = state.guide;
			}
			else
			{
				curState = state.backlash;
			}
			return 0;
		}
		
		public ValvinexImage LastImage
		{
			get{return lastImage;}
		}
		
		public double RefX
		{
			get{return refX;}
			// Changing a reference makes DifPix read 1000 until the next correction frame
			// recomputes it.
			set{if(refX != value){refX = value; difPix = 1000;}}
		}
		public double RefY
		{
			get{return refY;}
			set{if(refY != value){refY = value; difPix = 1000;}}
		}
		
		public double CorrGain
		{
			get{return corrGain;}
			set{corrGain = value;}
		}
		
		private int waitFrames(double milSec)
		{
			
			// Turns a move time into a number of frames to wait; e.g. 1444 ms at a 2 s exposure
			// gives round(0.72)+1 = 2 frames. Short exposures assume 500 ms per frame, giving 4
			// frames. The +1 always waits at least one frame.
			if (eTime > 0.99)
			{
				return ((int)Math.Round(milSec/1000/eTime))+1;
			}
			else
			{
				return ((int)Math.Round(milSec/500))+1;
			}
		}
		
		public void ProcessImage(ref ValvinexImage image, ROI roiNotUsed)
		{
			eTime = image.theStats.Exposure;
			//Find Centroid
			if(centroid != null)
			{
				centroid.ProcessImage(ref image, roi);
				// Keeps the ROI centred on the star so the next frame's centroid search follows
				// it.
				roi.MoveTo((int)centroid.XCentroid, (int)centroid.YCentroid);
			}
			double difX;
			double difY;
			double cor;
			double calMag;
			ScopeConnect.Autostar.Direction dirNS;
			ScopeConnect.Autostar.Direction dirEW;
			int mEW;
			int mNS;
			
			switch (curState)
			{
				case state.idle:
					return;
				case state.backlash:
					// On the first frame the start position is recorded and a combined North and
					// West move is sent, taking up slack before calibration. Later frames report
					// the drift and count down the settle frames.
					if(imageCount == 0)
					{
						blX = centroid.XCentroid;
						blY = centroid.YCentroid;
						milSec = calShiftStart * secPerPix * 1000;
						if(milSec > MaxCorTime)
						{
							milSec = MaxCorTime;
						}
						theScope.Guide(ScopeConnect.Autostar.Direction.North, (int)milSec, ScopeConnect.Autostar.Direction.West, (int)milSec);
						BLT = DateTime.Now;
						sentCorrection = waitFrames(milSec);
					}
					else
					{
						difX = Math.Abs(centroid.XCentroid - blX);
						difY = Math.Abs(centroid.YCentroid - blY);
						if(StatEvent!=null)
						{
							StatEvent(string.Format("BLD X:{0} Y:{1}", difX.ToString("F1"),difY.ToString("F1")));
						}
						if(sentCorrection <= 0)
						{
							imageCount = 0;
							curState = state.startCal;
							// The break skips the imageCount increment, so startCal begins at 0.
							break;
						}
						else
						{
							sentCorrection--;
						}
					}
					imageCount++;
					break;
				case state.blWait:
					// Moves to startCal once blWaitTime has passed since the backlash move.
					if((DateTime.Now - BLT) > blWaitTime)
					{
						imageCount = 0;
						curState = state.startCal;
						break;
					}
					break;
				case state.startCal:
					// Sums the reference centroid over avgCnt frames. Once enough are taken, it
					// sends a West-only move and waits for it to settle.
					if(imageCount < avgCnt)
					{
						
						refX+=centroid.XCentroid;
						refY+=centroid.YCentroid;
						imageCount++;
						if(StatEvent!=null)
						{
							StatEvent("Ave ref cent:"+imageCount.ToString()+" X:"+centroid.XCentroid.ToString("F1")+" Y:"+centroid.YCentroid.ToString("F1"));
						}
					}
					if(imageCount >= avgCnt)
					{
						calShift= calShiftStart;
						
						milSec = calShift * secPerPix * 1000;
						
						if(milSec > MaxCorTime)
						{
							// When the pulse would exceed MaxCorTime, the shift is reduced to
							// match, so mag stays consistent with the pulse actually sent.
							calShift = (MaxCorTime / 1000.0) / secPerPix;
							milSec = MaxCorTime;
						}
						// Turns the sums into averages; refX/refY are the starting point for
						// measuring the calibration shift.
						refX/=avgCnt;
						refY/=avgCnt;
						theScope.Guide(ScopeConnect.Autostar.Direction.North, 0,
						               ScopeConnect.Autostar.Direction.West,(int)milSec);
						sentCorrection = waitFrames(milSec);
						curState = state.waitMov;
						imageCount = 0;
						shftExt = 1;
						if(StatEvent!=null)
						{
							StatEvent("Start Cal:"+refX.ToString("F1")+" "+refY.ToString("F2"));
						}
					}
					break;
				case state.waitMov:
					// The frame that ends the countdown is not measured; setCal starts sampling on
					// the next frame.
					if(sentCorrection > 0)
					{
						sentCorrection--;
					}
					else
					{
						curState = state.setCal;
					}
					break;
				case state.setCal:
					if(imageCount < avgCnt)
					{
						shftX+=centroid.XCentroid;
						shftY+=centroid.YCentroid;
						imageCount++;
						if(StatEvent!=null)
						{
							StatEvent("Ave cal cent:"+imageCount.ToString()+" X:"+centroid.XCentroid.ToString("F1")+" Y:"+centroid.YCentroid.ToString("F1"));
						}
					}
					if(imageCount >= avgCnt)
					{
						shftX/=avgCnt;
						shftY/=avgCnt;
						
						// The difference from the reference is the image displacement caused by
						// the West move.
						shftX-=refX;
						shftY-=refY;
					
						
						angle = DifXYtoAngle(shftX,shftY);
						
						
						// Expected shift in pixels per measured pixel; e.g. calShift 15 and a
						// measured shift of (9,12), length 15, give mag 1.0 and angle atan(12/9) =
						// 0.927 rad.
						mag = (calShift * shftExt)/Math.Sqrt(Math.Pow(shftX,2)+Math.Pow(shftY,2));
						if(StatEvent!=null)
						{
							StatEvent("A:"+angle.ToString("F1")+" M:"+mag.ToString("F1"));							
						}
						
						sentCorrection = waitFrames(1000);
						// After calibration, guide targets refX from startCal and refY from the
						// backlash start position.
						refY = blY;
						imageCount = 0;
						curState = state.yCal;
					}
					break;
				case state.yCal:
					difY = centroid.YCentroid - blY;
					difX = centroid.XCentroid - blX;
					
					if(StatEvent!=null && imageCount > 0)
					{
						StatEvent(string.Format("YCal Yd:{0}", difY.ToString("F1")));
					}
					// Waits about one second of frames, then records a new baseline and sends a
					// North move of milSec.
					if(sentCorrection > 0)
					{
						sentCorrection--;
					}
					else if(imageCount == 0)
					{
						
						blY = centroid.YCentroid;
						blX = centroid.XCentroid;
						theScope.Guide(ScopeConnect.Autostar.Direction.North, (int)milSec,
						               ScopeConnect.Autostar.Direction.West, 0);
						imageCount++;
						sentCorrection = waitFrames(milSec);
						
					}
					else
					{
						imageCount++;
						// Until the total displacement from the baseline, scaled by mag, reaches
						// 80% of calShift, another North move is sent; the baseline is kept, so
						// the moves add up.
						if(Math.Sqrt(Math.Pow(difY,2)+Math.Pow(difX,2)) * mag < calShift*0.8)
						{
							theScope.Guide(ScopeConnect.Autostar.Direction.North, (int)milSec,
					               		ScopeConnect.Autostar.Direction.West, 0);
					  		sentCorrection = waitFrames(milSec);
							return;
						}
						cor = DifXYtoAngle(difX,difY);
						cor -= angle;
						// A North direction clockwise from the West axis, i.e. cor in (−π,0) or
						// (π,2π), means the image's North is mirrored. For example, angle 0.2 and
						// North at 4.9 give cor 4.7, so RevUD is true.
						if((cor < 0 && cor > -Math.PI) || cor > Math.PI && cor < 2*Math.PI)
						{
							RevUD = true;
						}
						else
						{
							RevUD = false;
						}
						// Setting imageCount to 1 skips guide's reference capture and keeps the
						// calibration references.
						imageCount = 1;
						curState=state.guide;
					  	sentCorrection = waitFrames(1000);
						calibrated = true;
						if(redisplayEvent!=null)
						{
							redisplayEvent( null, null);
						}
					}
					break;
				case state.guide:
					if(imageCount == 0)
					{
						// Zero references mean nothing was set by calibration or RefX/RefY, so the
						// current star position becomes the target; no move is sent on this frame.
						if(refX==0 && refY == 0)
						{
							refX =  centroid.XCentroid;
							refY =  centroid.YCentroid;
						}
						imageCount++;
						if(StatEvent!=null)
						{
							StatEvent("Ref X, Y");
						}
						sentCorrection = 0;
					}
					else
					{
						if(sentCorrection > 0)
						{
							sentCorrection--;
						}
						else
						{
							imageCount++;
							difX = centroid.XCentroid - refX;
							difY = centroid.YCentroid - refY;
							//flip east to west
							difX = -difX;
							//flip north to south
							difY = -difY;
							if(StatEvent!=null)
							{
								StatEvent(string.Format("X:{0} Y:{1}", difX.ToString("F1"), difY.ToString("F1")));
							}
							// The drift is re-expressed relative to the calibrated West axis, then
							// split into West-axis and perpendicular components.
							cor = DifXYtoAngle(difX,difY);
							cor -= angle;
							difPix = Math.Sqrt(Math.Pow(difX,2)+Math.Pow(difY,2));
							// Example: drift (-3,4) after the flips, angle 0, mag 1, gain 0.5
							// gives difPix 5 and calMag 2.5, which splits into (-1.5, 2.0).
							calMag = difPix * mag * corrGain;
							difX = calMag * Math.Cos(cor);
							difY = calMag * Math.Sin(cor);
							// Mirrors the perpendicular component when yCal found the image's
							// North reversed.
							if(RevUD)
							{
								difY = -difY;
							}
												
							// Sign picks the direction: positive goes West/North, negative goes
							// East/South with the absolute time; e.g. -1.5 px at 0.0963 becomes
							// East 144 ms.
							milSec = difX * secPerPix *1000;
							// One frame is skipped after every correction so the next measurement
							// sees the moved star.
							sentCorrection = 1;
							if(milSec > 0)
							{
								dirEW = ScopeConnect.Autostar.Direction.West;
								mEW = (int)milSec;
							}
							else
							{
								dirEW = ScopeConnect.Autostar.Direction.East;
								mEW = (int)-milSec;
							}
							milSec = difY * secPerPix * 1000;
							if(milSec > 0)
							{
								dirNS = ScopeConnect.Autostar.Direction.North;
		               			mNS = (int)milSec;
							}
							else
							{
								dirNS = ScopeConnect.Autostar.Direction.South;
			               		mNS = (int)-milSec;
							}
							
							if(roi!=null)
							{
								// Limits a move to half the smaller ROI side, scaled by gain; e.g.
								// 64×64 gives 32 × 96.3 × 0.5 ≈ 1540 ms, capped at 9000.
								MaxCorTime = (int)(Math.Min(roi.XSize, roi.YSize) /2*secPerPix*1000 * corrGain);
								if(MaxCorTime > 9000)
								{
									MaxCorTime = 9000;
								}
							}
							
							if(mNS > MaxCorTime)
							{
								mNS = MaxCorTime;
							}
							if(mEW > MaxCorTime)
							{
								mEW = MaxCorTime;
							}
							theScope.Guide(dirNS,mNS,dirEW, mEW);
						}
					}
					break;
			}
		}
		
		/// <summary>
		/// Returns the direction of (difX, difY) in radians, measured counterclockwise from +X. For a
		/// nonzero vector it falls in [0, 2π). Atan of the absolute ratio gives the first-quadrant
		/// angle, and the branches below mirror it into the right quadrant.
		/// </summary>
		private double DifXYtoAngle(double difX, double difY)
		{
			double ret;
			
			if(difX==0)
			{
				// A zero vector falls in this branch and returns π/2.
				ret = difY < 0 ? Math.PI*3/2 : Math.PI/2;
			}
			else if(difY==0)
			{
				ret = difX < 0 ? Math.PI : 0;
			}
			else
			{
				ret = Math.Atan(Math.Abs(difY/difX));	
			}
			if(difX<0 && difY>0)
			{
				ret = Math.PI-ret;
			}
			else if(difX<0 && difY<0)
			{
				ret = Math.PI + ret;
			}
			else if(difX>0 && difY<0)
			{
				ret = 2*Math.PI - ret;
			}
			return ret;			
		}
		//Returns true if connection is ok
		public bool CheckTelescope()
		{
			//Test scope class
			if(theScope == null)
			{
				// Every failure returns false; message boxes are shown only when RemoteOn is off.
				if(!userSettings.RemoteOn)
				{
					MessageBox.Show("Null Scope","Error");
				}
				return false;
			}
			//Test scope communication
			if(!theScope.Connected)
			{

				// Tries to connect on the port saved in settings before giving up.
				if(!theScope.Connect("com"+userSettings.Com.ToString(), ScopeConnect.ClientType.Guider, 0))
				{
					if(!userSettings.RemoteOn)
					{
						MessageBox.Show("Bad Port","Error");
					}
					return false;
				}
			}
			//check for correct ROM version Either LX or Autostar; Autostar.Connect renames the
			//LX2001 product to LX200 GPS.
			if(theScope.ProdStr == "LX200 GPS")
			{
				try
				{
					// The first three characters are read as a decimal number in invariant
					// culture; below 1.7, or text too short or not numeric, fails the check.
					if(Double.Parse(theScope.VerStr.Substring(0,3), System.Globalization.CultureInfo.InvariantCulture) < 1.7)
					{
						if(!userSettings.RemoteOn)
						{
							MessageBox.Show("Version "+theScope.VerStr.TrimEnd('#')+" doesn't support autoguide. Upgrade to 1.7e or greater","Error");
						}
						return false;
					}
				}
				catch
				{
					if(!userSettings.RemoteOn)
					{
						MessageBox.Show("Version "+theScope.VerStr.TrimEnd('#')+" doesn't support autoguide. Upgrade to 1.7e or greater","Error");
					}
					return false;
				}
			}
			else if(theScope.ProdStr == "Autostar")
			{
				try
				{
					// The first two characters are read as an integer; below 27, or text that does
					// not parse, fails the check.
					if(Int32.Parse(theScope.VerStr.Substring(0,2)) < 27)
					{
						if(!userSettings.RemoteOn)
						{
							MessageBox.Show("Version "+theScope.VerStr.TrimEnd('#')+" doesn't support autoguide. Upgrade to 27Eh or greater","Error");
						}
						return false;
					}
				}
				catch
				{
					if(!userSettings.RemoteOn)
					{
						MessageBox.Show("Version "+theScope.VerStr.TrimEnd('#')+" doesn't support autoguide. Upgrade to 27Eh or greater","Error");
					}
					return false;
				}
			}
			else
			{
				if(!userSettings.RemoteOn)
				{
					MessageBox.Show("Unrecognized Product","Error");
				}
				return false;
				
			}
			// Reached only when the product is recognised and its firmware passes the version
			// check.
			if(!userSettings.RemoteOn)
			{
				MessageBox.Show("Telescope connection verified","Passed");
			}
			return true;
		}	
		public double DifPix
		{
			// Length in pixels of the drift used in the latest guide correction.
			get{return difPix;}
		}
	}
}
