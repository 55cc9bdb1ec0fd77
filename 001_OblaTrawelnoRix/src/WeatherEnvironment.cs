/*
 * Stores weather readings from named devices in a SQLite file and reads, filters and purges them
 * again. The caller calls DbCreate once to build the Devices and Readouts tables, then DbOpen to
 * hold one shared connection. AddDevice, AddReadout, the query methods and the delete methods all
 * run on that connection, optionally between BeginTransaction and EndTransaction, and Dispose
 * releases it. Every public operation first clears _LastError and records an exception message
 * there instead of throwing, signalling failure through a false or -1 result. Dates are kept as
 * two integers, YearMonthDay and HourMinSec, so that time-range filters are plain integer
 * comparisons in SQL.
 */
using System;
using System.Data.SQLite;

namespace OblaTra.welnoRix
{
    public class WeatherEnvironment
    {
        /// <summary>
        /// Non-null only while the database is open; every query and update method checks it and
        /// fails with "Database not open!" when it is null.
        /// </summary>
        private SQLiteConnection _DbConnection;
        /// <summary>
        /// Set once by the constructor and used for every existence check, delete and connection
        /// string.
        /// </summary>
        private string _DatabaseFilename = "";

        /// <summary>
        /// Cleared at the start of each public operation, so it describes only the most recent
        /// call; an empty value after a false result means the method failed without an exception.
        /// </summary>
        private string _LastError = "";


        /// <summary>
        /// file name of data that this object is handling
        /// </summary>
        public string DbFilename
        {
            get { return _DatabaseFilename; }
        }

        /// <summary>
        /// the sqlite connection whilst database is opened
        /// </summary>
        public SQLiteConnection DbConnection { get { return _DbConnection; } }

        /// <summary>
        /// last error encountered
        /// </summary>
        public string LastError { get { return _LastError; } }

        /// <summary>
        /// Constructor requires a filename
        /// </summary>
        public WeatherEnvironment(string Filename)
        {
            _DatabaseFilename = Filename;
        }

        /// <summary>
        /// Checks for presence of database file
        /// </summary>
        public bool DbExists()
        {
            // Only the file's presence is checked, not whether it holds the expected tables.
            if (!System.IO.File.Exists(DbFilename))
                return false;
            return true;
        }
        /// <summary>
        /// Deletes database given just a filename
        /// </summary>
        /// <returns>true on success or false otherwise</returns>

        public bool DbDelete()
        {
            _LastError = "";
            // A missing file gives false with _LastError left empty.
            if (DbExists())
            {
                try
                {
                    // If the file is still in use, for example while a connection is open, the
                    // exception message is kept in _LastError and the method returns false.
                    System.IO.File.Delete(_DatabaseFilename);
                    return true;
                }
                catch (Exception e)
                {
                    _LastError = e.Message;
                }
            }

            return false;
        }

        /// <summary>
        /// Creates the database tables and fields
        /// </summary>

