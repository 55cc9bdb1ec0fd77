using System;
using System.Runtime.InteropServices;
using System.Text;

/*
 *  This file contains an array based mostly on readable C cfitsio methods.
 *  Theses file should be 32/64 safe ( unsafe is used in the calls
 *  but only in specific method calls where needed).
 *  
 *   There are no constructors.
 */
namespace Valvinex.Imaging
{
    /// <summary>
    /// Wraps one CFITSIO file handle. Each call seeds the library status from the stored one, so
    /// after a nonzero status later CFITSIO calls return at once without acting, until ResetStat
    /// clears it. Every method returns the stored status, or -1 if the native call threw.
    /// </summary>
    public class Csfitsio
    {
        public const string fitsdll = "cfitsio.dll";

        public enum fitsBitpix
        {
            BYTE_IMG = 8,
            SHORT_IMG = 16,
            LONG_IMG = 32,
            LONGLONG_IMG = 64,
            FLOAT_IMG = -32,
            DOUBLE_IMG = -64
        }

        public enum fitsDataType
        {
            TBIT = 1,
            TBYTE = 11,
            TLOGICAL = 14,
            TSTRING = 16,
            TUSHORT = 20,
            TSHORT = 21,
            TUINT = 30,
            TINT = 31,
            TULONG = 40,
            TLONG = 41,
            TINT32BIT = 41,
            TFLOAT = 42,
            TLONGLONG = 81,
            TDOUBLE = 82,
            TCOMPLEX = 83,
            TDBLCOMPLEX = 163		
        }

        public enum ioMode
        {   READONLY = 0,
            READWRITE = 1,
        }

        /// <summary>
        /// Handle set by CallFitsCreateFile or CallFitsOpenFile, and zero until one of them runs.
        /// </summary>
        private IntPtr fitsPtr = IntPtr.Zero;
        private int fitsStat = 0;
        private Exception lastExcep = null;
        private fitsBitpix bPix;
        /// <summary>
        /// Conversion buffer for short images, grown when a SHORT_IMG write needs more room than
        /// intConvSize values.
        /// </summary>
        private IntPtr intConvData = IntPtr.Zero;
        private int intConvSize = 0;

        #region Dll internal calls

        // fitsfile* is pointer sized, naxes arrays are C long (8 bytes on this 64-bit platform),
        // element positions and counts are LONGLONG, and names go as NUL-terminated strings.
        [DllImport(fitsdll)]
        unsafe static extern int             ffopen(IntPtr *fptr,  string filename, int  iomode, int *status);

        [DllImport(fitsdll)]
        unsafe static extern int             ffinit(IntPtr *fptr, string filename, int *status);

        [DllImport(fitsdll)]
        unsafe static extern int             ffcrim(IntPtr fptr, int bitpix, int naxis, long *naxes, int *status);

        [DllImport(fitsdll)]
        unsafe extern static int             ffuky(IntPtr fptr, int datatype, string keyname, void *kvalue, string comm, int *status);

        [DllImport(fitsdll)]
        unsafe extern static int ffuky(IntPtr fptr, int datatype, string keyname, string kvalue, string comm, int* status);

        [DllImport(fitsdll)]
        unsafe static extern int ffppr(IntPtr fptr, int datatype, long firstelem, long nelem, void *array, int* status);

        [DllImport(fitsdll)]
        unsafe static extern int ffpscl(IntPtr fptr, double scale, double zero, int* status);

        [DllImport(fitsdll)]
        unsafe static extern int ffgpv(IntPtr fptr, int datatype, long firstelem, long nelem, void* nulval, void* array, int* anynul, int* status);
        [DllImport(fitsdll)]
        unsafe static extern int ffclos(IntPtr fptr, int* status);

        [DllImport(fitsdll)]
        unsafe static extern int ffgipr(IntPtr fptr, int maxdim, int* bitpix, int* naxis, long* naxes, int* status);

        [DllImport(fitsdll)]
        unsafe static extern int ffghsp(IntPtr fptr, int* nexist, int* nmore, int* status);

        [DllImport(fitsdll)]
        unsafe static extern int ffgrec(IntPtr fptr, int nrec, StringBuilder card, int* status);
        #endregion Dll internal calls

        #region External Calls

        public IntPtr FitsPtr
        {
            get { return fitsPtr; }
        }
        /// <summary>
        /// Must be called after a failure before the wrapper can do anything again, because every
        /// call starts from the stored status.
        /// </summary>
        public void ResetStat() { fitsStat = 0; }

