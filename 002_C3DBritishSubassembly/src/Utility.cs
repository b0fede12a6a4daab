using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.Geometry;

using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.Civil.Roadway.DatabaseServices;
using Autodesk.Civil.Land.DatabaseServices;
using Autodesk.Civil.Runtime;
using Autodesk.Civil.ApplicationServices;


namespace C3DBritishSubassembly 
{
    /// <summary>
    /// Helpers for working with corridor state, alignments and surfaces.
    /// </summary>
    internal static class Utility
    {
        /// <summary>
        /// Adjust the offset.
        /// </summary>
        /// <param name="oRwyState"></param>
        /// <param name="dOffset"></param>
        static public double   AdjustOffset(  CorridorState oRwyState, double dOffset) 
        {
		    // Assume the input off set maybe 0
		    double offset = 0;
		
		    if(oRwyState == null)
			    throw new System.ArgumentNullException("oRwyState"); 

		    // In layout mode there is no baseline context, so the offset is returned unchanged.
		    if(oRwyState.Mode == CorridorMode.Layout)
            {
			    offset = dOffset;
            }
		    else if(oRwyState.CurrentAlignmentIsOffsetAlignment &
			      oRwyState.CurrentAssemblyOffsetIsFixed)
            {
			    // On a fixed-offset offset alignment the assembly's fixed offset is added, for
			    // example 2.0 plus 3.5 gives 5.5.
			    offset = dOffset + oRwyState.CurrentAssemblyFixedOffset;
            }
		    else
            {
			    offset = dOffset;
            }
            return offset;
	    }

        /// <summary>
        /// Get the alignment and origin point information from CorridorState
        /// </summary>
        /// <param name="rwState"></param>
        /// <param name="oAlignmentId"></param>
        /// <param name="oOrigin"></param>
        static public void GetAlignmentAndOrigin( CorridorState rwState,  ref ObjectId oAlignmentId,  ref PointInMem oOrigin)
        {
            if (rwState == null) {
                throw new System.ArgumentNullException("rwState");
            }
            
		    // A null origin gets a new point, but only the ref variable here receives it.
		    if(oOrigin == null)
			    oOrigin = new PointInMem();
		
            // Layout mode
            if (rwState.Mode == CorridorMode.Layout){
                oOrigin.Station = 0;
                oOrigin.Offset = 0;
                oOrigin.Elevation = 0;
                return;
            }

            bool offsetAlignment = false;
            offsetAlignment = (rwState.CurrentAlignmentIsOffsetAlignment &
            rwState.CurrentAssemblyOffsetIsFixed);

            // Origin point not zero, or need calculate add-on 
            oOrigin.Station = rwState.CurrentStation;
            // A fixed offset on an offset alignment is measured from the baseline, so both the
            // offset and the elevation include the fixed assembly values.
            if(offsetAlignment){
                oAlignmentId = rwState.CurrentBaselineId;
                oOrigin.Offset = (rwState.CurrentOffset +
                rwState.CurrentAssemblyFixedOffset);
                oOrigin.Elevation = (rwState.CurrentElevation +
                rwState.CurrentAssemblyFixedElevation);
            }
            else{
                oAlignmentId = rwState.CurrentAlignmentId;
                oOrigin.Offset = rwState.CurrentOffset;
                oOrigin.Elevation = rwState.CurrentElevation;
            }         
        }