        public bool DbCreate()
        {
            _LastError = "";

            try
            {
                // SQLite creates the file if it does not exist; if the tables already exist, the
                // first CREATE TABLE throws and the catch below reports it.
                _DbConnection = new SQLiteConnection();
                _DbConnection.ConnectionString = "Data Source=" + _DatabaseFilename + ";";

                _DbConnection.Open();

                using SQLiteCommand sqlite_cmd = _DbConnection.CreateCommand();

                // Column order here matters: GetDevices reads columns by position 0 to 5 in this
                // order. The three Has* flags are stored as integers 0 or 1.
                sqlite_cmd.CommandText = "CREATE TABLE Devices(DeviceIndex INTEGER PRIMARY KEY AUTOINCREMENT, DeviceName TEXT, ExtraDescription TEXT, " +
                    "HasTemperatureReadout INTEGER, HasPressureReadout INTEGER, HasHumidityReadout INTEGER);";

                // Devices(DeviceIndex, DeviceName, ExtraDescription, HasTemperatureReadout, HasPressureReadout, HasHumidityReadout)

                sqlite_cmd.ExecuteNonQuery();

                // GetReadouts and GetReadoutsAfterDate read these eight columns by position, so
                // reordering them breaks those readers. AUTOINCREMENT keeps a counter in
                // sqlite_sequence, which ResetReadoutTablePrimaryIndexIfEmpty relies on.
                sqlite_cmd.CommandText = "CREATE TABLE Readouts(ReadoutIndex INTEGER PRIMARY KEY AUTOINCREMENT, DeviceIndex INTEGER, DateTimeString TEXT, " +
                    "YearMonthDay INTEGER, HourMinSec INTEGER, TemperatureC REAL, PressureMb REAL, HumidityPercent REAL,  FOREIGN KEY(DeviceIndex) REFERENCES Devices(DeviceIndex));";

                sqlite_cmd.ExecuteNonQuery();

                sqlite_cmd.Dispose();
                // On success the connection is closed and dropped again, so the caller must still
                // call DbOpen before adding data.
                _DbConnection.Dispose();
                _DbConnection = null;
                return true;

            }
            catch (Exception e)
            {
                // A failed create leaves no open connection behind, so DbOpen can open the file.
                _DbConnection?.Dispose();
                _DbConnection = null;
                _LastError = e.Message;
            }

            return false;
        }
        /// <summary>
        /// Opens database
        /// </summary>
        public bool DbOpen()
        {
            _LastError = "";
            // A missing file gives false with an empty _LastError; DbCreate has to run first.
            if (DbExists())
            {
                try
                {
                    // Only one connection per object: a second DbOpen without Dispose in between
                    // is refused.
                    if (_DbConnection == null)
                    {
                        _DbConnection = new SQLiteConnection();
                        _DbConnection.ConnectionString = "Data Source=" + _DatabaseFilename + ";";
                        _DbConnection.Open();
                    }
                    else
                    {
                        // The open connection stays in use.
                        _LastError = "Database already opened";
                        return false;
                    }

                    return true;
                }
                catch (Exception e)
                {
                    // After a failed Open the object counts as closed, so a later DbOpen may try
                    // again.
                    _DbConnection = null;
                    _LastError = e.Message;
                }
            }

            return false;
        }


        /// <summary>
        /// Closes database and disposes of database connection etc.
        /// </summary>

        public void Dispose()
        {
            _LastError = "";
            if (_DbConnection != null)
            {
                try
                {
                    _DbConnection.Close();
                    _DbConnection.Dispose();
                }
                catch (Exception e)
                {
                    _LastError = e.Message;

                }
                finally
                {
                    // Runs even when Close or Dispose throws, so the object always ends up closed
                    // and DbOpen can reopen the file.
                    _DbConnection = null;
                }
            }
        }


        /// <summary>
        /// Start transaction to reduce data check write overhead
        /// </summary>

        public int BeginTransaction()
        {
            // Returns 0 on success or -1 on failure, including when no connection is open.
            _LastError = "";
            int ret = 0;
            try
            {
                // The transaction lives on the shared connection, so every Add and Delete call
                // made before EndTransaction belongs to it.
                if (_DbConnection != null)
                {
                    System.Data.Common.DbCommand sqlite_cmd = _DbConnection.CreateCommand();

                    sqlite_cmd.CommandText = "BEGIN TRANSACTION";

                    // The provider answers -1 for BEGIN, which this method keeps for failure.
                    sqlite_cmd.ExecuteNonQuery();
                }
                else
                    throw new Exception("Database not open!");
            }
            catch (Exception e)
            {
                _LastError = e.Message;
                ret = -1;
            }

            return ret;


        }

        /// <summary>
        /// End a transaction and commit all data to disk
        /// </summary>

        public int EndTransaction()
        {
            // Commits whatever BeginTransaction started; returns 0 on success or -1 if no
            // connection is open or the commit fails, for example when no transaction is active.
            _LastError = "";
            int ret = 0;
            try
            {
                if (_DbConnection != null)
                {
                    System.Data.Common.DbCommand sqlite_cmd = _DbConnection.CreateCommand();

                    sqlite_cmd.CommandText = "COMMIT TRANSACTION";

                    sqlite_cmd.ExecuteNonQuery();
                }
                else
                    throw new Exception("Database not open!");
            }
            catch (Exception e)
            {
                _LastError = e.Message;
                ret = -1;
            }

            return ret;
        }

        /// <summary>
        /// add a row to Devices table
        /// </summary>
        /// <returns>index of the new device or -1 on error</returns>

