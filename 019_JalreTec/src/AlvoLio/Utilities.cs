/*
 * Static helpers for Civil 3D pipe network code: they open entities through the working database's
 * transaction manager, look up names in part parameter collections, pick the highest or lowest
 * pipe connected to a structure, and compare doubles within a fixed tolerance. The opening helpers
 * turn any failure into null, and GetCurrentPipe, GetLowestPipe and GetHighestPipe open pipes for
 * write through them. The elevation helpers treat a pipe end's Z as the pipe's centre and add or
 * subtract half the outer diameter.
 */
using System;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.Runtime;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Geometry;
using AC = Autodesk.AutoCAD.ApplicationServices.Application;
using Entity = Autodesk.Civil.DatabaseServices.Entity;
using TransactionManager = Autodesk.AutoCAD.DatabaseServices.TransactionManager;

namespace AlvoLio
{
    public class Utilities
    {
        /// <summary>
        /// Returns the network state of the active Civil 3D document, which holds the current pipe
        /// id read by GetCurrentPipe and the LastPipeElevation written by UpdateLastPipeElevation.
        /// </summary>
        public static PipeNetworkState GetNetworkState()
        {
            return CivilApplication.ActiveDocument.NetworkState;
        }

        /// <summary>
        /// Every open in this class goes through the working database's transaction manager, not
        /// one taken from the active document.
        /// </summary>
        static TransactionManager GetTM()
        {
            return HostApplicationServices.WorkingDatabase.TransactionManager;
        }

        /// <summary>
        /// Opens the id for read and casts it to a Civil Entity. An exception from GetObject and an
        /// object of another type both yield null, so callers cannot tell a failed open from a
        /// wrong type.
        /// </summary>
        public static Entity CreateReadOnlyEntity(ObjectId id)
        {
            Entity entity = null;
            try
            {
                entity = GetTM().GetObject(id, OpenMode.ForRead) as Entity;
            }
            catch ( System.Exception)
            {
                entity = null;
            }
            return entity;
        }

        /// <summary>
        /// The write counterpart of CreateReadOnlyEntity: it opens the id for write, and both an
        /// exception and a non-Entity object give null.
        /// </summary>
        public static Entity CreateWritableEntity(ObjectId id)
        {
            Entity entity = null;
            try
            {
                entity = GetTM().GetObject(id, OpenMode.ForWrite) as Entity;
            }
            catch (System.Exception)
            {
                entity = null;
            }
            return entity;
        }

        /// <summary>
        /// Opens the pipe that the network state marks as current, for write. The result is null
        /// when the id cannot be opened or is not a Pipe.
        /// </summary>
        public static Pipe GetCurrentPipe(PipeNetworkState oNetworkState)
        {
            Pipe oPipe = CreateWritableEntity(oNetworkState.CurrentPipeId) as Pipe;
            return oPipe;
        }

        /// <summary>
        /// Does a linear, case-sensitive scan that compares each item's DisplayName with strKey,
        /// and a null collection counts as not containing it. The Long and Bool versions below
        /// repeat this scan for their own collection types.
        /// </summary>
        public static bool DoubleMapContainsKey(ParamDoubleCollection paramMap, string strKey)
        {
            if (paramMap == null)
                return false;

            for (int i = 0; i <= paramMap.Count - 1; i++)
                if (paramMap[i].DisplayName == strKey)
                    return true;
            return false;
        }

        public static bool LongMapContainsKey(ParamLongCollection paramMap, string strKey)
        {
            if (paramMap == null)
                return false;

            for (int i = 0; i <= paramMap.Count - 1; i++)
                if (paramMap[i].DisplayName == strKey)
                    return true;
            return false;
        }

        public static bool BoolMapContainsKey(ParamBoolCollection paramMap, string strKey)
        {
            if (paramMap == null)
                return false;

            for (int i = 0; i <= paramMap.Count - 1; i++)
                if (paramMap[i].DisplayName == strKey)
                    return true;
            return false;
        }

