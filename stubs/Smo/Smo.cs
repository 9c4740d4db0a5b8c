// A stand-in for SQL Server Management Objects (SMO) and the SQL Server they manage, with only
// the members that the Database window calls. The server name is the folder that keeps the
// server's catalog (master.db: logins, databases, procedures); each database is a SQLite file at
// its primary data file's path, and SQL runs in SQLite.
using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;

namespace Microsoft.SqlServer.Management.Smo
{
    public enum LoginType { SqlLogin }
    public enum FileGrowthType { KB, Percent }
    public enum BackupActionType { Database }
    public enum DeviceType { File }

    public class NamedObject
    {
        public string Name { get; set; }
    }

    public class NamedCollection<T> : List<T> where T : NamedObject
    {
        internal Func<List<T>> Load;

        // Reads the names again, as SMO's Refresh does.
        public void Refresh()
        {
            Clear();
            AddRange(Load());
        }

        public bool Contains(string name)
        {
            return this[name] != null;
        }

        // A name that does not exist gives null, as in SMO.
        public T this[string name]
        {
            get { return Find(o => string.Equals(o.Name, name, StringComparison.OrdinalIgnoreCase)); }
        }
    }

    internal static class Sql
    {
        // SQLite does not see MONO_IOMAP, so a path joined with '\' is turned into '/'.
        internal static SQLiteConnection Open(string file)
        {
            SQLiteConnection connection = new SQLiteConnection("Data Source=" + file.Replace('\\', '/'));
            connection.Open();
            return connection;
        }

        internal static List<object[]> Rows(SQLiteConnection connection, string sql, params object[] values)
        {
            List<object[]> rows = new List<object[]>();
            using (SQLiteCommand command = Command(connection, sql, values))
            using (SQLiteDataReader reader = command.ExecuteReader())
                while (reader.Read())
                {
                    object[] row = new object[reader.FieldCount];
                    reader.GetValues(row);
                    rows.Add(row);
                }
            return rows;
        }

        internal static void Run(SQLiteConnection connection, string sql, params object[] values)
        {
            using (SQLiteCommand command = Command(connection, sql, values))
                command.ExecuteNonQuery();
        }

        private static SQLiteCommand Command(SQLiteConnection connection, string sql, object[] values)
        {
            SQLiteCommand command = new SQLiteCommand(sql, connection);
            for (int i = 0; i < values.Length; i++)
                command.Parameters.AddWithValue("@p" + i, values[i]);
            return command;
        }

        internal static NamedCollection<T> Names<T>(string file, string sql, params object[] values) where T : NamedObject, new()
        {
            NamedCollection<T> names = new NamedCollection<T>();
            using (SQLiteConnection connection = Open(file))
                foreach (object[] row in Rows(connection, sql, values))
                    names.Add(new T { Name = row[0].ToString() });
            return names;
        }
    }

    public class Server
    {
        public Server(string name)
        {
            Name = name;
            ConnectionContext = new ServerConnection(this);
        }

        public string Name { get; private set; }
        public ServerConnection ConnectionContext { get; private set; }
        internal readonly Dictionary<string, NamedCollection<NamedObject>> Views = new Dictionary<string, NamedCollection<NamedObject>>(StringComparer.OrdinalIgnoreCase);
        internal string MasterFile { get { return Path.Combine(Name, "master.db"); } }

        /// <summary>
        /// A new collection is read from the catalog on every get in this stub, unlike SMO, which
        /// keeps one collection on the Server until Refresh.
        /// </summary>
        public NamedCollection<Login> Logins
        {
            get
            {
                NamedCollection<Login> logins = new NamedCollection<Login>();
                foreach (object[] row in Sql.Rows(ConnectionContext.Master, "select name from logins"))
                    logins.Add(new Login(this, row[0].ToString()));
                return logins;
            }
        }

        public NamedCollection<Database> Databases
        {
            get
            {
                NamedCollection<Database> databases = new NamedCollection<Database>();
                foreach (object[] row in Sql.Rows(ConnectionContext.Master, "select name, file from databases"))
                    databases.Add(new Database(this, row[0].ToString()) { File = row[1].ToString() });
                return databases;
            }
        }
    }

    public class ServerConnection
    {
        private readonly Server server;
        private string current = "master";
        internal SQLiteConnection Master;

        internal ServerConnection(Server server)
        {
            this.server = server;
        }

        /// <summary>
        /// In this stub LoginSecure is never read, and Connect always checks Login and Password.
        /// SMO with LoginSecure true, its default, uses Windows authentication and ignores them.
        /// </summary>
        public bool LoginSecure { get; set; }
        public string Login { get; set; }
        public string Password { get; set; }

