/*
 * Wraps a native camera driver DLL as an AImager. The constructor reads the driver's version
 * information and marks the wrapper ready only for a supported version. InitImager opens the
 * camera and reads the gain, offset and exposure ranges, and the property setters convert logical
 * values into driver counts. Every native call goes through a Call* helper whose return value
 * tells whether the call completed without an exception, while a ref success flag carries the
 * driver's own answer. imageThread polls frames into two alternating ValvinexImage buffers, drops
 * repeated frames, runs the processor lists and dark subtraction, and raises the new-image event
 * until live is cleared or abort is set.
 */
using System;
using System.Runtime.InteropServices;
using System.Drawing;
using System.Windows.Forms;
using Valvinex.Imaging;

namespace Valvinex.Imager
{
    public class CMos : AImager
    {
        /// <summary>
        /// File name used by every DllImport below; if the DLL cannot be loaded each native call
        /// throws, and the Call* wrappers turn that into a false result.
        /// </summary>
        const string dll = "cmosImagerMFC.dll";

        // version definitions
        private static readonly uint minVersionSupported = 1;
        /// <summary>
        /// Inclusive bounds on the driver's API version; the constructor sets ready only for a
        /// version from 1 to 1, and any other version makes Version return the bad-DLL text.
        /// </summary>
        private static readonly uint maxVersionSupported = 1;

        // external
        private enum Control
        {
            /// <summary>
            /// These numeric values are the control ids passed as the uint control argument of the
            /// get, set and range functions.
            /// </summary>
            Offset = 0,           // value
            Gain = 1,             // value
            Binning = 2,          // unsigned-int-value where bits 0-15 are binning x-axis mask, bits 16-31 are binning y-axis mask
            ROI = 3,              // x,y location and width, height stored in int[4]
            Exposure = 4,         // value (milliseconds) | auto flag
            ControlDialog = 5,   // ignored
            ResolutionDialog = 6, // ignored
        }

        // import Driver API
        [DllImport(dll, EntryPoint = "GetApiVersion")]
        static extern uint GetApiVersion();

        [DllImport(dll, EntryPoint = "GetApiRevision")]
        static extern uint GetApiRevision();

        /// <summary>
        /// The date and description calls fill a caller-supplied byte buffer of bufLeng bytes and
        /// report through copied how many bytes were written; the wrappers below pin a managed
        /// array for this.
        /// </summary>
        [DllImport(dll, EntryPoint = "GetApiDate")]
        unsafe static extern bool GetApiDate(sbyte* buffer, uint bufLeng, uint* copied);

        [DllImport(dll, EntryPoint = "GetApiDescription")]
        unsafe static extern bool GetApiDescription(sbyte* buffer, uint bufLeng, uint* copied);

        // import Camera Wrapper
        [DllImport(dll, EntryPoint = "InitImagerDirect")]
        static extern uint InitImagerDirect();

        [DllImport(dll, EntryPoint = "ShutdownImager")]
        static extern void ShutdownImager();

        /// <summary>
        /// Returns 0 on success and hands back the frame address as a 64-bit value with its width,
        /// height and bits per pixel; the wrapper only stores that address.
        /// </summary>
        [DllImport(dll, EntryPoint = "GetImage")]
        unsafe static extern uint GetImage(UInt64* buffer, uint* width, uint* height, uint* bpp);

        /// <summary>
        /// The auto flag crosses the boundary as one signed byte, nonzero meaning automatic; the
        /// wrappers convert it to and from bool.
        /// </summary>
        [DllImport(dll, EntryPoint = "GetImagerControl")]
        unsafe static extern bool GetImagerControl(uint control, int* val, sbyte* auto);

        [DllImport(dll, EntryPoint = "SetImagerControl")]
        static extern bool SetImagerControl(uint control, int val, sbyte auto);

        [DllImport(dll, EntryPoint = "GetImagerControlRange")]
        unsafe static extern bool GetImagerControlRange(uint control, int* min, int* max);

        // events

        public override event AImager.StatusHandler OnStatus;

        // properties
        public override string Name { get { return "LPI"; } }

        /// <summary>
        /// True only when the constructor's version and revision calls completed and the version is
        /// in the supported range.
        /// </summary>
        public bool Ready { get { return ready; } }

        public uint Revision { get { return this.revision; } }

        public string Date { get { return this.date; } }

        public string Description { get { return this.description; } }

        // member variables

