// Stand-in for the CAD host program (not the real product): registers itself as the installed
// English CAD, the way a real installation leaves the registry and the folders.
using System;
using System.IO;
using Microsoft.Win32;

namespace HyDrawCADHost
{
    public static class Host
    {
        // The same keys as RegFunctions in 001_TelnoRex.
        public const string EnglishInstallationpath = @"SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\{DF9C639D-B1BD-48BC-8997-5F9891BE9A76}";
        public const string vaultAdrs_EN = @"SOFTWARE\VEST\HyDraw\R2026\HyDraw-9101:409\Applications";
        public const string SupportAdrs_EN = @"\VEST\HyDraw CAD 2026\R2026\enu\Support\";
        public const string MainMenuName = "HyDrawCAD";

        public static string BaseFolder
        {
            get { return AppDomain.CurrentDomain.BaseDirectory; }
        }

        public static string SupportFolder
        {
            get { return Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + SupportAdrs_EN; }
        }

        public static int Main(string[] args)
        {
            if (args.Length > 0 && args[0].Equals("register", StringComparison.OrdinalIgnoreCase))
            {
                Register();
                Console.WriteLine("Registered " + BaseFolder + " as HyDraw CAD 2026 (English).");
                return 0;
            }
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
    }
}
