/*
 * Builds a small form whose texts are plain phrases, prints each of them, runs them through
 * ResManager and prints them again, so the two lists can be compared line by line. The form is
 * never shown: Main calls Translate directly rather than from a Load handler. Last, Main prints
 * what GetString returns for a key the form never uses, inside brackets so an empty result still
 * shows.
 */
using System;
using System.Windows.Forms;
using VaultLocalization;

namespace VaultLocalizationExample
{
    /// <summary>
    /// A small form whose texts are written the way users type them, translated through ResManager.
    /// </summary>
    public class FExample : Form
    {
        #region Constructor
        public FExample()
        {
            InitializeComponent();
        }
        #endregion Constructor

        #region Public Methods
        /// <summary>
        /// Writes every text this example translates.
        /// </summary>
        public void PrintTexts(string heading)
        {
            Console.WriteLine(heading);
            Console.WriteLine("  title         : " + Text);
            Console.WriteLine("  label         : " + labelStatus.Text);
            Console.WriteLine("  button        : " + btnLogIn.Text);
            // Column 0 is the single column InitializeComponent adds.
            Console.WriteLine("  grid column   : " + dgvFiles.Columns[0].HeaderText);
            Console.WriteLine("  tool button   : " + tsbCheckOut.Text + " / tip: " + tsbCheckOut.ToolTipText);
            Console.WriteLine("  tooltip       : " + toolTip.GetToolTip(btnLogIn));
            Console.WriteLine("  context item  : " + contextMenu.Items[0].Text);
        }

        /// <summary>
        /// Translates the form title, controls, tooltips and context menu.
        /// </summary>
        public void Translate(ResManager Rm)
        {
            // A property cannot be passed by ref, so the title goes through a local and is written
            // back afterwards.
            string title = Text;
            Rm.UpdateFromResourceFile(Controls, ref title);
            Text = title;
            Rm.UpdateToolTipFromResourseFile(Controls, ref toolTip);
            // The context menu is set as the form's ContextMenuStrip, not added to Controls, so it
            // is translated by a call of its own.
            Rm.UpdateContexControls(contextMenu);
        }
        #endregion

        #region Designer
        private Label labelStatus;
        private Button btnLogIn;
        private DataGridView dgvFiles;
        private ToolStrip toolStrip;
        private ToolStripButton tsbCheckOut;
        private ToolTip toolTip;
        private ContextMenuStrip contextMenu;

        private void InitializeComponent()
        {
            labelStatus = new Label();
            btnLogIn = new Button();
            dgvFiles = new DataGridView();
            toolStrip = new ToolStrip();
            tsbCheckOut = new ToolStripButton();
            toolTip = new ToolTip();
            contextMenu = new ContextMenuStrip();
            // labelStatus
            labelStatus.Text = "file is already checked out.";
            // btnLogIn
            btnLogIn.Text = "log in";
            toolTip.SetToolTip(btnLogIn, "save and continue");
            // dgvFiles
            dgvFiles.Columns.Add("colTemplate", "drawing template");
            // toolStrip
            tsbCheckOut.Text = "check out";
            tsbCheckOut.ToolTipText = "undo check out";
            toolStrip.Items.Add(tsbCheckOut);
            // contextMenu
            contextMenu.Items.Add("change category");
            // FExample
            ContextMenuStrip = contextMenu;
            Controls.Add(labelStatus);
            Controls.Add(btnLogIn);
            Controls.Add(dgvFiles);
            Controls.Add(toolStrip);
            Text = "hydraw vault";
        }
        #endregion
    }

    static class Program
    {
        [STAThread]
        static void Main()
        {
            ResManager Rm = new ResManager();
            using (FExample form = new FExample())
            {
                form.PrintTexts("Before:");
                form.Translate(Rm);
                form.PrintTexts("After:");
            }
            Console.WriteLine("GetString(\"NoSuchKey\") : [" + Rm.GetString("NoSuchKey") + "]");
        }
    }
}
