// Stand-in for the host's civil sites and feature lines (Autodesk.Civil.DatabaseServices) and
// the 2D and 3D polylines that a feature line's base curve gives. Called members only.
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.DatabaseServices;

namespace Autodesk.Civil.ApplicationServices
{
    public partial class CivilDocument
    {
        private readonly List<Site> sites = new List<Site>();

        /// <summary>Stand-in: a site read from the drawing joins its civil document.</summary>
        internal void AddSite(Site site) { sites.Add(site); }

        public ObjectIdCollection GetSiteIds() => new ObjectIdCollection(sites.Where(s => !s.IsErased).Select(s => s.ObjectId));
    }
}

namespace Autodesk.Civil.DatabaseServices
{
    public partial class Site : DBObject
    {
        private readonly List<FeatureLine> featureLines = new List<FeatureLine>();

        internal void Add(FeatureLine line) { featureLines.Add(line); }

        public ObjectIdCollection GetFeatureLineIds() => new ObjectIdCollection(featureLines.Where(f => !f.IsErased).Select(f => f.ObjectId));

        internal protected override void OnRead() { ApplicationServices.CivilDocument.GetCivilDocument(Database).AddSite(this); }
    }

    /// <summary>In a drawing file: SiteId (the handle of its site), Vertices ("x,y,z;..."), and
    /// Is2d=true for a line whose base curve is a flat Polyline.</summary>
    public partial class FeatureLine : Entity
    {
        public string Name { get; set; } = "";
        internal ObjectId SiteId { get; set; }
        internal List<Point3d> Vertices { get; set; } = new List<Point3d>();
        internal bool Is2d { get; set; }

        /// <summary>A new polyline through the vertices, not in any database.</summary>
        public AutoCAD.DatabaseServices.Entity BaseCurve
            => Is2d ? new Polyline(Vertices.Select(p => new Point2d(p.X, p.Y))) : (AutoCAD.DatabaseServices.Entity)new Polyline3d(Vertices);

        /// <summary>The line goes into model space and joins its site.</summary>
        internal protected override void OnRead()
        {
            base.OnRead();
            if (!SiteId.IsNull) ((Site)SiteId.GetObject(OpenMode.ForRead)).Add(this);
        }
    }
}

namespace Autodesk.AutoCAD.DatabaseServices
{
    public partial class Polyline : Entity
    {
        private readonly List<Point2d> points;
        internal Polyline(IEnumerable<Point2d> points) { this.points = points.ToList(); }
        public int NumberOfVertices => points.Count;
        public Point2d GetPoint2dAt(int index) => points[index];
    }

    /// <summary>Enumerates the ids of its vertices; they join the polyline's database when it has one.</summary>
    public partial class Polyline3d : Entity, IEnumerable
    {
        private readonly List<PolylineVertex3d> vertices;
        internal Polyline3d(IEnumerable<Point3d> points) { vertices = points.Select(p => new PolylineVertex3d { Position = p }).ToList(); }

        public IEnumerator GetEnumerator()
        {
            foreach (PolylineVertex3d vertex in vertices)
                if (vertex.Database == null && Database != null) Database.Add(vertex);
            return vertices.Select(v => v.ObjectId).ToList().GetEnumerator();
        }
    }

    public partial class PolylineVertex3d : DBObject
    {
        public Point3d Position { get; internal set; }
    }
}
