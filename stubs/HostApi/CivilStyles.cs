// Stand-in for the civil object base and styles (Autodesk.Civil.DatabaseServices and its
// Styles): a drawing's styles, gathered by kind into collections of ids. Called members only.
using System;
using System.Collections;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.Civil.DatabaseServices
{
    public abstract partial class DBObject : Autodesk.AutoCAD.DatabaseServices.DBObject
    {
        public string Name { get; set; } = "";
    }
}

namespace Autodesk.Civil.DatabaseServices.Styles
{
    public abstract class StyleBase : DBObject { }

    public class SurfaceStyle : StyleBase
    {
        public double ContourInterval { get; set; } = 1;
    }

    public class LabelStyle : StyleBase { }

    /// <summary>The ids of the drawing's styles of one kind.</summary>
    public abstract class StyleCollectionBase : IEnumerable
    {
        private readonly Database database;
        private readonly Type kind;
        internal StyleCollectionBase(Database database, Type kind) { this.database = database; this.kind = kind; }

        protected ObjectId[] Ids => database.ObjectsNotErased.Where(o => kind.IsInstanceOfType(o)).Select(o => o.ObjectId).ToArray();
        public IEnumerator GetEnumerator() => Ids.GetEnumerator();
    }

    public class SurfaceStyleCollection : StyleCollectionBase
    {
        internal SurfaceStyleCollection(Database database) : base(database, typeof(SurfaceStyle)) { }
    }

    public class LabelStyleCollection : StyleCollectionBase
    {
        internal LabelStyleCollection(Database database) : base(database, typeof(LabelStyle)) { }

        /// <summary>The style of that name; ArgumentException for a name the drawing lacks.</summary>
        public ObjectId this[string value]
        {
            get
            {
                foreach (ObjectId id in Ids)
                    if (string.Equals(((StyleBase)id.GetObject(OpenMode.ForRead)).Name, value, StringComparison.OrdinalIgnoreCase)) return id;
                throw new ArgumentException("No style named " + value);
            }
        }
    }

    public class StylesRoot
    {
        private readonly Database database;
        internal StylesRoot(Database database) { this.database = database; }
        public SurfaceStyleCollection SurfaceStyles => new SurfaceStyleCollection(database);
        public LabelStylesRoot LabelStyles => new LabelStylesRoot(database);
    }

    public class LabelStylesRoot
    {
        private readonly Database database;
        internal LabelStylesRoot(Database database) { this.database = database; }
        public LabelStylesPointRoot PointLabelStyles => new LabelStylesPointRoot(database);
    }

    public class LabelStylesPointRoot
    {
        internal LabelStylesPointRoot(Database database) { LabelStyles = new LabelStyleCollection(database); }
        public LabelStyleCollection LabelStyles { get; }
    }
}
