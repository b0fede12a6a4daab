/*
 * Draws a filled flat-top edging cross-section whose depth comes from the EdgingType input, with
 * its upward face height from EdgingFace. DrawImplement gets the dimensions in metres from
 * GetDimensions and builds one coded SubassemblyPath, mirrored in x for the left side.
 * GetDimensions may write EdgingFace back to the corridor state, so a user sees the face height
 * that was actually used.
 */
using System.Windows;
using System.Windows.Media;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.Civil.Roadway.DatabaseServices;
using Autodesk.Civil.DatabaseServices;

using Autodesk.Civil.Runtime;


namespace C3DBritishSubassembly
{
    public class BritishFlatTopEdgings : SubassemblyBase 
    {
        /// <summary>
        /// Types of the flat top edging
        /// </summary>
        private enum EdgingType
        {
            EF150,
            EF200,
            EF250
        }

        /// <summary>
        /// Create input paramters
        /// </summary>
        InputParameter<PlacementSide> vSide;
        InputParameter<EdgingType> vEdgingType;
        InputParameter<double> vEdgingFace;

        /// <summary>
        /// Default constructor.
        /// </summary>
        public BritishFlatTopEdgings() : base ()
        {
            vSide = new InputParameter<PlacementSide>("Side", PlacementSide.Left, ContextCorridorState);
            vEdgingType = new InputParameter<EdgingType>("EdgingType", EdgingType.EF150, ContextCorridorState);

            // The default of 0.006 m is the same as the 6 mm face height in the type table.
            vEdgingFace = new InputParameter<double>("EdgingFace", 0.006, ContextCorridorState);
        }

        protected override void DrawImplement()
        {
            double L1, L6, width;
            GetDimensions(out L1, out L6, out width);

            //  Now create the linear outline shapes
            SubassemblyPath oPath = new SubassemblyPath();
            oPath.IsFilled = true;
            if (vSide.Value == PlacementSide.Left)
            {
                Matrix mirror = Matrix.Identity;
                mirror = mirror.MirrorX();
                oPath.Transform = mirror;
            }
            // For EF150 with the default face, the points run (0,0), (0,0.006), (0.05,0.006),
            // (0.05,0), (0.05,-0.144) and (0,-0.144). The edging rises L1 above the channel point
            // and extends L6 below it.
            oPath.Add(0.0, 0.0);
            oPath.AddRelativeToPrevious(0.0, L1);
            oPath.AddRelativeToPrevious(width, 0.0);
            oPath.AddRelativeToPrevious(0.0, -L1);
            oPath.AddRelativeToPrevious(0.0, -L6);
            oPath.AddRelativeToPrevious(-width, 0.0);
            oPath.SetPointCode(0, "EdgeChannel");
            oPath.SetPointCode(1, "TopofEdge");
            oPath.SetPointCode(2, "BackofEdge");
            oPath.SetLinkCode(0, "Top,EdgeFace");
            oPath.SetLinkCode(1, "Top,EdgeFace");
            oPath.SetLinkCode(2, "Top,EdgeFace");
            oPath.SetLinkCode(3, "EdgeFace");
            oPath.SetLinkCode(4, "Datum");
            oPath.SetShapeCode("FlatEdge");
            oPath.Draw(ContextCorridorState);
        }

        /// <summary>
        /// The lengths are filled in millimetres and then divided by 1000. All three types share
        /// the 6 mm face and 50 mm width and differ only in L6.
        /// </summary>
        private void GetDimensions(out double L1, out double L6, out double width)
        {
            // Get mm dimension
            switch (vEdgingType.Value)
            {
                case EdgingType.EF150:
                     L1 = 6;
                     L6 = 144;
                     width = 50;
                     break;

                case EdgingType.EF200:
                     L1 = 6;
                     L6 = 194;
                     width = 50;
                     break;

                case EdgingType.EF250:
                    L1 = 6;
                    L6 = 244;
                    width = 50;
                    break;

                default:
                    throw new SubassemblyException("Wrong enum type");
            }

           L1 = L1 / 1000;
           L6 = L6 / 1000;
           width = width / 1000;

           // A positive EdgingFace replaces the table face height, so 0.010 raises the top to y =
           // 0.010 while L6 is unchanged. A zero or negative value keeps the table height and
           // writes it back through the Value setter, so 0 becomes 0.006.
           if (vEdgingFace.Value > 0)
           {
               L1 = vEdgingFace.Value;
           }
           else
           {
               vEdgingFace.Value = L1;
           }
        }
    }
}
