/*
 * A Windows Forms tool that creates, checks, upgrades and deletes a SQL Server database named
 * SSTDB2 through SQL Server Management Objects, driven by script files in the sql folder beside
 * the executable. On load the form reads the server name, database path and version from one of
 * two registry keys, and remembers in is64Bit which key held them so the path can be written back
 * there. Each database handler builds its own Server, writes every step through AddLog into a
 * three-column list, and disconnects on its normal path and in its catch block. AddLog keeps the
 * newest row in the shared arr so that a following status word can fill that row's result cell.
 * Table, view and procedure scripts are told apart by the last three letters of their file names,
 * and object names are cut out of those file names at fixed offsets.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Data.SqlClient;
using Microsoft.Win32;
using Microsoft.SqlServer.Management.Smo;
using System.IO;
using System.Linq;

namespace DatabaseTool
{
    public partial class DB_frm : Form
    {
        /// <summary>
        /// Server name read from the registry on load; every database handler builds its Server
        /// from it.
        /// </summary>
        public string dbServerMachineName;
        /// <summary>
        /// Version string read from the registry on load, from the same key as the path.
        /// </summary>
        public string DBVersion;
        /// <summary>
        /// Column texts of the newest log row: time, action, result. AddLog keeps them between
        /// calls so that a status word can rebuild that row.
        /// </summary>
        public string[] arr = new string[3];
        /// <summary>
        /// Set in Form1_Load when the server name was found under Wow6432Node. It picks the key
        /// that DBPath is read from and later written to.
        /// </summary>
        public bool is64Bit = false;
        public DB_frm()
        {
            // Creates the controls and wires every click handler. The log columns are added later,
            // in Form1_Load.
            InitializeComponent();
    	}
			/// <summary>
			/// Text other than the five status words starts a new row with a timestamp, the text
			/// and an empty result. A status word removes the last row and adds it back from arr,
			/// whose time and text still belong to that row, with the status in the result cell. So
			/// "Connecting" followed by "OK" shows as one row ending in OK. A status word therefore
			/// needs a row already in the list, and an action whose text is one of these words
			/// can't be logged.
			/// </summary>
			private void AddLog(string stext)
			{
				switch(stext)
				{
					case "DONE":
						arr[2] = "DONE";
						dbLog.Items[dbLog.Items.Count-1].Remove();
						break;
					case "OK":
						arr[2] = "OK";
						dbLog.Items[dbLog.Items.Count-1].Remove();
						break;
					case "YES":
						arr[2] = "YES";
						dbLog.Items[dbLog.Items.Count-1].Remove();
						break;
					case "NO":
						arr[2] = "NO";
						dbLog.Items[dbLog.Items.Count-1].Remove();
						break;
					case "FAILED":
						arr[2] = "FAILED";
						dbLog.Items[dbLog.Items.Count-1].Remove();
						break;
					default:
						arr[0] = System.DateTime.Now.ToString();
						arr[1] = stext;
						arr[2] = "";
						break;
				}
				// Both paths add the row at the end of the list, which is the row the next status
				// word removes.
				ListViewItem itm = new ListViewItem(arr);
				dbLog.Items.Add(itm);
			}
        /// <summary>
        /// Builds SSTDB2 from scratch in this order: connect as sa, ensure the F257 login, create
        /// the database with its files, set the owner and recovery model, run the table, view and
        /// procedure scripts and the default-value lines, then store the path in the registry.
        /// </summary>
        private void cmdCreate_Click(object sender, EventArgs e)
        {
            // Serves both as the database name and as the base of the .mdf and .ldf file names.
            const string dbSSTDB = "SSTDB2";
            dbLog.Items.Clear();
            string fileDBMdf, fileDBLDF, data;
            List<string> SQLTables = new List<string>();
            Server server;
            Login Torlenor;
            Database databaseToCreate;
            DataFile dataFile;
            LogFile logFile;
            // Used as the sa password unless the password box holds text.
            string login = "<sa-password>";

            // An empty path stops the run before any connection is made; the last-character check
            // below needs at least one character.
            if (txtDBpath.Text == "" || txtDBpath.Text == null)
            {
                MessageBox.Show("Insert Database path.");
                return;
            }
            // Makes the path end in a backslash and writes it back into the box, so the registry
            // gets the same form. For example, D:\Data becomes D:\Data\, giving D:\Data\SSTDB2.mdf
            // and D:\Data\SSTDB2_log.ldf.
            if (!txtDBpath.Text[txtDBpath.TextLength - 1].Equals('\\'))
                txtDBpath.Text = txtDBpath.Text + "\\";
            fileDBMdf = txtDBpath.Text + dbSSTDB + ".mdf";
            fileDBLDF = txtDBpath.Text + dbSSTDB + "_log.ldf";
            if (!Directory.Exists(txtDBpath.Text))
                Directory.CreateDirectory(txtDBpath.Text);

            SQLTables.Clear();
            dbLog.Items.Clear();
            // Handling for servers
            AddLog("Connecting ToolBar server");
            // LoginSecure false below turns off Windows authentication, so the sa login and
            // password are used.
            server = new Server(dbServerMachineName);
            if (txtpwdSA.Text != "") login = txtpwdSA.Text;
            try
            {
                server.ConnectionContext.LoginSecure = false;
                server.ConnectionContext.Password = login;
                server.ConnectionContext.Login = "sa";
                server.ConnectionContext.Connect();
                AddLog("OK");

                AddLog("Add F257 user");
                // Creates the login only when it is absent. Otherwise OK closes the pending row
                // and a separate row says the user exists.
                if (!server.Logins.Contains("F257"))
                {
                    Torlenor = new Login(server, "F257");
                    Torlenor.Name = "F257";
                    Torlenor.LoginType = LoginType.SqlLogin;
                    Torlenor.Create("<db-user-password>");
                    AddLog("DONE");
                }
                else
                {
                    AddLog("OK");
                    AddLog("User already exists.");
                }

                AddLog("Read database definition");
                // Describes the database in memory only; nothing reaches the server until Create
                // below.
                databaseToCreate = new Database(server, dbSSTDB);
                databaseToCreate.FileGroups.Add(new FileGroup(databaseToCreate, "PRIMARY"));
                // The third argument marks this filegroup as a FILESTREAM filegroup.
                databaseToCreate.FileGroups.Add(new FileGroup(databaseToCreate, "FileStreamTest", true));
                dataFile = new DataFile(databaseToCreate.FileGroups["PRIMARY"], "PriValue", fileDBMdf);
                // SMO takes file sizes in kilobytes. The data file grows in fixed 1024 KB steps,
                // and the log file grows by 10 percent.
                dataFile.Size = 78848;
                dataFile.GrowthType = FileGrowthType.KB;
                dataFile.Growth = 1024;
                databaseToCreate.FileGroups["PRIMARY"].Files.Add(dataFile);
                logFile = new LogFile(databaseToCreate, "PriValue_log", fileDBLDF);
                logFile.Size = 7168;
                logFile.GrowthType = FileGrowthType.Percent;
                logFile.Growth = 10;
                databaseToCreate.LogFiles.Add(logFile);
                AddLog("DONE");

                AddLog("Create Database");
                // If the database already exists, the run disconnects and ends here. Its objects,
                // owner and registry path are left untouched.
                if (!server.Databases.Contains(dbSSTDB))
                {
                    databaseToCreate.Create();
                    AddLog("DONE");
                }
                else
                {
                    AddLog("Databse already exists.");
                    server.ConnectionContext.Disconnect();
                    return;
                }

                AddLog("Set F257 as owner.");
                // Reaches the new database through the server's Databases collection, not through
                // databaseToCreate, then makes F257 its owner.
                server.Databases[dbSSTDB].SetOwner("F257");
                AddLog("DONE");

                AddLog("ALTER DATABASE SSTDB2");
                // Sets the recovery model to bulk-logged with a direct statement on the same
                // connection.
                server.ConnectionContext.ExecuteNonQuery("ALTER DATABASE " + dbSSTDB + " SET RECOVERY BULK_LOGGED");
                AddLog("DONE");

                // The last three letters of each file name pick its kind. Only all-upper or
                // all-lower case matches, so a file ending in Tab is skipped.
                var files = Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory + "sql");
                foreach (string file in files)
                {

                    if (file.Substring(file.Count()-3) == "TAB" || file.Substring(file.Count()-3) == "tab")
                        SQLTables.Add(Path.GetFileName(file));
                }

                for (int i = 0; i < SQLTables.Count; i++)
                {
                    // The object name drops a four-character prefix and a four-character suffix.
                    // For example, dbo.Customer.TAB has length 16, and Substring(4, 8) gives
                    // Customer.
                    AddLog("Create table " + SQLTables[i].Substring(4, SQLTables[i].Length-8));
                    StreamReader sr = new StreamReader(AppDomain.CurrentDomain.BaseDirectory + "sql\\" + SQLTables[i]);
                    data = sr.ReadToEnd();
                    sr.Close();
                    // A table that already exists keeps its definition and its script is not run;
                    // YES is logged either way.
                    if (!server.Databases[dbSSTDB].Tables.Contains(SQLTables[i].Substring(4, SQLTables[i].Length - 8)))
                    {
                        server.ConnectionContext.ExecuteNonQuery(data);
                        data = null;
                    }
                    AddLog("YES");
                }

                SQLTables.Clear();
                files = null;

                // Views run after the tables, so a view script that selects from those tables
                // finds them in place.
                AddLog("Create views");
                files = Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory + "sql");
                foreach (string file in files)
                {
                    if (file.Substring(file.Count() - 3) == "VIW" || file.Substring(file.Count() - 3) == "viw")
                        SQLTables.Add(Path.GetFileName(file));
                }

                for (int i = 0; i < SQLTables.Count; i++)
                {
                    int startonVIW = 4;
                    int result;
                    // A view file may carry a three-digit number after dbo.; if those three
                    // characters parse, the name starts at 7. For example, dbo.010Orders.VIW
                    // (length 17) gives Substring(7, 6) = Orders, and dbo.Orders.VIW gives
                    // Substring(4, 6) = Orders.
                    if (Int32.TryParse(SQLTables[i].Substring(4, 3), out result))
                        startonVIW = 7;
                    AddLog("Create view " + SQLTables[i].Substring(startonVIW, SQLTables[i].Length - 4 - startonVIW));
                    StreamReader sr = new StreamReader(AppDomain.CurrentDomain.BaseDirectory + "sql\\" + SQLTables[i]);
                    data = sr.ReadToEnd();
                    sr.Close();

                    if (!server.Databases[dbSSTDB].Views.Contains(SQLTables[i].Substring(startonVIW, SQLTables[i].Length - 4 - startonVIW)))
                    {
                        server.ConnectionContext.ExecuteNonQuery(data);
                        data = null;
                    }
                    AddLog("YES");
                }

                SQLTables.Clear();

                AddLog("Create stored procedures");
                files = null;
                files = Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory + "sql");
                foreach (string file in files)
                {

                    if (file.Substring(file.Count()-3) == "PRC" || file.Substring(file.Count()-3) == "prc")
                        SQLTables.Add(Path.GetFileName(file));
                }

                for (int i = 0; i < SQLTables.Count; i++)
                {
                    AddLog("Create procedure " + SQLTables[i].Substring(4, SQLTables[i].Length-8));
                    StreamReader sr = new StreamReader(AppDomain.CurrentDomain.BaseDirectory + "sql\\" + SQLTables[i]);
                    data = sr.ReadToEnd();
                    sr.Close();
                    // Procedures use the same dbo. name cut as tables and are skipped when already
                    // present.
                    if (!server.Databases[dbSSTDB].StoredProcedures.Contains(SQLTables[i].Substring(4, SQLTables[i].Length - 8)))
                    {
                        server.ConnectionContext.ExecuteNonQuery(data);
                        data = null;
                    }
                    AddLog("YES");
                }

                AddLog("Insert default-values");
                // Each line of dbo.dbvalues.val is sent as its own statement, so a statement must
                // not span lines. Reading stops at end of file, and the using block closes the
                // file even if a statement throws.
                using (StreamReader srd = new StreamReader(AppDomain.CurrentDomain.BaseDirectory + "sql\\dbo.dbvalues.val"))
                while (true)
                {
                    string line = srd.ReadLine();
                    if (line == null)
                        break;
                    server.ConnectionContext.ExecuteNonQuery(line);
                }

                // Disconnects before the registry write, so the path is stored only after every
                // script has run.
                server.ConnectionContext.Disconnect();
                AddLog("DONE");

                // The path, with its trailing backslash, goes under the same key Form1_Load read
                // it from, chosen by is64Bit.
                if (is64Bit == true)
                    Registry.SetValue(@"HKEY_LOCAL_MACHINE\Software\Wow6432Node\DALTATO\Torlenor\ Default", "DBPath", txtDBpath.Text);
                else
                    Registry.SetValue(@"HKEY_LOCAL_MACHINE\Software\DALTATO\Torlenor\ Default", "DBPath", txtDBpath.Text);
                MessageBox.Show("Databse created!");
            }
            catch (Exception ex)
            {
                // Any failure above lands here. FAILED fills the result of the pending step, then
                // the exception message and up to two levels of inner messages follow as rows of
                // their own.
                server.ConnectionContext.Disconnect();
                AddLog("FAILED");
                AddLog(ex.Message);
                if (ex.InnerException != null)
                {
                    AddLog(ex.InnerException.Message);
                    if (ex.InnerException.InnerException != null)
                    {
                        AddLog(ex.InnerException.InnerException.Message);
                    }
                }
            }
        }

        /// <summary>
        /// Sets up the log columns and loads the settings from the registry before any button is
        /// used.
        /// </summary>
        private void Form1_Load(object sender, EventArgs e)
        {
            //----------------------------------
            //  Defining the list view columns
            //----------------------------------
            dbLog.GridLines = true;
            dbLog.View = View.Details;
            dbLog.Columns.Add("Datetime", 150);
            dbLog.Columns.Add("Action", 570);
            // AddLog's arr fills these three columns in this order: time, action, result.
            dbLog.Columns.Add("Result", 70);

            // GetValue returns the given default when the value is absent. A non-empty server name
            // under Wow6432Node sets is64Bit; otherwise the name is read from the plain Software
            // key.
            dbServerMachineName = (string)Registry.GetValue(@"HKEY_LOCAL_MACHINE\Software\Wow6432Node\DALTATO\Torlenor\ Default", "DBServer", "");
            if (dbServerMachineName != "")
                is64Bit = true;
            else
                dbServerMachineName = (string)Registry.GetValue(@"HKEY_LOCAL_MACHINE\Software\DALTATO\Torlenor\ Default", "DBServer", "");

            // The same choice of key decides where DBPath and DBVersion come from.
            if (is64Bit == true)
            {
                txtDBpath.Text = (string)Registry.GetValue(@"HKEY_LOCAL_MACHINE\Software\Wow6432Node\DALTATO\Torlenor\ Default", "DBPath", "");
                DBVersion = (string)Registry.GetValue(@"HKEY_LOCAL_MACHINE\Software\Wow6432Node\DALTATO\Torlenor\ Default", "DBVersion", "");
            }
            else
            {
                txtDBpath.Text = (string)Registry.GetValue(@"HKEY_LOCAL_MACHINE\Software\DALTATO\Torlenor\ Default", "DBPath", "");
                DBVersion = (string)Registry.GetValue(@"HKEY_LOCAL_MACHINE\Software\DALTATO\Torlenor\ Default", "DBVersion", "");
            }
        }

        private void dbLog_SelectedIndexChanged(object sender, EventArgs e)
        {

        }

        /// <summary>
        /// After a Yes/No confirmation, connects as sa and drops SSTDB2, then the F257 login. A
        /// missing object is logged and skipped.
        /// </summary>
        private void DB_delete_Click(object sender, EventArgs e)
        {
            string login = "<sa-password>";
            Server server;
            if (MessageBox.Show("Do you really want to delete database?", "Databse tool", MessageBoxButtons.YesNo) == DialogResult.No)
                return;

            dbLog.Items.Clear();
            // Handling for servers
            AddLog("Connecting ToolBar server");
            server = new Server(dbServerMachineName);
            if (txtpwdSA.Text != "")
                login = txtpwdSA.Text;
            try
            {
                server.ConnectionContext.LoginSecure = false;
                server.ConnectionContext.Password = login;
                server.ConnectionContext.Login = "sa";
                server.ConnectionContext.Connect();

                AddLog("OK");
                AddLog("Delete Database.");
                // The database goes first because F257 owns it after creation, and SQL Server
                // refuses to drop a login that owns a database.
                if (server.Databases.Contains("SSTDB2"))
                {
                    server.Databases["SSTDB2"].Drop();
                    AddLog("DONE");
                }
                else
                {
                    AddLog("Database does not exist.");
                }

                AddLog("Delete F257 Acount.");
                if (server.Logins.Contains("F257"))
                {
                    server.Logins["F257"].Drop();
                    AddLog("DONE");
                }
                else
                {
                    AddLog("Login account does not exist.");
                }

                server.ConnectionContext.Disconnect();
            }
            catch (Exception ex)
            {
                server.ConnectionContext.Disconnect();
                AddLog("FAILED");
                AddLog(ex.Message);
                if (ex.InnerException != null)
                {
                    AddLog(ex.InnerException.Message);
                    if (ex.InnerException.InnerException != null)
                    {
                        AddLog(ex.InnerException.InnerException.Message);
                    }
                }
            }

        }

        private void App_close_Click(object sender, EventArgs e)
        {
            // Ends the application's message loop, closing this form along with any backup forms
            // opened from it.
            Application.Exit();
        }
        /// <summary>
        /// Reports without changing anything. It checks that each table script's table exists,
        /// compares .Def column lists with the live tables, and shows a summary saying whether an
        /// upgrade is needed.
        /// </summary>
        private void Check_DB_Click(object sender, EventArgs e)
        {
            bool ready;
            bool NotUpToDate = false;
            string data;
            List<string> SQLTables = new List<string>();

            dbLog.Items.Clear();

            AddLog("Connecting To server");
            Server server = new Server(dbServerMachineName);
            try
            {
                server.ConnectionContext.LoginSecure = false;
                // Connects as F257 rather than sa, so the sa password box is not used here.
                server.ConnectionContext.Password = "<db-user-password>";
                server.ConnectionContext.Login = "F257";
                server.ConnectionContext.Connect();

                AddLog("OK");
                var files = Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory + "sql");
                foreach (string file in files)
                {
                    if (file.Substring(file.Count() - 3) == "TAB" || file.Substring(file.Count() - 3) == "tab")
                        SQLTables.Add(Path.GetFileName(file));
                }

                for (int i = 0; i < SQLTables.Count; i++)
                {
                    AddLog("Table " + SQLTables[i].Substring(4, SQLTables[i].Length - 8) + " exists?");
                    // A missing table logs NO and marks the database as out of date.
                    if (server.Databases["SSTDB2"].Tables.Contains(SQLTables[i].Substring(4, SQLTables[i].Length - 8)))
                        AddLog("YES");
                    else
                    {
                        AddLog("NO");
                        NotUpToDate = true;
                    }
                }
                for (int i = 0; i < SQLTables.Count; i++)
                {
                    // Only tables with a matching dbo.<name>.Def file get a column check; the file
                    // lists one column per line.
                    if (File.Exists(AppDomain.CurrentDomain.BaseDirectory + "sql\\dbo." + SQLTables[i].Substring(4, SQLTables[i].Length - 8) + ".Def"))
                    {
                        AddLog("Check field-definition of table " + SQLTables[i].Substring(4, SQLTables[i].Length - 8));
                        // A .Def whose table is missing logs FAILED; the first pass has already
                        // set NotUpToDate for that table.
                        if (server.Databases["SSTDB2"].Tables.Contains(SQLTables[i].Substring(4, SQLTables[i].Length - 8)))
                        {
                            StreamReader sr = new StreamReader(AppDomain.CurrentDomain.BaseDirectory + "sql\\dbo." + SQLTables[i].Substring(4, SQLTables[i].Length - 8) + ".Def");
                            ready = true;
                            while (ready)
                            {
                                data = sr.ReadLine();
                                
                                // An empty line ends the list just as end of file does, so columns
                                // after a blank line are not checked.
                                if (data == null || data == "")
                                    break;
                                // Each line starts with the bracketed column name, taken from
                                // position 1 up to the first ]. For example, [CustomerId] int NOT
                                // NULL has ] at 11, so Substring(1, 10) gives CustomerId.
                                int indxof = data.IndexOf(']');
                                // The first missing column logs FAILED, ends the reading for this
                                // table and marks the database as out of date.
                                if (!server.Databases["SSTDB2"].Tables[SQLTables[i].Substring(4, SQLTables[i].Length - 8)].Columns.Contains(data.Substring(1, indxof - 1)))
                                {
                                    AddLog("FAILED");
                                    ready = false;
                                    NotUpToDate = true;
                                }
                            }
                            sr.Close();
                            // OK appears only when every listed column was found.
                            if (ready == true)
                                AddLog("OK");
                        }
                        else
                            AddLog("FAILED");
                    }

                }
                if (NotUpToDate == true )
                    MessageBox.Show("Database-check complete, but not all table-definitions up to date!" + Environment.NewLine + Environment.NewLine + "Database-upgrade is required!");
                else
                    MessageBox.Show("Database-check complete, all table-definitions up to date!");
                server.ConnectionContext.Disconnect();

            }
            catch (Exception ex)
            {
                server.ConnectionContext.Disconnect();
                AddLog("FAILED");
                AddLog(ex.Message);
                if (ex.InnerException != null)
                {
                    AddLog(ex.InnerException.Message);
                    if (ex.InnerException.InnerException != null)
                    {
                        AddLog(ex.InnerException.InnerException.Message);
                    }
                }
            }
        }

        /// <summary>
        /// Only OK in the folder dialog replaces the path text; cancelling keeps what was there.
        /// </summary>
        private void cmdPath_Click(object sender, EventArgs e)
        {
            DialogResult result = folderBrowserDialog1.ShowDialog();
            if (result == DialogResult.OK)
                txtDBpath.Text = folderBrowserDialog1.SelectedPath;
            else
            { }
        }

        /// <summary>
        /// Brings an existing SSTDB2 up to the scripts as F257. It creates missing tables, adds the
        /// .Def columns the tables lack, then drops and recreates every view that has a script.
        /// Stored procedures are left as they are.
        /// </summary>
        private void DB_Update_Click(object sender, EventArgs e)
        {
            string data;
            string loginPassword = "<db-user-password>";
            dbLog.Items.Clear();
            List<string> SQLTables = new List<string>();

            AddLog("Connecting To server");
            Server server = new Server(dbServerMachineName);
            try
            {
		    		server.ConnectionContext.LoginSecure = false;
		    		server.ConnectionContext.Password = loginPassword;
		    		server.ConnectionContext.Login = "F257";
		    		server.ConnectionContext.Connect();

    				AddLog("OK");
    				var files = Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory + "sql");
    				foreach (string file in files)
    				{
    						if (file.Substring(file.Count() - 3) == "TAB" || file.Substring(file.Count() - 3) == "tab")
    								SQLTables.Add(Path.GetFileName(file));
    				}
    				//----------------------------
    				//	Create missing tables
    				//----------------------------
    				for (int i = 0; i < SQLTables.Count; i++)
    				{
    						// The script is read for every table but run only when the table is
    						// missing. A row is logged only when a table is created.
    						StreamReader sr = new StreamReader(AppDomain.CurrentDomain.BaseDirectory + "sql\\" + SQLTables[i]);
    						data = sr.ReadToEnd();
    						sr.Close();
    						if (!server.Databases["SSTDB2"].Tables.Contains(SQLTables[i].Substring(4, SQLTables[i].Length - 8)))
    						{
    								AddLog("Create table " + SQLTables[i].Substring(4, SQLTables[i].Length - 8));
    								server.ConnectionContext.ExecuteNonQuery(data);
    								data = null;
    								AddLog("DONE");
    						}
    				}

    				//-----------------------------
    				//  Add missing definitions
    				//-----------------------------
    				for (int i = 0; i < SQLTables.Count; i++)
    				{
    						if (File.Exists(AppDomain.CurrentDomain.BaseDirectory + "sql\\dbo." + SQLTables[i].Substring(4, SQLTables[i].Length - 8) + ".Def"))
    						{

    								// Columns are added only to tables that exist; a .Def for a
    								// missing table logs FAILED.
    								if (server.Databases["SSTDB2"].Tables.Contains(SQLTables[i].Substring(4, SQLTables[i].Length - 8)))
    								{
    										using (StreamReader sr = new StreamReader(AppDomain.CurrentDomain.BaseDirectory + "sql\\dbo." + SQLTables[i].Substring(4, SQLTables[i].Length - 8) + ".Def"))
    										while (true)
    										{
    												string line = sr.ReadLine();
    												// As in Check_DB_Click, an empty line ends the
    												// column list.
    												if (line == null || line == "")
    														break;
    												int indxof = line.IndexOf(']');
    												// Only columns the table lacks are added; an
    												// existing column keeps its type even if its line
    												// differs.
    												if (!server.Databases["SSTDB2"].Tables[SQLTables[i].Substring(4, SQLTables[i].Length - 8)].Columns.Contains(line.Substring(1, indxof - 1)))
    												{
                                                        // Removes square brackets in pairs, one [ and one ]
                                                        // per pass, until either kind runs out. For example,
                                                        // [Note] [nvarchar](50) NULL becomes Note
                                                        // [nvarchar](50) NULL after the first pass and Note
                                                        // nvarchar(50) NULL after the second; the third pass
                                                        // finds none and stops.
                                                        string tempLine = line;
                                                        int openBracket, closeBracket;
			            								do
			            								{
			            						 			 openBracket = tempLine.IndexOf('[');
				            									if (openBracket != -1)
				            										tempLine = tempLine.Remove(openBracket, 1);
			            									closeBracket = tempLine.IndexOf(']');
				            									if (closeBracket != -1)
				            										tempLine = tempLine.Remove(closeBracket, 1);
			            									}while (openBracket != -1 && closeBracket != -1);
    														// The table name is bracket-quoted with any ]
    														// doubled, and the stripped line gives the column
    														// definition, as in Alter table [Customer] Add Note
    														// nvarchar(50) NULL. No row is logged for an added
    														// column.
    														server.ConnectionContext.ExecuteNonQuery("Alter table [" + SQLTables[i].Substring(4, SQLTables[i].Length - 8).Replace("]", "]]") +
    																																"] Add " + tempLine);
    												}
    										}
    								}
    								else
    										AddLog("FAILED");
    						}
    				}

    				//-----------------------------
    				//  Update views
    				//-----------------------------
    				SQLTables.Clear();
    				files = null;
    				// Views are collected with the same three-letter rule as in cmdCreate_Click.
    				files = Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory + "sql");
    				foreach (string file in files)
    				{

    						if (file.Substring(file.Count() - 3) == "VIW" || file.Substring(file.Count() - 3) == "viw")
    								SQLTables.Add(Path.GetFileName(file));
    				}

    				for (int i = 0; i < SQLTables.Count; i++)
    				{
    						int startonVIW = 4;
    						int result;
    						if (Int32.TryParse(SQLTables[i].Substring(4, 3), out result))
    								startonVIW = 7;
    						// Every scripted view that exists is dropped, so the create pass
    						// below, which skips views still present, rebuilds each one from its
    						// current script. DONE is logged whether or not the view was there.
    						AddLog("Drop view " + SQLTables[i].Substring(startonVIW, SQLTables[i].Length - 4 - startonVIW));
    						if (server.Databases["SSTDB2"].Views.Contains(SQLTables[i].Substring(startonVIW, SQLTables[i].Length - 4 - startonVIW)))
    						{
    								server.ConnectionContext.ExecuteNonQuery("Drop View [" + SQLTables[i].Substring(startonVIW, SQLTables[i].Length - 4 - startonVIW).Replace("]", "]]") + "]");
    								data = null;
    						}
    						AddLog("DONE");
    				}
    				// The drop pass used SQL, so the views read before it are read again.
    				server.Databases["SSTDB2"].Views.Refresh();
    				// Uses the same name cut as the drop pass, so each script is matched to the
    				// view just dropped.
    				for (int i = 0; i < SQLTables.Count; i++)
    				{
    						int startonVIW = 4;
    						int result;
    						if (Int32.TryParse(SQLTables[i].Substring(4, 3), out result))
    								startonVIW = 7;
    						AddLog("Create view " + SQLTables[i].Substring(startonVIW, SQLTables[i].Length - 4 - startonVIW));
    						StreamReader sr = new StreamReader(AppDomain.CurrentDomain.BaseDirectory + "sql\\" + SQLTables[i]);
    						data = sr.ReadToEnd();
    						sr.Close();

    						if (!server.Databases["SSTDB2"].Views.Contains(SQLTables[i].Substring(startonVIW, SQLTables[i].Length - 4 - startonVIW)))
    						{
    								server.ConnectionContext.ExecuteNonQuery(data);
    								data = null;
    						}
    						AddLog("YES");
    				}
    				server.ConnectionContext.Disconnect();
    				// Shown only after tables, columns and views have all been processed without
    				// an exception.
    				MessageBox.Show("Database upgraded succesfully!");

            }
            catch (Exception ex)
            {
                server.ConnectionContext.Disconnect();
                AddLog("FAILED");
                AddLog(ex.Message);
                if (ex.InnerException != null)
                {
                    AddLog(ex.InnerException.Message);
                    if (ex.InnerException.InnerException != null)
                    {
                        AddLog(ex.InnerException.InnerException.Message);
                    }
                }
            }
        }

        /// <summary>
        /// Show opens the backup form without blocking, and each click creates a new instance.
        /// </summary>
        private void Create_DB_Backup_Click(object sender, EventArgs e)
        {
            Form DB_Backup = new DB_Backup_frm();
            DB_Backup.Show();
        }

		/// <summary>
		/// Disposes the designer's component container when disposing is true; on the finalizer
		/// path only the base class runs.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}
    }
}
