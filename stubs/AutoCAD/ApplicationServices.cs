// Stand-in for the CAD host's application API (not the real product): the open documents, system
// variables, modal dialogs, partial menus and the events a plug-in listens to.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Autodesk.AutoCAD.Customization;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.Windows;
using HyDrawCADHost;

namespace Autodesk.AutoCAD.ApplicationServices.Core
{
    /// <summary>
    /// The host application: documents, system variables, main window and the Idle event.
    /// </summary>
    public static class Application
    {
        private static readonly Dictionary<string, object> variables = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase)
        {
            { "FILEDIA", (short)1 },
            { "WSCURRENT", "Drafting & Annotation" }
        };
        private static readonly DocumentCollection documentManager = new DocumentCollection();
        private static Windows.Window mainWindow;

        public static DocumentCollection DocumentManager
        {
            get { return documentManager; }
        }

        public static Windows.Window MainWindow
        {
            get { return mainWindow ?? (mainWindow = new Windows.Window()); }
        }

        /// <summary>Raised when the host waits for the next command line.</summary>
        public static event EventHandler Idle;

        public static event SystemVariableChangedEventHandler SystemVariableChanged;

        /// <summary>
        /// MENUNAME is the main menu file without .cuix; DWGTITLED and DBMOD describe the active
        /// drawing; FILEDIA and WSCURRENT are kept as set. Any other name throws.
        /// </summary>
        public static object GetSystemVariable(string name)
        {
            Document doc = documentManager.MdiActiveDocument;
            switch (name.ToUpperInvariant())
            {
                case "MENUNAME":
                    return Host.SupportFolder + Host.MainMenuName;
                case "DWGTITLED":
                    return (short)(doc != null && doc.Database.Filename != null ? 1 : 0);
                case "DBMOD":
                    return doc != null ? doc.Database.Dbmod : (short)0;
            }
            object value;
            if (!variables.TryGetValue(name, out value)) throw new Runtime.Exception("eInvalidInput: " + name);
            return value;
        }

        public static void SetSystemVariable(string name, object value)
        {
            if (!variables.ContainsKey(name)) throw new Runtime.Exception("eInvalidInput: " + name);
            variables[name] = value;
            SystemVariableChanged?.Invoke(null, new SystemVariableChangedEventArgs(name.ToUpperInvariant()));
        }

        internal static void RaiseIdle()
        {
            Idle?.Invoke(null, EventArgs.Empty);
        }
    }
}

namespace Autodesk.AutoCAD.ApplicationServices
{
    /// <summary>
    /// The host application as the plug-in's dialogs and menus use it.
    /// </summary>
    public static class Application
    {
        public static DocumentCollection DocumentManager
        {
            get { return Core.Application.DocumentManager; }
        }

        /// <summary>Raised when the user has finished loading menus (the CUILOAD command).</summary>
        public static event EventHandler EndCustomizationMode;

        public static object GetSystemVariable(string name)
        {
            return Core.Application.GetSystemVariable(name);
        }

        public static void SetSystemVariable(string name, object value)
        {
            Core.Application.SetSystemVariable(name, value);
        }

        public static DialogResult ShowModalDialog(Form formToShow)
        {
            return formToShow.ShowDialog();
        }

        /// <summary>
        /// Builds the partial menu's tabs into the ribbon and lists it in the main menu file.
        /// </summary>
        public static void LoadPartialMenu(string fileName)
        {
            ComponentManager.Ribbon.Load(fileName);
            CustomizationSection mainMenu = new CustomizationSection(Host.MainMenuFile, false);
            if (mainMenu.PartialCuiFiles.Contains(fileName)) return;
            mainMenu.PartialCuiFiles.Add(fileName);
            mainMenu.Save();
        }

        /// <summary>
        /// Removes the partial menu's tabs from the ribbon and its path from the main menu file.
        /// </summary>
        public static void UnloadPartialMenu(string fileName)
        {
            ComponentManager.Ribbon.Unload(fileName);
            CustomizationSection mainMenu = new CustomizationSection(Host.MainMenuFile, false);
            if (mainMenu.PartialCuiFiles.Remove(fileName)) mainMenu.Save();
        }

        internal static void RaiseEndCustomizationMode()
        {
            EndCustomizationMode?.Invoke(null, EventArgs.Empty);
        }
    }

    public delegate void SystemVariableChangedEventHandler(object sender, SystemVariableChangedEventArgs e);

    public class SystemVariableChangedEventArgs : EventArgs
    {
        internal SystemVariableChangedEventArgs(string name)
        {
            Name = name;
        }

        public string Name { get; private set; }
    }

    public delegate void DocumentCollectionEventHandler(object sender, DocumentCollectionEventArgs e);

    public class DocumentCollectionEventArgs : EventArgs
    {
        internal DocumentCollectionEventArgs(Document document)
        {
            Document = document;
        }

        public Document Document { get; private set; }
    }

    public delegate void CommandEventHandler(object sender, CommandEventArgs e);

    public class CommandEventArgs : EventArgs
    {
        internal CommandEventArgs(string globalCommandName)
        {
            GlobalCommandName = globalCommandName;
        }

        public string GlobalCommandName { get; private set; }
    }

    public enum DocumentLockMode
    {
        ProtectedAutoWrite = 20
    }

    /// <summary>
    /// Held while a command changes a drawing from outside the command line.
    /// </summary>
    public class DocumentLock : IDisposable
    {
        public void Dispose()
        {
        }
    }

