/*
 * Fills its fields on Load from the stored settings, then decides on Shown. Without showloginform
 * it logs in silently with those values and closes whatever the outcome; otherwise it becomes
 * opaque and is moved onto a screen if it lies outside all of them. Both paths go through LogIn,
 * which calls AutodeskVault.Login and writes the settings back only when that call returns. Server
 * and vault are stored as '^'-separated histories whose last entry is current; Load reads them
 * that way and AppendCurrent keeps that order.
 */
using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using VaultLocalization;
using HyDrawCAD2026_Utility;
using HyDrawVault_utility;
using VaultAPI_Interface;

namespace HyDrawVault_Login_Logout
{
    /// <summary>
    /// Logs in to the vault. It is shown at zero opacity: without showloginform it logs in with
    /// the stored settings and closes; with it, it shows itself filled from those settings.
    /// </summary>
    public class FLogin : Form
    {
        /// <summary>
        /// The add-in's settings: filled into the form and written back after a login.
        /// </summary>
        private readonly utility settings = new utility();
        /// <summary>
        /// Read only in FLogin_Shown, after Load has filled the fields.
        /// </summary>
        private readonly bool showloginform;
        private readonly ResManager Rm = new ResManager();

        #region Constructor
        public FLogin(bool showloginform)
        {
            this.showloginform = showloginform;
            InitializeComponent();
        }
        #endregion Constructor

        #region Events
        /// <summary>
        /// The password is passed untrimmed, so its leading or trailing spaces count; the other
        /// three fields are trimmed.
        /// </summary>
        private void BtnOK_Click(object sender, EventArgs e)
        {
            // A failed login has told the user why; the form stays open for another try.
            if (LogIn(CmbServer.Text.Trim(), CmbVault.Text.Trim(), TxtUserName.Text.Trim(), TxtPassword.Text, ChkWindowsAuthentication.Checked, true))
                Close();
        }

        private void BtnCancel_Click(object sender, EventArgs e)
        {
            // Close covers a form shown without ShowDialog, where BtnCancel's DialogResult alone
            // would not close it.
            Close();
        }

        private void ChkWindowsAuthentication_CheckedChanged(object sender, EventArgs e)
        {
            // Disabled boxes keep their text, and BtnOK_Click still passes both values to LogIn.
            TxtUserName.Enabled = TxtPassword.Enabled = !ChkWindowsAuthentication.Checked;
        }
        #endregion

        #region Private Methods

        /// <summary>
        /// Logs in and saves the settings with server and vault last in their lists, so
        /// GetEstablishedConnection finds the connection. On failure it says why when showerror.
        /// </summary>
        private bool LogIn(string server, string vault, string username, string password, bool windowsauth, bool showerror)
        {
            try
            {
                AutodeskVault.Login(server, vault, username, password, windowsauth);
                // These lines run only when Login returns without throwing, so a failed call
                // leaves the stored settings as they were.
                settings.ServerName = AppendCurrent(settings.ServerName, server);
                settings.VaultVersion = AppendCurrent(settings.VaultVersion, vault);
                settings.UserName = username;
                settings.Password = password;
                settings.WindowsAuthentication = windowsauth;
                settings.Save();
                return true;
            }
            catch (Exception ex)
            {
                // The silent path passes false, so a failed automatic login closes the form
                // without a message.
                if (showerror)
                    MessageBox.Show(Rm.GetString("UnableToLogIn") + " " + ex.Message, Rm.GetString("LogIn"));
                return false;
            }
        }

        /// <summary>
        /// The '^' list with value moved to its end: "s1^s2" and "s1" give "s2^s1".
        /// </summary>
        private static string AppendCurrent(string list, string value)
        {
            // Empty entries and every copy of value are dropped before value is added: "a^b^a"
            // with "a" gives "b^a", and an empty list with "a" gives "a".
            return string.Join("^", list.Split('^').Where(s => s != "" && s != value).Concat(new[] { value }));
        }

