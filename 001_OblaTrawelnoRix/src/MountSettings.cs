/*
 * Keeps settings in a SQLite database file and reads and writes them through one connection held
 * per instance. DbCreate opens the file, adds whichever tables from _Tables are missing, then
 * closes it again, so DbOpen must follow before any read or write, and Dispose closes that
 * connection. APCC rows are looked up and upserted by section and property, both lowercased on the
 * way in. Site rows are written by the generic SetDbRow, which builds an UPDATE or INSERT from a
 * list of column names and the object's GetProperty. Most methods clear LastError on entry and
 * report failure through a false or -1 return with the exception message in LastError rather than
 * throwing.
 */
using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.IO;
using System.Text;

namespace OblaTra.welnoRix
{
    /// <summary>
    /// Holds the file name, the single open connection and the last error message; callers check
    /// the return value first and then read LastError for the reason.
    /// </summary>
    public class MountSettings
    {
        public string DbFilename { get { return this._DatabaseFilename; } }
        public SQLiteConnection DbConnection { get { return this._DbConnection; } }
        public string LastError { get { return this._LastError; } }
        /// <summary>
        /// Checks only that the file exists, not that it is a valid database or holds the tables;
        /// DbOpen and DbDelete both depend on it.
        /// </summary>
        public bool DbExists()
        {
            if (!File.Exists(this.DbFilename))
                return false;
            else return true;
        }

        private string _DatabaseFilename = "";
        private string _LastError = "";
        /// <summary>
        /// Null until DbOpen succeeds, and null again after Dispose or a failed open; the APCC and
        /// transaction methods test it first and put "Database not open!" into LastError when it is
        /// null.
        /// </summary>
        private SQLiteConnection _DbConnection;

        #region Public Class/Structs
        /// <summary>
        /// Pairs a table name, compared against the names in sqlite_master, with the CREATE
        /// statement DbCreate runs when that name is absent.
        /// </summary>
        private class CreateTableDef
        {
            public string Name;
            public string SqlCreate;
            public CreateTableDef(string name, string sqlCreateString)
            {
                Name = name;
                SqlCreate = sqlCreateString;
            }
        }

        /// <summary>
        /// One row of the APCC table, built from a reader by column position: ApccIndex, Section,
        /// Property, Value.
        /// </summary>
        public class APCC
        {
            public int ApccIndex;
            public string Section;
            public string Property;
            public string Value;

            /// <summary>
            /// Matches case-insensitively; "id" returns ApccIndex and any unknown name returns
            /// null.
            /// </summary>
            public object GetProperty(string propName)
            {
                switch (propName.ToLower())
                {
                    case "id":
                        return this.ApccIndex;
                    case "section":
                        return this.Section;
                    case "property":
                        return this.Property;
                    case "value":
                        return this.Value;
                    default:
                        break;
                }
                return null;
            }

            public APCC(int index, string sect, string prop, string value)
            {
                this.ApccIndex = index;
                this.Section = sect;
                this.Property = prop;
                this.Value = value;
            }
        }

        public class Site
        {
            /// <summary>
            /// The row's SitesIndex; 0 for a site not yet stored.
            /// </summary>
            public int ID;
            public string Name;
            public string Description;
            public string Longitude;
            public string Latitude;
            public double ElevationMeters;
            public double TimeZone;
            public double TemperatureC;
            public double PressureMb;
            public double HumidityPercent;

            /// <summary>
            /// Names match case-insensitively, and "id" maps to ID. Any other name returns null.
            /// </summary>
            public object GetProperty(string propName)
            {
                switch (propName.ToLower())
                {
                    case "id":
                        return this.ID;
                    case "name":
                        return this.Name;
                    case "description":
                        return this.Description;
                    case "longitude":
                        return this.Longitude;
                    case "latitude":
                        return this.Latitude;
                    case "elevationmeters":
                        return this.ElevationMeters;
                    case "timezone":
                        return this.TimeZone;
                    case "temperaturec":
                        return this.TemperatureC;
                    case "pressuremb":
                        return this.PressureMb;
                    case "humiditypercent":
                        return this.HumidityPercent;
                    default:
                        break;
                }
                return null;
            }

