/*
 * Runs the register step, the installer and the host as separate Mono processes, then checks the
 * host's printed output for the loaded plug-in and its ribbon command. The field initializers
 * record both machine registry entries before the test changes them. Dispose deletes the keys the
 * run created, writes the recorded values back and removes the private HOME folder.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Microsoft.Win32;
using Xunit;

/// <summary>
/// The parts as a user joins them: the CAD stand-in registered, the installer run, the host started.
/// </summary>
public class JoinTests : IDisposable
{
    const string Uninstall = @"SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\{DF9C639D-B1BD-48BC-8997-5F9891BE9A76}";
    const string VaultKey = @"SOFTWARE\VEST\HyDraw\R2026\HyDraw-9101:409\Applications\HyDraw Vault";
    /// <summary>
    /// Walks up from the test's base folder to the one holding the solution file; program paths
    /// given to Run are relative to it.
    /// </summary>
    readonly string root = FindRoot(AppDomain.CurrentDomain.BaseDirectory);
    readonly string home = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
    /// <summary>
    /// xUnit builds a new instance for each test, so this value is read before the test runs. It is
    /// null when the key or value is missing, and then Dispose writes nothing back.
    /// </summary>
    readonly object location = Registry.LocalMachine.OpenSubKey(Uninstall)?.GetValue("InstallLocation");
    readonly object loader = Registry.LocalMachine.OpenSubKey(VaultKey)?.GetValue("LOADER");
    /// <summary>
    /// Taken before registering and installing, so only keys this run creates are deleted. Example:
    /// if the last two levels of the vault key are missing, only the higher of the two is listed.
    /// </summary>
    readonly string[] made = new[] { Uninstall, VaultKey }.Select(HighestAbsent).Where(key => key != null).ToArray();

    /// <summary>The highest absent key on the way to key, which registering and installing make; null when key exists.</summary>
    static string HighestAbsent(string key)
    {
        if (Registry.LocalMachine.OpenSubKey(key) != null) return null;
        // With no backslash, LastIndexOf gives -1, which is clamped to 0, so parent is empty and
        // the key itself is returned.
        string parent = key.Remove(Math.Max(key.LastIndexOf('\\'), 0));
        return parent != "" && Registry.LocalMachine.OpenSubKey(parent) == null ? HighestAbsent(parent) : key;
    }

    static string FindRoot(string folder)
    {
        return File.Exists(Path.Combine(folder, "HyDrawVaultInterface.sln")) ? folder : FindRoot(Path.GetDirectoryName(folder.TrimEnd(Path.DirectorySeparatorChar)));
    }

    /// <summary>Runs a program of the build under Mono with this test's home; returns what it printed.</summary>
    string Run(string program, string arguments, string input = "")
    {
        ProcessStartInfo start = new ProcessStartInfo("mono", "\"" + Path.Combine(root, program) + "\" " + arguments)
        {
            UseShellExecute = false, RedirectStandardInput = true, RedirectStandardOutput = true
        };
        // A fresh HOME keeps the per-user files the programs write out of the real home folder.
        start.EnvironmentVariables["HOME"] = home;
        start.EnvironmentVariables["MONO_IOMAP"] = "all";
        using (Process process = Process.Start(start))
        {
            // Closing input after writing gives the program end-of-input. Reading all output
            // before waiting keeps a full pipe from blocking the child.
            process.StandardInput.Write(input);
            process.StandardInput.Close();
            string output = process.StandardOutput.ReadToEnd();
            Assert.True(process.WaitForExit(60000));
            return output;
        }
    }

    [Fact]
    public void InstalledPlugInLoadsInTheHost()
    {
        string host = Path.Combine("stubs", "AutoCAD", "bin", "Debug", "net48", "HyDrawCAD.exe");
        Run(host, "register");
        Run(Path.Combine("001_TelnoRex", "src", "bin", "Debug", "net48", "TelnoRex.exe"), "silent");

        // The host reads one command per line; QUIT lets it exit, so ReadToEnd can return.
        string output = Run(host, "", "RIBBON\nQUIT\n");

        Assert.Contains("Loaded hydraw vault: " + Path.Combine(root, "stubs", "AutoCAD", "bin", "Debug", "net48", "HyDraw Bin", "VaultCommands.dll"), output);
        Assert.Contains("ID_VAULTCHECKIN \"Check In\" runs VaultCheckIn", output);
        Assert.True(File.Exists(Path.Combine(root, "stubs", "AutoCAD", "bin", "Debug", "net48", "HyDraw Bin", "VaultVersion.xml")));
    }

    public void Dispose()
    {
        foreach (string key in made) Registry.LocalMachine.DeleteSubKeyTree(key, false);
        if (location != null) Registry.LocalMachine.CreateSubKey(Uninstall).SetValue("InstallLocation", location);
        if (loader != null) Registry.LocalMachine.CreateSubKey(VaultKey).SetValue("LOADER", loader);
        Directory.Delete(home, true);
    }
}
