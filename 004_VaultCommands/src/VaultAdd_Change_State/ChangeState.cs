/*
 * A dialog that sets the lifecycle state of one vault file. On load it translates its texts, fills
 * the drop-down with the states AutodeskVault.GetStates gives for the file's category and
 * preselects the file's current state. OK passes the chosen name to AutodeskVault.UpdateFileState
 * and closes with DialogResult.OK, while Cancel closes through the DialogResult set on its button.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using Autodesk.DataManagement.Client.Framework.Vault.Currency.Connections;
using Autodesk.DataManagement.Client.Framework.Vault.Currency.Entities;
using VaultAPI_Interface;
using VaultLocalization;

namespace VaultAdd_Change_State
{
    /// <summary>
    /// Lists the states of the file's category with its current one selected; OK sets the
    /// chosen one.
    /// </summary>
    public class ChangeState : Form
    {
        private ResManager Rm = new ResManager();
        /// <summary>
        /// Set once by the constructor and read at load and on OK, so the dialog needs a live
        /// connection and a non-null file.
        /// </summary>
        private Connection connection;
        private FileIteration fileIteration;

        #region Constructor
        public ChangeState(Connection conn, FileIteration iteration)
        {
            InitializeComponent();
            connection = conn;
            fileIteration = iteration;
        }
        #endregion Constructor

        #region Events
        private void btnOK_Click(object sender, EventArgs e)
        {
            try
            {
                // The updated iteration returned here is not kept; the caller learns of success
                // only through DialogResult.OK.
                AutodeskVault.UpdateFileState(connection, fileIteration, (string)cmbState.SelectedItem);
                DialogResult = DialogResult.OK;
                Close();
            }
            catch (Exception ex)
            {
                // On failure the dialog stays open with the same choice, so the user can retry or
                // cancel.
                MessageBox.Show(ex.Message, Rm.GetString("ChangeStateCAP"));
            }
        }
        #endregion Events

        #region Form Event
        private void ChangeState_Load(object sender, EventArgs e)
        {
            // Texts are translated before the list is filled, so no state name is taken for a
            // key.
            string title = Text;
            Rm.UpdateFromResourceFile(Controls, ref title);
            Text = title;
            cmbState.Items.AddRange(AutodeskVault.GetStates(connection, fileIteration).ToArray());
            // The match is by string equality with the names added on the line above.
            cmbState.SelectedItem = fileIteration.StateName;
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
            lblState = new Label();
            cmbState = new ComboBox();
            btnOK = new Button();
            btnCancel = new Button();
            SuspendLayout();
            // lblState
            lblState.AutoSize = true;
            lblState.Location = new Point(12, 15);
            lblState.Name = "lblState";
            lblState.Size = new Size(49, 13);
            lblState.TabIndex = 0;
            lblState.Text = "State";
            // cmbState
            cmbState.DropDownStyle = ComboBoxStyle.DropDownList;
            cmbState.Location = new Point(90, 12);
            cmbState.Name = "cmbState";
            cmbState.Size = new Size(178, 21);
            cmbState.TabIndex = 1;
            // btnOK
            btnOK.Location = new Point(112, 45);
            btnOK.Name = "btnOK";
            btnOK.Size = new Size(75, 25);
            btnOK.TabIndex = 2;
            btnOK.Text = "OK";
            btnOK.UseVisualStyleBackColor = true;
            btnOK.Click += btnOK_Click;
            // btnCancel
            btnCancel.DialogResult = DialogResult.Cancel;
            btnCancel.Location = new Point(193, 45);
            btnCancel.Name = "btnCancel";
            btnCancel.Size = new Size(75, 25);
            btnCancel.TabIndex = 3;
            btnCancel.Text = "Cancel";
            btnCancel.UseVisualStyleBackColor = true;
            // ChangeState
            AcceptButton = btnOK;
            AutoScaleDimensions = new SizeF(96F, 96F);
            AutoScaleMode = AutoScaleMode.Dpi;
            CancelButton = btnCancel;
            ClientSize = new Size(280, 82);
            Controls.Add(lblState);
            Controls.Add(cmbState);
            Controls.Add(btnOK);
            Controls.Add(btnCancel);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "ChangeState";
            ShowIcon = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterScreen;
            Text = "Change State";
            Load += ChangeState_Load;
            ResumeLayout(false);
            PerformLayout();
        }
        #endregion

        #region Private Field

        private Label lblState;
        private ComboBox cmbState;
        private Button btnOK;
        private Button btnCancel;

        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        #endregion Private Field
    }
}
