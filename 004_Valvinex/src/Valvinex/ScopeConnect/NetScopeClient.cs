/*
 * A TCP client for a telescope server. Connect closes any earlier socket, finds an address, opens
 * the port basePort plus the client type, and reads a short handshake. SendString frames each
 * command between lock and unlock markers and resends it until the server acknowledges. It then
 * reads the reply through Rec, which polls the socket in lockTimeout steps. All calls share the
 * single socket sndr, so Connect must succeed before SendString does anything. Failures become
 * Result values, shown in a message box only while RemoteOn is false.
 */
using System;
using System.Text;
using System.Net;
using System.Net.Sockets;
using System.Runtime.CompilerServices;
using System.Windows.Forms;

namespace Valvinex.ScopeConnect
{
    public class NetScopeClient : IScopeConnect
    {
        /// <summary>
        /// Every command is prefixed with lockCmd. unLockCmd is either appended to the same packet
        /// or sent alone once the reply has been read.
        /// </summary>
        const string lockCmd = ":LK1#";
        const string unLockCmd = ":LK0#";
        /// <summary>
        /// Milliseconds: the wait for each acknowledgement and the polling step inside Rec.
        /// </summary>
        const int lockTimeout = 100;
        /// <summary>
        /// Milliseconds: the handshake wait and the total cap on resends, 3000 / 100 giving at most
        /// 30 sends.
        /// </summary>
        const int connectTimeout = 3000;
        /// <summary>
        /// The single socket used by every call; it is null until the first Connect and replaced on
        /// each Connect.
        /// </summary>
        Socket sndr;

        public NetScopeClient()
        {}

