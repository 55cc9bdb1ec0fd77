/*
 * Drives a Dsi camera device as an AImager. InitImager opens the device and reads the serial
 * number, CCD identifier and name from its EEPROM. It then sets the raw and image geometry, colour
 * mosaic and binning capability for each chip family. Settings are saved under keys prefixed by
 * Name in userSettings and reloaded by getSettings. On each pass, imageThread sends gain, offset
 * and readout modes to the device, fetches a raw frame into strchImg, applies dark subtraction,
 * colour processing and raw processors, copies or horizontally scales the result into one of two
 * alternating display buffers, runs the main processors and raises the new-image event. When
 * capture is idle, property setters for colour balance either restart capture or reprocess the
 * frame already held.
 */
using System;
using System.Drawing;
using System.Threading;
using System.Windows.Forms;
using Valvinex.Imaging;
using Dsi;

namespace Valvinex.Imager
{
	public class DSI : AImager
	{
		/// <summary>
		/// These suffixes are appended to Name to form per-device keys in userSettings, so devices
		/// with different names keep separate settings.
		/// </summary>
		private const string clrHueStr = "_clrHue";
		private const string clrSatStr = "_clrSat";
		private const string highGainStr = "_highGain";
		private const string exposureTimeStr = "_exposureTime";
		/// <summary>
		/// imageThread uses these to map Gain and Offset to device units: gain 1.0 gives 1*63+0 =
		/// 63, and offset 0.5 gives 0.5*510-255 = 0.
		/// </summary>
		private const double gainOs = 0;
		private const double gainFac = 63;
		private const double offsetOs = -255;
		private const double offsetFac = 510;
		private const string gainStr = "_Gain";
		private const string offsetStr = "_Offset";
		private const string colorAlgStr = "_colorAlg";
		private const string normReadoutDelayStr = "_normReadoutDelay";
		private const string fastReadoutDelayStr = "_fastReadoutDelay";
		private const string darkTempDeltaStr = "_darkTempDelta";
		/// <summary>
		/// These are byte offset and length pairs in the device EEPROM: serial at 0 to 7, CCD
		/// string at 8, name at 28, and three 6-byte PTC strings at 60, 66 and 72. Each string
		/// field is a length byte followed by characters, so it holds at most length-1 characters.
		/// </summary>
		private const int serOffset = 0;
		private const int serLength = 8;
		private const int ccdOffset = 8;
		private const int ccdLength = 20;
		private const int namOffset = 28;
		private const int namLength = 32;
		private const int PTCGainOffset = 60;
		private const int PTCGainLength = 6;
		private const int PTCNoiseOffset = 66;
		private const int PTCNoiseLength = 6;
		private const int PTCTempOffset = 72;
		private const int PTCTempLength = 6;
		public override event AImager.StatusHandler OnStatus = null;
		public override event AImager.CCDTempHandler OnCCDTempChange = null;
		public Dsi.DsiDevice dsi = null;
		private DSIControlDialog cntlDlg = null;
		/// <summary>
		/// These are two display buffers selected by cI. imageThread alternates between them, so
		/// the buffer last sent is not overwritten while the next frame is built.
		/// </summary>
		private Valvinex.Imaging.ValvinexImage[] currentImage = null;
		private double clrHue = 0;
		private double clrSat = 1;
		private bool highGain;
		private int colorBalNextImageCnt = 0;
		private Valvinex.Imaging.ValvinexImage.mathType colorAlg = Valvinex.Imaging.ValvinexImage.mathType.ColorNTSC;
		private Dsi.DsiExposureMode expMode;
		private int normReadoutDelay = 7;
		private int fastReadoutDelay = 3;
		public bool binCapable = false;
		private double darkTempDelta = 5;
		/// <summary>
		/// These expLim fields are thresholds that SetDSIModes compares with exposureTime to choose
		/// readout speed, readout mode and Vdd mode. InitImager replaces some of them for each chip
		/// family.
		/// </summary>
		private double expLimFlushMode = 0.5;
		private int chipNum;
		private ulong serialNum;
		private string cCDNumber;
		/// <summary>
		/// This is the ratio of device image width to displayed width: realWidth = imgWidth /
		/// hScale, so 508 / 0.78153846 = 650, less 4 when hScale &lt; 0.9, giving 646. The chip
		/// branches in InitImager set it to 1, which turns off scaling.
		/// </summary>
		private double hScale = 0.7815384615384615;
		private double expLimReadoutSpeed;
		private double expLimReadoutMode;
		private double expLimVDDMode;
		private DateTime lastTime = DateTime.Now;
		/// <summary>
		/// Set from the bus speed in InitImager. When true, SetDSIModes chooses Normal readout
		/// speed whatever the exposure.
		/// </summary>
		private bool USB1;
		public DSI()
		{
			userSettings = new UserSettings();
			expLimReadoutMode = 0.9;
			expLimReadoutSpeed = 0.9;
			expLimVDDMode = 10;
			darkSub = new Valvinex.Imaging.DarkSub();
		}
		public override void Dispose()
		{
			CloseImager();
		}
		/// <summary>
		/// dsi is not set to null here. InitImager's DeviceReady check decides whether a new device
		/// object is opened.
		/// </summary>
		private void CloseImager()
		{
			if (dsi != null)
			{
				try
				{
					dsi.Close();
					dsi.Dispose();
				}
				catch (Exception e)
				{
					// Errors are shown in a message box only when remote control is off; otherwise
					// they are dropped.
					if (!userSettings.RemoteOn)
						MessageBox.Show(e.ToString());
				}
			}
		}
		public override void disconnect()
		{
			CloseImager();
		}
		public override string Version
		{
			get 
			{
				if (dsi != null)
					return dsi.FirmwareVersion.ToString();
				else
					return "No Imager";
			}
		}
		public override ADCtype ADCSelect
		{get{return base.ADCSelect;} set{base.ADCSelect = value;}}
		