        public void Connect()
        {
            Directory.CreateDirectory(server.Name);
            Master = Sql.Open(server.MasterFile);
            Sql.Run(Master, "create table if not exists logins (name text primary key collate nocase, password text);" +
                "create table if not exists databases (name text primary key collate nocase, file text, log text, owner text, recovery text);" +
                "create table if not exists procedures (db text, name text, text text)");
            // A new server: the first sa connection gives sa its password, as an install does.
            if (Login == "sa" && Sql.Rows(Master, "select name from logins").Count == 0)
                Sql.Run(Master, "insert into logins (name, password) values (@p0, @p1)", Login, Password);
            if (Sql.Rows(Master, "select name from logins where name = @p0 and password = @p1", Login, Password).Count == 0)
            {
                Disconnect();
                throw new Exception("Login failed for user '" + Login + "'.");
            }
            current = "master";
        }

        public void Disconnect()
        {
            if (Master != null)
                Master.Close();
            Master = null;
        }

        // Splits the text into batches at lines that hold only GO.
        public int ExecuteNonQuery(string sql)
        {
            foreach (string batch in Regex.Split(sql, @"^\s*GO\s*$", RegexOptions.Multiline | RegexOptions.IgnoreCase))
            {
                Match use = Regex.Match(batch, @"^\s*USE\s+\[?(\w+)\]?\s*$", RegexOptions.IgnoreCase);
                Match recovery = Regex.Match(batch, @"^\s*ALTER\s+DATABASE\s+\[?(\w+)\]?\s+SET\s+RECOVERY\s+(\w+)\s*$", RegexOptions.IgnoreCase);
                Match procedure = Regex.Match(batch, @"^\s*CREATE\s+PROC\w*\s+\[?(\w+)", RegexOptions.IgnoreCase);
                if (batch.Trim() == "")
                    continue;
                if (use.Success)
                {
                    if (server.Databases[use.Groups[1].Value] == null && !use.Groups[1].Value.Equals("master", StringComparison.OrdinalIgnoreCase))
                        throw new Exception("Database '" + use.Groups[1].Value + "' does not exist.");
                    current = use.Groups[1].Value;
                }
                else if (recovery.Success)
                    Sql.Run(Master, "update databases set recovery = @p1 where name = @p0", recovery.Groups[1].Value, recovery.Groups[2].Value);
                else if (procedure.Success)
                    Sql.Run(Master, "insert into procedures (db, name, text) values (@p0, @p1, @p2)", current, procedure.Groups[1].Value, batch.Trim());
                else
                    Run(batch);
            }
            // In this stub -1 is returned for every call, unlike SMO, which returns the number of
            // rows affected.
            return -1;
        }

        // Runs a batch on the current database, with the server's other databases attached under
        // their names, so that a name not in the current database is found in another.
        private void Run(string batch)
        {
            NamedCollection<Database> databases = server.Databases;
            Database database = databases[current];
            using (SQLiteConnection connection = Sql.Open(database == null ? server.MasterFile : database.File))
            {
                if (database != null)
                    Sql.Run(connection, "attach database @p0 as master", server.MasterFile.Replace('\\', '/'));
                foreach (Database other in databases.Where(d => d != database))
                    Sql.Run(connection, "attach database @p0 as [" + other.Name.Replace("]", "]]") + "]", other.File);
                Sql.Run(connection, batch);
            }
        }
    }

    public class Login : NamedObject
    {
        private readonly Server server;

        public Login(Server server, string name)
        {
            this.server = server;
            Name = name;
        }

        public LoginType LoginType { get; set; }

        public void Create(string password)
        {
            if (server.Logins.Contains(Name))
                throw new Exception("The server principal '" + Name + "' already exists.");
            Sql.Run(server.ConnectionContext.Master, "insert into logins (name, password) values (@p0, @p1)", Name, password);
        }

        // A login that owns a database can't be dropped.
        public void Drop()
        {
            if (Sql.Rows(server.ConnectionContext.Master, "select name from databases where owner = @p0", Name).Count > 0)
                throw new Exception("Login '" + Name + "' owns one or more databases. Change the owner of the databases before dropping the login.");
            Sql.Run(server.ConnectionContext.Master, "delete from logins where name = @p0", Name);
        }
    }

    public class Database : NamedObject
    {
        private readonly Server server;
        internal string File;

        public Database(Server server, string name)
        {
            this.server = server;
            Name = name;
            FileGroups = new NamedCollection<FileGroup>();
            LogFiles = new NamedCollection<LogFile>();
        }