        #endregion

        #region Form Event
        private void FLogin_Load(object sender, EventArgs e)
        {
            string title = Text;
            Rm.UpdateFromResourceFile(Controls, ref title);
            Text = title;

            // The lists hold the names used before; the last one is current.
            CmbServer.Items.AddRange(settings.ServerName.Split('^').Where(s => s != "").ToArray());
            CmbVault.Items.AddRange(settings.VaultVersion.Split('^').Where(s => s != "").ToArray());
            // Splitting an empty setting gives one empty string, so Last returns "" and the box
            // starts blank.
            CmbServer.Text = settings.ServerName.Split('^').Last();
            CmbVault.Text = settings.VaultVersion.Split('^').Last();
            TxtUserName.Text = settings.UserName;
            TxtPassword.Text = settings.Password;
            // The box starts unchecked, so setting it true raises CheckedChanged and disables the
            // user name and password boxes; false leaves them enabled.
            ChkWindowsAuthentication.Checked = settings.WindowsAuthentication;
        }

        private void FLogin_Shown(object sender, EventArgs e)
        {
            if (!showloginform)
            {
                // CmbServer and CmbVault hold the last history entries here, set by Load; the
                // result of LogIn is not checked.
                LogIn(CmbServer.Text, CmbVault.Text, settings.UserName, settings.Password, settings.WindowsAuthentication, false);
                Close();
                return;
            }
            Opacity = 1;
            CUtility.GetFormLocationAsPerScreen(this);
        }
        #endregion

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
            panelmid = new Panel();
            LblServer = new Label();
            CmbServer = new ComboBox();
            LblVault = new Label();
            CmbVault = new ComboBox();
            LblUserName = new Label();
            TxtUserName = new TextBox();
            LblPassword = new Label();
            TxtPassword = new TextBox();
            ChkWindowsAuthentication = new CheckBox();
            panelbottom = new Panel();
            BtnOK = new Button();
            BtnCancel = new Button();
            panelmid.SuspendLayout();
            panelbottom.SuspendLayout();
            SuspendLayout();
            // panelmid
            panelmid.Controls.Add(LblServer);
            panelmid.Controls.Add(CmbServer);
            panelmid.Controls.Add(LblVault);
            panelmid.Controls.Add(CmbVault);
            panelmid.Controls.Add(LblUserName);
            panelmid.Controls.Add(TxtUserName);
            panelmid.Controls.Add(LblPassword);
            panelmid.Controls.Add(TxtPassword);
            panelmid.Controls.Add(ChkWindowsAuthentication);
            panelmid.Dock = DockStyle.Fill;
            panelmid.Location = new Point(0, 0);
            panelmid.Name = "panelmid";
            panelmid.Size = new Size(384, 150);
            panelmid.TabIndex = 0;
            // LblServer
            LblServer.AutoSize = true;
            LblServer.Location = new Point(12, 15);
            LblServer.Name = "LblServer";
            LblServer.Size = new Size(38, 15);
            LblServer.TabIndex = 0;
            LblServer.Text = "Server";
            // CmbServer
            CmbServer.Location = new Point(140, 12);
            CmbServer.Name = "CmbServer";
            CmbServer.Size = new Size(230, 23);
            CmbServer.TabIndex = 1;
            // LblVault
            LblVault.AutoSize = true;
            LblVault.Location = new Point(12, 43);
            LblVault.Name = "LblVault";
            LblVault.Size = new Size(33, 15);
            LblVault.TabIndex = 2;
            LblVault.Text = "Vault";
            // CmbVault
            CmbVault.Location = new Point(140, 40);
            CmbVault.Name = "CmbVault";
            CmbVault.Size = new Size(230, 23);
            CmbVault.TabIndex = 3;
            // LblUserName
            LblUserName.AutoSize = true;
            LblUserName.Location = new Point(12, 71);
            LblUserName.Name = "LblUserName";
            LblUserName.Size = new Size(62, 15);
            LblUserName.TabIndex = 4;
            LblUserName.Text = "User name";
            // TxtUserName
            TxtUserName.Location = new Point(140, 68);
            TxtUserName.Name = "TxtUserName";
            TxtUserName.Size = new Size(230, 23);
            TxtUserName.TabIndex = 5;
            // LblPassword
            LblPassword.AutoSize = true;
            LblPassword.Location = new Point(12, 99);
            LblPassword.Name = "LblPassword";
            LblPassword.Size = new Size(57, 15);
            LblPassword.TabIndex = 6;
            LblPassword.Text = "Password";
            // TxtPassword
            TxtPassword.Location = new Point(140, 96);
            TxtPassword.Name = "TxtPassword";
            TxtPassword.PasswordChar = '*';
            TxtPassword.Size = new Size(230, 23);
            TxtPassword.TabIndex = 7;
            // ChkWindowsAuthentication
            ChkWindowsAuthentication.AutoSize = true;
            ChkWindowsAuthentication.Location = new Point(140, 124);
            ChkWindowsAuthentication.Name = "ChkWindowsAuthentication";
            ChkWindowsAuthentication.Size = new Size(160, 19);
            ChkWindowsAuthentication.TabIndex = 8;
            ChkWindowsAuthentication.Text = "Windows authentication";
            ChkWindowsAuthentication.UseVisualStyleBackColor = true;
            ChkWindowsAuthentication.CheckedChanged += ChkWindowsAuthentication_CheckedChanged;
            // panelbottom
            panelbottom.Controls.Add(BtnOK);
            panelbottom.Controls.Add(BtnCancel);
            panelbottom.Dock = DockStyle.Bottom;
            panelbottom.Location = new Point(0, 150);
            panelbottom.Name = "panelbottom";
            panelbottom.Size = new Size(384, 47);
            panelbottom.TabIndex = 1;
            // BtnOK
            BtnOK.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            BtnOK.Location = new Point(214, 11);
            BtnOK.Name = "BtnOK";
            BtnOK.Size = new Size(75, 25);
            BtnOK.TabIndex = 0;
            BtnOK.Text = "OK";
            BtnOK.UseVisualStyleBackColor = true;
            BtnOK.Click += BtnOK_Click;
            // BtnCancel
            BtnCancel.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            BtnCancel.DialogResult = DialogResult.Cancel;
            BtnCancel.Location = new Point(295, 11);
            BtnCancel.Name = "BtnCancel";
            BtnCancel.Size = new Size(75, 25);
            BtnCancel.TabIndex = 1;
            BtnCancel.Text = "Cancel";
            BtnCancel.UseVisualStyleBackColor = true;
            BtnCancel.Click += BtnCancel_Click;
            // FLogin
            AcceptButton = BtnOK;
            AccessibleName = "FLogin";
            AutoScaleDimensions = new SizeF(96F, 96F);
            AutoScaleMode = AutoScaleMode.Dpi;
            CancelButton = BtnCancel;
            ClientSize = new Size(384, 197);
            Controls.Add(panelmid);
            Controls.Add(panelbottom);
            FormBorderStyle = FormBorderStyle.FixedSingle;
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "FLogin";
            ShowIcon = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterScreen;
            Text = "Log In";
            Load += FLogin_Load;
            Shown += FLogin_Shown;
            panelmid.ResumeLayout(false);
            panelmid.PerformLayout();
            panelbottom.ResumeLayout(false);
            ResumeLayout(false);
        }
        #endregion

        #region Private Field

        private Panel panelmid;
        private Panel panelbottom;
        private Label LblServer;
        private ComboBox CmbServer;
        private Label LblVault;
        private ComboBox CmbVault;
        private Label LblUserName;
        private TextBox TxtUserName;
        private Label LblPassword;
        private TextBox TxtPassword;
        private CheckBox ChkWindowsAuthentication;
        private Button BtnOK;
        private Button BtnCancel;

        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        #endregion Private Field
    }
}