		public override string [] ImagerList()
		{
			return Dsi.Util.GetDeviceNames();
		}

		/// <summary>
		/// The first call creates and shows the dialog; later calls refresh and re-show the same
		/// instance. binCapable is copied only when the dialog is created, so InitImager should
		/// have run by then.
		/// </summary>
		public override void ControlDialog(Form parent)
		{
			if (cntlDlg == null)
			{
				cntlDlg = new DSIControlDialog();
				cntlDlg.Owner = parent;
				cntlDlg.DsiImager = this;
				cntlDlg.Text = Name;
				cntlDlg.binCapable = binCapable;
				cntlDlg.Show();
			}
			else
			{
				cntlDlg.updateStatus();
				cntlDlg.Visible = true;
				cntlDlg.Focus();
			}
		}
		public override Valvinex.Imaging.ValvinexImage CurrentImage
		{
			// currentImage stays null until imageThread has produced its first frame.
			get{return currentImage[cI];}
		}
		public double ClrHue
		{
			get{return clrHue;}
			set 
			{
				clrHue = value;
				// The value is saved with three decimals, so 0.12345 is stored as "0.123".
				userSettings.SetValue(Name + clrHueStr, clrHue.ToString("F3"));
			}
		}
		public double ClrSat
		{
			get{return clrSat;}
			set 
			{
				clrSat = value;
				userSettings.SetValue(Name + clrSatStr, clrSat.ToString("F3"));
			}
		}
		public bool HighGain
		{
			get { return highGain;	}
			set
			{
				// The flag is saved before the device is touched. Register writes that fail, for
				// example with no open device, are swallowed, so the setting still persists.
				highGain = value;
				userSettings.SetValue(Name + highGainStr, highGain.ToString());
				try
				{
					if (highGain)
						dsi.SetAdRegister(Dsi.DsiAdRegister.Gain, 88);
					else
						dsi.SetAdRegister(Dsi.DsiAdRegister.Gain, 216);
					dsi.SetAdRegister(Dsi.DsiAdRegister.Offset, 192);
				}
				catch (Exception) { }
			}
		}
		public override double ExposureTime
		{
			get{return exposureTime;}
			set 
			{
				// When the device reports itself abortable, capture is stopped, the new modes are
				// pushed and capture restarts if it was live. Otherwise the value reaches the
				// device through SetDSIModes at the start of the next loop pass.
				exposureTime = value;
				userSettings.SetValue(Name + exposureTimeStr, exposureTime.ToString("F5"));
				if (abortable)
				{
					bool startImaging = live;
					AbortImaging();
					SetDSIModes();
					if (startImaging)
						BeginImaging(true);
				}
			}
		}
		public override ExposureType ExposureSetting
		{
			get 
			{
				// Timed is reported whenever a device object exists; the setter ignores
				// assignments.
				if (dsi != null)
					exposureSetting = ExposureType.Timed;
				else
					exposureSetting = ExposureType.None;
				return exposureSetting;
			}
			set {}
		}
		public override double Gain
		{
			get {return gain;}
			set 
			{
				gain = value;
				userSettings.SetValue(Name + gainStr, gain.ToString("F3"));
			}
		}
		public override double Offset
		{
			get {return offset;}
			set
			{
				offset = value;
				userSettings.SetValue(Name + offsetStr, offset.ToString("F3"));
			}
		}
		public override bool ColorBalNextImage
		{
			get { return colorBalNextImage; }
			set 
			{
				// While capturing, or before the first frame, the balance is done on the next
				// frame. When idle, the image already held is rebalanced and sent at once.
				if (strchImg == null || myThread.IsAlive)
				{
					// imageThread reads this flag on the next colour frame and clears it after
					// balancing.
					colorBalNextImage = value;
					colorBalNextImageCnt = 2;
				}
				else if (value)
				{
					// On the idle path, math with ColorBalNextImage computes fresh scales from the
					// held frame. They are read back into the fields so colorAndSendImage
					// reapplies them.
					strchImg.ColorBalNextImage = true;
					strchImg.IsColor = true;
					strchImg.math(mosaic == ValvinexImage.MosaicType.rgb ? Valvinex.Imaging.ValvinexImage.mathType.ColorRGB : ColorAlg, 0);
					redGreenScl = strchImg.RedGreenScl;
					blueGreenScl = strchImg.BlueGreenScl;
					colorAndSendImage();
				}
			}
		}
		public override double RedGreenScl
		{
			get{ return redGreenScl;}
			set
			{
				redGreenScl = value;
				// The frame is reprocessed at once only for colour, with a held frame and no
				// running thread. During capture, the next frame picks up the new value in
				// imageThread.
				if (isColor && strchImg != null && !myThread.IsAlive)
					colorAndSendImage();
			}
		}
		public override double BlueGreenScl
		{
			get{ return blueGreenScl;}
			set
			{
				blueGreenScl = value;
				if (isColor && strchImg != null && !myThread.IsAlive)
					colorAndSendImage();
			}
		}
		/// <summary>
		/// Get the current image and redo all the color
		/// processing on it and send out the new image.
		/// </summary>
		private void colorAndSendImage()
		{
			// Recolours strchImg with the stored scales, then fills the current display buffer by
			// horizontal scaling and raises the new-image event for it.
			strchImg.RedGreenScl = redGreenScl;
			strchImg.BlueGreenScl = blueGreenScl;
			strchImg.math(mosaic == ValvinexImage.MosaicType.rgb ? Valvinex.Imaging.ValvinexImage.mathType.ColorRGB : ColorAlg, 0);
			currentImage[cI].IsColor = strchImg.IsColor;
			currentImage[cI].MaxIntensity = strchImg.MaxIntensity;
			currentImage[cI].math(Valvinex.Imaging.ValvinexImage.mathType.Copy, 0);
			strchImg.math(Valvinex.Imaging.ValvinexImage.mathType.HorzScale, currentImage[cI],
				0, 0, false, hScale);
			ImageEventArgs e = new ImageEventArgs(CurrentImage);
			SendOnNewImage(this, e);
		}
		public Dsi.DsiExposureMode ExpMode
		{
			get{return expMode;}
			set 
			{
				expMode = value;
				// While live, the geometry change waits for imageThread, which calls checkBinning
				// after each frame.
				if (!live)
					checkBinning();
			}
		}
		private void checkBinning()
		{
			// Geometry changes only when the requested mode differs from the device's mode, and
			// only for chips 285 and 98. Moving to binned maps X offset to x/2+2 and moving back
			// maps it to (x-2)*2, so 40 becomes 22 and returns to 40; Y halves and doubles, so 10
			// becomes 5 and returns to 10.
			if (expMode != dsi.ExposureMode)
			{
				if (chipNum == 285)
				{
					if (expMode == Dsi.DsiExposureMode.Normal)
					{
						dsi.RawHeightOdd = 1050;
						dsi.ImgHeight = 1024;
						dsi.RawWidth = 1438;
						dsi.ImgWidth = 1360;
						dsi.ImgOffsetX -= 2;
						dsi.ImgOffsetX *= 2;
						dsi.ImgOffsetY *= 2;
						dsi.ExposureMode = expMode = Dsi.DsiExposureMode.Normal;
						// Normal mode restores the colour mosaic for colour variants. Binned mode
						// below always forces mono with no mosaic.
						if (CCDNumber != "ICX285AL")
						{
							isColor = true;
							mosaic = ValvinexImage.MosaicType.rgb;
						}
						Binning = new BinningType(1, 1);
					}
					else
					{
						dsi.RawHeightOdd = 525;
						dsi.ImgHeight = 512;
						dsi.RawWidth = 719;
						dsi.ImgWidth = 680;
						dsi.ImgOffsetX /= 2;
						dsi.ImgOffsetX += 2;
						dsi.ImgOffsetY /= 2;
						dsi.ExposureMode = expMode = Dsi.DsiExposureMode.Binned;
						isColor = false;
						mosaic = ValvinexImage.MosaicType.none;
						Binning = new BinningType(2, 2);
					}
				}
				else if (chipNum == 98)
				{
					if (expMode == Dsi.DsiExposureMode.Normal)
					{
						dsi.RawHeightOdd = 508;
						dsi.ImgHeight = 492;
						dsi.RawWidth = 692;
						dsi.ImgWidth = 640;
						dsi.ImgOffsetX -= 2;
						dsi.ImgOffsetX *= 2;
						dsi.ImgOffsetY *= 2;
						dsi.ExposureMode = expMode = Dsi.DsiExposureMode.Normal;
						if (CCDNumber == "ICX098BQ")
						{
							isColor = true;
							mosaic = ValvinexImage.MosaicType.rgb;
						}
						Binning = new BinningType(1, 1);
					}
					else
					{
						dsi.RawHeightOdd = 254;
						dsi.ImgHeight = 246;
						dsi.RawWidth = 346;
						dsi.ImgWidth = 320;
						dsi.ImgOffsetX /= 2;
						dsi.ImgOffsetX += 2;
						dsi.ImgOffsetY /= 2;
						dsi.ExposureMode = expMode = Dsi.DsiExposureMode.Binned;
						isColor = false;
						mosaic = ValvinexImage.MosaicType.none;
						Binning = new BinningType(2, 2);
					}
				}
				// RowCountOdd is kept equal to RawHeightOdd after any switch.
				dsi.RowCountOdd = (ushort)dsi.RawHeightOdd;
			}
		}