        public int Stat
        {
            get { return fitsStat; }
        }

        /// <summary>
        /// call fits file to create a new file
        /// </summary>
        public unsafe int CallFitsCreateFile(string filename)
        {
            
            // A nonzero carried status makes ffinit return without creating the file.
            int fits_status = fitsStat;

            IntPtr Lfptr = IntPtr.Zero;

            filename = "!" + filename;  // just prepend the ! so an existing file is overwritten.

            try
            {
                ffinit(&Lfptr, filename, &fits_status);   				// Create FITS properties/header file
                // The handle is stored whatever status comes back, so check the return value
                // before using it.
                fitsPtr = Lfptr;
                fitsStat = fits_status;
            }
            catch (Exception ex)
            {
                lastExcep = ex;
                fitsStat = -1;
            }
            return fitsStat;
        }


        /// <summary>
        /// Records bitpix so CallFitsWriteImg knows whether to convert. naxes always holds three
        /// axes with 3 planes last; a mono image passes naxis 2, so only width and height are read.
        /// </summary>
        public unsafe int CallFitsCreateImage(fitsBitpix bitpix, int width, int height, bool color)
        {
            bPix = bitpix;

            int fits_status = fitsStat;
            IntPtr naxes = Marshal.AllocHGlobal(3 * sizeof(long)); //This only allocates space for the naxes Array.

            long* naxis = (long* )naxes.ToPointer();
            *naxis = width;
            *(naxis + 1) = height;
            *(naxis + 2) = 3;

            try
            {
                if (color)
                {
                    ffcrim(fitsPtr, (int)bitpix, 3, naxis, &fits_status);				// Create a 3D image
                }
                else
                {
                    ffcrim(fitsPtr, (int)bitpix, 2, naxis, &fits_status);	// Create a 2D image
                }
                fitsStat = fits_status;
            }
            catch (Exception ex)
            {
                fitsStat = -1;
                lastExcep = ex;
            }
            Marshal.FreeHGlobal(naxes); //Free the space for naxes Array
            return fitsStat;
        }

        /// <summary>
        /// The int value is widened to Int64 before its address is passed as TLONG.
        /// </summary>
        public unsafe int CallFitsUpdateKey(string KeyName, int KeyValue, string Comment)
        {
            int fits_status = fitsStat;

            Int64 lKeyVal = KeyValue;

            try
            {
                ffuky(fitsPtr, (int)fitsDataType.TLONG, KeyName, &lKeyVal, Comment, &fits_status);			// Update keyword in the fits file
                fitsStat = fits_status;
            }
            catch (Exception ex)
            {
                fitsStat = -1;
                lastExcep = ex;
            }

            return fitsStat;
        }

        public unsafe int CallFitsUpdateKey(string KeyName, double KeyValue, string Comment)
        {
            int fits_status = fitsStat;

            double dKeyVal = KeyValue;

            try
            {
                ffuky(fitsPtr, (int)fitsDataType.TDOUBLE, KeyName, &dKeyVal, Comment, &fits_status);			// Update keyword in the fits file
                fitsStat = fits_status;
            }
            catch (Exception ex)
            {
                fitsStat = -1;
                lastExcep = ex;
            }

            return fitsStat;
        }

        public unsafe int CallFitsUpdateKey(string KeyName, string KeyValue, string Comment)
        {
            int fits_status = fitsStat;

            try
            {
                ffuky(fitsPtr, (int)fitsDataType.TSTRING, KeyName, KeyValue, Comment, &fits_status);			// Update Tstring keyword in the fits file
                fitsStat = fits_status;
            }
            catch (Exception ex)
            {
                fitsStat = -1;
                lastExcep = ex;
            }

            return fitsStat;
        }