            /// <summary>
            /// Leaves ID at 0 and every string field null; SetDbRow needs those strings set before
            /// it can write the row.
            /// </summary>
            public Site()
            {
                
            }
        }

        #endregion

        /// <summary>
        /// Schema created by DbCreate, twelve tables. Each key column is named after its table plus
        /// "Index", the convention SetDbRow relies on for its WHERE clause. The UNIQUE constraint
        /// on Section and Property in APCC makes an INSERT of an existing pair fail, so
        /// UpdateApccValue looks the row up first.
        /// </summary>
        CreateTableDef[] _Tables = {
            new CreateTableDef("APCC", "CREATE TABLE `APCC` (`ApccIndex` INTEGER PRIMARY KEY AUTOINCREMENT,`Section`	TEXT NOT NULL,`Property`	TEXT NOT NULL,`Value`	TEXT,UNIQUE(`Section`,`Property`))"),
            new CreateTableDef("APPM", "CREATE TABLE `APPM` (`AppmIndex`	INTEGER PRIMARY KEY AUTOINCREMENT,`Section`	TEXT NOT NULL,`Property`	TEXT NOT NULL,`Value`	TEXT,UNIQUE(`Section`,`Property`))"),
            new CreateTableDef("CommonSettings", "CREATE TABLE `CommonSettings` (`CommonSettingsIndex`	INTEGER PRIMARY KEY AUTOINCREMENT,`Property`	TEXT NOT NULL UNIQUE,`Value`	TEXT NOT NULL)"),
            new CreateTableDef("Driver", "CREATE TABLE `Driver` (`DriverIndex`	INTEGER PRIMARY KEY AUTOINCREMENT,`Property`	TEXT NOT NULL UNIQUE,`Value`	TEXT)"),
            new CreateTableDef("GotoAltAz", "CREATE TABLE `GotoAltAz` (`GotoAltAzIndex`	INTEGER PRIMARY KEY AUTOINCREMENT,`Name`	TEXT NOT NULL,`Description`	TEXT,`Altitude`	TEXT NOT NULL,`Azimuth`	TEXT NOT NULL)"),
            new CreateTableDef("GotoRaDec", "CREATE TABLE `GotoRaDec` (`GotoRaDecIndex`	INTEGER PRIMARY KEY AUTOINCREMENT,`Name`	TEXT NOT NULL,`Description`	TEXT,`HourAngle`	TEXT,`RightAscension`	TEXT,`Declination`	TEXT NOT NULL)"),
            new CreateTableDef("HorizonLimits", "CREATE TABLE `HorizonLimits` (`HorizonLimitsIndex`	INTEGER PRIMARY KEY AUTOINCREMENT,`Name`	TEXT,`Descripton`	TEXT,`SitesIndex`	INTEGER,`Azimuth`	TEXT,`Altitude`	TEXT,`HorizonImage`	BLOB)"),
            new CreateTableDef("Horizons", "CREATE TABLE `Horizons` (`HorizonsIndex`	INTEGER PRIMARY KEY AUTOINCREMENT,`Section`	TEXT NOT NULL,`Property`	TEXT NOT NULL,`Value`	TEXT,UNIQUE(`Section`,`Property`))"),
            new CreateTableDef("ParkPositions", "CREATE TABLE `ParkPositions` (`ParkPositionsIndex`	INTEGER PRIMARY KEY AUTOINCREMENT,`Name`	TEXT NOT NULL,`Description`	TEXT,`IsAltAz`	INTEGER NOT NULL,`ParkCounterweightUp`	INTEGER NOT NULL,`Altitude`	TEXT,`Azimuth`	TEXT,`HourAngle`	TEXT,`Declination`	TEXT)"),
            new CreateTableDef("MeridianLimits", "CREATE TABLE `MeridianLimits` (`MeridianLimitsIndex`	INTEGER PRIMARY KEY AUTOINCREMENT,`Name`	TEXT,`Description`	TEXT,`SitesIndex`	INTEGER,`TelescopeIndex`	INTEGER,`IsEast`	INTEGER,`MeridianInclination`	REAL,`HourAngleLimit`	REAL)"),
            new CreateTableDef("PropertyChangedEvent", "CREATE TABLE `PropertyChangedEvent` (`PropertyChangedEventIndex`	INTEGER PRIMARY KEY AUTOINCREMENT,`DateTime`	TEXT NOT NULL,`ChangedBy`	TEXT,`Table`	TEXT NOT NULL,`Property`	TEXT NOT NULL,`OldValue`	TEXT,`NewValue`	TEXT)"),
            new CreateTableDef("Sites", "CREATE TABLE `Sites` (`SitesIndex`	INTEGER PRIMARY KEY AUTOINCREMENT,`Name`	TEXT UNIQUE NOT NULL,`Description`	TEXT,`Longitude`	TEXT,`Latitude`	TEXT,`ElevationMeters`	REAL,`TimeZone`	REAL,`TemperatureC`	REAL,`PressureMb`	REAL,`HumidityPercent`	REAL)")
        };

