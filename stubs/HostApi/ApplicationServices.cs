// Stand-in for the host's application services (Autodesk.AutoCAD.ApplicationServices): the
// documents open in the host, the active one and the system variables. Called members only.
using System;
using System.Collections.Generic;
using System.IO;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;

namespace Autodesk.AutoCAD.ApplicationServices.Core
{
    public static partial class Application
    {
        private static readonly Dictionary<string, object> systemVariables = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        public static DocumentCollection DocumentManager { get; } = new DocumentCollection();

        public static object GetSystemVariable(string name)
        {
            if (!systemVariables.TryGetValue(name, out object value))
                throw new ArgumentException("Unknown system variable: " + name);
            return value;
        }

        public static void SetSystemVariable(string name, object value) { systemVariables[name] = value; }
    }
}

namespace Autodesk.AutoCAD.ApplicationServices
{
    public static partial class Application
    {
        public static DocumentCollection DocumentManager => Core.Application.DocumentManager;
        public static object GetSystemVariable(string name) => Core.Application.GetSystemVariable(name);
        public static void SetSystemVariable(string name, object value) => Core.Application.SetSystemVariable(name, value);
    }

    public partial class DocumentCollection
    {
        private int untitled;

        public Document MdiActiveDocument { get; set; }

        /// <summary>Stand-in: a new drawing, as the host makes one at its start.</summary>
        public Document AddNew()
        {
            return new Document("Drawing" + (++untitled) + ".dwg", new Database(true, false));
        }

        internal Document OpenFile(string fileName)
        {
            string full = Path.GetFullPath(fileName);
            var db = new Database(false, false);
            db.ReadDwgFile(full, FileShare.Read, true, "");
            return new Document(full, db);
        }
    }

    public static class DocumentCollectionExtension
    {
        /// <summary>Opens a drawing file; throws for a missing or unreadable one. The new
        /// document is not made active.</summary>
        public static Document Open(this DocumentCollection manager, string fileName, bool forReadOnly)
            => manager.OpenFile(fileName);
    }

    public partial class Document
    {
        internal Document(string name, Database database)
        {
            Name = name;
            Database = database;
            Editor = new Editor(this);
        }

        public string Name { get; }
        public Database Database { get; }
        public Editor Editor { get; }
        public DatabaseServices.TransactionManager TransactionManager => Database.TransactionManager;
        public DocumentLock LockDocument() => new DocumentLock();
    }

    public sealed class DocumentLock : IDisposable
    {
        public void Dispose() { }
    }
}
