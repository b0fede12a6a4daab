using System;
using System.Windows;
using System.Windows.Media;

using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.Roadway.DatabaseServices;
using Autodesk.Civil.Land.DatabaseServices;
using Point = System.Windows.Point;

namespace C3DBritishSubassembly
{
    // extension methods must be defined in a static class
    internal static class ExtensionMethods
    {
        // This is the extension method.
        // The first parameter takes the "this" modifier
        // and specifies the type for which the method is defined.
        public static AlignmentSide ToAlignmentSide(this PlacementSide vSide) 
        {
            // Any value other than Left maps to the right side.
            if (vSide == PlacementSide.Left)
            {
                return AlignmentSide.AlignmentLeft;
            }
            else
            {
                return AlignmentSide.AlignmentRight;
            }
        }

        public static PlacementSide ToPlacementSide(this AlignmentSide alignSide)
        {
            // Any value other than AlignmentLeft maps to the right side.
            if (alignSide == AlignmentSide.AlignmentLeft)
            {
                return PlacementSide.Left;
            }
            else{
                return PlacementSide.Right;
            }
        }

        /// <summary>
        /// Clone a IPoint. Used for input and output.
        /// </summary>
        /// <param name="pt"></param>
        /// <returns></returns>
        public static PointInMem DeepClone(this IPoint pt)
        {
            // Copies the coordinates into a new PointInMem, so later edits to the copy leave the
            // source point unchanged.
            PointInMem newpt = new PointInMem();
            newpt.Offset = pt.Offset;
            newpt.Elevation = pt.Elevation;
            newpt.Station = pt.Station;

            return newpt;
        }

        public static Point ToWPFPoint(this Point2d pt)
        {
            Point wpfPt = new Point(pt.X, pt.Y);
            return wpfPt;
        }

        public static Point2d ToAcadPoint(this Point pt)
        {
            Point2d acadPt = new Point2d(pt.X, pt.Y);
            return acadPt;
        }

        public static string[] SplitByComma(this string inString)
        {
            // Empty fields are kept, so "a,,b" gives three entries.
            return inString.Split(new char[]{','});
        }

        /// <summary>
        /// Returns a matrix adapted from the specified Matrix that has its horizontal values mirrored in relation to the central axis.
        /// </summary>
        /// <param name="mat"></param>
        /// <returns></returns>
        public static Matrix MirrorX(this Matrix mat)
        {
            //    [ -1  0   0 ]
            //M = [  0  1   0 ]
            //    [  0  0   1 ]

            Matrix revMat = new Matrix(-1, 0, 0, 1, 0, 0);

            // The mirror is applied after mat. For a transform that is only the mirror, x becomes
            // -x and y is kept.
            Matrix newMatrix = Matrix.Multiply(mat, revMat);
            return newMatrix;
        }
    }
}