		/// <summary>
		/// The steps run in order: open, subscribe to device notifications, detect bus speed, load
		/// settings, read or create the serial, read the CCD id, then set geometry per chip. Any
		/// exception closes the device and returns BadConnection; no device present returns
		/// ImagerError.
		/// </summary>
		public override AImager.ErrorCode InitImager(string ImagerName)
		{
			// This function initalizes imager information.
			try
			{

				// A device closed by disconnect is opened anew.
				if(dsi == null || !dsi.DeviceReady)
				{
					string [] deviceNames = Dsi.Util.GetDeviceNames();
					if (deviceNames.Length == 0)
						return ErrorCode.ImagerError;
                    // The name "0" selects the first device found.
                    if (ImagerName == "0")
                        dsi = new Dsi.DsiDevice(deviceNames[0], false);
                    else
                        dsi = new Dsi.DsiDevice(ImagerName, false);
                    dsi.Open();
                }
				dsi.NotifyAbortable += new Dsi.DsiDeviceNotifyBool(dsi_NotifyAbortable);
				dsi.NotifyExposing += new Dsi.DsiDeviceNotifyBool(dsi_NotifyExposing);
				dsi.NotifyRemoved += new Dsi.DsiDeviceNotifyBool(dsi_NotifyRemoved);
				if (dsi.BusSpeed == DsiBusSpeeds.USB1)
					USB1 = true;
				else
					USB1 = false;
				// Settings load before the chip-specific setup, so the chip branches below
				// override HighGain and ExpLimReadoutSpeed.
				getSettings();
				imagerStatus = ImagerStatusType.Idle;
				getSerialNum();
				// An EEPROM whose eight serial bytes are all 255 reads as ulong.MaxValue. In that
				// case a serial is written and read back.
				if (serialNum == ulong.MaxValue)
				{
					setSerialNum();
					getSerialNum();
				}
				getCCDNumber();
				dsi.ExposureMode = expMode = DsiExposureMode.Normal;
				// getString returns "None" for an unset field. Such a device is treated as
				// ICX404AK, and the CCDNumber setter writes that id to EEPROM.
				if (cCDNumber == "None")
					CCDNumber = "ICX404AK";
				if (CCDNumber == "ICX254AL" || CCDNumber == "ICX404AK")
				{
					HighGain = false;
					dsi.ImgHeight = 488;
					dsi.ImgOffsetX = 23;
					dsi.ImgOffsetY = 13;
				}
				if (CCDNumber == "ICX254AL")
				{
					isColor = false;
					mosaic = ValvinexImage.MosaicType.none;
					chipNum = 254;
				}
				else if (CCDNumber == "ICX404AK")
				{
					isColor = true;
					mosaic = ValvinexImage.MosaicType.cmyg;
					chipNum = 404;
				}
				// Substring(0,6) needs at least six characters. A shorter id throws and ends in
				// the catch, returning BadConnection.
				if (CCDNumber.Substring(0,6) == "ICX429")
				{
					chipNum = 429;
					dsi.RawHeightEven = 299;
					dsi.RawHeightOdd = 298;
					dsi.RowCountEven = (ushort)dsi.RawHeightEven;
					dsi.RowCountOdd = (ushort)dsi.RawHeightOdd;
					dsi.RawWidth = 795;
					hScale = 1;
					dsi.RawBpp = 2;
					dsi.ImgHeight = 577;
					dsi.ImgWidth = 748;
					dsi.ImgOffsetX = 30;
					dsi.ImgOffsetY = 13;
					expLimVDDMode = 10;
					if (CCDNumber == "ICX429ALL")
					{
						isColor = false;
						mosaic = ValvinexImage.MosaicType.none;
					}
					else
					{
						isColor = true;
						mosaic = ValvinexImage.MosaicType.cmyg;
					}
					HighGain = true;
					// The ExpLimReadoutSpeed setter calls SetDSIModes, so every mode is pushed to
					// the device here.
					ExpLimReadoutSpeed = 3600;
				}
				else if (CCDNumber.Substring(0,6) == "ICX285")
				{
					chipNum = 285;
					dsi.RawHeightEven = 0;
					dsi.RawHeightOdd = 1050;
					dsi.ImgHeight = 1024;
					dsi.RawWidth = 1438;
					dsi.ImgWidth = 1360;
					binCapable = true;
					hScale = 1;
					dsi.ImgOffsetX = 40;
					dsi.ImgOffsetY = 10;
					dsi.RawBpp = 2;
					dsi.RowCountEven = (ushort)dsi.RawHeightEven;
					dsi.RowCountOdd = (ushort)dsi.RawHeightOdd;
					expLimVDDMode = 3600;
					if (CCDNumber == "ICX285AL")
					{
						isColor = false;
						mosaic = ValvinexImage.MosaicType.none;
					}
					else
					{
						isColor = true;
						mosaic = ValvinexImage.MosaicType.rgb;
					}
					HighGain = false;
					ExpLimReadoutSpeed = 3600;
				}
				else if (CCDNumber.Substring(0,6) == "ICX098")
				{
					chipNum = 98;
					dsi.RawHeightEven = 0;
					dsi.RawHeightOdd = 508;
					dsi.ImgHeight = 492;
					dsi.RawWidth = 692;
					dsi.ImgWidth = 640;
					binCapable = true;
					hScale = 1;
					dsi.ImgOffsetX = 38;
					dsi.ImgOffsetY = 14;
					dsi.RawBpp = 2;
					dsi.RowCountEven = (ushort)dsi.RawHeightEven;
					dsi.RowCountOdd = (ushort)dsi.RawHeightOdd;
					expLimVDDMode = 60;
					if (CCDNumber != "ICX098BQ")
					{
						isColor = false;
						mosaic = ValvinexImage.MosaicType.none;
					}
					else
					{
						isColor = true;
						mosaic = ValvinexImage.MosaicType.rgb;
					}
					HighGain = false;
					ExpLimReadoutSpeed = 3600;
				}
				return ErrorCode.NoError;

			}
			catch(Exception e)
			{
				if (!userSettings.RemoteOn)
					MessageBox.Show(e.ToString());
				CloseImager();
				return ErrorCode.BadConnection;
			}
		}
		public ValvinexImage.mathType ColorAlg
		{
			get{return colorAlg;}
			set
			{
				colorAlg = value;
				// The enum is saved as its integer value, matching the int.Parse cast in
				// getSettings.
				userSettings.SetValue(Name + colorAlgStr, ((int)colorAlg).ToString());
			}
		}
		public int NormReadoutDelay
		{
			get{return normReadoutDelay;}
			set 
			{
				try
				{
					normReadoutDelay = value;
					userSettings.SetValue(Name + normReadoutDelayStr, normReadoutDelay.ToString());
					dsi.NormalModeReadoutDelay = (ushort)normReadoutDelay;
				}
				catch(Exception){}
			}
		}
		public int FastReadoutDelay
		{
			get{return fastReadoutDelay;}
			set 
			{
				try
				{
					fastReadoutDelay = value;
					userSettings.SetValue(Name + fastReadoutDelayStr, fastReadoutDelay.ToString());
					dsi.NormalModeReadoutDelay = (ushort)fastReadoutDelay;
				}
				catch(Exception){}
			}
		}
		public double DarkTempDelta
		{
			get{return darkTempDelta;}
			set 
			{
				try
				{
					darkTempDelta = value;
					userSettings.SetValue(Name + darkTempDeltaStr, darkTempDelta.ToString());
				}
				catch(Exception){}
			}
		}
		public int ReadoutDelay
		{
			// Uses the same threshold as SetDSIModes, so the delay read or edited here is the one
			// that applies to the current exposure.
			get
			{
				if (exposureTime < expLimReadoutSpeed)
					return FastReadoutDelay;
				else
					return NormReadoutDelay;
			}
			set
			{
				if (exposureTime < expLimReadoutSpeed)
					FastReadoutDelay = value;
				else
					NormReadoutDelay = value;
			}
		}

