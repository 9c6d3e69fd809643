/*
 * Shared base for the marked-point geometries that store or read a named point. It holds the name
 * and the Yes/No layout-mode flag, validates the name and builds the point label. Subclasses
 * report through IsGet whether they read or write, which selects the label style. During
 * GetGeometry they pass the name resolved at run time to CacheActualMarkedPointName.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using BelviRen.Enumerations;
using BelviRen.SaGeometryBase;
using BelviRen;
using System.Collections;
using System.Xml.Serialization;
using BelviRen.Autodesk.Civil.Runtime;
using System.Windows;
using static BelviRen.GsaGeometry.GsaGeometryHelper;

namespace BelviRen.GsaGeometry.Points_Complex
{
    [Serializable]    
    [GeometrySubcategory("Marked Point")]
    public abstract class MarkedPointBase : PointGeometryBase
    {
        #region ctor
        public MarkedPointBase()
        {            
            this.MarkedPointName = string.Empty;
            // New instances act in layout mode by default.
            this.ApplyInLayoutMode = "Yes";
        }
        #endregion
        #region Properties
        [Param("Apply In LayoutMode", ParamAttribute.ParamTypeEnum.BoolYesNo)]
        public string ApplyInLayoutMode { get; set; }

        [Param("Marked Point Name", ParamAttribute.ParamTypeEnum.MarkedPointName, false, Category = "Misc")]
        public string MarkedPointName { get; set;}
        #endregion
        #region public overrides
        public override IEnumerable<string> FindErrors()
        {
            var ErrList = new List<string>();
            var baseErrors = base.FindErrors();
            // A blank name and a name containing modifier syntax are each reported, and base
            // errors follow them.
            if (this.MarkedPointName.Trim() == string.Empty)
            {
                ErrList.Add(BelviRen.Properties.Resources.MarkedPointNameNotSpecified);
            }
            if (this.MarkedPointName.Trim().ToUpper().Contains("\\\\MOD["))
            {
                ErrList.Add(BelviRen.Properties.Resources.MarkedPointNameNoModifier);
            }
            if (baseErrors != null && baseErrors.Count() > 0)
            {
                ErrList.AddRange(baseErrors);
            }
            return ErrList;
        }

        public override bool UseGetLabelText() 
        { 
            return true; 
        }

        public override string GetPointLabelText(string Id, GetPointCodesDelegate GetPointCodesMethod)
        {
            string s = string.Empty;
            // Only this geometry's own point gets a label; any other id gives an empty string.
            if (Id == PointId)
            {
                // With PointId 3, name Top and blank codes, a reading subclass shows "(3)(<Top>)"
                // and a writing one "(3)(Top)".
                var codeString = this.PointCodes.Trim() == string.Empty ? string.Empty : string.Format(" Codes: {0}", GetPointCodesMethod(Id));
                s = IsGet() ? string.Format("({0})(<{1}>){2}", new string[] { PointId, MarkedPointName, codeString})
                    : string.Format("({0})({1}){2}", new string[] { PointId, MarkedPointName, codeString });
            }
            return s;
        }

        protected void CacheActualMarkedPointName(string value)
        {
            // Stores the name that subclasses resolved at run time from the MarkedPointName
            // expression.
            CachedActualMarkedPointName = value;
        }

        #endregion
        #region protected methods
        /// <summary>
        /// True selects the angle-bracket label style used by the reading geometry.
        /// </summary>
        protected abstract bool IsGet();
        #endregion
        #region private properties
        private string CachedActualMarkedPointName = string.Empty; 
        #endregion
    }
}
