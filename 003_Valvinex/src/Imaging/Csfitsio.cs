using System;
using System.Runtime.InteropServices;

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
        private uint fitsPtr = 0;
        private int fitsStat = 0;
        private Exception lastExcep = null;
        private fitsBitpix bPix;
        /// <summary>
        /// Conversion buffer for short images. It is allocated on the first SHORT_IMG write with
        /// room for that call's nelem values, and later writes reuse it as it is.
        /// </summary>
        private IntPtr intConvData = IntPtr.Zero;

        #region Dll internal calls

        [DllImport(fitsdll)]
        unsafe static extern int             ffopen(uint *fptr,  char[] filename, int  iomode, int *status);

        [DllImport(fitsdll)]
        unsafe static extern int             ffinit(uint *fptr, char[] filename, int *status);

        [DllImport(fitsdll)]
        unsafe static extern int             ffcrim(uint fptr, int bitpix, int naxis, int *naxes, int *status);

        [DllImport(fitsdll)]
        unsafe extern static int             ffuky(uint fptr, int datatype, char[] keyname, void *kvalue, char[] comm, int *status);

        [DllImport(fitsdll)]
        unsafe extern static int ffuky(uint fptr, int datatype, char[] keyname, char[] kvalue, char[] comm, int* status);

        [DllImport(fitsdll)]
        unsafe static extern int ffppr(uint fptr, int datatype, int firstelem, int nelem, void *array, int* status);

        [DllImport(fitsdll)]
        unsafe static extern int ffgpv(uint fptr, int datatype, int firstelem, int nelem, float nulval, void* array, int* anynul, int* status);
        [DllImport(fitsdll)]
        unsafe static extern int ffclos(uint fptr, int* status);

        [DllImport(fitsdll)]
        unsafe static extern int ffgipr(uint fptr, int maxdim, int* bitpix, int* naxis, int* naxes, int* status);
        #endregion Dll internal calls

        #region External Calls

        public uint FitsPtr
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

            uint Lfptr = 0;

            filename = "!" + filename;  // just prepend the ! so an existing file is overwritten.

            char [] charFileName = filename.ToCharArray();

            try
            {
                ffinit(&Lfptr, charFileName, &fits_status);   				// Create FITS properties/header file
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
            IntPtr naxes = Marshal.AllocHGlobal(3 * sizeof(int)); //This only allocates space for the naxes Array.

            int* naxis = (int* )naxes.ToPointer();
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

            char[] charKey = KeyName.ToCharArray();             /* name of keyword */
            char[] charComm = Comment.ToCharArray();			/* keyword comment */

            Int64 lKeyVal = KeyValue;

            try
            {
                ffuky(fitsPtr, (int)fitsDataType.TLONG, charKey, (void*)(&lKeyVal), charComm, &fits_status);			// Update keyword in the fits file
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

            char[] charKey = KeyName.ToCharArray();             /* name of keyword */
            char[] charComm = Comment.ToCharArray();			/* keyword comment */

            double dKeyVal = KeyValue;

            try
            {
                ffuky(fitsPtr, (int)fitsDataType.TDOUBLE, charKey, (void*)(&dKeyVal), charComm, &fits_status);			// Update keyword in the fits file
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

            char[] charKey = KeyName.ToCharArray();             /* name of keyword */
            char[] charComm = Comment.ToCharArray();			/* keyword comment */
            char[] kvalue = KeyValue.ToCharArray();

            try
            {
                ffuky(fitsPtr, (int)fitsDataType.TSTRING, charKey, kvalue, charComm, &fits_status);			// Update Tstring keyword in the fits file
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
        /// converted to Int16. For any other bitpix the array and type go to CFITSIO unchanged.
        /// </summary>
        public unsafe int CallFitsWriteImg(fitsDataType type, int firstelem, int nelem, void* array)
        {

            int fits_status = fitsStat;

            try
            {
                if (bPix == fitsBitpix.SHORT_IMG)
                {
                    if (intConvData == IntPtr.Zero)
                    {
                        intConvData = Marshal.AllocHGlobal(nelem * sizeof(Int16)); 
                    }

                    Int16* iarray = (Int16*)intConvData.ToPointer();
                    double *data = (double *)array;
                    for (int i = 0; i < nelem; i++)
                        iarray[i] = (Int16) data[i];
                    ffppr(fitsPtr, (int)fitsDataType.TSHORT, firstelem, nelem, iarray, &fits_status);			// Write the array of integers to the image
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
                ffgpv(fitsPtr, (int)type, firstelem, nelem, 0, array, &anyNul, &fits_status);					// Read the image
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
            uint lfitsPtr = 0;

            char[] charName = fileName.ToCharArray();

            try
            {
                ffopen(&lfitsPtr, charName, (int)iomode, &fits_status);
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

            IntPtr naxes = Marshal.AllocHGlobal(MAXDIM * sizeof(int));
            int* naxis = (int*)naxes.ToPointer();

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
                width = *naxis;
                height = *(naxis + 1);
                planes = *(naxis + 2);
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

        #endregion External Calls
    }
}
