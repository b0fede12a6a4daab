// Stand-in for the host's geometry API (Autodesk.AutoCAD.Geometry): called members only.
using System;
using System.Globalization;

namespace Autodesk.AutoCAD.Geometry
{
    public partial struct Point2d
    {
        public Point2d(double x, double y) { X = x; Y = y; }
        public double X { get; }
        public double Y { get; }
        public override string ToString() => string.Format(CultureInfo.InvariantCulture, "({0},{1})", X, Y);
        internal static Point2d Parse(string text)
        {
            string[] v = text.Split(',');
            return new Point2d(double.Parse(v[0], CultureInfo.InvariantCulture), double.Parse(v[1], CultureInfo.InvariantCulture));
        }
    }

    public partial struct Point3d
    {
        public Point3d(double x, double y, double z) { X = x; Y = y; Z = z; }
        public double X { get; }
        public double Y { get; }
        public double Z { get; }
        public override string ToString() => string.Format(CultureInfo.InvariantCulture, "({0},{1},{2})", X, Y, Z);
        internal static Point3d Parse(string text)
        {
            string[] v = text.Split(',');
            double z = v.Length > 2 ? double.Parse(v[2], CultureInfo.InvariantCulture) : 0;
            return new Point3d(double.Parse(v[0], CultureInfo.InvariantCulture), double.Parse(v[1], CultureInfo.InvariantCulture), z);
        }
    }
}
