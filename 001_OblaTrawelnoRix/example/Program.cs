using System;
using System.IO;
using OblaTra.welnoRix;

// Stores a weather station's readouts and a mount's settings, then reads them back.
class Program
{
    static void Main()
    {
        string dir = Path.Combine(Path.GetTempPath(), "obla-example");
        Directory.CreateDirectory(dir);

        var weather = new WeatherEnvironment(Path.Combine(dir, "weather.db"));
        weather.DbDelete();
        weather.DbCreate();
        weather.DbOpen();
        int station = weather.AddDevice("Roof station", "on the mast", true, true, true);
        weather.AddReadout(station, DateTime.Now.AddHours(-1), 8.5, 1012.0, 71.0);
        weather.AddReadout(station, DateTime.Now, 7.9, 1012.4, 74.5);
        weather.GetReadouts(station, out var readouts);
        foreach (var r in readouts)
            Console.WriteLine("readout {0}: {1} C, {2} mb, {3} % at {4}", r.ReadoutIndex, r.TemperatureC, r.PressureMb, r.HumidityPercent, r.DateTimeString);
        weather.Dispose();

        var mount = new MountSettings(Path.Combine(dir, "mount.db"));
        mount.DbDelete();
        mount.DbCreate();
        mount.DbOpen();
        mount.UpdateApccValue("port", "name", "COM3");
        mount.UpdateApccValue("port", "name", "COM4");
        mount.GetApccValue("port", "name", out string port);
        Console.WriteLine("mount port: " + port);
        bool stored = mount.SetSite(new MountSettings.Site { Name = "Backyard", Description = "lawn", Longitude = "-71.06", Latitude = "42.36", ElevationMeters = 40, TimeZone = -5, TemperatureC = 8, PressureMb = 1012, HumidityPercent = 70 }, true);
        Console.WriteLine("site stored: " + stored);
        mount.Dispose();
    }
}
