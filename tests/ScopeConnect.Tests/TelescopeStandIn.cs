using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;

/// <summary>
/// Runs the telescope stand-in (stubs/Telescope) for a test, on a pseudo-terminal linked as a COM
/// port in the working directory or on a loopback port, and collects the commands it logs.
/// </summary>
public sealed class TelescopeStandIn : IDisposable
{
    static readonly string Exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Telescope.exe");
    readonly Process process;
    readonly List<string> log = new List<string>();
    string link;

    TelescopeStandIn(string file, string args, Func<TelescopeStandIn, bool> ready)
    {
        process = Process.Start(new ProcessStartInfo(file, args) { UseShellExecute = false, RedirectStandardError = true });
        process.ErrorDataReceived += (s, e) => { if (e.Data != null) lock (log) log.Add(e.Data); };
        process.BeginErrorReadLine();
        for (int i = 0; i < 100 && !ready(this); i++)
            Thread.Sleep(100);
    }

    public static TelescopeStandIn Serial(string port, string product, string version, string mount = "P")
    {
        // socat takes '"…"' as one word, so an empty product stays an argument.
        return Pty(port, $"\"EXEC:mono {Exe} serial '\\\"{product}\\\"' '\\\"{version}\\\"' {mount}\"");
    }

    /// <summary>A port that nothing answers: its pseudo-terminal is linked to another that nobody reads.</summary>
    public static TelescopeStandIn Silent(string port) => Pty(port, "pty,raw,echo=0");

    static TelescopeStandIn Pty(string port, string peer)
    {
        string link = Path.Combine(Environment.CurrentDirectory, port);
        File.Delete(link);
        return new TelescopeStandIn("socat", $"pty,link={link},raw,echo=0 {peer}", s => File.Exists(link)) { link = link };
    }

    public static TelescopeStandIn Net(int port, string product, string version, string mount = "P", bool refuse = false)
    {
        return new TelescopeStandIn("mono", $"{Exe} net {port} \"{product}\" {version} {mount}{(refuse ? " refuse" : "")}",
            s => s.Commands.Any(l => l.StartsWith("net: listening")));
    }

    public string[] Commands
    {
        get { lock (log) return log.ToArray(); }
    }

    /// <summary>Waits up to two seconds for the log to hold these lines in a row, lock commands aside.</summary>
    public void Received(params string[] lines)
    {
        for (int i = 0; i < 40; i++)
        {
            string[] got = Commands.Where(l => !l.Contains(":LK")).ToArray();
            if (Enumerable.Range(0, got.Length).Any(start => got.Skip(start).Take(lines.Length).SequenceEqual(lines)))
                return;
            Thread.Sleep(50);
        }
        throw new Xunit.Sdk.XunitException("expected " + string.Join(" ", lines) + "\nreceived " + string.Join(" ", Commands));
    }

    public void Dispose()
    {
        if (!process.HasExited)
            process.Kill();
        process.WaitForExit(5000);
        if (link != null)
            File.Delete(link);
    }
}