        /// <summary>
        /// When true, errors are only returned as Result values and no message box is shown.
        /// </summary>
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
            }
        }
        public Result Connect(string domain, ClientType type, int basePort)
        {
            DisConnect();
            // A port of zero selects 5401. For a type whose value is 2, the socket then connects
            // to 5403.
            if (basePort == 0)
                basePort = 5401;

            int port = basePort + (int)type;
            try
            {
                IPAddress ipAddress;
                // A leading digit makes the string parse as an IP literal. An empty string throws
                // here, and the outer catch reports it as an invalid address.
                if (Char.IsNumber(domain, 0))
                    ipAddress = IPAddress.Parse(domain);
                else
                {
                    IPHostEntry hostEntry = Dns.Resolve(domain);
                    ipAddress = hostEntry.AddressList[0];
                }
                IPEndPoint ipEnd = new IPEndPoint(ipAddress, port);
                sndr = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);

                try
                {
                    sndr.Connect(ipEnd);
                    // Rec returns every byte available, so only an exact "OK" succeeds. A timeout
                    // yields "Error" and counts as ServerNotFound.
                    string ret = Rec(2, connectTimeout);
                    if(ret == "OK")
                        return Result.OK;
                    if(ret == "PSW?")
                        return Result.PasswordRejected;

                    return Result.ServerNotFound;
                }

                catch (ArgumentNullException ane)
                {
                    if(!RemoteOn)
                        MessageBox.Show(String.Format("\nArgumentNullException : {0}", ane.Message), "Connect Error");
                    return Result.ServerNotFound;
                }
                catch (SocketException se)
                {
                    if(!RemoteOn)
                        MessageBox.Show(String.Format("\nMake sure NetScope is running on the computer that is connected to the telescope.\n{0}", se.Message), "Connect Error");
                    return Result.ServerNotFound;
                }
                catch (Exception ee)
                {
                     if(!RemoteOn)
                        MessageBox.Show(String.Format("\nUnexpected exception : {0}", ee.Message), "Connect Error");
                     return Result.ServerNotFound;
               }

            }
            catch (Exception e)
            {
                // Parse and DNS failures land here, before any connection attempt.
                if(!RemoteOn)
                    MessageBox.Show(String.Format("Invalid IP Address\n{0}", e.Message), "Connect Error");
                return Result.ServerNotFound;
           }

        }

        // A timed slew's halt thread sends on the same socket as the caller: one command and its
        // lock reply finish before the next begins.
        [MethodImpl(MethodImplOptions.Synchronized)]
        public Result SendString(string cmd, out string resp, ref int recCnt, int timeout)
        {
            resp = "";
            if (sndr != null && sndr.Connected)
            {
                string fullCmd = lockCmd + cmd;
                // A zero recCnt means no reply is expected, so the unlock travels in the same
                // packet and the server is never left locked.
                if(recCnt == 0)
                    fullCmd += unLockCmd;

                Byte[] byteCmd = Encoding.ASCII.GetBytes(fullCmd);
                // Resends the whole packet until the server answers "Yes#" within lockTimeout. A
                // timeout returns "Error", which also triggers a resend. The rest of an answer that
                // began is awaited for up to connectTimeout. Bytes before "Yes#" are the tail of an
                // earlier reply and are dropped; bytes after it are the start of the reply. Without
                // an answer for connectTimeout, resp is "Error" and Timeout is returned.
                string ack;
                int waited = 0;
                do
                {
                    // Each pass adds lockTimeout before sending, so the thirty-first pass gives
                    // up.
                    if (waited >= connectTimeout)
                    {
                        resp = "Error";
                        return Result.Timeout;
                    }
                    waited += lockTimeout;
                    try
                    {
                        sndr.Send(byteCmd);

                    }
                    catch (SocketException se)
                    {
                        if(!RemoteOn)
                            MessageBox.Show(String.Format("\nSocketException : {0}", se.Message));
                        return Result.ServerNotFound;
                    }
                    ack = Rec(4, lockTimeout);
                    // A partial "Ye" keeps reading the two missing bytes. If that read times out,
                    // "YeError" holds no "Yes#" and the command is resent.
                    while (ack.Length < 4 && "Yes#".StartsWith(ack))
                        ack += Rec(4 - ack.Length, connectTimeout);
                    // Example: "abcYes#12" becomes "Yes#12". With no match, IndexOf gives -1, the
                    // whole text is kept, and the loop repeats.
                    ack = ack.Substring(Math.Max(0, ack.IndexOf("Yes#")));
                }while (!ack.StartsWith("Yes#"));
 
                if(recCnt != 0)
                {
                    // Example: "Yes#12:34#" gives resp "12:34#" even if fewer than recCnt bytes
                    // came. Only a bare "Yes#" waits up to timeout for more.
                    resp = ack.Length > 4 ? ack.Substring(4) : Rec(recCnt, timeout);
                    sndr.Send(Encoding.ASCII.GetBytes(unLockCmd));
                }
                return Result.OK;
            }

            return Result.NotConnected;
        }


        /// <summary>
        /// Sleeps in lockTimeout steps until recCnt bytes are queued, the timeout runs out or any
        /// byte arrives. The first byte ends the wait, and one Receive then takes up to 1024 queued
        /// bytes, which may be more or fewer than recCnt. Example: with a 3000 ms timeout and a
        /// silent server, it makes 30 sleeps and returns "Error".
        /// </summary>
        string Rec(int recCnt, int timeout)
        {
            Byte[] bytes = new Byte[1024];
            if (sndr != null && sndr.Connected)
            {
                while (sndr.Available < recCnt && timeout > 0) // loop until we get a response
                {
                    System.Threading.Thread.Sleep(lockTimeout);
                    timeout -= lockTimeout;
                    if (sndr.Available > 0)
                        break;
                }
                if (sndr.Available > 0)
                {
                    int bytesRec = sndr.Receive(bytes);
                    return Encoding.ASCII.GetString(bytes, 0, bytesRec);
                }
            }

            return "Error";
        } 

        public Result DisConnect()
        {
            if (sndr != null && sndr.Connected)
            {
                // A live socket is shut down in both directions before closing.
                sndr.Shutdown(SocketShutdown.Both);
                sndr.Close();
                return Result.OK;
            }
            // A socket whose connection failed or dropped is closed as well.
            sndr?.Close();
            return Result.NotConnected;
        }
        public bool Connected
        {
            get { return sndr != null && sndr.Connected; }
        }
    }
}
