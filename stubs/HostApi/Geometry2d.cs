// Stand-in for the host's 2D geometry (Autodesk.AutoCAD.Geometry): point lists, rays and line
// segments, and where they meet. Called members only.
using System.Collections.ObjectModel;

namespace Autodesk.AutoCAD.Geometry
{
    public struct Vector2d
    {
        public Vector2d(double x, double y) { X = x; Y = y; }
        public double X { get; }
        public double Y { get; }
    }

    public class Point2dCollection : Collection<Point2d> { }

    /// <summary>A line through a start point along a direction, bounded at the start (a ray)
    /// and at the end too (a segment).</summary>
    public abstract class LinearEntity2d
    {
        private const double Tolerance = 1e-10;
        private readonly Point2d start;
        private readonly double dx, dy;
        private readonly bool bounded;

        private protected LinearEntity2d(Point2d start, double dx, double dy, bool bounded)
        {
            this.start = start; this.dx = dx; this.dy = dy; this.bounded = bounded;
        }

        /// <summary>The point where the two meet, or none (parallel lines give none).</summary>
        public Point2d[] IntersectWith(LinearEntity2d other)
        {
            double denom = dx * other.dy - dy * other.dx;
            if (denom == 0) return new Point2d[0];
            double wx = other.start.X - start.X, wy = other.start.Y - start.Y;
            double t = (wx * other.dy - wy * other.dx) / denom, u = (wx * dy - wy * dx) / denom;
            if (!Holds(t) || !other.Holds(u)) return new Point2d[0];
            return new[] { new Point2d(start.X + t * dx, start.Y + t * dy) };
        }

        private bool Holds(double t) => t >= -Tolerance && (!bounded || t <= 1 + Tolerance);
    }

    public class Ray2d : LinearEntity2d
    {
        public Ray2d(Point2d basePoint, Vector2d direction) : base(basePoint, direction.X, direction.Y, false) { }
    }

    public class LineSegment2d : LinearEntity2d
    {
        public LineSegment2d(Point2d startPoint, Point2d endPoint) : base(startPoint, endPoint.X - startPoint.X, endPoint.Y - startPoint.Y, true) { }
    }
}
