/*
 * Chooses a serial or a network client from the address, forwards every call to that single
 * client, and keeps its RemoteOn flag in step with its own.
 */
using System;

namespace Valvinex.ScopeConnect
{
    public class ScopeConnect : IScopeConnect
    {
        bool remoteOn = false;
        public bool RemoteOn 
        { 
            get
            {
                return remoteOn;
            }
            set
            {
                remoteOn = value;
                // Passes the flag to the current client so later error handling follows it.
                if (theConnection != null)
                    theConnection.RemoteOn = value;
            }
        }
        /// <summary>
        /// Null until the first Connect; each Connect disconnects it and replaces it.
        /// </summary>
        IScopeConnect theConnection;
        public Result Connect(string address, ClientType type, int ipPort)
        {
            if (theConnection != null)
                theConnection.DisConnect();

            // A case-insensitive "com" prefix such as "COM3" picks the serial client. Any other
            // address goes to the network client.
            if (address.ToLower().StartsWith("com"))
            {
                theConnection = new SerialScopeClient();
                // The flag is copied before Connect so that failures inside Connect already
                // respect it.
                theConnection.RemoteOn = remoteOn;
            }
            else
            {
                theConnection = new NetScopeClient();
                theConnection.RemoteOn = remoteOn;
            }

            return theConnection.Connect(address, type, ipPort);
        }

        public Result SendString(string cmd, out string resp, ref int recCnt, int timeout)
        {
            resp = "";
            // Without a connected client, resp stays empty and NotConnected is returned.
            if (theConnection != null && theConnection.Connected)
                return theConnection.SendString(cmd, out resp, ref recCnt, timeout);

            return Result.NotConnected;
        }

        public Result DisConnect()
        {
            if (theConnection != null)
                return theConnection.DisConnect();

            return Result.NotConnected;
        }

        public bool Connected
        {
            get { return theConnection != null && theConnection.Connected; }
        }
    }
}
