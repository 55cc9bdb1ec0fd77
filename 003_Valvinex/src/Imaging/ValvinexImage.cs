/*
 * Holds one image as unmanaged arrays of doubles: a luminance plane, red, green and blue planes, a
 * raw sensor plane, a weight plane and U/V chroma planes, most sized height*pitch, created lazily
 * by the property getters and released by FreeImage, Dispose or the finalizer. Data comes in from
 * GDI+ bitmaps, packed 3-byte frames, two-field 16-bit frames or FITS files. It goes out as a
 * 24bpp display bitmap drawn through a lookup table that CreateConvTable builds from loStretch,
 * hiStretch, gamma and maxIntensity, or as FITS and GDI+ image files. The math overloads combine
 * two images pixel by pixel, subtract darks, rescale rows and demosaic the raw plane into colour,
 * learning colour-balance ratios from one frame and applying them to later ones. Header cards kept
 * from a loaded FITS file back the keyword lookups at the end.
 */
using System;
using System.Text;
using System.Drawing;
using System.Drawing.Imaging;
using System.Windows.Forms;
using System.IO;

namespace Valvinex.Imaging
{
    /// <summary>
    /// This class is an image that support a format that is similar to a bitmap, but larger pixel sizes and speical color
    /// reproduction adaptions and has support for stacking.  It is allocated by the 
    /// constructor and recovered by a call to Dispose.  The image data can be either accessed directly or through
    /// the TheBitmap property.
    /// </summary>
    public class ValvinexImage : IDisposable
    {
        /// <summary>
        /// coefficient for lum filter
        /// </summary>
        private const double lum = 4;
        /// <summary>
        /// coefficient for col filter
        /// </summary>
        private const double col = 2;
        /// <summary>
        /// mosaic type
        /// </summary>
        public enum MosaicType {
            none,
            cmyg,
            rgb
        }
        /// <summary>
        /// maximum color scale for scanned images
        /// </summary>
        private const double colorBalLimit = 3.5;
        /// <summary>
        /// type of mosaic patterns
        /// </summary>
        public MosaicType mosaic = ValvinexImage.MosaicType.none;
        /// <summary>
        /// validity
        /// </summary>
        private bool mIsValid = false;
        /// <summary>
        /// error message if not valid
        /// </summary>
        private string mErrorMessage = "";
        /// <summary>
        /// handle for raw image, allocated to width * pitch * sizeof(double)
        /// </summary>
        private IntPtr imageData;
        /// <summary>
        /// is bayer
        /// </summary>
        public bool bayer = false;
        /// <summary>
        /// Triggered when instance is disposed
        /// </summary>
        private bool disposed = false;
        /// <summary>
        /// Hold the variable for the color hue
        /// </summary>
        private double clrHue;
        /// <summary>
        /// Hold the variable for the color saturation
        /// </summary>
        private double clrSat = 1.0;
        /// <summary>
        /// Hold the variable for the image data
        /// </summary>
        private IntPtr imageDataRed;
        /// <summary>
        /// Green plane with the same layout as red; initImageDataColor allocates red, green and
        /// blue as one set, and FreeImage releases them.
        /// </summary>
        private IntPtr imageDataGreen;
        /// <summary>
        /// Blue plane; like red and green it is read whenever isColor is true, so all three must
        /// exist together in colour mode.
        /// </summary>
        private IntPtr imageDataBlue;
        /// <summary>
        /// Raw sensor plane, one sample per photosite before demosaicing. ConvFromDSI fills it for
        /// colour frames and the Color* cases of the scalar math overload read it. Once it exists,
        /// hasRaw turns true and the arithmetic cases update it alongside the other planes.
        /// </summary>
        private IntPtr imageDataRaw;
        /// <summary>
        /// Weight plane, created on the first read of ImageDataWei. While it exists the scalar math
        /// overload applies its constant arithmetic to it as well.
        /// </summary>
        private IntPtr imageDataWei;
        /// <summary>
        /// flag for color image
        /// </summary>
        private Boolean isColor;
        /// <summary>
        /// (pitch) size of image spacing
        /// </summary>
        private int pitch;
        /// <summary>
        /// width of image
        /// </summary>
        private int width;
        /// <summary>
        /// height of image
        /// </summary>
        private int height;
        /// <summary>
        /// display bitmap
        /// </summary>
        private Bitmap theBitmap;
        /// <summary>
        /// LUT for image conversion
        /// </summary>
        private uint[] convTable;
        /// <summary>
        /// Lower display range
        /// </summary>
        private double loStretch;
        /// <summary>
        /// Upper display range
        /// </summary>
        private double hiStretch;
        /// <summary>
        /// Maximum data intensity
        /// </summary>
        private double maxIntensity;

        /// <summary>
        /// Auto stretch flag
        /// </summary>
        public bool AutoStretch = true;

        public int AutoStretchVal = 1;

        /// <summary>
        /// CYMG Pixel layout
        /// </summary>
        private enum pixCol { Cy, Ye, G, Mg, R, B }
        /// <summary>
        /// Indexed as [row phase, column phase, neighbour], with row phase (j+2)%4, column phase
        /// (i+1)%2 and neighbour 0..8 in adjPix order: the row above from left to right, then this
        /// row, then the row below. Each entry names the filter colour at that neighbour, so the
        /// demosaic cases can total like-coloured samples. Pixel (0,0) uses [2,1], whose centre
        /// entry (index 4) is Ye.
        /// </summary>
        private pixCol[,,] pixColPos = new pixCol[4,2,9] {{{pixCol.G,pixCol.Mg,pixCol.G,pixCol.Ye,pixCol.Cy,pixCol.Ye,pixCol.Mg,pixCol.G,pixCol.Mg},
                                                   {pixCol.Mg,pixCol.G,pixCol.Mg,pixCol.Cy,pixCol.Ye,pixCol.Cy,pixCol.G,pixCol.Mg,pixCol.G}},
                                                   {{pixCol.Ye,pixCol.Cy,pixCol.Ye,pixCol.Mg,pixCol.G,pixCol.Mg,pixCol.Ye,pixCol.Cy,pixCol.Ye},
                                                   {pixCol.Cy,pixCol.Ye,pixCol.Cy,pixCol.G,pixCol.Mg,pixCol.G,pixCol.Cy,pixCol.Ye,pixCol.Cy}},
                                                   {{pixCol.Mg,pixCol.G,pixCol.Mg,pixCol.Ye,pixCol.Cy,pixCol.Ye,pixCol.G,pixCol.Mg,pixCol.G},
                                                   {pixCol.G,pixCol.Mg,pixCol.G,pixCol.Cy,pixCol.Ye,pixCol.Cy,pixCol.Mg,pixCol.G,pixCol.Mg}},
                                                   {{pixCol.Ye,pixCol.Cy,pixCol.Ye,pixCol.G,pixCol.Mg,pixCol.G,pixCol.Ye,pixCol.Cy,pixCol.Ye},
                                                   {pixCol.Cy,pixCol.Ye,pixCol.Cy,pixCol.Mg,pixCol.G,pixCol.Mg,pixCol.Cy,pixCol.Ye,pixCol.Cy}}};
        /// <summary>
        /// RGB Pixel layout
        /// </summary>
        private pixCol[,,] pixRGBPos = new pixCol[2,2,9] {{{pixCol.B,pixCol.G,pixCol.B,pixCol.G,pixCol.R,pixCol.G,pixCol.B,pixCol.G,pixCol.B},
                                                   {pixCol.G,pixCol.B,pixCol.G,pixCol.R,pixCol.G,pixCol.R,pixCol.G,pixCol.B,pixCol.G}},
                                                   {{pixCol.G,pixCol.R,pixCol.G,pixCol.B,pixCol.G,pixCol.B,pixCol.G,pixCol.R,pixCol.G},
                                                   {pixCol.R,pixCol.G,pixCol.R,pixCol.G,pixCol.B,pixCol.G,pixCol.R,pixCol.G,pixCol.R}}};

        /// <summary>
        /// gamma stretch for display
        /// </summary>
        private double gamma = 1.0;        

        /// <summary>
        /// combined image count
        /// </summary>
        private int combImageCnt = 1;
        /// <summary>
        /// byte swap flag
        /// </summary>
        public bool ByteSwap = false;
        /// <summary>
        /// adjacent pixel offset buffer
        /// </summary>
        private int[] adjPix;
        /// <summary>
        /// GMg subtable
        /// </summary>
        private int[] GMgPix;
        /// <summary>
        /// FITS header cards
        /// </summary>
        private string[] mHeaderCards;
        /// <summary>
        /// observation time
        /// </summary>
        private DateTime obsTime;
        /// <summary>
        /// user settings
        /// </summary>
        private UserSettings settings;
        /// <summary>
        /// fits file access
        /// </summary>
        private Csfitsio fits;
        /// <summary>
        /// chroma buffers
        /// </summary>
        private IntPtr UData;
        /// <summary>
        /// V chroma plane. UData and VData are allocated together on the first ColorNTSC run of a
        /// colour image and keep every pixel's chroma, so neighbours can be smoothed once they have
        /// been computed.
        /// </summary>
        private IntPtr VData;
        /// <summary>
        /// soft kernel filter
        /// </summary>
        private double[] softKernFilt = new double[] { 0.1111, 0.1111, 0.1111, 0.1111, 0.1111, 0.1111, 0.1111, 0.1111, 0.1111 };
        /// <summary>
        /// sharp kernel filter
        /// </summary>
        private double[] sharpKernFilt = new double[] { 1, -2, 1, -2, 5, -2, 1, -2, 1 };
        /// <summary>
        /// chroma values
        /// </summary>
        private double U;
        /// <summary>
        /// Scratch chroma for the ColorNTSC case. These are fields, not locals, so after math
        /// returns they still hold the values of the last pixel processed.
        /// </summary>
        private double V;
        /// <summary>
        /// color balance scales
        /// </summary>
        private double redGreenScl = 1.0;
        /// <summary>
        /// Blue is divided by this in the demosaic cases. Both scales start at 1 and are replaced
        /// by measured ratios, clamped to 0..colorBalLimit, after a run with colorBalNextImage set.
        /// </summary>
        private double blueGreenScl = 1.0;
        /// <summary>
        /// color balance next image flag
        /// </summary>
        private bool colorBalNextImage;
        /// <summary>
        /// bitmap validity flag
        /// </summary>
        public bool bmpValid = false;
        /// <summary>
        /// encoded data format
        /// </summary>
        public enum eDataFormat { Float, Bitmap };
        /// <summary>
        /// data format
        /// </summary>
        private eDataFormat dataFormat = ValvinexImage.eDataFormat.Float;
        /// <summary>
        /// math operation type
        /// </summary>
        public enum mathType
        {
            /// <summary>
            /// Add with an image sums the offset source into each plane; with a number it adds the
            /// constant to every plane that exists.
            /// </summary>
            Add,
            Sub,
            Mul,
            Div,
            /// <summary>
            /// Copy with an image also resets combImageCnt to 1 and takes the source's
            /// maxIntensity. With a number it fills every plane with that value.
            /// </summary>
            Copy,
            /// <summary>
            /// Comb rebuilds luminance as the mean of red, green and blue, and only acts when the
            /// image is colour.
            /// </summary>
            Comb,
            /// <summary>
            /// ColorNTSC, ColorHoot and ColorRGB demosaic the raw plane into red, green, blue and
            /// luminance. They are handled only by the overload that takes a number.
            /// </summary>
            ColorNTSC,
            ColorHoot,
            /// <summary>
            /// SubDark subtracts a dark frame with a per-row hot-pixel test; it is handled by the
            /// overload that takes an image.
            /// </summary>
            SubDark,
            /// <summary>
            /// HorzScale resamples this image horizontally into the other image's buffers by the
            /// HScale factor.
            /// </summary>
            HorzScale,
            ColorRGB
        }
        /// <summary>
        /// stats class
        /// </summary>
        public class IStats
        {
            /// <summary>
            /// exposure in seconds
            /// </summary>
            public double Exposure = 0;
            /// <summary>
            /// camera
            /// </summary>
            public string camera = null;
            /// <summary>
            /// number of stacked images
            /// </summary>
            public int numStacked = 1;
            /// <summary>
            /// temperature of CCD
            /// </summary>
            public double temperature = -99;
            /// <summary>
            /// mosaic pattern
            /// </summary>
            public string mosaic = "";
        }
        /// <summary>
        /// stats class instance
        /// </summary>
        public IStats theStats = null;
            