        public int AddDevice(string deviceName, string extraDescription, bool hasTemperatureReadout, bool hasPressureReadout, bool hasHumidityReadout)
        {
            _LastError = "";
            // Starts at 0 but is overwritten by the new rowid or by -1; since AUTOINCREMENT starts
            // at 1, any valid result is at least 1.
            int ret = 0;
            try
            {
                if (_DbConnection != null)
                {
                    SQLiteCommand sqlite_cmd = _DbConnection.CreateCommand();
                    // The INSERT and the SELECT run as one command on the same connection, so
                    // last_insert_rowid returns the DeviceIndex just assigned and ExecuteScalar
                    // hands it back.
                    sqlite_cmd.CommandText = "INSERT INTO Devices(DeviceName, ExtraDescription, HasTemperatureReadout, HasPressureReadout, HasHumidityReadout) VALUES (@name, @extra, @hasTemp, @hasPress, @hasHum); SELECT last_insert_rowid();";

                    sqlite_cmd.Parameters.AddWithValue("@name", deviceName);
                    sqlite_cmd.Parameters.AddWithValue("@extra", extraDescription);
                    // The bools are stored as 1 or 0 to match the INTEGER flag columns.
                    sqlite_cmd.Parameters.AddWithValue("@hasTemp", hasTemperatureReadout ? 1 : 0);
                    sqlite_cmd.Parameters.AddWithValue("@hasPress", hasPressureReadout ? 1 : 0);
                    sqlite_cmd.Parameters.AddWithValue("@hasHum", hasHumidityReadout ? 1 : 0);
                    ret = Convert.ToInt32(sqlite_cmd.ExecuteScalar());
                }
                else
                    throw new Exception("Database not open!");
            }
            catch (Exception e)
            {
                _LastError = e.Message;
                ret = -1;
            }

            return ret;
        }

        /// <summary>
        /// One row of the Devices table as returned by GetDevices; the flags are kept as 0 or 1
        /// integers even though the constructor takes bools.
        /// </summary>
        public class Device
        {
            public int DeviceIndex { get; set; }
            public string DeviceName { get; set; }
            public string ExtraDescription { get; set; }
            public int HasTemperatureReadout { get; set; }
            public int HasPressureReadout { get; set; }
            public int HasHumidityReadout { get; set; }

            public Device(int index_, string name_, string extra_, bool hasTemp_, bool hasPress_, bool hasHum_)
            {
                DeviceIndex = index_;
                DeviceName = name_;
                ExtraDescription = extra_;
                // true becomes 1 and false becomes 0, matching how AddDevice writes the columns.
                HasTemperatureReadout = hasTemp_ ? 1 : 0;
                HasPressureReadout = hasPress_ ? 1 : 0;
                HasHumidityReadout = hasHum_ ? 1 : 0;
            
            }

        }

        /// <summary>
        /// Add a row to Readouts table
        /// </summary>
        /// <returns>index of the new readout or -1 on error</returns>

        public object AddReadout(int nDevice, DateTime t, double temperatureC, double pressureMb, double humidityPercent)
        {
            // The result is an int boxed as object: the new ReadoutIndex, or -1 on failure.
            _LastError = "";
            int ret = 0;
            try
            {
                if (_DbConnection != null)
                {
                    SQLiteCommand sqlite_cmd = _DbConnection.CreateCommand();

                    // Like AddDevice, the trailing SELECT last_insert_rowid() returns the index
                    // assigned to this row.
                    sqlite_cmd.CommandText = "INSERT INTO Readouts(DeviceIndex, DateTimeString, YearMonthDay, " +
                        "HourMinSec, TemperatureC, PressureMb, HumidityPercent) VALUES " +
                        "(@DeviceIndex, @DateTimeString, @YearMonthDay, @HourMinSec, @TemperatureC, @PressureMb, @HumidityPercent); SELECT last_insert_rowid();";

                    sqlite_cmd.Parameters.AddWithValue("@DeviceIndex", nDevice);
                    // This text uses the current culture's default DateTime format and is only
                    // stored for display; all date filtering uses the two integer columns below.
                    sqlite_cmd.Parameters.AddWithValue("@DateTimeString", t.ToString());
                    // For example, a reading taken at 9:05:30 on the 4th day of month 7 stores
                    // YearMonthDay as year*10000+704 and HourMinSec as 90530.
                    sqlite_cmd.Parameters.AddWithValue("@YearMonthDay",YMD(t));
                    sqlite_cmd.Parameters.AddWithValue("@HourMinSec", HMS(t));
                    sqlite_cmd.Parameters.AddWithValue("@TemperatureC", temperatureC);
                    sqlite_cmd.Parameters.AddWithValue("@PressureMb", pressureMb);
                    sqlite_cmd.Parameters.AddWithValue("@HumidityPercent", humidityPercent);


                    ret = Convert.ToInt32(sqlite_cmd.ExecuteScalar());
                }
                else
                    throw new Exception("Database not open!");
            }
            catch (Exception e)
            {
                _LastError = e.Message;
                ret = -1;
            }

