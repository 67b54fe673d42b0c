// Stand-in for the CAD host program (not the real product): registers itself as the installed
// English CAD, the way a real installation leaves the registry and the folders; without an
// argument it loads the registered plug-ins and reads typed commands from standard input.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Runtime;
using Autodesk.Windows;
using Microsoft.Win32;
using AcApp = Autodesk.AutoCAD.ApplicationServices.Application;

namespace HyDrawCADHost
{
    /// <summary>
    /// Given the argument "register", writes the uninstall entry with install location and language
    /// 1033, the applications key, a bin folder, and the support folder with a main menu file if
    /// none exists, then exits. Otherwise it opens a new drawing and loads each assembly named by a
    /// LOADER value. It loads listed and neighbouring partial menus into the ribbon, initializes
    /// extension applications and maps CommandMethod names to methods. A background thread feeds
    /// standard input to the loop, which raises Idle only while no SendStringToExecute lines wait
    /// and runs those lines first. It stops on QUIT or end of input, then terminates each
    /// initialized application.
    /// </summary>
    public static class Host
    {
        // The same keys as RegFunctions in 001_TelnoRex.
        public const string EnglishInstallationpath = @"SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\{DF9C639D-B1BD-48BC-8997-5F9891BE9A76}";
        public const string vaultAdrs_EN = @"SOFTWARE\VEST\HyDraw\R2026\HyDraw-9101:409\Applications";
        public const string SupportAdrs_EN = @"\VEST\HyDraw CAD 2026\R2026\enu\Support\";
        public const string MainMenuName = "HyDrawCAD";

        /// <summary>Command lines queued by Document.SendStringToExecute, run before the next typed line.</summary>
        internal static readonly Queue<string> Pending = new Queue<string>();

        private static readonly BlockingCollection<string> typed = new BlockingCollection<string>();
        private static readonly Dictionary<string, MethodInfo> commands = new Dictionary<string, MethodInfo>(StringComparer.OrdinalIgnoreCase);
        private static readonly Dictionary<Type, object> instances = new Dictionary<Type, object>();

        public static string BaseFolder
        {
            get { return AppDomain.CurrentDomain.BaseDirectory; }
        }

        public static string SupportFolder
        {
            get { return (Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + SupportAdrs_EN).Replace('\\', Path.DirectorySeparatorChar); }
        }

        public static string MainMenuFile
        {
            get { return SupportFolder + MainMenuName + ".cuix"; }
        }

        [STAThread]
        public static int Main(string[] args)
        {
            if (args.Length > 0 && args[0].Equals("register", StringComparison.OrdinalIgnoreCase))
            {
                Register();
                Console.WriteLine("Registered " + BaseFolder + " as HyDraw CAD 2026 (English).");
                return 0;
            }
            Run();
            return 0;
        }

        /// <summary>
        /// Writes what a real installation leaves: the uninstall entry with InstallLocation and
        /// Language 1033, the Applications key, the HyDraw Bin folder and the support folder with
        /// the main menu file.
        /// </summary>
        public static void Register()
        {
            using (RegistryKey uninstall = Registry.LocalMachine.CreateSubKey(EnglishInstallationpath))
            {
                uninstall.SetValue("InstallLocation", BaseFolder.TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar);
                uninstall.SetValue("Language", 1033, RegistryValueKind.DWord);
            }
            Registry.LocalMachine.CreateSubKey(vaultAdrs_EN).Close();
            Directory.CreateDirectory(Path.Combine(BaseFolder, "HyDraw Bin"));
            Directory.CreateDirectory(SupportFolder);
            string mainMenu = Path.Combine(SupportFolder, MainMenuName + ".cuix");
            if (!File.Exists(mainMenu))
                File.WriteAllText(mainMenu, "<CustomizationSection Name=\"" + MainMenuName + "\" />" + Environment.NewLine);
        }

        #region Session

