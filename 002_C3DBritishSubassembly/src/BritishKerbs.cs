/*
 * Draws a filled kerb cross-section chosen by the KerbType input, with its face height adjustable
 * through KerbFace and mirrored in x for the left side. Before DrawImplement runs, the base Draw
 * loads the three InputParameter fields from the corridor state. GetCurbDimension converts the
 * millimetre table for the selected type into metres and checks KerbFace against that type's
 * limits. It writes back the face height actually used, and DrawImplement then builds and draws
 * one five-point coded SubassemblyPath.
 */
using System.Windows ;
using System.Windows.Media;
using Autodesk.AutoCAD.DatabaseServices ;      
using Autodesk.Civil.Roadway.DatabaseServices ;
using Autodesk.Civil.DatabaseServices; 
using Autodesk.AutoCAD.Geometry ;
using Autodesk.AutoCAD.EditorInput;

using Autodesk.Civil.Runtime;
using Autodesk.Civil.ApplicationServices;

namespace C3DBritishSubassembly
{
    public class BritishKerbs : SubassemblyBase
    {
        /// <summary>
        /// Create input paramters
        /// </summary>
        InputParameter<PlacementSide> vSide;
        InputParameter<KerbType> vKerbType;
        InputParameter<double> vKerbFace;

        /// <summary>
        /// Types of the kerb
        /// </summary>
        private enum KerbType
        {
            HB1150x305,
            HB2125x255,
            HB3125x150,

            SP125x255,
            SP125x150,

            BN150x305,
            BN125x255,
            BN125x150
        }

        /// <summary>
        /// Default constructor.
        /// </summary>
       
        public BritishKerbs() 
        {
            vSide = new InputParameter<PlacementSide>("Side", PlacementSide.Left, ContextCorridorState);
            vKerbType = new InputParameter<KerbType>("KerbType", KerbType.HB1150x305, ContextCorridorState);

            vKerbFace = new InputParameter<double>("KerbFace", 0.125, ContextCorridorState);
        }

        protected override void DrawImplement()
        {
            BritishKerbs.KerbDimension oDimension = this.GetCurbDimension();

            //  Now create the linear outline shapes
            SubassemblyPath oPath = new SubassemblyPath();

            oPath.IsFilled = true;
            // The front point sits at the channel point, the top front point is offset by
            // KerbWidth and raised by KerbHeight, and the back runs down L3 from the top. For
            // HB1150x305 with the default face of 0.125, the points are (0,0), (0.023,0.125),
            // (0.15,0.125), (0.15,-0.18) and (0,-0.18).
            oPath.Add(0, 0);
            oPath.Add(oDimension.KerbWidth, oDimension.KerbHeight);     
            oPath.Add(oDimension.L4, oDimension.KerbHeight);                                
            oPath.Add(oDimension.L4, oDimension.KerbHeight - oDimension.L3);                            
            oPath.Add(0, oDimension.KerbHeight - oDimension.L3);           
       
            // MirrorX negates x, so a left-side kerb extends toward negative offsets.
            if (vSide.Value == PlacementSide.Left)
            {
                Matrix mirror = Matrix.Identity;
                mirror = mirror.MirrorX();
                oPath.Transform = mirror;
            }
            oPath.SetPointCode(0, "KerbChannel");
            oPath.SetPointCode(1, "TopofKerb");
            oPath.SetPointCode(2, "BackofKerb");
            oPath.SetLinkCode(0, "Top,Kerb");
            oPath.SetLinkCode(1, "Top,Kerb");
            oPath.SetLinkCode(3, "Datum");
            oPath.SetShapeCode("Kerb");
            oPath.Draw(ContextCorridorState);
        }

        private BritishKerbs.KerbDimension GetCurbDimension()
        {
            BritishKerbs.KerbDimension oDimension = new BritishKerbs.KerbDimension();

            // The table holds millimetres. The BN types have a 6 mm face and no real splay, the HB
            // types have a 105 mm face with a 23 mm splay, and the SP types use 75 mm for both.
            switch (vKerbType.Value)
            {
                case KerbType.BN125x150:
                    oDimension.L4 = 125;
                    oDimension.L3 = 150;
                    oDimension.KerbWidth = 6;
                    oDimension.KerbHeight = 6;
                    break;

                case KerbType.BN125x255:
                    oDimension.L4 = 125;
                    oDimension.L3 = 255;
                    oDimension.KerbWidth = 6;
                    oDimension.KerbHeight = 6;
                    break;

                case KerbType.BN150x305:
                    oDimension.L4 = 150;
                    oDimension.L3 = 305;
                    oDimension.KerbWidth = 6;
                    oDimension.KerbHeight = 6;
                    break;

                case KerbType.HB1150x305:
                    oDimension.L4 = 150;
                    oDimension.L3 = 305;
                    oDimension.KerbWidth = 23;
                    oDimension.KerbHeight = 105;
                    break;

                case KerbType.HB2125x255:
                    oDimension.L4 = 125;
                    oDimension.L3 = 255;
                    oDimension.KerbWidth = 23;
                    oDimension.KerbHeight = 105;
                    break;

                case KerbType.HB3125x150:
                    oDimension.L4 = 125;
                    oDimension.L3 = 150;
                    oDimension.KerbWidth = 23;
                    oDimension.KerbHeight = 105;
                    break;

                case KerbType.SP125x150:
                    oDimension.L4 = 125;
                    oDimension.L3 = 150;
                    oDimension.KerbWidth = 75;
                    oDimension.KerbHeight = 75;
                    break;

                case KerbType.SP125x255:
                    oDimension.L4 = 125;
                    oDimension.L3 = 255;
                    oDimension.KerbWidth = 75;
                    oDimension.KerbHeight = 75;
                    break;

                default:
                    throw new SubassemblyException("KerbType enum wrong");
            }

            // Dividing by 1000 turns, for example, an L3 of 305 into 0.305 m.
            oDimension.KerbHeight = oDimension.KerbHeight / 1000;
            oDimension.KerbWidth = oDimension.KerbWidth / 1000;
            oDimension.L3 = oDimension.L3 / 1000;
            oDimension.L4 = oDimension.L4 / 1000;
            
            // Check for kerb face
            if (vKerbFace.Value > oDimension.KerbHeight && vKerbFace.Value < oDimension.L3)
            {
                oDimension.KerbHeight = vKerbFace.Value;
            }
            else
            {
                vKerbFace.Value = oDimension.KerbHeight;

            }
            return oDimension;
        }

        /// <summary>
        /// L4 is the x of the back face and L3 the vertical drop from the top to the bottom.
        /// KerbWidth and KerbHeight place the top front point relative to the channel point, and
        /// all four hold metres once GetCurbDimension returns.
        /// </summary>
        private struct KerbDimension
        {
            public double KerbHeight;
            public double KerbWidth;
            public double L3;
            public double L4;
        }

    }
}