        /// <summary>
        /// Image data direct pointer accessor
        /// </summary>
        public IntPtr ImageData
        {
            // The first read allocates a zeroed height*pitch buffer, so width, height and pitch
            // must already hold their final values. Later size changes do not resize a buffer that
            // already exists.
            get
            {
                if (imageData == IntPtr.Zero)
                {
                    initImageData();
                }
                return imageData;
            }
            set {
                // A buffer passed in here is owned by this image from then on. FreeImage releases
                // it with FreeHGlobal, so it must come from Marshal.AllocHGlobal and hold
                // height*pitch doubles; the buffer it replaces is released here. Display scaling
                // is set for 16-bit data.
                if (imageData != IntPtr.Zero && imageData != value)
                    System.Runtime.InteropServices.Marshal.FreeHGlobal(imageData);
                imageData = value;
                MaxIntensity = 65535;
            }
        }
        /// <summary>
        /// Free the allocated image buffers
        /// </summary>
        public void Dispose()
        {
            // Releases the unmanaged buffers now and suppresses the finalizer, which would
            // otherwise run FreeImage again later.
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        /// <summary>
        /// Free the allocated image buffers
        /// </summary>
        /// <param name="disposing"></param>
        protected virtual void Dispose(bool disposing)
        {
            // The disposed flag keeps Dispose and the finalizer from both freeing. The disposing
            // argument is not consulted because every buffer here is unmanaged and is released on
            // either path.
            if (!disposed)
            {
                FreeImage();
            }
            disposed = true;
        }
        /// <summary>
        /// Free the allocated image buffers
        /// </summary>
        ~ValvinexImage()
        {
            // The finalizer path runs the same FreeImage, so HGlobal memory is returned even when
            // Dispose was never called.
            Dispose(false);
        }
        /// <summary>
        /// close resources
        /// </summary>
        public void FreeImage()
        {
            // Each buffer is freed only if present and then set to IntPtr.Zero. FreeImage can
            // therefore be called more than once, and later getter reads allocate fresh zeroed
            // buffers.
            if (imageData != IntPtr.Zero)
            {
                System.Runtime.InteropServices.Marshal.FreeHGlobal(imageData);
                imageData = IntPtr.Zero;
            }
            if (imageDataRed != IntPtr.Zero)
            {
                System.Runtime.InteropServices.Marshal.FreeHGlobal(imageDataRed);
                imageDataRed = IntPtr.Zero;
            }
            if (imageDataGreen != IntPtr.Zero)
            {
                System.Runtime.InteropServices.Marshal.FreeHGlobal(imageDataGreen);
                imageDataGreen = IntPtr.Zero;
            }
            if (imageDataBlue != IntPtr.Zero)
            {
                System.Runtime.InteropServices.Marshal.FreeHGlobal(imageDataBlue);
                imageDataBlue = IntPtr.Zero;
            }
            if(imageDataRaw != IntPtr.Zero)
            {
                System.Runtime.InteropServices.Marshal.FreeHGlobal(imageDataRaw);
                imageDataRaw = IntPtr.Zero;
            }
            if(imageDataWei != IntPtr.Zero)
            {
                System.Runtime.InteropServices.Marshal.FreeHGlobal(imageDataWei);
                imageDataWei = IntPtr.Zero;
            }
            if(UData != IntPtr.Zero)
            {
                System.Runtime.InteropServices.Marshal.FreeHGlobal(UData);
                UData = IntPtr.Zero;
            }
            if (VData != IntPtr.Zero)
            {
                System.Runtime.InteropServices.Marshal.FreeHGlobal(VData);
                VData = IntPtr.Zero;
            }


            // Colour mode is cleared because the colour planes are gone. Width, height and pitch
            // stay as they were, so buffers recreated later have the old size.
            isColor = false;
        }
        /// <summary>
        /// Hue property
        /// </summary>
        public double ClrHue
        {
            get
            {
                return clrHue;
            }
            set
            {
                // Hue angle in radians that shiftUV adds to each pixel's chroma angle during
                // ColorNTSC, on top of a fixed offset.
                clrHue = value;
            }
        }
        /// <summary>
        /// saturation property
        /// </summary>
        public double ClrSat
        {
            get
            {
                return clrSat;
            }
            set
            {
                // Factor on the chroma magnitude in shiftUV: 1.0 by default, and 0 reduces U and V
                // to zero, leaving grey.
                clrSat = value;
            }
        }
        /// <summary>
        /// Image data red direct pointer accessor
        /// </summary>
        public IntPtr ImageDataRed
        {
            get
            {
                // Reading any colour plane while it is unset allocates red, green and blue
                // together through initImageDataColor, all zeroed at height*pitch.
                if (imageDataRed == IntPtr.Zero)
                {
                    initImageDataColor();
                }
                return imageDataRed;
            }
            set
            {
                // A pointer set here becomes owned by this image: FreeImage releases it with
                // FreeHGlobal, so it must come from AllocHGlobal and hold height*pitch doubles.
                // The buffer it replaces is not released here.
                imageDataRed = value;
            }
        }
        /// <summary>
        /// Image data green direct pointer accessor
        /// </summary>
        public IntPtr ImageDataGreen
        {
            get
            {
                if (imageDataGreen == IntPtr.Zero)
                {
                    initImageDataColor();
                }
                return imageDataGreen;
            }
            set
            {
                imageDataGreen = value;
            }
        }
        /// <summary>
        /// Image data blue direct pointer accessor
        /// </summary>
        public IntPtr ImageDataBlue
        {
            get
            {
                if (imageDataBlue == IntPtr.Zero)
                {
                    initImageDataColor();
                }
                return imageDataBlue;
            }
            set
            {
                imageDataBlue = value;
            }
        }
        /// <summary>
        /// Image data weight direct pointer accessor
        /// </summary>
        public IntPtr ImageDataWei
        {
            get
            {
                if (imageDataWei == IntPtr.Zero)
                {
                    // Lazily created, zeroed weight plane. Once it exists, the constant cases of
                    // the scalar math overload change it too.
                    initImageDataWei();
                }
                return imageDataWei;
            }
            set
            {
                imageDataWei = value;
            }
        }
        /// <summary>
        /// Image data raw pointer accessor
        /// </summary>
        public IntPtr ImageDataRaw
        {
            get
            {
                if (imageDataRaw == IntPtr.Zero)
                {
                    // Reading this property creates the raw plane if it is missing. After that,
                    // hasRaw is true and the arithmetic cases also touch raw data, so use hasRaw
                    // to test for the plane without creating it.
                    initImageDataRaw();
                }
                return imageDataRaw;
            }
            set
            {
                imageDataRaw = value;
            }
        }
        /// <summary>
        /// true if raw allocated, otherwise false
        /// </summary>
        /// <returns></returns>
        public bool hasRaw()
        {
            // Tests the field directly, so unlike the ImageDataRaw getter it never allocates.
            if (imageDataRaw == IntPtr.Zero)
            {
                return false;
            }
            return true;
        }
        /// <summary>
        /// Low stretch accessor
        /// </summary>
        public double LoStretch
        {
            get
            {
                return loStretch;
            }
            set
            {
                // Lower display bound: samples below it map to 0 in the lookup table. The change
                // shows only after the next CreateConvTable, which the TheBitmap getter runs on
                // every read.
                if (loStretch != value)
                {
                    loStretch = value;
                }
            }
        }
        /// <summary>
        /// High stretch accessor
        /// </summary>
        public double HiStretch
        {
            get
            {
                return hiStretch;
            }
            set
            {
                // Upper display bound: samples at or above it map to 255 once the table is
                // rebuilt.
                if (hiStretch != value)
                {
                    hiStretch = value;
                }
            }
        }
        /// <summary>
        /// MaxIntensity value
        /// </summary>
        public double MaxIntensity
        {
            get
            {
                return maxIntensity;
            }
            set
            {
                // Top of the range the lookup table covers. The table has MaxIntensity+5 entries
                // and ConvToBitmap clamps samples to 0..MaxIntensity before indexing. It is 255
                // for bitmap and packed 8-bit sources and 65535 for FITS and 16-bit frames.
                if (maxIntensity != value)
                {
                    maxIntensity = value;
                }
            }
        }
        /// <summary>
        /// isColor determines grayscale or color mode image
        /// </summary>
        public bool IsColor
        {
            get
            {
                return isColor;
            }
            set
            {
                // Only the flag changes. Setting it true creates no colour planes, and
                // ConvToBitmap then reads the colour fields directly, so the planes must exist
                // before drawing.
                if (isColor != value)
                {
                    isColor = value;
                }
            }
        }
        /// <summary>
        /// format32ImageData is a fuction to convert from a format32 image to a valvinexImage
        /// </summary>
        public IntPtr Format32ImageData {  set { ConvFromFormat32(value); } }
        /// <summary>
        /// A bitmap accessor
        /// </summary>
        public Bitmap TheBitmap
        {
                get
                {
                    // The table is rebuilt on every read so stretch, gamma and range changes show.
                    // Then theBitmap is redrawn in place, and it is replaced only when its size no
                    // longer matches.
                    CreateConvTable();
                    ConvToBitmap(ref theBitmap);
                    return theBitmap;
                }
                set
                {
                    // Assigning a bitmap replaces the pixel data: ConvFromBitmap resizes the
                    // buffers if the size differs and refills luminance and the three colour
                    // planes.
                    theBitmap = value;
                    ConvFromBitmap();
                }
        }
        /// <summary>
        /// The image constructor takes the size of the image as its arguments and setup
        /// a data area to access the image data.
        /// This is a constructor for a blank image 
        /// </summary>
        /// <param name="width">width of image</param>
        /// <param name="height">height of image</param>
        public ValvinexImage(int width, int height, int pitch)
        {

            // Width is rounded up to a multiple of four (641 becomes 644). A 24bpp row of width*3
            // bytes then meets the 4-byte row alignment of GDI+ bitmaps with no padding. pitch is
            // replaced by the new width only when rounding happens; otherwise the given pitch is
            // kept as it is.
            if ((width % 4) != 0)
            {
                width += 4 - (width % 4);
                pitch = width;
            }
            this.width = width;
            this.height = height;
            this.pitch = pitch;
            // Stats start at their defaults: one stacked frame and a temperature of -99, which
            // saveFitsImage treats as no temperature.
            theStats = new IStats();
            // The default display range is 8-bit. No buffer is allocated until a getter or a
            // conversion needs one.
            MaxIntensity = 255;
            hiStretch = 255;
            loStretch = 0;
        }
        /// <summary>
        /// image is the constructor that takes a Bitmap as an argument to create the image data
        /// structure needed for an astronomical image.
        /// </summary>
        /// <param name="image"></param>
        public ValvinexImage(Bitmap image)
        {
            // Width and height are still 0 here, so ConvFromBitmap takes the bitmap's size, sets
            // pitch to its width with no rounding to four, and allocates new buffers.
            theBitmap = image;
            ConvFromBitmap();
            theStats = new IStats();
        }
        /// <summary>
        /// constructor to load image from file
        /// load auto detects fit header
        /// </summary>
        /// <param name="fileName"></param>
        public ValvinexImage(string fileName)
        {
            // Failure does not throw: isValid reports the result. Open's catch turns a bitmap load
            // error into false, and a FITS error leaves its text in errorMessage.
            isValid = Open(fileName);
            theStats = new IStats();
        }
        /// <summary>
        /// copy constructor
        /// </summary>
        /// <param name="image"></param>
        public ValvinexImage(ValvinexImage image)
        {
            // Takes the source's size, pitch and display settings. Stats and header cards are not
            // copied, and a new IStats is created instead.
            bmpValid = false;
            width = image.Width;
            height = image.Height;
            pitch = image.Pitch;
            theStats = new IStats();
            MaxIntensity = image.MaxIntensity;
            hiStretch = image.HiStretch;
            loStretch = image.LoStretch;
            gamma = image.Gamma;
            // Copy at offset 0,0 allocates this image's luminance, takes colour planes when the
            // source is colour and takes a raw plane when the source has one. Pixel values are
            // copied index for index.
            math(mathType.Copy,image,0,0);
        }
        /// <summary>
        /// is image valid
        /// </summary>
        public bool isValid { get { return mIsValid; } set { mIsValid = value; } }
        /// <summary>
        /// error message in event of failure
        /// </summary>
        public string errorMessage { get { return mErrorMessage; } }

        /// <summary>
        /// Load image from file, detect format, fits, bitmap, etc.
        /// </summary>
        /// <param name="filename"></param>
        /// <returns></returns>
        public bool Load(string filename)
        {
            // Frees every buffer first, so the loader allocates fresh ones. Open alone keeps the
            // existing buffers when the new file has the same size.
            FreeImage();

            return Open(filename);
        }
        /// <summary>
        /// Open the file for a image, returns false if it is not a supported file type
        /// </summary>
        /// <param name="fileName"></param>
        public bool Open(string fileName)
        {
            bmpValid = false;
           
            // The format is chosen by extension alone with an exact comparison, so an upper-case
            // .FIT goes to the bitmap branch.
            if (Path.GetExtension(fileName) == ".fits" || Path.GetExtension(fileName) == ".fit" || Path.GetExtension(fileName) == ".fts")
            {
                // loadFitsImage returns the FITS status, and only 0 counts as success.
                if (loadFitsImage(fileName) == 0)
                {
                    isValid = true;
                }
                else
                {
                    isValid = false;
                }
            }
            else
            {
                try
                {
                    // The file bitmap is copied into a second Bitmap and then disposed, so the
                    // file stays locked only while loading, since GDI+ holds a file open for the
                    // life of a Bitmap made from it.
                    Bitmap bmp = new Bitmap(fileName);
                    theBitmap = new Bitmap(bmp);
                    // Fills luminance and the red, green and blue planes with 0..255 values and
                    // resets the stretch to that range.
                    ConvFromBitmap();
                    theStats = new IStats();
                    // Header cards are cleared so that header and cardFor report nothing for a
                    // bitmap file.
                    mHeaderCards = null;

                    isValid = true;
                    bmp.Dispose();
                }
                
                catch
                {
                    // Any exception while loading or converting marks the image invalid.
                    // errorMessage is not set on this path.
                    isValid = false;
                }
            }
            if (isValid == false)
            {
                theStats = new IStats();
            }
            return isValid;
        }
        /// <summary>
        /// Accessor for image width
        /// </summary>
        public int Pitch
        {
                get
                {
                    return pitch;
                }
                set
                {
                    // Only the field changes. Buffers that already exist keep their old size, so
                    // change the geometry before the first allocation or after FreeImage.
                    pitch = value;
                }
        }
        /// <summary>
        /// Accessor for image width
        /// </summary>
        public int Width
        {
                get
                {
                    return width;
                }
                set
                {
                    width = value;
                }
        }
        /// <summary>
        /// Accessor for image height
        /// </summary>
        public int Height
        {
                get
                {
                    return height;
                }
                set
                {
                    height = value;
                }
        }
        /// <summary>
        /// Takes a Bitmap and copies the data into the astronomical imaging data structure used by the
        /// image class.  Loads the handle to the image data.
        /// </summary>
        private unsafe void ConvFromBitmap()
        {
            double* bRed = null;
            double* bGreen = null;
            double* bBlue = null;
            double* imageDataP = null;

            // Bitmap channels are 8-bit, so the table range becomes 0..255.
            MaxIntensity = 255;
            // Buffers are freed only when the size changes; with the same size the existing planes
            // are overwritten in place.
            if (width != theBitmap.Width || height != theBitmap.Height)
            {
                // pitch is set to the bitmap width exactly, with no rounding to a multiple of four
                // as in the size constructor.
                width = pitch = theBitmap.Width;
                height = theBitmap.Height;
                if (imageData != IntPtr.Zero)
                {
                    System.Runtime.InteropServices.Marshal.FreeHGlobal(imageData);
                    imageData = IntPtr.Zero;
                }
                
                // The three colour planes are tested through red alone and freed together because
                // they are always allocated as one set.
                if (imageDataRed != IntPtr.Zero)
                {
                    System.Runtime.InteropServices.Marshal.FreeHGlobal(imageDataRed);
                    System.Runtime.InteropServices.Marshal.FreeHGlobal(imageDataGreen);
                    System.Runtime.InteropServices.Marshal.FreeHGlobal(imageDataBlue);
                    imageDataRed = imageDataGreen = imageDataBlue = IntPtr.Zero;
                }
            }
            {
                // Bitmaps are always stored as colour; the getters below allocate any plane that
                // is still missing, sized from the new width and height.
                isColor = true;
                bRed = (double*)ImageDataRed.ToPointer();
                bGreen = (double*)ImageDataGreen.ToPointer();
                bBlue = (double*)ImageDataBlue.ToPointer();
                imageDataP = (double*)(ImageData.ToPointer());
                //Color Pixel
                int x, y;
                // After the resize step the sizes match, so xf and yf are 1 and every image pixel
                // reads the bitmap pixel at the same position.
                double xf = theBitmap.Width / (double)width;
                double yf = theBitmap.Height / (double)height;
                Color theColor;
                double val;

                loStretch = 0;
                hiStretch = MaxIntensity;
                for (x = 0; x < width; x++)
                {
                    for (y = 0; y < height; y++)
                    {
                        // GetPixel is called once per pixel, walking column by column.
                        theColor = theBitmap.GetPixel((int)(x * xf), (int)(y * yf));
                        // Integer division happens before the value becomes a double: R 10, G 11,
                        // B 13 sum to 34 and give 11, not 11.33.
                        val = (theColor.R + theColor.G + theColor.B) / 3;
                        imageDataP[x + y * pitch] = val;
                        bRed[x + y * pitch] = theColor.R;
                        bGreen[x + y * pitch] = theColor.G;
                        bBlue[x + y * pitch] = theColor.B;
                    }
                }
            }
        }
        /// <summary>
        /// Allocate and fill the convTable.  This table is used to convert the values in the astro image data
        /// into a format recognized for Bitmap.
        /// </summary>
        private void CreateConvTable()
        {
            double lInt;
            double mul;

            // Sized MaxIntensity+5, for example 260 entries for 255. The table is reallocated only
            // when that size changes; indices 0..MaxIntensity are filled below.
            if (convTable == null || (convTable.Length != ((int)MaxIntensity + 5)))
            {
                convTable = new UInt32[(int)MaxIntensity + 5];
            }
            // A negative lower bound is raised to 0 and stored back into loStretch, so the ramp
            // never starts below the first table entry.
            if (loStretch < 0)
            {
                loStretch = 0;
            }
            // mul maps the stretch span onto 0..255. With loStretch 1000 and hiStretch 3000, lInt
            // is 2000 and mul is 0.1275.
            lInt = hiStretch - loStretch;
            mul = 255.0 / lInt;
            // Cache this stuff for speed
            for (int i = 0; i <= MaxIntensity; i++)
            {
                // Check boundaries first
                if (i < loStretch)
                {
                    convTable[i] = 0;
                }
                else
                    if (i >= hiStretch)
                    {
                        convTable[i] = 255;
                    }
                    else
                    {
                        if (gamma != 1.0)
                        {
                            // Gamma curve: the position (i - lo)/lInt is raised to 1/gamma through
                            // exp/log and scaled by lInt*mul, which equals 255. With lo 0, hi 255,
                            // gamma 2 and i 64: (64/255)^0.5 = 0.501, so the entry is 127. At i =
                            // lo the log is -infinity and the entry is 0.
                            convTable[i] = (uint)(((Math.Exp(Math.Log((i - loStretch) / lInt) / gamma)) * lInt) * mul);
                        }
                        else
                        {
                            // Linear ramp, truncated by the cast. With lo 1000, hi 3000 and i
                            // 2000: 1000 * 0.1275 = 127.5, stored as 127.
                            convTable[i] = (UInt32)((i - loStretch) * mul);
                        }
                        // Caps any entry that rounding pushed above the byte range.
                        if (convTable[i] > 255)
                        {
                            convTable[i] = 255;
                        }
                    }
            }
            // A new table makes the last drawn bitmap stale, so bmpValid stays false until
            // ConvToBitmap runs again.
            bmpValid = false;
        }
        /// <summary>
        /// Gamma value accessor
        /// </summary>
        public double Gamma
        {
            get
            {
                return gamma;
            }
            set
            {
                // Takes effect at the next CreateConvTable; 1.0 selects the linear branch, and
                // larger values lift the dark end.
                gamma = value;
            }
        }
        /// <summary>
        /// Reads a packed frame of 3 bytes per pixel, ordered blue, green, red, width*height*3
        /// bytes with no row padding; it is reached through the Format32ImageData setter. Planes
        /// are allocated at height*pitch but indexed by width, so pitch must equal width.
        /// </summary>
        private unsafe void ConvFromFormat32(IntPtr rawImage)
        {
            bmpValid = false;
            dataFormat = eDataFormat.Float;
            MaxIntensity = 255;
            IsColor = true;

            // Only missing planes are allocated; existing ones are reused, so their size must
            // still fit the current height and width.
            if (imageData == IntPtr.Zero)
            {
                imageData = System.Runtime.InteropServices.Marshal.AllocHGlobal(height * pitch * sizeof(Double));
            }
            if (imageDataRed == IntPtr.Zero)
            {
                imageDataRed = System.Runtime.InteropServices.Marshal.AllocHGlobal(height * pitch * sizeof(Double));
            }
            if (imageDataGreen == IntPtr.Zero)
            {
                imageDataGreen = System.Runtime.InteropServices.Marshal.AllocHGlobal(height * pitch * sizeof(Double));
            }
            if (imageDataBlue == IntPtr.Zero)
            {
                imageDataBlue = System.Runtime.InteropServices.Marshal.AllocHGlobal(height * pitch * sizeof(Double));
            }
            double* imageDataP = (double*)imageData.ToPointer();
            double* imageDataRedP = (double*)imageDataRed.ToPointer();
            double* imageDataGreenP = (double*)imageDataGreen.ToPointer();
            double* imageDataBlueP = (double*)imageDataBlue.ToPointer();
            byte* rawImageP = (byte*)rawImage.ToPointer();
            double intent;
            double Red;
            double Green;
            double Blue;

            for (int row = 0; row < height; row++)
            {
                int rowStart = row * width;
                // The source buffer is bottom-up: output row reads source row height-1-row, so
                // with height 480 output row 0 comes from source row 479. Each source pixel is 3
                // bytes.
                int srcRowStart = (height - 1 - row) * width;
                for (int col = 0; col < width; col++)
                {
                    // Byte offset of the source pixel. With width 640 and height 480, output row
                    // 0, column 2 reads source row 479 at (479*640 + 2) * 3 = 919686.
                    int raw = (srcRowStart + col)*3;
                    // A null source yields an all-zero frame in every plane instead of a failure.
                    if (rawImage != IntPtr.Zero)
                    {
                        // With bayer set, luminance takes one byte per pixel in a 2x2 pattern:
                        // byte 0 at even row and even column, byte 1 where exactly one of row and
                        // column is odd, and byte 2 at odd row and odd column. The colour planes
                        // still take all three bytes.
                        if (bayer == true)
                        {
                            if (row % 2 == 0)
                            {
                                if (col % 2 == 0)
                                {
                                    intent = rawImageP[raw];
                                }
                                else
                                {
                                    intent = rawImageP[raw + 1];
                                }
                            }
                            else
                            {
                                if (col % 2 == 0)
                                {
                                    intent = rawImageP[raw + 1];
                                }
                                else
                                {
                                    intent = rawImageP[raw + 2];
                                }
                            }
                        }
                        else
                        {
                            // Otherwise luminance is the fractional mean of the three bytes, so
                            // 10, 11 and 13 give 11.33.
                            intent = (rawImageP[raw] + rawImageP[raw + 1] + rawImageP[raw + 2]) / 3.0;
                        }
                        Blue = rawImageP[raw];
                        Green = rawImageP[raw + 1];
                        Red = rawImageP[raw + 2];
                    }
                    else
                    {
                        intent = 0;
                        Red = 0;
                        Green = 0;
                        Blue = 0;
                    }
                    imageDataP[rowStart + col] = intent;
                    imageDataRedP[rowStart + col] = Red;
                    imageDataGreenP[rowStart + col] = Green;
                    imageDataBlueP[rowStart + col] = Blue;
                }
            }
        }
        /// <summary>
        /// Direct to Bitmap from DSI image
        /// </summary>
        /// <param name="rawImage"></param>
        public unsafe void ConvFromDSI(IntPtr rawImageEven, IntPtr rawImageOdd, int rawWidth, int rawHeight, int hOffset, int vOffset, bool color)
        {
            bmpValid = false;
            dataFormat = eDataFormat.Float;
            MaxIntensity = 65535;
            isColor = color;

            // These buffers are sized height*width rather than height*pitch and are created only
            // if missing.
            if (imageData == IntPtr.Zero)
            {
                imageData = System.Runtime.InteropServices.Marshal.AllocHGlobal(height * width * sizeof(Double));
            }
            // A colour frame's samples go to the raw plane, to be demosaiced later by a Color*
            // math case. The red, green and blue planes are allocated but not written here, and
            // monochrome samples go straight to luminance.
            if (isColor)
            {
                if (imageDataRed == IntPtr.Zero)
                {
                    imageDataRed = System.Runtime.InteropServices.Marshal.AllocHGlobal(height * width * sizeof(Double));
                }
                if (imageDataGreen == IntPtr.Zero)
                {
                    imageDataGreen = System.Runtime.InteropServices.Marshal.AllocHGlobal(height * width * sizeof(Double));
                }
                if (imageDataBlue == IntPtr.Zero)
                {
                    imageDataBlue = System.Runtime.InteropServices.Marshal.AllocHGlobal(height * width * sizeof(Double));
                }
                if (imageDataRaw == IntPtr.Zero && isColor)
                {
                    imageDataRaw = System.Runtime.InteropServices.Marshal.AllocHGlobal(height * width * sizeof(Double));
                }
            }
            double* imageDataP = (double*)imageData.ToPointer();
            double* imageDataRawP = (double*)imageDataRaw.ToPointer();
            byte* rawImageEvenP = (byte*)rawImageEven.ToPointer();
            byte* rawImageOddP = (byte*)rawImageOdd.ToPointer();
            double val;

            for (int row = 0; row < height; row++)
            {
                int rowStart = row * width;
                // When an even-field buffer is given, each buffer holds every other row, so the
                // source row is halved. With vOffset 0, output rows 4 and 5 both read field row 2:
                // row 4 from the even buffer and row 5 from the odd one. Without it, the odd
                // buffer is read as holding every row.
                int srcRowStart = (((row + vOffset) / (rawImageEven != IntPtr.Zero ? 2 : 1)) * rawWidth);
                for (int col = 0; col < width; col++)
                {
                    // Each sample takes 2 bytes, so the byte offset is twice the sample index;
                    // hOffset shifts the crop right within a source row of rawWidth samples.
                    int raw = (srcRowStart + col + hOffset) * 2;
                    if (rawImageEven != IntPtr.Zero && ((vOffset + row) % 2) == 0)
                    {
                        // Big-endian 16-bit sample: the high byte comes first, so bytes 0x12, 0x34
                        // give 0x1234 = 4660.
                        val = rawImageEvenP[raw] * 256 + rawImageEvenP[raw + 1];
                    }
                    else
                    {
                        val = rawImageOddP[raw] * 256 + rawImageOddP[raw + 1];
                    }
                    if (isColor)
                    {
                        imageDataRawP[rowStart + col] = val;
                    }
                    else
                    {
                        imageDataP[rowStart + col] = val;
                    }
                }
            }
        }
        
        /// <summary>
        /// Create a normalized subarray of the whole array normalized.  This array type was created to conform to
        /// the design of the Feature Detection Library.
        /// </summary>
        /// <param name="ary"></param>
        /// <param name="aSide"></param>
        /// <param name="Xcent"></param>
        /// <param name="Ycent"></param>
        /// <param name="step"></param>
        public unsafe void SubArray(ref double[,] ary, int aSide, int Xcent, int Ycent, double step)
        {
            // lock(this) serialises this method with ConvToBitmap, which takes the same lock; the
            // math and load paths do not lock.
            lock (this)
            {
                double val;
                // Reads the field rather than the property, so nothing is allocated; with no
                // luminance buffer it returns and leaves ary untouched.
                double* imageDataP = (double*)imageData.ToPointer();
                if (imageDataP == null)
                {
                    return;
                }
                double max = 0, min = Double.PositiveInfinity;
                for (int y = 0; y < aSide; y++)
                {
                    for (int x = 0; x < aSide; x++)
                    {
                        // The window is aSide by aSide with aSide/2 rows and columns before the
                        // centre: aSide 5 at (100, 50) covers x 98..102 and y 48..52. Rows are
                        // stepped by width, and nothing checks bounds, so the window must lie
                        // inside the image.
                        val = imageDataP[(Ycent + y - aSide / 2) * width + (Xcent + x - aSide / 2)];
                        if (val > max)
                        {
                            max = val;
                        }
                        if (val < min)
                        {
                            min = val;
                        }
                    }
                }

                for (int y = 0; y < aSide; y++)
                {
                    for (int x = 0; x < aSide; x++)
                    {
                        val = imageDataP[(Ycent + y - aSide / 2) * width + (Xcent + x - aSide / 2)];
                        // Normalises to 0..1 with the window's own minimum and maximum; ary is
                        // indexed [x, y]. Samples equal to the minimum take the else branch, which
                        // also covers a flat window where max - min is 0. With min 100 and max
                        // 300, a value of 250 gives 0.75.
                        if (val > min)
                        {
                            ary[x, y] = (val - min) / (max - min);
                        }
                        else
                        {
                            ary[x, y] = 0;
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Convert Imaging data into displayable Bitmap
        /// </summary>
        /// <returns></returns>
        public unsafe void ConvToBitmap(ref Bitmap aBitmap)
        {
            int val;
            Double* bRed = null;
            Double* bGreen = null;
            Double* bBlue = null;
            Double* imageDataP;

            lock (this)
            {
                bRed = bGreen = bBlue = null;
                // Without a luminance buffer it returns before drawing, and bmpValid stays
                // unchanged.
                imageDataP = (Double*)this.imageData.ToPointer();
                if (imageDataP == null)
                {
                    return;
                }

                // Colour planes are read from the fields, so they must be allocated whenever
                // isColor is true.
                if (isColor)
                {
                    bRed = (double*)this.imageDataRed.ToPointer();
                    bGreen = (double*)this.imageDataGreen.ToPointer();
                    bBlue = (double*)this.imageDataBlue.ToPointer();
                }
                // The caller's bitmap is reused when its size matches. Otherwise it is disposed
                // and a new 24bpp bitmap is returned through the ref parameter, so callers must
                // not keep using the old reference.
                if ((aBitmap == null) || (aBitmap.Width != width) || (aBitmap.Height != Height))
                {
                    if (aBitmap != null)
                    {
                        aBitmap.Dispose();
                    }
                    aBitmap = new Bitmap(width, height, System.Drawing.Imaging.PixelFormat.Format24bppRgb);
                }
                // convTable must have been built before this call because its Length is read here.
                // It is rebuilt only when shorter than maxIntensity, while the TheBitmap getter
                // rebuilds it before every draw.
                if (convTable.Length < maxIntensity)
                {
                    CreateConvTable();
                }
                    
                BitmapData bitmapData;
                bitmapData = aBitmap.LockBits(new Rectangle(0, 0, width, height),
                    ImageLockMode.WriteOnly, PixelFormat.Format24bppRgb);
                IntPtr ptr = bitmapData.Scan0;
                byte* scan0 = (byte*)ptr.ToPointer();

                UInt32 Green;
                UInt32 grey;
                UInt32 Red;
                UInt32 Blue;
                // Cache this stuff for speed
                for (int row = 0; row < height; row++)
                {
                    // Source rows are stepped by pitch, destination rows by the bitmap stride.
                    int rowStart = row * pitch;
                    // Bitmap rows start every Stride bytes, which may be more than width*3.
                    byte* pixels = scan0 + row * bitmapData.Stride;
                    for (int x = 0; x < width; x++)
                    {
                        if (isColor)
                        {
                            // Each channel is truncated to int, clamped to 0..maxIntensity and
                            // mapped through the table. With maxIntensity 255, 300.7 becomes 255
                            // and -4 becomes 0.
                            val = (int)bRed[x + rowStart];
                            val = val < 0 ? 0 : val;
                            val = val > (int)maxIntensity ? (int)maxIntensity : val;
                            Red = convTable[val];
                            val = (int)bGreen[x + rowStart];
                            val = val < 0 ? 0 : val;
                            val = val > (int)maxIntensity ? (int)maxIntensity : val;
                            Green = convTable[val];
                            val = (int)bBlue[x + rowStart];
                            val = val < 0 ? 0 : val;
                            val = val > (int)maxIntensity ? (int)maxIntensity : val;
                            Blue = convTable[val];
                            // If any mapped channel reaches 255, the whole pixel is drawn white,
                            // so a sample clipped in one channel shows as white rather than a
                            // tinted colour.
                            if ((Blue >= 255) || (Green >= 255) || (Red >= 255))
                            {
                                pixels[x * 3] = 255;
                                pixels[x * 3 + 1] = 255;
                                pixels[x * 3 + 2] = 255;
                            }
                            else
                            {
                                // A 24bpp bitmap stores each pixel as blue, green, red in memory
                                // order.
                                pixels[x * 3] = (byte)Blue;
                                pixels[x * 3 + 1] = (byte)Green;
                                pixels[x * 3 + 2] = (byte)Red;
                            }
                        }
                        else
                        {
                            val = (int)imageDataP[x + rowStart];
                            val = val < 0 ? 0 : val;
                            val = val > (int)maxIntensity ? (int)maxIntensity : val;
                            grey = convTable[val];
                            // Monochrome pixels write the same mapped value into all three bytes.
                            pixels[x * 3] = pixels[x * 3 + 1] = pixels[x * 3 + 2] = (byte)grey;
                        }
                    }
                }
                aBitmap.UnlockBits(bitmapData);
            }
            // Marks the drawn bitmap as current. The loaders, math operations and CreateConvTable
            // set this back to false.
            bmpValid = true;
        }
        /// <summary>
        /// accessor for data format
        /// </summary>
        public eDataFormat DataFormat
        {
            get
            {
                return dataFormat;
            }
        }
        /// <summary>
        /// Direct to Bitmap from DSI image
        /// </summary>
        /// <param name="rawImage"></param>
        public unsafe void DirectToBitmap(IntPtr rawImage)
        {
            // Bitmap-only path: the frame goes straight into theBitmap, while the double planes
            // are left as they were and may not match the display.
            dataFormat = eDataFormat.Bitmap;
            isColor = true;
            maxIntensity = 255;

            if ((theBitmap == null) || (theBitmap.Width != width) || (theBitmap.Height != height))
            {
                if (theBitmap != null)
                    theBitmap.Dispose();
                theBitmap = new Bitmap(width, height, System.Drawing.Imaging.PixelFormat.Format24bppRgb);
            }
            BitmapData bitmapData;
            
            // The 24bpp bitmap is locked with a 32bpp format, so GDI+ provides a 4-byte-per-pixel
            // view and converts it back on UnlockBits. That lets each pixel be stored as one
            // UInt32.
            bitmapData = theBitmap.LockBits(new Rectangle(0, 0, width, height),
                ImageLockMode.WriteOnly, PixelFormat.Format32bppRgb);
            IntPtr ptr = bitmapData.Scan0;
            UInt32* pixels = (UInt32*)ptr.ToPointer();
            byte* rawDataP = (byte*)rawImage.ToPointer();

            for (int row = 0; row < height; row++)
            {
                // Destination rows are stepped by width in UInt32 units, which matches a 32bpp
                // stride of width*4. Source rows are read bottom-up, as in ConvFromFormat32.
                int rowStart = row * width;
                int srcRowStart = (height - 1 - row) * width;
                for (int x = 0; x < width; x++)
                {
                    int raw = (srcRowStart + x) * 3;

                    // Source bytes 0, 1 and 2 go to bits 0-7, 8-15 and 16-23, so bytes 0x10, 0x20,
                    // 0x30 become 0x302010 and the top byte stays 0.
                    pixels[rowStart + x] = (UInt32)(rawDataP[raw + 0] + ((rawDataP[raw + 1]) << 8) + ((rawDataP[raw + 2]) << 16));
                }
            }
            theBitmap.UnlockBits(bitmapData);
        } /* DirectToBitmap */
        /// <summary>
        /// File type for saving image
        /// </summary>

        public enum FileType
        {
            Jpeg,
            BMP,
            TIF,
            Gif,
            Png,
            Fits,
            Fits3P,
            FitsRaw,
            FitsInt,
        }
        /// <summary>
        /// Extension for file extension being saved
        /// </summary>
        /// <param name="ft"></param>
        /// <returns></returns>
        public static string FileTypeExt(FileType ft)
        {
            // All four FITS variants share the .fts extension; a value with no case returns an
            // empty string.
            switch (ft)
            {
                case ValvinexImage.FileType.BMP:
                    return ".bmp";
                case ValvinexImage.FileType.Fits:
                    return ".fts";
                case ValvinexImage.FileType.Fits3P:
                    return ".fts";
                case ValvinexImage.FileType.FitsRaw:
                    return ".fts";
                case ValvinexImage.FileType.Gif:
                    return ".gif";
                case ValvinexImage.FileType.Jpeg:
                    return ".jpg";
                case ValvinexImage.FileType.Png:
                    return ".png";
                case ValvinexImage.FileType.TIF:
                    return ".tif";
                case ValvinexImage.FileType.FitsInt:
                    return ".fts";
            }
            return "";
        }
        /// <summary>
        /// Text description of the image statistics and FITS header
        /// </summary>
        /// <returns></returns>
        public string header()
        {
            string ret = "";

            // Builds newline-separated text from three stats fields, then appends each stored FITS
            // card line by line when a header was loaded.
            ret += "Exposure:  " + theStats.Exposure + "\n";
            ret += "numStacked:  " + theStats.numStacked + "\n";
            ret += "Camera:  "  + theStats.camera + "\n";
            if (mHeaderCards != null)
            {
                ret += "\nFITS Header\n";
                foreach (string t in mHeaderCards)
                {
                    ret += t + "\n";
                }
            }
            return ret;
        }
        /// <summary>
        /// Save the display image in BMP, Jpeg, Tif, Gif, etc. format
        /// </summary>
        /// <param name="fileName"></param>
        /// <param name="type"></param>
        public int SaveToFile(string fileName, FileType type)
        {
            // Uses the image's current colour mode to choose between colour and luminance output.
            return SaveToFile(fileName, type, isColor);
        }
        /// <summary>
        /// Returns 0 on success. FITS cases pass the FITS status through, and the GDI+ cases return
        /// 0 after Save, or 1 for a missing TIFF encoder or an unknown type. The GDI+ cases save
        /// the display bitmap, so the current stretch and gamma are baked into the file.
        /// </summary>
        public int SaveToFile(string fileName, FileType type, bool color)
        {
            switch (type)
            {

                case FileType.Fits3P:
                {
                    // Writes one file holding the three colour planes as a cube, or luminance
                    // alone for monochrome. For colour it then also writes an L file of luminance,
                    // named with the same base-plus-letter rule.
                    int rtn = saveFitsImage(fileName, color, 0, Csfitsio.fitsBitpix.FLOAT_IMG);
                    if (color && rtn == 0)
                    {
                        return saveFitsRGBImage(fileName, Csfitsio.fitsBitpix.FLOAT_IMG, true);
                    }
                    return rtn;
                }
                case FileType.Fits:
                    {
                        // Writes separate R, G, B and L files for a colour image or a single file
                        // for monochrome; FitsInt does the same with 16-bit integers.
                        return saveFitsRGBImage(fileName, Csfitsio.fitsBitpix.FLOAT_IMG);
                    }

                case FileType.FitsInt:
                    {
                        return saveFitsRGBImage(fileName, Csfitsio.fitsBitpix.SHORT_IMG);
                    }
                case FileType.FitsRaw:
                {
                    // Writes the raw plane when one exists, otherwise falls back to a luminance
                    // file or a colour cube.
                    if (hasRaw())
                        {
                            return saveFitsImage(fileName, false, 4, Csfitsio.fitsBitpix.FLOAT_IMG);
                        }
                    return saveFitsImage(fileName, isColor, 0, Csfitsio.fitsBitpix.FLOAT_IMG);
                }

                case FileType.BMP:
                    // Reading TheBitmap rebuilds the table and redraws the bitmap before each
                    // save.
                    TheBitmap.Save(fileName, ImageFormat.Bmp);
                    break;
                case FileType.Jpeg:
                    TheBitmap.Save(fileName, ImageFormat.Jpeg);
                    break;
                case FileType.TIF:
                    ImageCodecInfo _imageEncoder = GetEncoderInfo("image/tiff");
                    if (_imageEncoder == null)
                    {
                        // The message box appears only when settings.RemoteOn is false. Either way
                        // the method returns 1 without writing.
                        if (settings.RemoteOn == false)
                        {
                            MessageBox.Show("Tiff Encoder Not Found", "File Save Error");
                        }
                        return 1;
                    }
                    System.Drawing.Imaging.Encoder Enc = System.Drawing.Imaging.Encoder.Compression;
                    EncoderParameters _Params = new EncoderParameters(1);
                    EncoderParameter p2 = new EncoderParameter(Enc, 6L);
                    _Params.Param[0] = p2;
                    TheBitmap.Save(fileName, _imageEncoder, _Params);
                    break;
                case FileType.Gif:
                    TheBitmap.Save(fileName, ImageFormat.Gif);
                    break;
                case FileType.Png:
                    TheBitmap.Save(fileName, ImageFormat.Png);
                    break;
                default:
                    return 1;
            }
            return 0;
        }
        /// <summary>
        /// get encoder info
        /// </summary>
        /// <param name="mimetype"></param>
        /// <returns></returns>
        private static ImageCodecInfo GetEncoderInfo(String mimetype)
        {
            int j;
            ImageCodecInfo[] encoders;

            // Linear search of the installed GDI+ encoders by exact MIME type; returns null when
            // none matches.
            encoders = ImageCodecInfo.GetImageEncoders();
            for (j = 0; j < encoders.Length; ++j)
            {
                if (encoders[j].MimeType == mimetype)
                {
                    return encoders[j];
                }
            }
            return null;
        }
        private int saveFitsRGBImage(string filename, Csfitsio.fitsBitpix bitPix)
        { return saveFitsRGBImage(filename, bitPix, false);  }
        /// <summary>
        /// With lum false a colour image is split into per-plane files. With lum true only the
        /// luminance file is written.
        /// </summary>
        private int saveFitsRGBImage(string filename, Csfitsio.fitsBitpix bitPix, bool lum)
        {
            int rtn = 0;

            string name = Path.GetFileNameWithoutExtension(filename);
            string dir = Path.GetDirectoryName(filename);
            string ext = Path.GetExtension(filename);

            // Scans back over a trailing run of digits and hyphens so the colour letter can go
            // before it. 'Orion-003' stops at 'n', giving base 'Orion', number '-003' and the file
            // 'OrionR-003.fts'. If the scan reaches index 0, as with 'M42-003', the whole name is
            // kept and the letter is appended, giving 'M42-003R.fts'.
            int i = name.Length;
            while (i > 0)
            {
                i--;
                if(char.IsDigit(name[i]) == false && name[i] != '-')
                {
                    break;
                }
            }
            if(i == 0)
            {
                i = name.Length - 1;
            }
            string number = name.Substring(i + 1);
            name = Path.Combine(dir, name.Substring(0, i + 1));

            // Colour images write R, G, B then L, stopping at the first nonzero status. Lum mode
            // writes only L, and monochrome writes the given filename unchanged.
            if (lum == false && isColor)
            {
                rtn = saveFitsImage(name + "R" + number + ext, true, 1, bitPix);
                if (rtn == 0)
                {
                    rtn = saveFitsImage(name + "G" + number + ext, true, 2, bitPix);
                }
                if (rtn == 0)
                {
                    rtn = saveFitsImage(name + "B" + number + ext, true, 3, bitPix);
                }
                if (rtn == 0)
                {
                    rtn = saveFitsImage(name + "L" + number + ext, false, 0, bitPix);
                }
            }
            else if (lum)
            {
                rtn = saveFitsImage(name + "L" + number + ext, false, 0, bitPix);
            }
            else
            {
                rtn = saveFitsImage(filename, false, 0, bitPix);
            }
            return rtn;
        }
        /// <summary>
        /// Save image in fits format
        /// </summary>
        /// <param name="fileName"></param>
        /// <returns></returns>
        private unsafe int saveFitsImage(string fileName, bool color, int plain, Csfitsio.fitsBitpix bitPix)
        {

            // The observation time is reset to now for a single frame, or when obsTime's year is
            // below the threshold, as with the year 1 of a default DateTime. For stacks it keeps
            // the value set by an earlier save.
            if (theStats.numStacked == 1 || obsTime.Year < 2000)
            {
                obsTime = DateTime.UtcNow;
            }
            // settings and fits are created on the first save and reused by later saves.
            if (settings == null)
            {
                settings = new UserSettings();
           }
            if (fits == null)
            {
                fits = new Csfitsio();
          }

            Double* imageDataP = (double*)this.imageData.ToPointer();
            Double* bRed = null;
            Double* bGreen = null;
            Double* bBlue = null;
            Double* imageDataRawP = null;
            if (color)
            {
                bRed = (double*)imageDataRed.ToPointer();
                bGreen = (double*)imageDataGreen.ToPointer();
                bBlue = (double*)imageDataBlue.ToPointer();
            }

            // plain selects the data. With color, 0 writes a three-plane cube, and 1..3 write one
            // colour plane each. 4 writes the raw plane when present. Without color, luminance is
            // written. Each save starts with a clean status, whatever an earlier one left.
            fits.ResetStat();
            fits.CallFitsCreateFile(fileName);
            if (color && plain == 0)
            {
                fits.CallFitsCreateImage(bitPix, width, height, true);
            }
            else
            {
                fits.CallFitsCreateImage(bitPix, width, height, false);
            }
            // EXPTIME is the total: 30 s per frame with 10 stacked frames is written as 300.
            double Exposure = (theStats.Exposure * theStats.numStacked);

            fits.CallFitsUpdateKey("EXPTIME", Exposure, "Total Exposure Time");
            fits.CallFitsUpdateKey("SNAPSHOT", theStats.numStacked, "Number of stacked images");
            fits.CallFitsUpdateKey("FOCALLEN", settings.FocalLeng, "Focal Length");
            fits.CallFitsUpdateKey("OBSERVER", settings.ObserverName, "Observer Name");
            fits.CallFitsUpdateKey("APTDIA", settings.TelescopeSize, "Aperture Diameter in mm");
            fits.CallFitsUpdateKey("TELESCOP", settings.TelescopeModel, "Telescope Model");
            if (theStats.mosaic != null && theStats.mosaic != "")
            {
                fits.CallFitsUpdateKey("MOSAIC", theStats.mosaic, "Mosaic Pattern");
            }
            // -99 is the IStats default and means no temperature, so the card is left out.
            if (theStats.temperature != -99)
            {
                fits.CallFitsUpdateKey("CCD-TEMP", theStats.temperature, "CCD temp in C");
            }
            if (settings.FilterName != "")
            {
                fits.CallFitsUpdateKey("FILTER", settings.FilterName, "Filter");
            }
            // Without an object name, the file path passed in is written as OBJECT.
            if (settings.ObjectName == "")
            {
                fits.CallFitsUpdateKey("OBJECT", fileName, "Name of object");
            }
            else
            {
                fits.CallFitsUpdateKey("OBJECT", settings.ObjectName, "Name of object");
            }
            if (theStats.camera != null)
            {
                fits.CallFitsUpdateKey("INSTRUME", theStats.camera, "Imager Model and Name");
            }
            if (settings.UserSetup != "")
            {
                fits.CallFitsUpdateKey("USERSETU", settings.UserSetup, "Additional user setup data");
            }
            // TIME-OBS and DATE-OBS are zero-padded hh:mm:ss and yyyy-mm-dd taken from obsTime.
            string obsTm = string.Format("{0}:{1}:{2}",
                obsTime.Hour.ToString("00"), obsTime.Minute.ToString("00"), obsTime.Second.ToString("00"));
            string obsD = string.Format("{0}-{1}-{2}",
                obsTime.Year.ToString("0000"), obsTime.Month.ToString("00"), obsTime.Day.ToString("00"));

            fits.CallFitsUpdateKey("TIME-OBS", obsTm, "UTC Time");
            fits.CallFitsUpdateKey("DATE-OBS", obsD, "UTC Date");
            // BACKGRND and RANGE store the display stretch rounded to integers: lo 812.4 and hi
            // 4000.6 give 812 and 3188.
            int backGround = (int)Math.Round(loStretch);
            int range = (int)Math.Round(hiStretch - loStretch);
            fits.CallFitsUpdateKey("BSCALE", 1.0, " ");
            // 16-bit files hold unsigned values, 0 to 65535, as FITS does: offset by 32768.
            fits.CallFitsUpdateKey("BZERO", bitPix == Csfitsio.fitsBitpix.SHORT_IMG ? 32768.0 : 0.0, " ");
            fits.CallFitsUpdateKey("BACKGRND", backGround, " ");
            fits.CallFitsUpdateKey("RANGE", range, " ");

            // Each plane is width*height doubles. The first element index is 1-based, so in a cube
            // green starts at 1+frameSize and blue at 1+2*frameSize.
            int frameSize = width * height;
            if (color && plain == 0)
            {
                fits.CallFitsWriteImg(Csfitsio.fitsDataType.TDOUBLE, 1, frameSize, bRed);
                fits.CallFitsWriteImg(Csfitsio.fitsDataType.TDOUBLE, 1 + frameSize, frameSize, bGreen);
                fits.CallFitsWriteImg(Csfitsio.fitsDataType.TDOUBLE, 1 + frameSize * 2, frameSize, bBlue);               
            }
            else
                if (plain == 4 && hasRaw())
            {
                imageDataRawP = (double*)imageDataRaw.ToPointer();
                fits.CallFitsWriteImg(Csfitsio.fitsDataType.TDOUBLE, 1, frameSize, imageDataRawP);
            }
                
                else if (!color)
                {
                    fits.CallFitsWriteImg(Csfitsio.fitsDataType.TDOUBLE, 1, frameSize, imageDataP);
                }
                else
                {
                    // A plane number other than 1 to 3 writes no pixel data on this branch.
                    switch (plain)
                    {
                        case 1:
                            fits.CallFitsWriteImg(Csfitsio.fitsDataType.TDOUBLE, 1, frameSize, bRed);
                            break;
                        case 2:
                            fits.CallFitsWriteImg(Csfitsio.fitsDataType.TDOUBLE, 1, frameSize, bGreen);
                            break;
                        case 3:
                            fits.CallFitsWriteImg(Csfitsio.fitsDataType.TDOUBLE, 1, frameSize, bBlue);
                            break;
                    }
                }
            fits.CallFitsCloseFile();

            // Returns the status gathered since ResetStat; 0 means every call succeeded.
            return fits.Stat;
        }

        private unsafe int loadFitsImage(string fileName)
        {
            int bitpix, naxis, naxis1, naxis2, naxis3;

            mHeaderCards = null;
            mErrorMessage = "";
            Double* bRed = null;
            Double* bGreen = null;
            Double* bBlue = null;

            // A fresh Csfitsio object is used for each load, separate from the fits field used for
            // saving.
            Csfitsio fits = new Csfitsio();

            // A -1 from the open call marks failure; the status goes back to Open, which sets
            // isValid to false.
            if(fits.CallFitsOpenFile(fileName,Csfitsio.ioMode.READONLY) == -1)
            {
                isValid = false;
                return fits.Stat;
            }
            fits.CallFitsGetImgParam(out bitpix, out naxis, out naxis1, out naxis2, out naxis3);

            if(fits.Stat != 0)
            {
                fits.CallFitsCloseFile();
                isValid = false;
                mErrorMessage = "Invalid FITS Header Parameters";
                width = pitch = height = 0;
                return fits.Stat;
            }
            // Rejects empty axes and any frame whose double buffer would exceed int.MaxValue
            // bytes. The product is computed as a long so it cannot wrap: 20000 x 20000 needs
            // 3.2e9 bytes and is refused.
            if (naxis1 <= 0 || naxis2 <= 0 || (long)naxis1 * naxis2 * sizeof(Double) > int.MaxValue)
            {
                fits.CallFitsCloseFile();
                isValid = false;
                mErrorMessage = "Invalid FITS Header Parameters";
                width = pitch = height = 0;
                return -1;
            }

            isValid = true;
            Double val;

            // A size change frees luminance and the colour planes, allocates new zeroed luminance
            // and sets pitch to naxis1. Stats are reset only on this path.
            if(width != naxis1 || height != naxis2)
            {
                width = pitch = naxis1;
                height = naxis2;
                if (imageData != IntPtr.Zero)
                {
                    System.Runtime.InteropServices.Marshal.FreeHGlobal(imageData);
                }
                theStats = new IStats();
                initImageData();
                if(imageDataRed != IntPtr.Zero)
                {
                    System.Runtime.InteropServices.Marshal.FreeHGlobal(imageDataRed);
                    System.Runtime.InteropServices.Marshal.FreeHGlobal(imageDataGreen);
                    System.Runtime.InteropServices.Marshal.FreeHGlobal(imageDataBlue);
                    imageDataRed = imageDataGreen = imageDataBlue = IntPtr.Zero;
                }
            }
            // The getter allocates luminance if it is still missing, for example after Load freed
            // everything without a size change.
            Double* imageDataP = (double*)ImageData.ToPointer();
            // Colour is assumed when naxis is 3 and naxis3 is at least 3; otherwise a single luminance
            // plane is read.
            if (naxis == 3 && naxis3 >= 3)
            {
                isColor = true;
                bRed = (double*)ImageDataRed.ToPointer();
                bGreen = (double*)ImageDataGreen.ToPointer();
                bBlue = (double*)ImageDataBlue.ToPointer();
            }
            else
            {
                isColor = false;
            }
            int frameSize = width * height;
            if (isColor)
            {
                fits.CallFitsReadImg(Csfitsio.fitsDataType.TDOUBLE, 1, frameSize, bRed);
                fits.CallFitsReadImg(Csfitsio.fitsDataType.TDOUBLE, 1 + frameSize, frameSize, bGreen);
                fits.CallFitsReadImg(Csfitsio.fitsDataType.TDOUBLE, 1 + frameSize * 2, frameSize, bBlue);
                // A fourth plane, when present, is read as luminance. With exactly three, math
                // Comb rebuilds luminance as the mean of R, G and B.
                if (naxis3 > 3)
                {
                    fits.CallFitsReadImg(Csfitsio.fitsDataType.TDOUBLE, 1 + frameSize*3, frameSize, imageDataP);
                }
                else
                {
                    math(mathType.Comb, 0);
                }
            }
            else
            {
                fits.CallFitsReadImg(Csfitsio.fitsDataType.TDOUBLE, 1, frameSize, imageDataP);
            }
            // Header cards are read before the file is closed, so cardFor and the coordinate
            // helpers work on this file's header.
            getFITSParameters(fits);
            fits.CallFitsCloseFile();
            // The stretch spans the luminance minimum to maximum over width*height values, so a
            // frame from 120 to 9000 first displays 120 as black and 9000 as white.
            hiStretch = loStretch = *imageDataP;
            for (int lp = 0; lp < width * height; lp++)
            {
                val = imageDataP[lp];
                if (val > hiStretch)
                {
                    hiStretch = val;
                }
                if (val < loStretch)
                {
                    loStretch = val;
                }
            }
            // maxIntensity is 65535 whatever the BITPIX, so the table covers 0..65535 and
            // ConvToBitmap clamps values outside that range.
            maxIntensity = 65535;
            return fits.Stat;
        }
        /// <summary>
        /// copy vector
        /// </summary>
        /// <param name="from"></param>
        /// <param name="to"></param>
        /// <param name="size"></param>
        private unsafe void copyFloat(float* from, Double* to, int size)
        {
            for (int i = 0; i < size; i++)
            {
                to[i] = from[i];
            }
        }
        /// <summary>
        /// calc type for calc
        /// </summary>
        public enum calcType
        {
            avg,
            sd
        }
        /// <summary>
        /// plain for plain type indentification
        /// </summary>
        public enum plainType
        {
            raw,
            luminance,
            red,
            green,
            blue
        }
        /// <summary>
        /// calculate the average or standard deviation of the non-negative values in a plain
        /// </summary>
        /// <param name="type"></param>
        /// <param name="plain"></param>
        /// <returns></returns>
        public unsafe double calc(calcType type, plainType plain)
        {
            Double* ptr = null;
            double val, avg, sum;
            int num;
            int y, x, t;

            // The raw and colour planes are read through their getters, which create zeroed
            // buffers when absent, so asking for a missing plane returns 0.
            switch (plain)
            {
                case plainType.raw:
                    ptr = (double*)ImageDataRaw.ToPointer();
                    break;
                case plainType.luminance:
                    ptr = (double*)ImageData.ToPointer();
                    break;
                case plainType.red:
                    ptr = (double*)ImageDataRed.ToPointer();
                    break;
                case plainType.green:
                    ptr = (double*)ImageDataGreen.ToPointer();
                    break;
                case plainType.blue:
                    ptr = (double*)ImageDataBlue.ToPointer();
                    break;
                default:
                    return double.NaN;
            }
            avg = 0;
            num = 0;
            sum = 0;
            // The standard deviation needs the mean first, from a recursive call; a mean of
            // exactly 0 returns 0 without the second pass.
            if (type == calcType.sd)
            {
                avg = calc(calcType.avg, plain);
                if (avg == 0)
                {
                    return 0;
                }
            }
            for (y = 0; y < height; y++)
            {
                // Rows are stepped by pitch.
                t = y * pitch;
                for (x = 0; x < width; x++)
                {
                    switch (type)
                    {
                        case calcType.avg:
                            val = ptr[x + t];
                            // Negative samples are skipped in both passes, affecting neither count
                            // nor sum: 4, -2 and 8 give a mean of 6.
                            if (val >= 0)
                            {
                                num++;
                                avg += val;
                            }
                            break;
                        case calcType.sd:
                            val = ptr[x + t];
                            if (val >= 0)
                            {
                                // Population form, divided by the count rather than count-1: 4 and
                                // 8 with mean 6 give sqrt((4+4)/2) = 2.
                                sum += Math.Pow(ptr[x + t] - avg, 2);
                                num++;
                            }
                            break;

                    }
                }
            }
            switch (type)
            {
                case calcType.avg:
                    if (num != 0)
                    {
                        avg /= num;
                    }
                    else
                    {
                        avg = 0.0;
                    }
                    return avg;
                case calcType.sd:
                    if (num != 0)
                    {
                        sum = Math.Sqrt(sum / num);
                    }
                    else
                    {
                        sum = 0.0;
                    }
                    return sum;

            }
            return Double.NaN;
        }
        /// <summary>
        /// image math implements image mathmatical functions, Add, Sub, Mul, Div, and Copy
        /// which copies the second image to the first.
        /// 10/14/2010: added X, Y offsets
        /// </summary>
        /// <param name="type"></param>
        /// <param name="mI1"></param>
        public void math(mathType type, ValvinexImage mI1, int xOffset, int yOffset)
        {
            // No horizontal scale is applied; HScale 0 leaves invHScale at 0.
            math(type, mI1, xOffset, yOffset, false, 0);
        }
        /// <summary>
        /// image math with raw support
        /// </summary>
        /// <param name="type"></param>
        /// <param name="mI1"></param>
        /// <param name="xOffset"></param>
        /// <param name="yOffset"></param>
        /// <param name="raw"></param>
        public void math(mathType type, ValvinexImage mI1, int xOffset, int yOffset, bool raw)
        {
            math(type, mI1, xOffset, yOffset, raw, 0);
        }
        /// <summary>
        /// image math with raw support
        /// </summary>
        /// <param name="type"></param>
        /// <param name="mI1"></param>
        /// <param name="xOffset"></param>
        /// <param name="yOffset"></param>
        /// <param name="raw"></param>
        public unsafe void math(mathType type, ValvinexImage mI1, int xOffset, int yOffset, bool raw, double HScale)
        {
            Double* imageDataPRed = null;
            Double* imageDataPGreen = null;
            Double* imageDataPBlue = null;
            Double* m1DataPRed = null;
            Double* m1DataPGreen = null;
            Double* m1DataPBlue = null;
            Double* imageDataRawP = null;
            Double* m1DataRawP = null;

            // For HorzScale, source column i lands at destination column floor(i/HScale), so
            // HScale below 1 widens the row; invHScale is the total weight each source pixel
            // spreads.
            double invHScale = 0;
            if (HScale != 0)
            {
                invHScale = 1 / HScale;
            }
            // This image must have luminance before pointers are taken.
            if (imageData == IntPtr.Zero)
            {
                initImageData();
            }
            // Raw handling is on when this image has a raw plane, or when the other image has one
            // and the operation reads it; in that case this image's raw plane is created zeroed.
            // For the other image, reading ImageDataRaw through the getter creates a zeroed plane
            // if it has none. SubDark and HorzScale never read the other image's raw plane.
            if (hasRaw() || (mI1.hasRaw() && type != mathType.HorzScale && type != ValvinexImage.mathType.SubDark))
            {
                imageDataRawP = (double*)ImageDataRaw.ToPointer();
                if (type != mathType.HorzScale && type != ValvinexImage.mathType.SubDark)
                {
                    m1DataRawP = (double*)mI1.ImageDataRaw.ToPointer();
                }
            }
            int darkMin = 0;
            if(type == ValvinexImage.mathType.SubDark)
            {
                // For SubDark, darkMin is taken as the MinMonoTableValue of a Histogram run over
                // the dark frame; it is the floor in the hot-pixel ratio.
                Histogram hist = new Histogram();
                hist.InitProcess();
                hist.ProcessImage(ref mI1, null);
                darkMin = hist.MinMonoTableValue;
            }
            // If either image is colour and this one has no colour planes, they are created zeroed
            // and this image becomes colour.
            if (IsColor || mI1.IsColor)
            {
                if (imageDataRed == IntPtr.Zero)
                {
                    IsColor = true;
                    initImageDataColor();
                }
            }

            if (IsColor)
            {
                imageDataPRed = (double*)imageDataRed.ToPointer();
                imageDataPGreen = (double*)imageDataGreen.ToPointer();
                imageDataPBlue = (double*)imageDataBlue.ToPointer();
            }
            // The other image's colour planes are read from its fields, so they must exist
            // whenever its IsColor is true.
            if (mI1.IsColor)
            {
                m1DataPRed = (double*)mI1.imageDataRed.ToPointer();
                m1DataPGreen = (double*)mI1.imageDataGreen.ToPointer();
                m1DataPBlue = (double*)mI1.imageDataBlue.ToPointer();
            }
            Double* imageDataP = (double*)ImageData.ToPointer();
            Double* m1DataP = (double*)mI1.ImageData.ToPointer();
            Double* mI1ImageWeightDataP = null;

            if (type == mathType.HorzScale)
            {
                mI1ImageWeightDataP = (double*)mI1.ImageDataWei.ToPointer();
            }


            int i, j;
            int jBeg,jEnd,iBeg,iEnd;
            // The offsets set the overlap window. A positive yOffset skips the first yOffset
            // destination rows and a negative one drops the last rows. With width 100 and xOffset
            // 3, destination columns 3..99 take source columns 0..96.
            if (yOffset >= 0)
            {
                jBeg = yOffset;
                jEnd = height;
            }
            else
            {
                jBeg = 0;
                jEnd = height + yOffset;
            }
            if (xOffset >= 0)
            {
                iBeg = xOffset;
                iEnd = width;
            }
            else
            {
                iBeg = 0;
                iEnd = width + xOffset;
            }
            double lastVal = 0;
            // Only Add limits itself to the overlap window; the other image-to-image cases read
            // the source at (i - xOffset, j - yOffset) for every pixel.
            for (j = 0; j < height; j++)
            {
                // row1 steps this image by pitch. Source reads step by this image's width, and
                // row2, used only by HorzScale, steps the other image by its own width.
                int row1 = j * pitch;
                int row2 = j * mI1.Width;
                // lastVal restarts at 0 on every row, so the SubDark test never carries across a
                // row boundary.
                lastVal = 0;
                for (i = 0; i < width; i++)
                {
                    switch (type)
                    {
                        case mathType.Add:
                            if (i >= iBeg && i < iEnd && j >= jBeg && j < jEnd)
                            {
                                // Inside the window, the aligned source pixel is added to
                                // luminance, to the colour planes when both images are colour and
                                // to raw when present.
                                imageDataP[i + row1] += m1DataP[i - xOffset + (j - yOffset) * width];
                                if (mI1.IsColor && IsColor)
                                {
                                    imageDataPRed[i + row1] += m1DataPRed[i - xOffset + (j - yOffset) * width];
                                    imageDataPGreen[i + row1] += m1DataPGreen[i - xOffset + (j - yOffset) * width];
                                    imageDataPBlue[i + row1] += m1DataPBlue[i - xOffset + (j - yOffset) * width];
                                }
                                if(hasRaw())
                                {
                                    imageDataRawP[i + row1] += m1DataRawP[i - xOffset + (j - yOffset) * width];
                                }
                            }
                            else
                            {
                                // Outside the overlap no source data arrives; instead the pixel is
                                // raised by its own value over numStacked, so 1200 with 4 stacked
                                // becomes 1500.
                                imageDataP[i + row1] += imageDataP[i + row1] / theStats.numStacked;
                                if (mI1.IsColor && IsColor)
                                {
                                    imageDataPRed[i + row1] += imageDataPRed[i + row1] / theStats.numStacked;
                                    imageDataPGreen[i + row1] += imageDataPGreen[i + row1] / theStats.numStacked;
                                    imageDataPBlue[i + row1] += imageDataPBlue[i + row1] / theStats.numStacked;
                                }
                                if (hasRaw())
                                {
                                    imageDataRawP[i + row1] += imageDataRawP[i + row1] / theStats.numStacked;
                                }
                            }
                            break;
                        case mathType.SubDark:
                        {
                            double thisVal = m1DataP[i - xOffset + (j - yOffset) * width];
                            // Hot-pixel test on the dark frame along a row. A dark sample is
                            // subtracted when there is no accepted predecessor (lastVal 0), when
                            // it does not rise, or when its rise over lastVal is under half of its
                            // height above darkMin. Example with darkMin 100 and lastVal 200: a
                            // dark of 260 gives 60/160 = 0.375 and is subtracted. A dark of 500
                            // gives 300/400 = 0.75, and the pixel is replaced from a neighbour
                            // instead.
                            if(lastVal == 0 || (thisVal <= lastVal) || (thisVal-lastVal)/(thisVal-darkMin) < 0.5)
                            {
                                if (hasRaw())
                                {
                                        // With a raw plane the dark is subtracted from raw only,
                                        // and lastVal becomes the previous dark sample in the row,
                                        // or 0 in columns 0 and 1.
                                        imageDataRawP[i + row1] -= thisVal;
                                        if(i>1)
                                        {
                                             lastVal = m1DataP[i - 1 - xOffset + (j - yOffset) * width];
                                        }
                                        else
                                        {
                                            lastVal = 0;
                                        }
                                }
                                else if (mI1.IsColor && IsColor)
                                {
                                        imageDataPRed[i + row1] -= m1DataPRed[i - xOffset + (j - yOffset) * width];
                                        imageDataPGreen[i + row1] -= m1DataPGreen[i - xOffset + (j - yOffset) * width];
                                        imageDataPBlue[i + row1] -= m1DataPBlue[i - xOffset + (j - yOffset) * width];
                                        imageDataP[i + row1] -= m1DataP[i - xOffset + (j - yOffset) * width];
                                        lastVal = thisVal ;
                                }
                                else
                                {
                                        imageDataP[i + row1] -= thisVal;
                                        lastVal = thisVal;
                                }
                            }
                            else
                            {
                                // A rejected dark sample is replaced: raw copies from two columns
                                // left, keeping the same mosaic colour, and the other planes copy
                                // from one column left. Near the left edge the value is built from
                                // a pixel to the right minus its dark instead.
                                if (hasRaw())
                                {
                                    if(i > 2)
                                    {
                                        imageDataRawP[i + row1] = imageDataRawP[i - 2 + row1];
                                    }
                                    else
                                    {
                                        imageDataRawP[i + row1] = imageDataRawP[i+2 + row1]-m1DataP[i+2+row1];
                                    }
                                }
                                else if (mI1.IsColor && IsColor)
                                {
                                    if(i > 2)
                                    {
                                        imageDataPRed[i + row1] = imageDataPRed[i-1 + row1];
                                        imageDataPGreen[i + row1] = imageDataPGreen[i-1 + row1];
                                        imageDataPBlue[i + row1] = imageDataPBlue[i-1 + row1];
                                        imageDataP[i + row1] = imageDataP[i-1 + row1];
                                    }
                                    else
                                    {
                                        imageDataPRed[i + row1] = imageDataPRed[i + 1 + row1]-m1DataPRed[i+1+row1];
                                        imageDataPGreen[i + row1] = imageDataPGreen[i + 1 + row1]-m1DataPGreen[i+1+row1];
                                        imageDataPBlue[i + row1] = imageDataPBlue[i + 1 + row1]-m1DataPBlue[i+1+row1];
                                        imageDataP[i + row1] = imageDataP[i + 1 + row1]-m1DataP[i+1+row1];
                                    }
                                }
                                else
                                {
                                    if(i > 1)
                                    {
                                        imageDataP[i + row1] = imageDataP[i - 1 + row1];
                                    }
                                    else
                                    {
                                        imageDataP[i + row1] = imageDataP[i + 1 + row1]-m1DataP[i+1+row1];
                                    }
                                 }
                                // After a rejection lastVal is 0, so the next dark sample is
                                // subtracted without the ratio test.
                                lastVal = 0;
                            }
                            break;

                        }
                        case mathType.Sub:
                            imageDataP[i + row1] -= m1DataP[i - xOffset + (j - yOffset) * width];
                            if (mI1.IsColor && IsColor)
                            {
                                imageDataPRed[i + row1] -= m1DataPRed[i - xOffset + (j - yOffset) * width];
                                imageDataPGreen[i + row1] -= m1DataPGreen[i - xOffset + (j - yOffset) * width];
                                imageDataPBlue[i + row1] -= m1DataPBlue[i - xOffset + (j - yOffset) * width];
                            }
                            if(hasRaw())
                            {
                                imageDataRawP[i + row1] -= m1DataRawP[i - xOffset + (j - yOffset) * width];
                            }
                            break;
                        case mathType.Mul:
                            imageDataP[i + row1] *= m1DataP[i - xOffset + (j - yOffset) * width];
                            if (mI1.IsColor && IsColor)
                            {
                                imageDataPRed[i + row1] *= m1DataPRed[i - xOffset + (j - yOffset) * width];
                                imageDataPGreen[i + row1] *= m1DataPGreen[i - xOffset + (j - yOffset) * width];
                                imageDataPBlue[i + row1] *= m1DataPBlue[i - xOffset + (j - yOffset) * width];
                            }
                            if(hasRaw())
                            {
                                imageDataRawP[i + row1] *= m1DataRawP[i - xOffset + (j - yOffset) * width];
                            }
                            break;
                        case mathType.Div:
                            // Dividing by a zero source sample follows IEEE rules and gives
                            // infinity or NaN in the double planes.
                            imageDataP[i + row1] /= m1DataP[i - xOffset + (j - yOffset) * width];
                            if (mI1.IsColor && IsColor)
                            {
                                imageDataPRed[i + row1] /= m1DataPRed[i - xOffset + (j - yOffset) * width];
                                imageDataPGreen[i + row1] /= m1DataPGreen[i - xOffset + (j - yOffset) * width];
                                imageDataPBlue[i + row1] /= m1DataPBlue[i - xOffset + (j - yOffset) * width];
                            }
                            if(hasRaw())
                            {
                                imageDataRawP[i + row1] /= m1DataRawP[i - xOffset + (j - yOffset) * width];
                            }
                            break;
                        case mathType.Copy:
                            imageDataP[i + row1] = m1DataP[i - xOffset + (j - yOffset) * width];
                            if (mI1.IsColor && IsColor)
                            {
                                imageDataPRed[i + row1] = m1DataPRed[i - xOffset + (j - yOffset) * width];
                                imageDataPGreen[i + row1] = m1DataPGreen[i - xOffset + (j - yOffset) * width];
                                imageDataPBlue[i + row1] = m1DataPBlue[i - xOffset + (j - yOffset) * width];
                            }
                            if(hasRaw())
                            {
                                imageDataRawP[i + row1] = m1DataRawP[i - xOffset + (j - yOffset) * width];
                            }
                            break;
                        // HorzScale reads this image and accumulates into the other image's
                        // planes; this image itself is left unchanged.
                        case mathType.HorzScale:
                            {
                                double offs = i / HScale;
                                int c = (int)(offs);
                                double scaleVal = invHScale;
                                double scaleRem = 1 - (offs - Math.Floor(offs));
                                // Each source pixel is spread over destination columns starting at
                                // floor(i/HScale). The first share is weighted by 1 minus the
                                // fractional position, and later shares by what remains of
                                // invHScale, capped at 1. With HScale 0.5 the budget is 2, so
                                // source column 1 adds its full value to destination columns 2 and
                                // 3.
                                while (c < mI1.Width)
                                {
                                    // The destination accumulates, so whatever the other image
                                    // already holds in a column is added to.
                                    if (m1DataP[row2 + c] == 0)
                                    {
                                        m1DataP[row2 + c] = imageDataP[i + row1] * scaleRem;
                                        if (mI1.IsColor && IsColor)
                                        {
                                            m1DataPRed[row2 + c] = imageDataPRed[i + row1] * scaleRem;
                                            m1DataPGreen[row2 + c] = imageDataPGreen[i + row1] * scaleRem;
                                            m1DataPBlue[row2 + c] = imageDataPBlue[i + row1] * scaleRem;
                                        }
                                    }
                                    else
                                    {
                                        m1DataP[row2 + c] += (scaleRem * imageDataP[i + row1]);
                                        if (mI1.IsColor && IsColor)
                                        {
                                            m1DataPRed[row2 + c] += (scaleRem * imageDataPRed[i + row1]);
                                            m1DataPGreen[row2 + c] += (scaleRem * imageDataPGreen[i + row1]);
                                            m1DataPBlue[row2 + c] += (scaleRem * imageDataPBlue[i + row1]);
                                        }
                                    }
                                    c++;
                                    scaleVal -= scaleRem;
                                    scaleRem = scaleVal;
                                    if (scaleRem > 1)
                                    {
                                        scaleRem = 1;
                                    }
                                    if (scaleVal <= 0)
                                    {
                                        break;
                                    }
                                }
                            }
                            break;
                    }
                }
            }
            // Copy restarts the combined-image count and takes the source's intensity range; every
            // other operation counts one more combined image.
            if (type == mathType.Copy)
            {
                combImageCnt = 1;
                maxIntensity = mI1.MaxIntensity;
            }
            else
            {
                combImageCnt++;
            }
            bmpValid = false;
        }
        /// <summary>
        /// initializes the intensity data
        /// </summary>
        private unsafe void initImageDataRaw()
        {
            // Marshal.AllocHGlobal does not clear memory, so the loop zeroes the raw plane; a new
            // plane then adds nothing to sums.
            imageDataRaw = System.Runtime.InteropServices.Marshal.AllocHGlobal(height * pitch * sizeof(Double));
            Double* imageDataP = (double*)imageDataRaw.ToPointer();

            int x;
            for (x = 0; x < height * pitch; x++)
            {
                imageDataP[x] = 0.0;
            }
        }

        /// <summary>
        /// initializes the intensity data
        /// </summary>
        private unsafe void initImageData()
        {
            // Luminance is allocated at height*pitch doubles and zeroed, because HGlobal memory
            // starts with arbitrary contents.
            imageData = System.Runtime.InteropServices.Marshal.AllocHGlobal(height * pitch * sizeof(Double));
            Double* imageDataP = (double*)imageData.ToPointer();

            int x;
            for (x = 0; x < height * pitch; x++)
            {
                imageDataP[x] = 0.0;
            }
        }
        /// <summary>
        /// initializes the intensity data
        /// </summary>
        private unsafe void initImageDataWei()
        {
            // The weight plane is zeroed like the others; from then on the scalar math overload
            // updates it.
            imageDataWei = System.Runtime.InteropServices.Marshal.AllocHGlobal(height * pitch * sizeof(Double));
            Double* imageDataP = (double*)imageDataWei.ToPointer();

            int x;
            for (x = 0; x < height * pitch; x++)
            {
                imageDataP[x] = 0.0;
            }
        }
        /// <summary>
        /// initializes the intensity data for color images
        /// </summary>
        private unsafe void initImageDataColor()
        {
            // All three colour planes are allocated together at height*pitch and zeroed in one
            // pass. The pointers already stored in these fields are overwritten without being
            // freed.
            imageDataRed = System.Runtime.InteropServices.Marshal.AllocHGlobal(height * pitch * sizeof(Double));
            imageDataGreen = System.Runtime.InteropServices.Marshal.AllocHGlobal(height * pitch * sizeof(Double));
            imageDataBlue = System.Runtime.InteropServices.Marshal.AllocHGlobal(height * pitch * sizeof(Double));
            Double* imageDataPRed = (double*)imageDataRed.ToPointer();
            Double* imageDataPGreen = (double*)imageDataGreen.ToPointer();
            Double* imageDataPBlue = (double*)imageDataBlue.ToPointer();
            int x;
            for (x = 0; x < height * pitch; x++)
            {
                imageDataPRed[x] = 0.0;
                imageDataPGreen[x] = 0.0;
                imageDataPBlue[x] = 0.0;
            }
        }

        /// <summary>
        /// image math with double argument
        /// </summary>
        /// <param name="type"></param>
        /// <param name="X"></param>
        public void math(mathType type, double X)
        {
            math(type, X, false);
        }
        /// <summary>
        /// Applies a constant or a per-pixel conversion to every plane present. Comb and the three
        /// demosaic cases ignore X, and the demosaic cases need a raw plane.
        /// </summary>
        public unsafe void math(mathType type, double X, bool raw)
        {
            double *imageDataPRed = null;
            double *imageDataPGreen = null;
            double *imageDataPBlue = null;
            double* imageDataRawP = null;
            double redAvg = 0;
            double greenAvg = 0;
            double blueAvg = 0;
            double colorBalCount = 0;
            double *UP = null;
            double *VP = null;

            // The 3x3 neighbour offsets are fixed from Width on the first call and never rebuilt.
            // They step rows by width, and weightedSum reuses them.
            if (adjPix == null)
            {
                adjPix = new int[] { -(Width+1), -(Width), -(Width-1), -1, 0, 1, (Width-1), (Width), (Width+1) };
            }


            if (imageData == IntPtr.Zero)
            {
                initImageData();
            }
            if (IsColor && imageDataRed == IntPtr.Zero)
            {
                initImageDataColor();
            }
     
            double* imageDataP = (double*)ImageData.ToPointer();
            if (IsColor == true)
            {
                imageDataPRed = (double*)imageDataRed.ToPointer();
                imageDataPGreen = (double*)imageDataGreen.ToPointer();
                imageDataPBlue = (double*)imageDataBlue.ToPointer();
                if (type == mathType.ColorNTSC)
                {
                    // U and V planes are created together on the first ColorNTSC call of a colour
                    // image and kept for later calls.
                    if(UData == IntPtr.Zero)
                    {
                        UData = System.Runtime.InteropServices.Marshal.AllocHGlobal(height * pitch * sizeof(Double));
                        VData = System.Runtime.InteropServices.Marshal.AllocHGlobal(height * pitch * sizeof(Double));
                    }
                    UP = (double*)UData.ToPointer();
                    VP = (double*)VData.ToPointer();
                }
            }
            // The raw plane is not created here; the demosaic cases read imageDataRawP, so it must
            // already exist.
            if (hasRaw())
            {
                imageDataRawP = (double*)ImageDataRaw.ToPointer();
            }
            else if(raw == true)
            {
                raw = false;
            }

            bool hasWeight = false;
            Double* imageDataWeiP = null;
            // The weight plane takes part in the arithmetic only if it was already allocated.
            if(imageDataWei != IntPtr.Zero)
            {
                imageDataWeiP = (double*)imageDataWei.ToPointer();
                hasWeight = true;
            }
            else
            {
                hasWeight = false;
            }
            
            // tot bounds neighbour indices: a neighbour is used when it falls anywhere inside the
            // height*width buffer.
            int tot = height * width;
            // Cache this stuff for speed
            for (int j = 0; j < height; j++)
            {
                int row = j * pitch;
                for (int i = 0; i < width; i++)
                {
                    switch (type)
                    {
                        case mathType.Add:
                            // Constant arithmetic applies to luminance, to the colour planes in
                            // colour mode, and to raw and weight when present: Add 10 to a 90
                            // gives 100 in every plane.
                            imageDataP[i + row] += X;
                            if (IsColor)
                            {
                                imageDataPRed[i + row] += X;
                                imageDataPGreen[i + row] += X;
                                imageDataPBlue[i + row] += X;
                            }
                            if(hasRaw())
                            {
                                imageDataRawP[i + row] += X;
                            }
                            if (hasWeight)
                            {
                                imageDataWeiP[i + row] += X;
                            }
                            break;
                        case mathType.Sub:
                            imageDataP[i + row] -= X;
                            if (IsColor)
                            {
                                imageDataPRed[i + row] -= X;
                                imageDataPGreen[i + row] -= X;
                                imageDataPBlue[i + row] -= X;
                            }
                            if(hasRaw())
                            {
                                imageDataRawP[i + row] -= X;
                            }
                            if (hasWeight)
                            {
                                imageDataWeiP[i + row] -= X;
                            }
                            break;
                        case mathType.Mul:
                            imageDataP[i + row] *= X;
                            if (IsColor)
                            {
                                imageDataPRed[i + row] *= X;
                                imageDataPGreen[i + row] *= X;
                                imageDataPBlue[i + row] *= X;
                            }
                            if(hasRaw())
                            {
                                imageDataRawP[i + row] *= X;
                            }
                            if (hasWeight)
                            {
                                imageDataWeiP[i + row] *= X;
                            }
                            break;
                        case mathType.Div:
                            // Div by 0 gives infinity or NaN in every plane it touches.
                            imageDataP[i + row] /= X;
                            if (IsColor)
                            {
                                imageDataPRed[i + row] /= X;
                                imageDataPGreen[i + row] /= X;
                                imageDataPBlue[i + row] /= X;
                            }
                            if (hasRaw())
                            {
                                imageDataRawP[i + row] /= X;
                            }
                            if (hasWeight)
                            {
                                imageDataWeiP[i + row] /= X;
                            }
                            break;
                        case mathType.Copy:
                            imageDataP[i + row] = X;
                            if (IsColor)
                            {
                                imageDataPRed[i + row] = X;
                                imageDataPGreen[i + row] = X;
                                imageDataPBlue[i + row] = X;
                            }
                            if(hasRaw())
                            {
                                imageDataRawP[i + row] = X;
                            }
                            if (hasWeight)
                            {
                                imageDataWeiP[i + row] = X;
                            }
                            break;
                        case mathType.Comb:
                            if (IsColor)
                            {
                                // Comb rewrites only luminance; for a monochrome image it changes
                                // nothing.
                                imageDataP[i + row] = (imageDataPRed[i + row] + imageDataPGreen[i + row] + imageDataPBlue[i + row]) / 3.0;
                            }
                            break;
                        case mathType.ColorHoot:
                        {

                            int pos, col, row2, ii, dest;
                            double cy, ye, g, mg;

                            // col and row2 pick the pattern phase for pixColPos; pixel (0,0) uses
                            // row2 2 and col 1, whose centre sample is yellow.
                            pos = i + row;
                            col = (i+1)%2;
                            row2 = (j+2)%4;
                            cy = 0;
                            ye = 0;
                            mg = 0;
                            g = 0;
                            int ncy, nye, ng, nmg;
                            ncy = nye = ng = nmg = 0;

                            // Totals raw samples of each of the four colours over the 3x3 window.
                            // Neighbours outside the buffer are skipped by the tot test, and in
                            // the first and last columns the three offsets that would wrap into
                            // the next row are skipped.
                            for(ii = 0; ii < 9;ii++)
                            {
                                dest = pos + adjPix[ii];
                                if(dest >= 0 && dest < tot)
                                {
                                    if(i==0)
                                    {
                                        switch(ii)
                                        {
                                            case 0:continue;
                                            case 3:continue;
                                            case 6:continue;
                                        }
                                    }
                                    if(i==width-1)
                                    {
                                        switch(ii)
                                        {
                                            case 2:continue;
                                            case 5:continue;
                                            case 8:continue;
                                        }
                                    }
                                    switch (pixColPos[row2,col,ii])
                                    {
                                        case pixCol.Cy:
                                            cy += imageDataRawP[dest];
                                            ncy++;
                                            break;
                                        case pixCol.G:
                                            g += imageDataRawP[dest];
                                            ng++;
                                            break;
                                        case pixCol.Mg:
                                            mg += imageDataRawP[dest];
                                            nmg++;
                                            break;
                                        case pixCol.Ye:
                                            ye += imageDataRawP[dest];
                                            nye++;
                                            break;
                                    }
                                }
                            }
                            cy /= ncy;
                            g /= ng;
                            mg /= nmg;
                            ye /= nye;

                            // With sum = mg+ye+g+cy, red is (sum - 2cy)/2, blue is (sum - 2ye)/2
                            // and green is 1.5 times the green mean. Cy 100, ye 120, g 80 and mg
                            // 60 give sum 360, red 80, blue 60 and green 120.
                            double sum = (mg + ye + g + cy);
                            // While balance is measured, the planes are written unscaled and their
                            // totals gathered for new ratios; otherwise red and blue are divided
                            // by the stored ratios.
                            if(colorBalNextImage)
                            {
                                redAvg += imageDataPRed[pos] = (sum - 2.0 * cy) / 2.0;
                                greenAvg += imageDataPGreen[pos] = (1.5 * g);
                                blueAvg += imageDataPBlue[pos] = (sum - 2.0 * ye) / 2.0;
                                imageDataP[pos] = ((imageDataPRed[pos] + imageDataPGreen[pos] + imageDataPBlue[pos]) / 3.0);
                                colorBalCount+=1.0;
                            }
                            else
                            {
                                imageDataPRed[pos] = ((sum - 2.0 * cy) / 2.0) / redGreenScl;
                                imageDataPGreen[pos] = (1.5 * g);
                                imageDataPBlue[pos] = ((sum - 2.0 * ye) / 2.0) / blueGreenScl;
                                imageDataP[pos] = ((imageDataPRed[pos] + imageDataPGreen[pos] + imageDataPBlue[pos]) / 3.0);
                            }
                            break;
                        }
                        case mathType.ColorRGB:
                        {
                            int pos, col, row2, ii, dest;
                            double rVal = 0;
                            double bVal = 0;
                            double g;

                            pos = i + row;
                            rVal = 0;
                            bVal = 0;
                            g = 0;
                            // RGB pattern phase: pixel (0,0) uses pixRGBPos[0,0], whose centre is
                            // red.
                            col = i%2;
                            row2 = j%2;
                            int nr, ng, nb;
                            nr = ng = nb = 0;

                            for(ii = 0; ii < 9;ii++)
                            {
                                dest = pos + adjPix[ii];
                                if(dest >= 0 && dest < tot)
                                {
                                    if(i==0)
                                    {
                                        switch(ii)
                                        {
                                            case 0:continue;
                                            case 3:continue;
                                            case 6:continue;
                                        }
                                    }
                                    if(i==width-1)
                                    {
                                        switch(ii)
                                        {
                                            case 2:continue;
                                            case 5:continue;
                                            case 8:continue;
                                        }
                                    }
                                    switch (pixRGBPos[row2,col,ii])
                                    {
                                        case pixCol.R:
                                            rVal += imageDataRawP[dest];
                                            nr++;
                                            break;
                                        case pixCol.G:
                                            g += imageDataRawP[dest];
                                            ng++;
                                            break;
                                        case pixCol.B:
                                            bVal += imageDataRawP[dest];
                                            nb++;
                                            break;
                                    }
                                }
                            }
                            // Each colour is the mean of its samples in the window. At pixel (0,0)
                            // only offsets 4, 5, 7 and 8 are read: red from the pixel itself,
                            // green from its right and lower neighbours and blue from the
                            // diagonal.
                            rVal /= nr;
                            g /= ng;
                            bVal /= nb;

                                if(colorBalNextImage)
                                {
                                    redAvg += imageDataPRed[pos] = rVal;
                                    greenAvg += imageDataPGreen[pos] = g;
                                    blueAvg += imageDataPBlue[pos] = bVal;
                                    imageDataP[pos] = ((imageDataPRed[pos] + imageDataPGreen[pos] + imageDataPBlue[pos]) / 3.0);
                                    colorBalCount+=1.0;
                                }

                            else
                            {
                                imageDataPRed[pos] = rVal / redGreenScl;
                                imageDataPGreen[pos] = g;
                                imageDataPBlue[pos] = bVal / blueGreenScl;
                                imageDataP[pos] = ((imageDataPRed[pos] + imageDataPGreen[pos] + imageDataPBlue[pos]) / 3.0);
                            }
                            break;
                        }
                        case mathType.ColorNTSC:
                        {
                            int pos, col, row2, ii, dest;
                            double cy, ye, g, mg, y;

                            // The same phase rule as ColorHoot selects the four-colour pattern
                            // entry.
                            pos = i + row;
                            col = (i+1)%2;
                            row2 = (j+2)%4;
                            cy = 0;
                            ye = 0;
                            mg = 0;
                            g = 0;

                            int ncy, nye, ng, nmg;
                            ncy = nye = ng = nmg = 0;

                            for(ii = 0; ii < 9;ii++)
                            {
                                dest = pos + adjPix[ii];
                                if(dest >= 0 && dest < tot)
                                {
                                    if(i==0)
                                    {
                                        switch(ii)
                                        {
                                            case 0:continue;
                                            case 3:continue;
                                            case 6:continue;
                                        }
                                    }
                                    if(i==width-1)
                                    {
                                        switch(ii)
                                        {
                                            case 2:continue;
                                            case 5:continue;
                                            case 8:continue;
                                        }
                                    }
                                    switch (pixColPos[row2,col,ii])
                                    {
                                        case pixCol.Cy:
                                            cy += imageDataRawP[dest];
                                            ncy++;
                                            // At the centre, away from the right edge, the running
                                            // total for its colour is reset to the mean of this
                                            // sample and the one two columns right. Later
                                            // same-colour neighbours still add to it, and the
                                            // division below uses the full count.
                                            if(ii == 4 && i<width-4)
                                            {
                                                cy = (imageDataRawP[dest]+imageDataRawP[dest+2])/2.0;
                                            }
                                            break;
                                        case pixCol.G:
                                            g += imageDataRawP[dest];
                                            ng++;
                                            if(ii == 4 && i<width-4)
                                            {
                                                g = (imageDataRawP[dest]+imageDataRawP[dest+2])/2.0;
                                            }
                                            break;
                                        case pixCol.Mg:
                                            mg += imageDataRawP[dest];
                                            nmg++;
                                            if(ii == 4 && i<width-4)
                                            {
                                                mg = (imageDataRawP[dest]+imageDataRawP[dest+2])/2.0;
                                            }
                                            break;
                                        case pixCol.Ye:
                                            ye += imageDataRawP[dest];
                                            nye++;
                                            if(ii == 4 && i<width-4)
                                            {
                                                ye = (imageDataRawP[dest]+imageDataRawP[dest+2])/2.0;
                                            }
                                            break;
                                    }
                                }
                            }
                            cy /= ncy;
                            g /= ng;
                            mg /= nmg;
                            ye /= nye;

                            // y is the mean of the four colours, V is (mg+ye - g - cy)/2 and U is
                            // the negated (g+ye - mg - cy)/2. Cy 100, ye 120, g 80 and mg 60 give
                            // y 90, V 0 and U -20.
                            y = (mg + ye + g + cy) / 4.0;
                            V = ((mg + ye) - ((g + cy))) / 2.0;
                            U = (g + ye - (mg + cy)) / 2.0;
                            U = U * -1.0;

                            // Luminance and the unsmoothed chroma are stored first so the delayed
                            // pass can average neighbours that are already computed.
                            imageDataP[pos] = y;
                            VP[pos] = V;
                            UP[pos] = U;

                            // Inside the frame the output goes to the pixel one row up and one
                            // column left, whose 3x3 chroma neighbourhood is complete once this
                            // pixel is stored. Its U and V are box-smoothed with softKernFilt. Row
                            // 0 and the border columns keep their own unsmoothed chroma.
                            if (j > 1 && j < (height-1) && i > 1 && i < (width-1))
                            {
                                pos = pos - width - 1;
                                y = imageDataP[pos];
                                U = weightedSum(UP + pos, softKernFilt);
                                V = weightedSum(VP + pos, softKernFilt);
                            }

                            // shiftUV rotates and scales the chroma by clrHue and clrSat before it
                            // is turned back into colour.
                            shiftUV(ref U, ref V, clrHue, clrSat);
                           if(colorBalNextImage)
                              {
                                // Red, green and blue are recovered from y, U and V with fixed
                                // coefficients. Luminance is not rewritten in this case, and in
                                // measuring mode no balance division is applied.
                                redAvg += imageDataPRed[pos] = (y + 1.14 * V);
                                greenAvg += imageDataPGreen[pos] = (y - 0.395 * U - 0.581 * V);
                                blueAvg += imageDataPBlue[pos] = (y + 2.032 * U);
                                colorBalCount+=1.0;
                              }
                           else
                           {
                                imageDataPRed[pos] = ((y + 1.14 * V)) / redGreenScl;
                                imageDataPGreen[pos] = (y - 0.395 * U - 0.581 * V);
                                imageDataPBlue[pos] = ((y + 2.032 * U)) / blueGreenScl;
                           }
                            // The condition above excludes the last row and column, so there the
                            // pixel one row up and one column left is redone with smoothed chroma.
                            if (j == height - 1 || (i == width - 1 && j > 1))
                            {
                                pos = i + row;
                                pos = pos - width -1;
                                y = imageDataP[pos];
                                U = weightedSum(UP + pos, softKernFilt);
                                V = weightedSum(VP + pos, softKernFilt);

                                shiftUV(ref U, ref V, clrHue, clrSat);
                                if(colorBalNextImage)
                                {
                                    redAvg += imageDataPRed[pos] = (y + 1.14 * V);
                                    greenAvg += imageDataPGreen[pos] = (y - 0.395 * U - 0.581 * V);
                                    blueAvg += imageDataPBlue[pos] = (y + 2.032 * U);
                                    colorBalCount+=1.0;
                                }
                                
                                else
                                {
                                    imageDataPRed[pos] = ((y + 1.14 * V)) / redGreenScl ;
                                    imageDataPGreen[pos] = (y - 0.395 * U - 0.581 * V);
                                    imageDataPBlue[pos] = ((y + 2.032 * U)) / blueGreenScl;
                                }
                            }
                            break;
                        }
                        default:
                            break;
                    }
                }
            }
            bmpValid = false;
            // After a demosaic run in measuring mode, the image-mean ratios red/green and
            // blue/green become the new scales, clamped to 0..colorBalLimit, and measuring turns
            // off. Means of red 150, green 100 and blue 400 give 1.5 and 4.0, stored as 1.5 and
            // 3.5.
            if (colorBalNextImage)
            {
                // Constant arithmetic and Comb leave measuring mode on, so the next demosaic run
                // still measures.
                if (type == mathType.ColorHoot || type == mathType.ColorNTSC || type == mathType.ColorRGB)
                {
                    redAvg /= colorBalCount;
                    greenAvg /= colorBalCount;
                    blueAvg /= colorBalCount;
                    double redGreenScale = redAvg/greenAvg;
                    double blueGreenScale = blueAvg / greenAvg;
                    if (redGreenScale > colorBalLimit)
                    {
                        redGreenScl = colorBalLimit; // set filter to max scale for saturated images
                    }
                    else if(redGreenScale<0)
                    {
                        redGreenScl = 0;
                    }
                    else
                    {
                        redGreenScl = redGreenScale; // set new red filter color balance
                    }
                    if (blueGreenScale > colorBalLimit)
                    {
                        blueGreenScl = colorBalLimit; // set filter to max scale for saturated images
                    }
                    else if(blueGreenScale < 0)
                    {
                        blueGreenScl = 0;
                    }
                    else
                    {
                        blueGreenScl = blueGreenScale; // set new blue filter color balance
                    }
                    colorBalNextImage = false;
                }
            }
        }
        /// <summary>
        /// Applies a 3x3 kernel around buffer through the adjPix offsets, which the scalar math
        /// overload must have set. The soft kernel's nine 0.1111 weights add up to 0.9999, close to
        /// a plain mean.
        /// </summary>
        private unsafe double weightedSum(double* buffer, double[] kernFilt)
        {
            double ret = 0;

            for (int i = 0; i < 9; i++)
            {
                ret += kernFilt[i] * buffer[adjPix[i]];
            }
            return (ret);
        }
        /// <summary>
        /// remap color u v chroma space for color balance control
        /// </summary>
        /// <param name="X"></param>
        /// <param name="Y"></param>
        /// <param name="angle"></param>
        /// <param name="mag"></param>
        private void shiftUV(ref double X, ref double Y, double angle, double mag)
        {
            // Converts (X, Y) to magnitude and angle, adds angle plus a fixed offset, multiplies
            // the magnitude by mag and a fixed factor, then converts back.
            double Mag = Math.Sqrt(Math.Pow(X,2) + Math.Pow(Y,2));

            // Zero chroma is returned unchanged, so grey pixels get neither the offset nor the
            // scaling.
            if(X==0 && Y==0)
            {
                return;
            }
            double orgAngle;
            if (X == 0 && Y > 0)
            {
                orgAngle = Math.PI / 2;
            }
            else if(X == 0)
            {
                orgAngle = Math.PI * 3 / 2;
            }
            else
            {
                // Atan of |Y/X| gives a first-quadrant angle, and the branches move it into the
                // quadrant of nonzero Y: X 1, Y -1 gives pi/4 and then 7pi/4.
                orgAngle = Math.Atan(Math.Abs(Y/X));
                if(X < 0 && Y > 0)
                {
                    orgAngle = Math.PI - orgAngle;
                }
                else if (X < 0 && Y < 0)
                {
                    orgAngle = Math.PI + orgAngle;
                }
                else if (X > 0 && Y < 0)
                {
                    orgAngle = (2*Math.PI) - orgAngle;
                }
            }
            double offset = 0.28;
            orgAngle += angle + offset;
            Mag *= mag * 1.1;
            X = Mag * Math.Cos(orgAngle);
            Y = Mag * Math.Sin(orgAngle);
            
        }

        /// <summary>
        /// color value for averaging gives average if noise is acceptable, or zero if irregularity detected
        /// </summary>
        /// <param name="colVal"></param>
        /// <param name="curVal"></param>
        /// <param name="colCnt"></param>
        /// <returns></returns>
        private double colorVal(double colVal, double curVal, ref int colCnt)
        {
            if (colCnt == 0)
            {
                colCnt = colCnt + 1;
                return colVal;
            }
            if (Math.Abs(colVal - curVal / colCnt) < 5000.0)
            {
                colCnt = colCnt + 1;
                return colVal;
            }
            return 0;
        }
        /// <summary>
        /// finds the best value from indexed pixel [2] to correct residual green cross talk in cyan and magenta pixels
        /// </summary>
        /// <param name="here"></param>
        /// <returns></returns>
        private unsafe double bestVal(double *here)
        {
            if (GMgPix == null)
            {
                GMgPix = new int[] { -(Width * 2 + 1), -(Width * 2 - 1), Width*2 - 1, Width * 2 + 1 };
                }
            if (Math.Abs(*here - here[GMgPix[2]]) < 1000.0)
            {
                return here[GMgPix[2]];
            }
            return *here;
        }
        /// <summary>
        /// red green scale for color balance
        /// </summary>
        public double RedGreenScl
        {
            get 
            { 
                return redGreenScl; 
            }
            set 
            { 
                // Setting a ratio here bypasses the clamp applied during measurement; values are
                // used as divisors of red and blue.
                redGreenScl = value; 
            }
        }
        /// <summary>
        /// blue green scale for color balance
        /// </summary>
        public double BlueGreenScl
        {
            get 
            { 
                return blueGreenScl; 
            }
            set 
            { 
                blueGreenScl = value; 
            }
        }
        /// <summary>
        /// color balance next image if true
        /// </summary>
        public bool ColorBalNextImage
        {
            get
            {
                return colorBalNextImage;
            }
            set
            {
                // Set true to make the next ColorHoot, ColorRGB or ColorNTSC run measure new
                // ratios. The flag clears itself after that run.
                colorBalNextImage = value;
            }
        }
        /// <summary>
        /// is image saturated
        /// </summary>
        /// <returns></returns>
        public unsafe bool isSaturated()
        {
            // Uses the raw plane when present, otherwise luminance; with neither it returns false.
            if (imageData == IntPtr.Zero && imageDataRaw == IntPtr.Zero)
            {
                return false;
            }
            double* data;

            if (imageDataRaw == IntPtr.Zero)
            {
                data = (double*)imageData.ToPointer();
            }
            else
            {
                data = (double*)imageDataRaw.ToPointer();
            }
            bool ret = true;
            // Saturated means every sample is at least 80% of MaxIntensity. With 65535 the
            // threshold is 52428, and a single lower sample returns false.
            double maxSemi = MaxIntensity * 0.8;
            for (int x = 0; x < Width * Height; x++)
            {
                if (data[x] < maxSemi)
                {
                    ret = false;
                    break;
                }
            }
            return ret;
        }
        /// <summary>
        /// check sum compare
        /// </summary>
        /// <param name="compare"></param>
        /// <returns></returns>
        public unsafe bool isSame(ValvinexImage compare)
        {
            if (imageData == IntPtr.Zero || compare.imageData == IntPtr.Zero || Width != compare.Width || Height != compare.Height)
            {
                return false;
            }
            double* data, data2;
            bool ret;

            data = (double*)ImageData.ToPointer();
            data2 = (double*)(compare.ImageData.ToPointer());

            ret = true;
            // Returns true only when every luminance value matches and at least one is nonzero, so
            // two all-zero images of the same size compare as false.
            for (int x = 0; x < Width* Height; x++)
            {
                if (data[x] != data2[x])
                {
                    return false;
                }
                if (data[x] != 0)
                {
                    ret = false;
                }
            }
            if (ret == false)
            {
                return true;
            }
            return false;
        }

        public unsafe int CheckSum()
        {
            if (imageData == IntPtr.Zero)
            {
                return 0;
            }
            double* data;
            int ret = 0;

            data = (double*)ImageData.ToPointer();
            // Samples every 100th element and sums their truncated int values, so a 100x10 image
            // contributes elements 0, 100, ..., 900.
            for (int x = 0; x < Width * Height; x += 100)
            {
                ret += (int)(data[x]);
            }
            return ret;
        }

        public string objectName()
        {
           string ret = "";
           
           string card = cardFor("OBJECT");

           if (card.Length > 0)
           {
               // Splitting on '=', quote and '/' leaves a quoted value in parts[2]: "OBJECT  =
               // 'M31' / Name" splits into "OBJECT  ", " ", "M31", " ", " Name".
               string[] parts = card.Split(new char[] { '=', '\'', '/' });
               if (parts.Length > 2)
               {
                   ret = parts[2];
               }
           }
           return ret;
        }

        public string centerRightAscension()
        {
            string ret = "";

            string card = cardFor("CTRRA");

            if (card.Length > 0)
            {
                // Same split as objectName; CTRRA is expected as a quoted string, so its text
                // comes back unparsed.
                string[] parts = card.Split(new char[] { '=', '\'', '/' });
                if (parts.Length > 2)
                {
                    ret = parts[2];
                }
            }
            return ret;
        }

        public string cardFor(string keyWord)
        {
            string ret = "";
            int i;
            // Takes the first card that contains the keyword anywhere, not only in the keyword
            // field, so a card whose text merely mentions it can match first. Returns "" when no
            // card matches, or when the image has no FITS header.
            if (mHeaderCards == null)
                return ret;
            for (i = 0; i < mHeaderCards.Length && mHeaderCards[i].IndexOf(keyWord) < 0; i++) ;
            if (i < mHeaderCards.Length)
            {
                ret = mHeaderCards[i];
            }

            return ret;
        }
        public double doubleFor(string tag)
        {
            double ret = 0;

            string card = cardFor(tag);
            if (card.Length > 0)
            {
                string[] parts = card.Split(new char[] { '=', '\'', '/' });
                if (parts.Length > 1)
                {
                    ret = Convert.ToDouble(parts[1]);
                }
            }

            return ret;
        }

        /// <summary>
        /// get the center declination of the fits image
        /// </summary>
        /// <returns></returns>
        public string centerDeclination()
        {
            string ret = "";

            string card = cardFor("CTRDEC");

            if (card.Length > 0)
            {
                // Same split as objectName; the quoted CTRDEC text is returned as it stands, and
                // an empty string means no such card.
                string[] parts = card.Split(new char[] { '=', '\'', '/' });
                if (parts.Length > 2)
                {
                    ret = parts[2];
                }
            }
            return ret;
        }

        public void getFITSParameters(Csfitsio fits)
        {
            int numKeys = 0;

            // Reads the header record count, then each record by its 1-based index into a new
            // array that replaces any earlier cards.
            fits.CallFitsGetHdrSpace(out numKeys);
            mHeaderCards = new string[numKeys];

            for (int i = 0; i < numKeys; i++)
            {
                fits.CallFitsReadRecord(i + 1, out mHeaderCards[i]);
            }

        }

    }
}