        private bool ready = false;
        /// <summary>
        /// Driver information filled by the constructor; InitMembers resets it first, so a failed
        /// call leaves 0 or an empty string.
        /// </summary>
        private UInt32 version = 0;
        private UInt32 revision = 0;
        private String date = "";
        private String description = "";

        /// <summary>
        /// Linear maps between logical values and driver counts, set by InitImager: Os holds the
        /// driver minimum and Fac the span max - min, so a logical 0 maps to min and 1 maps to max.
        /// </summary>
        private double gainOs;     // convert logical to physical counts
        private double gainFac;    // convert logical to physical counts
        private double offsetOs;   // convert logical to physical counts
        private double offsetFac;  // convert logical to physical counts
        private double expOs;      // convert logical to physical counts
        private double expFac;     // convert logical to physical counts

        // for control of display of multiple images.
        private ValvinexImage[] currentImage;
        /// <summary>
        /// Checksum of the last delivered frame; imageThread uses it to spot the driver returning
        /// the same frame again, and it resets to 0 when the buffers are reallocated.
        /// </summary>
        private int lastImage;
        /// <summary>
        /// Index (0 or 1) of the buffer now being filled; the two ValvinexImage objects alternate
        /// each frame.
        /// </summary>
        private int cI = 0;
        /// <summary>
        /// Count of further distinct frames imageThread must discard; the ExposureTime setter sets
        /// it to 6 for exposures above one second.
        /// </summary>
        private int skipImage = 0;

        //----------------------------------------------------------------------
        //----------------------------------------------------------------------
        private void InitMembers(bool constructing)
        {
            // Gives the driver fields known values before the constructor queries them and marks
            // the imager as color; the Mono check in imageThread only overrides this per frame.
            ready = false;
            version = 0;
            revision = 0;
            date = "";
            description = "";
            isColor = true;
        }
        // basic init
        DateTime lastTime = DateTime.Now;

        /// <summary>
        /// Only the version and revision calls decide ready, and the date and description results
        /// do not. Buffers of 50 and 100 bytes cap those two strings.
        /// </summary>
        public CMos()
        {
            userSettings = new UserSettings();
            InitMembers(true);

            bool Success;

            // initialize api version info
            Success = (CallGetApiVersion(ref version));
            Success = (CallGetApiRevision(ref revision)) && Success;
            CallGetApiDate(ref date, 50);
            CallGetApiDescription(ref description, 100);

            if (Success)
                if (version >= minVersionSupported && version <= maxVersionSupported)
                    ready = true;

            darkSub = new DarkSub();

        }

        /// <summary>
        /// press the Driver settings build in control button
        /// </summary>
        /// <param name="parent"></param>
        public override void ControlDialog(Form parent)
        {
            bool success = true;

            int camControl;
            bool auto;
            // Issues a read of the ControlDialog control and discards the value, auto flag and
            // success result; the enum marks this control's value as ignored.
            CallGetImagerControl(ref success, (uint)Control.ControlDialog, out camControl, out auto);
        }

        /// <summary>
        /// Dispose 
        /// </summary>
        public override void Dispose()
        {
            // The wrapper's result is not checked, so a shutdown that throws goes unreported.
            CallShutdownImager();
        }

        // version

        public override string Version
        {
            get
            {
                // Joins the constructor's driver information into one line only when ready;
                // otherwise it returns the fixed message.
                if (ready)
                    return "Ver:" + version.ToString() + " Rev:" + revision.ToString() + " On:" + date + " What:" + description;
                else
                    return "Bad cmosImagerMFC dll";
            }
        }

        // image

        public override ValvinexImage CurrentImage { get { return currentImage[cI]; } }

        // serial number

        public override UInt64 SerialNum { get { return 0; } }

        // exposure time

        /// <summary>
        /// exposure in seconds
        /// </summary>
        override public double ExposureTime
        {
            get { return exposureTime; }
            set
            {
                // The value is cached even with no imager, so the ExposureSetting setter can
                // resend it later.
                exposureTime = value;
                bool success;
                success = true;
                if (imagerStatus != ImagerStatusType.NoImager)
                {
                    // Seconds become whole milliseconds for the driver, e.g. 0.25 s gives 250 and
                    // 0.0004 s rounds to 0; the auto flag is sent with it so the current mode is
                    // kept.
                    int et = (int)Math.Round(exposureTime * 1000.0, 0);
                    if (exposureSetting != AImager.ExposureType.AutoExposure)
                    {
                        CallSetImagerControl(ref success, (uint)Control.Exposure, et, false);

                    }
                    else
                    {
                        CallSetImagerControl(ref success, (uint)Control.Exposure, et, true);
                    }
                    // the Canon Mos sensor can take a couple of frames to optimize the 
                    // new exposure.  THis skip improves that timing.
                    if (exposureTime > 1.0)
                        skipImage = 6;
                    UserSettings us = new UserSettings();
                    us.Exposure = value;
                }
            }
        }