        /// <summary>
        /// 转换station和offset为平面坐标格式
        /// </summary>
        /// <param name="surfaceId"></param>
        /// <param name="alignmentId"></param>
        /// <param name="stationOnAlignment"></param>
        /// <param name="offsetToAlignment"></param>
        /// <returns></returns>
        static public double CalcElevationOnSurface(ObjectId surfaceId, ObjectId alignmentId,
                                                    double stationOnAlignment, double offsetToAlignment)
        {
            Autodesk.Civil.Land.DatabaseServices.Surface oSurface = null;
            Alignment oAlignment = null;
            double x = 0.0;
            double y = 0.0;

            // The objects are opened through the working database's transaction manager, so this
            // must run inside an active transaction.
            Database oDb = HostApplicationServices.WorkingDatabase;
            TransactionManager tm = oDb.TransactionManager;

            oSurface = tm.GetObject(surfaceId, OpenMode.ForRead, false, false) as Autodesk.Civil.Land.DatabaseServices.Surface;
            oAlignment = tm.GetObject(alignmentId, OpenMode.ForRead, false, false) as Alignment;

            // Converts the station and offset to plan x and y, then reads the surface elevation at
            // that point; the call throws when the point lies off the surface.
            oAlignment.PointLocation(stationOnAlignment, offsetToAlignment, ref x, ref y); 

            return oSurface.FindElevationAtXY(x, y);
        }
        
        /// <summary>
        /// Calculates the offset of the point to another alignment.
        /// </summary>
        /// <param name="thisAlignmentId"></param>
        /// <param name="stationOnThisAlignment"></param>
        /// <param name="offsetTarget"></param>
        /// <param name="enumSide"></param>
        /// <param name="offsetToThisAlignment"></param>
        /// <param name="xOnTarget"></param>
        /// <param name="yOnTarget"></param>
        /// <returns></returns>
        static public bool CalcOffsetToThisAlignment(ObjectId thisAlignmentId, double stationOnThisAlignment,
                                                    ref WidthOffsetTarget offsetTarget,
                                                    AlignmentSide enumSide, ref double offsetToThisAlignment,
                                                    ref double xOnTarget, ref double yOnTarget)
        {
            bool ret = false;

            try
            {
                offsetToThisAlignment = offsetTarget.GetDistanceToAlignment(thisAlignmentId, stationOnThisAlignment, enumSide, ref xOnTarget, ref yOnTarget);

               // The sign is forced from the side: left offsets are negative and right offsets
               // positive, whatever sign the target returns.
               if(enumSide == AlignmentSide.AlignmentLeft)
                   offsetToThisAlignment = -1.0 * System.Math.Abs(offsetToThisAlignment);
               else if(enumSide ==  AlignmentSide.AlignmentRight)
                   offsetToThisAlignment = System.Math.Abs(offsetToThisAlignment);

                ret = true;    // Successfully calculated offset to this alignment
            }
            catch
            {
                ret = false; // Offset Status Invalid
            }
            return ret;
        }

        #region MathFunction

        /// <summary>
        /// This is called to find where a surrounding curve intersect with the surface.
        /// If the subassembly is in the road, then we go outward. Vice versa.
        /// </summary>
        /// <param name="surfaceID"></param>
        /// <param name="alignmentID"></param>
        /// <param name="stationOnAlignment"></param>
        /// <param name="side"></param>
        /// <returns></returns>
        static public IPoint FindSurfaceEndPoint(ObjectId surfaceID, ObjectId alignmentID, double stationOnAlignment, 
            AlignmentSide side)
        {
            /***
             * The idea here is that:
             * 1. First we define a assisting point go very far from the center.
             * 2. Then we draw a line between the center and the assisting point.
             * 3. Since we know the sction line will definatly intersect with the surface
             *      , and the center is align with the surface, we can use this line to search the intersection
             *      point.
             * 4. Repeat the method till the line is short enough.
             */
            double sideDir = 0;
            if (side == AlignmentSide.AlignmentLeft)
                sideDir = -1.0;
            else
                sideDir = 1.0;

            double centerOffset = 0.0;                  // The center offset is 0. Must be. Becasue the order of subassemblies
            double aidOffset = 2000 * sideDir;          // The aiding point with some distance from the center.

            double midOffset = (centerOffset + aidOffset)/2;

            while (Math.Abs(midOffset - centerOffset) > 0.1)
            {
                if (IsPointOnSurface(surfaceID, alignmentID, stationOnAlignment, midOffset))
                {
                    // The survey point is inside the surface
                    centerOffset = midOffset;
                }
                else
                {
                    // The survey point is outside the surface
                    aidOffset = midOffset;
                }

                midOffset = (centerOffset + aidOffset) / 2;
            }

            PointInMem pt = new PointInMem();
            pt.Station = stationOnAlignment;
            // centerOffset is the last offset known to be on the surface, so the result lies
            // inside the surface edge.
            pt.Offset = centerOffset;

            double eleOffstPoint = 0;
            // Sare calculated elevation off centerline point
            eleOffstPoint = CalcElevationOnSurface(surfaceID, alignmentID, 
                stationOnAlignment, centerOffset);          
            pt.Elevation = eleOffstPoint;

            return pt;
        }
        
