// STAND-IN: a plain telescope for trying and testing the telescope link. It is not a telescope,
// nor the network server that relays to one: it answers the commands Autostar sends, with the
// product, version and mount given on its command line, and logs each command on stderr.
//
//   mono Telescope.exe serial PRODUCT VERSION [MOUNT]
//       talks on stdin and stdout; run it under socat to serve a pseudo-terminal:
//       socat pty,link=COM1,raw,echo=0 EXEC:"mono Telescope.exe serial Autostar 30Ab P"
//   mono Telescope.exe net PORT PRODUCT VERSION [MOUNT] [refuse]
//       serves the network client on 127.0.0.1:PORT (5401 + the client type); "refuse" greets
//       with PSW? as a server that rejects the password does.
//
// An empty PRODUCT ("") leaves the product and version queries unanswered, as a classic LX200.
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

class Telescope
{
    readonly string product, version, mount;
    readonly bool net;
    readonly Stream link;
    readonly StringBuilder command = new StringBuilder();

    Telescope(Stream link, bool net, string product, string version, string mount)
    {
        this.link = link;
        this.net = net;
        this.product = product;
        this.version = version;
        this.mount = mount;
    }

    static int Main(string[] args)
    {
        if (args.Length >= 3 && args[0] == "serial")
        {
            Stream io = new Duplex(Console.OpenStandardInput(), Console.OpenStandardOutput());
            Log("serial: ready");
            new Telescope(io, false, args[1], args[2], args.Length > 3 ? args[3] : "P").Serve();
            return 0;
        }
        if (args.Length >= 4 && args[0] == "net")
        {
            var listener = new TcpListener(IPAddress.Loopback, int.Parse(args[1]));
            listener.Start();
            bool refuse = Array.IndexOf(args, "refuse") > 3;
            string mount = args.Length > 4 && args[4] != "refuse" ? args[4] : "P";
            Log("net: listening on 127.0.0.1:" + args[1]);
            while (true)
            {
                TcpClient client = listener.AcceptTcpClient();
                Log("net: client connected");
                Stream s = client.GetStream();
                Send(s, refuse ? "PSW?" : "OK");
                if (refuse)
                {
                    client.Close();
                    continue;
                }
                var scope = new Telescope(s, true, args[2], args[3], mount);
                new Thread(() => { scope.Serve(); client.Close(); Log("net: client gone"); }).Start();
            }
        }
        Console.Error.WriteLine("usage: Telescope.exe serial PRODUCT VERSION [MOUNT] | net PORT PRODUCT VERSION [MOUNT] [refuse]");
        return 2;
    }

    void Serve()
    {
        int b;
        try
        {
            while ((b = link.ReadByte()) >= 0)
            {
                if (b == 0x06)
                {
                    Log("ACK (mount query)");
                    Reply(mount);
                }
                else if (b == '#')
                {
                    Handle(command.ToString().TrimStart(':'));
                    command.Clear();
                }
                else
                    command.Append((char)b);
            }
        }
        catch (IOException)
        {
        }
    }

    void Handle(string cmd)
    {
        if (cmd == "")
            return;
        Log(":" + cmd + "#");
        if (cmd == "LK1" && net)
            Send(link, "Yes#");
        else if (cmd == "GVP" && product != "")
            Reply(product + "#");
        else if (cmd == "GVN" && product != "")
            Reply(version + "#");
        // Motion, rate, guide-pulse, focus, halt and unlock commands have no reply.
    }

    void Reply(string text)
    {
        // The network client reads the acknowledgement alone, so the reply follows after a pause.
        if (net)
            Thread.Sleep(300);
        Send(link, text);
    }

    static void Send(Stream s, string text)
    {
        byte[] bytes = Encoding.ASCII.GetBytes(text);
        s.Write(bytes, 0, bytes.Length);
        s.Flush();
    }

    static void Log(string line)
    {
        Console.Error.WriteLine(line);
        Console.Error.Flush();
    }

    /// <summary>Standard input and output as one stream.</summary>
    class Duplex : Stream
    {
        readonly Stream input, output;
        public Duplex(Stream input, Stream output) { this.input = input; this.output = output; }
        public override int Read(byte[] buffer, int offset, int count) => input.Read(buffer, offset, count);
        public override void Write(byte[] buffer, int offset, int count) => output.Write(buffer, offset, count);
        public override void Flush() => output.Flush();
        public override bool CanRead => true;
        public override bool CanWrite => true;
        public override bool CanSeek => false;
        public override long Length => throw new NotSupportedException();
        public override long Position { get => throw new NotSupportedException(); set => throw new NotSupportedException(); }
        public override long Seek(long offset, SeekOrigin origin) => throw new NotSupportedException();
        public override void SetLength(long value) => throw new NotSupportedException();
    }
}
