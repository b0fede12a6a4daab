// Stand-in for the host's corridor API (Autodesk.Civil.Runtime, Autodesk.Civil.Roadway.DatabaseServices
// and the civil exceptions): the state that a subassembly draws into at one station, keeping its
// inputs, the points, links and shapes drawn, and the errors recorded. Called members only.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.Civil.Land.DatabaseServices;
using Autodesk.Civil.Roadway.DatabaseServices;
using Autodesk.Civil.Runtime;

namespace Autodesk.Civil
{
    public class CivilException : System.Exception
    {
        public CivilException(string message) : base(message) { }
    }

    public class PointNotOnEntityException : CivilException
    {
        public PointNotOnEntityException(string message) : base(message) { }
    }
}

namespace Autodesk.Civil.ApplicationServices
{
    public partial class CivilDocument
    {
        /// <summary>Stand-in: each drawing has its own corridor state, fresh with the drawing.</summary>
        public CorridorState CorridorState { get; } = new CorridorState();
    }
}

namespace Autodesk.Civil.Runtime
{
    public enum CorridorMode { Layout, Corridor }
    public enum CorridorError { GeneralError, InvalidLocation }
    public enum CorridorErrorLevel { Warning, Error }

    public class CorridorState
    {
        internal CorridorState() { }

        public CorridorMode Mode { get; set; }
        public double CurrentStation { get; set; }
        public double CurrentOffset { get; set; }
        public double CurrentElevation { get; set; }
        public ObjectId CurrentAlignmentId { get; set; }
        public ObjectId CurrentBaselineId { get; set; }
        public bool CurrentAlignmentIsOffsetAlignment { get; set; }
        public bool CurrentAssemblyOffsetIsFixed { get; set; }
        public double CurrentAssemblyFixedOffset { get; set; }
        public double CurrentAssemblyFixedElevation { get; set; }

        public ParamLongCollection ParamsLong { get; } = new ParamLongCollection();
        public ParamDoubleCollection ParamsDouble { get; } = new ParamDoubleCollection();
        public ParamStringCollection ParamsString { get; } = new ParamStringCollection();

        public PointCollection Points { get; } = new PointCollection();
        public LinkCollection Links { get; } = new LinkCollection();
        public ShapeCollection Shapes { get; } = new ShapeCollection();

        /// <summary>Stand-in: every error and warning recorded, in order.</summary>
        public List<RecordedError> Errors { get; } = new List<RecordedError>();

        public void RecordError(CorridorError error, CorridorErrorLevel level, string message, string source, bool display)
        {
            Errors.Add(new RecordedError(error, level, message, source));
        }

        /// <summary>The surface's section across the alignment between two points at one station:
        /// the stand-in's surfaces are level, so the section is one link.</summary>
        public SampledSectionLinkCollection SampleSection(ObjectId surfaceId, ObjectId alignmentId, IPoint start, IPoint end)
        {
            var surface = (Surface)surfaceId.GetObject(OpenMode.ForRead);
            var alignment = (Alignment)alignmentId.GetObject(OpenMode.ForRead);
            double x = 0, y = 0;
            alignment.PointLocation(start.Station, start.Offset, ref x, ref y);
            var links = new SampledSectionLinkCollection();
            links.Add(new SampledSectionLink(start.Offset, surface.FindElevationAtXY(x, y)));
            return links;
        }
    }

    /// <summary>Stand-in: one error or warning recorded on the corridor.</summary>
    public class RecordedError
    {
        internal RecordedError(CorridorError error, CorridorErrorLevel level, string message, string source)
        {
            Error = error; Level = level; Message = message; Source = source;
        }

        public CorridorError Error { get; }
        public CorridorErrorLevel Level { get; }
        public string Message { get; }
        public string Source { get; }
    }

    /// <summary>Named input values of one kind; Add stores or replaces a value.</summary>
    public abstract class ParamCollection<T> : IEnumerable<KeyValuePair<string, T>>
    {
        private readonly Dictionary<string, T> values = new Dictionary<string, T>();

