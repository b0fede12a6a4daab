using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Media;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.Runtime;
using Autodesk.Civil.Roadway.DatabaseServices;
using Point = System.Windows.Point;

namespace C3DBritishSubassembly
{
    /// <summary>
    /// This class manages a list of points that form part of the outline of a subassembly.
    /// It also has methods to draw the outline, as well as transformations.
    /// </summary>
    public class SubassemblyPath
    {        
        /// <summary>
        /// Information about each point along the path.  Each point has an X and Y value,
        /// as well as point and link codes.
        /// </summary>
        private struct PathEdge
        {
            public PathEdge(double x, double y)
            {
                // Codes start empty rather than null, so Draw can call SplitByComma on any point
                // without a null check.
                this.point = new System.Windows.Point(x, y);
                this.pointCode = "";
                this.linkCode = "";
            }

            public Point point;
            public string pointCode;
            public string linkCode;
        }

        /// <summary>
        /// Optional shape code for this path.
        /// </summary>
        private string _shapeCode;

        /// <summary>
        /// Applied to every point in Draw. Only points added before that call are affected; a
        /// Matrix starts at identity, so an untransformed path is drawn as it was added.
        /// </summary>
        public Matrix Transform { get; set; } = Matrix.Identity;
        
        /// <summary>
        /// The list of edges along the path.
        /// </summary>
        private List<PathEdge> _edgeList;

        /// <summary>
        /// Number of points in the path.  Does not include duplicates.
        /// </summary>
        public int VertexCount 
        {
            // Duplicates are not filtered when adding, so this is simply the number of Add calls
            // so far.
            get { return _edgeList.Count; }
        }

        /// <summary>
        /// Vertex at the given index.  The points do not include link or point codes.
        /// </summary>
        /// <param name="index"></param>
        /// <returns></returns>
        public Point VertexAt(int index)
        {
            return _edgeList[index].point;
        }

        /// <summary>
        /// Optional starting point, for relative positions.
        /// </summary>
        public Point StartPoint { get; set; }

        /// <summary>
        /// Whether this path forms a closed shape or not.
        /// </summary>
        public bool IsFilled { get; set; }
            

        /// <summary>
        /// Default class constructor, which just sets up the internal edge list.
        /// </summary>
        public SubassemblyPath()
        {
            _edgeList = new List<PathEdge>();                     
        }

        /// <summary>
        /// Adds a new edge to the path at the given coordintates.  These are not
        /// yet transformed - that happens when the path is drawn.
        /// </summary>
        public void Add(double x, double y)
        {
            PathEdge pe = new PathEdge(x, y);
            this._edgeList.Add(pe);
        }

        /// <summary>
        /// Adds a new edge to the path, relative to the coordinates of the previous point.
        /// These are not yet transformed - that happens when the path is drawn.
        /// </summary>
        public void AddRelativeToPrevious(double x, double y)
        {
            PathEdge pe = new PathEdge(x, y);
            // Needs at least one point already in the list, otherwise the index is -1 and the
            // lookup throws.
            Point prev = VertexAt(this.VertexCount - 1);
            pe.point.X += prev.X;
            pe.point.Y += prev.Y;
            // Offsets accumulate: adding (2, 1) after a point at (5, 3) stores (7, 4). Point codes
            // and link codes start empty on the new point.
            this._edgeList.Add(new PathEdge(pe.point.X, pe.point.Y));
        }

        /// <summary>
        /// Adds a new edge to the path at the given point.
        /// No transformations are applied.
        /// </summary>
        public void Add(Point pt)
        {
            PathEdge pe = new PathEdge(pt.X, pt.Y);
            this._edgeList.Add(pe);
        }

        /// <summary>
        /// After a point has been added, this can attaches a code to it.
        /// </summary>
        public void SetPointCode(int index, string code)
        {
            // Out-of-range indexes are ignored silently, so a code set before its point is added
            // is lost.
            if (index < 0 || index >= _edgeList.Count)
                return;

            // PathEdge is a struct, so the list returns a copy; it must be written back or the
            // change is lost.
            PathEdge pe = _edgeList[index];
            pe.pointCode = code;
            _edgeList[index] = pe;
        }

        /// <summary>
        /// After a point (along the path) has been added, this links the
        /// segment starting at that point with the specified link code.
        /// </summary>
        public void SetLinkCode(int index, string code)
        {
            if (index < 0 || index >= _edgeList.Count)
                return;

            PathEdge pe = _edgeList[index];
            pe.linkCode = code;
            _edgeList[index] = pe;
        }

        public void SetShapeCode(string code)
        {
            this._shapeCode = code;
        }

        /// <summary>
        /// Takes the list of points and draws them by creating a path.
        /// </summary>
        public void Draw(CorridorState cs)
        {
            // First, apply any transformation to our list of points,
            // and save them to a new list for processing.
            // This is also where we add the code information.
            List<PathEdge> transformedList = new List<PathEdge>();

            // The untransformed list is left as is, so Draw can run again with a different
            // Transform.
            foreach (PathEdge pe in this._edgeList)
            {
                Point transformedPoint = this.Transform.Transform(pe.point);
                PathEdge transformedPE = new PathEdge() { point = transformedPoint, linkCode = pe.linkCode, pointCode = pe.pointCode };
                
                transformedList.Add(transformedPE);
            }

            int numPoints = transformedList.Count;

            Autodesk.Civil.Roadway.DatabaseServices.Point[] points = new Autodesk.Civil.Roadway.DatabaseServices.Point[numPoints];            
            Autodesk.Civil.Roadway.DatabaseServices.PointCollection pc = cs.Points;
            for (int i = 0; i < numPoints; i++)
            {
                PathEdge pe = transformedList[i];
                // A comma-separated code string becomes several codes on the same corridor point.
                points[i] = pc.Add(pe.point.X, pe.point.Y, pe.pointCode.SplitByComma());
            }

            LinkCollection lc = cs.Links;
            Autodesk.Civil.Roadway.DatabaseServices.Link[] links = new Autodesk.Civil.Roadway.DatabaseServices.Link[numPoints];
            // An open path of n points gives n - 1 links, and link i joins point i to point i + 1.
            for (int i = 0; i < numPoints - 1; i++)
            {                
                // Link codes are read from the untransformed list; they hold the same codes at the
                // same index.
                links[i] = lc.Add(points[i], points[i+1], this._edgeList[i].linkCode.SplitByComma());
            }
            if (this.IsFilled)
            {
                // A closed path adds the last-to-first link, so the link code on the last point
                // only matters when filled.
                links[numPoints - 1] = lc.Add(points[numPoints - 1], points[0], this._edgeList[numPoints-1].linkCode.SplitByComma());
                               
                ShapeCollection sc = cs.Shapes;
                // The shape is built from every link, in path order.
                sc.Add(links, this._shapeCode);                
            }
        }
    }
}