        /// <summary>
        /// Starts with a new drawing, loads the registered plug-ins and the ribbon, initializes
        /// the plug-ins, then runs typed command lines until QUIT or the end of input.
        /// </summary>
        private static void Run()
        {
            AcApp.DocumentManager.New();
            List<Assembly> plugins = LoadPlugins();
            // The partial menus the main menu lists, and those lying beside it in the support folder.
            IEnumerable<string> besideMainMenu = Directory.Exists(SupportFolder) ? Directory.GetFiles(SupportFolder, "*.cuix").Where(f => f != MainMenuFile) : new string[0];
            foreach (string partialMenu in new Autodesk.AutoCAD.Customization.CustomizationSection(MainMenuFile, false).PartialCuiFiles.Concat(besideMainMenu).Where(File.Exists).Distinct())
                ComponentManager.Ribbon.Load(partialMenu);
            List<IExtensionApplication> applications = plugins.Select(Initialize).Where(a => a != null).ToList();
            foreach (Assembly plugin in plugins) CollectCommands(plugin);
            Console.WriteLine("Commands: " + string.Join(", ", commands.Keys) + (commands.Count > 0 ? ", " : "") + "OPEN <path> [READONLY], NEW, SAVE, QSAVE, SAVEAS <path>, LINE <text>, ERASE, CUILOAD <path>, RIBBON, QUIT");

            Thread reader = new Thread(() =>
            {
                string read;
                while ((read = Console.ReadLine()) != null) typed.Add(read);
                typed.CompleteAdding();
            });
            reader.IsBackground = true;
            reader.Start();

            while (true)
            {
                if (Pending.Count == 0) Autodesk.AutoCAD.ApplicationServices.Core.Application.RaiseIdle();
                Console.Write("Command: ");
                bool queued = Pending.Count > 0;
                string line = queued ? Pending.Dequeue() : ReadTyped();
                if (line == null) break;
                if (queued || Console.IsInputRedirected) Console.WriteLine(line);
                if (line.Trim().Equals("QUIT", StringComparison.OrdinalIgnoreCase)) break;
                if (line.Trim().Length > 0) Execute(line.Trim());
            }
            Console.WriteLine();
            foreach (IExtensionApplication application in applications)
            {
                try { application.Terminate(); } catch { }
            }
        }

        /// <summary>
        /// Waits for the next typed line, keeping open windows responsive; null at end of input.
        /// </summary>
        private static string ReadTyped()
        {
            string line;
            while (!typed.TryTake(out line, 50))
            {
                if (typed.IsCompleted) return null;
                if (System.Windows.Forms.Application.OpenForms.Count > 0) System.Windows.Forms.Application.DoEvents();
            }
            return line;
        }

        /// <summary>
        /// Loads the assembly of each application registered under vaultAdrs_EN (its LOADER).
        /// </summary>
        private static List<Assembly> LoadPlugins()
        {
            List<Assembly> plugins = new List<Assembly>();
            using (RegistryKey applications = Registry.LocalMachine.OpenSubKey(vaultAdrs_EN))
            {
                foreach (string name in applications == null ? new string[0] : applications.GetSubKeyNames())
                {
                    string loader = null;
                    try
                    {
                        using (RegistryKey application = applications.OpenSubKey(name))
                            loader = Convert.ToString(application.GetValue("LOADER")).Replace('\\', Path.DirectorySeparatorChar);
                        if (!File.Exists(loader)) throw new FileNotFoundException("the file does not exist.");
                        plugins.Add(Assembly.LoadFrom(loader));
                        Console.WriteLine("Loaded " + name + ": " + loader);
                    }
                    catch (System.Exception ex)
                    {
                        Console.WriteLine("Cannot load " + name + " (" + loader + "): " + ex.Message);
                    }
                }
            }
            if (plugins.Count == 0) Console.WriteLine("No plug-in loaded.");
            // A plug-in's own dependencies, at whatever version they are asked for, come from its folder.
            AppDomain.CurrentDomain.AssemblyResolve += (sender, e) =>
            {
                string file = plugins.Select(p => Path.Combine(Path.GetDirectoryName(p.Location), new AssemblyName(e.Name).Name + ".dll")).FirstOrDefault(File.Exists);
                return file == null ? null : Assembly.LoadFrom(file);
            };
            return plugins;
        }

        /// <summary>
        /// Creates the assembly's ExtensionApplication class and calls Initialize; a failure is
        /// printed and the host goes on. Returns the application when it initialized.
        /// </summary>
        private static IExtensionApplication Initialize(Assembly plugin)
        {
            ExtensionApplicationAttribute attribute = plugin.GetCustomAttribute<ExtensionApplicationAttribute>();
            if (attribute == null) return null;
            try
            {
                IExtensionApplication application = (IExtensionApplication)Activator.CreateInstance(attribute.Type);
                instances[attribute.Type] = application;
                application.Initialize();
                Console.WriteLine("Initialized " + attribute.Type.FullName + ".");
                return application;
            }
            catch (System.Exception ex)
            {
                ex = Inner(ex);
                Console.WriteLine("Initialize of " + attribute.Type.FullName + " failed: " + ex.GetType().Name + ": " + ex.Message);
                return null;
            }
        }

        /// <summary>
        /// Collects the [CommandMethod]s of the assembly's public classes.
        /// </summary>
        private static void CollectCommands(Assembly plugin)
        {
            foreach (Type type in plugin.GetExportedTypes())
                foreach (MethodInfo method in type.GetMethods(BindingFlags.Public | BindingFlags.Instance | BindingFlags.Static))
                    foreach (CommandMethodAttribute command in method.GetCustomAttributes(typeof(CommandMethodAttribute), false))
                        commands[command.GlobalName] = method;
        }

