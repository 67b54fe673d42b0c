/*
 * Shows a fixed-size dialog with one message label and one OK button, telling the user the vault
 * session has ended. On Load, the caption and control texts are replaced with localized strings by
 * ResManager. On Shown, the form is placed by CUtility.GetFormLocationAsPerScreen. OK is both the
 * accept and the cancel button, so Enter, Esc and a click all close the dialog with
 * DialogResult.OK.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using VaultLocalization;
using HyDrawCAD2026_Utility;

namespace HyDrawVault_Login_Logout
{
    /// <summary>
    /// Tells the user that the vault session is closed.
    /// </summary>
    public class FLogout : Form
    {
        #region Constructor
        public FLogout()
        {
            InitializeComponent();
        }
        #endregion Constructor

        #region Events
        private void BtnOK_Click(object sender, EventArgs e)
        {
            // BtnOK's DialogResult already ends a modal ShowDialog; Close also ends the form when
            // it is shown modelessly.
            Close();
        }
        #endregion

        #region Form Event
        private void FLogout_Load(object sender, EventArgs e)
        {
            string title = Text;
            // Text is a property and can't be passed by ref, so it goes through a local that is
            // written back.
            new ResManager().UpdateFromResourceFile(Controls, ref title);
            Text = title;
        }

        private void FLogout_Shown(object sender, EventArgs e)
        {
            // Shown fires after Load, so placement uses the already localized form.
            CUtility.GetFormLocationAsPerScreen(this);
        }
        #endregion

        #region Protected Methods

        protected override void Dispose(bool disposing)
        {
            // InitializeComponent creates no components, so this guard keeps Dispose from touching
            // a null container.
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
            panelmid = new Panel();
            LblMessage = new Label();
            panelbottom = new Panel();
            BtnOK = new Button();
            panelmid.SuspendLayout();
            panelbottom.SuspendLayout();
            SuspendLayout();
            // panelmid
            panelmid.Controls.Add(LblMessage);
            panelmid.Dock = DockStyle.Fill;
            panelmid.Location = new Point(0, 0);
            panelmid.Name = "panelmid";
            panelmid.Size = new Size(314, 50);
            panelmid.TabIndex = 0;
            // LblMessage
            LblMessage.AutoSize = true;
            LblMessage.Location = new Point(12, 18);
            LblMessage.Name = "LblMessage";
            LblMessage.Size = new Size(170, 15);
            LblMessage.TabIndex = 0;
            LblMessage.Text = "Your vault session is closed.";
            // panelbottom
            panelbottom.Controls.Add(BtnOK);
            panelbottom.Dock = DockStyle.Bottom;
            panelbottom.Location = new Point(0, 50);
            panelbottom.Name = "panelbottom";
            panelbottom.Size = new Size(314, 47);
            panelbottom.TabIndex = 1;
            // BtnOK
            BtnOK.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            BtnOK.DialogResult = DialogResult.OK;
            BtnOK.Location = new Point(120, 11);
            BtnOK.Name = "BtnOK";
            BtnOK.Size = new Size(75, 25);
            BtnOK.TabIndex = 0;
            BtnOK.Text = "OK";
            BtnOK.UseVisualStyleBackColor = true;
            BtnOK.Click += BtnOK_Click;
            // FLogout
            AcceptButton = BtnOK;
            AccessibleName = "FLogout";
            AutoScaleDimensions = new SizeF(96F, 96F);
            AutoScaleMode = AutoScaleMode.Dpi;
            CancelButton = BtnOK;
            ClientSize = new Size(314, 97);
            Controls.Add(panelmid);
            Controls.Add(panelbottom);
            FormBorderStyle = FormBorderStyle.FixedSingle;
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "FLogout";
            ShowIcon = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterScreen;
            Text = "Log Out";
            Load += FLogout_Load;
            Shown += FLogout_Shown;
            panelmid.ResumeLayout(false);
            panelmid.PerformLayout();
            panelbottom.ResumeLayout(false);
            ResumeLayout(false);
        }
        #endregion

        #region Private Field

        private Panel panelmid;
        private Panel panelbottom;
        private Label LblMessage;
        private Button BtnOK;

        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        #endregion Private Field
    }
}
