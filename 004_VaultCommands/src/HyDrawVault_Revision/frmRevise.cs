/*
 * Confirms and performs a revision bump of a vault file. Load fills the two value labels from the
 * iteration's current label and from AutodeskVault.GetNextRevisionLabel. OK passes the iteration
 * to AutodeskVault.ReviseFile, downloads what that call returns, refreshes the vault UI and closes
 * with DialogResult.OK. Any exception is shown in a message box and the form stays open, while
 * Cancel closes it with DialogResult.Cancel.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using Autodesk.DataManagement.Client.Framework.Vault.Currency.Connections;
using Autodesk.DataManagement.Client.Framework.Vault.Currency.Entities;
using VaultAPI_Interface;
using VaultCommands;
using VaultLocalization;

namespace HyDrawVault_Revision
{
    /// <summary>
    /// Shows the file's current revision and the one its revision scheme gives next; OK revises
    /// the file in the vault.
    /// </summary>
    public class frmRevise : Form
    {
        private ResManager Rm = new ResManager();
        private Connection connection;
        /// <summary>
        /// Both the labels on Load and the revise call on OK read this iteration.
        /// </summary>
        private FileIteration fileIteration;
        private string drawingName;

        #region Constructor
        /// <summary>
        /// iteration is the newest of the file's current revision. The caller has checked the
        /// drawing's save state already.
        /// </summary>
        public frmRevise(Connection conn, FileIteration iteration, bool saved, string fileName)
        {
            InitializeComponent();
            connection = conn;
            fileIteration = iteration;
            drawingName = fileName;
        }
        #endregion Constructor

        #region Events
        private void btnOK_Click(object sender, EventArgs e)
        {
            // The calls run in order. If ReviseFile succeeds and the download throws, the revision
            // already exists in the vault, yet the dialog stays open and shows the error.
            try
            {
                // The local copy is written again from the revised version, so it maps to the
                // new revision and not to the old one.
                AutodeskVault.Downloadfiles(connection, AutodeskVault.ReviseFile(connection, fileIteration));
                // Runs only after both vault calls have returned without an exception.
                VaultEventHandler.UpdateUIforVault();
                // btnOK has no DialogResult of its own, so the caller sees OK only on this path,
                // after a successful revise.
                DialogResult = DialogResult.OK;
                Close();
            }
            catch (Exception ex)
            {
                // Nothing is undone here; the message is the only report of the failure.
                MessageBox.Show(ex.Message, Rm.GetString("Revise"));
            }
        }
        #endregion Events

        #region Form Event
        private void frmRevise_Load(object sender, EventArgs e)
        {
            // The caller shows the form at opacity 0.
            Opacity = 1;
            string title = Text;
            Rm.UpdateFromResourceFile(Controls, ref title);
            Text = title + " - " + drawingName;
            // The label of the iteration handed in, that is, the newest version of the current
            // revision.
            lblCurrentValue.Text = fileIteration.RevisionInfo.RevisionLabel;
            // Asked once on Load, so the label shows what the scheme gave at that moment.
            lblNextValue.Text = AutodeskVault.GetNextRevisionLabel(connection, fileIteration);
        }
        #endregion Form Event

        #region Protected Methods

        protected override void Dispose(bool disposing)
        {
            // No components are created by InitializeComponent, so this stays null and only the
            // base disposal runs.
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
            lblCurrent = new Label();
            lblCurrentValue = new Label();
            lblNext = new Label();
            lblNextValue = new Label();
            btnOK = new Button();
            btnCancel = new Button();
            SuspendLayout();
            // lblCurrent
            lblCurrent.AutoSize = true;
            lblCurrent.Location = new Point(12, 12);
            lblCurrent.Name = "lblCurrent";
            lblCurrent.Size = new Size(85, 13);
            lblCurrent.TabIndex = 0;
            lblCurrent.Text = "Current revision";
            // lblCurrentValue
            lblCurrentValue.AutoSize = true;
            lblCurrentValue.Location = new Point(130, 12);
            lblCurrentValue.Name = "lblCurrentValue";
            lblCurrentValue.Size = new Size(0, 13);
            lblCurrentValue.TabIndex = 1;
            // lblNext
            lblNext.AutoSize = true;
            lblNext.Location = new Point(12, 34);
            lblNext.Name = "lblNext";
            lblNext.Size = new Size(73, 13);
            lblNext.TabIndex = 2;
            lblNext.Text = "Next revision";
            // lblNextValue
            lblNextValue.AutoSize = true;
            lblNextValue.Location = new Point(130, 34);
            lblNextValue.Name = "lblNextValue";
            lblNextValue.Size = new Size(0, 13);
            lblNextValue.TabIndex = 3;
            // btnOK
            btnOK.Location = new Point(112, 60);
            btnOK.Name = "btnOK";
            btnOK.Size = new Size(75, 25);
            btnOK.TabIndex = 4;
            btnOK.Text = "OK";
            btnOK.UseVisualStyleBackColor = true;
            btnOK.Click += btnOK_Click;
            // btnCancel
            btnCancel.DialogResult = DialogResult.Cancel;
            btnCancel.Location = new Point(193, 60);
            btnCancel.Name = "btnCancel";
            btnCancel.Size = new Size(75, 25);
            btnCancel.TabIndex = 5;
            btnCancel.Text = "Cancel";
            btnCancel.UseVisualStyleBackColor = true;
            // frmRevise
            AcceptButton = btnOK;
            AutoScaleDimensions = new SizeF(96F, 96F);
            AutoScaleMode = AutoScaleMode.Dpi;
            CancelButton = btnCancel;
            ClientSize = new Size(280, 97);
            Controls.Add(lblCurrent);
            Controls.Add(lblCurrentValue);
            Controls.Add(lblNext);
            Controls.Add(lblNextValue);
            Controls.Add(btnOK);
            Controls.Add(btnCancel);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "frmRevise";
            ShowIcon = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterScreen;
            Text = "Revise";
            Load += frmRevise_Load;
            ResumeLayout(false);
            PerformLayout();
        }
        #endregion

        #region Private Field

        private Label lblCurrent;
        private Label lblCurrentValue;
        private Label lblNext;
        private Label lblNextValue;
        private Button btnOK;
        private Button btnCancel;

        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        #endregion Private Field
    }
}
