/*
 * Exception that carries a LastError.Code with its message; the code is set once by the
 * constructor and then only read back through Code.
 */
using System;

namespace Win32
{
    public class Win32Exception : Exception
    {
        LastError.Code code;

        public Win32Exception(LastError.Code code, string message) :
            base(message)
        {
            this.code = code;
        }

        public LastError.Code Code
        {
            get
            {
                return code;
            }
        }
    }
}
