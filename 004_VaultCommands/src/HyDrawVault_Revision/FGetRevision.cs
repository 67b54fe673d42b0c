/*
 * Lets the user pick one revision of a vault file and replaces the open drawing's local copy with
 * it. Load fills the list from AutodeskVault.GetRevisions and keeps that same list in revisions,
 * so a list index maps straight to a FileIteration. OK closes the drawing without saving, clears
 * the file's attributes and downloads the picked item over the local path. The file is then set
 * read-only again unless OpenVault.IsCheckedOutHere reports a check-out here. The public
 * properties carry that outcome back after the form closes.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.DataManagement.Client.Framework.Vault.Currency.Connections;
using Autodesk.DataManagement.Client.Framework.Vault.Currency.Entities;
using VaultAPI_Interface;
using VaultLocalization;
using VaultOpen;

namespace HyDrawVault_Revision
{
    /// <summary>
    /// Lists the file's revisions; OK closes the drawing and writes the newest version of the
    /// chosen revision over the local copy. The command then opens it as the two properties say.
    /// </summary>
    public class FGetRevision : Form
    {
        private ResManager Rm = new ResManager();
        private Connection connection;
        /// <summary>
        /// Used twice: to fetch the revision list on Load, and after the download to test the
        /// check-out state.
        /// </summary>
        private FileIteration fileIteration;
        private string localFilePath;
        /// <summary>
        /// When false, OK asks before the drawing is closed and discarded.
        /// </summary>
        private bool drawingSaved;
        private Document document;
        private string drawingName;
        /// <summary>
        /// Filled on Load in the same order as the list box items, so SelectedIndex indexes it
        /// directly.
        /// </summary>
        private List<FileIteration> revisions;

        /// <summary>True once the chosen revision is written to the local path.</summary>
        public bool OpenDownloadedFile { get; private set; }

        /// <summary>True unless the file is checked out by this user on this machine.</summary>
        public bool OpenInReadOnly { get; private set; }

        #region Constructor
        public FGetRevision(Connection conn, FileIteration iteration, string localPath, string fileName, bool saved, Document doc)
        {
            InitializeComponent();
            connection = conn;
            fileIteration = iteration;
            localFilePath = localPath;
            drawingSaved = saved;
            document = doc;
            drawingName = fileName;
        }
        #endregion Constructor

        #region Events
        private void btnOK_Click(object sender, EventArgs e)
        {
            // Load selects the first item whenever there is one, so this returns only when the
            // list is empty.
            if (lstRevisions.SelectedIndex < 0)
                return;
            // Local changes would be lost, so the user confirms first.
            if (!drawingSaved && MessageBox.Show(Rm.GetString("YourFileHasUnsavedChangesDoYouWantToOverwriteDataFromVault"), Rm.GetString("GetRevision"), MessageBoxButtons.YesNo) != DialogResult.Yes)
                return;
            try
            {
                // Closed without saving before the download. If a later step throws, the drawing
                // stays closed and OpenDownloadedFile stays false.
                document.CloseAndDiscard();
                // A read-only attribute from an earlier get is cleared so the file can be
                // overwritten; a missing file needs nothing.
                if (File.Exists(localFilePath))
                    File.SetAttributes(localFilePath, FileAttributes.Normal);
                AutodeskVault.DownloadFileTo(connection, revisions[lstRevisions.SelectedIndex], localFilePath);
                // Example: if the file is checked out by this user on this machine, this is false
                // and the file is left writable for editing.
                OpenInReadOnly = !OpenVault.IsCheckedOutHere(connection, fileIteration);
                if (OpenInReadOnly)
                    File.SetAttributes(localFilePath, FileAttributes.ReadOnly);
                // Set last, so it is true only after every earlier step succeeded.
                OpenDownloadedFile = true;
                Close();
            }
            catch (Exception ex)
            {
                // The form stays open, so the user can pick again or cancel.
                MessageBox.Show(ex.Message, Rm.GetString("GetRevision"));
            }
        }
        #endregion Events

        #region Form Event
        private void FGetRevision_Load(object sender, EventArgs e)
        {
            // The caller shows the form at opacity 0.
            Opacity = 1;
            string title = Text;
            Rm.UpdateFromResourceFile(Controls, ref title);
            // For example, "Get Revision - drawing name", with the title localized first.
            Text = title + " - " + drawingName;
            revisions = AutodeskVault.GetRevisions(connection, fileIteration);
            foreach (FileIteration revision in revisions)
                lstRevisions.Items.Add(revision.RevisionInfo.RevisionLabel + "   " + Rm.GetString("Version") + " " + revision.VersionNumber + "   " + revision.StateName);
            if (lstRevisions.Items.Count > 0)
                lstRevisions.SelectedIndex = 0;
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
            lstRevisions = new ListBox();
            btnOK = new Button();
            btnCancel = new Button();
            SuspendLayout();
            // lstRevisions
            lstRevisions.Location = new Point(12, 12);
            lstRevisions.Name = "lstRevisions";
            lstRevisions.Size = new Size(296, 160);
            lstRevisions.TabIndex = 0;
            // btnOK
            btnOK.Location = new Point(152, 180);
            btnOK.Name = "btnOK";
            btnOK.Size = new Size(75, 25);
            btnOK.TabIndex = 1;
            btnOK.Text = "OK";
            btnOK.UseVisualStyleBackColor = true;
            btnOK.Click += btnOK_Click;
            // btnCancel
            btnCancel.DialogResult = DialogResult.Cancel;
            btnCancel.Location = new Point(233, 180);
            btnCancel.Name = "btnCancel";
            btnCancel.Size = new Size(75, 25);
            btnCancel.TabIndex = 2;
            btnCancel.Text = "Cancel";
            btnCancel.UseVisualStyleBackColor = true;
            // FGetRevision
            AcceptButton = btnOK;
            AutoScaleDimensions = new SizeF(96F, 96F);
            AutoScaleMode = AutoScaleMode.Dpi;
            CancelButton = btnCancel;
            ClientSize = new Size(320, 215);
            Controls.Add(lstRevisions);
            Controls.Add(btnOK);
            Controls.Add(btnCancel);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "FGetRevision";
            ShowIcon = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterScreen;
            Text = "Get Revision";
            Load += FGetRevision_Load;
            ResumeLayout(false);
        }
        #endregion

        #region Private Field

        private ListBox lstRevisions;
        private Button btnOK;
        private Button btnCancel;

        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        #endregion Private Field
    }
}
