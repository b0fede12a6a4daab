// Stand-in for the host's alignments and surfaces (Autodesk.Civil.Land.DatabaseServices), the
// working database and opening objects through the transaction manager. Called members only.
using System;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public static partial class HostApplicationServices
    {
        public static Database WorkingDatabase => ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database;
    }

    public partial class TransactionManager
    {
        public DBObject GetObject(ObjectId id, OpenMode mode, bool openErased, bool forceOpenOnLockedLayer)
            => new Transaction(database).GetObject(id, mode, openErased);
    }
}

namespace Autodesk.Civil.DatabaseServices
{
    /// <summary>An object of the civil drawing that is drawn.</summary>
    public abstract partial class Entity : AutoCAD.DatabaseServices.Entity { }
}

namespace Autodesk.Civil.Land.DatabaseServices
{
    public enum AlignmentSide { AlignmentLeft, AlignmentRight }

    /// <summary>Stand-in: a straight alignment from StartPoint to EndPoint, stationed from 0 at
    /// its start; offsets are positive to its right.</summary>
    public class Alignment : Civil.DatabaseServices.Entity
    {
        public Point2d StartPoint { get; set; }
        public Point2d EndPoint { get; set; }

        public void PointLocation(double station, double offset, ref double easting, ref double northing)
        {
            double dx = EndPoint.X - StartPoint.X, dy = EndPoint.Y - StartPoint.Y, length = Math.Sqrt(dx * dx + dy * dy);
            if (station < 0 || station > length) throw new PointNotOnEntityException("Station " + station + " is not on the alignment");
            dx /= length;
            dy /= length;
            easting = StartPoint.X + station * dx + offset * dy;
            northing = StartPoint.Y + station * dy - offset * dx;
        }
    }

    /// <summary>Stand-in: a level surface over the rectangle from MinimumPoint to MaximumPoint.</summary>
    public class Surface : Civil.DatabaseServices.Entity
    {
        public Point2d MinimumPoint { get; set; }
        public Point2d MaximumPoint { get; set; }
        public double Elevation { get; set; }

        public double FindElevationAtXY(double x, double y)
        {
            if (x < MinimumPoint.X || x > MaximumPoint.X || y < MinimumPoint.Y || y > MaximumPoint.Y)
                throw new PointNotOnEntityException("The point is not on the surface");
            return Elevation;
        }
    }
}