        // exposure kind

        override public AImager.ExposureType ExposureSetting
        {
            get
            {
                int val;
                bool auto;
                bool success = true;

                if (imagerStatus != ImagerStatusType.NoImager)
                {
                    // Reading the mode also refreshes the cached exposure time from the driver's
                    // milliseconds, e.g. 1500 becomes 1.5 s; a refused read leaves both cached
                    // values unchanged.
                    CallGetImagerControl(ref success, (uint)Control.Exposure, out val, out auto);
                    if (success)
                    {
                        exposureTime = Math.Round(val / 1000.0, 3);
                        if (auto)
                            exposureSetting = ExposureType.AutoExposure;
                        else
                            exposureSetting = ExposureType.Timed;
                    }
                }
                return exposureSetting;
            }
            set
            {
                exposureSetting = value;
                bool success = true;
                if (imagerStatus != ImagerStatusType.NoImager)
                {
                    // The driver takes time and mode in one Exposure control, so the cached time
                    // is resent with the new auto flag.
                    int et = (int)Math.Round(exposureTime * 1000.0, 0);
                    CallSetImagerControl(ref success, (uint)Control.Exposure, et, (exposureSetting == AImager.ExposureType.AutoExposure));
                }
            }
        }

        override public double Gain
        {
            get
            {
                int val;
                bool auto;
                bool success = true;

                if (imagerStatus != ImagerStatusType.NoImager)
                {
                    // Inverse of the setter mapping; this divides by zero if the driver reported
                    // min == max for gain. A refused read keeps the cached gain.
                    if (CallGetImagerControl(ref success, (uint)Control.Gain, out val, out auto) && success)
                        gain = (val - gainOs) / gainFac;
                }
                return gain;
            }
            set
            {
                gain = value;

                bool success = true;
                if (imagerStatus != ImagerStatusType.NoImager)
                {
                    // Maps the logical gain linearly into the driver range and truncates toward
                    // zero; with a range of 0 to 1023, a gain of 0.5 gives 511.5 and sends 511.
                    CallSetImagerControl(ref success, (uint)Control.Gain, (int)(gain * gainFac + gainOs), false);

                }
            }
        }

        // offset

        override public double Offset
        {
            get
            {
                int val;
                bool auto;
                bool success = true;

                if (imagerStatus != ImagerStatusType.NoImager)
                {
                    // Inverse of the setter mapping; this divides by zero if the driver reported
                    // min == max for offset. A refused read keeps the cached offset.
                    if (CallGetImagerControl(ref success, (uint)Control.Offset, out val, out auto) && success)
                        offset = (val - offsetOs) / offsetFac;
                }
                return offset;
            }
            set
            {
                offset = value;
                bool success = true;

                if (imagerStatus != ImagerStatusType.NoImager)
                {
                    // Same mapping as Gain over the offset range, e.g. with a range of 10 to 110
                    // an offset of 0.25 sends 10 + 25 = 35.
                    CallSetImagerControl(ref success, (uint)Control.Offset, (int)(offset * offsetFac + offsetOs), false);
                }
            }
        }

