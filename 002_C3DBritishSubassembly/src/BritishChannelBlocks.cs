/*
 * Draws a filled rectangular channel block cross-section for a corridor, sized by the ChannelType
 * input and mirrored when Side is Left. The base class Draw loads vSide and vChannelType from the
 * corridor state and then calls DrawImplement. DrawImplement gets width and height in metres from
 * GetChannelDimensions, builds one coded SubassemblyPath and draws it.
 */
using System.Windows;
using System.Windows.Media;
using Autodesk.AutoCAD.DatabaseServices;      
using Autodesk.Civil.Roadway.DatabaseServices;
using Autodesk.Civil.DatabaseServices;

using Autodesk.Civil.Runtime;

namespace C3DBritishSubassembly
{
    public class BritishChannelBlocks : SubassemblyBase 
    {
        /// <summary>
        /// Create input paramters
        /// </summary>
        private InputParameter<PlacementSide> vSide;
        private InputParameter<ChannelType> vChannelType;
        
        /// <summary>
        /// Types of the channel block
        /// </summary>
        private enum ChannelType
        {
            CS150x150,
            CS1255x125,
            CS2150x125,
            CBN305x150,
            CBN255x125
        }

        /// <summary>
        /// Default constructor.
        /// </summary>
       
        public BritishChannelBlocks()
        {
            // These names are the keys the base class uses to read and write corridor state
            // parameters. Only private instance InputParameter fields are found by its reflection
            // scan, and enum values are stored as long integers.
            vSide = new InputParameter<PlacementSide>("Side", PlacementSide.Left, ContextCorridorState);
            vChannelType = new InputParameter<ChannelType>("ChannelType", ChannelType.CS150x150, ContextCorridorState);
        }

        protected override void DrawImplement()
        {
            double width, height;
            GetChannelDimensions(out width, out height);

            // The block hangs below the attachment point, with its top edge along y = 0 from x = 0
            // to x = width. For example, CS150x150 gives corners (0,0), (0.15,0), (0.15,-0.15) and
            // (0,-0.15).
            SubassemblyPath oPath = new SubassemblyPath();
            oPath.IsFilled = true;
            oPath.Add(0.0, 0.0);
            oPath.Add(width, 0.0);
            oPath.Add(width, -height);
            oPath.Add(0.0, -height);
            
            oPath.SetPointCode( 0, "FrontChannel");
            oPath.SetPointCode( 1, "BackChannel");
            oPath.SetLinkCode(0, "Top,Channel");
            oPath.SetShapeCode("Channel");

            // MirrorX multiplies by a matrix that negates x, so a left-side block extends to
            // negative offsets.
            if (vSide.Value == PlacementSide.Left)
            {
                Matrix mirror = Matrix.Identity;
                mirror = mirror.MirrorX();
                oPath.Transform = mirror;
            }

            //  Dreaw it!

            oPath.Draw(ContextCorridorState);
        }

        private void GetChannelDimensions(out double width, out double height)
        {
            switch (vChannelType.Value)
            {
                case ChannelType.CBN255x125:
                    width = 255.0;
                    height = 125.0;
                    break;

                case ChannelType.CBN305x150:
                    width = 305.0;
                    height = 150.0;
                    break;

                case ChannelType.CS1255x125:
                    width = 255.0;
                    height = 125.0;
                    break;

                case ChannelType.CS150x150:
                    width = 150.0;
                    height = 150;
                    break;

                case ChannelType.CS2150x125:
                    width = 150.0;
                    height = 125.0;
                    break;

                default:
                    throw new SubassemblyException("Wrong enum type");
            }
            // The table values are millimetres and are divided by 1000 to get metres, so
            // CBN305x150 gives 0.305 by 0.150. An unlisted enum value throws, and the base Draw
            // records that as a corridor error.
            width = width / 1000;
            height = height / 1000;
        }

    }
}
