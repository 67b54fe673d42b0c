// STAND-IN, not the real document vault product: the client API types the plug-in reads,
// backed by DocumentService (a vault kept in a folder on this machine).
using System;
using System.IO;
using System.Linq;
using Autodesk.Connectivity.WebServices;

namespace Autodesk.Connectivity.WebServices
{
    public class Entity { public long Id { get; set; } }

    /// <summary>One version of a file, as the server keeps it.</summary>
    public class File : Entity
    {
        public long MasterId { get; set; }
        public string Name { get; set; }
        public int VerNum { get; set; }
        public string Comment { get; set; }
        public DateTime CkInDate { get; set; }
        public string CreateUserName { get; set; }
        public string FileRevLabel { get; set; }
        public string StateName { get; set; }
        public string CategoryName { get; set; }
        public int Cksum { get; set; }
        public bool CheckedOut { get; set; }
        public bool Locked { get; set; }
        public long FolderId { get; set; }
        public string CkOutUserName { get; set; }
        public string CkOutMachine { get; set; }
    }
}

namespace Autodesk.DataManagement.Client.Framework.Vault.Forms
{
    /// <summary>Nothing to set up in the stand-in.</summary>
    public static class Library { public static void Initialize() { } }
}

namespace Autodesk.DataManagement.Client.Framework.Vault.Currency.Entities
{
    using File = Autodesk.Connectivity.WebServices.File;

    public class Folder
    {
        public Folder(long id, string fullName) { Id = id; FullName = fullName; }
        public long Id { get; }
        /// <summary>Vault path such as "$" or "$/Designs".</summary>
        public string FullName { get; }
        public string EntityName { get { return FullName.Split('/').Last(); } }
        public override string ToString() { return FullName; }
    }

    public class FileRevisionInfo
    {
        public FileRevisionInfo(string label, bool isTip) { RevisionLabel = label ?? ""; IsTipVersionOfCurrentRevision = isTip; }
        public string RevisionLabel { get; }
        public bool IsNullRevision { get { return RevisionLabel == ""; } }
        public bool IsTipVersionOfCurrentRevision { get; }
    }

    /// <summary>A snapshot of one file version together with its file's check-out state.</summary>
    public class FileIteration
    {
        public FileIteration(Connections.Connection conn, File file)
        {
            File tip = conn.DocumentService.GetLatestFile(file.MasterId);
            EntityName = file.Name; EntityIterationId = file.Id; EntityMasterId = file.MasterId;
            VersionNumber = file.VerNum; Comment = file.Comment; CheckInDate = file.CkInDate;
            IsCheckedOut = tip.CheckedOut; CheckedOutUserName = tip.CkOutUserName; CheckedOutMachine = tip.CkOutMachine;
            IsLocked = file.Locked; IsLatestVersion = tip.Id == file.Id; Checksum = file.Cksum;
            CategoryName = file.CategoryName; StateName = file.StateName;
            RevisionInfo = new FileRevisionInfo(file.FileRevLabel, tip.Id == file.Id);
            Parent = new Folder(file.FolderId, conn.DocumentService.GetFolderPath(file.FolderId));
        }
        public string EntityName { get; }
        public long EntityIterationId { get; }
        public long EntityMasterId { get; }
        public int VersionNumber { get; }
        public string Comment { get; }
        public DateTime CheckInDate { get; }
        public bool IsCheckedOut { get; }
        public string CheckedOutUserName { get; }
        public string CheckedOutMachine { get; }
        public bool IsLocked { get; }
        public bool IsLatestVersion { get; }
        public int Checksum { get; }
        public string CategoryName { get; }
        public string StateName { get; }
        public FileRevisionInfo RevisionInfo { get; }
        public Folder Parent { get; }
    }
}

namespace Autodesk.DataManagement.Client.Framework.Vault.Currency.Connections
{
    /// <summary>A session on one vault: the server is a folder (absolute or relative to the current folder), the vault a subfolder of it.</summary>
    public class Connection
    {
        public Connection(string server, string vault, string userName)
        {
            string serverDir = string.IsNullOrWhiteSpace(server) ? "" : Path.GetFullPath(server.Trim());
            if (serverDir == "" || !Directory.Exists(serverDir))
                throw new InvalidOperationException("The vault server '" + server + "' was not found.");
            string vaultDir = string.IsNullOrWhiteSpace(vault) ? "" : Path.Combine(serverDir, vault.Trim());
            if (vaultDir == "" || !Directory.Exists(vaultDir))
                throw new InvalidOperationException("The vault '" + vault + "' was not found on the server '" + server + "'.");
            Server = server; Vault = vault; UserName = userName;
            DocumentService = new DocumentService(vaultDir);
            FolderManager = new FolderManager();
        }
        public string Server { get; }
        public string Vault { get; }
        public string UserName { get; }
        public FolderManager FolderManager { get; }
        public DocumentService DocumentService { get; }
    }

    public class FolderManager
    {
        public Autodesk.DataManagement.Client.Framework.Vault.Currency.Entities.Folder RootFolder { get; } = new Entities.Folder(1, "$");
    }
}