        // inits the driver and camera and allows settings
        public override ErrorCode InitImager(string ImagerName)
        {
            bool success = true;


            // Only the NoImager state opens the driver; the Error state returns ImagerError, and
            // any other state returns NoError without calling the driver.
            if (imagerStatus == ImagerStatusType.NoImager)
            {
                // A false wrapper result means the DLL call threw and is reported as
                // BadConnection; a zero from InitImagerDirect clears success and gives
                // ImagerError.
                if (!CallInitImagerDirect(ref success))
                    return ErrorCode.BadConnection;
                if (!success)
                    return ErrorCode.ImagerError;

                // The status leaves NoImager here, so the ExposureTime assignment below reaches
                // the driver instead of only caching the value.
                imagerStatus = ImagerStatusType.Idle;


                int iMin, iMax;
                CallGetImagerControlRange(ref success, (uint)Control.Gain, out iMin, out iMax);

                // The scale factors must be set before any Gain or Offset access once the status
                // is no longer NoImager; the range calls' success results are not checked,
                // so a failing call leaves min and max at 0.
                gainOs = iMin;
                gainFac = (iMax - iMin);

                CallGetImagerControlRange(ref success, (uint)Control.Offset, out iMin, out iMax);
                offsetOs = iMin;
                offsetFac = (iMax - iMin);

                CallGetImagerControlRange(ref success, (uint)Control.Exposure, out iMin, out iMax);
                expOs = iMin;
                expFac = (iMax - iMin);

                // Restores a saved exposure below one second; otherwise it caps the exposure at
                // 1.0 s and writes that back, so a saved 3.0 becomes 1.0.
                UserSettings us = new UserSettings();
                if (us.Exposure < 1.0)
                    ExposureTime = us.Exposure;
                else
                    us.Exposure = ExposureTime = 1.0;
                return ErrorCode.NoError;
            }

            else if (imagerStatus == ImagerStatusType.Error)
                return ErrorCode.ImagerError;

            else
                return ErrorCode.NoError;
        }

        // steady state operation while imaging

        protected override void imageThread()
        {
            // Each pass fetches one frame; a failed fetch clears live, which ends the loop after
            // this pass's sleep.
            do
            {
                uint width, height, bpp;
                unsafe
                {
                    void* ptr;
                    if (CallGetImage(out ptr, out width, out height, out bpp) && !abort)
                    {
                        // Both buffers are rebuilt when the frame size changes, with pitch equal
                        // to width; stretch goes back to 0..255, gamma to 1.0, and the repeat
                        // check starts from checksum 0.
                        if (currentImage == null || currentImage[0].Width != width || currentImage[0].Height != height)
                        {
                            // new images size, so recreate first ValvinexImage object
                            currentImage = new ValvinexImage[2];
                            currentImage[0] = new ValvinexImage((int)width, (int)height, (int)width);
                            currentImage[1] = new ValvinexImage((int)width, (int)height, (int)width);
                            lastImage = 0;
                            cI = 0;
                            loStretch = 0;
                            hiStretch = 255;
                            gamma = 1.0;
                        }
                        else
                        {
                            // swap current and last
                            if (cI == 0) cI = 1;
                            else cI = 0;
                        }
                        // The driver's frame address is handed to the current buffer; alternating
                        // cI keeps the previous frame in the other buffer.
                        currentImage[cI].Format32ImageData = (IntPtr)ptr;
                        currentImage[cI].theStats.Exposure = exposureTime;
                        currentImage[cI].theStats.numStacked = 1;
                        currentImage[cI].theStats.camera = "LPI";

                        // Time of the latest accepted frame.
                        lastTime = DateTime.Now;
                        // get another if the image was the same!
                        int tries = 0;
                        // Refetches up to 10 times, 100 ms apart, while the frame's nonzero
                        // checksum equals the last delivered one or frames remain to skip.
                        // skipImage drops only when a refetched frame differs from the last
                        // delivered frame, so if it starts at 6 and only 4 such frames arrive in
                        // 10 tries, 2 carry over to the next frame. A zero checksum never counts
                        // as a repeat.
                        while ((currentImage[cI].CheckSum() != 0 && currentImage[cI].CheckSum() == lastImage || skipImage > 0) && tries < 10)
                        {
                            if (abort) break;
                            tries++;
                            System.Threading.Thread.Sleep(100);
                            // A failed refetch keeps the frame already held.
                            if (!CallGetImage(out ptr, out width, out height, out bpp))
                                break;
                            currentImage[cI].Format32ImageData = (IntPtr)ptr;
                            if (skipImage > 0 && currentImage[cI].CheckSum() != lastImage)
                                skipImage--;
                        }
                        // Kept for the repeat test on the next frame.
                        lastImage = currentImage[cI].CheckSum();

                        // Copies the imager's display stretch and gamma onto the frame before any
                        // processor sees it.
                        ValvinexImage mi = currentImage[cI];
                        mi.LoStretch = loStretch;
                        mi.HiStretch = hiStretch;
                        mi.Gamma = gamma;

                        // pre-processing
                        // flatten
                        if (TheRawImageProcessorList != null && !abort)
                            lock (this)
                            {
                                // A processor may replace mi or set it to null; null drops the
                                // frame, so the rest of the chain, dark subtraction, the main
                                // chain and the event are skipped.
                                foreach (IImageProcessable ip in TheRawImageProcessorList)
                                {
                                    ip.ProcessImage(ref mi, null);
                                    if (mi == null)
                                        break;
                                }
                            }

                        // mono is unknown so assume this for now
                        if (Mono) currentImage[cI].IsColor = false;

                        // image correction first
                        if (darkSubEnabled && mi != null)
                        {
                            // Dark subtraction runs between the raw and main processor lists and
                            // stays off for later frames as soon as no dark frame is found for
                            // this imager name.
                            darkSub.ImagerName = Name;
                            darkSub.ProcessImage(ref mi, null);
                            if (!darkSub.DarkFound)
                                darkSubEnabled = false;
                        }

                        // Image manipulation
                        if (mi != null && TheImageProcessorList != null && !abort)
                            lock (this)
                            {
                                foreach (IImageProcessable ip in TheImageProcessorList)
                                {
                                    ip.ProcessImage(ref mi, null);
                                    if (mi == null)
                                        break;
                                }
                            }

                        // A frame that a processor dropped is not passed to the event.
                        if (!abort && mi != null)
                        {
                            // Subscribers receive mi, which can be a processor's output image
                            // rather than the current buffer.
                            ImageEventArgs eArgs = new ImageEventArgs(mi);
                            SendOnNewImage(this, eArgs);
                        }
                    }
                    else
                        live = false;
                    // A half-second pause after every fetch, successful or not, limits polling to
                    // about two frames per second plus any retry time.
                    System.Threading.Thread.Sleep(500);
                }
            }
            while (live && !abort);
            // Leaving the loop returns the imager to Idle and clears both flags so a later start
            // begins fresh.
            imagerStatus = ImagerStatusType.Idle;
            abort = false;
            live = false;
        }

