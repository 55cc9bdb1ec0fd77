using System.Windows.Forms;

namespace Valvinex.Imaging
{
	/// <summary>
	/// Interface to telescope tracking.
	/// </summary>
	public interface IScopeTracking
	{
		/// <summary>
		/// Gets a value indicating whether this <see cref="IScopeTracking"/> is tracking.
		/// </summary>
		/// <value><c>true</c> if tracking; otherwise, <c>false</c>.</value>
		bool Tracking { get; }
		/// <summary>
		/// Sets the target location.
		/// </summary>
		/// <param name="x">The x.</param>
		/// <param name="y">The y.</param>
		void SetTargetLocation(double x, double y);
		/// <summary>
		/// Gets the current x.
		/// </summary>
		/// <value>The current x.</value>
		double CurX { get; }
		/// <summary>
		/// Gets the current y.
		/// </summary>
		/// <value>The current y.</value>
		double CurY { get; }
		/// <summary>
		/// Gets the target x.
		/// </summary>
		/// <value>The target x.</value>
		double TargetX { get; }
		/// <summary>
		/// Gets the target y.
		/// </summary>
		/// <value>The target y.</value>
		double TargetY { get; }
		/// <summary>
		/// Gets the target distance.
		/// </summary>
		/// <value>The distance.</value>
		double TargetDistance { get; }
		/// <summary>
		/// Gets the selected imager name.
		/// </summary>
		/// <value>The name of the selected imager.</value>
		string SelectedImagerName { get; }
	}
}
