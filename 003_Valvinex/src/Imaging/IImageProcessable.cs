using System.Windows.Forms;

namespace Valvinex.Imaging
{
	/// <summary>
	/// IImageProcessable interface class defines the image processing.
	/// </summary>
	public interface IImageProcessable
	{
		/// <summary>
		/// Redisplays the image.
		/// </summary>
		event RedisplayImageHandler OnRedisplay;
		/// <summary>
		/// Gets an event to indicate processing is complete.
		/// </summary>
		event ProcessingCompleteHandler OnProcessComplete;
		/// <summary>
		/// Gets an event to indicate status from imaging operation.
		/// </summary>
		event Valvinex.Imager.AImager.StatusHandler OnStatus;
		/// <summary>
		/// Process an image with drizzle.
		/// </summary>
		/// <param name="image">Image to process</param>
		/// <param name="roi">Region of interest to use with image</param>
		void ProcessImage(ref ValvinexImage image, ROI roi);
	    /// <summary>
		/// Initializes the drizzle.
		/// </summary>
		/// <returns>Non-zero on error</returns>
		int InitProcess();
		/// <summary>
		/// Gets the last image.
		/// </summary>
		/// <value>The last image.</value>
		ValvinexImage LastImage { get; }
	}

	/// <summary>
	/// Handler called when image processing is complete.
	/// </summary>
	public delegate void ProcessingCompleteHandler(object source, Valvinex.Imager.ImageEventArgs e);

	/// <summary>
	/// Handler called to redisplay an image.
	/// </summary>
	public delegate void RedisplayImageHandler(object source, Valvinex.Imager.ImageEventArgs e);
}