        // list connected LPI imagers -- one or none!

        public override string[] ImagerList()
        {
            // Listing opens the camera through InitImager, so an attached camera is left
            // initialized; InitImager does not use the name argument.
            if (InitImager(null) == ErrorCode.NoError)
                return new string[] { "LPI1" };
            return new string[] { };
        }

        // driver API
        //-------------------------------------------------------------
        // driver API
        // if not success, return false and send failure dialog
        // else return true
        //-------------------------------------------------------------
        #region driver API
        unsafe protected bool CallGetImage(out void* buffer, out uint width, out uint height, out uint bpp)
        {
            // Outputs are zeroed first, so a failure leaves a null buffer and zero sizes. A
            // nonzero driver code shows a message box with that code unless remote operation is
            // on, and an exception returns false with no message.
            buffer = null; width = 0; height = 0; bpp = 0;

            try
            {
                UInt32 err;      // error code
                UInt64 buf;      // buffer address
                UInt32 wid;      // pixel width
                UInt32 hgt;      // pixel height
                UInt32 bits;     // bits per pixel
                err = GetImage(&buf, &wid, &hgt, &bits);
                if (err == 0)
                {
                    buffer = (void*)buf;
                    width = wid;
                    height = hgt;
                    bpp = bits;
                    return (true);
                }
                else
                {
                    if (!userSettings.RemoteOn) MessageBox.Show("Image Not returned from DLL : " + err.ToString());
                    return (false);
                }
            }
            catch (Exception) { return (false); }
        }

        /// <summary>
        /// Returns false only when the DLL call throws. Otherwise success tells whether
        /// InitImagerDirect returned nonzero; on an exception success keeps its incoming value.
        /// </summary>
        protected bool CallInitImagerDirect(ref bool success)
        {
            bool dllSuccess = true;

            try
            {
                if (CMos.InitImagerDirect() != 0)
                    success = true;
                else
                    success = false;
            }
            catch (Exception)
            {
                dllSuccess = false;
            }
            return dllSuccess;
        }

        /// <summary>
        /// False only when the native shutdown call throws.
        /// </summary>
        protected bool CallShutdownImager()
        {
            bool dllSuccess = true;

            try
            {
                CMos.ShutdownImager();
            }
            catch (Exception)
            {
                dllSuccess = false;
            }
            return dllSuccess;
        }
        //-------------------------------------------------------------
        protected bool CallGetApiVersion(ref uint version)
        {
            // On an exception version keeps its previous value, which the constructor has set to
            // 0, and false is returned.
            bool dllSuccess = true;

            try
            {
                version = CMos.GetApiVersion();
            }
            catch (Exception)
            {
                dllSuccess = false;
            }
            return dllSuccess;
        }

