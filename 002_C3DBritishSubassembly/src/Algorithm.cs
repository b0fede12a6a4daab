using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.Runtime;

namespace C3DBritishSubassembly
{
    public class Algorithm 
    {
        #region Intersect

        /// <summary>
        /// Given a point and a direction to form a ray, find the intersection between this ray and a set of points.
        /// The ray is not definate
        /// </summary>
        /// <param name="r"></param>
        /// <param name="points"></param>
        /// <returns></returns>
        static public  Point2d Intersect(Ray2d r, Point2dCollection points)
        {
            // Only consecutive points are joined, so a polygon needs its first point repeated at
            // the end to test the closing edge.
            for (int i = 0; i < points.Count - 1; i++)
            {
                LineSegment2d ls = new LineSegment2d(points[i], points[i + 1]);

                // Returns the hit on the first segment in point order, which need not be the hit
                // nearest the ray's origin.
                Point2d[] ret = r.IntersectWith(ls);
                if (ret != null && ret.Length > 0)
                {
                    return ret[0];
                }
            }
            // No intersection found, throw exception.
            throw new SubassemblyException(CorridorError.InvalidLocation, "No intersection found");
        }

        /// <summary>
        /// Find the intersections between a line and a polygon.
        /// </summary>
        /// <param name="ls"></param>
        /// <param name="points"></param>
        /// <returns></returns>
        static public  Point2d[] Intersect(LineSegment2d ls, Point2dCollection points)
        {
            for (int i = 0; i < points.Count - 1; i++)
            {
                LineSegment2d tarLine = new LineSegment2d(points[i], points[i + 1]);

                // Returns only the intersections with the first segment that is hit, not all of
                // them.
                Point2d[] ret = ls.IntersectWith(tarLine);
                if (ret != null && ret.Length > 0)
                {
                    return ret;
                }
            }
            return new Point2d[0];
        }

        /// <summary>
        /// Find the intersections between a polyline and a polygon.
        /// </summary>
        /// <param name="source"></param>
        /// <param name="target"></param>
        /// <returns></returns>
        static public Point2d[] Intersect(Point2dCollection source, Point2dCollection target)
        {
            // Scans the source in order and returns the first segment's hits against the target;
            // an empty array means no intersection.
            for (int i = 0; i < source.Count - 1; i++)
            {
                LineSegment2d tarLine = new LineSegment2d(source[i], source[i + 1]);

                Point2d[] ret = Intersect(tarLine, target);
                if (ret.Length > 0)
                {
                    return ret;
                }
            }
            return new Point2d[0];
        }
        #endregion
    }
}
