// STAND-IN, not the real document vault product: the vault server side, kept in the vault's
// folder. VaultSettings.xml is written by the administrator; Store.xml (folders, file versions,
// check-outs, local copies) and Contents/<version id> (the bytes of each version) are kept here.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using System.Xml.Serialization;

namespace Autodesk.Connectivity.WebServices
{
    /// <summary>A category: its states (the first is a new file's), the states that lock, and its revision labels (none: null revision).</summary>
    public class VaultCategory
    {
        public string Name;
        public List<string> States, LockingStates, Revisions;
    }

    /// <summary>The administrator's settings file of a vault.</summary>
    public class VaultSettings
    {
        public string WorkingFolder, NewFileCategory;
        public List<string> RevisionTableColumns;
        public List<VaultCategory> Categories;

        public static VaultSettings Load(string vaultDir)
        {
            string path = Path.Combine(vaultDir, "VaultSettings.xml");
            if (!System.IO.File.Exists(path))
                throw new InvalidOperationException("The vault has no settings file: " + path);
            XElement root = XDocument.Load(path).Root;
            Func<XElement, string, List<string>> list = (e, a) => ((string)e.Attribute(a) ?? "").Split(',').Select(s => s.Trim()).Where(s => s != "").ToList();
            VaultSettings vs = new VaultSettings
            {
                WorkingFolder = Path.GetFullPath(Path.Combine(vaultDir, (string)root.Attribute("WorkingFolder") ?? "")),
                RevisionTableColumns = list(root, "RevisionTableColumns"),
                Categories = root.Elements("Category").Select(e => new VaultCategory { Name = (string)e.Attribute("Name"), States = list(e, "States"), LockingStates = list(e, "LockingStates"), Revisions = list(e, "Revisions") }).ToList()
            };
            vs.NewFileCategory = (string)root.Attribute("NewFileCategory") ?? vs.Categories.Select(c => c.Name).FirstOrDefault();
            return vs;
        }

        public VaultCategory GetCategory(string name)
        {
            VaultCategory cat = Categories.FirstOrDefault(c => c.Name == name);
            if (cat == null || cat.States.Count == 0)
                throw new InvalidOperationException("The category '" + name + "' is not set up in this vault.");
            return cat;
        }
    }

    /// <summary>What Store.xml holds. A folder's id is its index in Folders plus one ("$" is 1).</summary>
    public class VaultStore
    {
        public long NextId = 1;
        public List<string> Folders = new List<string>();
        public List<File> Files = new List<File>();
        /// <summary>"version id|local path": the version last written to each local path.</summary>
        public List<string> LocalCopies = new List<string>();
    }

    /// <summary>The vault's file operations. Each call reads the store afresh and writes back what it changes.</summary>
    public class DocumentService
    {
        private readonly string dir;
        private static readonly XmlSerializer serializer = new XmlSerializer(typeof(VaultStore));

        public DocumentService(string vaultDir)
        {
            dir = vaultDir;
            Settings = VaultSettings.Load(vaultDir);
        }

        public VaultSettings Settings { get; }

        #region Store
        private string StorePath { get { return Path.Combine(dir, "Store.xml"); } }
        private string ContentPath(long id) { return Path.Combine(dir, "Contents", id.ToString()); }

        private VaultStore Load()
        {
            VaultStore store = new VaultStore { Folders = { "$" } };
            if (!System.IO.File.Exists(StorePath)) return store;
            using (FileStream fs = System.IO.File.OpenRead(StorePath)) return (VaultStore)serializer.Deserialize(fs);
        }

        private T Edit<T>(Func<VaultStore, T> change)
        {
            VaultStore store = Load();
            T result = change(store);
            using (FileStream fs = System.IO.File.Create(StorePath)) serializer.Serialize(fs, store);
            return result;
        }

        private static File Tip(VaultStore s, long masterId)
        {
            File tip = s.Files.Where(f => f.MasterId == masterId).OrderBy(f => f.VerNum).LastOrDefault();
            if (tip == null) throw new InvalidOperationException("The file is not in the vault.");
            return tip;
        }

