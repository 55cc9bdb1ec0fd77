/*
 * Drives the Autostar scope class and its serial and network clients against a telescope process
 * that the tests start. The process runs on a linked COM port or a loopback port and logs every
 * command it receives. The tests cover connecting and identifying the scope from its product and
 * version replies, slewing with and without a duration, guiding, focusing and halting. They also
 * cover the fallbacks for scopes that cannot guide or that answer only the mount query, and
 * failures such as a missing server, a refused password, a silent port, and a reply split across
 * reads. Tests in the telescope collection run one at a time, so they do not contend for the same
 * ports.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using NorreRex.IO;
using Valvinex.ScopeConnect;
using Xunit;

[Collection("telescope")]
public class AutostarTests
{
    static Autostar NewScope() => new Autostar { RemoteOn = true };

    [Fact]
    public void SerialScopeSlewsGuidesFocusesAndHalts()
    {
        using (var t = TelescopeStandIn.Serial("COM7", "Autostar", "30Ab"))
        {
            var scope = NewScope();
            // A lower-case name reaches the port linked as COM7. Serial connections pass 0 as the
            // port number.
            Assert.True(scope.Connect("com7", ClientType.Guider, 0));
            Assert.Equal("Autostar", scope.ProdStr);
            Assert.Equal("30Ab", scope.VerStr);
            // A scope that answers the product query is not classic, and firmware 30Ab is accepted
            // for guide commands.
            Assert.False(scope.Classic);
            Assert.True(scope.DoesGuide);

            // A slew with a duration is halted by its own thread.
            Assert.True(scope.Slew(Autostar.Direction.North, 7, 300));
            // A slew sends the direction, a rate and a speed digit, twice, then that direction's
            // stop when its 300 ms ends. Speed 7 selects :RM#, speed 5 :RC#, and speeds 3 and 1
            // :RG#.
            t.Received(":Mn#", ":RM#", ":R7#", ":Mn#", ":RM#", ":R7#", ":Qn#");
            Assert.True(scope.Guide(Autostar.Direction.North, 500, Autostar.Direction.East, 300));
            // Each axis gets one :Mg command carrying its pulse length in milliseconds.
            t.Received(":Mgn500#", ":Mge300#");
            Assert.True(scope.Focus(true, 1, 0));
            // :FS# goes out before the move command, which is :F+# for a true argument.
            t.Received(":FS#", ":F+#");
            Assert.True(scope.FocusHalt());
            t.Received(":FQ#");
            // Without a duration the slew goes on until halted.
            Assert.True(scope.Slew(Autostar.Direction.East, 5, 0));
            // Halting All sends the single :Q#, unlike the classic scope below.
            Assert.True(scope.HaltMovement(Autostar.Direction.All));
            t.Received(":Me#", ":RC#", ":R5#", ":Me#", ":RC#", ":R5#", ":Q#");
            // All cannot be slewed, so the call returns false.
            Assert.False(scope.Slew(Autostar.Direction.All, 5, 0));

            scope.DisConnect();
            Assert.False(scope.Connected);
            // Once disconnected, slew and guide calls return false.
            Assert.False(scope.Slew(Autostar.Direction.West, 5, 0));
            Assert.False(scope.Guide(Autostar.Direction.North, 500, Autostar.Direction.East, 300));
            // The closed stream leaves the next connection's replies alone.
            Assert.True(scope.Connect("com7", ClientType.Guider, 0));
            Assert.Equal("Autostar", scope.ProdStr);
            Assert.Equal("30Ab", scope.VerStr);
            Assert.True(scope.DoesGuide);
            scope.DisConnect();
        }
    }

    [Fact]
    public void NetworkGpsScopeBelowGuidingFirmwareGuidesBySlewing()
    {
        using (var t = TelescopeStandIn.Net(15402, "LX2001", "1.7e"))
        {
            var scope = NewScope();
            Assert.True(scope.Connect("127.0.0.1", ClientType.Guider, 15400));
            // Product LX2001 is reported as LX200 GPS. Firmware 1.7e is below what the class
            // accepts for guide commands.
            Assert.Equal("LX200 GPS", scope.ProdStr);
            Assert.Equal("1.7e", scope.VerStr);
            Assert.False(scope.DoesGuide);
            // Pulses of 200 ms or less are dropped; longer ones become timed slews at speed 1.
            Assert.True(scope.Guide(Autostar.Direction.North, 150, Autostar.Direction.West, 400));
            // The 400 ms west pulse becomes a speed-1 slew (:RG#, :R1#) stopped by :Qw#. The 150
            // ms north pulse sends nothing.
            t.Received(":Mw#", ":RG#", ":R1#", ":Mw#", ":RG#", ":R1#", ":Qw#");
            Assert.DoesNotContain(":Mn#", t.Commands);
            scope.DisConnect();
        }
    }

    [Theory]
    [InlineData("com9")]
    [InlineData("127.0.0.1")]
    public void ScopeThatAnswersOnlyTheMountQueryIsClassic(string address)
    {
        using (var t = address == "com9" ? TelescopeStandIn.Serial("COM9", "", "", "A") : TelescopeStandIn.Net(15412, "", "", "A"))
        {
            var scope = NewScope();
            Assert.True(scope.Connect(address, ClientType.Guider, 15410));
            Assert.True(scope.Classic);
            Assert.Equal("LX200", scope.ProdStr);
            Assert.Equal("Classic", scope.VerStr);
            Assert.False(scope.DoesGuide);
            // A classic scope moves only the longer axis and gets all four stop commands.
            Assert.True(scope.Guide(Autostar.Direction.South, 600, Autostar.Direction.East, 300));
            // South at 600 ms outlasts east at 300 ms, so only the south axis gets a speed-1 slew
            // and its stop.
            t.Received(":Ms#", ":RG#", ":R1#", ":Qs#");
            Assert.True(scope.HaltMovement(Autostar.Direction.All));
            // The stops come in north, east, west, south order in place of :Q#.
            t.Received(":Qn#", ":Qe#", ":Qw#", ":Qs#");
            scope.DisConnect();
        }
    }

    [Fact]
    public void NetworkClientReportsMissingServerAndRefusedPassword()
    {
        var client = new NetScopeClient { RemoteOn = true };
        // Nothing listens on this port, so Connect reports ServerNotFound and the client stays
        // disconnected.
        Assert.Equal(Result.ServerNotFound, client.Connect("127.0.0.1", ClientType.Map, 15420));
        Assert.False(client.Connected);
        // The static Unused only supplies the ref length argument.
        Assert.Equal(Result.NotConnected, client.SendString(":GVP#", out _, ref Unused, 100));
        using (TelescopeStandIn.Net(15431, "Autostar", "30Ab", refuse: true))
            Assert.Equal(Result.PasswordRejected, client.Connect("127.0.0.1", ClientType.Handbox, 15430));
        // Autostar.Connect reports the same missing server as false.
        Assert.False(NewScope().Connect("127.0.0.1", ClientType.Map, 15420));
    }

    static int Unused = 1;

    [Fact]
    public void NetworkCommandsSentWhileATimedSlewHaltsArriveOnce()
    {
        using (var t = TelescopeStandIn.Net(15442, "Autostar", "30Ab"))
        {
            var scope = NewScope();
            Assert.True(scope.Connect("127.0.0.1", ClientType.Guider, 15440));
            // Each timed slew is stopped by its own thread while the next command is sent. The
            // counts below show that none of these commands is lost or repeated.
            Assert.True(scope.Slew(Autostar.Direction.East, 3, 300));
            System.Threading.Thread.Sleep(300);
            Assert.True(scope.Slew(Autostar.Direction.North, 3, 300));
            System.Threading.Thread.Sleep(300);
            Assert.True(scope.FocusHalt());
            t.Received(":FQ#");
            System.Threading.Thread.Sleep(500);
            // Lock commands are left out. Every other line starting with ':' is counted by its
            // text.
            var sent = t.Commands.Where(l => l.StartsWith(":") && !l.Contains(":LK")).GroupBy(l => l).ToDictionary(g => g.Key, g => g.Count());
            // Connecting asks :GVP# and :GVN# once. Each speed-3 slew sends its direction and
            // :RG#, :R3# twice, which gives four of each rate line for two slews.
            Assert.Equal(new Dictionary<string, int> { [":GVP#"] = 1, [":GVN#"] = 1, [":Me#"] = 2, [":Mn#"] = 2, [":RG#"] = 4, [":R3#"] = 4, [":Qe#"] = 1, [":Qn#"] = 1, [":FQ#"] = 1 }, sent);
            scope.DisConnect();
        }
    }

    [Fact]
    public void NetworkClientJoinsASplitAcknowledgementAndGivesUpWhenNoneComes()
    {
        // The scope is played by hand here, so its replies can be split and delayed.
        var listener = new TcpListener(IPAddress.Loopback, 15452);
        listener.Start();
        var received = new StringBuilder();
        new Thread(() =>
        {
            using (var peer = listener.AcceptTcpClient())
            {
                var s = peer.GetStream();
                Action<string> send = text => s.Write(Encoding.ASCII.GetBytes(text), 0, text.Length);
                send("OK");
                while (!received.ToString().EndsWith(":GVP#"))
                    received.Append((char)s.ReadByte());
                // "Yes#" in two parts, the reply right behind the second.
                send("Ye");
                Thread.Sleep(250);
                send("s#LX2001#");
                while (!received.ToString().EndsWith(":LK0#"))
                    received.Append((char)s.ReadByte());
                // The tail of an earlier reply comes before the next "Yes#"; later commands get no answer.
                while (!received.ToString().EndsWith(":Mn#:LK0#"))
                    received.Append((char)s.ReadByte());
                send("0#Yes#");
                Thread.Sleep(6000);
            }
        }) { IsBackground = true }.Start();
        var client = new NetScopeClient { RemoteOn = true };
        Assert.Equal(Result.OK, client.Connect("127.0.0.1", ClientType.Guider, 15450));
        string product = null;
        // Nine characters are asked for. The two halves of Yes# are joined and dropped, and only
        // LX2001# is returned.
        var ask = Task.Run(() => { int len = 9; client.SendString(":GVP#", out product, ref len, 1000); });
        Assert.True(ask.Wait(5000));
        Assert.Equal("LX2001#", product);
        // A length of 0 reads no reply. OK shows the acknowledgement was found behind the stray 0#
        // tail.
        var move = Task.Run(() => { int len = 0; return client.SendString(":Mn#", out string none, ref len, 100); });
        Assert.True(move.Wait(5000));
        Assert.Equal(Result.OK, move.Result);
        var halt = Task.Run(() => { int len = 0; return client.SendString(":Q#", out string none, ref len, 100); });
        Assert.True(halt.Wait(6000));
        // No acknowledgement comes for :Q#. The peer keeps the socket open for six seconds, so the
        // call ends with Timeout rather than a closed connection.
        Assert.Equal(Result.Timeout, halt.Result);
        // Every command arrives between :LK1# and :LK0#. Nothing after :Mn# is recorded because
        // the peer stops reading.
        Assert.Equal(":LK1#:GVP#:LK0#:LK1#:Mn#:LK0#", received.ToString());
        client.DisConnect();
        listener.Stop();
    }

    [Fact]
    public void SerialPortThatWillNotOpenOrNeverAnswersIsNotAScope()
    {
        var client = new SerialScopeClient { RemoteOn = true };
        // Nothing is linked as COM98, so the port cannot be opened and the client reports
        // NotConnected.
        Assert.Equal(Result.NotConnected, client.Connect("com98", ClientType.Guider, 0));
        Assert.False(client.Connected);
        using (TelescopeStandIn.Silent("COM10"))
            Assert.False(NewScope().Connect("com10", ClientType.Guider, 0));
    }

    [Fact]
    public void SerialStreamReadsWithinItsTimeouts()
    {
        using (TelescopeStandIn.Serial("COM8", "Autostar", "30Ab"))
        {
            var port = new SerialStream("COM8", FileAccess.ReadWrite, true);
            Assert.False(port.Closed);
            port.SetTimeouts(100, 100, 500, 100, 100);
            port.SetPortSettings(9600, SerialStream.FlowControl.None, SerialStream.Parity.None, 8, SerialStream.StopBits.One);
            port.Write(":GVP#");
            // The reply is shorter than asked for, so the read ends at the interval timeout.
            var watch = Stopwatch.StartNew();
            Assert.Equal(9, port.Read(out string product, 20));
            Assert.Equal("Autostar#", product);
            Assert.InRange(watch.ElapsedMilliseconds, 0, 1500);
            // Nothing arrives for a command without reply: the total timeout ends the read.
            port.Write(":FQ#");
            watch.Restart();
            // With nothing read, the count is 0 and the out string is "Error". The 700 ms lower
            // bound shows that the read waited for a timeout instead of returning at once.
            Assert.Equal(0, port.Read(out string none, 3));
            Assert.Equal("Error", none);
            Assert.InRange(watch.ElapsedMilliseconds, 700, 2000);
            port.Close();
            Assert.True(port.Closed);
        }
    }
}
