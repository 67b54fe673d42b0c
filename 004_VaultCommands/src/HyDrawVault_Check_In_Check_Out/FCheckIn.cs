using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.DataManagement.Client.Framework.Vault.Currency.Connections;
using Autodesk.DataManagement.Client.Framework.Vault.Currency.Entities;
using VaultAPI_Interface;
using VaultCommands;
using VaultLocalization;
using Application = Autodesk.AutoCAD.ApplicationServices.Application;

namespace HyDrawVault_Check_In_Check_Out
{
    /// <summary>
    /// Checks the active drawing into the vault with a comment: a file that is not in the vault
    /// yet is added, a checked-out one is checked in as a new version.
    /// </summary>
    public class FCheckIn : Form
    {
        private ResManager Rm = new ResManager();
        private string filePath;
        private Connection connection;
        private FileIteration fileIteration;

        #region Constructor
        /// <summary>
        /// path "" means the active drawing's file; iteration null means the file is new to the
        /// vault. The two callers pass true for checkIn and the form always checks in.
        /// </summary>
        public FCheckIn(string path, bool checkIn, bool inWorkingFolder, Connection conn, IWin32Window owner, FileIteration iteration)
        {
            InitializeComponent();
            filePath = path;
            connection = conn;
            fileIteration = iteration;
        }
        #endregion Constructor

        #region Events
        private void btnOK_Click(object sender, EventArgs e)
        {
            try
            {
                Document doc = Application.DocumentManager.MdiActiveDocument;
                string path = filePath == "" ? doc.Name : filePath;
                if (fileIteration == null)
                    AutodeskVault.AddFile(connection, GetVaultFolder(path), path, txtComment.Text);
                else
                    AutodeskVault.CheckInFile(connection, fileIteration, path, txtComment.Text);

                // The check-in left the local copy read-only; kept checked out, it is checked out again.
                if (chkKeepCheckedOut.Checked)
                    VaultCommands.VaultCommands.HyDrawVaultCheckOut_ChangeInCheckInState();
                VaultEventHandler.UpdateUIforVault();
                DialogResult = DialogResult.OK;
                Close();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, Rm.GetString("HydrawVault"));
            }
        }
        #endregion Events

        #region Private Methods
        /// <summary>
        /// The vault folder whose local folder holds the file: with the working folder
        /// "/work/" the file "/work/A/B/x.dwg" goes to "$/A/B", "/work/x.dwg" to "$".
        /// </summary>
        private string GetVaultFolder(string path)
        {
            string workingFolder = AutodeskVault.GetLocalWorkingFolder(connection, "$");
            string folder = Path.GetDirectoryName(path) + Path.DirectorySeparatorChar;
            string relative = folder.Substring(workingFolder.Length).TrimEnd(Path.DirectorySeparatorChar);
            return relative == "" ? "$" : "$/" + relative.Replace(Path.DirectorySeparatorChar, '/');
        }
        #endregion Private Methods

        #region Form Event
        private void FCheckIn_Load(object sender, EventArgs e)
        {
            string title = Text;
            Rm.UpdateFromResourceFile(Controls, ref title);
            Text = title;
        }
        #endregion Form Event

        #region Protected Methods

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #endregion

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            lblComment = new Label();
            txtComment = new TextBox();
            chkKeepCheckedOut = new CheckBox();
            btnOK = new Button();
            btnCancel = new Button();
            SuspendLayout();
            // lblComment
            lblComment.AutoSize = true;
            lblComment.Location = new Point(12, 9);
            lblComment.Name = "lblComment";
            lblComment.Size = new Size(51, 13);
            lblComment.TabIndex = 0;
            lblComment.Text = "Comment";
            // txtComment
            txtComment.Location = new Point(12, 27);
            txtComment.Multiline = true;
            txtComment.Name = "txtComment";
            txtComment.ScrollBars = ScrollBars.Vertical;
            txtComment.Size = new Size(336, 80);
            txtComment.TabIndex = 1;
            // chkKeepCheckedOut
            chkKeepCheckedOut.AutoSize = true;
            chkKeepCheckedOut.Location = new Point(12, 115);
            chkKeepCheckedOut.Name = "chkKeepCheckedOut";
            chkKeepCheckedOut.Size = new Size(112, 17);
            chkKeepCheckedOut.TabIndex = 2;
            chkKeepCheckedOut.Text = "Keep checked out";
            chkKeepCheckedOut.UseVisualStyleBackColor = true;
            // btnOK
            btnOK.Location = new Point(192, 140);
            btnOK.Name = "btnOK";
            btnOK.Size = new Size(75, 25);
            btnOK.TabIndex = 3;
            btnOK.Text = "OK";
            btnOK.UseVisualStyleBackColor = true;
            btnOK.Click += btnOK_Click;
            // btnCancel
            btnCancel.DialogResult = DialogResult.Cancel;
            btnCancel.Location = new Point(273, 140);
            btnCancel.Name = "btnCancel";
            btnCancel.Size = new Size(75, 25);
            btnCancel.TabIndex = 4;
            btnCancel.Text = "Cancel";
            btnCancel.UseVisualStyleBackColor = true;
            // FCheckIn
            AcceptButton = btnOK;
            AutoScaleDimensions = new SizeF(96F, 96F);
            AutoScaleMode = AutoScaleMode.Dpi;
            CancelButton = btnCancel;
            ClientSize = new Size(360, 175);
            Controls.Add(lblComment);
            Controls.Add(txtComment);
            Controls.Add(chkKeepCheckedOut);
            Controls.Add(btnOK);
            Controls.Add(btnCancel);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "FCheckIn";
            ShowIcon = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterScreen;
            Text = "Check In";
            Load += FCheckIn_Load;
            ResumeLayout(false);
            PerformLayout();
        }
        #endregion

        #region Private Field

        private Label lblComment;
        private TextBox txtComment;
        private CheckBox chkKeepCheckedOut;
        private Button btnOK;
        private Button btnCancel;

        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        #endregion Private Field
    }
}