		private void getSettings()
		{
			// Each value is parsed on its own. A missing or unparsable value falls back to a
			// default through the property setter, which also saves that default. Parsed readout
			// delays, colorAlg, darkTempDelta and highGain are assigned to fields directly,
			// without saving or touching the device.
			try {normReadoutDelay = int.Parse(userSettings.GetValue(Name + normReadoutDelayStr));}
			catch(Exception){NormReadoutDelay = 5;}
			try {fastReadoutDelay = int.Parse(userSettings.GetValue(Name + fastReadoutDelayStr));}
			catch(Exception){FastReadoutDelay = 3;}
			try 
			{
				colorAlg = (Valvinex.Imaging.ValvinexImage.mathType)int.Parse(userSettings.GetValue(Name + colorAlgStr));
			}
			catch(Exception){ColorAlg = Valvinex.Imaging.ValvinexImage.mathType.ColorNTSC;}
			try {Gain = double.Parse(userSettings.GetValue(Name + gainStr));}
			catch(Exception){Gain = 1.0;}
			try {Offset = double.Parse(userSettings.GetValue(Name + offsetStr));}
			catch(Exception){Offset = 0.5;}
			try {ClrHue = double.Parse(userSettings.GetValue(Name + clrHueStr));}
			catch(Exception){ClrHue = 0;}
			try {ClrSat = double.Parse(userSettings.GetValue(Name + clrSatStr));}
			catch(Exception){ClrSat = 1;}
			try
			{
				double expTm = double.Parse(userSettings.GetValue(Name + exposureTimeStr));
				// A saved exposure above 1 is capped, so 2.5 loads as 1.
				if (expTm > 1)
					expTm = 1;
				ExposureTime = expTm;
			}
			catch(Exception){ExposureTime = 0.001;}
			try {darkTempDelta = double.Parse(userSettings.GetValue(Name + darkTempDeltaStr));}
			catch(Exception){DarkTempDelta = 5;}
			// Only the field is set here; the HighGain assignments in InitImager's chip branches
			// write the device registers.
			try {highGain = bool.Parse(userSettings.GetValue(Name + highGainStr));}
			catch(Exception){highGain = false;}
		}

