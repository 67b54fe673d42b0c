/*
 * A dialog for three add-in settings held by a utility object: automatic login, the filter for the
 * latest version of each revision, and the set of states the revision table lists. Load translates
 * its texts, copies the saved values into the controls and fills the state list. OK writes the
 * controls back, calls Save and closes with OK. Cancel closes without saving. The states are
 * stored as a single string with their names joined by "^".
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Autodesk.DataManagement.Client.Framework.Vault.Currency.Connections;
using HyDrawVault_utility;
using VaultAPI_Interface;
using VaultLocalization;

namespace Vault_Options
{
    /// <summary>
    /// Edits the add-in's settings: automatic login, and which versions the revision table
    /// lists (Filter and Content tabs). OK saves them.
    /// </summary>
    public class Vault_Options : Form
    {
        private ResManager Rm = new ResManager();
        private Connection connection;
        /// <summary>
        /// A single instance is read at load and written on OK.
        /// </summary>
        private utility settings = new utility();

        #region Constructor
        /// <summary>conn may be null when logged out.</summary>
        public Vault_Options(Connection conn)
        {
            InitializeComponent();
            connection = conn;
        }
        #endregion Constructor

        #region Events
        private void btnOK_Click(object sender, EventArgs e)
        {
            settings.AutoLogin = chkAutoLogin.Checked;
            settings.LatestVersionOfEachRevision = chkLatestVersion.Checked;
            // For example, checking "Work in Progress" and "Released" gives "Work in
            // Progress^Released", in list order. Checking none gives "".
            settings.ContentStates = string.Join("^", clbStates.CheckedItems.Cast<string>());
            settings.Save();
            DialogResult = DialogResult.OK;
            Close();
        }
        #endregion Events

        #region Form Event
        private void Vault_Options_Load(object sender, EventArgs e)
        {
            string title = Text;
            Rm.UpdateFromResourceFile(Controls, ref title);
            Text = title;
            chkAutoLogin.Checked = settings.AutoLogin;
            chkLatestVersion.Checked = settings.LatestVersionOfEachRevision;

            // Connected, every state of the vault is offered with the saved ones checked;
            // otherwise only the saved names are shown.
            List<string> saved = settings.ContentStates.Split(new[] { '^' }, StringSplitOptions.RemoveEmptyEntries).ToList();
            // A null iteration makes GetStates return the distinct states of every category. A
            // saved name that the vault no longer has is not listed, so the next OK drops it.
            List<string> states = connection == null ? saved : AutodeskVault.GetStates(connection, null);
            foreach (string state in states)
                clbStates.Items.Add(state, saved.Contains(state));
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
            tabOptions = new TabControl();
            tabGeneral = new TabPage();
            tabFilter = new TabPage();
            tabContent = new TabPage();
            chkAutoLogin = new CheckBox();
            chkLatestVersion = new CheckBox();
            lblContent = new Label();
            clbStates = new CheckedListBox();
            btnOK = new Button();
            btnCancel = new Button();
            tabOptions.SuspendLayout();
            tabGeneral.SuspendLayout();
            tabFilter.SuspendLayout();
            tabContent.SuspendLayout();
            SuspendLayout();
            // tabOptions
            tabOptions.Controls.Add(tabGeneral);
            tabOptions.Controls.Add(tabFilter);
            tabOptions.Controls.Add(tabContent);
            tabOptions.Location = new Point(12, 12);
            tabOptions.Name = "tabOptions";
            tabOptions.SelectedIndex = 0;
            tabOptions.Size = new Size(336, 200);
            tabOptions.TabIndex = 0;
            // tabGeneral
            tabGeneral.Controls.Add(chkAutoLogin);
            tabGeneral.Name = "tabGeneral";
            tabGeneral.Padding = new Padding(3);
            tabGeneral.TabIndex = 0;
            tabGeneral.Text = "General";
            tabGeneral.UseVisualStyleBackColor = true;
            // tabFilter
            tabFilter.Controls.Add(chkLatestVersion);
            tabFilter.Name = "tabFilter";
            tabFilter.Padding = new Padding(3);
            tabFilter.TabIndex = 1;
            tabFilter.Text = "Filter";
            tabFilter.UseVisualStyleBackColor = true;
            // tabContent
            tabContent.Controls.Add(lblContent);
            tabContent.Controls.Add(clbStates);
            tabContent.Name = "tabContent";
            tabContent.Padding = new Padding(3);
            tabContent.TabIndex = 2;
            tabContent.Text = "Content";
            tabContent.UseVisualStyleBackColor = true;
            // chkAutoLogin
            chkAutoLogin.AutoSize = true;
            chkAutoLogin.Location = new Point(12, 15);
            chkAutoLogin.Name = "chkAutoLogin";
            chkAutoLogin.TabIndex = 0;
            chkAutoLogin.Text = "Log in automatically";
            chkAutoLogin.UseVisualStyleBackColor = true;
            // chkLatestVersion
            chkLatestVersion.AutoSize = true;
            chkLatestVersion.Location = new Point(12, 15);
            chkLatestVersion.Name = "chkLatestVersion";
            chkLatestVersion.TabIndex = 0;
            chkLatestVersion.Text = "Latest version of each revision";
            chkLatestVersion.UseVisualStyleBackColor = true;
            // lblContent
            lblContent.AutoSize = true;
            lblContent.Location = new Point(9, 9);
            lblContent.Name = "lblContent";
            lblContent.TabIndex = 0;
            lblContent.Text = "States listed in the revision table";
            // clbStates
            clbStates.CheckOnClick = true;
            clbStates.Location = new Point(12, 28);
            clbStates.Name = "clbStates";
            clbStates.Size = new Size(300, 124);
            clbStates.TabIndex = 1;
            // btnOK
            btnOK.Location = new Point(192, 220);
            btnOK.Name = "btnOK";
            btnOK.Size = new Size(75, 25);
            btnOK.TabIndex = 1;
            btnOK.Text = "OK";
            btnOK.UseVisualStyleBackColor = true;
            btnOK.Click += btnOK_Click;
            // btnCancel
            btnCancel.DialogResult = DialogResult.Cancel;
            btnCancel.Location = new Point(273, 220);
            btnCancel.Name = "btnCancel";
            btnCancel.Size = new Size(75, 25);
            btnCancel.TabIndex = 2;
            btnCancel.Text = "Cancel";
            btnCancel.UseVisualStyleBackColor = true;
            // Vault_Options
            AcceptButton = btnOK;
            AutoScaleDimensions = new SizeF(96F, 96F);
            AutoScaleMode = AutoScaleMode.Dpi;
            CancelButton = btnCancel;
            ClientSize = new Size(360, 255);
            Controls.Add(tabOptions);
            Controls.Add(btnOK);
            Controls.Add(btnCancel);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "Vault_Options";
            ShowIcon = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterScreen;
            Text = "Options";
            Load += Vault_Options_Load;
            tabOptions.ResumeLayout(false);
            tabGeneral.ResumeLayout(false);
            tabGeneral.PerformLayout();
            tabFilter.ResumeLayout(false);
            tabFilter.PerformLayout();
            tabContent.ResumeLayout(false);
            tabContent.PerformLayout();
            ResumeLayout(false);
        }
        #endregion

        #region Private Field

        private TabControl tabOptions;
        private TabPage tabGeneral;
        private TabPage tabFilter;
        private TabPage tabContent;
        private CheckBox chkAutoLogin;
        private CheckBox chkLatestVersion;
        private Label lblContent;
        private CheckedListBox clbStates;
        private Button btnOK;
        private Button btnCancel;

        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        #endregion Private Field
    }
}