        /// <summary>
        /// Only stores the path; nothing is opened or checked until DbCreate, DbOpen or DbExists is
        /// called.
        /// </summary>
        public MountSettings(string filename)
        {
            this._DatabaseFilename = filename;
        }

        /// <summary>
        /// Returns false both when the file is absent, with LastError empty, and when deletion
        /// throws, with LastError holding the message.
        /// </summary>
        public bool DbDelete()
        {
            this._LastError = "";
            if (this.DbExists())
            {
                try
                {
                    File.Delete(this._DatabaseFilename);
                    return true;
                }
                catch (Exception e)
                {
                    this._LastError = e.Message;
                }
            }
            return false;
        }

        /// <summary>
        /// Writes one row of tblName from the members named in props, reading each through
        /// obj.GetProperty, so obj must expose ID and GetProperty as Site does. Every value is
        /// bound as text and the key column is tblName plus "Index". Returns true when an UPDATE
        /// changes a row or an INSERT adds one. Exceptions are not caught here, so callers such as
        /// SetSite must handle them.
        /// </summary>
        public bool SetDbRow(dynamic obj, bool isNew, string tblName, List<string> props)
        {
            using (var dbCmd = this._DbConnection.CreateCommand())
            {
                int i;

                StringBuilder sbQuery = new StringBuilder();

                // The UPDATE is tried whenever isNew is false or ID is 0, and a zero row count
                // then falls through to INSERT. Example with tblName Sites, props Name and
                // Description, and ID 3: the text becomes "update Sites SET Name = @Name,
                // Description = @Description WHERE SitesIndex = @SitesIndex".
                if (!isNew || (obj.ID == 0))
                {
                    sbQuery.Append("update " + tblName + " SET");
                    for (i = 0; i < props.Count; i++)
                    {
                        // GetProperty must return non-null for each listed name, since ToString is
                        // called on the result; a null field throws here.
                        dbCmd.Parameters.AddWithValue("@" + props[i], obj.GetProperty(props[i]).ToString());
                        sbQuery.Append(" " + props[i] + " = @" + props[i]);
                        if (i < (props.Count - 1))
                            sbQuery.Append(", ");
                    }
                    sbQuery.Append(" WHERE " + tblName + "Index = @" + tblName + "Index");
                    dbCmd.Parameters.AddWithValue("@" + tblName + "Index", Convert.ToString(obj.ID));

                    dbCmd.CommandText = sbQuery.ToString();
                    // When no key matches, for instance ID 0 against an AUTOINCREMENT key that
                    // starts at 1, nothing is updated and the method switches to the insert path.
                    if (dbCmd.ExecuteNonQuery() == 0)
                        isNew = true;
                    else
                        return true;
                }

                if (isNew)//Could be new, or a failed update
                {
                    sbQuery.Clear();

                    // The key column is not in props, so SQLite assigns the new index, and obj.ID
                    // is not updated with it. For the same example the text is "insert into
                    // Sites(Name, Description) VALUES (@Name, @Description)".
                    sbQuery.Append("insert into " + tblName + "(");
                    for (i = 0; i < props.Count; i++)
                    {
                        dbCmd.Parameters.AddWithValue("@" + props[i], obj.GetProperty(props[i]).ToString());
                        sbQuery.Append(props[i]);
                        if (i < (props.Count - 1))
                            sbQuery.Append(", ");
                    }
                    sbQuery.Append(") VALUES (");
                    for (i = 0; i < props.Count; i++)
                    {
                        sbQuery.Append("@" + props[i]);
                        if (i < (props.Count - 1))
                            sbQuery.Append(", ");
                    }
                    sbQuery.Append(")");

                    dbCmd.CommandText = sbQuery.ToString();
                    // An insert that adds no row leaves the method returning false.
                    if (dbCmd.ExecuteNonQuery() > 0)
                        return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Makes sure the file and every table in _Tables exist, holding a connection only for the
        /// duration. It ends with _DbConnection null, so DbOpen has to be called afterwards. It
        /// still returns true if some CREATE statements fail, since those failures are only written
        /// to the console.
        /// </summary>
        public bool DbCreate()
        {
            this._LastError = "";
            try
            {   // Test creation of SQLiteConnection 
                // Opening through the provider creates the file if it does not exist, which is how
                // a new database comes into being.
                this._DbConnection = new SQLiteConnection();
                this._DbConnection.ConnectionString = "Data Source=" + this._DatabaseFilename + ";";
                this._DbConnection.Open();
                using (SQLiteCommand dbCmd = _DbConnection.CreateCommand())
                {
                    List<string> existTables = new List<string>();
                    //Get list of existing tables - if any
                    dbCmd.CommandText = "SELECT name FROM sqlite_master WHERE type = \"table\"";
                    // Names are collected as stored in sqlite_master and later compared with
                    // List.Contains, which is case-sensitive. On a new file the list is empty and
                    // all twelve tables are created.
                    using (SQLiteDataReader reader = dbCmd.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            existTables.Add(Convert.ToString(reader[0]));
                        }
                    }
                    //Create default tables if missing
                    foreach (CreateTableDef tdef in this._Tables)
                    {
                        if (!existTables.Contains(tdef.Name))
                        {
                            try
                            {
                                dbCmd.CommandText = tdef.SqlCreate;
                                dbCmd.ExecuteNonQuery();
                            }
                            catch (Exception E)
                            {
                                // A failing CREATE is skipped so the remaining tables are still
                                // attempted.
                                Console.WriteLine("Failed to create table {0}: Exception: {1}", tdef.Name, E.Message);
                                continue;
                            }
                        }
                    }
                    dbCmd.Dispose();
                }

                // The connection is closed on success as well, leaving the instance in the same
                // state it had before DbOpen.
                this._DbConnection.Dispose();
                this._DbConnection = null;

                return true;
            }
            catch (Exception e)
            {
                this._DbConnection?.Dispose();
                this._DbConnection = null;
                this._LastError = e.Message;
            }
            return false;
        }

        /// <summary>
        /// Requires the file to exist, so a new database must go through DbCreate first; when the
        /// file is missing it returns false with LastError empty.
        /// </summary>
        public bool DbOpen()
        {
            this._LastError = "";
            if (this.DbExists())
            {
                try
                {
                    // Only one connection per instance. A second open call fails and keeps the
                    // open connection.
                    if (this._DbConnection == null)
                    {
                        this._DbConnection = new SQLiteConnection();
                        this._DbConnection.ConnectionString = "Data Source=" + this._DatabaseFilename + ";";
                        this._DbConnection.Open();
                    }
                    else { this._LastError = "Database already opened"; return false; }
                    return true;
                }
                catch (Exception e)
                {
                    // Clearing the field lets a later DbOpen try again instead of landing in the
                    // already-opened branch.
                    this._DbConnection = null;
                    this._LastError = e.Message;
                }
            }
            return false;
        }

        /// <summary>
        /// Clearing the field in finally lets DbOpen reopen the same instance even if Close or
        /// Dispose threw. When no connection is open, only LastError is cleared.
        /// </summary>
        public void Dispose()
        {
            this._LastError = "";
            if (this._DbConnection != null)
            {
                try { _DbConnection.Close(); _DbConnection.Dispose(); }
                catch (Exception e)
                {
                    this._LastError = e.Message;
                }
                finally { this._DbConnection = null; }
            }
        }

        /// <summary>
        /// -1 means failure, with LastError set; 0 means the transaction began.
        /// </summary>
        public int BeginTransaction()
        {
            this._LastError = "";
            int changed = 0;
            try
            {
                if (this._DbConnection != null)
                {
                    // Works on the shared connection, so every statement the other methods run
                    // before EndTransaction falls inside this transaction.
                    SQLiteCommand dbCmd = this._DbConnection.CreateCommand();
                    dbCmd.CommandText = "BEGIN TRANSACTION";
                    // The provider answers -1 for BEGIN, which this method keeps for failure.
                    dbCmd.ExecuteNonQuery();
                }
                else { throw (new Exception("Database not open!")); }
            }
            catch (Exception e)
            {
                this._LastError = e.Message;
                changed = -1;
            }
            return changed;
        }

        /// <summary>
        /// Commits the transaction begun by BeginTransaction. Returns 0 on success, and -1 with
        /// LastError set when no connection is open or SQLite rejects the COMMIT, for example when
        /// no transaction is active.
        /// </summary>
        public int EndTransaction()
        {
            this._LastError = "";
            int changed = 0;
            try
            {
                if (this._DbConnection != null)
                {
                    SQLiteCommand dbCmd = this._DbConnection.CreateCommand();
                    dbCmd.CommandText = "COMMIT TRANSACTION";
                    dbCmd.ExecuteNonQuery();
                }
                else { throw (new Exception("Database not open!")); }
            }
            catch (Exception e)
            {
                this._LastError = e.Message;
                changed = -1;
            }
            return changed;
        }

        /// <summary>
        /// Returns true with apcc filled from the first matching row. Returns false with LastError
        /// empty when no row matches, and false with the message in LastError on any exception,
        /// including a closed database.
        /// </summary>
        public bool GetApccValue(string section, string property, out APCC apcc)
        {
            this._LastError = "";
            apcc = null;
            try
            {
                if (this._DbConnection != null)
                {
                    using SQLiteCommand dbCmd = this._DbConnection.CreateCommand();
                    dbCmd.CommandText = "SELECT * FROM APCC Where Section=@section and Property=@property";
                    // Section and property are lowercased before matching, as UpdateApccValue
                    // stores them, so any case finds the row.
                    dbCmd.Parameters.AddWithValue("@section", section.ToLower());
                    dbCmd.Parameters.AddWithValue("@property", property.ToLower());
                    using (SQLiteDataReader reader = dbCmd.ExecuteReader())
                    if (reader.Read())
                    {
                        // Columns are read by position, in the order of the APCC CREATE statement;
                        // a null Value becomes an empty string through Convert.ToString.
                        apcc = new APCC(Int32.Parse(Convert.ToString(reader[0])), Convert.ToString(reader[1]), Convert.ToString(reader[2]), Convert.ToString(reader[3]));
                    }
                    else { return false; }
                    return true;
                }
                else { throw (new Exception("Database not open!")); }
            }
            catch (Exception e)
            {
                this._LastError = e.Message;
            }
            return false;
        }

        /// <summary>
        /// Wraps the APCC overload and keeps only Value. A missing row gives false with value
        /// empty, so only the return value separates a missing row from a stored empty or null
        /// value.
        /// </summary>
        public bool GetApccValue(string section, string property, out string value)
        {
            this._LastError = "";
            value = "";
            try
            {
                if (this._DbConnection != null)
                {
                    MountSettings.APCC mset;
                    // The inner call resets LastError and sets it itself on an exception, so its
                    // message survives to the caller of this overload.
                    if (this.GetApccValue(section, property, out mset))
                    {
                        value = mset.Value;
                        return true;
                    }
                }
                else { throw (new Exception("Database not open!")); }
            }
            catch (Exception e)
            {
                this._LastError = e.Message;
            }
            return false;
        }

        /// <summary>
        /// Returns the APCC rows in reader order, with the list empty rather than null on failure.
        /// A row that fails to parse stops the read and returns false, leaving the rows already
        /// added in the list.
        /// </summary>
        public bool GetAllApccValues(out List<APCC> apccValues)
        {
            this._LastError = "";
            apccValues = new List<APCC>();

            try
            {
                if (this._DbConnection != null)
                {
                    using SQLiteCommand dbCmd = this._DbConnection.CreateCommand();
                    dbCmd.CommandText = "SELECT * FROM APCC";
                    using SQLiteDataReader reader = dbCmd.ExecuteReader();
                    while (reader.Read())
                    {
                        APCC apcc = new APCC(Int32.Parse(Convert.ToString(reader[0])), Convert.ToString(reader[1]), Convert.ToString(reader[2]), Convert.ToString(reader[3]));
                        apccValues.Add(apcc);
                    }
                    return true;
                }
                else { throw (new Exception("Database not open!")); }
            }
            catch (Exception e)
            {
                this._LastError = e.Message;
            }
            return false;
        }

        /// <summary>
        /// Upserts one APCC setting, and the return value means something different on each path.
        /// It is the number of rows changed (1) when the pair already existed, the new ApccIndex
        /// when a row was inserted, and -1 on failure with LastError set. Example: on an empty
        /// table, UpdateApccValue("Port", "Baud", "9600") inserts section "port" and property
        /// "baud" and returns 1, the same number an update would return.
        /// </summary>
        public int UpdateApccValue(string section, string property, string value)
        {
            this._LastError = "";
            int newIndex = 0;
            try
            {
                if (this._DbConnection != null)
                {
                    MountSettings.APCC apcc;

                    SQLiteCommand dbCmd = this._DbConnection.CreateCommand();
                    // The lookup lowercases section and property, matching the lowercase keys the
                    // insert branch stores, so callers using mixed case reach the same row.
                    if (this.GetApccValue(section, property, out apcc))
                    {
                        dbCmd.CommandText = "Update APCC SET Value = @value WHERE ApccIndex = @index;";
                        dbCmd.Parameters.AddWithValue("@index", apcc.ApccIndex);
                        dbCmd.Parameters.AddWithValue("@value", value);

                        newIndex = dbCmd.ExecuteNonQuery();
                    }
                    else
                    {
                        // Both statements run in one command, and ExecuteScalar returns the first
                        // column of the SELECT, the rowid just inserted. Value is stored as given,
                        // without lowercasing.
                        dbCmd.CommandText = "INSERT INTO APCC(Section, Property, Value) VALUES (@section, @property, @value); SELECT last_insert_rowid();";
                        dbCmd.Parameters.AddWithValue("@section", section.ToLower());
                        dbCmd.Parameters.AddWithValue("@property", property.ToLower());
                        dbCmd.Parameters.AddWithValue("@value", value);

                        newIndex = Convert.ToInt32(dbCmd.ExecuteScalar());
                    }
                }
                else { throw (new Exception("Database not open!")); }
            }
            catch (Exception e)
            {
                this._LastError = e.Message;
                newIndex = -1;
            }

            return newIndex;
        }

        /// <summary>
        /// Saves a Site to the Sites table. A matching ID is updated; otherwise, or when isNew is
        /// set, a new row is inserted. Any exception, such as a closed connection or a null string
        /// field, becomes false without setting LastError.
        /// </summary>
        public bool SetSite(Site obj, bool isNew = false)
        {
            bool ret = false;
            try
            {
                string tblName = "Sites";
                // ID is not in the list, so it is only used to find the row and is never written
                // as a column. These names must match both the Sites columns and the cases in
                // Site.GetProperty.
                List<string> props = new List<string>();

                props.Add("Name");
                props.Add("Description");
                props.Add("Longitude");
                props.Add("Latitude");
                props.Add("ElevationMeters");
                props.Add("TimeZone");
                props.Add("TemperatureC");
                props.Add("PressureMb");
                props.Add("HumidityPercent");

                ret = SetDbRow(obj, isNew, tblName, props);
            }
            catch (Exception)
            {
                return false;
            }
            return ret;
        }
    }
}
