/*
 * Abstract base for logical steps that own exactly one point, identified by the string PointId,
 * and depend on a single reference point. It supplies the point-id bookkeeping used when ids are
 * assigned, renumbered or listed. It also holds the layout deltas that subclasses read in layout
 * mode, and a point label that subclasses extend through ExtendedLabelText.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

using SybeTraAppUtils.Conversion;

using BelviRen.Enumerations;

using BelviRen.SaGeometryBase;

using BelviRen.GsaGeometry;

namespace BelviRen.GsaGeometry
{
    [Serializable()]
    public abstract class SinglePointFlowBase : Logical.LogicalGeometryBase
    {
        public SinglePointFlowBase()
            : base()
        {
            // "-1" means no id has been assigned yet; SetMyPointIds replaces it.
            PointId                = "-1";
            LayoutDeltaOffset      = "0";
            LayoutDeltaElevation   = "0";
         }

        [Param("Layout Delta Offset", ParamAttribute.ParamTypeEnum.LayoutDeltaOffset, Category = "Layout Geometry")]
        public string LayoutDeltaOffset { get; set; }

        [Param("Layout Delta Elevation", ParamAttribute.ParamTypeEnum.LayoutDeltaElevation, Category = "Layout Geometry")]
        public string LayoutDeltaElevation { get; set; }

        [Param("Point Id",ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string PointId { get; set; }

        virtual protected string ExtendedLabelText()
        {
            return string.Empty;
        }
        
        /// <summary>
        /// Returns text only for this step's own point; for example, PointId "5" in Not with
        /// reference "2" gives "(5)Not[2]", and any other id gives an empty string.
        /// </summary>
        public override string GetPointLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod )
        {
            string strRetVal = string.Empty;

            if (Id == PointId)
            {
                StringBuilder sbTmp = new StringBuilder();
                sbTmp = sbTmp.Append("(" + PointId + ")");
                sbTmp.Append(ExtendedLabelText());
                strRetVal = sbTmp.ToString();
                sbTmp.Length = 0;
                sbTmp = null;
            }

            return strRetVal;

        }

        #region IHasMyPointIds_Members

        public override List<string> GetMyPointIds()
        {
            return (new string[] { PointId}).ToList<string>();
        }

        public override void SetMyPointIds(int seed)
        {
            // The seed becomes the id directly, since only one point is owned.
            PointId = seed.ToString();
        }

        public override void OffsetPointIds(int Offset,int StartAt)
            {
                int intCurrentId = -1;

                // Ids at or above StartAt shift by Offset; for example, "12" with Offset 3 and
                // StartAt 10 becomes "15", while "8" and non-numeric ids stay unchanged.
                if  ((int.TryParse(PointId,out intCurrentId)) &&
				     (intCurrentId >= StartAt))
                {                    
                    intCurrentId += Offset;
                    PointId = intCurrentId.ToString();
                }
            }


        #endregion
        #region IHasMyRefPointIds_Members


        public override IEnumerable<string> GetMyRefPointIds()
        {
            return new string[] { RefPoint };
        }


        #endregion

    }
}