        /// <summary>Stores a new version after the tip: same file, category, state and revision unless changed.</summary>
        private File NewVersion(VaultStore s, File tip, byte[] data, string comment, string user)
        {
            File f = new File
            {
                Id = s.NextId++, MasterId = tip.MasterId, FolderId = tip.FolderId, Name = tip.Name, VerNum = tip.VerNum + 1,
                Comment = comment ?? "", CkInDate = DateTime.Now, CreateUserName = user, CategoryName = tip.CategoryName,
                StateName = tip.StateName, FileRevLabel = tip.FileRevLabel, Locked = tip.Locked, Cksum = Crc32(data)
            };
            if (f.MasterId == 0) f.MasterId = f.Id;
            Directory.CreateDirectory(Path.GetDirectoryName(ContentPath(f.Id)));
            System.IO.File.WriteAllBytes(ContentPath(f.Id), data);
            s.Files.Add(f);
            return f;
        }

        private static void Require(bool ok, string message) { if (!ok) throw new InvalidOperationException(message); }
        #endregion

        #region Folders
        public List<string> GetFolderPaths() { return Load().Folders; }

        public string GetFolderPath(long folderId) { return Load().Folders[(int)folderId - 1]; }
        #endregion

        #region Files
        public static int Crc32(byte[] data) { return BitConverter.ToInt32(System.IO.Hashing.Crc32.Hash(data), 0); }

        public File GetFile(long fileId) { return Load().Files.FirstOrDefault(f => f.Id == fileId); }

        /// <summary>Every version of the file, oldest first.</summary>
        public List<File> GetFileVersions(long masterId) { return Load().Files.Where(f => f.MasterId == masterId).OrderBy(f => f.VerNum).ToList(); }

        public File GetLatestFile(long masterId) { return Tip(Load(), masterId); }

        /// <summary>The tip of each file in a vault folder.</summary>
        public List<File> GetLatestFiles(string folderPath)
        {
            VaultStore s = Load();
            long folderId = s.Folders.IndexOf(folderPath) + 1;
            return s.Files.Where(f => f.FolderId == folderId).GroupBy(f => f.MasterId).Select(g => g.OrderBy(f => f.VerNum).Last()).OrderBy(f => f.Name).ToList();
        }

        /// <summary>The tip of the file of that name in that vault folder, else null.</summary>
        public File FindLatestFile(string folderPath, string name)
        {
            return GetLatestFiles(folderPath).FirstOrDefault(f => string.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase));
        }

        public byte[] DownloadFile(long fileId) { return System.IO.File.ReadAllBytes(ContentPath(fileId)); }

        /// <summary>Adds version 1 of a new file, making the vault folder path where missing; it gets the new-file category.</summary>
        public File AddFile(string folderPath, string name, byte[] data, string comment, string user)
        {
            return Edit(s =>
            {
                Require(FindIn(s, folderPath, name) == null, "'" + name + "' is already in the vault folder " + folderPath + ".");
                string path = "$";
                foreach (string part in folderPath.Split('/').Skip(1).Where(p => p != ""))
                {
                    path += "/" + part;
                    if (!s.Folders.Contains(path)) s.Folders.Add(path);
                }
                VaultCategory cat = Settings.GetCategory(Settings.NewFileCategory);
                File first = new File { FolderId = s.Folders.IndexOf(path) + 1, Name = name, CategoryName = cat.Name, StateName = cat.States[0], FileRevLabel = cat.Revisions.FirstOrDefault() ?? "", Locked = cat.LockingStates.Contains(cat.States[0]) };
                return NewVersion(s, first, data, comment, user);
            });
        }

