/*
 * Connects to the scope over a serial port through a SerialStream, which the first Connect creates
 * and later calls reopen. The remoteOn flag lives here and is pushed to the stream whenever one
 * exists, so it can be set before connecting. Connect must run before SendString, which needs the
 * stream to exist.
 */
using System;
using System.Windows.Forms;
using System.IO.Ports;
using NorreRex.IO;

namespace Valvinex.ScopeConnect
{
    public class SerialScopeClient: IScopeConnect
    {

        private bool remoteOn = false;
        private SerialStream serPort;
        private bool connected;

        public bool RemoteOn
        {
            get { return remoteOn; }
            set { 
                remoteOn = value;
                if (serPort != null)
                    serPort.RemoteOn = remoteOn;
                }
        }


        #region IScopeConnect Members

        public Result Connect(string port, ClientType type, int ipPort)
        {
            // An open port is closed first, so Connect can switch to another port name.
            if ((serPort != null) && (!serPort.Closed))
                {
                serPort.Close();
                connected = false;
                serPort.RemoteOn = remoteOn;
                }
            if (serPort == null)
                {
                serPort = new SerialStream(port.ToUpper(), System.IO.FileAccess.ReadWrite, remoteOn);
                }
            else
                { 
                serPort.RemoteOn = remoteOn;
                serPort.Open(port.ToUpper());
                }
            serPort.SetTimeouts(100, 100, 500, 100, 100);
            serPort.SetPortSettings(9600, SerialStream.FlowControl.None, SerialStream.Parity.None, 8, SerialStream.StopBits.One);
            if (serPort.Closed)
                {
                return Result.NotConnected; 
                }
            else
                {
           connected = true;
            return Result.OK;
		    }

        }



        public Result SendString(string cmd, out string resp, ref int recCnt, int timeout)
        {
            string response = "";
            serPort.Write(cmd);
            // A recCnt of zero sends without reading; otherwise it is replaced by the count that
            // Read returns.
            if (recCnt != 0)
                recCnt = serPort.Read(out response, recCnt);
            resp = response;
            return Result.OK;
        }

        public Result DisConnect()
        {
            if ((serPort != null) && (!serPort.Closed))
                serPort.Close();
            connected = false;
            // Returns NotConnected even on success, describing the state after the call.
            return Result.NotConnected;
        }

        public bool Connected
        {
            get { return connected; }
        }

        #endregion
    }
}