    /// <summary>
    /// The open documents; the active one is the one commands work on.
    /// </summary>
    public class DocumentCollection
    {
        private readonly List<Document> documents = new List<Document>();
        private Document active;
        private int untitled;

        public event DocumentCollectionEventHandler DocumentCreated;
        public event DocumentCollectionEventHandler DocumentBecameCurrent;
        public event DocumentCollectionEventHandler DocumentToBeDestroyed;
        public event DocumentCollectionEventHandler DocumentToBeDeactivated;

        /// <summary>
        /// Setting another open document deactivates the current one and makes it current.
        /// </summary>
        public Document MdiActiveDocument
        {
            get { return active; }
            set
            {
                if (value == active || (value != null && !documents.Contains(value))) return;
                if (active != null) DocumentToBeDeactivated?.Invoke(this, new DocumentCollectionEventArgs(active));
                active = value;
                if (value != null) DocumentBecameCurrent?.Invoke(this, new DocumentCollectionEventArgs(value));
            }
        }

        public Document CurrentDocument
        {
            get { return MdiActiveDocument; }
            set { MdiActiveDocument = value; }
        }

        /// <summary>
        /// Opens the drawing file as a new document, which becomes the active one.
        /// </summary>
        public Document Open(string fileName, bool forReadOnly)
        {
            string path = Path.GetFullPath(fileName);
            if (!File.Exists(path)) throw new Runtime.Exception("eFileNotFound: " + fileName);
            return Add(new Document(new Database(path, forReadOnly), null));
        }

        /// <summary>
        /// A new drawing without a file, named Drawing1.dwg, Drawing2.dwg, ...
        /// </summary>
        internal Document New()
        {
            return Add(new Document(new Database(null, false), "Drawing" + ++untitled + ".dwg"));
        }

        private Document Add(Document doc)
        {
            documents.Add(doc);
            DocumentCreated?.Invoke(this, new DocumentCollectionEventArgs(doc));
            MdiActiveDocument = doc;
            return doc;
        }

        /// <summary>
        /// Closes an open document; the last other open document becomes the active one.
        /// </summary>
        internal void Close(Document doc)
        {
            if (!documents.Contains(doc)) return;
            DocumentToBeDestroyed?.Invoke(this, new DocumentCollectionEventArgs(doc));
            documents.Remove(doc);
            if (active != doc) return;
            active = null;
            MdiActiveDocument = documents.LastOrDefault();
        }

        internal bool Contains(Document doc)
        {
            return documents.Contains(doc);
        }
    }

    /// <summary>
    /// An open drawing.
    /// </summary>
    public class Document : IDisposable
    {
        private readonly string untitledName;
        private readonly Stack<short> dbmods = new Stack<short>();

        internal Document(Database database, string untitledName)
        {
            Database = database;
            this.untitledName = untitledName;
            CommandInProgress = "";
        }

        public Database Database { get; private set; }

        /// <summary>Full path of the drawing's file, or a name such as Drawing1.dwg for a new one.</summary>
        public string Name
        {
            get { return Database.Filename ?? untitledName; }
        }

        /// <summary>True when opened read-only or when its file was read-only when opened.</summary>
        public bool IsReadOnly
        {
            get { return Database.ReadOnly; }
        }

        public bool IsActive
        {
            get { return Core.Application.DocumentManager.MdiActiveDocument == this; }
        }

        /// <summary>The name of the command running in this document, "" when none.</summary>
        public string CommandInProgress { get; internal set; }

        public event CommandEventHandler CommandEnded;

        /// <summary>
        /// Closes the document without saving; closing it again does nothing.
        /// </summary>
        public void CloseAndDiscard()
        {
            Core.Application.DocumentManager.Close(this);
        }

        public void Dispose()
        {
        }

        public DocumentLock LockDocument()
        {
            return new DocumentLock();
        }

        public DocumentLock LockDocument(DocumentLockMode lockMode, string globalCommandName, string localCommandName, bool promptIfFails)
        {
            return new DocumentLock();
        }

        /// <summary>
        /// Keeps DBMOD so changes made until PopDbmod leave the drawing's changed state as it was.
        /// </summary>
        public void PushDbmod()
        {
            dbmods.Push(Database.Dbmod);
        }

        public void PopDbmod()
        {
            Database.Dbmod = dbmods.Pop();
        }

        /// <summary>
        /// Queues typed text (commands ended by Enter) to run after the current command; the
        /// cancel character 3 is dropped.
        /// </summary>
        public void SendStringToExecute(string command, bool activate, bool wrapUpInactiveDoc, bool echoCommand)
        {
            foreach (string line in command.Replace("\u0003", "").Split('\r', '\n').Where(l => l.Trim().Length > 0))
                Host.Pending.Enqueue(line);
        }

        internal void RaiseCommandEnded(string globalCommandName)
        {
            CommandEnded?.Invoke(this, new CommandEventArgs(globalCommandName));
        }
    }
}

namespace Autodesk.AutoCAD.Windows
{
    /// <summary>
    /// The host's main window: a hidden form, so its handle is a real window handle.
    /// </summary>
    public class Window
    {
        private readonly Form form = new Form { ShowInTaskbar = false };

        public IntPtr Handle
        {
            get { return form.Handle; }
        }

        public void Focus()
        {
            form.Focus();
        }
    }
}
