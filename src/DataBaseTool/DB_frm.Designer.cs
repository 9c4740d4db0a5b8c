namespace DatabaseTool
{
    partial class DB_frm
    {
        private System.ComponentModel.IContainer components = null;

        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(DB_frm));
            this.cmdCreate = new System.Windows.Forms.Button();
            this.dbLog = new System.Windows.Forms.ListView();
            this.DB_delete = new System.Windows.Forms.Button();
            this.Check_DB = new System.Windows.Forms.Button();
            this.App_close = new System.Windows.Forms.Button();
            this.DB_Update = new System.Windows.Forms.Button();
            this.txtDBpath = new System.Windows.Forms.TextBox();
            this.lblDBpath = new System.Windows.Forms.Label();
            this.lblpwd = new System.Windows.Forms.Label();
            this.txtpwdSA = new System.Windows.Forms.TextBox();
            this.cmdPath = new System.Windows.Forms.Button();
            this.folderBrowserDialog1 = new System.Windows.Forms.FolderBrowserDialog();
            this.Create_DB_Backup = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // cmdCreate
            // 
            this.cmdCreate.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.cmdCreate.Location = new System.Drawing.Point(813, 167);
            this.cmdCreate.Name = "cmdCreate";
            this.cmdCreate.Size = new System.Drawing.Size(151, 35);
            this.cmdCreate.TabIndex = 0;
            this.cmdCreate.Text = "Create Database";
            this.cmdCreate.UseVisualStyleBackColor = true;
            this.cmdCreate.Click += new System.EventHandler(this.cmdCreate_Click);
            // 
            // dbLog
            // 
            this.dbLog.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
            | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            this.dbLog.Location = new System.Drawing.Point(12, 12);
            this.dbLog.Name = "dbLog";
            this.dbLog.Size = new System.Drawing.Size(795, 615);
            this.dbLog.TabIndex = 1;
            this.dbLog.UseCompatibleStateImageBehavior = false;
            this.dbLog.SelectedIndexChanged += new System.EventHandler(this.dbLog_SelectedIndexChanged);
            // 
            // DB_delete
            // 
            this.DB_delete.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.DB_delete.Location = new System.Drawing.Point(813, 208);
            this.DB_delete.Name = "DB_delete";
            this.DB_delete.Size = new System.Drawing.Size(151, 35);
            this.DB_delete.TabIndex = 2;
            this.DB_delete.Text = "Delete Database";
            this.DB_delete.UseVisualStyleBackColor = true;
            this.DB_delete.Click += new System.EventHandler(this.DB_delete_Click);
            // 
            // Check_DB
            // 
            this.Check_DB.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.Check_DB.Location = new System.Drawing.Point(813, 291);
            this.Check_DB.Name = "Check_DB";
            this.Check_DB.Size = new System.Drawing.Size(151, 35);
            this.Check_DB.TabIndex = 3;
            this.Check_DB.TabStop = false;
            this.Check_DB.Text = "Check Database";
            this.Check_DB.UseVisualStyleBackColor = true;
            this.Check_DB.Click += new System.EventHandler(this.Check_DB_Click);
            // 
            // App_close
            // 
            this.App_close.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.App_close.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.App_close.Location = new System.Drawing.Point(816, 592);
            this.App_close.Name = "App_close";
            this.App_close.Size = new System.Drawing.Size(151, 35);
            this.App_close.TabIndex = 4;
            this.App_close.Text = "Close";
            this.App_close.UseVisualStyleBackColor = true;
            this.App_close.Click += new System.EventHandler(this.App_close_Click);
            // 
            // DB_Update
            // 
            this.DB_Update.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.DB_Update.Location = new System.Drawing.Point(813, 332);
            this.DB_Update.Name = "DB_Update";
            this.DB_Update.Size = new System.Drawing.Size(151, 35);
            this.DB_Update.TabIndex = 5;
            this.DB_Update.TabStop = false;
            this.DB_Update.Text = "Update Database";
            this.DB_Update.UseVisualStyleBackColor = true;
            this.DB_Update.Click += new System.EventHandler(this.DB_Update_Click);
            // 
            // txtDBpath
            // 
            this.txtDBpath.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.txtDBpath.Location = new System.Drawing.Point(813, 82);
            this.txtDBpath.Name = "txtDBpath";
            this.txtDBpath.Size = new System.Drawing.Size(119, 20);
            this.txtDBpath.TabIndex = 6;
            // 
            // lblDBpath
            // 
            this.lblDBpath.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.lblDBpath.AutoSize = true;
            this.lblDBpath.Location = new System.Drawing.Point(813, 66);
            this.lblDBpath.Name = "lblDBpath";
            this.lblDBpath.Size = new System.Drawing.Size(81, 13);
            this.lblDBpath.TabIndex = 7;
            this.lblDBpath.Text = "Database Path:";
            // 
            // lblpwd
            // 
            this.lblpwd.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.lblpwd.AutoSize = true;
            this.lblpwd.Location = new System.Drawing.Point(813, 115);
            this.lblpwd.Name = "lblpwd";
            this.lblpwd.Size = new System.Drawing.Size(160, 13);
            this.lblpwd.TabIndex = 9;
            this.lblpwd.Text = "Insert 'sa'-passwod if not default:";
            // 
            // txtpwdSA
            // 
            this.txtpwdSA.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.txtpwdSA.Location = new System.Drawing.Point(816, 131);
            this.txtpwdSA.Name = "txtpwdSA";
            this.txtpwdSA.Size = new System.Drawing.Size(148, 20);
            this.txtpwdSA.TabIndex = 8;
            // 
            // cmdPath
            // 
            this.cmdPath.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.cmdPath.Location = new System.Drawing.Point(935, 82);
            this.cmdPath.Name = "cmdPath";
            this.cmdPath.Size = new System.Drawing.Size(29, 20);
            this.cmdPath.TabIndex = 10;
            this.cmdPath.Text = "...";
            this.cmdPath.UseVisualStyleBackColor = true;
            this.cmdPath.Click += new System.EventHandler(this.cmdPath_Click);
            // 
            // Create_DB_Backup
            // 
            this.Create_DB_Backup.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.Create_DB_Backup.Location = new System.Drawing.Point(813, 250);
            this.Create_DB_Backup.Name = "Create_DB_Backup";
            this.Create_DB_Backup.Size = new System.Drawing.Size(151, 35);
            this.Create_DB_Backup.TabIndex = 11;
            this.Create_DB_Backup.Text = "Create Database Backup";
            this.Create_DB_Backup.UseVisualStyleBackColor = true;
            this.Create_DB_Backup.Click += new System.EventHandler(this.Create_DB_Backup_Click);
            // 
            // DB_frm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(976, 636);
            this.Controls.Add(this.Create_DB_Backup);
            this.Controls.Add(this.cmdPath);
            this.Controls.Add(this.lblpwd);
            this.Controls.Add(this.txtpwdSA);
            this.Controls.Add(this.lblDBpath);
            this.Controls.Add(this.txtDBpath);
            this.Controls.Add(this.DB_Update);
            this.Controls.Add(this.App_close);
            this.Controls.Add(this.Check_DB);
            this.Controls.Add(this.DB_delete);
            this.Controls.Add(this.dbLog);
            this.Controls.Add(this.cmdCreate);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Name = "DB_frm";
            this.Text = "Database";
            this.Load += new System.EventHandler(this.Form1_Load);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        private System.Windows.Forms.Button cmdCreate;
        private System.Windows.Forms.ListView dbLog;
        private System.Windows.Forms.Button DB_delete;
        private System.Windows.Forms.Button Check_DB;
        private System.Windows.Forms.Button App_close;
        private System.Windows.Forms.Button DB_Update;
        private System.Windows.Forms.TextBox txtDBpath;
        private System.Windows.Forms.Label lblDBpath;
        private System.Windows.Forms.Label lblpwd;
        private System.Windows.Forms.TextBox txtpwdSA;
        private System.Windows.Forms.Button cmdPath;
        private System.Windows.Forms.FolderBrowserDialog folderBrowserDialog1;
        private System.Windows.Forms.Button Create_DB_Backup;
    }
}
