using System;
using System.IO;

namespace Valvinex.Imaging
{
	/// <summary>
	/// Dark-frame subtraction. TakeDarks leaves the darks in UserSettings.DarkDir, named
	/// {imager}Dark{exposure}_.fts when no temperature is known, whatever the binning, and
	/// {imager}Dark{exposure}_{temperature}_[BX{x}BY{y}].fts otherwise. For each frame this picks
	/// the dark of ImagerName whose exposure matches the frame's, whose binning, where the name
	/// gives one, matches the Imager's (1x1 when there is none) and whose temperature lies nearest
	/// ImagerTemp, no further than MaxTempDiff (-99 stands for no temperature, as in the names),
	/// and subtracts it with SubDark, as the file is on disk. DarkFound tells whether the last
	/// frame had one.
	/// </summary>
	public class DarkSub
	{
		public string ImagerName = "";
		public double ImagerTemp = -99;
		public Valvinex.Imager.AImager Imager;
		public double MaxTempDiff = 5;

		private bool darkFound;
		private string darkFile;
		private DateTime darkWritten;
		private ValvinexImage dark;
		private UserSettings userSettings = new UserSettings();

		public bool DarkFound
		{
			get { return darkFound; }
		}

		public void ProcessImage(ref ValvinexImage image, ROI roi)
		{
			string file = findDark(image.theStats.Exposure);
			DateTime written = file != null ? File.GetLastWriteTimeUtc(file) : DateTime.MinValue;
			if (file != null && (file != darkFile || written != darkWritten))
			{
				// The dark read last is kept while frames keep matching it and its file is unchanged.
				dark = new ValvinexImage(file);
				darkFile = dark.isValid ? file : null;
				darkWritten = written;
			}
			darkFound = file != null && file == darkFile && dark.Width == image.Width && dark.Height == image.Height;
			if (darkFound)
				image.math(ValvinexImage.mathType.SubDark, dark, 0, 0);
		}

		private string findDark(double exposure)
		{
			if (!Directory.Exists(userSettings.DarkDir))
				return null;
			string prefix = ImagerName + "Dark";
			string ext = ValvinexImage.FileTypeExt(ValvinexImage.FileType.Fits3P);
			string binning = "";
			if (Imager != null && (Imager.Binning.X != 1 || Imager.Binning.Y != 1))
				binning = String.Format("BX{0}BY{1}", Imager.Binning.X, Imager.Binning.Y);
			string best = null;
			double bestDiff = MaxTempDiff;
			foreach (string path in Directory.GetFiles(userSettings.DarkDir, prefix + "*" + ext))
			{
				string name = Path.GetFileName(path);
				// exposure, then temperature when known, then binning when not 1x1 and the
				// temperature is known
				string[] parts = name.Substring(prefix.Length, name.Length - prefix.Length - ext.Length).Split('_');
				if (parts[0] != exposure.ToString("0000.0") || (parts.Length > 2 && parts[2] != binning))
					continue;
				double temp = -99;
				if (parts.Length > 2 && !Double.TryParse(parts[1], out temp))
					continue;
				double diff = Math.Abs(temp - ImagerTemp);
				if (diff <= bestDiff)
				{
					best = path;
					bestDiff = diff;
				}
			}
			return best;
		}
	}
}