        public NamedCollection<FileGroup> FileGroups { get; private set; }
        public NamedCollection<LogFile> LogFiles { get; private set; }

        public NamedCollection<Table> Tables
        {
            get
            {
                NamedCollection<Table> tables = Sql.Names<Table>(File, "select name from sqlite_master where type = 'table'");
                tables.ForEach(t => t.File = File);
                return tables;
            }
        }

        // Read once for each server object and kept until Refresh, as SMO keeps them, so a view
        // that SQL drops is still listed.
        public NamedCollection<NamedObject> Views
        {
            get
            {
                NamedCollection<NamedObject> views;
                if (!server.Views.TryGetValue(Name, out views))
                {
                    views = server.Views[Name] = new NamedCollection<NamedObject> { Load = () => Sql.Names<NamedObject>(File, "select name from sqlite_master where type = 'view'") };
                    views.Refresh();
                }
                return views;
            }
        }

        public NamedCollection<NamedObject> StoredProcedures
        {
            get { return Sql.Names<NamedObject>(server.MasterFile, "select name from procedures where db = @p0 collate nocase", Name); }
        }

        // The database is a SQLite file at its primary data file's path.
        public void Create()
        {
            if (server.Databases.Contains(Name))
                throw new Exception("Database '" + Name + "' already exists. Choose a different database name.");
            // In this stub only the first PRIMARY data file and the first log file are used, and
            // Size, Growth and GrowthType are ignored. SMO creates every file with those settings.
            File = FileGroups["PRIMARY"].Files[0].FileName.Replace('\\', '/');
            string log = LogFiles.Count > 0 ? LogFiles[0].FileName.Replace('\\', '/') : "";
            Sql.Open(File).Close();
            if (log != "")
                System.IO.File.Create(log).Close();
            Sql.Run(server.ConnectionContext.Master, "insert into databases (name, file, log) values (@p0, @p1, @p2)", Name, File, log);
        }

        public void SetOwner(string login)
        {
            if (!server.Logins.Contains(login))
                throw new Exception("The login '" + login + "' does not exist.");
            Sql.Run(server.ConnectionContext.Master, "update databases set owner = @p1 where name = @p0", Name, login);
        }

        // Removes the database and its files.
        public void Drop()
        {
            SQLiteConnection master = server.ConnectionContext.Master;
            foreach (object[] row in Sql.Rows(master, "select file, log from databases where name = @p0", Name))
                foreach (object file in row)
                    if (file.ToString() != "")
                        System.IO.File.Delete(file.ToString());
            Sql.Run(master, "delete from procedures where db = @p0", Name);
            Sql.Run(master, "delete from databases where name = @p0", Name);
        }
    }

    public class Table : NamedObject
    {
        internal string File;

        public NamedCollection<NamedObject> Columns
        {
            get { return Sql.Names<NamedObject>(File, "select name from pragma_table_info(@p0)", Name); }
        }
    }

    public class FileGroup : NamedObject
    {
        public FileGroup(Database database, string name) : this(database, name, false) { }

        /// <summary>
        /// In this stub the database and isFileStream arguments are ignored, so no FILESTREAM group
        /// is made as SMO would make one.
        /// </summary>
        public FileGroup(Database database, string name, bool isFileStream)
        {
            Name = name;
            Files = new NamedCollection<DataFile>();
        }

        public NamedCollection<DataFile> Files { get; private set; }
    }

    public class DatabaseFile : NamedObject
    {
        public string FileName { get; set; }
        public double Size { get; set; }
        public FileGrowthType GrowthType { get; set; }
        public double Growth { get; set; }
    }

    public class DataFile : DatabaseFile
    {
        public DataFile(FileGroup fileGroup, string name, string fileName)
        {
            Name = name;
            FileName = fileName;
        }
    }

    public class LogFile : DatabaseFile
    {
        public LogFile(Database database, string name, string fileName)
        {
            Name = name;
            FileName = fileName;
        }
    }

    public class BackupDeviceList : List<string>
    {
        public void AddDevice(string name, DeviceType deviceType)
        {
            Add(name);
        }
    }

    public class Backup
    {
        public Backup()
        {
            Devices = new BackupDeviceList();
        }

        public BackupActionType Action { get; set; }
        public string Database { get; set; }
        public BackupDeviceList Devices { get; private set; }

        // Writes a copy of the database's SQLite file to each device.
        public void SqlBackup(Server server)
        {
            Database database = server.Databases[Database];
            if (database == null)
                throw new Exception("Database '" + Database + "' does not exist. Make sure that the name is entered correctly.");
            foreach (string device in Devices)
                File.Copy(database.File, device.Replace('\\', '/'), true);
        }
    }
}
