// Stand-in for the host's drawing database (Autodesk.AutoCAD.DatabaseServices): objects kept in
// memory by handle, symbol tables, model space and transactions that apply changes at once.
// Called members only.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public enum OpenMode { ForRead = 0, ForWrite = 1, ForNotify = 2 }

    public partial class Database : IDisposable
    {
        private readonly Dictionary<long, DBObject> objects = new Dictionary<long, DBObject>();
        private long nextHandle = 1;

        /// <summary>
        /// Model space and the three tables are built even when buildDefaultDrawing is false,
        /// unlike the host, which then leaves the database empty for a file to be read into; true
        /// adds only the Continuous linetype and layer 0, where the host's default drawing also has
        /// the ByLayer and ByBlock linetypes and paper space.
        /// </summary>
        public Database(bool buildDefaultDrawing, bool noDocument)
        {
            TransactionManager = new TransactionManager(this);
            LayerTableId = Add(new LayerTable());
            LinetypeTableId = Add(new LinetypeTable());
            BlockTableId = Add(new BlockTable());
            ModelSpace = new BlockTableRecord { Name = BlockTableRecord.ModelSpace };
            ((BlockTable)Find(BlockTableId.Handle.Value)).Add(ModelSpace);
            if (buildDefaultDrawing)
            {
                ((LinetypeTable)LinetypeTableId.GetObject(OpenMode.ForWrite)).Add(new LinetypeTableRecord { Name = "Continuous" });
                ((LayerTable)LayerTableId.GetObject(OpenMode.ForWrite)).Add(new LayerTableRecord { Name = "0" });
            }
        }

        public string Filename { get; private set; } = "";
        public TransactionManager TransactionManager { get; }
        public ObjectId LayerTableId { get; }
        public ObjectId LinetypeTableId { get; }
        public ObjectId BlockTableId { get; }
        internal BlockTableRecord ModelSpace { get; }

        /// <summary>Reads a drawing file of the stand-in's text format (see DrawingFile).</summary>
        public void ReadDwgFile(string fileName, FileShare fileSharing, bool allowCPConversion, string password)
        {
            DrawingFile.Read(this, fileName);
            Filename = fileName;
        }

        internal ObjectId Add(DBObject obj, long handle = 0)
        {
            if (handle == 0) handle = nextHandle;
            nextHandle = Math.Max(nextHandle, handle + 1);
            obj.Database = this;
            obj.Handle = new Handle(handle);
            objects[handle] = obj;
            return obj.ObjectId;
        }

        internal DBObject Find(long handle) => objects.TryGetValue(handle, out DBObject obj) ? obj : null;

        /// <summary>
        /// createIfNotFound and identifier are ignored, so a handle of no object gives
        /// ObjectId.Null instead of a new id.
        /// </summary>
        public ObjectId GetObjectId(bool createIfNotFound, Handle objHandle, int identifier)
        {
            DBObject obj = Find(objHandle.Value);
            return obj == null ? ObjectId.Null : obj.ObjectId;
        }

        public void Dispose() { }
    }

    public partial struct Handle
    {
        public Handle(long value) { Value = value; }
        public long Value { get; }
        public override string ToString() => Value.ToString("X");
        public static bool operator ==(Handle a, Handle b) => a.Value == b.Value;
        public static bool operator !=(Handle a, Handle b) => a.Value != b.Value;
        public override bool Equals(object obj) => obj is Handle h && h.Value == Value;
        public override int GetHashCode() => Value.GetHashCode();
        internal static Handle Parse(string text) => new Handle(long.Parse(text, NumberStyles.HexNumber));
    }

    /// <summary>Refers to one object of a database.</summary>
    public partial struct ObjectId
    {
        internal ObjectId(DBObject obj) { Object = obj; }
        internal DBObject Object { get; }

        public static ObjectId Null => new ObjectId();
        public bool IsNull => Object == null;
        public bool IsErased => Object != null && Object.IsErased;
        public Handle Handle => Object == null ? new Handle(0) : Object.Handle;

        /// <summary>
        /// The mode is ignored and no transaction is needed, whereas the host opens through the top
        /// transaction and throws when none is active.
        /// </summary>
        public DBObject GetObject(OpenMode mode)
        {
            if (Object == null) throw new Runtime.Exception(Runtime.ErrorStatus.NullObjectId);
            return Object;
        }

        public static bool operator ==(ObjectId a, ObjectId b) => ReferenceEquals(a.Object, b.Object);
        public static bool operator !=(ObjectId a, ObjectId b) => !ReferenceEquals(a.Object, b.Object);
        public override bool Equals(object obj) => obj is ObjectId id && id == this;
        public override int GetHashCode() => Object == null ? 0 : Object.GetHashCode();
        public override string ToString() => "(" + Handle.Value + ")";
    }

    public class ObjectIdCollection : IEnumerable
    {
        private readonly List<ObjectId> ids = new List<ObjectId>();
        public ObjectIdCollection(IEnumerable<ObjectId> ids) { this.ids.AddRange(ids); }
        public IEnumerator GetEnumerator() => ids.GetEnumerator();
    }

    public abstract partial class DBObject : IDisposable
    {
        public Database Database { get; internal set; }
        public Handle Handle { get; internal set; }
        public ObjectId ObjectId => Database == null ? ObjectId.Null : new ObjectId(this);
        public bool IsErased { get; private set; }

        public void Erase() { Erase(true); }
        /// <summary>
        /// Only sets the flag: the object need not be open for write here, whereas the host throws
        /// eNotOpenForWrite for an object opened for read.
        /// </summary>
        public virtual void Erase(bool erasing) { IsErased = erasing; }

        /// <summary>Stand-in: called once every object of a drawing file has been read, in the
        /// file's order, so that an object can join its owner.</summary>
        internal protected virtual void OnRead() { }

        public void Dispose() { }
    }

    public abstract partial class Entity : DBObject
    {
        public string Layer { get; set; } = "0";

        /// <summary>An entity of a drawing file goes into model space.</summary>
        internal protected override void OnRead() { Database.ModelSpace.Own(this); }
    }

    public abstract partial class SymbolTableRecord : DBObject
    {
        public virtual string Name { get; set; } = "";

        /// <summary>The table that a record of this kind belongs to.</summary>
        internal virtual ObjectId TableId(Database db) => ObjectId.Null;

        /// <summary>A record of a drawing file joins its table, replacing one of the same name.</summary>
        internal protected override void OnRead()
        {
            if (TableId(Database).IsNull) return;
            var table = (SymbolTable)TableId(Database).GetObject(OpenMode.ForWrite);
            if (table.Has(Name)) table[Name].GetObject(OpenMode.ForWrite).Erase();
            table.Add(this);
        }
    }

    /// <summary>Records kept by name (case-insensitive), enumerated as ids.</summary>
    public abstract partial class SymbolTable : DBObject, IEnumerable
    {
        private readonly List<SymbolTableRecord> records = new List<SymbolTableRecord>();

        private SymbolTableRecord Record(string key) => records.FirstOrDefault(r => !r.IsErased && string.Equals(r.Name, key, StringComparison.OrdinalIgnoreCase));

        public ObjectId this[string key]
        {
            get
            {
                SymbolTableRecord record = Record(key);
                if (record == null) throw new Runtime.Exception(Runtime.ErrorStatus.KeyNotFound);
                return record.ObjectId;
            }
        }

        public bool Has(string key) => Record(key) != null;
        public bool Has(ObjectId id) => records.Any(r => !r.IsErased && r.ObjectId == id);

        public ObjectId Add(SymbolTableRecord value)
        {
            if (Has(value.Name)) throw new Runtime.Exception(Runtime.ErrorStatus.DuplicateRecordName);
            if (value.Database == null) Database.Add(value);
            records.Add(value);
            return value.ObjectId;
        }

        public IEnumerator GetEnumerator() => records.Where(r => !r.IsErased).Select(r => r.ObjectId).ToList().GetEnumerator();
    }

    public partial class LayerTable : SymbolTable { }

    public partial class LayerTableRecord : SymbolTableRecord
    {
        internal override ObjectId TableId(Database db) => db.LayerTableId;
    }

    public partial class LinetypeTable : SymbolTable { }

    public partial class LinetypeTableRecord : SymbolTableRecord
    {
        internal override ObjectId TableId(Database db) => db.LinetypeTableId;
    }

    public partial class BlockTable : SymbolTable { }

    public partial class BlockTableRecord : SymbolTableRecord, IEnumerable
    {
        public const string ModelSpace = "*Model_Space";
        private readonly List<Entity> entities = new List<Entity>();

        /// <summary>
        /// An entity already in a database is appended again, and the record need not be open for
        /// write; the host throws in both cases.
        /// </summary>
        public ObjectId AppendEntity(Entity entity)
        {
            if (entity.Database == null) Database.Add(entity);
            Own(entity);
            return entity.ObjectId;
        }

        internal void Own(Entity entity) { entities.Add(entity); }

        public IEnumerator GetEnumerator() => entities.Where(e => !e.IsErased).Select(e => e.ObjectId).ToList().GetEnumerator();
    }

    public partial class TransactionManager
    {
        private readonly Database database;
        internal TransactionManager(Database database) { this.database = database; }
        public Transaction StartTransaction() => new Transaction(database);
    }

    /// <summary>Stand-in: objects are changed in place, so Commit keeps and Abort does not undo.</summary>
    public partial class Transaction : IDisposable
    {
        private readonly Database database;
        internal Transaction(Database database) { this.database = database; }

        public DBObject GetObject(ObjectId id, OpenMode mode) => GetObject(id, mode, false);

        public DBObject GetObject(ObjectId id, OpenMode mode, bool openErased)
        {
            DBObject obj = id.GetObject(mode);
            if (obj.IsErased && !openErased) throw new Runtime.Exception(Runtime.ErrorStatus.WasErased);
            return obj;
        }

        public void AddNewlyCreatedDBObject(DBObject obj, bool add)
        {
            if (add && obj.Database == null) database.Add(obj);
        }

        public void Commit() { }
        public void Abort() { }
        public void Dispose() { }
    }
}
