/*
 * Represents a point as an Offset (X) and Elevation (Y) pair, plus flags and an optional geometry
 * object. When that geometry object is set, it can replace the point's code (for virtual points)
 * and can force the point hidden, through overrides that the shared Codes and IsHidden properties
 * consult. Links register themselves on the point, and an optional per-calculation existence flag
 * can override Exists.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using BelviRen.GsaGeometry;
using BelviRen.SybeTraC3DM;

namespace BelviRen.SaGeometryBase
{
    /// <summary>
    /// Represents a GSA Point in a Sub-assembly
    /// </summary>
    [Serializable]
    public class SaPointBase
        : SaGeometryBase, ISaPointBase
    {
        public SaPointBase() : base()
        {
            this.IsVirtual = false;
            this.IsOrigin = false;
            this.IsAttachment = false;
            this.IsDeferred = false;
            this.Offset = 0.0;
            this.Elevation = 0.0;
            this._Geom = null;
            this.PointType = PointTypeEnum.Normal;
        }

        public override string ToString()
        {
            return string.Format("PointId = {0}; Code = {1}; Exists = {2}; Coords = ({3}, {4}); IsInvokedSa = {5}; IsStale = {6}; SrcGeomId = {7}",
                Id.ToString(),
                Codes.ToString(),
                Exists.ToString(),
                Offset.ToString(),
                Elevation.ToString(),
                IsInvokedSa.ToString(),
                IsStale.ToString(),
                this.GeometryId);
        }

        public double Offset { get; set; }
        public double Elevation { get; set; }

        public bool IsVirtual { get; set; }
        public bool IsDeferred { get; set; }
        public bool IsOrigin { get; set; }
        public bool IsAttachment { get; set; }

        public SybeTraC3DM.CorridorPointPlaceholder CorridorPointObject;

        private GsaGeometryBase _Geom;

        public GsaGeometryBase GetGeom()
        {
            return _Geom;
        }

        public void SetGeom(GsaGeometryBase Geom)
        {
            _Geom = Geom;
        }

        public override void ConvertToInvoked(string InvokedSaName, int ActualId, int ActualGeomId)
        {
            base.ConvertToInvoked(InvokedSaName, ActualId, ActualGeomId);
            // An actual Id below 1 (for example 0 or −1) marks the converted point as deferred.
            this.IsDeferred = (ActualId < 1);
        }

        /// <summary>
        /// Returns a point representing the stationing and elevation of this object
        /// </summary>
        /// <returns></returns>
        public Point ToPoint()
        {
            return new Point(this.Offset, this.Elevation);
        }

        protected override string GetAlternateCode()
        {
            // When the point is virtual and has geometry, the Codes property returns the parent
            // subassembly's null-point code, provided it is not blank after trimming. Otherwise
            // the stored code is used.
            if (this.IsVirtual && this._Geom != null)
            {
                return this._Geom.GetParentSubassembly().GetNullPointCode();
            }
            else
            {
                return base.GetAlternateCode();
            }
        }

        public PointTypeEnum PointType { get; set; }

        /// <summary>
        /// Sets the state of the object from a 2D point
        /// </summary>
        /// <param name="pt"></param>
        public void FromPoint(Point pt)
        {
            this.Offset = pt.X;
            this.Elevation = pt.Y;
        }

        public void Translate(Vector v)
        {
            this.Offset = this.Offset + v.X;
            this.Elevation = this.Elevation + v.Y;
        }

        protected override bool OverrideIsHidden()
        {
            // The point reports hidden when either its own flag or its geometry says so.
            return (this._Geom != null && this._Geom.IsGeomObjectHidden());
        }

        public Vector ToVector()
        {
            // Gives the position as a vector from the origin, which suits adding to or subtracting
            // from other points.
            return new Vector(Offset, Elevation);
        }

        private bool? _ActualExistsForCalcInSaS = null;

        public void SetActualExistsForCalcInSaS(bool val)
        {
            this._ActualExistsForCalcInSaS = val;
        }

        public bool ActualExistsForCalcInSaS()
        {
            // Once set, this value overrides Exists for calculations. There is no way to unset it,
            // and until it is set the Exists value is returned.
            if (_ActualExistsForCalcInSaS != null)
            {
                return (bool)_ActualExistsForCalcInSaS;
            }
            else
            {
                return Exists;
            }
        }


        public bool IsLinkMidpoint { get; set; }

        public void SetLinkRef(int linkId)
        {
            // The list is created on first use. Every call appends, so the same link Id can be
            // stored more than once.
            if (_LinkRefs == null)
            {
                _LinkRefs = new List<int>();
            }
            _LinkRefs.Add(linkId);
        }

        public bool IsReferencedByLinks()
        {
            return (_LinkRefs != null && _LinkRefs.Count > 0);
        }

        public IEnumerable<int> ReferencedByLinks()
        {
            // Repeated Ids are removed, and an array copy is returned, so callers cannot change
            // the stored list.
            return (_LinkRefs == null ? new List<int>() : _LinkRefs).Distinct().ToArray();
        }

        private List<int> _LinkRefs;
    }
}
