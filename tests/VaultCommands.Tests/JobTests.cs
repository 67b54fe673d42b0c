/*
 * Drives each vault command end to end through HostTest. A test sets up a session with LogIn or
 * the login dialog, and lays drawings with Draw or Add, which adds them with the comment "first".
 * It opens the drawing and invokes a Cmd command through Run, with an answer that fills in the
 * expected dialog's controls and clicks its button. It then checks the vault through It, the local
 * file, the active Doc and Ribbon() against States. The expected categories, states, revisions and
 * columns all come from the VaultSettings.xml that HostTest writes.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Windows.Forms;
using Add_Change_Category;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.DataManagement.Client.Framework.Vault.Currency.Entities;
using HyDrawVault_Check_In_Check_Out;
using HyDrawVault_Login_Logout;
using HyDrawVault_Revision;
using HyDrawVault_utility;
using VaultAPI_Interface;
using VaultAdd_Change_State;
using VaultCommands;
using VaultOpen;
using Xunit;
using Application = Autodesk.AutoCAD.ApplicationServices.Application;
using Cmds = VaultCommands.VaultCommands;

namespace VaultCommandsTests
{
    /// <summary>
    /// One test a job: the commands run as the host runs them, their dialogs answered as a user would.
    /// </summary>
    public class JobTests : HostTest
    {
        /// <summary>
        /// This message box appears during undo check-out only when the local file differs from the
        /// vault copy.
        /// </summary>
        private const string Unsaved = "Your file has unsaved changes. Do you want to overwrite data from vault?";

        /// <summary>
        /// Acts on the check-in dialog alone and ignores every other form, so it can be combined
        /// with an answer for message boxes, as the second check-in does.
        /// </summary>
        private static Action<Form, string> CheckIn(string comment) => (f, t) =>
        {
            if (!(f is FCheckIn)) return;
            C<TextBox>(f, "txtComment").Text = comment;
            Click(f, "btnOK");
        };

        [Fact]
        public void VaultLogin_RefusesWrongServerThenLogsIn_VaultLogout_EndsSession()
        {
            Open(Draw("Designs/a.dwg"));
            int tries = 0;
            // The first attempt names a missing server folder and the second the real one; tries
            // counts how often the login dialog came up.
            List<string> texts = Run(Cmd.HyDrawVaultLogin, (f, t) =>
            {
                if (!(f is FLogin)) return;
                C<ComboBox>(f, "CmbServer").Text = tries++ == 0 ? Path.Combine(Root, "nosuch") : Server;
                C<ComboBox>(f, "CmbVault").Text = "Vault";
                Click(f, "BtnOK");
            });
            // Two tries show that the dialog is offered again after the refusal.
            Assert.Equal(2, tries);
            Assert.StartsWith("Unable to log in: The vault server '", Assert.Single(texts));
            Assert.Equal(Server, Conn.Server);
            // After login, the settings report the server that worked, not the failed one.
            Assert.Equal(Server, new utility().ServerName);
            Assert.Equal(States["LOGIN"], Ribbon());
            // With no answer given, Run collects the message box text and closes the box itself.
            Assert.Equal(new[] { "You are already logged in." }, Run(Cmd.HyDrawVaultLogin));

            Assert.Empty(Run(Cmd.HyDrawVaultLogout, (f, t) => { if (f is FLogout) Click(f, "BtnOK"); }));
            Assert.Null(Conn);
            // No cached connection remains for user "tester", the name HostTest sets.
            Assert.Null(AutodeskVault.GetExistingConnection(Server, "Vault", "tester", "", false));
            Assert.Equal(States["LOGOUT"], Ribbon());
            Assert.Equal(new[] { "You are already logged out." }, Run(Cmd.HyDrawVaultLogout));
        }

        [Fact]
        public void VaultAbout_ShowsTextsOfVaultVersionXml()
        {
            Version("");
            string[] shown = null;
            Run(Cmd.HyDrawVaultAbout, (f, t) =>
            {
                if (!(f is FAboutVault)) return;
                shown = new[] { f.Text }.Concat(new[] { "labelName", "LblBuild", "LblVersion", "LblCopyRight" }.Select(n => C<Label>(f, n).Text)).ToArray();
                Click(f, "button1");
            });
            Assert.Equal(new[] { "About HyDraw Vault Interface", "HyDraw Vault 2031 Interface", "Build : 7.8.9", "Version : 2031.2", "© 2030 Fabrikam Systems. All rights reserved." }, shown);
        }

        [Fact]
        public void VaultCheckIn_AddsNewDrawing_VaultCheckOut_Edit_VaultCheckIn_StoresNewVersion()
        {
            string a = Draw("Designs/a.dwg");
            // The drawing is opened before login and is not yet in the vault, so check-in adds it
            // rather than storing a new version.
            Open(a);
            LogIn();
            Assert.Equal(States["LOGIN"], Ribbon());
            Assert.Empty(Run(Cmd.HyDrawVaultCheckIn, CheckIn("first")));
            Assert.Equal("first", It(a).Comment);
            Assert.Equal(1, AutodeskVault.getFileVersionCount(Conn, It(a).EntityMasterId));
            // After check-in the local copy is read-only, and the ribbon switches to the
            // checked-in layout.
            Assert.True(ReadOnlyFile(a));
            Assert.Equal(a, Doc.Name);
            Assert.Equal(States["CHECKIN"], Ribbon());

            Assert.Empty(Run(Cmd.HyDrawVaultCheckOut));
            Assert.True(It(a).IsCheckedOut);
            Assert.False(ReadOnlyFile(a));
            Assert.Equal(States["CHECKOUT"], Ribbon());

            Edit();
            // The unsaved table triggers a save prompt; answering Yes saves before the check-in
            // dialog is filled with "second".
            List<string> texts = Run(Cmd.HyDrawVaultCheckIn, (f, t) =>
            {
                if (t != null) f.DialogResult = DialogResult.Yes;
                CheckIn("second")(f, t);
            });
            Assert.Equal(new[] { "File must be saved before it can be checked in. Save and continue?" }, texts);
            FileIteration v2 = It(a);
            Assert.Equal(new[] { 2, 2 }, new[] { v2.VersionNumber, AutodeskVault.getFileVersionCount(Conn, v2.EntityMasterId) });
            // Drawings here are text, one entity per line, so "TABLE" in the downloaded version
            // proves the edit was saved before upload.
            Assert.Contains("TABLE", Encoding.UTF8.GetString(Conn.DocumentService.DownloadFile(v2.EntityIterationId)));
            Assert.True(ReadOnlyFile(a));
            Assert.Equal(States["CHECKIN"], Ribbon());
        }

        [Fact]
        public void VaultCheckIn_OfDrawingOutsideWorkingFolder_AddsCopyToChosenVaultFolder()
        {
            LogIn();
            // Adding the seed creates the vault folder $/Designs, which the folder dialog then
            // offers as a child of its root node.
            Add("Designs/seed.dwg");
            Open(Draw(Path.Combine(Root, "outside", "b.dwg")));
            Assert.Empty(Run(Cmd.HyDrawVaultCheckIn, (f, t) =>
            {
                if (!(f is FAddNewFolder)) return;
                TreeView tree = C<TreeView>(f, "tvFolders");
                tree.SelectedNode = tree.Nodes[0].Nodes.Cast<TreeNode>().Single(n => (string)n.Tag == "$/Designs");
                Click(f, "btnOK");
            }));
            // The copy lands at the matching path under the working folder, and the active
            // document switches to it read-only.
            string added = Path.Combine(Work, "Designs", "b.dwg");
            Assert.Equal(added, Doc.Name);
            Assert.True(Doc.IsReadOnly);
            Assert.Equal(1, It(added).VersionNumber);
            Assert.Equal(States["CHECKIN"], Ribbon());
        }

        [Fact]
        public void VaultUndoCheckOut_WithoutChangesReleases_WithChangesAsksThenRestoresVaultCopy()
        {
            LogIn();
            string a = Add("Designs/u.dwg", "LINE 1");
            // The first pass undoes without changes; the second saves an edit first. Each pass
            // checks out again, which works because the previous undo released the file.
            foreach (bool change in new[] { false, true })
            {
                AutodeskVault.checkoutfiles(Conn, It(a), "");
                Open(a);
                if (change)
                {
                    Edit();
                    Doc.Database.SaveAs(a, DwgVersion.Current);
                }
                List<string> texts = Run(Cmd.HyDrawVaultUndoCheckOut, (f, t) => { if (t != null) f.DialogResult = DialogResult.Yes; });
                Assert.Equal(change ? new[] { Unsaved } : new string[0], texts);
                Assert.False(It(a).IsCheckedOut);
                // Either way the local file is back to the vault content and is read-only.
                Assert.Equal(new[] { "LINE 1" }, File.ReadAllLines(a));
                Assert.True(Doc.IsReadOnly && ReadOnlyFile(a));
            }
        }

        [Fact]
        public void VaultRefresh_ReplacesLocalCopyWithNewestVersionOfItsRevision()
        {
            LogIn();
            string a = Add("Designs/f.dwg", "LINE 1");
            Open(a, true);
            // Version 2 is checked in from another copy.
            AutodeskVault.checkoutfiles(Conn, It(a), "");
            AutodeskVault.CheckInFile(Conn, It(a), Draw(Path.Combine(Root, "other", "f.dwg"), "LINE 2"), "");
            Assert.Empty(Run(Cmd.HyDrawRefresh));
            Assert.Equal(new[] { "LINE 2" }, File.ReadAllLines(a));
            Assert.Equal(2, It(a).VersionNumber);
            Assert.True(Doc.IsReadOnly && ReadOnlyFile(a));
            Assert.Equal(States["CHECKIN"], Ribbon());
        }

        [Fact]
        public void VaultOpen_GetsLatestVersionIntoWorkingFolderAndOpensItReadOnly()
        {
            LogIn();
            string a = Add("Designs/o.dwg", "LINE 1");
            // The read-only mark is cleared first so it cannot stop the delete.
            File.SetAttributes(a, FileAttributes.Normal);
            File.Delete(a);
            Assert.Empty(Run(Cmd.HyDrawVaultOpen, (f, t) =>
            {
                if (!(f is OpenVault)) return;
                TreeView tree = C<TreeView>(f, "tvFolders");
                // The first child of the root is Designs, the only folder this test adds; its only
                // file is o.dwg.
                tree.SelectedNode = tree.Nodes[0].Nodes[0];
                C<ListBox>(f, "lstFiles").SelectedIndex = 0;
                Click(f, "btnOpen");
            }));
            Assert.Equal(a, Doc.Name);
            Assert.Equal(new[] { "LINE 1" }, File.ReadAllLines(a));
            Assert.True(Doc.IsReadOnly && ReadOnlyFile(a));
            Assert.Equal(States["CHECKIN"], Ribbon());
        }

        [Fact]
        public void VaultGoToWorkspace_StartsTheDrawingsFolder()
        {
            LogIn();
            string folder = Path.GetDirectoryName(Add("Designs/g.dwg"));
            Open(Path.Combine(folder, "g.dwg"), true);
            // A fake whose name is the folder plus a trailing backslash; Ran reporting that name
            // shows the command started the folder path in that form.
            Fake(folder + "\\");
            Assert.Empty(Run(Cmd.HyDrawVaultGoToWorkspace));
            Assert.Equal(folder + "\\", Ran());
            Assert.Equal(States["CHECKIN"], Ribbon());
        }

        [Fact]
        public void VaultChangeCategory_AssignsChosenCategory()
        {
            LogIn();
            string a = Add("Designs/c.dwg");
            Open(a, true);
            List<string> offered = null;
            Assert.Empty(Run(Cmd.HyDrawVaultChangeCategory, (f, t) =>
            {
                if (!(f is ChangeCategory)) return;
                ComboBox box = C<ComboBox>(f, "cmbCategory");
                // The item list is followed by the preselected item. Both categories come from the
                // settings, and the preselected one is the new-file category.
                offered = box.Items.Cast<string>().Concat(new[] { (string)box.SelectedItem }).ToList();
                box.SelectedItem = "Base";
                Click(f, "btnOK");
            }));
            Assert.Equal(new[] { "Engineering", "Base", "Engineering" }, offered);
            // Draft is the first state listed for Base in the settings, so a category change
            // resets the state to it.
            Assert.Equal(new[] { "Base", "Draft" }, new[] { It(a).CategoryName, It(a).StateName });
        }

        [Fact]
        public void VaultChangeState_ToLockingStateLocksFile_RibbonLocked()
        {
            LogIn();
            string a = Add("Designs/s.dwg");
            Open(a, true);
            Assert.Empty(Run(Cmd.HyDrawVaultChangeState, (f, t) =>
            {
                if (!(f is ChangeState)) return;
                C<ComboBox>(f, "cmbState").SelectedItem = "Released";
                Click(f, "btnOK");
            }));
            // Released is one of Engineering's locking states, so the file becomes locked and the
            // ribbon takes the locked layout.
            Assert.Equal("Released", It(a).StateName);
            Assert.True(It(a).IsLocked);
            Assert.Equal(States["LOCKED"], Ribbon());
        }

        [Fact]
        public void VaultRevise_StartsNextRevision_VaultGetRevision_OpensChosenOne()
        {
            LogIn();
            string a = Add("Designs/r.dwg");
            Open(a, true);
            string labels = null;
            Assert.Empty(Run(Cmd.HyDrawVaultRevise, (f, t) =>
            {
                if (!(f is frmRevise)) return;
                labels = C<Label>(f, "lblCurrentValue").Text + ">" + C<Label>(f, "lblNextValue").Text;
                Click(f, "btnOK");
            }));
            // A new file starts at the first revision label, A, and the dialog offers the next
            // one, B.
            Assert.Equal("A>B", labels);
            Assert.Equal("B", It(a).RevisionInfo.RevisionLabel);
            Assert.Equal(States["CHECKIN"], Ribbon());

            string[] listed = null;
            Assert.Empty(Run(Cmd.HyDrawVaultGetRevision, (f, t) =>
            {
                if (!(f is FGetRevision)) return;
                ListBox list = C<ListBox>(f, "lstRevisions");
                // Only the label character of each entry is kept; the newest revision comes first,
                // so index 1 picks A.
                listed = list.Items.Cast<string>().Select(s => s.Substring(0, 1)).ToArray();
                list.SelectedIndex = 1;
                Click(f, "btnOK");
            }));
            Assert.Equal(new[] { "B", "A" }, listed);
            Assert.Equal("A", It(a).RevisionInfo.RevisionLabel);
            // Getting the older revision leaves the file on an iteration that is not the latest,
            // reopened read-only under the same name.
            Assert.False(It(a).IsLatestVersion);
            Assert.Equal(a, Doc.Name);
            Assert.True(Doc.IsReadOnly);
        }

        [Fact]
        public void VaultOptions_SavesSettings()
        {
            LogIn();
            Open(Draw("Designs/p.dwg"));
            string[] offered = null;
            Assert.Empty(Run(Cmd.HydrawVaultOptions, (f, t) =>
            {
                if (!(f is Vault_Options.Vault_Options)) return;
                CheckedListBox states = C<CheckedListBox>(f, "clbStates");
                offered = states.Items.Cast<string>().ToArray();
                C<CheckBox>(f, "chkAutoLogin").Checked = C<CheckBox>(f, "chkLatestVersion").Checked = true;
                states.SetItemChecked(1, true);
                Click(f, "btnOK");
            }));
            // Every state of both categories is offered in settings order; checking index 1 saves
            // only "Released".
            Assert.Equal(new[] { "Work in Progress", "Released", "Obsolete", "Draft", "Approved" }, offered);
            utility saved = new utility();
            Assert.True(saved.AutoLogin && saved.LatestVersionOfEachRevision);
            Assert.Equal("Released", saved.ContentStates);
            // p.dwg was never added, so the ribbon keeps the logged-in layout it had before
            // Options ran.
            Assert.Equal(States["LOGIN"], Ribbon());
        }

        [Fact]
        public void VaultRevisionTable_AddsTableOfRevisionsToDrawing()
        {
            LogIn();
            string a = Add("Designs/t.dwg");
            AutodeskVault.checkoutfiles(Conn, It(a), "");
            Open(a);
            Assert.Empty(Run(Cmd.HyDrawVaultRevisionTable));
            // Saving writes the appended table as a line. Its columns follow the settings, and its
            // row holds revision A, version 1, the comment "first", user tester and today's date.
            Doc.Database.SaveAs(a, DwgVersion.Current);
            Assert.Contains("TABLE Revision; Version; State; Comment; User; Date | A; 1; Work in Progress; first; tester; " + DateTime.Now.ToShortDateString(), File.ReadAllLines(a));
        }

        [Fact]
        public void VaultHelp_StartsUserManualLink()
        {
            Version("https://example.invalid/hydraw/manual.html");
            string bin = Path.Combine(Root, "bin");
            // The fake sits at the manual link's text read as a relative path under bin, with bin
            // put first on PATH.
            Fake(Path.Combine(bin, "https:", "example.invalid", "hydraw", "manual.html"), bin);
            Assert.Empty(Run(Cmd.HyDrawVaultHelp));
            // The reported name joins bin and the link, showing the link was resolved against the
            // first PATH entry.
            Assert.Equal(bin + "/https://example.invalid/hydraw/manual.html", Ran());
        }

        [Fact]
        public void CreateRibbon_ActivatesVaultTabInLoggedOutLayout()
        {
            // Run without login, so the tab must come up in the logged-out layout.
            new VaultRibbon.Initialization().CreateRibbon();
            Assert.True(Tab.IsActive);
            Assert.Equal(States["LOGOUT"], Ribbon());
        }

        [Fact]
        public void WorkspaceSwitch_KeepsSessionsLayout()
        {
            Open(Draw("Designs/w.dwg"));
            LogIn();
            // Hooked as Initialize hooks it; Initialize itself cannot run under Mono.
            var init = new VaultRibbon.Initialization();
            // The handler is bound by name through CreateDelegate, since TrapWSCurrentChange is
            // not called directly here.
            Autodesk.AutoCAD.ApplicationServices.Core.Application.SystemVariableChanged += (SystemVariableChangedEventHandler)Delegate.CreateDelegate(typeof(SystemVariableChangedEventHandler), init, "TrapWSCurrentChange");
            object workspace = Application.GetSystemVariable("WSCURRENT");
            try
            {
                Application.SetSystemVariable("WSCURRENT", "3D Modeling");
            }
            finally
            {
                // Unhooking before restoring WSCURRENT keeps the restore, and later tests, from
                // reaching the handler.
                Unhook(init);
                Application.SetSystemVariable("WSCURRENT", workspace);
            }
            Assert.Equal(States["LOGIN"], Ribbon());
        }

        [Fact]
        public void VaultEventHandler_MadeWithDrawingOpen_FollowsItsSaves()
        {
            LogIn();
            Open(Add("Designs/h.dwg"), true);
            // Forcing the logged-out layout first means the checked-in layout at the end can only
            // come from the handler.
            Cmds.VaultCUI("LOGOUT");
            // Made as when the plug-in loads with the drawing open.
            var handler = new VaultEventHandler();
            try
            {
                // As the host ends its QSAVE.
                typeof(Document).GetMethod("RaiseCommandEnded", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(Doc, new object[] { "QSAVE" });
            }
            finally
            {
                Unhook(handler);
            }
            // The handler was made while the drawing was already open, yet it reacted to that
            // drawing's QSAVE by setting the checked-in layout.
            Assert.Equal(States["CHECKIN"], Ribbon());
        }
    }
}
