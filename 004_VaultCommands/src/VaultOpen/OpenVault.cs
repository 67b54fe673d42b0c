/*
 * A dialog that browses vault folders handed in as a path-to-parent dictionary and opens one file
 * in AutoCAD. The constructor builds the folder tree; selecting a node lists the latest iteration
 * of each file in that vault folder through AutodeskVault.GetFilesInFolder. Open, or a
 * double-click on the list, downloads the vault copy to the working folder unless the file is
 * checked out here and already exists locally. It then opens that local path in the document
 * manager, read-only unless checked out here, and makes it the active document. Any error is shown
 * in a message box and leaves the dialog open.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.DataManagement.Client.Framework.Vault.Currency.Connections;
using Autodesk.DataManagement.Client.Framework.Vault.Currency.Entities;
using VaultAPI_Interface;
using VaultLocalization;
using Application = Autodesk.AutoCAD.ApplicationServices.Application;

namespace VaultOpen
{
    /// <summary>
    /// Browses the vault's folders and their files; Open gets the latest version into the
    /// working folder and opens it in the host.
    /// </summary>
    public class OpenVault : Form
    {
        private ResManager Rm = new ResManager();
        /// <summary>
        /// Read by both the folder and the open handlers to reach the vault.
        /// </summary>
        private Connection connection;

        #region Constructor
        /// <summary>
        /// folders: each vault folder path with its parent's path, as AddFolderInDictionaryforopen
        /// gives them.
        /// </summary>
        public OpenVault(Dictionary<string, string> folders, Connection conn)
        {
            InitializeComponent();
            connection = conn;
            FillFolderTree(tvFolders, folders);
        }
        #endregion Constructor

        #region Public Methods
        /// <summary>
        /// Builds the folder tree, one node per folder named after its last part and tagged with
        /// its vault path; the root is selected.
        /// </summary>
        public static void FillFolderTree(TreeView tree, Dictionary<string, string> folders)
        {
            // Maps each vault path to its node, so a child finds the node of its parent's path.
            Dictionary<string, TreeNode> nodes = new Dictionary<string, TreeNode>();
            // Sorted paths put each parent ("$/A") before its children ("$/A/B").
            foreach (string path in folders.Keys.OrderBy(p => p, StringComparer.Ordinal))
            {
                // The node text is the last path part: "$/Designs/A" gives "A", and "$" gives "$"
                // because LastIndexOf returns -1 and the substring then starts at 0.
                TreeNode node = new TreeNode(path.Substring(path.LastIndexOf('/') + 1)) { Tag = path };
                TreeNode parent;
                // A parent path that has no node becomes a top-level entry. This covers the root,
                // whose parent is "", and also the top folder of a subtree: for folders under
                // "$/Designs", its parent "$" is not a key.
                if (nodes.TryGetValue(folders[path], out parent))
                    parent.Nodes.Add(node);
                else
                    tree.Nodes.Add(node);
                // Recorded after adding, so the children that follow in sorted order can attach to
                // it.
                nodes[path] = node;
            }
            // An empty dictionary leaves the tree empty with nothing selected.
            if (tree.Nodes.Count > 0)
            {
                tree.Nodes[0].Expand();
                tree.SelectedNode = tree.Nodes[0];
            }
        }

        /// <summary>
        /// True when the file is checked out by this user on this machine.
        /// </summary>
        public static bool IsCheckedOutHere(Connection conn, FileIteration iteration)
        {
            // All three must hold. The user name is compared with plain, case-sensitive string
            // equality.
            return iteration.IsCheckedOut && iteration.CheckedOutMachine == Environment.MachineName && iteration.CheckedOutUserName == conn.UserName;
        }
        #endregion Public Methods

        #region Events
        private void tvFolders_AfterSelect(object sender, TreeViewEventArgs e)
        {
            // Cleared before the lookup, so a failed listing leaves the list empty and not showing
            // the previous folder.
            lstFiles.Items.Clear();
            try
            {
                // The Tag holds the vault folder path set by FillFolderTree; items display their
                // EntityName through the list's DisplayMember.
                foreach (FileIteration file in AutodeskVault.GetFilesInFolder(connection, (string)e.Node.Tag))
                    lstFiles.Items.Add(file);
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, Rm.GetString("HydrawVault"));
            }
        }

        private void btnOpen_Click(object sender, EventArgs e)
        {
            // A double-click on an empty part of the list gives no selected item, and nothing
            // happens.
            FileIteration file = lstFiles.SelectedItem as FileIteration;
            if (file == null)
                return;
            try
            {
                string localPath = AutodeskVault.GetLocalPath(connection, file);
                // Worked out before any download. Downloadfiles makes the local copy read-only
                // unless it is checked out on this machine.
                bool checkedOutHere = IsCheckedOutHere(connection, file);
                // A local copy checked out here may hold the user's edits, so it is kept.
                if (!checkedOutHere || !File.Exists(localPath))
                    AutodeskVault.Downloadfiles(connection, file);

                DocumentCollection docs = Application.DocumentManager;
                // The second argument of DocumentCollection.Open is the read-only flag, so only a
                // file checked out here opens for editing.
                Document doc = docs.Open(localPath, !checkedOutHere);
                // Both properties are set so the opened drawing becomes the active document.
                docs.MdiActiveDocument = doc;
                docs.CurrentDocument = doc;
                DialogResult = DialogResult.OK;
                Close();
            }
            catch (Exception ex)
            {
                // A failure after the download leaves the fresh local copy in place.
                MessageBox.Show(ex.Message, Rm.GetString("HydrawVault"));
            }
        }
        #endregion Events

        #region Form Event
        private void OpenVault_Load(object sender, EventArgs e)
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
            lstFiles = new ListBox();
            btnOpen = new Button();
            btnCancel = new Button();
            SuspendLayout();
            // tvFolders
            tvFolders.HideSelection = false;
            tvFolders.Location = new Point(12, 12);
            tvFolders.Name = "tvFolders";
            tvFolders.Size = new Size(240, 330);
            tvFolders.TabIndex = 0;
            tvFolders.AfterSelect += tvFolders_AfterSelect;
            // lstFiles
            lstFiles.DisplayMember = "EntityName";
            lstFiles.Location = new Point(258, 12);
            lstFiles.Name = "lstFiles";
            lstFiles.Size = new Size(300, 330);
            lstFiles.TabIndex = 1;
            lstFiles.DoubleClick += btnOpen_Click;
            // btnOpen
            btnOpen.Location = new Point(402, 350);
            btnOpen.Name = "btnOpen";
            btnOpen.Size = new Size(75, 25);
            btnOpen.TabIndex = 2;
            btnOpen.Text = "Open";
            btnOpen.UseVisualStyleBackColor = true;
            btnOpen.Click += btnOpen_Click;
            // btnCancel
            btnCancel.DialogResult = DialogResult.Cancel;
            btnCancel.Location = new Point(483, 350);
            btnCancel.Name = "btnCancel";
            btnCancel.Size = new Size(75, 25);
            btnCancel.TabIndex = 3;
            btnCancel.Text = "Cancel";
            btnCancel.UseVisualStyleBackColor = true;
            // OpenVault
            AcceptButton = btnOpen;
            AutoScaleDimensions = new SizeF(96F, 96F);
            AutoScaleMode = AutoScaleMode.Dpi;
            CancelButton = btnCancel;
            ClientSize = new Size(570, 387);
            Controls.Add(tvFolders);
            Controls.Add(lstFiles);
            Controls.Add(btnOpen);
            Controls.Add(btnCancel);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "OpenVault";
            ShowIcon = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterScreen;
            Text = "Open from Vault";
            Load += OpenVault_Load;
            ResumeLayout(false);
        }
        #endregion

        #region Private Field

        private TreeView tvFolders;
        private ListBox lstFiles;
        private Button btnOpen;
        private Button btnCancel;

        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        #endregion Private Field
    }
}
