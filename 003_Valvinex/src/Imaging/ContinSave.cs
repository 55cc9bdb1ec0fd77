/*
 * Saves each image passed to ProcessImage as a file under the user's image directory, named from a
 * root name plus a four-digit counter. Both constructors run InitProcess. InitProcess splits the
 * root name at its last backslash into a subdirectory and a base name, and creates the directory
 * if needed. Unless numbering is off, it also picks the first counter value that no existing file
 * uses. ProcessImage then builds each path from the shared strDir, modName and num fields, and
 * keeps the saved image as LastImage.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using Valvinex.Imager;
using System.Windows.Forms;
using System.IO;
using Win32;

namespace Valvinex.Imaging
{
    public class ContinSave : IImageProcessable
    {
        private RedisplayImageHandler OnRedisplayImage;
        private ProcessingCompleteHandler OnProcessEnd;
        private Imager.AImager.StatusHandler OnStatusUpdate;

        //Contains dir where images are stored.
        private UserSettings userSettings;

        //Path to write files too
        private string strDir;
        //File name
        private string modNum;
        private string modNoNum;
        //Do not Append Number to File Name
        private bool noNumber;

        private ValvinexImage lastImage;

        public bool OverWrite;  //True = no Number, False = Numbers added
        public ValvinexImage.FileType FileType;      //.FIT .FTS

        /// <summary>
        /// With OverWrite off, counts the images saved since InitProcess; with OverWrite on, holds
        /// the unused number FindFileNum found, or 0 when numbering is off.
        /// </summary>
        private int num;
        private string rootName;
        private string modName;

        //Event Handler add/remove accessors
        public event RedisplayImageHandler OnRedisplay
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add { OnRedisplayImage += value; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove { OnRedisplayImage -= value; }
        }

        public event ProcessingCompleteHandler OnProcessComplete
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add { OnProcessEnd += value; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove { OnProcessEnd -= value; }
        }

        public event Imager.AImager.StatusHandler OnStatus
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add { OnStatusUpdate += value; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove { OnStatusUpdate -= value; }
        }

        public ContinSave(string fileName, ValvinexImage.FileType ft, bool ow)
        {
            rootName = fileName;
            FileType = ft;
            OverWrite = ow;
            userSettings = new UserSettings();
            InitProcess();
            noNumber = false;
        }
        public ContinSave(string fileName, ValvinexImage.FileType ft, bool ow, bool noNum)
        {
            rootName = fileName;
            FileType = ft;
            OverWrite = ow;
            userSettings = new UserSettings();
            noNumber = noNum;
            InitProcess();
        }

        //Initialize Procecss
        public int InitProcess()
        {
            num = 0;

            // With no backslash, files go straight into ImageDir. Otherwise the part before the
            // last backslash becomes a subdirectory, so "M42\run" gives ImageDir/M42 with base
            // name "run".
            if (rootName.LastIndexOf('\\') == -1)
            {
                strDir = userSettings.ImageDir;
                modName = rootName;
            }
            else
            {
                strDir = Path.Combine(userSettings.ImageDir, rootName.Substring(0, rootName.LastIndexOf('\\')).Replace('\\', Path.DirectorySeparatorChar));
                modName = rootName.Substring(rootName.LastIndexOf('\\') + 1);
            }
            if (!Directory.Exists(strDir))
            {
                Directory.CreateDirectory(strDir);
            }
            // The trailing separator lets ProcessImage build paths by plain string concatenation.
            strDir = strDir + Path.DirectorySeparatorChar;
            modNoNum = modName;
            modNum = "";
            if (!noNumber)
                FindFileNum();	// Get Number to use

            // Example: FindFileNum finds 2 for base name "run", so modName becomes "run0002-" and
            // num restarts at 0. The first save then writes "run0002-0001" plus the extension.
            if (!OverWrite)
            {
                modNum = num.ToString("D4") + "-";  // Will write this fist
                modName += modNum;
                num = 0;
            }
            return (0);
        }

        public ValvinexImage LastImage { get { return (lastImage); } }

        //Find 1st unused file number in directory
        private void FindFileNum()
        {
            FileInfo[] fi;
            DirectoryInfo d = new DirectoryInfo(strDir);
            do
            {
                // num starts at 0 from InitProcess, so the first number tried is 0001. A match on
                // either the plain name or the name with R before the number counts as taken. With
                // run0001 present and no run0002 or runR0002 files, num ends at 2.
                num++;
                fi = d.GetFiles(modName + num.ToString("D4") + "*");
                if (fi.Length == 0)
                    fi = d.GetFiles(modName + "R" + num.ToString("D4") + "*");
            }
            while (fi.Length > 0);
        }
        //Set the filename
        public string FileName
        {
            get
            {
                // Any extension is stripped from the base name, and unless numbering is off the
                // current counter is added, so "run0002-" with num 3 gives "run0002-0003".
                if (noNumber)
                    return (Path.GetFileNameWithoutExtension(modName));
                else
                    return (Path.GetFileNameWithoutExtension(modName) + num.ToString("D4"));
            }
            set
            {
                // Only stores the new root; InitProcess must run again to rebuild the directory
                // and base name from it.
                rootName = value;
            }
        }
        // Read Only Properites
        public int ImageCount
        {
            get { return (num); }
        }

        /// <summary>
        ///  Perform an Image processing function and save the image to file.
        ///  If saving fails, report the error status.
        /// </summary>
        public void ProcessImage(ref ValvinexImage image, ROI roi)
        {
            if (image != null)
            {
                // With OverWrite on, num is not advanced, so every save goes to the same path and
                // replaces the previous file.
                if (!OverWrite)
                    num++;
                int err = -1;
                String fileNameNum;

                if (noNumber)
                    fileNameNum = strDir + modName + ValvinexImage.FileTypeExt(FileType);
                else
                    fileNameNum = strDir + modName + num.ToString("D4") + ValvinexImage.FileTypeExt(FileType);
                // A nonzero return from SaveToFile is treated as an error status.
                err = image.SaveToFile(fileNameNum, FileType);
                if (err != 0)
                {
                    // With remote mode off, a save error shows a message box and lastImage is left
                    // unchanged; in remote mode the error goes out as status.
                    if (!userSettings.RemoteOn)
                    {
                        MessageBox.Show("File save Error Status=" + err);
                        return;
                    }
                    if (OnStatusUpdate != null)
                        OnStatusUpdate("File save Error Status=" + err);

                }
                // Reached after a successful save, and in remote mode also after a failed one, so
                // LastImage can then hold an image that was not written.
                lastImage = image;

            }
        }


    }
}