        protected bool CallGetApiRevision(ref uint revision)
        {
            bool dllSuccess = true;

            try
            {
                revision = CMos.GetApiRevision();
            }
            catch (Exception)
            {
                dllSuccess = false;
            }
            return dllSuccess;
        }

        /// <summary>
        /// Pins a maxlen-byte array for the driver and builds an ASCII string from the first copied
        /// - 1 bytes, leaving out the last reported byte, so copied 11 gives a 10-character date. A
        /// false driver result yields the buffer-too-small text, and any exception, including the
        /// one a copied value of 0 causes, yields the failed-call text and returns false.
        /// </summary>
        unsafe protected bool CallGetApiDate(ref String date, int maxlen)
        {
            bool dllSuccess = true;

            try
            {
                sbyte[] buffer = new sbyte[maxlen];
                UInt32 copied = 0;

                fixed (sbyte* p = buffer)
                {
                    if (GetApiDate(p, (UInt32)maxlen, &copied))
                        date = new String(p, 0, (int)copied - 1, System.Text.Encoding.ASCII);

                    else
                        date = "ERROR: Buffer was too small";
                }
            }
            catch (Exception)
            {
                date = "ERROR: Call to API falied";
                dllSuccess = false;
            }
            return dllSuccess;
        }

        /// <summary>
        /// Same handling as CallGetApiDate, applied to the description.
        /// </summary>
        unsafe protected bool CallGetApiDescription(ref String description, int maxlen)
        {
            bool dllSuccess = true;

            try
            {
                sbyte[] buffer = new sbyte[maxlen];
                UInt32 copied = 0;
                fixed (sbyte* p = buffer)
                {
                    if (GetApiDescription(p, (UInt32)maxlen, &copied))
                        description = new String(p, 0, (int)copied - 1, System.Text.Encoding.ASCII);
                    else
                        description = "ERROR: Buffer was too small";
                }
            }
            catch (Exception)
            {
                description = "ERROR: Call to API falied";
                dllSuccess = false;
            }
            return dllSuccess;
        }
        //-------------------------------------------------------------
        unsafe protected bool CallGetImagerControl(ref bool success, uint control, out int val, out bool auto)
        {
            // val and auto default to 0 and false so they are defined when the driver refuses or
            // the call throws; success changes only when the call returns, so an exception leaves
            // the caller's value.
            bool dllSuccess = true;
            val = 0;
            auto = false;

            try
            {
                Int32 value;
                sbyte auto_tmp;
                if (GetImagerControl(control, &value, &auto_tmp))
                {
                    val = value;
                    if (auto_tmp == 0)
                        auto = false;
                    else
                        auto = true;
                    success = true;
                }
                else
                    success = false;
            }
            catch (Exception)
            {
                dllSuccess = false;
            }
            return dllSuccess;
        }

        /// <summary>
        /// Same pattern for a range; min and max stay 0 on any failure.
        /// </summary>
        unsafe protected bool CallGetImagerControlRange(ref bool success, uint control, out int min, out int max)
        {
            bool dllSuccess = true;
            min = max = 0;

            try
            {
                Int32 imin, imax;
                if (GetImagerControlRange(control, &imin, &imax))
                {
                    min = imin;
                    max = imax;
                    success = true;
                }
                else
                    success = false;
            }
            catch (Exception)
            {
                dllSuccess = false;
            }
            return dllSuccess;
        }

        /// <summary>
        /// Converts auto to the driver's byte flag, 1 or 0; success reflects the driver's return,
        /// and dllSuccess reflects only whether the call threw.
        /// </summary>
        protected bool CallSetImagerControl(ref bool success, uint control, int val, bool auto)
        {
            bool dllSuccess = true;
            sbyte sAuto = (sbyte)(auto ? 1 : 0);

            try
            {
                if (SetImagerControl(control, val, sAuto))
                    success = true;
                else
                    success = false;
            }
            catch (Exception)
            {
                dllSuccess = false;
            }
            return dllSuccess;
        }
        #endregion


        /// <summary>
        /// Returns the value InitMembers set; the per-frame Mono override in imageThread changes
        /// the frame, not this property.
        /// </summary>
        public override bool IsColor
        {
            get
            {
                return isColor;
            }
        }
    }
}
