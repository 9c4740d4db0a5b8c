/*
 * Runs the Database window as Program does and presses its buttons. The tests check message-box
 * texts, the log list, registry values and the SQLite files that the SMO classes write. Each test
 * gets fresh server and data folders, writes them to the registry before the window is built, and
 * disposes every open form afterwards. Click answers the modal message box from a timer, because
 * PerformClick does not return while the box is open. The tests run one at a time because they
 * share the registry key, Application.OpenForms and the message loop.
 */
using System;
using System.Data.SQLite;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using DatabaseTool;
using Microsoft.SqlServer.Management.Smo;
using Microsoft.Win32;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace DatabaseWindow.Tests
{
    // Drives the Database window as Program starts it, under Xvfb, against the SMO stand-in.
    public class DatabaseWindowTests : IDisposable
    {
        /// <summary>
        /// The window reads DBServer and DBPath from this key, so each test writes them before
        /// building it.
        /// </summary>
        const string Key = @"HKEY_LOCAL_MACHINE\Software\DALTATO\Torlenor\ Default";
        /// <summary>
        /// One folder per test run; the GUID keeps runs apart.
        /// </summary>
        static readonly string Root = Path.Combine(Path.GetTempPath(), "dbwindow-tests-" + Guid.NewGuid().ToString("N"));
        readonly string server, dbPath;
        readonly DB_frm form;

        static DatabaseWindowTests()
        {
            // Mono keeps its registry in files under the folder named here, so every key written
            // stays inside Root.
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Root, "registry"));
            // xunit's domain under Mono has a base directory without the trailing '/' that the
            // window's BaseDirectory + "sql" expects of an exe's.
            AppDomainSetup setup = (AppDomainSetup)typeof(AppDomain).GetProperty("SetupInformationNoCopy", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(AppDomain.CurrentDomain);
            // A base of /tmp/x becomes /tmp/x/. One that already ends in '/' is unchanged, since
            // TrimEnd removes the slash first.
            setup.ApplicationBase = setup.ApplicationBase.TrimEnd('/') + "/";
        }

        public DatabaseWindowTests()
        {
            // Each test gets its own folder, so a database left by one test is not seen by the
            // next.
            string dir = Path.Combine(Root, Guid.NewGuid().ToString("N"));
            server = Path.Combine(dir, "server");
            dbPath = Path.Combine(dir, "data");
            Registry.SetValue(Key, "DBServer", server);
            Registry.SetValue(Key, "DBPath", dbPath);
            // Built after the registry values are set, so its start-up sees this test's folders.
            form = new DB_frm();
            form.Show();
        }

        public void Dispose()
        {
            // ToList copies the list first, because disposing a form removes it from OpenForms
            // during the loop. This also closes a backup window that a test opened.
            foreach (Form open in Application.OpenForms.Cast<Form>().ToList())
                open.Dispose();
        }

        T Get<T>(Form owner, string name) where T : Control
        {
            // Looks only among the form's direct children.
            return (T)owner.Controls[name];
        }

        // Presses a button and answers the message box it shows; returns the box's text.
        string Click(Form owner, string button, DialogResult answer = DialogResult.OK)
        {
            // Stays null if the button shows no message box.
            string text = null;
            Timer timer = new Timer { Interval = 50 };
            // The tick runs inside the message box's own loop every 50 ms. It finds Mono's
            // MessageBoxForm, reads its private text and closes it with the given answer.
            timer.Tick += (s, e) =>
            {
                Form box = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.GetType().Name == "MessageBoxForm");
                if (box == null)
                    return;
                timer.Stop();
                text = (string)box.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(box);
                box.DialogResult = answer;
            };
            timer.Start();
            Get<Button>(owner, button).PerformClick();
            // Stops the timer when no box appeared, so it cannot answer a box from a later step.
            timer.Stop();
            return text;
        }

        string[] Log()
        {
            // Gives each row as Action|Result, leaving out the time in SubItems[0].
            return Get<ListView>(form, "dbLog").Items.Cast<ListViewItem>().Select(i => i.SubItems[1].Text + "|" + i.SubItems[2].Text).ToArray();
        }

        /// <summary>
        /// The data file the window is expected to create under the data folder.
        /// </summary>
        string Database { get { return Path.Combine(dbPath, "SSTDB2.mdf"); } }

        object Scalar(string file, string sql)
        {
            using (SQLiteConnection connection = new SQLiteConnection("Data Source=" + file))
            {
                connection.Open();
                // Gives the first column of the first row. The tests also use it to run DDL, which
                // returns no row.
                return new SQLiteCommand(sql, connection).ExecuteScalar();
            }
        }

        void Create()
        {
            // Expects the window's exact success text.
            Assert.Equal("Databse created!", Click(form, "cmdCreate"));
        }

        [Fact]
        public void Start_shows_the_log_columns_and_the_registry_values()
        {
            Assert.Equal(new[] { "Datetime", "Action", "Result" }, Get<ListView>(form, "dbLog").Columns.Cast<ColumnHeader>().Select(c => c.Text));
            Assert.Equal(dbPath, Get<TextBox>(form, "txtDBpath").Text);
            Assert.Equal(server, form.dbServerMachineName);
        }
        [Fact]
        public void Path_button_puts_the_picked_folder_in_the_path_box()
        {
            // Presets SelectedPath on the window's private dialog, so pressing OK returns a known
            // folder.
            FolderBrowserDialog dialog = (FolderBrowserDialog)typeof(DB_frm).GetField("folderBrowserDialog1", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(form);
            dialog.SelectedPath = Path.GetTempPath().TrimEnd('/');
            Timer timer = new Timer { Interval = 50 };
            timer.Tick += (s, e) =>
            {
                // Any open form other than the main window is taken to be the folder picker.
                Form picker = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f != form);
                if (picker == null)
                    return;
                timer.Stop();
                ((Button)typeof(FolderBrowserDialog).GetField("okButton", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(dialog)).PerformClick();
            };
            timer.Start();
            Get<Button>(form, "cmdPath").PerformClick();
            Assert.Equal(Path.GetTempPath().TrimEnd('/'), Get<TextBox>(form, "txtDBpath").Text);
        }

        [Fact]
        public void Create_builds_SSTDB2_from_the_scripts_once()
        {
            Get<TextBox>(form, "txtDBpath").Text = "";
            // An empty path gives a warning and creates nothing.
            Assert.Equal("Insert Database path.", Click(form, "cmdCreate"));

            Get<TextBox>(form, "txtDBpath").Text = dbPath;
            Create();
            Assert.Contains("Create table Customer|YES", Log());
            Assert.Contains("Create view CustomerOrders|YES", Log());
            Assert.Equal("Default customer", Scalar(Database, "select Name from CustomerOrders union select Name from Customer"));
            Assert.Equal("F257", Scalar(Path.Combine(server, "master.db"), "select owner from databases where recovery = 'BULK_LOGGED'"));
            // After a create, the registry holds the path with a backslash added.
            Assert.Equal(dbPath + "\\", Registry.GetValue(Key, "DBPath", ""));

            // A second create only logs that the database exists.
            Click(form, "cmdCreate");
            Assert.Contains("Databse already exists.|", Log());
        }

        [Fact]
        public void Delete_asks_first_then_drops_SSTDB2_and_its_login()
        {
            Get<TextBox>(form, "txtpwdSA").Text = "secret";
            Create();
            Get<TextBox>(form, "txtpwdSA").Text = "wrong";
            Click(form, "DB_delete", DialogResult.Yes);
            // A wrong sa password stops after the connection step, so nothing is deleted.
            Assert.Equal(new[] { "Connecting ToolBar server|FAILED", "Login failed for user 'sa'.|" }, Log());

            Get<TextBox>(form, "txtpwdSA").Text = "secret";
            // Answering No leaves the database file in place.
            Click(form, "DB_delete", DialogResult.No);
            Assert.True(File.Exists(Database));

            Click(form, "DB_delete", DialogResult.Yes);
            Assert.Equal(new[] { "Connecting ToolBar server|OK", "Delete Database.|DONE", "Delete F257 Acount.|DONE" }, Log());
            Assert.False(File.Exists(Database));
        }

        [Fact]
        public void Check_finds_a_missing_table_and_column()
        {
            Create();
            Assert.Equal("Database-check complete, all table-definitions up to date!", Click(form, "Check_DB"));
            Assert.Contains("Check field-definition of table Customer|OK", Log());

            // Removes a column, a view and a table behind the window's back, so Check must report
            // them.
            Scalar(Database, "alter table Customer drop column Email; drop view CustomerOrders; drop table Orders");
            Assert.Contains("Database-upgrade is required!", Click(form, "Check_DB"));
            Assert.Contains("Table Orders exists?|NO", Log());
            Assert.Contains("Check field-definition of table Customer|FAILED", Log());
            Assert.Contains("Check field-definition of table Orders|FAILED", Log());
        }

        [Fact]
        public void Update_adds_what_is_missing_and_recreates_the_views()
        {
            Create();
            // Update must add the dropped Email column back and rebuild the views.
            Scalar(Database, "alter table Customer drop column Email");
            Assert.Equal("Database upgraded succesfully!", Click(form, "DB_Update"));
            Assert.Contains("Drop view CustomerOrders|DONE", Log());
            Assert.Contains("Create view CustomerNames|YES", Log());
            Assert.Equal("Default customer", Scalar(Database, "select Name from CustomerNames"));
            Assert.Equal("Database-check complete, all table-definitions up to date!", Click(form, "Check_DB"));

            Scalar(Database, "drop table Orders");
            Assert.Equal("Database upgraded succesfully!", Click(form, "DB_Update"));
            Assert.Contains("Create table Orders|DONE", Log());
        }

        [Fact]
        public void Backup_writes_a_copy_of_SSTDB2()
        {
            // The backup window opens without blocking, and Single asserts that exactly one is
            // open.
            Get<Button>(form, "Create_DB_Backup").PerformClick();
            DB_Backup_frm backupForm = Application.OpenForms.OfType<DB_Backup_frm>().Single();
            Assert.Equal("Insert backup file.", Click(backupForm, "cmdBackup"));

            string backup = Path.Combine(server, "SSTDB2.bak");
            Get<TextBox>(backupForm, "txtBackupFile").Text = backup;
            // Before Create there is no F257 login on this new server, so Connect fails.
            Assert.Contains("Login failed for user 'F257'.", Click(backupForm, "cmdBackup"));

            Create();
            Scalar(Database, "insert into Orders (Id, CustomerId, Amount) values (7, 1, 300)");
            Assert.Equal("Backup created!", Click(backupForm, "cmdBackup"));
            // Reads the copied file, so the row inserted before the backup must be in it.
            Assert.Equal("300", Scalar(backup, "select Amount from Orders where Id = 7").ToString());

            Server smo = new Server(server);
            smo.ConnectionContext.Login = "sa";
            smo.ConnectionContext.Password = "<sa-password>";
            smo.ConnectionContext.Connect();
            // Drops SSTDB2 through SMO directly, so the backup window's next press finds no
            // database.
            smo.Databases["SSTDB2"].Drop();
            smo.ConnectionContext.Disconnect();
            // The error from SqlBackup reaches the window's catch and is shown as is.
            Assert.Equal("Database 'SSTDB2' does not exist. Make sure that the name is entered correctly.", Click(backupForm, "cmdBackup"));
        }

        [Fact]
        public void Close_ends_the_program()
        {
            Get<Button>(form, "App_close").PerformClick();
            // Pressing Close disposes the main window.
            Assert.True(form.IsDisposed);
            // Takes the quit message that Exit posts, so that it ends no later test's message box.
            Application.DoEvents();
        }
    }
}
