using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Principal;
using Autodesk.Connectivity.WebServices;
using Autodesk.DataManagement.Client.Framework.Vault.Currency.Connections;
using Autodesk.DataManagement.Client.Framework.Vault.Currency.Entities;
using File = Autodesk.Connectivity.WebServices.File;

namespace VaultAPI_Interface
{
    /// <summary>
    /// The add-in's single door to the vault: connections, file lookups by local path and the
    /// file operations the commands and forms run.
    /// </summary>
    public static class AutodeskVault
    {
        /// <summary>
        /// Connections opened by Login and not yet logged out.
        /// </summary>
        private static readonly List<Connection> connections = new List<Connection>();

        #region Connections
        /// <summary>Opens a connection and keeps it for GetExistingConnection; throws with the reason when the server or vault is missing.</summary>
        public static Connection Login(string server, string vault, string user, string password, bool windowsauth)
        {
            // With Windows authentication the session belongs to the current account, as
            // GetEstablishedConnection expects.
            Connection conn = new Connection(server, vault, windowsauth ? WindowsIdentity.GetCurrent().Name : user);
            connections.Add(conn);
            return conn;
        }

        /// <summary>An open connection that matches, else null; opens none.</summary>
        public static Connection GetExistingConnection(string server, string vault, string user, string password, bool windowsauth)
        {
            return connections.LastOrDefault(c => c.Server == server && c.Vault == vault && string.Equals(c.UserName, user, StringComparison.OrdinalIgnoreCase));
        }

        public static void Logout(Connection conn)
        {
            connections.Remove(conn);
        }

        public static void CloseAllConnections()
        {
            connections.Clear();
        }
        #endregion

        #region Folders
        /// <summary>The local folder of a vault folder path ("$" is the working folder itself), ending with a separator.</summary>
        public static string GetLocalWorkingFolder(Connection conn, string vaultFolderPath)
        {
            string local = Path.Combine(new[] { conn.DocumentService.Settings.WorkingFolder }.Concat(vaultFolderPath.Split('/').Skip(1)).ToArray());
            return local.TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
        }

        /// <summary>Every vault folder under folderId (1 is the root "$"): key = folder path such as "$/Designs/A", value = its parent's path ("" for the root).</summary>
        public static Dictionary<string, string> AddFolderInDictionaryforopen(long folderId, Connection conn)
        {
            string top = conn.DocumentService.GetFolderPath(folderId);
            return conn.DocumentService.GetFolderPaths().Where(p => p == top || p.StartsWith(top + "/"))
                .ToDictionary(p => p, p => p == "$" ? "" : p.Substring(0, p.LastIndexOf('/')));
        }

        /// <summary>The latest iteration of each file in a vault folder.</summary>
        public static List<FileIteration> GetFilesInFolder(Connection conn, string vaultFolderPath)
        {
            return conn.DocumentService.GetLatestFiles(vaultFolderPath).Select(f => new FileIteration(conn, f)).ToList();
        }
        #endregion

        #region Files
        /// <summary>The iteration the local copy came from, found by mapping localFolder under the working folder to a vault folder; null when not in the vault.</summary>
        public static FileIteration getFileIteration(string localFolder, string fileName, Connection conn)
        {
            if (conn == null || string.IsNullOrWhiteSpace(localFolder) || string.IsNullOrWhiteSpace(fileName))
                return null;
            string working = conn.DocumentService.Settings.WorkingFolder.TrimEnd(Path.DirectorySeparatorChar);
            string folder = Path.GetFullPath(localFolder).TrimEnd(Path.DirectorySeparatorChar);
            if (!(folder + Path.DirectorySeparatorChar).StartsWith(working + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase))
                return null;
            // "<working>/A/B" is the vault folder "$/A/B".
            string vaultFolder = "$" + folder.Substring(working.Length).Replace(Path.DirectorySeparatorChar, '/');
            File tip = conn.DocumentService.FindLatestFile(vaultFolder, fileName);
            if (tip == null)
                return null;
            // The version last written to this path, when it is one of this file's; else the tip.
            File local = conn.DocumentService.GetFile(conn.DocumentService.GetLocalVersion(Path.Combine(folder, fileName)));
            return new FileIteration(conn, local != null && local.MasterId == tip.MasterId ? local : tip);
        }

        /// <summary>The local path of a vault file under the working folder.</summary>
        public static string GetLocalPath(Connection conn, FileIteration iteration)
        {
            return GetLocalWorkingFolder(conn, iteration.Parent.FullName) + iteration.EntityName;
        }

        public static int getFileVersionCount(Connection conn, long masterId)
        {
            return conn.DocumentService.GetFileVersions(masterId).Count;
        }

        /// <summary>The newest iteration of the file's current revision; null when the file is gone.</summary>
        public static FileIteration GetlatestFileIterationOfCurrentOpenRevision(Connection conn, FileIteration iteration)
        {
            // The current revision is the one of the iteration that is open.
            File newest = conn.DocumentService.GetFileVersions(iteration.EntityMasterId).LastOrDefault(f => f.FileRevLabel == iteration.RevisionInfo.RevisionLabel);
            return newest == null ? null : new FileIteration(conn, newest);
        }

        /// <summary>Adds a new file from localFilePath into vaultFolderPath as version 1; the local copy turns read-only.</summary>
        public static FileIteration AddFile(Connection conn, string vaultFolderPath, string localFilePath, string comment)
        {
            File file = conn.DocumentService.AddFile(vaultFolderPath, Path.GetFileName(localFilePath), System.IO.File.ReadAllBytes(localFilePath), comment, conn.UserName);
            return Written(conn, file, localFilePath);
        }

