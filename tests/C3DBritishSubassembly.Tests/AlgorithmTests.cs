/*
 * Checks Algorithm.Intersect against a 2 by 2 square for three kinds of line. A ray gives back one
 * point or throws. A segment or a polyline gives back a collection of hits, which may be empty.
 */
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.Runtime;
using Xunit;

namespace C3DBritishSubassembly.Tests
{
    public class AlgorithmTests
    {
        /// <summary>
        /// A closed square: the last vertex repeats the first, so the four edges are the pairs of
        /// consecutive points.
        /// </summary>
        private static Point2dCollection Square()
            => new Point2dCollection { new Point2d(0, 0), new Point2d(2, 0), new Point2d(2, 2), new Point2d(0, 2), new Point2d(0, 0) };

        [Fact]
        public void RayMeetsThePolygonOrThrowsInvalidLocation()
        {
            // The ray starts inside at (1,1) and heads along +X, so it meets the right edge x=2 at
            // (2,1).
            Point2d hit = Algorithm.Intersect(new Ray2d(new Point2d(1, 1), new Vector2d(1, 0)), Square());
            Assert.Equal(2, hit.X, 9);
            Assert.Equal(1, hit.Y, 9);

            // From (3,1), outside and heading away, the ray meets no edge; this is reported by
            // throwing a SubassemblyException with InvalidLocation, not by returning a point.
            var ex = Assert.Throws<SubassemblyException>(() => Algorithm.Intersect(new Ray2d(new Point2d(3, 1), new Vector2d(1, 0)), Square()));
            Assert.Equal(CorridorError.InvalidLocation, ex.ErrorType);
        }

        [Fact]
        public void SegmentMeetsThePolygonOnlyWithinItsEnds()
        {
            // From (1,1) to (1,3) the segment crosses the top edge y=2 once. The next segment ends
            // at y=1.5, stays inside and gives no hit.
            Point2d hit = Assert.Single(Algorithm.Intersect(new LineSegment2d(new Point2d(1, 1), new Point2d(1, 3)), Square()));
            Assert.Equal(1, hit.X, 9);
            Assert.Equal(2, hit.Y, 9);
            Assert.Empty(Algorithm.Intersect(new LineSegment2d(new Point2d(1, 1), new Point2d(1, 1.5)), Square()));
        }

        [Fact]
        public void PolylineMeetsThePolygonOnItsFirstCrossingSegment()
        {
            // Only the middle piece, (1.5,1.5) to (1.5,3), crosses the square: the first piece
            // lies inside and the last lies outside, so there is exactly one hit, at (1.5,2).
            var polyline = new Point2dCollection { new Point2d(0.5, 0.5), new Point2d(1.5, 1.5), new Point2d(1.5, 3), new Point2d(3, 3) };
            Point2d hit = Assert.Single(Algorithm.Intersect(polyline, Square()));
            Assert.Equal(1.5, hit.X, 9);
            Assert.Equal(2, hit.Y, 9);
        }
    }
}