        /// <summary>
        /// For SHORT_IMG images the array must hold doubles, whatever type says, and each value is
        /// converted to an unsigned 16-bit value, 0 to 65535, stored with BZERO 32768 (the header
        /// must say so). For any other bitpix the array and type go to CFITSIO unchanged.
        /// </summary>
        public unsafe int CallFitsWriteImg(fitsDataType type, int firstelem, int nelem, void* array)
        {

            int fits_status = fitsStat;

            try
            {
                if (bPix == fitsBitpix.SHORT_IMG)
                {
                    if (intConvSize < nelem)
                    {
                        Marshal.FreeHGlobal(intConvData);
                        intConvData = Marshal.AllocHGlobal(nelem * sizeof(UInt16));
                        intConvSize = nelem;
                    }

                    UInt16* iarray = (UInt16*)intConvData.ToPointer();
                    double *data = (double *)array;
                    for (int i = 0; i < nelem; i++)
                        iarray[i] = (UInt16) Math.Max(0, Math.Min(65535, data[i]));
                    ffpscl(fitsPtr, 1.0, 32768.0, &fits_status);
                    ffppr(fitsPtr, (int)fitsDataType.TUSHORT, firstelem, nelem, iarray, &fits_status);			// Write the array of integers to the image
                }
                else
                {
                    ffppr(fitsPtr, (int)type, firstelem, nelem, array, &fits_status);			// Write the array to the image
                }
                fitsStat = fits_status;
            }
            catch(Exception ex)
            {
                fitsStat = -1;
                lastExcep = ex;
            }
            return fitsStat;
        }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="type">"fitsDataType"</param>
        public unsafe int CallFitsReadImg(fitsDataType type, int firstelem, int nelem, void* array)
        {

            int fits_status = fitsStat;

            int anyNul;

            try
            {
                ffgpv(fitsPtr, (int)type, firstelem, nelem, null, array, &anyNul, &fits_status);					// Read the image
                fitsStat = fits_status;

            }
            catch (Exception ex)
            {
                fitsStat = -1;
                lastExcep = ex;
            }

            return fitsStat;
        }

        public unsafe int CallFitsCloseFile()
        {
            int fits_status = fitsStat;

            try
            {
                ffclos(fitsPtr, &fits_status);                       // Close the fits file
                fitsStat = fits_status;
            }
            catch (Exception ex)
            {
                fitsStat = -1;
                lastExcep = ex;
            }
            return fitsStat;
        }

        /// <summary>
        /// Replaces any handle already held, whatever status comes back.
        /// </summary>
        public unsafe int CallFitsOpenFile(string fileName, ioMode iomode)
        {
            int fits_status = fitsStat;
            IntPtr lfitsPtr = IntPtr.Zero;

            try
            {
                ffopen(&lfitsPtr, fileName, (int)iomode, &fits_status);
                fitsPtr = lfitsPtr;

                fitsStat = fits_status;
            }
            catch(Exception ex)
            {
                lastExcep = ex;
                fitsStat = -1;
            }
            return fitsStat;
        }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="bitpix"></param> actually pix depth
        /// <param name="dim"></param> actually dim size
        public unsafe int CallFitsGetImgParam(out int bitpix, out int dim, out int width, out int height, out int planes)
        {
            int fits_status = fitsStat;
            int MAXDIM = 3;

            IntPtr naxes = Marshal.AllocHGlobal(MAXDIM * sizeof(long));
            long* naxis = (long*)naxes.ToPointer();

            bitpix = 0;
            dim = 0;
            width = 0;
            height = 0;
            planes = 0;

            try
            {
                int lbitpix;
                int ldim;
                ffgipr(fitsPtr, MAXDIM, &lbitpix, &ldim, naxis, &fits_status);
                fitsStat = fits_status;
                width = (int)*naxis;
                height = (int)*(naxis + 1);
                planes = (int)*(naxis + 2);
                dim = ldim;
                bitpix = lbitpix;
            }
            catch(Exception ex)
            {
                lastExcep = ex;
                fitsStat = -1;
            }
            Marshal.FreeHGlobal(naxes); //Free the space for naxes Array
            return fitsStat;
        }

        /// <summary>
        /// Number of header records (cards) in the current header.
        /// </summary>
        public unsafe int CallFitsGetHdrSpace(out int numKeys)
        {
            int fits_status = fitsStat;
            int nexist = 0, nmore = 0;

            try
            {
                ffghsp(fitsPtr, &nexist, &nmore, &fits_status);
                fitsStat = fits_status;
            }
            catch (Exception ex)
            {
                lastExcep = ex;
                fitsStat = -1;
            }
            numKeys = nexist;
            return fitsStat;
        }

        /// <summary>
        /// The 80-character card of header record nrec, counted from 1.
        /// </summary>
        public unsafe int CallFitsReadRecord(int nrec, out string card)
        {
            int fits_status = fitsStat;
            StringBuilder buffer = new StringBuilder(81);

            try
            {
                ffgrec(fitsPtr, nrec, buffer, &fits_status);
                fitsStat = fits_status;
            }
            catch (Exception ex)
            {
                lastExcep = ex;
                fitsStat = -1;
            }
            card = buffer.ToString();
            return fitsStat;
        }

        #endregion External Calls
    }
}
