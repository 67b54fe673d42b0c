using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.DataManagement.Client.Framework.Vault.Currency.Connections;
using VaultAPI_Interface;
using VaultCommands;
using VaultLocalization;
using VaultOpen;
using Application = Autodesk.AutoCAD.ApplicationServices.Application;

namespace HyDrawVault_Check_In_Check_Out
{
    /// <summary>
    /// Adds a drawing that lies outside the working folder: the user picks a vault folder, the
    /// drawing is copied into that folder's local folder, added to the vault from there and
    /// opened from there in place of the old one.
    /// </summary>
    public class FAddNewFolder : Form
    {
        private ResManager Rm = new ResManager();
        private Connection connection;

        #region Constructor
        /// <summary>
        /// folders: each vault folder path with its parent's path, as AddFolderInDictionaryforopen
        /// gives them.
        /// </summary>
        public FAddNewFolder(bool inWorkingFolder, Dictionary<string, string> folders, Connection conn, IWin32Window owner)
        {
            InitializeComponent();
            connection = conn;
            OpenVault.FillFolderTree(tvFolders, folders);
        }
        #endregion Constructor

        #region Events
        private void btnOK_Click(object sender, EventArgs e)
        {
            if (tvFolders.SelectedNode == null)
                return;
            try
            {
                string vaultFolder = (string)tvFolders.SelectedNode.Tag;
                Document doc = Application.DocumentManager.MdiActiveDocument;
                string localFolder = AutodeskVault.GetLocalWorkingFolder(connection, vaultFolder);
                string newPath = Path.Combine(localFolder, Path.GetFileName(doc.Name));

                // The copy refuses to overwrite a local file of the same name.
                Directory.CreateDirectory(localFolder);
                File.Copy(doc.Name, newPath);
                AutodeskVault.AddFile(connection, vaultFolder, newPath, "");

                // The added copy is checked in and read-only, so it opens read-only.
                doc.CloseAndDiscard();
                Document newDocument = Application.DocumentManager.Open(newPath, true);
                Application.DocumentManager.MdiActiveDocument = newDocument;
                Application.DocumentManager.CurrentDocument = newDocument;
                VaultEventHandler.UpdateUIforVault();
                Close();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, Rm.GetString("HydrawVault"));
            }
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            // Shown modeless, so DialogResult alone would not close it.
            Close();
        }
        #endregion Events

        #region Form Event
        private void FAddNewFolder_Load(object sender, EventArgs e)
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
            tvFolders = new TreeView();
            btnOK = new Button();
            btnCancel = new Button();
            SuspendLayout();
            // tvFolders
            tvFolders.HideSelection = false;
            tvFolders.Location = new Point(12, 12);
            tvFolders.Name = "tvFolders";
            tvFolders.Size = new Size(296, 260);
            tvFolders.TabIndex = 0;
            // btnOK
            btnOK.Location = new Point(152, 280);
            btnOK.Name = "btnOK";
            btnOK.Size = new Size(75, 25);
            btnOK.TabIndex = 1;
            btnOK.Text = "OK";
            btnOK.UseVisualStyleBackColor = true;
            btnOK.Click += btnOK_Click;
            // btnCancel
            btnCancel.Location = new Point(233, 280);
            btnCancel.Name = "btnCancel";
            btnCancel.Size = new Size(75, 25);
            btnCancel.TabIndex = 2;
            btnCancel.Text = "Cancel";
            btnCancel.UseVisualStyleBackColor = true;
            btnCancel.Click += btnCancel_Click;
            // FAddNewFolder
            AcceptButton = btnOK;
            AutoScaleDimensions = new SizeF(96F, 96F);
            AutoScaleMode = AutoScaleMode.Dpi;
            CancelButton = btnCancel;
            ClientSize = new Size(320, 315);
            Controls.Add(tvFolders);
            Controls.Add(btnOK);
            Controls.Add(btnCancel);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "FAddNewFolder";
            ShowIcon = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterScreen;
            Text = "Select Vault Folder";
            Load += FAddNewFolder_Load;
            ResumeLayout(false);
        }
        #endregion

        #region Private Field

        private TreeView tvFolders;
        private Button btnOK;
        private Button btnCancel;

        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        #endregion Private Field
    }
}