        #endregion

        #region Commands

        /// <summary>
        /// Runs one command line in the active document: a plug-in command by name or a host
        /// command with its argument. Errors are printed; CommandEnded follows a known command.
        /// </summary>
        private static void Execute(string line)
        {
            string[] parts = line.Split(new[] { ' ' }, 2);
            string name = parts[0].ToUpperInvariant();
            string argument = parts.Length > 1 ? parts[1].Trim().Trim('"') : "";
            Document doc = AcApp.DocumentManager.MdiActiveDocument;
            if (doc != null) doc.CommandInProgress = name;
            bool known = true;
            try
            {
                MethodInfo method;
                if (commands.TryGetValue(name, out method))
                    method.Invoke(method.IsStatic ? null : Instance(method.DeclaringType), null);
                else
                    known = HostCommand(name, argument, doc);
            }
            catch (System.Exception ex)
            {
                ex = Inner(ex);
                Console.WriteLine("; error: " + ex.GetType().Name + ": " + ex.Message);
            }
            if (doc == null) return;
            doc.CommandInProgress = "";
            if (known && AcApp.DocumentManager.Contains(doc)) doc.RaiseCommandEnded(name);
        }

        private static object Instance(Type type)
        {
            object instance;
            if (!instances.TryGetValue(type, out instance)) instances[type] = instance = Activator.CreateInstance(type);
            return instance;
        }

        /// <summary>
        /// The host's own commands; false when the name is none of them.
        /// </summary>
        private static bool HostCommand(string name, string argument, Document doc)
        {
            switch (name)
            {
                case "OPEN":
                    bool readOnly = argument.EndsWith(" READONLY", StringComparison.OrdinalIgnoreCase);
                    if (readOnly) argument = argument.Substring(0, argument.Length - 9).Trim().Trim('"');
                    doc = AcApp.DocumentManager.Open(argument, readOnly);
                    Console.WriteLine("Opened " + doc.Name + (doc.IsReadOnly ? " (read-only)." : "."));
                    return true;
                case "NEW":
                    Console.WriteLine("New drawing " + AcApp.DocumentManager.New().Name + ".");
                    return true;
                case "CUILOAD":
                    AcApp.LoadPartialMenu(argument);
                    Console.WriteLine("Loaded menu " + argument + ".");
                    AcApp.RaiseEndCustomizationMode();
                    return true;
                case "RIBBON":
                    PrintRibbon();
                    return true;
                case "SAVE":
                case "QSAVE":
                case "SAVEAS":
                case "LINE":
                case "ERASE":
                    break;
                default:
                    Console.WriteLine("Unknown command \"" + name + "\".");
                    return false;
            }
            if (doc == null)
            {
                Console.WriteLine("No drawing is open.");
                return true;
            }
            switch (name)
            {
                case "SAVEAS":
                    doc.Database.SaveAs(argument, DwgVersion.Current);
                    Console.WriteLine("Saved " + doc.Name + ".");
                    break;
                case "LINE":
                    doc.Database.Append(new Entity("LINE " + argument));
                    break;
                case "ERASE":
                    if (!doc.Database.EraseLast()) Console.WriteLine("Nothing to erase.");
                    break;
                default:
                    if (doc.Database.Filename == null || doc.IsReadOnly)
                    {
                        Console.WriteLine(doc.Name + (doc.IsReadOnly ? " is read-only" : " has no file") + ": use SAVEAS <path>.");
                        break;
                    }
                    doc.Database.SaveAs(doc.Name, DwgVersion.Current);
                    Console.WriteLine("Saved " + doc.Name + ".");
                    break;
            }
            return true;
        }

        /// <summary>
        /// Prints each ribbon tab, panel and button with its state.
        /// </summary>
        private static void PrintRibbon()
        {
            if (ComponentManager.Ribbon.Tabs.Count == 0) Console.WriteLine("The ribbon has no tabs.");
            foreach (RibbonTab tab in ComponentManager.Ribbon.Tabs)
            {
                Console.WriteLine("Tab " + tab.Id + " \"" + tab.Text + "\"" + (tab.IsActive ? " (active)" : ""));
                foreach (RibbonPanel panel in tab.Panels)
                {
                    Console.WriteLine("  Panel " + panel.Id + " \"" + panel.Text + "\" " + (panel.IsVisible ? "visible" : "hidden"));
                    foreach (RibbonButton button in panel.Buttons)
                        Console.WriteLine("    " + button.Id + " \"" + button.Text + "\" runs " + button.Command + ": " + (button.IsEnabled ? "enabled" : "disabled"));
                }
            }
        }

        private static System.Exception Inner(System.Exception ex)
        {
            return ex is TargetInvocationException && ex.InnerException != null ? ex.InnerException : ex;
        }

        #endregion
    }
}