        /// <summary>
        /// 判断某个点是否在曲面上
        /// </summary>
        /// <param name="surID"></param>
        /// <param name="aliID"></param>
        /// <param name="station"></param>
        /// <param name="offset"></param>
        /// <returns></returns>
        static public bool IsPointOnSurface(ObjectId surID, ObjectId aliID, double station, double offset)
        {
            try
            {
                // Any exception from the elevation lookup counts as off the surface.
                CalcElevationOnSurface(surID, aliID, station, offset);
                return true;
            }
            catch (System.Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// 投影一个曲面在同等Station的情况下的点
        /// </summary>
        /// <param name="cs">CorridorState，用于调用方法</param>
        /// <param name="surfaceId">要投影的曲面对象的ObjectId</param>
        /// <param name="alignmentId">道路中心线的Id</param>
        /// <param name="stationOnAlignment">同等站内</param>
        /// <param name="startOffset">起始点偏距</param>
        /// <param name="endOffset">结束点偏距</param>
        /// <returns></returns>
        static public List<PointInMem> SampleSurface(CorridorState cs, ObjectId surfaceId, ObjectId alignmentId,
                                                     double stationOnAlignment, double startOffset, double endOffset)
        {
            List<PointInMem> retList = new List<PointInMem>();

            PointInMem sur1 = new PointInMem();
            PointInMem sur2 = new PointInMem();
            // Elevation
	        double eleOffstPoint=0;

            sur1.Station = stationOnAlignment;
            sur1.Offset = startOffset;
            try
            {
                // 投影出标高
                eleOffstPoint = CalcElevationOnSurface(surfaceId, alignmentId, stationOnAlignment, startOffset);
                sur1.Elevation = eleOffstPoint;
            }
            catch (Autodesk.Civil.PointNotOnEntityException)
            {
                throw new ArgumentException("startOffset is not on surface");
            }

            sur2.Station = stationOnAlignment;
            sur2.Offset = endOffset;
            try{                      
                    // 投影出标高
                    eleOffstPoint = CalcElevationOnSurface(  surfaceId,alignmentId,stationOnAlignment,endOffset);
                    sur2.Elevation = eleOffstPoint;
            }
            catch (Autodesk.Civil.PointNotOnEntityException)
            {
                throw new ArgumentException("endOffset is not on surface");
            }
            // use the start offset and the end offset to limit the scareh region
            SampledSectionLinkCollection sampleCollection = cs.SampleSection(surfaceId, alignmentId, sur1, sur2);
            // Each sampled link adds its start point, and the end point is added once after the
            // loop, so consecutive points never repeat.
            foreach (SampledSectionLink link in sampleCollection)
            {
                PointInMem newOne = new PointInMem();
                newOne.Station = stationOnAlignment;
                newOne.Offset = link.StartPointOffset;
                newOne.Elevation = link.StartPointElevation;

                retList.Add(newOne);
            }

            // Adding the last point
            PointInMem lastOne = new PointInMem();
            lastOne.Station = sur2.Station;
            lastOne.Offset = sur2.Offset;
            lastOne.Elevation = sur2.Elevation;
            retList.Add(lastOne);
            
            return retList;
        }

        static public List<PointInMem> SampleSurfaceWithFareastOffset(CorridorState cs, ObjectId surfaceId, ObjectId alignmentId,
                                                   double stationOnAlignment, double startOffset, double endOffset)
        {
            return null;

        }
        #endregion
    }
}