            return ret;
        }

        /// <summary>
        /// One row of the Readouts table, filled by position from SELECT * in GetReadouts and
        /// GetReadoutsAfterDate.
        /// </summary>
        public class Readout
        {
            public int ReadoutIndex { get; set; }
            public int DeviceIndex { get; set; }
            public string DateTimeString { get; set; }
            public int YearMonthDay { get; set; }
            public int HourMinSecs { get; set; }

            public double TemperatureC { get; set; }
            public double PressureMb { get; set; }
            public double HumidityPercent { get; set; }

            public Readout(int index_, int device_, string datetime_, int ymd_, int hms_, double temp_, double press_, double hum_)
            {
                ReadoutIndex = index_;
                DeviceIndex = device_;
                DateTimeString = datetime_;
                YearMonthDay = ymd_;
                HourMinSecs = hms_;
                TemperatureC = temp_;
                PressureMb = press_;
                HumidityPercent = hum_;
            }
        }

        /// <summary>
        /// Packs the date as YYYYMMDD digits. Since month*100+day never reaches 10000, integer
        /// order matches calendar order, which the range queries depend on.
        /// </summary>
        int YMD(DateTime t)
        {
            return t.Year * 10000 + t.Month * 100 + t.Day;
        }

        /// <summary>
        /// Packs the time of day as HHMMSS; for 23:59:59 this gives 235959, so values stay below
        /// 240000 and sort in time order. Fractions of a second are dropped.
        /// </summary>
        int HMS(DateTime t)
        {
            return t.Hour * 10000 + t.Minute * 100 + t.Second;
        }


          
        /// <summary>
        /// Returns true only when the database is open and Readouts holds no rows, after removing
        /// the table's AUTOINCREMENT counter so the next AddReadout starts again at index 1.
        /// </summary>
        public bool ResetReadoutTablePrimaryIndexIfEmpty()
        {
            _LastError = "";
            try
            {
                if (_DbConnection != null)
                {
                   System.Collections.Generic.List<WeatherEnvironment.Readout> readouts = null;
                    
                   // GetReadouts loads every readout just to count them; if it fails, its own
                   // error text stays in _LastError. With no connection the method returns false
                   // with an empty _LastError.
                   if (GetReadouts(-1, out readouts, "") && readouts.Count == 0)
                   {
                       System.Data.Common.DbCommand cmd = _DbConnection.CreateCommand();

                       cmd.CommandText = "delete from sqlite_sequence where name='Readouts';";

                       cmd.ExecuteNonQuery();

                       return true;
                   }                  
                }
               
            }
            catch (Exception e)
            {
                _LastError = e.Message;
               
            }

            return false;

        }


        /// <summary>
        /// Returns true with every device in table order, or false with _LastError set; on a
        /// failure part-way through, devices may already hold the rows read so far.
        /// </summary>
        public bool GetDevices( out System.Collections.Generic.List<WeatherEnvironment.Device> devices)
        {
            _LastError = "";
            devices = new System.Collections.Generic.List<WeatherEnvironment.Device>();

            try
            {
                if (_DbConnection != null)
                {
                    using SQLiteCommand cmd= _DbConnection.CreateCommand();

                    cmd.CommandText = "SELECT * FROM Devices";
                    using SQLiteDataReader rd = cmd.ExecuteReader();

                    while (rd.Read())
                    {
                        // Each value goes through a string and is parsed back; a NULL flag column
                        // becomes an empty string and makes int.Parse throw, so the whole call
                        // fails.
                        WeatherEnvironment.Device device = new Device(int.Parse( Convert.ToString(rd[0])),
                            Convert.ToString(rd[1]),
                            Convert.ToString(rd[2]),
                            int.Parse(Convert.ToString(rd[3])) != 0,
                            int.Parse(Convert.ToString(rd[4])) != 0,
                            int.Parse(Convert.ToString(rd[5])) != 0
                            );

                        devices.Add(device);
                    }

                    return true;
                }
                else
                    throw new Exception("Database not open!");
            }
            catch (Exception e)
            {
                _LastError = e.Message;
            }

            return false;
        }


