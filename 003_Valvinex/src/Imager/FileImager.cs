using System;
using System.Windows.Forms;
using Valvinex.Imaging;

namespace Valvinex.Imager
{
	/// <summary>
	/// This is the imager class that reads images from files.
	/// </summary>
	public class FileImager : AImager
	{
		/// <summary>
		/// Return the version string
		/// </summary>
		public override string Version
		{
			get {return"0.1";}
		}

		/// <summary>
		/// Constructor
		/// </summary>
		public FileImager()
		{
			busy = false;
		}

		/// <summary>
		/// Current imager
		/// </summary>
		public override ValvinexImage CurrentImage
		{
			get { return currentImage; }
		}
	
		/// <summary>
		/// This imager has no configuration dialog.
		/// </summary>
		public override void ControlDialog(System.Windows.Forms.Form parent)
		{
		}
		
		/// <summary>
		/// Return name of imager type or of connected imager
		/// </summary>
		/// <returns></returns>
		public override string[] ImagerList()
		{ 		
			// Returns null, not an empty array.
			return null; 
		}

		/// <summary>
		/// Initialize the imager. MUST BE CALLED BEFORE YOU CAN USE IT!
		/// </summary>
		/// <param name="ImagerName"></param>
		/// <returns></returns>
		public override AImager.ErrorCode InitImager(string ImagerName)
		{
			// There is no device to find. Going straight to Idle is what lets BeginImaging start
			// the thread.
			imagerStatus = ImagerStatusType.Idle;
			return ErrorCode.NoError;
		}

		private string currentImageName = "";

		private DateTime lastTime = DateTime.Now;

		/// <summary>
		/// Current image name being read
		/// </summary>
		public string CurrentImageName
		{
			get {return currentImageName;}
		}

		/// <summary>
		///  Image reading loop
		/// </summary>
		protected override void imageThread()
		{
			// While busy, FileList ignores new values, so the list cannot change during a run.
			busy = true;
			ValvinexImage theImage = null;
			// FileList must be set before imaging starts, because a null list throws here.
			foreach(string lfile in fileList)
			{
				currentImageName = lfile;
				// The first file creates the image and resets stretch from its own maximum
				// intensity. Later files reuse the object and keep the current stretch and gamma.
				if (currentImage == null)
				{
					currentImage = new ValvinexImage(lfile);
					loStretch = 0;
					hiStretch = currentImage.MaxIntensity;
					gamma = 1.0;
				}
				else 
				{
					this.currentImage.Open(lfile);
					this.currentImage.LoStretch = this.loStretch;
					this.currentImage.HiStretch = this.hiStretch;
					this.currentImage.Gamma = this.gamma;
				}
				theImage = currentImage;
				// The raw chain runs before the main chain, and each processor may replace the
				// image through ref. Setting it to null drops the frame: the rest of the chains and
				// the event are skipped.
				if(TheRawImageProcessorList != null && !abort)
				{
					// Locking on this imager serializes the chain with any other code that locks
					// this imager.
					lock(this)
					{
						foreach (IImageProcessable ipLoop in TheRawImageProcessorList)
						{
						//send the image to all processing modules
							ipLoop.ProcessImage(ref theImage, null);
							if(theImage == null) break;
						}
					}
				}
				if(theImage != null && TheImageProcessorList != null && !abort)
				{
					lock(this)
					{
						foreach (IImageProcessable ipLoop in TheImageProcessorList)
						{
						//send the image to all processing modules
							ipLoop.ProcessImage(ref theImage, null); 
							if(theImage == null) break;
						}
					}
				}
				// Abort is checked again here so an aborted image is not delivered.
				if (!abort && theImage != null)
				{
					ImageEventArgs args;
					args = new ImageEventArgs(theImage);
					SendOnNewImage(this, args);
				}
				if (abort) break;
			}
			// Idle is set last among the state resets, because AbortImaging waits for it.
			abort = false;
			live = false;
			busy = false;
			imagerStatus = ImagerStatusType.Idle; //let the world know we are done
			// Null arguments mark the end of the run, so handlers must accept null.
			SendOnNewImage(this, null);
		}
		
		/// <summary>
		/// The list of file to read and display
		/// </summary>
		public string[] FileList
		{
			get { return fileList; }
			set { 
				// A value set while busy is dropped without an error.
				if (!busy)
					fileList = value;
			}
		}

		//busy indicator
		private bool busy;
		//list of files to read
		private string[] fileList;
		//current ValvinexImage object containing the data
		private ValvinexImage currentImage;

		/// <summary>
		/// Name of this imager type
		/// </summary>
		public override string Name 
		{
			// The name is fixed and the setter ignores input, so dark-frame lookup always uses
			// "Image Files".
			get {return "Image Files";}
			set {}
		}
	}

}