        private static File FindIn(VaultStore s, string folderPath, string name)
        {
            long folderId = s.Folders.IndexOf(folderPath) + 1;
            return s.Files.FirstOrDefault(f => f.FolderId == folderId && string.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase));
        }

        public File CheckoutFile(long masterId, string user, string machine)
        {
            return Edit(s =>
            {
                File tip = Tip(s, masterId);
                Require(!tip.CheckedOut, "'" + tip.Name + "' is already checked out by " + tip.CkOutUserName + ".");
                Require(!tip.Locked, "'" + tip.Name + "' is locked in the state " + tip.StateName + ".");
                tip.CheckedOut = true; tip.CkOutUserName = user; tip.CkOutMachine = machine;
                return tip;
            });
        }

        /// <summary>Stores data as the next version of a file this user has checked out and ends the check-out.</summary>
        public File CheckinFile(long masterId, byte[] data, string comment, string user)
        {
            return Edit(s =>
            {
                File tip = Tip(s, masterId);
                Require(tip.CheckedOut && tip.CkOutUserName == user, "'" + tip.Name + "' is not checked out to " + user + ".");
                tip.CheckedOut = false; tip.CkOutUserName = null; tip.CkOutMachine = null;
                return NewVersion(s, tip, data, comment, user);
            });
        }

        public File UndoCheckoutFile(long masterId)
        {
            return Edit(s =>
            {
                File tip = Tip(s, masterId);
                Require(tip.CheckedOut, "'" + tip.Name + "' is not checked out.");
                tip.CheckedOut = false; tip.CkOutUserName = null; tip.CkOutMachine = null;
                return tip;
            });
        }
        #endregion

        #region Categories, states and revisions
        /// <summary>Moves the tip into a category: its first state, and its first revision label unless the current one is in its scheme.</summary>
        public File UpdateFileCategory(long masterId, string category)
        {
            VaultCategory cat = Settings.GetCategory(category);
            return Edit(s =>
            {
                File tip = Tip(s, masterId);
                Require(!tip.CheckedOut && !tip.Locked, "'" + tip.Name + "' must be checked in and not locked.");
                tip.CategoryName = cat.Name; tip.StateName = cat.States[0]; tip.Locked = cat.LockingStates.Contains(cat.States[0]);
                if (!cat.Revisions.Contains(tip.FileRevLabel)) tip.FileRevLabel = cat.Revisions.FirstOrDefault() ?? "";
                return tip;
            });
        }

        public File UpdateFileState(long masterId, string state)
        {
            return Edit(s =>
            {
                File tip = Tip(s, masterId);
                VaultCategory cat = Settings.GetCategory(tip.CategoryName);
                Require(!tip.CheckedOut, "'" + tip.Name + "' must be checked in.");
                Require(cat.States.Contains(state), "'" + state + "' is not a state of the category " + cat.Name + ".");
                tip.StateName = state; tip.Locked = cat.LockingStates.Contains(state);
                return tip;
            });
        }

        /// <summary>The label after the file's in its category's scheme; "" when there is none.</summary>
        public string GetNextRevisionLabel(File file)
        {
            List<string> labels = Settings.GetCategory(file.CategoryName).Revisions;
            int i = labels.IndexOf(file.FileRevLabel ?? "");
            return i >= 0 && i + 1 < labels.Count ? labels[i + 1] : "";
        }

        /// <summary>Starts the next revision: a new version with the same contents, the next label and the category's first state. Local copies of the old tip now count as the new one.</summary>
        public File ReviseFile(long masterId, string user)
        {
            return Edit(s =>
            {
                File tip = Tip(s, masterId);
                string next = GetNextRevisionLabel(tip);
                Require(!tip.CheckedOut, "'" + tip.Name + "' must be checked in.");
                Require(next != "", "'" + tip.Name + "' has no next revision in its category's scheme.");
                VaultCategory cat = Settings.GetCategory(tip.CategoryName);
                File f = NewVersion(s, tip, DownloadFile(tip.Id), "", user);
                f.FileRevLabel = next; f.StateName = cat.States[0]; f.Locked = cat.LockingStates.Contains(f.StateName);
                s.LocalCopies = s.LocalCopies.Select(l => l.StartsWith(tip.Id + "|") ? f.Id + l.Substring(l.IndexOf('|')) : l).ToList();
                return f;
            });
        }
        #endregion

        #region Local copies
        /// <summary>The version last written to a local path, 0 when none was.</summary>
        public long GetLocalVersion(string localPath)
        {
            string entry = Load().LocalCopies.FirstOrDefault(l => l.Substring(l.IndexOf('|') + 1) == localPath);
            return entry == null ? 0 : long.Parse(entry.Substring(0, entry.IndexOf('|')));
        }

        public void SetLocalVersion(string localPath, long fileId)
        {
            Edit(s => { s.LocalCopies.RemoveAll(l => l.Substring(l.IndexOf('|') + 1) == localPath); s.LocalCopies.Add(fileId + "|" + localPath); return fileId; });
        }
        #endregion
    }
}
