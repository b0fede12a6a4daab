/*
 * Names the two sides, right or left, a placement can take.
 */
using System.Windows;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.Runtime;

namespace C3DBritishSubassembly
{
    internal enum PlacementSide
    {
        Right,
        Left
    }
}
