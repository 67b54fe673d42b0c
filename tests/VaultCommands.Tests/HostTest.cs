using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.DataManagement.Client.Framework.Vault.Currency.Connections;
using Autodesk.DataManagement.Client.Framework.Vault.Currency.Entities;
using Autodesk.Windows;
using HyDrawCADHost;
using Microsoft.Win32;
using VaultAPI_Interface;
using Xunit;
using Application = Autodesk.AutoCAD.ApplicationServices.Application;
using Cmds = VaultCommands.VaultCommands;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace VaultCommandsTests
{
    /// <summary>
    /// Each test gets a vault server folder holding the vault "Vault" and its working folder, and the
    /// host as its program leaves it after loading the plug-in: the plug-in's partial menu in the
    /// ribbon, no drawing open, nobody logged in. The plug-in's HKCU settings, the host's main menu
    /// file and whatever else a test lays are put back afterwards.
    /// </summary>
    public abstract class HostTest : IDisposable
    {
        private const string Key = @"Software\VEST\HyDraw\R2026\HyDraw-9101:409\HyDrawVariable";
        /// <summary>The plug-in's partial menu, laid beside the tests by the plug-in's build.</summary>
        protected static readonly string Cuix = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HyDrawCADVault.cuix");
        protected static readonly string[] Ids = { "ID_VALUTLOGIN", "ID_VAULTLOGOUT", "ID_VAULTOPEN", "ID_VAULTCHECKIN", "ID_VAULTCHECKOUT", "ID_VAULTUNDOCHECKOUT", "ID_VAULTREFRESH", "ID_VAULTCHANGECATEGORY", "ID_VAULTCHANGESTATE", "ID_VAULTGETREVISION", "ID_VAULTREVISE", "ID_VAULTREVISIONTABLE", "ID_VAULTOPTIONS" };

        /// <summary>Each ribbon state as Ribbon() shows it.</summary>
        protected static readonly Dictionary<string, string> States = new Dictionary<string, string>
        {
            ["LOGIN"] = "LOGOUT OPEN CHECKIN OPTIONS +panel",
            ["LOGOUT"] = "LOGIN OPEN OPTIONS -panel",
            ["CHECKIN"] = "LOGOUT OPEN CHECKOUT REFRESH CHANGECATEGORY CHANGESTATE GETREVISION REVISE OPTIONS +panel",
            ["CHECKOUT"] = "LOGOUT OPEN CHECKIN UNDOCHECKOUT REFRESH GETREVISION REVISIONTABLE OPTIONS +panel",
            ["CHECKEDOUT_ANOTHERLOCATION"] = "LOGOUT OPEN UNDOCHECKOUT REFRESH GETREVISION OPTIONS +panel",
            ["LOCKED"] = "LOGOUT OPEN REFRESH CHANGESTATE GETREVISION OPTIONS +panel",
            ["OLDREVISION"] = "LOGOUT OPEN REFRESH GETREVISION OPTIONS +panel",
            ["INVALIDFILE"] = "LOGOUT OPEN OPTIONS -panel",
        };

        protected readonly string Root = Path.Combine(Path.GetTempPath(), "vct-" + Guid.NewGuid().ToString("N"));
        protected readonly Cmds Cmd = new Cmds();
        private readonly List<Action> undo = new List<Action>();

        protected HostTest()
        {
            // The settings key goes back as it was; when missing, so do the keys made above it.
            string top = null;
            for (string k = Key; k != "" && Registry.CurrentUser.OpenSubKey(k) == null; k = k.Remove(Math.Max(0, k.LastIndexOf('\\'))))
                top = k;
            using (RegistryKey key = Registry.CurrentUser.OpenSubKey(Key))
            {
                var saved = key?.GetValueNames().Select(n => Tuple.Create(n, key.GetValue(n), key.GetValueKind(n))).ToList();
                undo.Add(() =>
                {
                    Registry.CurrentUser.DeleteSubKeyTree(top ?? Key, false);
                    if (saved != null)
                        using (RegistryKey back = Registry.CurrentUser.CreateSubKey(Key))
                            saved.ForEach(v => back.SetValue(v.Item1, v.Item2, v.Item3));
                });
            }
            Registry.CurrentUser.DeleteSubKeyTree(Key, false);
            Set("UserName", "tester");
            Keep(Host.MainMenuFile);
            // rm: .NET cannot name a fake whose name ends with a backslash (see Fake).
            undo.Add(() => Process.Start(new ProcessStartInfo("rm", "-rf '" + Root + "'") { UseShellExecute = false }).WaitForExit(10000));

            Directory.CreateDirectory(Path.Combine(Server, "Vault"));
            Directory.CreateDirectory(Work);
            File.WriteAllText(Path.Combine(Server, "Vault", "VaultSettings.xml"), "<VaultSettings WorkingFolder=\"" + Work + "\" NewFileCategory=\"Engineering\" RevisionTableColumns=\"Revision,Version,State,Comment,User,Date\">" +
                "<Category Name=\"Engineering\" States=\"Work in Progress,Released,Obsolete\" LockingStates=\"Released,Obsolete\" Revisions=\"A,B,C,D\"/><Category Name=\"Base\" States=\"Draft,Approved\"/></VaultSettings>");

            // Initialize cannot run under Mono, so no VaultEventHandler follows the drawings.
            CloseAll();
            Application.LoadPartialMenu(Cuix);
        }

        public void Dispose()
        {
            CloseAll();
            undo.Reverse();
            undo.ForEach(a => a());
        }

        private static void CloseAll()
        {
            AutodeskVault.CloseAllConnections();
            Cmds.m_connection = null;
            while (Docs.MdiActiveDocument != null)
                Docs.MdiActiveDocument.CloseAndDiscard();
        }

        #region Vault and drawings
        protected string Server => Path.Combine(Root, "server");
        protected string Work => Path.Combine(Root, "work");
        protected static Connection Conn => Cmds.m_connection;
        protected static DocumentCollection Docs => Application.DocumentManager;
        protected static Document Doc => Docs.MdiActiveDocument;

        protected static void Set(string name, string value)
        {
            using (RegistryKey key = Registry.CurrentUser.CreateSubKey(Key))
                key.SetValue(name, value);
        }

        /// <summary>Logs in silently (the automatic login) with settings naming the test vault.</summary>
        protected void LogIn()
        {
            Set("ServerName", Server);
            Set("VaultVersion", "Vault");
            bool ok = false;
            Run(() => ok = Cmds.login(false));
            Assert.True(ok);
        }

        /// <summary>Writes a drawing (one entity a line) under the working folder unless path is absolute.</summary>
        protected string Draw(string path, params string[] lines)
        {
            path = Path.Combine(Work, path);
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            File.WriteAllLines(path, lines.Length > 0 ? lines : new[] { "LINE 0,0 1,1" });
            return path;
        }

        /// <summary>A drawing added with the comment "first" to the vault folder of its local folder.</summary>
        protected string Add(string path, params string[] lines)
        {
            path = Draw(path, lines);
            AutodeskVault.AddFile(Conn, "$" + Path.GetDirectoryName(path).Substring(Work.Length), path, "first");
            return path;
        }

        protected static FileIteration It(string path) => AutodeskVault.getFileIteration(Path.GetDirectoryName(path), Path.GetFileName(path), Conn);

        protected static Document Open(string path, bool readOnly = false) => Docs.Open(path, readOnly);

        protected static bool ReadOnlyFile(string path) => (File.GetAttributes(path) & FileAttributes.ReadOnly) != 0;

        /// <summary>An edit that is not saved: a table appended to the active drawing.</summary>
        protected static void Edit()
        {
            using (Transaction t = Doc.Database.TransactionManager.StartTransaction())
                ((BlockTableRecord)t.GetObject(Doc.Database.CurrentSpaceId, OpenMode.ForWrite)).AppendEntity(new Table());
        }
        #endregion

        #region Ribbon
        protected static RibbonTab Tab => ComponentManager.Ribbon.FindTab("VAULT_CUI.RBNU_240_789FF");

        /// <summary>The enabled buttons (IDs without "ID_VAULT") and whether the file status panel shows.</summary>
        protected static string Ribbon() => string.Join(" ", Ids.Where(id => Tab.FindItem(id).IsEnabled).Select(id => id.Substring(8))) + (Tab.FindPanel("RBNU_240_84CD8").IsVisible ? " +panel" : " -panel");
        #endregion

        #region Outside the host
        /// <summary>Puts a file back as it is now: its content, or gone with the folders made for it.</summary>
        protected void Keep(string file)
        {
            string top = null;
            for (string dir = Path.GetDirectoryName(file); !Directory.Exists(dir); dir = Path.GetDirectoryName(dir))
                top = dir;
            byte[] old = File.Exists(file) ? File.ReadAllBytes(file) : null;
            undo.Add(() =>
            {
                if (top != null) Directory.Delete(top, true);
                else if (old != null) File.WriteAllBytes(file, old);
                else File.Delete(file);
            });
        }

        /// <summary>Lays VaultVersion.xml in "(AppDomain base)/HyDraw Bin", where the plug-in reads it.</summary>
        protected void Version(string manual)
        {
            string file = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HyDraw Bin", "VaultVersion.xml");
            Keep(file);
            Directory.CreateDirectory(Path.GetDirectoryName(file));
            File.WriteAllText(file, "<HyDrawVault><BuildNumber>7.8.9</BuildNumber><HyDrawVaultVersion>2031.2</HyDrawVaultVersion><VaultVersion>Vault 2031</VaultVersion><CopyRightYear>2030</CopyRightYear><VaultUserManual>" + manual + "</VaultUserManual></HyDrawVault>");
        }

        /// <summary>
        /// An executable that notes the name it was started by. Mono's Process.Start with the shell
        /// runs what it is given only when that is an executable (a path, or a name on PATH); it looks
        /// for xdg-open but never starts it. With onPath, PATH leads to the folder first.
        /// </summary>
        protected void Fake(string path, string onPath = null)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            // Laid by install: with MONO_IOMAP a backslash in a path given to .NET turns into "/".
            string script = Path.Combine(Root, "fake.sh");
            File.WriteAllText(script, "#!/bin/sh\nprintf '%s\\n' \"$0\" > '" + Root + "/ran.tmp' && mv '" + Root + "/ran.tmp' '" + Root + "/ran.txt'\n");
            Process.Start(new ProcessStartInfo("install", "-m 755 '" + script + "' '" + path + "'") { UseShellExecute = false }).WaitForExit(10000);
            if (onPath == null) return;
            string old = Environment.GetEnvironmentVariable("PATH");
            undo.Add(() => Environment.SetEnvironmentVariable("PATH", old));
            Environment.SetEnvironmentVariable("PATH", onPath + ":" + old);
        }

        /// <summary>The name a fake was started by; null when none ran within 10 s.</summary>
        protected string Ran()
        {
            string file = Path.Combine(Root, "ran.txt");
            for (int i = 0; i < 200 && !File.Exists(file); i++) Thread.Sleep(50);
            return File.Exists(file) ? File.ReadAllText(file).Trim() : null;
        }
        #endregion

        #region Events
        /// <summary>
        /// Takes out target's handlers of the host's application, document and ribbon events,
        /// which would else follow the drawings of the later tests.
        /// </summary>
        protected static void Unhook(object target)
        {
            foreach (var source in new[] { Tuple.Create((object)null, typeof(Autodesk.AutoCAD.ApplicationServices.Core.Application)), Tuple.Create((object)Docs, typeof(DocumentCollection)), Tuple.Create((object)null, typeof(ComponentManager)) })
                foreach (EventInfo e in source.Item2.GetEvents())
                    foreach (Delegate d in ((Delegate)source.Item2.GetField(e.Name, BindingFlags.NonPublic | BindingFlags.Static | BindingFlags.Instance).GetValue(source.Item1))?.GetInvocationList() ?? new Delegate[0])
                        if (d.Target == target) e.RemoveEventHandler(source.Item1, d);
        }
        #endregion

        #region Dialogs
        protected static T C<T>(Form form, string name) where T : Control => (T)form.Controls.Find(name, true).Single();

        protected static void Click(Form form, string name) => C<Button>(form, name).PerformClick();

        /// <summary>
        /// Runs command while a timer answers the dialog on top: answer acts on it (text is a message
        /// box's text, else null); a message box it leaves unanswered is closed. Modeless dialogs are
        /// waited for too. After 20 s every dialog is closed and the test fails. Gives the message
        /// box texts.
        /// </summary>
        protected static List<string> Run(Action command, Action<Form, string> answer = null)
        {
            var texts = new List<string>();
            var busy = new HashSet<Form>();
            DateTime end = DateTime.Now.AddSeconds(20);
            Exception failed = null;
            Func<Form[]> shown = () => System.Windows.Forms.Application.OpenForms.Cast<Form>().Where(f => f.Visible).ToArray();
            using (var timer = new System.Windows.Forms.Timer { Interval = 50 })
            {
                timer.Tick += (s, e) =>
                {
                    Form top = shown().LastOrDefault();
                    if (DateTime.Now > end)
                    {
                        failed = failed ?? new TimeoutException("Dialog left open: " + top);
                        Array.ForEach(shown(), f => f.Close());
                    }
                    // Answered from the message loop, not inside Tick, so the timer answers the
                    // dialogs the answer opens; a dialog being answered is left alone meanwhile.
                    if (top == null || !busy.Add(top)) return;
                    top.BeginInvoke((Action)(() =>
                    {
                        try
                        {
                            string text = top.GetType().Name == "MessageBoxForm" ? (string)top.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(top) : null;
                            if (text != null) texts.Add(text);
                            answer?.Invoke(top, text);
                            if (text != null && top.DialogResult == DialogResult.None) top.Close();
                        }
                        catch (Exception ex)
                        {
                            failed = failed ?? ex;
                            top.Close();
                        }
                        finally
                        {
                            busy.Remove(top);
                        }
                    }));
                };
                timer.Start();
                try
                {
                    command();
                    while (shown().Length > 0 && DateTime.Now < end.AddSeconds(1))
                    {
                        System.Windows.Forms.Application.DoEvents();
                        Thread.Sleep(20);
                    }
                }
                finally
                {
                    Array.ForEach(shown(), f => f.Close());
                }
            }
            if (failed != null) throw new Xunit.Sdk.XunitException("While answering dialogs: " + failed);
            return texts;
        }
        #endregion
    }
}
