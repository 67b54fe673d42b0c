/*
 * Tests that ResManager replaces Windows Forms texts with entries from its resource table: single
 * lookups, control trees including grid headers and tool strips, nested tooltips and context
 * menus. It also tests the text-to-key rules of Utility.CreateKey.
 */
using System.Windows.Forms;
using Xunit;

namespace VaultLocalization.Tests
{
    public class ResManagerTests
    {
        /// <summary>
        /// xUnit builds a new class instance for each test, so no test shares this manager's state.
        /// </summary>
        private readonly ResManager Rm = new ResManager();

        [Fact]
        public void GetString_ReturnsEntryOrEmptyWhenMissing()
        {
            Assert.Equal("Log In", Rm.GetString("LogIn"));
            Assert.Equal("HyDraw Vault", Rm.GetString("HyDrawVault"));
            // A missing key gives an empty string, not null and not the key itself.
            Assert.Equal(string.Empty, Rm.GetString("NoSuchKey"));
        }

        [Fact]
        public void UpdateFromResourceFile_TranslatesTitleControlsGridAndToolStrip()
        {
            Panel panel = new Panel();
            Button button = new Button { Text = "log in" };
            TextBox textBox = new TextBox { Text = "log in" };
            Label optedOut = new Label { Text = "log in", Tag = Resources.NA };
            DataGridView grid = new DataGridView();
            grid.Columns.Add("colState", "file status");
            ToolStrip toolStrip = new ToolStrip();
            ToolStripButton tsb = new ToolStripButton { Text = "check out", ToolTipText = "undo check out" };
            toolStrip.Items.Add(tsb);
            panel.Controls.Add(button);
            panel.Controls.Add(textBox);
            panel.Controls.Add(optedOut);
            Control host = new Panel();
            host.Controls.Add(panel);
            host.Controls.Add(grid);
            host.Controls.Add(toolStrip);
            // The title is passed by reference and replaced with its translation.
            string title = "hydraw vault";

            // One call walks the whole tree: the nested panel's controls, the grid's column
            // headers and the tool strip items' text and tooltips.
            Rm.UpdateFromResourceFile(host.Controls, ref title);

            Assert.Equal("HyDraw Vault", title);
            Assert.Equal("Log In", button.Text);
            // Text box contents stay untranslated, and a label tagged with Resources.NA is skipped
            // too.
            Assert.Equal("log in", textBox.Text);
            Assert.Equal("log in", optedOut.Text);
            Assert.Equal("File Status", grid.Columns[0].HeaderText);
            Assert.Equal("Check Out", tsb.Text);
            Assert.Equal("Undo Check Out", tsb.ToolTipText);
        }

        [Fact]
        public void UpdateToolTipFromResourseFile_TranslatesNestedToolTips()
        {
            Panel host = new Panel();
            Panel inner = new Panel();
            Button button = new Button();
            inner.Controls.Add(button);
            host.Controls.Add(inner);
            ToolTip toolTip = new ToolTip();
            toolTip.SetToolTip(button, "save and continue");

            // The button sits two levels below the host, so the walk must recurse to find its
            // tooltip.
            Rm.UpdateToolTipFromResourseFile(host.Controls, ref toolTip);

            Assert.Equal("Save and continue?", toolTip.GetToolTip(button));
        }

        [Fact]
        public void UpdateContexControls_TranslatesItems()
        {
            ContextMenuStrip menu = new ContextMenuStrip();
            menu.Items.Add("change category");

            Rm.UpdateContexControls(menu);

            Assert.Equal("Change Category", menu.Items[0].Text);
        }

        /// <summary>
        /// Spaces are dropped and words capitalised, a k is put in front of 3D View and new,
        /// &amp;&amp; becomes AND, a lone colon is kept and null gives an empty key.
        /// </summary>
        [Theory]
        [InlineData("3D View", "k3DView")]
        [InlineData("new", "kNew")]
        [InlineData("save && close", "SaveANDClose")]
        [InlineData(":", ":")]
        [InlineData(null, "")]
        public void CreateKey_FollowsKeyRules(string text, string key)
        {
            Assert.Equal(key, new Utility().CreateKey(text));
        }
    }
}