		public override ulong SerialNum
		{
			get{return serialNum;}
		}
		private void getSerialNum()
		{
			try
			{
                // The bytes are combined little-endian: 01 02 followed by zeros gives 0x0201 =
                // 513. On a read failure serialNum keeps its previous value.
                byte[] dat = dsi.GetEepromData(serOffset, serLength);
                serialNum = 0;
                for (int i = 0; i < serLength; i++)
                    serialNum += (ulong)dat[i] << (8 * i);
            }
			catch {}
		}
		private void setSerialNum()
		{
			// The eight bytes are built from the current time: milliseconds split into high and
			// low bytes, then second, minute, hour, day, month and two-digit year. A failed write
			// is ignored.
			byte[] dat = new byte[8];
			DateTime dt = DateTime.Now;
			dat[0] = (byte)(dt.Millisecond / 256);
			dat[1] = (byte)(dt.Millisecond % 256);
			dat[2] = (byte)dt.Second;
			dat[3] = (byte)dt.Minute;
			dat[4] = (byte)dt.Hour;
			dat[5] = (byte)dt.Day;
			dat[6] = (byte)dt.Month;
			dat[7] = (byte)(dt.Year % 100);
			try
			{
				dsi.SetEepromData(dat, serOffset);
			}
			catch {}
		}
		public override string Name
		{
			get
			{
                // The name is read from EEPROM while it is empty and the device is ready, then
                // cached.
                if (name == "" && dsi != null && dsi.DeviceReady)
                    name = getString(namOffset, namLength);
                return name;
			}
			set
			{
                name = value;
                // A name containing AImager.NoName is kept in memory but not written to the
                // device.
                if (name.IndexOf(AImager.NoName) == -1 && dsi != null && dsi.DeviceReady)
                    setString(name, namOffset, namLength);
            }
		}
		public override string CCDNumber
		{
			get{return cCDNumber;}
			set
			{
				cCDNumber = value;
				setCCDNumber();
			}
		}
		public void writePTCGain(double g)
		{
			// The value is formatted with ToString and cut by setString to 5 characters, so
			// 1.23456 is stored as "1.234". An open control dialog is then refreshed.
			setString(g.ToString(), PTCGainOffset, PTCGainLength);
			if (cntlDlg != null)
				cntlDlg.updateStatus();
		}
		public string readPTCGain()
		{
			return getString(PTCGainOffset, PTCGainLength);
		}
		public void writePTCTemp(double g)
		{
			setString(g.ToString(), PTCTempOffset, PTCTempLength);
			if (cntlDlg != null)
				cntlDlg.updateStatus();
		}
		public string readPTCTemp()
		{
			return getString(PTCTempOffset, PTCTempLength);
		}
		public void writePTCNoise(double n)
		{
			setString(n.ToString(), PTCNoiseOffset, PTCNoiseLength);
			if (cntlDlg != null)
				cntlDlg.updateStatus();
		}
		public string readPTCNoise()
		{
			return getString(PTCNoiseOffset, PTCNoiseLength);
		}

