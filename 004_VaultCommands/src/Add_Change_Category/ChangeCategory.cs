/*
 * Shows a dialog listing the vault's categories from AutodeskVault.GetCategories, with the file's
 * current category selected; OK passes the chosen name to AutodeskVault.UpdateFileCategory. On
 * success it sets DialogResult to OK and closes. On failure it shows the exception's message and
 * stays open, so the user can pick again or cancel, which closes with DialogResult Cancel through
 * CancelButton.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using Autodesk.DataManagement.Client.Framework.Vault.Currency.Connections;
using Autodesk.DataManagement.Client.Framework.Vault.Currency.Entities;
using VaultAPI_Interface;
using VaultLocalization;

namespace Add_Change_Category
{
    /// <summary>
    /// Lists the vault's categories with the file's own selected; OK assigns the chosen one.
    /// </summary>
    public class ChangeCategory : Form
    {
        private ResManager Rm = new ResManager();
        private Connection connection;
        private FileIteration fileIteration;

        #region Constructor
        public ChangeCategory(Connection conn, FileIteration iteration)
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
                // The list is a DropDownList, so the cast yields one of the listed names, or null
                // when nothing is selected.
                AutodeskVault.UpdateFileCategory(connection, fileIteration, (string)cmbCategory.SelectedItem);
                DialogResult = DialogResult.OK;
                Close();
            }
            catch (Exception ex)
            {
                // The caption comes from the resource key ChangeCategory; no DialogResult is set,
                // so the dialog remains open.
                MessageBox.Show(ex.Message, Rm.GetString("ChangeCategory"));
            }
        }
        #endregion Events

        #region Form Event
        private void ChangeCategory_Load(object sender, EventArgs e)
        {
            // Texts are translated before the list is filled, so no category name is taken for
            // a key.
            string title = Text;
            Rm.UpdateFromResourceFile(Controls, ref title);
            Text = title;
            cmbCategory.Items.AddRange(AutodeskVault.GetCategories(connection).ToArray());
            // SelectedItem only selects an item already in the list, so a category name that
            // GetCategories did not return leaves nothing selected, and OK then passes null.
            cmbCategory.SelectedItem = fileIteration.CategoryName;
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
            lblCategory = new Label();
            cmbCategory = new ComboBox();
            btnOK = new Button();
            btnCancel = new Button();
            SuspendLayout();
            // lblCategory
            lblCategory.AutoSize = true;
            lblCategory.Location = new Point(12, 15);
            lblCategory.Name = "lblCategory";
            lblCategory.Size = new Size(49, 13);
            lblCategory.TabIndex = 0;
            lblCategory.Text = "Category";
            // cmbCategory
            cmbCategory.DropDownStyle = ComboBoxStyle.DropDownList;
            cmbCategory.Location = new Point(90, 12);
            cmbCategory.Name = "cmbCategory";
            cmbCategory.Size = new Size(178, 21);
            cmbCategory.TabIndex = 1;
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
            // ChangeCategory
            AcceptButton = btnOK;
            AutoScaleDimensions = new SizeF(96F, 96F);
            AutoScaleMode = AutoScaleMode.Dpi;
            CancelButton = btnCancel;
            ClientSize = new Size(280, 82);
            Controls.Add(lblCategory);
            Controls.Add(cmbCategory);
            Controls.Add(btnOK);
            Controls.Add(btnCancel);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "ChangeCategory";
            ShowIcon = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterScreen;
            Text = "Change Category";
            Load += ChangeCategory_Load;
            ResumeLayout(false);
            PerformLayout();
        }
        #endregion

        #region Private Field

        private Label lblCategory;
        private ComboBox cmbCategory;
        private Button btnOK;
        private Button btnCancel;

        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        #endregion Private Field
    }
}
