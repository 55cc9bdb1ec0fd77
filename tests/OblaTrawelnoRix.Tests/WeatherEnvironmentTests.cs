/*
 * Checks WeatherEnvironment's device and readout storage in a temp SQLite file. The tests add
 * devices and timed readouts, filter readouts by device, by an SQL condition and by date, then
 * delete and purge them and reset the readout index once the table is empty. DbCreate then DbOpen
 * must come first. With no connection open, calls return -1 or false and set LastError to
 * "Database not open!". Each test cleans up with Dispose followed by DbDelete.
 */
using System;
using System.Collections.Generic;
using System.IO;
using OblaTra.welnoRix;
using Xunit;

public class WeatherEnvironmentTests
{
    static string NewFile() => Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".db");

    [Fact]
    public void StoresDevicesAndReadoutsAndQueriesThem()
    {
        var db = new WeatherEnvironment(NewFile());
        Assert.True(db.DbCreate(), db.LastError);
        Assert.True(db.DbOpen(), db.LastError);
        try
        {
            Assert.Equal(0, db.BeginTransaction());
            // AddDevice returns the new device's id, which every readout call below takes as its
            // device. The third flag is what HasHumidityReadout reports, as 0 or 1.
            int roof = db.AddDevice("Roof", "mast", true, true, false);
            int dome = db.AddDevice("Dome", "", true, false, true);
            Assert.Equal(0, db.EndTransaction());
            Assert.True(db.GetDevices(out List<WeatherEnvironment.Device> devices));
            // Devices come back in the order they were added.
            Assert.Equal(new[] { "Roof", "Dome" }, devices.ConvertAll(d => d.DeviceName));
            Assert.Equal(0, devices[0].HasHumidityReadout);
            Assert.Equal(1, devices[1].HasHumidityReadout);

            // The readouts fall at this hour, three hours later past midnight (one per device),
            // and at the same hour a day later.
            var t0 = new DateTime(2026, 3, 1, 22, 0, 0);
            db.AddReadout(roof, t0, 5.5, 1010, 80);
            db.AddReadout(roof, t0.AddHours(3), 3.0, 1011, 85);
            db.AddReadout(dome, t0.AddHours(3), 12.0, 1011, 40);
            db.AddReadout(roof, t0.AddDays(1), 1.0, 1012, 90);

            // A device of -1 selects the readouts of every device.
            Assert.True(db.GetReadouts(-1, out var all));
            Assert.Equal(4, all.Count);
            // The optional last argument is an SQL condition over readout columns, added to the
            // device filter. Of the roof's 5.5, 3.0 and 1.0, only 3.0 and 1.0 pass.
            Assert.True(db.GetReadouts(roof, out var roofs, "TemperatureC < 4"));
            Assert.Equal(new[] { 3.0, 1.0 }, roofs.ConvertAll(r => r.TemperatureC));
            // The date is stored as a year-month-day number and the time as hours, minutes and
            // seconds packed into one number, so 01:00:00 becomes 10000.
            Assert.Equal(20260302, roofs[0].YearMonthDay);
            Assert.Equal(10000, roofs[0].HourMinSecs);

            // After 01:00 on the 2nd (across midnight) and at exactly that time.
            Assert.True(db.GetReadoutsAfterDate(t0.AddHours(3), -1, out var after));
            // Three readouts match: both at 01:00 and the roof's one a day later. The 22:00
            // readout of the day before is left out, even though its time number is larger.
            Assert.Equal(3, after.Count);
            Assert.True(db.GetReadoutsAfterDate(t0.AddHours(3), dome, out after));
            Assert.Single(after);

            // A readout exactly at the date is kept.
            Assert.Equal(1, db.PurgeReadoutsBeforeDate(roof, t0.AddHours(3)));
            // After the purge, the roof keeps 3.0 and 1.0. Only 3.0 is above 2.
            Assert.Equal(1, db.DeleteDeviceReadouts(roof, "TemperatureC > 2"));
            // Only the device row goes; the dome's readout remains. The readout table is therefore
            // not empty, and the reset is refused.
            Assert.Equal(1, db.DeleteDevice(dome));
            Assert.False(db.ResetReadoutTablePrimaryIndexIfEmpty());
            Assert.Equal(1, db.DeleteDeviceReadouts(dome));
            Assert.Equal(1, db.DeleteDeviceReadouts(roof));
            // With the last two readouts deleted, the reset succeeds, and the next AddReadout gets
            // index 1 again.
            Assert.True(db.ResetReadoutTablePrimaryIndexIfEmpty());
            Assert.Equal(1, db.AddReadout(roof, t0, 0, 0, 0));
        }
        finally
        {
            db.Dispose();
            db.DbDelete();
        }
    }

    [Fact]
    public void EveryCallOnAClosedDatabaseReportsIt()
    {
        var db = new WeatherEnvironment(NewFile());
        Assert.False(db.DbOpen());
        Assert.Equal(-1, db.BeginTransaction());
        Assert.Equal("Database not open!", db.LastError);
        Assert.Equal(-1, db.AddDevice("x", "", false, false, false));
        Assert.Equal("Database not open!", db.LastError);
        Assert.Equal(-1, db.AddReadout(1, DateTime.Now, 0, 0, 0));
        Assert.False(db.GetDevices(out _));
        Assert.Equal("Database not open!", db.LastError);
        Assert.False(db.GetReadoutsAfterDate(DateTime.Now, -1, out _));
        Assert.Equal(-1, db.PurgeReadoutsBeforeDate(-1, DateTime.Now));
        Assert.Equal("Database not open!", db.LastError);
        Assert.Equal(-1, db.DeleteDevice(1));
        Assert.Equal(-1, db.EndTransaction());
        Assert.Equal("Database not open!", db.LastError);
    }

    [Fact]
    public void SecondOpenIsRefused()
    {
        var db = new WeatherEnvironment(NewFile());
        Assert.True(db.DbCreate());
        Assert.True(db.DbOpen());
        // A second instance opens its own connection to the same file.
        var other = new WeatherEnvironment(db.DbFilename);
        Assert.True(other.DbOpen());
        // The repeated open on the first instance is refused, but its original connection keeps
        // working for GetDevices.
        Assert.False(db.DbOpen());
        Assert.Equal("Database already opened", db.LastError);
        Assert.True(db.GetDevices(out _), db.LastError);
        other.Dispose();
        db.Dispose();
        // Both instances are disposed before the file is deleted.
        Assert.True(db.DbDelete());
    }
}