        /// <summary>
        /// nDevice below 0 means all devices. The time bound is inclusive, to the second: a readout
        /// stored exactly at t is returned.
        /// </summary>
        public bool GetReadoutsAfterDate(DateTime t, int nDevice, out System.Collections.Generic.List<WeatherEnvironment.Readout> readouts)
        {
            _LastError = "";
            readouts = new System.Collections.Generic.List<WeatherEnvironment.Readout>();

            try
            {
                if (_DbConnection != null)
                {
                    int dt = YMD(t);
                    int ht = HMS(t);


                    using SQLiteCommand cmd = _DbConnection.CreateCommand();

                    // The parenthesized OR compares the date first and the time only on the same
                    // day. For t on day D at 12:00:00, rows from day D+1 at 01:00:00 pass the
                    // first test and rows from day D at 11:59:59 fail both.
                    string sql = "SELECT * FROM Readouts WHERE ((YearMonthDay > @YMD) OR (YearMonthDay = @YMD AND HourMinSec >= @HMS)) ";
                    if (nDevice >= 0)
                    {
                        sql += " AND DeviceIndex=@Device ";
                    }

                    // Ordered by ReadoutIndex, which is insertion order, not by the stored date.
                    sql += " Order By ReadoutIndex;";

                    cmd.CommandText = sql;

                    if (nDevice >= 0)
                    {
                        cmd.Parameters.AddWithValue("@Device", nDevice);
                    }

                    cmd.Parameters.AddWithValue("@YMD", dt);
                    cmd.Parameters.AddWithValue("@HMS", ht);
                    using SQLiteDataReader rd = cmd.ExecuteReader();

                    while (rd.Read())
                    {
                        WeatherEnvironment.Readout readout = new Readout(int.Parse(Convert.ToString(rd[0])),
                            int.Parse(Convert.ToString(rd[1])), Convert.ToString(rd[2]), int.Parse(Convert.ToString(rd[3])), int.Parse(Convert.ToString(rd[4])),
                            double.Parse(Convert.ToString(rd[5])), double.Parse(Convert.ToString(rd[6])), double.Parse(Convert.ToString(rd[7])));
                        readouts.Add(readout);
                    }

                    return true;
                }
                else
                    throw new Exception("Database not open!");
            }
            catch (Exception e)
            {
                _LastError = e.Message;
            }

            return false;
        }

        /// <summary>
        /// Deletes readouts strictly before dt, the exact complement of what GetReadoutsAfterDate
        /// returns for the same dt and device. Returns the number of rows deleted, or -1 on
        /// failure. nDevice below 0 purges all devices.
        /// </summary>
        public int PurgeReadoutsBeforeDate(int nDevice, DateTime dt)
        {
            _LastError = "";
             int ret = -1;
            try
            {
                if (_DbConnection != null)
                {

                    int ymd = YMD(dt);
                    int hms = HMS(dt);
                    SQLiteCommand cmd = _DbConnection.CreateCommand();

                    string sql = "DELETE FROM Readouts ";
                    if (nDevice >= 0)
                    {
                        // Same date-then-time split as GetReadoutsAfterDate, but with < so a
                        // readout exactly at dt is kept.
                        sql += "where DeviceIndex=@ID and ((YearMonthDay < @YMD) OR (YearMonthDay = @YMD AND HourMinSec < @HMS)); ";
                    }
                    else
                    {
                         sql += "where ((YearMonthDay < @YMD) OR (YearMonthDay = @YMD AND HourMinSec < @HMS)); ";
                    }

                    cmd.CommandText = sql;

                    // @ID is bound in both branches; in the all-devices statement it is simply not
                    // referenced.
                    cmd.Parameters.AddWithValue("@ID", nDevice);
                    cmd.Parameters.AddWithValue("@YMD", ymd);
                    cmd.Parameters.AddWithValue("@HMS", hms);
                    ret = cmd.ExecuteNonQuery();

                    return ret;
                }
                else
                    throw new Exception("Database not open!");
            }
            catch (Exception e)
            {
                _LastError = e.Message;
            }

            return ret;
        }

