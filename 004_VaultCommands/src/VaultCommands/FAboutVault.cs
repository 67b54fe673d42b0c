using System;
using System.Drawing;
using System.Windows.Forms;
using System.Xml.Linq;
using System.Linq;
using VaultLocalization;
using HyDrawCAD2026_Utility;
using System.IO;
using System.Text.RegularExpressions;
namespace VaultCommands
{
    public class FAboutVault : Form
    {


        #region Constructor
        public FAboutVault()
        {
            InitializeComponent();
        }
        #endregion Constructor

        #region Events
        private void button1_Click(object sender, EventArgs e)
        {
            closeform();
        }
        #endregion

        #region Private Methods

        /// <summary>
        /// Only this path writes the location setting, so closing from the title bar leaves the
        /// stored value unchanged.
        /// </summary>
        private void closeform()
        {
            Properties.Settings.Default.FAboutFormLocation = Location;
            Close();
        }

        #endregion

        #region Form Event
        private void FAboutVault_Load(object sender, EventArgs e)
        {
            // The point (0, -1) counts as "nothing saved", which keeps the designer's CenterScreen
            // start position.
            if (!(Properties.Settings.Default.FAboutFormLocation == new Point(0, -1)))
            {
                Location = Properties.Settings.Default.FAboutFormLocation;
            }

            ResManager Rm = new ResManager();
            string Buildnumber, HyDrawVaultVersion, VaultVersion, CopyRightYear;

            ReadVaultVersionXML(out Buildnumber, out HyDrawVaultVersion, out VaultVersion, out CopyRightYear);

            // Keeps only the digit runs, parsed as integers and joined with no separator. For
            // example, "v 20.1" becomes "201", and "2024.05" becomes "20245" because parsing drops
            // leading zeros. An empty value stays empty.
            VaultVersion = string.Join("", Regex.Matches(VaultVersion, @"\d+").Cast<Match>().Select(m => int.Parse(m.Value)));



            labelName.Text = "HyDraw Vault " + VaultVersion + " Interface";
            // The label's designer text ("Build", "Version") is the resource key, so the lookup
            // must happen before that text is replaced.
            LblBuild.Text = Rm.GetString(LblBuild.Text) + " : " + Buildnumber;
            LblVersion.Text = Rm.GetString(LblVersion.Text) + " : " + HyDrawVaultVersion;
            // Appends the year to the designer's "© " text.
            LblCopyRight.Text = LblCopyRight.Text + CopyRightYear + " Fabrikam Systems. All rights reserved.";

            Text = Rm.GetString("AboutHyDrawVaultInterface");
            // Sizes are in 96-DPI units and are scaled. For example, 490 at 144 DPI gives 735.
            Size = new Size(ChangeDimValueAccordingToDPI(490, this), ChangeDimValueAccordingToDPI(199, this));

            paneltop.Size = new Size(ChangeDimValueAccordingToDPI(474, this), ChangeDimValueAccordingToDPI(49, this));
            panelmid.Size = new Size(ChangeDimValueAccordingToDPI(474, this), ChangeDimValueAccordingToDPI(64, this));
            panelbottom.Size = new Size(ChangeDimValueAccordingToDPI(474, this), ChangeDimValueAccordingToDPI(47, this));
        }

        /// <summary>
        /// Searches the whole document and takes the first element of each name. A missing file, a
        /// parse error or a missing element (First throws) sends control to the fallback, which
        /// makes all four outputs empty even if some were already read.
        /// </summary>
        private void ReadVaultVersionXML(out string Buildnumber, out string HyDrawVaultVersion, out string VaultVersion, out string CopyRightYear)
        {
            string xmlfilename = "VaultVersion.xml";
            string XMLFilePath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HyDraw Bin", xmlfilename);

            if (File.Exists(XMLFilePath))
            {
                try
                {
                    XDocument document = XDocument.Load(XMLFilePath);


                    Buildnumber = document.Descendants("BuildNumber").First().Value;
                    HyDrawVaultVersion = document.Descendants("HyDrawVaultVersion").First().Value;
                    VaultVersion = document.Descendants("VaultVersion").First().Value;
                    CopyRightYear = document.Descendants("CopyRightYear").First().Value;
                    document = null;
                    return;
                }
                catch
                {
                }
            }
            Buildnumber = "";
            HyDrawVaultVersion = "";
            VaultVersion = "";
            CopyRightYear = "";
        }
        /// <summary>
        /// The horizontal DPI ratio is used for widths and heights alike. Convert.ToInt32 rounds to
        /// the nearest integer. A null form or any exception returns the value unscaled.
        /// </summary>
        private int ChangeDimValueAccordingToDPI(int Value, System.Windows.Forms.Form CurrentForm)
        {
            try
            {
                if (CurrentForm != null)
                {
                    using (Graphics graphics = CurrentForm.CreateGraphics())
                    {
                        double dX = (double)graphics.DpiX / 96;
                        return Convert.ToInt32(Value * dX);
                    }
				}
				else
                {
                    return Value;
                }
            }
            catch
            {
                return Value;
            }
        }