        /// <summary>Checks in localFilePath as a new version of a file checked out by this user; the local copy turns read-only.</summary>
        public static FileIteration CheckInFile(Connection conn, FileIteration iteration, string localFilePath, string comment)
        {
            File file = conn.DocumentService.CheckinFile(iteration.EntityMasterId, System.IO.File.ReadAllBytes(localFilePath), comment, conn.UserName);
            return Written(conn, file, localFilePath);
        }

        public static void checkoutfiles(Connection conn, FileIteration iteration, string comment)
        {
            conn.DocumentService.CheckoutFile(iteration.EntityMasterId, conn.UserName, Environment.MachineName);
            string local = GetLocalPath(conn, iteration);
            if (System.IO.File.Exists(local))
                System.IO.File.SetAttributes(local, FileAttributes.Normal);
        }

        public static void checkoutanddownloadfiles(Connection conn, FileIteration iteration, string comment)
        {
            File tip = conn.DocumentService.CheckoutFile(iteration.EntityMasterId, conn.UserName, Environment.MachineName);
            Downloadfiles(conn, new FileIteration(conn, tip));
        }

        /// <summary>Releases the check-out; with downloadFile true the vault copy also replaces the local file (read-only). Returns the file record.</summary>
        public static File UndoCheckOut(Connection conn, FileIteration iteration, bool downloadFile)
        {
            File tip = conn.DocumentService.UndoCheckoutFile(iteration.EntityMasterId);
            if (downloadFile)
                Downloadfiles(conn, new FileIteration(conn, tip));
            return tip;
        }

        /// <summary>Writes that iteration to its local path (read-only unless checked out here).</summary>
        public static void Downloadfiles(Connection conn, FileIteration iteration)
        {
            DownloadFileTo(conn, iteration, GetLocalPath(conn, iteration));
        }

        /// <summary>Writes that iteration to the given path.</summary>
        public static void DownloadFileTo(Connection conn, FileIteration iteration, string localPath)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(localPath));
            if (System.IO.File.Exists(localPath))
                System.IO.File.SetAttributes(localPath, FileAttributes.Normal);
            System.IO.File.WriteAllBytes(localPath, conn.DocumentService.DownloadFile(iteration.EntityIterationId));
            Written(conn, conn.DocumentService.GetFile(iteration.EntityIterationId), localPath);
        }

        /// <summary>
        /// Records which version the local file now holds and makes it read-only unless the file
        /// is checked out on this machine.
        /// </summary>
        private static FileIteration Written(Connection conn, File file, string localPath)
        {
            localPath = Path.GetFullPath(localPath);
            conn.DocumentService.SetLocalVersion(localPath, file.Id);
            FileIteration written = new FileIteration(conn, file);
            System.IO.File.SetAttributes(localPath, written.CheckedOutMachine == Environment.MachineName ? FileAttributes.Normal : FileAttributes.ReadOnly);
            return written;
        }
        #endregion

        #region Categories, states and revisions
        public static List<string> GetCategories(Connection conn)
        {
            return conn.DocumentService.Settings.Categories.Select(c => c.Name).ToList();
        }

        public static FileIteration UpdateFileCategory(Connection conn, FileIteration iteration, string category)
        {
            return new FileIteration(conn, conn.DocumentService.UpdateFileCategory(iteration.EntityMasterId, category));
        }

        /// <summary>The states of the file's category.</summary>
        public static List<string> GetStates(Connection conn, FileIteration iteration)
        {
            if (iteration == null)
                return conn.DocumentService.Settings.Categories.SelectMany(c => c.States).Distinct().ToList();
            return conn.DocumentService.Settings.GetCategory(iteration.CategoryName).States.ToList();
        }

        public static FileIteration UpdateFileState(Connection conn, FileIteration iteration, string state)
        {
            return new FileIteration(conn, conn.DocumentService.UpdateFileState(iteration.EntityMasterId, state));
        }

        /// <summary>The label the next revision gets in the file category's revision scheme ("" when none).</summary>
        public static string GetNextRevisionLabel(Connection conn, FileIteration iteration)
        {
            return conn.DocumentService.GetNextRevisionLabel(conn.DocumentService.GetFile(iteration.EntityIterationId));
        }

        public static FileIteration ReviseFile(Connection conn, FileIteration iteration)
        {
            return new FileIteration(conn, conn.DocumentService.ReviseFile(iteration.EntityMasterId, conn.UserName));
        }

        /// <summary>The newest iteration of each revision of the file, newest revision first.</summary>
        public static List<FileIteration> GetRevisions(Connection conn, FileIteration iteration)
        {
            return conn.DocumentService.GetFileVersions(iteration.EntityMasterId).GroupBy(f => f.FileRevLabel)
                .Select(g => g.Last()).OrderByDescending(f => f.VerNum).Select(f => new FileIteration(conn, f)).ToList();
        }

        /// <summary>Every version of the file as file records, oldest first.</summary>
        public static List<File> GetAllFileVersions(Connection conn, long masterId)
        {
            return conn.DocumentService.GetFileVersions(masterId);
        }

        /// <summary>The revision table's columns set up in the vault (Revision, Version, Comment, Date, User, State); empty when none.</summary>
        public static List<string> GetRevisionTableColumns(Connection conn)
        {
            return conn.DocumentService.Settings.RevisionTableColumns.ToList();
        }
        #endregion
    }
}
