/*
 * Event arguments that carry one image and a read-only reProcess flag, which is false unless the
 * two-argument constructor passes true.
 */
using System;

namespace Valvinex.Imager
{
	public class ImageEventArgs : System.EventArgs 
	{
        public readonly bool reProcess;
        public readonly Imaging.ValvinexImage theImage;

		public ImageEventArgs(Imaging.ValvinexImage pImage) 
        { 
            theImage = pImage; 
            reProcess = false;
        }

        public ImageEventArgs(Imaging.ValvinexImage pImage, bool rProc)
        {
            theImage = pImage;
            reProcess = rProc;
        }
	}
}
