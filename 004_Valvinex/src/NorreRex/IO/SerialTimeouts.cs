/*
 * A plain value struct that holds five serial-port timeout settings, three for reads and two for
 * writes, filled in order by its constructor and printed as labelled lines by ToString.
 */
namespace NorreRex.IO
{
	public struct SerialTimeouts
	{
        public int ReadIntervalTimeout;
        public int ReadTotalTimeoutMultiplier;
        public int ReadTotalTimeoutConstant;
        public int WriteTotalTimeoutMultiplier;
        public int WriteTotalTimeoutConstant;
        
		/// <summary>
		/// All five parameters are ints mapped by position: r1 to r3 go to the read fields in
		/// declaration order and w1, w2 to the write fields, so swapped arguments still compile.
		/// </summary>
		public SerialTimeouts(
            int r1,
            int r2,
            int r3,
            int w1,
            int w2)
		{
            ReadIntervalTimeout          = r1;
            ReadTotalTimeoutMultiplier   = r2;
            ReadTotalTimeoutConstant     = r3;
            WriteTotalTimeoutMultiplier  = w1;
            WriteTotalTimeoutConstant    = w2;
		}//SerialTimeouts

        public override string ToString()
        {
            // Every value sits on its own CRLF-terminated line, the last one included, so the text
            // always ends with a line break.
            return	"ReadIntervalTimeout: " + ReadIntervalTimeout + "\r\n" +
                    "ReadTotalTimeoutMultiplier: " + ReadTotalTimeoutMultiplier + "\r\n" +
                    "ReadTotalTimeoutConstant: " + ReadTotalTimeoutConstant + "\r\n" +
                    "WriteTotalTimeoutMultiplier: " + WriteTotalTimeoutMultiplier + "\r\n" +
                    "WriteTotalTimeoutConstant: " + WriteTotalTimeoutConstant + "\r\n";
        }//ToString

	}//SerialTimeouts
}//NameSpace