        /// <summary>
        /// Runs after Load, so it adjusts whatever location Load restored.
        /// </summary>
        private void FAboutVault_Shown(object sender, EventArgs e)
        {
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
            labelName = new Label();
            paneltop = new Panel();
            panelbottom = new Panel();
            button1 = new Button();
            panelmid = new Panel();
            LblVersion = new Label();
            LblBuild = new Label();
            LblCopyRight = new Label();
            panelpicbox = new Panel();
            pictureBox1 = new PictureBox();
            paneltop.SuspendLayout();
            panelbottom.SuspendLayout();
            panelmid.SuspendLayout();
            panelpicbox.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)pictureBox1).BeginInit();
            SuspendLayout();
            // labelName
            labelName.AutoSize = true;
            labelName.Font = new Font("Arial", 24F, FontStyle.Bold, GraphicsUnit.Point, 0);
            labelName.Location = new Point(15, 3);
            labelName.Name = "labelName";
            labelName.Size = new Size(445, 37);
            labelName.TabIndex = 0;
            labelName.Text = "HyDraw Vault 2022 Interface";
            // paneltop
            paneltop.Controls.Add(labelName);
            paneltop.Dock = DockStyle.Top;
            paneltop.Location = new Point(0, 0);
            paneltop.Name = "paneltop";
            paneltop.Padding = new Padding(2, 3, 0, 0);
            paneltop.Size = new Size(474, 49);
            paneltop.TabIndex = 2;
            // panelbottom
            panelbottom.Controls.Add(button1);
            panelbottom.Dock = DockStyle.Bottom;
            panelbottom.Location = new Point(0, 113);
            panelbottom.Name = "panelbottom";
            panelbottom.Size = new Size(474, 47);
            panelbottom.TabIndex = 3;
            // button1
            button1.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            button1.DialogResult = DialogResult.Cancel;
            button1.Location = new Point(200, 11);
            button1.Name = "button1";
            button1.Size = new Size(75, 25);
            button1.TabIndex = 0;
            button1.Text = "OK";
            button1.UseVisualStyleBackColor = true;
            button1.Click += button1_Click;
            // panelmid
            panelmid.Controls.Add(LblVersion);
            panelmid.Controls.Add(LblBuild);
            panelmid.Controls.Add(LblCopyRight);
            panelmid.Controls.Add(panelpicbox);
            panelmid.Dock = DockStyle.Fill;
            panelmid.Location = new Point(0, 49);
            panelmid.Name = "panelmid";
            panelmid.Size = new Size(474, 64);
            panelmid.TabIndex = 4;
            // LblVersion
            LblVersion.AutoSize = true;
            LblVersion.Font = new Font("Microsoft Sans Serif", 9F, FontStyle.Regular, GraphicsUnit.Point, 0);
            LblVersion.Location = new Point(89, 2);
            LblVersion.Name = "LblVersion";
            LblVersion.Size = new Size(48, 15);
            LblVersion.TabIndex = 5;
            LblVersion.Text = "Version";
            // LblBuild
            LblBuild.AutoSize = true;
            LblBuild.Font = new Font("Microsoft Sans Serif", 9F, FontStyle.Regular, GraphicsUnit.Point, 0);
            LblBuild.Location = new Point(89, 18);
            LblBuild.Name = "LblBuild";
            LblBuild.Size = new Size(35, 15);
            LblBuild.TabIndex = 4;
            LblBuild.Text = "Build";
            // LblCopyRight
            LblCopyRight.AutoSize = true;
            LblCopyRight.Font = new Font("Microsoft Sans Serif", 9F, FontStyle.Regular, GraphicsUnit.Point, 0);
            LblCopyRight.Location = new Point(89, 34);
            LblCopyRight.Name = "LblCopyRight";
            LblCopyRight.Size = new Size(19, 15);
            LblCopyRight.TabIndex = 3;
            LblCopyRight.Text = "© ";
            // panelpicbox
            panelpicbox.Controls.Add(pictureBox1);
            panelpicbox.Dock = DockStyle.Left;
            panelpicbox.Location = new Point(0, 0);
            panelpicbox.Name = "panelpicbox";
            panelpicbox.Padding = new Padding(10, 0, 0, 0);
            panelpicbox.Size = new Size(74, 64);
            panelpicbox.TabIndex = 2;
            // pictureBox1
            pictureBox1.BackgroundImage = global::VaultCommands.Properties.Resources.Desktop_Icon_HyDraw_CAD_2022_Vault_64;
            pictureBox1.BackgroundImageLayout = ImageLayout.Stretch;
            pictureBox1.Dock = DockStyle.Fill;
            pictureBox1.Location = new Point(10, 0);
            pictureBox1.Name = "pictureBox1";
            pictureBox1.Size = new Size(64, 64);
            pictureBox1.TabIndex = 1;
            pictureBox1.TabStop = false;
            // FAboutVault
            AcceptButton = button1;
            AccessibleName = "FAboutVault";
            AutoScaleDimensions = new SizeF(96F, 96F);
            AutoScaleMode = AutoScaleMode.Dpi;
            CancelButton = button1;
            ClientSize = new Size(474, 160);
            Controls.Add(panelmid);
            Controls.Add(panelbottom);
            Controls.Add(paneltop);
            FormBorderStyle = FormBorderStyle.FixedSingle;
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "FAboutVault";
            ShowIcon = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterScreen;
            Text = "About HyDraw Vault Interface";
            Load += FAboutVault_Load;
            Shown += FAboutVault_Shown;
            paneltop.ResumeLayout(false);
            paneltop.PerformLayout();
            panelbottom.ResumeLayout(false);
            panelmid.ResumeLayout(false);
            panelmid.PerformLayout();
            panelpicbox.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)pictureBox1).EndInit();
            ResumeLayout(false);
        }
        #endregion

        #region Private Field




        private Label labelName;
        private PictureBox pictureBox1;
        private Panel paneltop;
        private Panel panelbottom;
        /// <summary>
        /// This button is both AcceptButton and CancelButton, so Enter and Escape also go through
        /// its click handler and save the location.
        /// </summary>
        private Button button1;
        private Panel panelmid;
        private Panel panelpicbox;

        private Label LblVersion;
        private Label LblBuild;
        private Label LblCopyRight;

        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;


        #endregion Private Field
    }





}
