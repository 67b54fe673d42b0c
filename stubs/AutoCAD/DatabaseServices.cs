// Stand-in for the CAD host's drawing database API (not the real product). A drawing is a plain
// text file, one entity a line; a line "XRECORD <name> <data>" is an Xrecord in the extension
// dictionary of the named objects dictionary.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public enum OpenMode
    {
        ForRead,
        ForWrite
    }

    public enum DwgVersion
    {
        Current
    }

    public enum FindFileHint
    {
        Default
    }

    public class SecurityParameters
    {
    }

    public delegate void ObjectEventHandler(object sender, ObjectEventArgs e);

    public delegate void ObjectErasedEventHandler(object sender, ObjectErasedEventArgs e);

    public class ObjectEventArgs : EventArgs
    {
        internal ObjectEventArgs(DBObject dbObject)
        {
            DBObject = dbObject;
        }

        public DBObject DBObject { get; private set; }
    }

    public class ObjectErasedEventArgs : ObjectEventArgs
    {
        internal ObjectErasedEventArgs(DBObject dbObject) : base(dbObject)
        {
        }
    }

    /// <summary>
    /// Refers to an object of a database; ObjectId.Null refers to none.
    /// </summary>
    public struct ObjectId
    {
        internal readonly DBObject Object;

        internal ObjectId(DBObject dbObject)
        {
            Object = dbObject;
        }

        public static ObjectId Null
        {
            get { return new ObjectId(); }
        }

        public static bool operator ==(ObjectId a, ObjectId b) { return a.Object == b.Object; }
        public static bool operator !=(ObjectId a, ObjectId b) { return a.Object != b.Object; }
        public override bool Equals(object obj) { return obj is ObjectId && (ObjectId)obj == this; }
        public override int GetHashCode() { return Object == null ? 0 : Object.GetHashCode(); }
    }

    /// <summary>
    /// Data attached to an object; ToString gives the data.
    /// </summary>
    public class ResultBuffer
    {
        private readonly string data;

        internal ResultBuffer(string data)
        {
            this.data = data;
        }

        public override string ToString()
        {
            return data;
        }
    }

    public abstract class DBObject
    {
        internal DBDictionary Extension;

        /// <summary>
        /// The object's extension dictionary, or ObjectId.Null when it has none.
        /// </summary>
        public ObjectId ExtensionDictionary
        {
            get { return new ObjectId(Extension); }
        }

        public ResultBuffer XData { get; internal set; }
    }

    public class DBDictionary : DBObject
    {
        internal readonly Dictionary<string, DBObject> Entries = new Dictionary<string, DBObject>();

        public bool Contains(string entryName)
        {
            return Entries.ContainsKey(entryName);
        }

        public ObjectId GetAt(string entryName)
        {
            return new ObjectId(Entries[entryName]);
        }
    }

    public class Xrecord : DBObject
    {
        public ResultBuffer Data { get; internal set; }
    }

    /// <summary>
    /// A drawing entity; Line is how it is written in the drawing file.
    /// </summary>
    public class Entity : DBObject
    {
        private readonly string line;

        internal Entity(string line)
        {
            this.line = line;
        }

        internal virtual string Line
        {
            get { return line; }
        }
    }

    /// <summary>
    /// A table of text cells, written as "TABLE a; b | c; d" (rows split by " | ").
    /// </summary>
    public class Table : Entity
    {
        internal string[,] Contents = new string[0, 0];

        public Table() : base(null)
        {
            Cells = new CellRange(this);
        }

        public CellRange Cells { get; private set; }

        public void SetSize(int rows, int columns)
        {
            Contents = new string[rows, columns];
        }

        internal override string Line
        {
            get
            {
                return "TABLE " + string.Join(" | ", Enumerable.Range(0, Contents.GetLength(0)).Select(r =>
                    string.Join("; ", Enumerable.Range(0, Contents.GetLength(1)).Select(c => Contents[r, c]))));
            }
        }
    }

    public class CellRange
    {
        private readonly Table table;

        internal CellRange(Table table)
        {
            this.table = table;
        }

        public Cell this[int row, int column]
        {
            get { return new Cell(table, row, column); }
        }
    }

    public class Cell
    {
        private readonly Table table;
        private readonly int row, column;

        internal Cell(Table table, int row, int column)
        {
            this.table = table;
            this.row = row;
            this.column = column;
        }

        public string TextString
        {
            get { return table.Contents[row, column]; }
            set { table.Contents[row, column] = value; }
        }
    }

    /// <summary>
    /// The current space of a drawing: entities appended here join the drawing.
    /// </summary>
    public class BlockTableRecord : DBObject
    {
        private readonly Database database;

        internal BlockTableRecord(Database database)
        {
            this.database = database;
        }

        public ObjectId AppendEntity(Entity entity)
        {
            database.Append(entity);
            return new ObjectId(entity);
        }
    }

    public class Transaction : IDisposable
    {
        public DBObject GetObject(ObjectId id, OpenMode mode)
        {
            if (id == ObjectId.Null) throw new Runtime.Exception("eNullObjectId");
            return id.Object;
        }

        public void AddNewlyCreatedDBObject(DBObject obj, bool add)
        {
        }

        public void Commit()
        {
        }

        public void Abort()
        {
        }

        public void Dispose()
        {
        }
    }

    public class OpenCloseTransaction : Transaction
    {
    }

    public class TransactionManager
    {
        public Transaction StartTransaction()
        {
            return new Transaction();
        }

        public OpenCloseTransaction StartOpenCloseTransaction()
        {
            return new OpenCloseTransaction();
        }
    }

    /// <summary>
    /// A drawing's contents, read from and saved to its text file.
    /// </summary>
    public class Database
    {
        private readonly List<Entity> entities = new List<Entity>();
        private readonly DBDictionary namedObjects = new DBDictionary();
        private readonly BlockTableRecord currentSpace;

        /// <summary>Full path of the drawing's file; null for a new drawing.</summary>
        internal string Filename;
        internal bool ReadOnly;
        internal short Dbmod;

        /// <summary>
        /// A new drawing when fileName is null, else the drawing in that file.
        /// </summary>
        internal Database(string fileName, bool readOnly)
        {
            currentSpace = new BlockTableRecord(this);
            TransactionManager = new TransactionManager();
            SecurityParameters = new SecurityParameters();
            if (fileName == null) return;
            Filename = fileName;
            ReadOnly = readOnly || (File.GetAttributes(fileName) & FileAttributes.ReadOnly) != 0;
            foreach (string line in File.ReadAllLines(fileName).Where(l => l.Length > 0))
            {
                string[] parts = line.Split(new[] { ' ' }, 3);
                if (parts[0] != "XRECORD")
                {
                    entities.Add(new Entity(line));
                    continue;
                }
                if (namedObjects.Extension == null) namedObjects.Extension = new DBDictionary();
                namedObjects.Extension.Entries[parts[1]] = new Xrecord { Data = new ResultBuffer(parts.Length > 2 ? parts[2] : "") };
            }
        }

        public event ObjectEventHandler ObjectAppended;
        public event ObjectEventHandler ObjectModified;
        public event ObjectErasedEventHandler ObjectErased;

        public int NumberOfSaves { get; private set; }

        public SecurityParameters SecurityParameters { get; private set; }

        public TransactionManager TransactionManager { get; private set; }

        public ObjectId NamedObjectsDictionaryId
        {
            get { return new ObjectId(namedObjects); }
        }

        public ObjectId CurrentSpaceId
        {
            get { return new ObjectId(currentSpace); }
        }

        /// <summary>
        /// Saves the drawing to fileName, which becomes its file; the drawing counts as unchanged.
        /// </summary>
        public void SaveAs(string fileName, DwgVersion version)
        {
            DxfOut(fileName, 16, version);
            Filename = Path.GetFullPath(fileName);
            Dbmod = 0;
            NumberOfSaves++;
        }

        public void SaveAs(string fileName, bool bBakAndRename, DwgVersion version, SecurityParameters security)
        {
            SaveAs(fileName, version);
        }

        /// <summary>
        /// Writes the drawing's text to fileName without making it the drawing's file.
        /// </summary>
        public void DxfOut(string fileName, int precision, DwgVersion dwgVersion)
        {
            IEnumerable<string> xrecords = namedObjects.Extension == null ? Enumerable.Empty<string>() :
                namedObjects.Extension.Entries.Select(e => "XRECORD " + e.Key + " " + ((Xrecord)e.Value).Data);
            File.WriteAllLines(fileName, entities.Select(e => e.Line).Concat(xrecords));
        }

        /// <summary>
        /// Adds an entity, marks the drawing changed and raises ObjectAppended and ObjectModified.
        /// </summary>
        internal void Append(Entity entity)
        {
            entities.Add(entity);
            Dbmod = 1;
            ObjectAppended?.Invoke(this, new ObjectEventArgs(entity));
            ObjectModified?.Invoke(this, new ObjectEventArgs(entity));
        }

        /// <summary>
        /// Erases the last entity and raises ObjectErased; false when the drawing is empty.
        /// </summary>
        internal bool EraseLast()
        {
            if (entities.Count == 0) return false;
            Entity entity = entities[entities.Count - 1];
            entities.RemoveAt(entities.Count - 1);
            Dbmod = 1;
            ObjectErased?.Invoke(this, new ObjectErasedEventArgs(entity));
            return true;
        }
    }

    /// <summary>
    /// Host services the plug-in asks for: finding a file.
    /// </summary>
    public class HostApplicationServices
    {
        private static readonly HostApplicationServices current = new HostApplicationServices();

        public static HostApplicationServices Current
        {
            get { return current; }
        }

        /// <summary>
        /// The full path of an existing file; throws when there is none.
        /// </summary>
        public string FindFile(string fileName, Database database, FindFileHint hint)
        {
            if (!File.Exists(fileName)) throw new Runtime.Exception("eFileNotFound: " + fileName);
            return Path.GetFullPath(fileName);
        }
    }
}
