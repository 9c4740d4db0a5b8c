/*
 * Backs up the SSTDB2 database to a file path typed by the user. Pressing the button connects with
 * a SQL login to the server named by the open Database window and has SMO write a full database
 * backup to that path. The result, or the error message with every nested inner message, is shown
 * in a message box.
 */
using System;
using System.Linq;
using System.Windows.Forms;
using Microsoft.SqlServer.Management.Smo;

namespace DatabaseTool
{
    public partial class DB_Backup_frm : Form
    {
        public DB_Backup_frm()
        {
            InitializeComponent();
        }

        private void cmdBackup_Click(object sender, EventArgs e)
        {
            // An empty box stops here before any connection is made. A path of only spaces passes
            // this check and goes on to SMO.
            if (txtBackupFile.Text == "")
            {
                MessageBox.Show("Insert backup file.");
                return;
            }
            // Connects to the server that the open Database window read from the registry, as the
            // application login, as Check and Update do.
            Server server = new Server(Application.OpenForms.OfType<DB_frm>().First().dbServerMachineName);
            try
            {
                // With LoginSecure false, SMO uses SQL Server authentication with the Login and
                // Password set next instead of the Windows account.
                server.ConnectionContext.LoginSecure = false;
                server.ConnectionContext.Password = "<db-user-password>";
                server.ConnectionContext.Login = "F257";
                // A wrong login or an unreachable server throws here and goes to the catch.
                server.ConnectionContext.Connect();

                Backup backup = new Backup();
                backup.Action = BackupActionType.Database;
                backup.Database = "SSTDB2";
                backup.Devices.AddDevice(txtBackupFile.Text, DeviceType.File);
                // Runs synchronously, so the window waits until the backup is written or fails.
                backup.SqlBackup(server);

                server.ConnectionContext.Disconnect();
                MessageBox.Show("Backup created!");
            }
            catch (Exception ex)
            {
                // Also runs when Connect itself failed, so nothing is left open either way.
                server.ConnectionContext.Disconnect();
                string message = ex.Message;
                // Walks the InnerException chain; an outer message with one inner exception shows
                // as two lines.
                for (Exception inner = ex.InnerException; inner != null; inner = inner.InnerException)
                    message += Environment.NewLine + inner.Message;
                MessageBox.Show(message);
            }
        }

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