        /// <summary>
        /// Gives the inner radius: the outer diameter less both walls, halved. For an outer
        /// diameter of 1.0 and a wall of 0.1, (1.0 - 0.2) / 2 gives 0.4. A null pipe returns 0.
        /// </summary>
        public static double GetRadiusOfPipe(Pipe oPipe)
        {
            double dRadius = 0;
            if ( oPipe == null)
            {
                return dRadius;
            }
            dRadius = (oPipe.OuterDiameterOrWidth - oPipe.WallThickness * 2) / 2;
            return dRadius;
        }

        /// <summary>
        /// Picks the connected pipe whose top at its lower end is lowest. On an exact tie, the one
        /// whose top at its higher end is lower wins. Pipes that fail to open or are not Pipe
        /// objects are skipped, and a structure with no usable pipe returns null. Example: pipe A
        /// with end Z 10 and 12 and pipe B with end Z 10 and 11, both of diameter 1, tie at 10.5,
        /// so B wins because 11.5 &lt; 12.5.
        /// </summary>
        public static Pipe GetLowestPipe(Structure structure)
        {
            Pipe pipeLowest = null;
            if (structure == null)
                return null;

            for (int i=0; i<structure.ConnectedPipesCount; i++)
            {
                Pipe pipe = CreateWritableEntity(structure.get_ConnectedPipe(i)) as Pipe;
                if (pipe != null )
                {
                    // The first pipe that opens becomes the candidate. Later pipes replace it only
                    // on strictly lower values, so among fully equal pipes the lowest connection
                    // index is kept.
                    if (pipeLowest == null)
                        pipeLowest = pipe;
                    else if (GetPipeTop(pipe, Math.Min(pipe.StartPoint.Z, pipe.EndPoint.Z)) < GetPipeTop(pipeLowest, Math.Min(pipeLowest.StartPoint.Z, pipeLowest.EndPoint.Z)))
                        pipeLowest = pipe;
                    else if (GetPipeTop(pipe, Math.Min(pipe.StartPoint.Z, pipe.EndPoint.Z)) == GetPipeTop(pipeLowest, Math.Min(pipeLowest.StartPoint.Z, pipeLowest.EndPoint.Z))
                        && GetPipeTop(pipe, Math.Max(pipe.StartPoint.Z, pipe.EndPoint.Z)) < GetPipeTop(pipeLowest, Math.Max(pipeLowest.StartPoint.Z, pipeLowest.EndPoint.Z)))
                        pipeLowest = pipe;
                }
            }
            return pipeLowest;
        }

        /// <summary>
        /// Mirrors GetLowestPipe: the highest top at the higher end wins, and ties are broken by
        /// the higher top at the lower end. Each candidate is opened for write.
        /// </summary>
        public static Pipe GetHighestPipe(Structure structure)
        {
            Pipe pipeHighest = null;
            if (structure == null)
                return null;

            for (int i = 0; i < structure.ConnectedPipesCount; i++)
            {
                Pipe pipe = CreateWritableEntity(structure.get_ConnectedPipe(i)) as Pipe;
                if (pipe != null)
                {
                    if (pipeHighest == null)
                        pipeHighest = pipe;
                    else if (GetPipeTop(pipe, Math.Max(pipe.StartPoint.Z, pipe.EndPoint.Z)) > GetPipeTop(pipeHighest, Math.Max(pipeHighest.StartPoint.Z, pipeHighest.EndPoint.Z)))
                        pipeHighest = pipe;
                    else if (GetPipeTop(pipe, Math.Max(pipe.StartPoint.Z, pipe.EndPoint.Z)) == GetPipeTop(pipeHighest, Math.Max(pipeHighest.StartPoint.Z, pipeHighest.EndPoint.Z))
                        && GetPipeTop(pipe, Math.Min(pipe.StartPoint.Z, pipe.EndPoint.Z)) > GetPipeTop(pipeHighest, Math.Min(pipeHighest.StartPoint.Z, pipeHighest.EndPoint.Z)))
                        pipeHighest = pipe;
                }
            }
            return pipeHighest;
        }

