/*
 * Exercises MountSettings against SQLite files in the temp directory: building the schema over a
 * file that already has data, writing and reading APCC section and property values, storing sites,
 * and what each call reports while no connection is open. Each test gets its own file from
 * NewFile, calls DbCreate before DbOpen where tables are needed, and ends with Dispose before
 * DbDelete so the file is closed before it is removed. Scalar runs raw SQL over the class's
 * DbConnection, so the tests can check what was written without going through the class's own
 * getters.
 */
using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.IO;
using OblaTra.welnoRix;
using Xunit;

public class MountSettingsTests
{
    /// <summary>
    /// A new GUID name on each call keeps tests from sharing a database file.
    /// </summary>
    static string NewFile() => Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".db");

    /// <summary>
    /// Returns the first column of the first row. It also runs CREATE and INSERT statements, whose
    /// result is ignored.
    /// </summary>
    static object Scalar(SQLiteConnection c, string sql)
    {
        using (var cmd = c.CreateCommand())
        {
            cmd.CommandText = sql;
            return cmd.ExecuteScalar();
        }
    }

    [Fact]
    public void CreateAddsMissingTablesAndKeepsExistingOnes()
    {
        string file = NewFile();
        // The table is made through a separate connection before MountSettings sees the file.
        // Leaving the using block closes that connection, which frees the file for DbCreate.
        using (var c = new SQLiteConnection("Data Source=" + file + ";"))
        {
            c.Open();
            // APCC is built here with the columns the class reads, so DbCreate has to leave this
            // table and its row in place instead of replacing it.
            Scalar(c, "CREATE TABLE APCC (ApccIndex INTEGER PRIMARY KEY, Section TEXT, Property TEXT, Value TEXT)");
            Scalar(c, "INSERT INTO APCC (Section, Property, Value) VALUES ('kept', 'p', 'v')");
        }
        var ms = new MountSettings(file);
        Assert.True(ms.DbCreate(), ms.LastError);
        Assert.True(ms.DbOpen());
        // After creation there are twelve user tables, APCC included. sqlite_sequence is SQLite's
        // own table for AUTOINCREMENT counters, so it is left out of the count.
        Assert.Equal(12L, Scalar(ms.DbConnection, "SELECT count(*) FROM sqlite_master WHERE type = 'table' AND name <> 'sqlite_sequence'"));
        Assert.True(ms.GetApccValue("kept", "p", out string value));
        Assert.Equal("v", value);
        // Table is back-quoted because it is an SQL keyword. The insert shows that DbCreate made
        // PropertyChangedEvent with these columns.
        Scalar(ms.DbConnection, "INSERT INTO PropertyChangedEvent (DateTime, `Table`, Property, OldValue, NewValue) VALUES ('now', 'APCC', 'p', 'v', 'w')");
        Assert.Equal("w", Scalar(ms.DbConnection, "SELECT NewValue FROM PropertyChangedEvent"));
        // Dispose closes the connection before DbDelete removes the file.
        ms.Dispose();
        ms.DbDelete();
    }

    [Fact]
    public void StoresApccValuesAndSites()
    {
        var ms = new MountSettings(NewFile());
        Assert.True(ms.DbCreate());
        Assert.True(ms.DbOpen());
        try
        {
            // A second open is refused and the first connection stays in use.
            Assert.False(ms.DbOpen());
            // Both transaction calls return 0 here. With no database open they return -1, as the
            // last test shows.
            Assert.Equal(0, ms.BeginTransaction());
            // A new section and property pair returns the index of its new row: 1 here, then 2 for
            // the next.
            Assert.Equal(1, ms.UpdateApccValue("mount", "port", "COM3"));
            Assert.Equal(2, ms.UpdateApccValue("site", "name", "Home"));
            Assert.Equal(0, ms.EndTransaction());
            // An existing section and property is updated in place.
            Assert.Equal(1, ms.UpdateApccValue("mount", "port", "COM4"));
            // A second property under a section gets a row of its own, found again in any case.
            Assert.Equal(3, ms.UpdateApccValue("Mount", "Baud", "9600"));
            // This update matches the third row but still returns 1. For updates, the result is a
            // changed-row count rather than the index that new rows return.
            Assert.Equal(1, ms.UpdateApccValue("mount", "BAUD", "4800"));
            Assert.True(ms.GetApccValue("MOUNT", "baud", out string baud));
            Assert.Equal("4800", baud);
            // The APCC overload returns the whole row. Its ID, read through GetProperty, is the
            // index that was returned when the row was made.
            Assert.True(ms.GetApccValue("MOUNT", "Port", out MountSettings.APCC apcc));
            Assert.Equal("COM4", apcc.Value);
            Assert.Equal(1, apcc.GetProperty("ID"));
            // When nothing matches, the call returns false and the out value is an empty string.
            Assert.False(ms.GetApccValue("none", "port", out string missing));
            Assert.Equal("", missing);
            // There are three rows: mount/port, site/name and mount/baud. The updates added none.
            Assert.True(ms.GetAllApccValues(out List<MountSettings.APCC> values));
            Assert.Equal(3, values.Count);

            // Longitude and Latitude are strings, while the other measurements are numbers.
            var site = new MountSettings.Site { Name = "Backyard", Description = "lawn", Longitude = "-71.1", Latitude = "42.3", ElevationMeters = 45, TimeZone = -5, TemperatureC = 10, PressureMb = 1013, HumidityPercent = 60 };
            // Passing true adds the site as a new row. SetSite returns only a bool, so the new
            // row's ID is read back from Sites by name.
            Assert.True(ms.SetSite(site, true));
            site.ID = Convert.ToInt32(Scalar(ms.DbConnection, "SELECT SitesIndex FROM Sites WHERE Name = 'Backyard'"));
            site.ElevationMeters = 52.5;
            // Without the flag, the row with the site's ID is updated. The row count stays at one
            // and the elevation becomes 52.5.
            Assert.True(ms.SetSite(site));
            Assert.Equal(1L, Scalar(ms.DbConnection, "SELECT count(*) FROM Sites"));
            Assert.Equal(52.5, Scalar(ms.DbConnection, "SELECT ElevationMeters FROM Sites"));
            // A site without a name cannot be stored.
            Assert.False(ms.SetSite(new MountSettings.Site()));
        }
        finally
        {
            // The finally block closes and deletes the file even when an assertion fails.
            ms.Dispose();
            ms.DbDelete();
        }
    }

    [Fact]
    public void ReadingAValueLeavesTheFileFreeForTheNextWriter()
    {
        string file = NewFile();
        var first = new MountSettings(file);
        Assert.True(first.DbCreate());
        Assert.True(first.DbOpen());
        Assert.Equal(1, first.UpdateApccValue("mount", "port", "COM3"));
        // The read is the last call before Dispose. Anything it left open would still hold the
        // file when the second instance writes to it.
        Assert.True(first.GetApccValue("mount", "port", out string port));
        first.Dispose();
        var next = new MountSettings(file);
        // There is no DbCreate here. The tables made by the first instance are reused, and the
        // update hits the existing row, returning 1.
        Assert.True(next.DbOpen());
        Assert.Equal(1, next.UpdateApccValue("mount", "port", "COM4"));
        next.Dispose();
        next.DbDelete();
    }

    [Fact]
    public void CallsOnAClosedDatabaseReportIt()
    {
        var ms = new MountSettings(NewFile());
        // DbOpen on a file that was never created fails but leaves LastError empty.
        Assert.False(ms.DbOpen());
        Assert.Equal("", ms.LastError);
        // Calls that return an integer report the closed database with -1; calls that return a
        // bool report it with false. Both set LastError.
        Assert.Equal(-1, ms.UpdateApccValue("a", "b", "c"));
        Assert.Equal("Database not open!", ms.LastError);
        Assert.False(ms.GetAllApccValues(out _));
        Assert.Equal("Database not open!", ms.LastError);
        Assert.False(ms.GetApccValue("a", "b", out string _));
        Assert.Equal("Database not open!", ms.LastError);
        Assert.Equal(-1, ms.BeginTransaction());
        Assert.Equal(-1, ms.EndTransaction());
        Assert.Equal("Database not open!", ms.LastError);
    }
}