		private void getCCDNumber()
		{
			cCDNumber = getString(ccdOffset, ccdLength);
		}
		private void setCCDNumber()
		{
			setString(cCDNumber,ccdOffset, ccdLength);
		}
		
		private string getString(int offset, int length)
		{
			// Byte 0 is the character count. If any of the first three bytes is 255, the field
			// counts as unset.
			byte[] dat = dsi.GetEepromData(offset, length);
			// If user has not set thing, return "None"
			if (dat[0] == 255 || dat[1] == 255 || dat[2] == 255)
				return "None";
			// dat[0] characters are read starting after the length byte.
			char[] sDat = new Char[dat[0]];
			for (int i = 0; i < dat[0]; i++)
				sDat[i] = (char)dat[i+1];
			return new string(sDat);
		}
		
		private void setString(string sDat, int offset, int length)
		{
			// The text is truncated to length-1 characters; for the 32-byte name field that is 31.
			// Each character is cast to byte, keeping its low 8 bits. Only length+1 bytes are
			// written, and the rest of the field is left as it was.
			if (sDat.Length > (length - 1))
				sDat = sDat.Substring(0, length-1);
			byte[] eeDat = new byte[sDat.Length+1];
			eeDat[0] = (byte)sDat.Length;
			for (int i = 0; i < sDat.Length; i++)
				eeDat[i+1] = (byte)sDat[i];
			dsi.SetEepromData(eeDat, offset);
		}