        /// <summary>
        /// Records the Z of the pipe's downstream end in the network state: EndPoint for
        /// start-to-end flow and StartPoint for end-to-start. Any other flow direction leaves
        /// LastPipeElevation unchanged.
        /// </summary>
        static void UpdateLastPipeElevation(PipeNetworkState oNetworkState, Pipe oPipe)
        {
            if (oPipe.FlowDirection == FlowDirectionType.StartToEnd)
            {
                oNetworkState.LastPipeElevation = oPipe.EndPoint.Z;
            }
            else if (oPipe.FlowDirection == FlowDirectionType.EndToStart)
            {
                oNetworkState.LastPipeElevation = oPipe.StartPoint.Z;
            }
        }

        /// <summary>
        /// Values less than 0.0001 apart count as equal. For example, 4 and 4.000001 differ by
        /// 0.000001 and are equal, while 4 and 4.001 are not.
        /// </summary>
        public static bool FuzzyEqualTo(double dVal, double dValue2)
        {
            const double delta = 0.0001;
            return (Math.Abs(dVal - dValue2) < delta);
        }

        /// <summary>
        /// Returns true only when the left value is strictly smaller and also outside the
        /// tolerance. So FuzzyLessThan(3.9, 4) is true, but FuzzyLessThan(3.99999, 4) is false.
        /// </summary>
        public static bool FuzzyLessThan(double dLeftVal, double dRightVal)
        {
            if ((dLeftVal < dRightVal) && (!FuzzyEqualTo(dLeftVal, dRightVal)))
                return true;
            else
                return false;
        }

        /// <summary>
        /// The greater-than counterpart, with the same rule of being strictly greater and outside
        /// the tolerance.
        /// </summary>
        public static bool FuzzyGreaterThan(double dLeftVal, double dRightVal)
        {
            if ((dLeftVal > dRightVal) && (!FuzzyEqualTo(dLeftVal, dRightVal)))
                return true;
            else
                return false;
        }

        /// <summary>
        /// Trace: FuzzyLessThan(3.9, 4) is true, so faceValue becomes 4 and the next three checks
        /// are false. With 4.000001, all four checks are false because the gap is under the
        /// tolerance, so faceValue stays 4.000001.
        /// </summary>
        public void TestFuzzyLogic()
        {
            double theValue = 4;
            double faceValue = 3.9;

            if (FuzzyLessThan(faceValue, theValue))
                faceValue = theValue;

            if (FuzzyLessThan(theValue, faceValue))
                faceValue = theValue;

            if (FuzzyGreaterThan(faceValue, theValue))
                faceValue = theValue;

            if (FuzzyGreaterThan(theValue, faceValue))
                faceValue = theValue;

            faceValue = 4.000001;
            if (FuzzyLessThan(faceValue, theValue))
                faceValue = theValue;

            if (FuzzyLessThan(theValue, faceValue))
                faceValue = theValue;

            if (FuzzyGreaterThan(faceValue, theValue))
                faceValue = theValue;

            if (FuzzyGreaterThan(theValue, faceValue))
                faceValue = theValue;
        }

        /// <summary>
        /// Treats center as the centreline elevation and adds half the outer diameter, so center
        /// 100 and diameter 2 give 101. GetPipeBottom subtracts the same half, giving 99.
        /// </summary>
        public static double GetPipeTop(Pipe pipe, double center)
        {
            return center + pipe.OuterDiameterOrWidth / 2;
        }

        public static double GetPipeBottom(Pipe pipe, double center)
        {
            return center - pipe.OuterDiameterOrWidth / 2;
        }

        public static void PrintPartFields(Part part)
        {
            var colFields = part.PartData.GetAllDataFields();
            foreach (PartDataField dataField in colFields)
            {
            }
        }
    }
}