        public void Add(string name, T value) { values[name] = value; }
        public T Value(string name) => values[name];
        public bool Contains(string name) => values.ContainsKey(name);
        public IEnumerator<KeyValuePair<string, T>> GetEnumerator() => values.GetEnumerator();
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class ParamLongCollection : ParamCollection<int> { internal ParamLongCollection() { } }
    public class ParamDoubleCollection : ParamCollection<double> { internal ParamDoubleCollection() { } }
    public class ParamStringCollection : ParamCollection<string> { internal ParamStringCollection() { } }

    public class SampledSectionLink
    {
        internal SampledSectionLink(double startPointOffset, double startPointElevation)
        {
            StartPointOffset = startPointOffset; StartPointElevation = startPointElevation;
        }

        public double StartPointOffset { get; }
        public double StartPointElevation { get; }
    }

    public class SampledSectionLinkCollection : Collection<SampledSectionLink> { internal SampledSectionLinkCollection() { } }

    /// <summary>A target alignment that sets a width: the distance to it is measured along the
    /// normal of the alignment at the station.</summary>
    public class WidthOffsetTarget
    {
        public WidthOffsetTarget(ObjectId targetId) { TargetId = targetId; }

        public ObjectId TargetId { get; }

        public double GetDistanceToAlignment(ObjectId alignmentId, double station, AlignmentSide side, ref double x, ref double y)
        {
            var alignment = (Alignment)alignmentId.GetObject(OpenMode.ForRead);
            var target = (Alignment)TargetId.GetObject(OpenMode.ForRead);
            double px = 0, py = 0, nx = 0, ny = 0;
            alignment.PointLocation(station, 0, ref px, ref py);
            alignment.PointLocation(station, 1, ref nx, ref ny);
            nx -= px; ny -= py;
            double dx = target.EndPoint.X - target.StartPoint.X, dy = target.EndPoint.Y - target.StartPoint.Y;
            double wx = target.StartPoint.X - px, wy = target.StartPoint.Y - py, denom = nx * dy - ny * dx;
            double t = (wx * dy - wy * dx) / denom, s = (wx * ny - wy * nx) / denom;
            if (denom == 0 || s < 0 || s > 1) throw new PointNotOnEntityException("The target is not met at station " + station);
            x = px + t * nx;
            y = py + t * ny;
            return t;
        }
    }
}

namespace Autodesk.Civil.Roadway.DatabaseServices
{
    /// <summary>A point given by station, offset and elevation.</summary>
    public interface IPoint
    {
        double Station { get; set; }
        double Offset { get; set; }
        double Elevation { get; set; }
    }

    public class PointInMem : IPoint
    {
        public double Station { get; set; }
        public double Offset { get; set; }
        public double Elevation { get; set; }
    }

    /// <summary>A point drawn in the section: x is the offset, y the elevation.</summary>
    public class Point
    {
        internal Point(int index, double x, double y, string[] codes) { Index = index; X = x; Y = y; Codes = codes; }
        public int Index { get; }
        public double X { get; }
        public double Y { get; }
        public string[] Codes { get; }
    }

    public class Link
    {
        internal Link(int index, Point startPoint, Point endPoint, string[] codes) { Index = index; StartPoint = startPoint; EndPoint = endPoint; Codes = codes; }
        public int Index { get; }
        public Point StartPoint { get; }
        public Point EndPoint { get; }
        public string[] Codes { get; }
    }

    public class Shape
    {
        internal Shape(Link[] links, string code) { Links = links; Code = code; }
        public Link[] Links { get; }
        public string Code { get; }
    }

    /// <summary>What is drawn, kept in order.</summary>
    public class PointCollection : ReadOnlyCollection<Point>
    {
        internal PointCollection() : base(new List<Point>()) { }
        public Point Add(double x, double y, string[] codes) { var p = new Point(Count, x, y, codes); Items.Add(p); return p; }
    }

    public class LinkCollection : ReadOnlyCollection<Link>
    {
        internal LinkCollection() : base(new List<Link>()) { }
        public Link Add(Point startPoint, Point endPoint, string[] codes) { var l = new Link(Count, startPoint, endPoint, codes); Items.Add(l); return l; }
    }

    public class ShapeCollection : ReadOnlyCollection<Shape>
    {
        internal ShapeCollection() : base(new List<Shape>()) { }
        public Shape Add(Link[] links, string code) { var s = new Shape(links.ToArray(), code); Items.Add(s); return s; }
    }
}