		public double ExpLimReadoutSpeed
		{
			get{return expLimReadoutSpeed;}
			set
			{
				expLimReadoutSpeed = value;
				SetDSIModes();
			}
		}
		public double ExpLimReadoutMode
		{
			get{return expLimReadoutMode;}
			set
			{
				expLimReadoutMode = value;
				SetDSIModes();
			}
		}
		public double ExpLimVDDMode
		{
			get{return expLimVDDMode;}
			set
			{
				expLimVDDMode = value;
				SetDSIModes();
			}
		}
		public double ExpLimFlushMode
		{
			get{return expLimFlushMode;}
			set
			{
				expLimFlushMode = value;
				SetDSIModes();
			}
		}
		private void SetDSIModes()
		{
			if (dsi != null)
			{
				try
				{
					// Exposure is multiplied by 10000 and rounded for the device, so 0.001 becomes
					// 10.
					dsi.ExposureTime = (uint)(Math.Round(exposureTime * 10000, 0));
				
					// Below expLimReadoutSpeed, fast readout is chosen. At or above
					// expLimReadoutMode, Increased readout mode is chosen. At or above
					// expLimVDDMode, Vdd is disabled. For example, ICX285 at exposure 5 with
					// thresholds 3600, 0.9 and 3600 gives Fast, Increased and Vdd Enable. Device
					// errors are swallowed.
					if (USB1)
					{
						dsi.ReadoutSpeed = DsiReadoutSpeed.Normal;
						dsi.NormalModeReadoutDelay = ccdLength;
					}
					else if (exposureTime < expLimReadoutSpeed)
					{
						dsi.ReadoutSpeed = DsiReadoutSpeed.Fast;
						dsi.NormalModeReadoutDelay = (ushort)fastReadoutDelay;
					}
					else
					{
						dsi.ReadoutSpeed = DsiReadoutSpeed.Normal;
						dsi.NormalModeReadoutDelay = (ushort)normReadoutDelay;
					}
					if (exposureTime < expLimReadoutMode)
						dsi.ReadoutMode = DsiReadoutMode.Normal;
					else
						dsi.ReadoutMode = DsiReadoutMode.Increased;
					if (exposureTime < expLimVDDMode)
						dsi.VddMode = DsiVddMode.Enable;
					else
						dsi.VddMode = DsiVddMode.Disable;
					dsi.FlushMode = DsiFlushMode.Disable;
				}
				catch{}
			}
		}
		public event ColorBalHandler OnColorBalChange;
		protected override void imageThread()
		{
			// The stretch settings are copied to the other buffer, so the first buffer written in
			// this run starts with the current stretch.
			if (currentImage != null)
			{
				currentImage[(cI+1) % 2].LoStretch = currentImage[cI].LoStretch;
				currentImage[(cI+1) % 2].HiStretch = currentImage[cI].HiStretch;
			}
			do
			{
				try
				{
					dsi.Gain = (uint)(gain * gainFac + gainOs);
					IntPtr rawData, rawDataOdd;
					int rawBpp, rawHeightEven, rawHeightOdd, rawWidth, imgBpp, imgWidth, imgHeight, imgOffsetX, imgOffsetY;
					// Negative offsets are encoded as magnitude plus 256. Offset 0.25 gives
					// 0.25*510-255 = -127.5, truncated to -127, which becomes 383.
					int offs = (int)(offset * offsetFac + offsetOs);
					if (offs < 0)
						offs = offs * -1 + 256;
					dsi.Offset = (uint)offs;
					SetDSIModes();
					if (cntlDlg != null)
						cntlDlg.RRLdelay();
					dsi.GetImage(out rawData, out rawDataOdd, out rawBpp, out rawHeightEven,
						out rawHeightOdd, out rawWidth, out imgBpp, out imgWidth, out imgHeight, out imgOffsetX,
						out imgOffsetY);
					// A successful transfer resets the consecutive pipe-failure count.
					tFailCnt = 0;
					int realWidth = (int)(imgWidth / hScale);
					if (hScale < 0.9)
						realWidth -= 4;
					if (currentImage != null)
						if (Math.Abs(currentImage[0].Width - realWidth) > 4 || currentImage[0].Height != imgHeight)
						{
							currentImage[0].Dispose();
							currentImage[1].Dispose();
							strchImg.Dispose();
							currentImage = null;
							strchImg = null;
						}
					if (currentImage == null)
					{
						currentImage = new Valvinex.Imaging.ValvinexImage[2];
						currentImage[0] = new ValvinexImage(realWidth, imgHeight, realWidth);
						currentImage[1] = new ValvinexImage(realWidth, imgHeight, realWidth);
						lastImage = cI = 0;
						loStretch = 0;
						hiStretch = 65535.0;
						gamma = 1.0;
					}
					else
					{
						if (cI == 0)
							cI = 1;
						else
							cI = 0;
					}
					// strchImg holds the frame at native device width; the display buffers hold
					// realWidth.
					if (strchImg == null)
						strchImg = new ValvinexImage(imgWidth, imgHeight, imgWidth);
					ValvinexImage theImage = strchImg;
					theImage.MaxIntensity = 65535;
					theImage.mosaic = mosaic;
					theImage.ConvFromDSI(rawData, rawDataOdd, rawBpp, rawWidth,
						imgOffsetX, imgOffsetY, isColor);
					double tC = dsi.Temp;
					// The temperature event fires only when the reading changes.
					if (tC != CCDtemp)
					{
						CCDtemp = tC;
						if (OnCCDTempChange != null)
							OnCCDTempChange(this, tC);
					}
					theImage.theStats.Exposure = exposureTime;
					theImage.theStats.numStacked = 1;
					theImage.theStats.temperature = CCDtemp;
					if (isColor)
					{
						theImage.theStats.camera = string.Format("DSI-{0}",Name);
						if (mosaic == ValvinexImage.MosaicType.cmyg)
							theImage.theStats.mosaic = "CMYG";
						else
							theImage.theStats.mosaic = "RGB";
					}
					else
					{
						theImage.theStats.camera = string.Format("DSI Pro-{0}",Name);
						theImage.theStats.mosaic = "NONE";					
					}
					if (darkSubEnabled)
					{
						darkSub.ImagerTemp = CCDtemp;
						darkSub.ImagerName = Name;
						darkSub.Imager = this;
						darkSub.MaxTempDiff = darkTempDelta;
						darkSub.ProcessImage(ref theImage, null);
						// Dark subtraction turns itself off when no matching dark is found, so it
						// stays off for later frames.
						if (!darkSub.DarkFound)
							darkSubEnabled = false;
					}

					if (isColor)
					{
						theImage.ClrHue = clrHue;
						theImage.ClrSat = clrSat;
						// Balancing happens once. Scales from this frame are kept for later
						// frames, listeners are notified, and the flag is cleared.
						if (colorBalNextImage)
						{
							theImage.ColorBalNextImage = true;
							theImage.IsColor = true;
							theImage.math(mosaic == ValvinexImage.MosaicType.rgb ? Valvinex.Imaging.ValvinexImage.mathType.ColorRGB : ColorAlg, 0);
							theImage.math(mosaic == ValvinexImage.MosaicType.rgb ? Valvinex.Imaging.ValvinexImage.mathType.ColorRGB : ColorAlg, 0);
							redGreenScl = theImage.RedGreenScl;
							blueGreenScl = theImage.BlueGreenScl;
							if (OnColorBalChange != null) OnColorBalChange();
							colorBalNextImage = false;
						}
						else
						{
							theImage.RedGreenScl = redGreenScl;
							theImage.BlueGreenScl = blueGreenScl;
							theImage.math(mosaic == ValvinexImage.MosaicType.rgb ? Valvinex.Imaging.ValvinexImage.mathType.ColorRGB : ColorAlg, 0);
						}
					}
					theImage.LoStretch = loStretch;
					theImage.HiStretch = hiStretch;
					// Raw processors run under lock(this) on the native-width image. Any of them
					// may replace the image or set it to null.
					if (TheRawImageProcessorList != null && !abort)
					{
						lock(this)
						{
							foreach(IImageProcessable imageProc in TheRawImageProcessorList)
							{
								imageProc.ProcessImage(ref theImage,null);
								if (theImage == null)
									break;
							}
						}
					}
					// A raw processor that set the image to null dropped the frame: the main chain
					// and the event are skipped.
					if (theImage == null)
					{
						// checkBinning still runs on a dropped frame. continue goes to the loop
						// condition.
						checkBinning();
						continue;
					}
					// The statistics move to the display buffer, and its mosaic is recorded as
					// NONE.
					currentImage[cI].theStats = theImage.theStats;
					theImage = currentImage[cI];
					theImage.theStats.mosaic = "NONE";
					theImage.LoStretch = loStretch;
					theImage.HiStretch = hiStretch;
					theImage.Gamma = gamma;
					theImage.AutoStretch = AutoStretch;
					theImage.AutoStretchVal = AutoStretchVal;
					theImage.IsColor = strchImg.IsColor;
					theImage.MaxIntensity = strchImg.MaxIntensity;
					theImage.math(Valvinex.Imaging.ValvinexImage.mathType.Copy, 0);
					// Scaling happens only when hScale < 0.9; otherwise the native frame is copied
					// unchanged.
					if (hScale < 0.9)
						strchImg.math(Valvinex.Imaging.ValvinexImage.mathType.HorzScale, theImage,
							0, 0, false, hScale);
					else
						theImage.math(Valvinex.Imaging.ValvinexImage.mathType.Copy, strchImg,
							0, 0);
					if (Mono)
						theImage.IsColor = false;
					if (TheImageProcessorList != null && !abort)
					{
						lock(this)
						{
							foreach(IImageProcessable imageProc in TheImageProcessorList)
							{
								imageProc.ProcessImage(ref theImage, null);
								if (theImage == null)
									break;
							}
						}
					}
					// A frame is sent only when capture was not aborted and no processor dropped
					// it.
					if (!abort && theImage != null)
					{
						ImageEventArgs e = new ImageEventArgs(theImage);
						SendOnNewImage(this, e);
					}
					// Running this after each frame applies a mode change requested through
					// ExpMode during capture between frames.
					checkBinning();
				}
				catch (Dsi.DsiDeviceException e)
				{
					if (e.Error == Dsi.DsiDeviceError.PipeError)
					{
						dsi.ResetDevice();
						// The counter is tested before it is incremented, so the message appears
						// on the sixth consecutive pipe error, and then counting restarts.
						// Timeouts are ignored and the loop continues; any other device error ends
						// capture by clearing live.
						if (tFailCnt++ > 4)
						{
							tFailCnt = 0;
							if (!userSettings.RemoteOn)
								MessageBox.Show("5 images failed xfer, disconnect all other USB 1.1 devices or switch to USB 2","Image xfer failed");
						}
					}
					else if (e.Error != Dsi.DsiDeviceError.Timeout) 
					{
						if (!userSettings.RemoteOn)
							MessageBox.Show(e.Message,"DSI Error");
						live = false;
					}
				}
				Thread.Sleep(0);
			}while(live && !abort);
			// Clearing the flags and setting Idle is what AbortImaging waits for.
			abort = false;
			live = false;
			imagerStatus = ImagerStatusType.Idle;
		}
		private void dsi_NotifyAbortable(Dsi.DsiDevice sender, bool val)
		{
			// abortable mirrors the device notification. It gates AbortExposure here and the
			// restart in the ExposureTime setter.
			abortable = val;
		}
		private void dsi_NotifyExposing(Dsi.DsiDevice sender, bool val)
		{
		}
		private void dsi_NotifyRemoved(Dsi.DsiDevice sender, bool val)
		{
		}

