using System;
using System.Collections;
using System.Drawing;
using System.Drawing.Imaging;
using Valvinex.Imager;
using System.Windows.Forms;
using Win32;

namespace Valvinex.Imaging
{
	/// Perform an Image processing function.  This Object is attached to the Image processor.
	/// Image processing is occuring in the ProcessImage(here)
	/// method.  If the OnProcessEnd is set then it will fire at the end of the
	/// Process,  and the Image is set to null.
    
	//--------------------------
	//Time Laps Processing
	//--------------------------
	public class TimeLaps : IImageProcessable
	{
		public enum state {start, imaging, wait, end};

		//Processing variables
		private RedisplayImageHandler OnRedisplayImage;
		private ProcessingCompleteHandler OnProcessEnd;
		private Imager.AImager.StatusHandler OnStatusUpdate;

		//Time Laps variables
		private TimeSpan FrameTime;
		private TimeSpan WaitTime;
		private TimeSpan TotalTime;
		private ArrayList pList;

		private state curState;

		private DateTime TotalEndTime;
		private DateTime FrameEndTime;
		private DateTime WaitEndTime;
		private DateTime StartTime;
		private ValvinexImage lastImage;

		//Event Handler add/remove accessors
		public event RedisplayImageHandler OnRedisplay
		{
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			add{OnRedisplayImage += value;}
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			remove{OnRedisplayImage -= value;}
		}

		public event ProcessingCompleteHandler OnProcessComplete
		{
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			add{OnProcessEnd += value;}
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			remove{OnProcessEnd -= value;}
		}

		public event Imager.AImager.StatusHandler OnStatus
		{
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			add{OnStatusUpdate += value;}
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			remove{OnStatusUpdate -= value;}
		}

		//-----------------
		//Constructor
		//-----------------
		public TimeLaps(TimeSpan Frame, TimeSpan Wait, TimeSpan Total, ArrayList List)
		{
			FrameTime = Frame;
			WaitTime = Wait;
			TotalTime = Total;
			pList = List;
			InitProcess();
		}

		//Returns current state
		public state CurState{ get{ return(curState); }}

		//----------------------
		//InitProcess
		//Intialize variables when started.
		//----------------------
		public int InitProcess()
		{
			//Indefine TotalEndTime if TotalTime == 0. ie. Goes On forever.
			if(TotalTime != new TimeSpan(0,0,0))
				TotalEndTime = DateTime.Now + TotalTime;
			else
				TotalEndTime = DateTime.MinValue;
			curState = state.start;
			StartTime = DateTime.Now;
			return(0);
		}

		//---------------
		//ProcessImage
		// Perform a Import, from ImageProcess class.
		// Sets up timing and pass control between start->imaging->wait->imaging  etc
		//---------------
		public void ProcessImage(ref ValvinexImage image, ROI roi)
		{

			// Each call advances at most one step: start only arms the frame timer and passes the
			// image through, and the first frame counts toward the imaging period.
			switch(curState)
			{
				//Start state, set FrameEndTime;
				case state.start:
					// FrameEndTime is measured from the start call, so a FrameTime of 00:05:00
					// means frames pass through for five minutes of wall clock, whatever their
					// exposure count.
					FrameEndTime = DateTime.Now + FrameTime;
					curState = state.imaging;
					break;

				//Imaging state, process images
				case state.imaging:
					//Imaging complete, set Taking time if needed.
					if(DateTime.Now > FrameEndTime)
					{
						// The end test uses the end of the coming wait, not now: with 2 minutes of
						// total time left and a 3 minute wait, the cycle ends instead of starting
						// a wait that would overrun.
						WaitEndTime = DateTime.Now + WaitTime;
						//Are we done?
						if(TotalEndTime != DateTime.MinValue && WaitEndTime > TotalEndTime)
						{
							curState = state.end;
						}
						else
							curState = state.wait;
					}
					else
					{
						//Show user what is happening.
						if(OnStatusUpdate != null)
						{
							TimeSpan FrameLeft = FrameEndTime - DateTime.Now;
							TimeSpan TotalLeft;
							// With no total limit the second figure counts up as elapsed time
							// rather than down as time left.
							if(TotalEndTime == DateTime.MinValue)
								TotalLeft = DateTime.Now - StartTime;
							else
								TotalLeft = TotalEndTime - DateTime.Now;
							// Only Minutes and Seconds are shown, so spans of an hour or more
							// wrap; 1:05:30 shows as 05:30.
							OnStatusUpdate(String.Format("Time Laps\nImaging {0}:{1}\nTotal   {2}:{3}",
							FrameLeft.Minutes.ToString("00"), FrameLeft.Seconds.ToString("00"),
								TotalLeft.Minutes.ToString("00"), TotalLeft.Seconds.ToString("00")));
						}
					}
					break;
			   
				//Wait state.  Return nothing for image
				case state.wait:
					//Wait time expires, go back to imaging.
					if(DateTime.Now > WaitEndTime)
					{
						// Other processes in the list are re-initialised before each new imaging
						// period so counters and stacks from the previous period do not carry
						// over. This one is skipped because re-initialising would reset its own
						// state and total end time.
						FrameEndTime = DateTime.Now + FrameTime;

						//run init process on all processes except this one.
						foreach(IImageProcessable ip in pList)
						{
							if(ip is TimeLaps)
								continue;
							if(ip.InitProcess() != 0)
							{
								curState = state.end;
								// A non-zero return from any InitProcess stops the whole time
								// lapse at once, and the current image is dropped by the end case.
								goto case state.end;
							}
						}

						curState = state.imaging;
					}
					else
					{
						// Setting the image to null during a wait keeps later processes in the
						// chain from seeing frames taken between periods.
						image = null;
						//Show user what is happening.
						if(OnStatusUpdate != null)
						{
							TimeSpan WaitLeft = WaitEndTime - DateTime.Now;
							TimeSpan TotalLeft;
							if(TotalEndTime == DateTime.MinValue)
								TotalLeft = DateTime.Now - StartTime;
							else
								TotalLeft = TotalEndTime - DateTime.Now;
							OnStatusUpdate(String.Format("Time Laps\nWaiting {0}:{1}\nTotal   {2}:{3}",
								WaitLeft.Minutes.ToString("00"), WaitLeft.Seconds.ToString("00"),
								TotalLeft.Minutes.ToString("00"), TotalLeft.Seconds.ToString("00")));
						}

					}
					break;

				// The end state is sticky: every later call fires OnProcessEnd again and returns a
				// null image.
				case state.end:
					if(OnProcessEnd != null)
						OnProcessEnd( this, null );
					image = null;
					break;
			}
			// LastImage is null after any wait or end call, so it only holds a frame passed
			// through during imaging.
			lastImage = image;
			return;
		}
		public ValvinexImage LastImage { get{return(lastImage);}	}
	}
}