        public bool GetReadouts(int nDevice, out System.Collections.Generic.List<WeatherEnvironment.Readout> readouts,string sSQLExtra="")
        {
            _LastError = "";
            readouts = new System.Collections.Generic.List<WeatherEnvironment.Readout>();

            try
            {
                if (_DbConnection != null)
                {
                    using SQLiteCommand cmd = _DbConnection.CreateCommand();

                    string sql = "SELECT * FROM Readouts ";
                    if (nDevice >= 0)
                    {
                        sql += "where DeviceIndex=@Device ";
                        // Only a non-blank extra condition is joined with AND; a blank one leaves
                        // just the device filter.
                        if (sSQLExtra.Trim() != "")
                            sql += "AND " + sSQLExtra;
                    }
                    else
                    {
                        // Without a device filter the extra condition becomes the whole WHERE
                        // clause; if it is blank, every readout is returned.
                        if (sSQLExtra.Trim() != "")
                            sql += "WHERE " + sSQLExtra;
                    }

                    sql += " Order By ReadoutIndex;"; 

                    cmd.CommandText = sql;

                    if (nDevice >= 0)
                    {
                        cmd.Parameters.AddWithValue("@Device", nDevice);
                    }

                    using SQLiteDataReader rd = cmd.ExecuteReader();

                    while (rd.Read())
                    {
                        // Reads the eight columns in the order DbCreate declared them. A NULL
                        // numeric column parses from an empty string and throws, so the call
                        // returns false.
                        WeatherEnvironment.Readout readout = new Readout(int.Parse(Convert.ToString(rd[0])),
                            int.Parse(Convert.ToString(rd[1])), Convert.ToString(rd[2]), int.Parse(Convert.ToString(rd[3])), int.Parse(Convert.ToString(rd[4])), 
                            double.Parse(Convert.ToString(rd[5])),double.Parse(Convert.ToString(rd[6])), double.Parse(Convert.ToString(rd[7])));
                        readouts.Add(readout);
                    }

                    return true;
                }
                else
                    throw new Exception("Database not open!");
            }
            catch (Exception e)
            {
                _LastError = e.Message;
            }

            return false;
        }

        /// <summary>
        /// Returns the number of device rows removed: 1 if the index existed, 0 if not, -1 on
        /// failure. Readouts of that device are left in place; DeleteDeviceReadouts removes them.
        /// </summary>
        public int DeleteDevice(int deviceIndex)
        {
            _LastError = "";
            int ret = -1;
            try
            {
                if (_DbConnection != null)
                {
                    SQLiteCommand cmd = _DbConnection.CreateCommand();

                    cmd.CommandText = "DELETE FROM Devices where DeviceIndex=@ID;"; 

                    cmd.Parameters.AddWithValue("@ID", deviceIndex);
                    ret = cmd.ExecuteNonQuery();
                }
                else
                    throw new Exception("Database not open!");
            }
            catch (Exception e)
            {
                _LastError = e.Message;
            }

            return ret;
        }

        /// <summary>
        /// Removes the readouts of one device, narrowed further by sSQLExtraWhere, raw SQL joined
        /// with AND when not blank. Returns the number of rows deleted or -1 on failure.
        /// </summary>
        public int DeleteDeviceReadouts(int deviceIndex,string sSQLExtraWhere="")
        {
            _LastError = "";
            int ret = -1;
            try
            {
                if (_DbConnection != null)
                {
                    SQLiteCommand cmd = _DbConnection.CreateCommand();

                    string sql = "DELETE FROM Readouts where DeviceIndex=@ID" ;
                    if (sSQLExtraWhere.Trim() != "")
                    {
                        sql += " AND " + sSQLExtraWhere;
                    }
                   
                    // The terminating semicolon is added here so that it follows any extra
                    // condition.
                    cmd.CommandText = sql + ";";

                    cmd.Parameters.AddWithValue("@ID", deviceIndex);
                    ret = cmd.ExecuteNonQuery();
                }
                else
                    throw new Exception("Database not open!");
            }
            catch (Exception e)
            {
                _LastError = e.Message;
            }

            return ret;
        }


    }
}