		public override AImager.ErrorCode AbortImaging()
		{
			// Aborts integration
			
			if(imagerStatus == AImager.ImagerStatusType.Imaging)
			{
				// The loop waits up to 300 × 10 ms, about 3 seconds, for imageThread to reach
				// Idle. Any status other than Idle afterwards, including a non-imaging non-idle
				// status, returns CommandTimeout.
				int timeout = 300;
				live = false;
				abort = true;
				if (abortable)
					dsi.AbortExposure();
				while(timeout > 0 && imagerStatus != ImagerStatusType.Idle)
				{
					Thread.Sleep(10);
					timeout--;
				}
			}

			if(imagerStatus == AImager.ImagerStatusType.Idle)
				return AImager.ErrorCode.NoError;

			return AImager.ErrorCode.CommandTimeout;

		}
		public override bool Abortable
		{
			get{return abortable;}
		}
		public delegate void ColorBalHandler();
		private bool abortable;
		private int lastImage = 0;
		/// <summary>
		/// cI is the index of the display buffer most recently filled by imageThread.
		/// </summary>
		private int cI;
		private int satCount = 0;
		private ValvinexImage strchImg = null;
		/// <summary>
		/// tFailCnt counts consecutive pipe errors in imageThread.
		/// </summary>
		private int tFailCnt = 0;
	}
}
