/*
 * Tests the Vault commands against the test host inherited from HostTest: ribbon states set by
 * VaultCUI, commands refused when their button is off, and the connection picked from
 * caret-separated settings. It also covers mapping a local copy to its Vault version, the
 * revision-table filters, the CRC32 checksum and reading document XData. Most tests log in or open
 * a drawing first, then check the result through the inherited helpers.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.Serialization;
using Autodesk.Connectivity.WebServices;
using Autodesk.DataManagement.Client.Framework.Vault.Currency.Entities;
using HyDrawVault_Revision;
using HyDrawVault_utility;
using VaultAPI_Interface;
using VaultCommands;
using Xunit;
using Application = Autodesk.AutoCAD.ApplicationServices.Application;
using Cmds = VaultCommands.VaultCommands;
using File = System.IO.File;
using VaultFile = Autodesk.Connectivity.WebServices.File;

namespace VaultCommandsTests
{
    /// <summary>
    /// The rules the jobs rest on.
    /// </summary>
    public class RuleTests : HostTest
    {
        [Fact]
        public void VaultCUI_SetsEachStatesButtonsWhateverTheyWere()
        {
            // Every state is applied twice, once from all-off and once from all-on, so the
            // expected ribbon must come from VaultCUI alone and not from what was there before.
            Open(Draw("a.dwg"));
            foreach (string state in States.Keys)
                foreach (bool before in new[] { false, true })
                {
                    // Forces the starting state of every button and of the extra panel before the
                    // command runs.
                    foreach (string id in Ids) Tab.FindItem(id).IsEnabled = before;
                    Tab.FindPanel("RBNU_240_84CD8").IsVisible = before;
                    Cmds.VaultCUI(state);
                    Assert.Equal(States[state], Ribbon());
                }
        }

        [Fact]
        public void VaultCUI_LoginOnReadOnlyDrawingKeepsCheckInOff_UnknownStateOrNoTabChangesNothing()
        {
            // The extra true argument opens the drawing as the read-only case named by the test.
            Open(Draw("a.dwg"), true);
            Cmds.VaultCUI("LOGIN");
            // Unlike the normal login state, check-in stays off here because the drawing is
            // read-only.
            Assert.Equal("LOGOUT OPEN OPTIONS +panel", Ribbon());
            Cmds.VaultCUI("CHECKOUT");
            // An unrecognised state name must leave the ribbon exactly as CHECKOUT set it.
            Cmds.VaultCUI("NOSUCH");
            Assert.Equal(States["CHECKOUT"], Ribbon());
            // With the partial menu unloaded the tab is gone, and VaultCUI must still return
            // without throwing.
            Application.UnloadPartialMenu(Cuix);
            Cmds.VaultCUI("LOGIN");
            Assert.Null(Tab);
        }

        [Fact]
        public void RibbonButtonEnabled_FalseForDisabledOrMissingButton_CommandRefused()
        {
            LogIn();
            string a = Draw("Designs/a.dwg");
            Open(a);
            Assert.True(Cmds.RibbonButtonEnabled("ID_VAULTCHECKIN"));
            Assert.False(Cmds.RibbonButtonEnabled("ID_NOSUCH"));
            // Turning the button off is enough to make both the query and the command refuse.
            Tab.FindItem("ID_VAULTCHECKIN").IsEnabled = false;
            Assert.False(Cmds.RibbonButtonEnabled("ID_VAULTCHECKIN"));
            Assert.Equal(new[] { "This action can not be performed." }, Run(Cmd.HyDrawVaultCheckIn));
            // The lookup stays null, so the refused check-in never reached the vault.
            Assert.Null(It(a));
        }

        [Fact]
        public void GetEstablishedConnection_UsesLastEntryOfServerAndVaultLists()
        {
            LogIn();
            string old = Path.Combine(Root, "old");
            // The settings are caret-separated lists, and the last entry wins: old^Server connects
            // to Server, while Server^old picks a folder with no logged-in vault, so Conn ends up
            // null.
            Set("ServerName", old + "^" + Server);
            Set("VaultVersion", "Old^Vault");
            Cmds.GetEstablishedConnection();
            Assert.Equal(Server, Conn.Server);
            Set("ServerName", Server + "^" + old);
            Cmds.GetEstablishedConnection();
            Assert.Null(Conn);
        }

        [Fact]
        public void GetFileIteration_NullOutsideWorkingFolder_OlderLocalCopyMapsToItsVersion()
        {
            LogIn();
            string a = Add("Designs/m.dwg", "LINE 1");
            string outside = Draw(Path.Combine(Root, "out", "Designs", "m.dwg"));
            // A drawing with the same relative path outside the working folder does not map to any
            // vault file.
            Assert.Null(AutodeskVault.getFileIteration(Path.GetDirectoryName(outside), "m.dwg", Conn));
            FileIteration v1 = It(a);
            // Checking v1 out, editing it and checking it in makes version 2. Downloading v1 back
            // over the file should then map the local copy to version 1 and mark it as not latest.
            AutodeskVault.checkoutfiles(Conn, v1, "");
            File.WriteAllText(a, "LINE 2");
            AutodeskVault.CheckInFile(Conn, It(a), a, "");
            Assert.Equal(2, It(a).VersionNumber);
            AutodeskVault.DownloadFileTo(Conn, v1, a);
            Assert.Equal(1, It(a).VersionNumber);
            Assert.False(It(a).IsLatestVersion);
        }

        [Fact]
        public void RevisionTableFilters_NewestVersionOfEachRevision_ChosenStates()
        {
            // Revision A has versions 1 and 2, and revision B has version 3, so the newest of each
            // revision is versions 2 and 3.
            var files = new List<VaultFile> { V("A", 1, "Work in Progress"), V("A", 2, "Released"), V("B", 3, "Work in Progress") };
            var table = new RevisionTable();
            Assert.Equal(new[] { 1, 2, 3 }, table.FilterFileFromFilterTab(files).Select(f => f.VerNum));
            Assert.Equal(new[] { 1, 2, 3 }, table.FilterFileFromContentTab(null, files).Select(f => f.VerNum));
            // With both settings at their defaults every version passes. Once they are set, the
            // newest-per-revision rule cuts the list to 2 and 3, and only the content tab also
            // applies the state list, leaving version 2 alone.
            Set("LatestVersionOfEachRevision", "1");
            Set("ContentStates", "Released^Obsolete");
            Assert.Equal(new[] { 2, 3 }, table.FilterFileFromFilterTab(files).Select(f => f.VerNum));
            Assert.Equal(new[] { 2 }, table.FilterFileFromContentTab(null, files).Select(f => f.VerNum));
        }

        /// <summary>
        /// Builds a bare vault file carrying just the three fields the filters read.
        /// </summary>
        private static VaultFile V(string revision, int version, string state) => new VaultFile { FileRevLabel = revision, VerNum = version, StateName = state };

        [Fact]
        public void CalcCRC32_IsStandardCrc32AndVaultsChecksum()
        {
            string file = Path.Combine(Root, "crc.txt");
            // The nine ASCII digits are the usual CRC-32 check input, so the result can be
            // compared with a fixed value and with Vault's own Crc32.
            File.WriteAllText(file, "123456789");
            int crc = new Checksum().CalcCRC32(file);
            Assert.Equal(unchecked((int)0xCBF43926), crc);
            Assert.Equal(DocumentService.Crc32(File.ReadAllBytes(file)), crc);
        }

        [Fact]
        public void ReadDocumentXData_FindsAddEditTypeRecord_IsOpenForEditingFollows()
        {
            // Made without its constructor, which would hook the host's events for the rest of the run.
            var handler = (VaultEventHandler)FormatterServices.GetUninitializedObject(typeof(VaultEventHandler));
            // The first drawing carries an AddEditType record set to 1, and the second carries
            // none, so the lookup returns null and editing reads as false.
            Open(Draw("e.dwg", "LINE 0,0 1,1", "XRECORD AddEditType 1"));
            Assert.Equal("1", handler.ReadDocumentXData("AddEditType").ToString());
            Assert.True(handler.IsOpenForEditing());
            Open(Draw("f.dwg"));
            Assert.Null(handler.ReadDocumentXData("AddEditType"));
            Assert.False(handler.IsOpenForEditing());
        }
    }
}
