/*
 * Repeats an invoked subassembly along a chain and merges the points, links and shapes of every
 * pass into one result. Each pass starts where the previous one ended, or at a chosen loop
 * attachment point. GetGeometry and GetGraphicsElements each run this loop: EndPtVector holds the
 * current insertion position and is advanced by Delta before every pass, and uj counts passes so
 * that OverrideOriginOffsetVector and GetNvpTagValue can see which pass is running. Subclasses
 * decide how long the chain runs through CheckCondition and GetLayoutNumIterations. During the
 * geometry loop the reference point, its existence flag and the host's lookup delegate are stored,
 * so AlternateGetRefPointMethod can answer "n" with a point at the current chain position.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml;
using System.Windows;
using System.Windows.Controls;
using BelviRen.Parameters;
using BelviRen.Enumerations;
using BelviRen.GraphicsElements;
using BelviRen.SaGeometryBase;
using BelviRen.GsaGeometry.Data;
using SybeTraAppUtils.Conversion;
using SybeTraAppUtils.Cloning;
using SybeTraAppUtils.Strings;

using ParamLogicalNameType = BelviRen.Autodesk.Civil.Runtime.ParamLogicalNameType;


namespace BelviRen.GsaGeometry.Logical
{
    /// <summary>
    /// Base for subassemblies that invoke another subassembly repeatedly; derived classes supply
    /// the stop test for GetGeometry and the pass count used in Layout mode.
    /// </summary>
    [Serializable]
    public abstract class RepeaterBase : InvokeSubassemblyBase
    {
        // logical
        [Param("Max Iterations", false, false, false, false, new ParamDataTypeEnum[] { ParamDataTypeEnum.IntNonNegativeNonZero }, null)]
        public string MaxIterations {get; set;}

        // hidden
        [Param("Loop Attachment Point Id", ParamAttribute.ParamTypeEnum.InvokedSubassemblyPointId)]
        private string LoopAttachmentPointId {get; set;}
        /// <summary>
        /// Parent variable that receives the offset of each pass's end point outside Layout mode;
        /// when left empty nothing is written.
        /// </summary>
        [Param("Loop End Point Offset Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string LoopEndPointOffsetVariableName {get; set;}
        /// <summary>
        /// Parent variable that receives the elevation of each pass's end point outside Layout
        /// mode; when left empty nothing is written.
        /// </summary>
        [Param("Loop End Point Elevation Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string LoopEndPointElevationVariableName {get; set;}
        /// <summary>
        /// Parent variable that receives the offset where the next pass will start, written outside
        /// Layout mode only when not empty.
        /// </summary>
        [Param("Next Loop Point Offset Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string NextLoopPointOffsetVariableName {get; set;}
        /// <summary>
        /// Parent variable that receives the elevation where the next pass will start, written
        /// outside Layout mode only when not empty.
        /// </summary>
        [Param("Next Loop Point Elevation Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string NextLoopPointElevationVariableName {get; set;}

        // logical properties
        [Param("Postback Variable Mappings", ParamAttribute.ParamTypeEnum.MultiPostbackMapping, Category = "Logical Properties")]
        public string PostbackVariableMappings { get; set; }
        /// <summary>
        /// Only the first letter is checked, in lower case, so any value starting with "y" or "Y"
        /// enables postbacks in Layout mode.
        /// </summary>
        [Param("Apply Postbacks In LayoutMode", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string ApplyPostbacksInLayoutMode { get; set; }

        /// <summary>
        /// Index of the pass being built; both loops set it to 0 before the first pass and raise it
        /// after each one. While it is 0 or more, OverrideOriginOffsetVector returns EndPtVector,
        /// and GetNvpTagValue uses it as the multi-target index. GetGraphicsElements sets it back
        /// to -1 when its loop ends.
        /// </summary>
        protected int uj = -1;
        /// <summary>
        /// Insertion position of the current pass as (offset, elevation). After a loop it holds the
        /// end of the last pass, which the Layout branch of GetGeometry uses for the end point.
        /// </summary>
        protected Vector EndPtVector = new Vector(0, 0);

        public RepeaterBase()
        {
            // Only ids above zero count as a loop attachment point, so -1 leaves the chain to
            // follow each pass's end point.
            this.LoopAttachmentPointId = "-1";
            // Default cap on passes outside Layout mode, where GetGeometry reads it with
            // int.Parse.
            this.MaxIterations = "99";
            this.LoopEndPointElevationVariableName = string.Empty;
            this.LoopEndPointOffsetVariableName = string.Empty;
            this.NextLoopPointElevationVariableName = string.Empty;
            this.NextLoopPointOffsetVariableName = string.Empty;
            this.ApplyPostbacksInLayoutMode = "Yes";
            this.PostbackVariableMappings = string.Empty;

        }

        // override
        protected override void HandlePostbackMappings(InternalParameters InvokedSaInternalParams, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            // Postbacks run when at least one mapping exists; in Layout mode only when
            // ApplyPostbacksInLayoutMode starts with "y". Mappings take the form "src->var|src2->var2",
            // and malformed or empty entries are skipped.
            if ((SaRtUtils.GetCurrentMode()() != SaMode.Layout || ApplyPostbacksInLayoutMode.ToLower().StartsWith("y")) && PostbackVariableMappings.Trim() != string.Empty)
            {
                // For "Width->W1|Slope->S" the parts are "Width->W1" and "Slope->S"; each copies
                // the named invoked parameter's value into the named variable of the parent
                // subassembly.
                string[] pms = PostbackVariableMappings.Split("|".ToCharArray());
                foreach (string pm in pms)
                {
                    string[] pm_split = StringUtilities.Split(pm, "->");
                    // A part with no "->", or with more than one, does not split into exactly two
                    // pieces and is ignored.
                    if (pm_split.Count() == 2)
                    {
                        string source_param = pm_split[0].Trim();
                        string target_var = pm_split[1].Trim();
                        if (source_param != string.Empty && target_var != string.Empty)
                        {
                            // When no parameter object comes back for the source name, that
                            // mapping is passed over.
                            ParameterBase source_param_o = InvokedSaInternalParams.GetParameter(source_param);
                            if (source_param_o != null)
                            {
                                object val = source_param_o.GetValue();
                                SaRtUtils.SetVariableValue()(target_var, val, this.GetParentSubassembly());
                            }
                        }
                    }
                }
            }
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        /// <summary>
        /// Builds the Layout preview by calling the base graphics routine once per pass,
        /// GetLayoutNumIterations times, while OverrideOriginOffsetVector moves each pass to
        /// EndPtVector. The invoked points, links and shapes of all passes are gathered and replace
        /// the single-pass arrays at the end, so the Layout branch of GetGeometry sees the whole
        /// chain. When the host is not SaS and the origin does not exist, nothing runs and an empty
        /// list comes back.
        /// </summary>
        public override IEnumerable<IGraphicElement> GetGraphicsElements(GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, FrameworkElement Vp3dx)
        {
            List<IGraphicElement> l = new List<IGraphicElement>();

            bool OriginExists = false;
            ISaPointBase RefPt = SaRtUtils.GetRefPoint()(this.RefPoint, out OriginExists);

            List<IdVectorPair> LoopPointVectorPairs = new List<IdVectorPair>();

            int LoopPointId = -1;
            // When the id does not parse, TryParse leaves 0, which is treated the same as having
            // no loop point.
            int.TryParse(this.LoopAttachmentPointId, out LoopPointId);

            this.uj = 0;

            // The chain starts at the reference point's offset and elevation.
            this.EndPtVector = new Vector(RefPt.Offset, RefPt.Elevation);

            // Delta is the step added before each pass and is zero for the first, so pass 0 sits
            // on the reference point; Stable holds the last point of the most recent pass.
            Vector Delta = new Vector(0, 0);
            Vector Stable = new Vector(0, 0);

            bool runit = false;
            if (SaRtUtils.GetHostIsSaS()())
                runit = true;
            else if (OriginExists)
                runit = true;


            if (runit)
            {
                int MaxIters = 99;
                int.TryParse(this.MaxIterations, out MaxIters);

                List<ISaPointBase> RepeatedSaPoints = new List<ISaPointBase>();
                List<ISaLinkBase> RepeatedSaLinks = new List<ISaLinkBase>();
                List<ISaShapeBase> RepeatedSaShapes = new List<ISaShapeBase>();

                // The subclass fixes the number of Layout passes; with 0 or less the loop is
                // skipped, the list stays empty and the invoked arrays are replaced by empty ones.
                int TotalLayoutIterations = GetLayoutNumIterations(SaRtUtils, RefPt.Id);

                this.uj = 0;

                while (this.uj < TotalLayoutIterations)
                {
                    this.EndPtVector += Delta;

                    LoopPointVectorPairs.Clear();

                    // The pair starts with a zero vector and is filled from the matching invoked
                    // point after the pass is drawn.
                    if (LoopPointId > 0)
                    {
                        IdVectorPair pair = new IdVectorPair(LoopPointId.ToString(), new Vector(0, 0));
                        LoopPointVectorPairs.Add(pair);
                    }


                    // While uj is 0 or more, OverrideOriginOffsetVector returns EndPtVector, so
                    // this call draws the pass at the current chain position; the invoked arrays
                    // are read right after it as this pass's geometry.
                    IEnumerable<IGraphicElement> part = base.GetGraphicsElements(SaRtUtils, Vp3dx);


                    if (this.InvokedSaPoints != null)
                    {
                        if (this.InvokedSaPoints.Count() > 0)
                            RepeatedSaPoints.AddRange(this.InvokedSaPoints);
                    }
                    if (this.InvokedSaLinks != null)
                    {
                        if (this.InvokedSaLinks.Count() > 0)
                        {
                            // Each link is cast to SaLinkBase so that its points can be replaced
                            // and the link can be translated.
                            IEnumerable<SaLinkBase> links = from ISaLinkBase l1 in this.InvokedSaLinks select (SaLinkBase)l1;
                            foreach (SaLinkBase link in links)
                            {
                                // The link is rebuilt from fresh copies of its points, so the
                                // translation below moves the copies and not the point objects the
                                // link held before.
                                List<SaPointBase> points = new List<SaPointBase>();
                                foreach (ISaPointBase p1 in link.GetAllPoints())
                                {
                                    SaPointBase pp = new SaPointBase();
                                    pp.Codes = p1.Codes;
                                    pp.Elevation = p1.Elevation;
                                    pp.Exists = p1.Exists;
                                    pp.GeometryId = p1.GeometryId;
                                    pp.Id = p1.Id;
                                    pp.InvokedSaGeometryId = p1.InvokedSaGeometryId;
                                    pp.InvokedSaId = p1.InvokedSaId;
                                    pp.InvokedSaName = p1.InvokedSaName;
                                    pp.IsAttachment = p1.IsAttachment;
                                    pp.IsDeferred = p1.IsDeferred;
                                    pp.IsHidden = p1.IsHidden;
                                    pp.IsInvokedSa = p1.IsInvokedSa;
                                    pp.IsLinkMidpoint = p1.IsLinkMidpoint;
                                    pp.IsOrigin = p1.IsOrigin;
                                    pp.IsStale = p1.IsStale;
                                    pp.IsVirtual = p1.IsVirtual;
                                    pp.Offset = p1.Offset;
                                    pp.PointType = p1.PointType;
                                    pp.SpecialCodes = p1.SpecialCodes;
                                    points.Add(pp);
                                }
                                // The first copy becomes P0 and the last becomes P1; with a single
                                // point both ends are that copy.
                                link.P0 = points.First();
                                link.P1 = points.Last();
                                link.ClearMidpoints();
                                // Entries between the first and last copies are the only ones
                                // added as midpoints.
                                if (points.Count > 2)
                                {
                                    // Entries between the first and last go in as midpoints. The
                                    // first and last points are already P0 and P1.
                                    link.AddMidpoints(points.GetRange(1, points.Count - 2));
                                }
                                // Moves the link by EndPtVector, the insertion position of this
                                // pass.
                                link.Translate(this.EndPtVector);
                            }
                            RepeatedSaLinks.AddRange(links);
                        }
                    }
                    if (this.InvokedSaShapes != null)
                    {
                        if (this.InvokedSaShapes.Count() > 0)
                            RepeatedSaShapes.AddRange(this.InvokedSaShapes);
                    }

                    // The last invoked point of this pass gives Stable, the step to the next pass
                    // when no loop point decides it.
                    Stable = this.InvokedSaPoints.Last().ToVector(); // always take the last point from the invoked SA

                    if (LoopPointVectorPairs.Count() > 0)
                    {
                        foreach (IdVectorPair ivp in LoopPointVectorPairs)
                        {
                            // Ids are compared as strings; when several invoked points share the
                            // id, the last one supplies the vector.
                            IEnumerable<ISaPointBase> pbs = this.InvokedSaPoints.Where(p => p.Id.ToString() == ivp.Id);
                            if ((pbs != null) && (pbs.Count() > 0))
                                ivp.Vector = pbs.Last().ToVector();
                        }
                    }

                    // The list holds only the pair added for the configured loop id, so the search
                    // here can find at most that pair.
                    if ((LoopPointVectorPairs != null) && (LoopPointVectorPairs.Count() > 0) && (LoopPointId > 0))
                    {
                        IEnumerable<IdVectorPair> results = LoopPointVectorPairs.Where(ivp => ivp.Id == LoopPointId.ToString());

                        // A single loop-point match means the next pass starts there. With no
                        // match or several matches, the chain falls back to the end point.
                        if (results.Count() == 1)
                        {
                            Delta = results.First().Vector;
                        }
                        else
                            Delta = Stable;
                    }
                    else
                        Delta = Stable;

                    if (LoopPointVectorPairs == null)
                        LoopPointVectorPairs = new List<IdVectorPair>();

                    if (part != null)
                        if (part.Count() > 0)
                            l.AddRange(part);
                    this.uj++;
                }

                // The collected passes replace the single-pass arrays, so later calls see the
                // whole chain.
                this.InvokedSaPoints = RepeatedSaPoints.ToArray();
                this.InvokedSaLinks = RepeatedSaLinks.ToArray();
                this.InvokedSaShapes = RepeatedSaShapes.ToArray();

                // Adds the last pass's end step, so EndPtVector marks the end of the chain.
                this.EndPtVector += Stable;
                // Resets the pass index, so OverrideOriginOffsetVector falls back to the base
                // offset.
                this.uj = -1;
            }

            return l;
        }

        /// <summary>
        /// Outside a loop (uj below zero) the base offset is used; during a pass the invoked
        /// subassembly is placed at EndPtVector.
        /// </summary>
        protected override Vector OverrideOriginOffsetVector(Vector DefaultVect)
        {
            if (this.uj < 0)
                return base.OverrideOriginOffsetVector(DefaultVect);
            return this.EndPtVector;
        }

        /// <summary>
        /// Number of passes drawn in Layout mode, also used as the pass cap in the Layout case of
        /// the GetGeometry loop.
        /// </summary>
        protected abstract int GetLayoutNumIterations(GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, int refPtId);

        /// <summary>
        /// Set before the geometry loop and cleared when it finishes without error, so
        /// AlternateGetRefPointMethod can answer for the reference point while passes run.
        /// </summary>
        private ISaPointBase MyRefPoint = null;
        private bool MyRefPointActuallyExists = false;
        /// <summary>
        /// Host's reference point lookup, kept for ids other than the repeater's own reference
        /// point and "n".
        /// </summary>
        private GsaGeometryHelper.GetRefPointDelegate GetRefPointMethod = null;

        // override 
        public override bool GetGeometry(  SaMode Mode,
                                                GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils,
                                                out IEnumerable<ISaPointBase> Points,
                                                out IEnumerable<ISaLinkBase> Links,
                                                out IEnumerable<ISaShapeBase> Shapes)
        {
            // GetGeometry picks one of four branches. Layout with invoked graphics returns the
            // geometry gathered earlier. Layout without invoked graphics returns a stub end point
            // and link. An existing origin runs the full repeat loop. Any other case returns only
            // the end point. Every branch passes its points through NullifyAttachmentPointCodes
            // and returns true.
            double s = SaRtUtils.GetSide()();

            bool OriginExists = false;
            ISaPointBase RefPoint = SaRtUtils.GetRefPoint()(this.RefPoint, out OriginExists);

            SaPointBase pt = new SaPointBase();
            // PointId is read with int.Parse, so it must hold an integer.
            pt.Id = int.Parse(this.PointId);
            pt.Codes = string.Empty;

            pt.PointType = PointTypeEnum.Normal; // if we put special code on it...downstream logic will think it is a "CL" or "EOP"
            pt.GeometryId = this.GeometryId;
            pt.SetGeom(this);
            pt.FromPoint(RefPoint.ToPoint());
            // The end point type is set only after SetGeom and FromPoint; this is the point every
            // branch returns.
            pt.PointType = PointTypeEnum.InvokeSubassemblyEndPoint;

            IEnumerable<string> SpEpIds = base.GetSpecialVectorEndPointIds();

            bool sas = SaRtUtils.GetHostIsSaS()();

            // In a SaS host the end point is marked as existing even without an origin, and its
            // calculation flag is taken from the reference point.
            pt.Exists = OriginExists;
            if (sas)
                pt.Exists=true;
            if (sas)
                pt.SetActualExistsForCalcInSaS(RefPoint.ActualExistsForCalcInSaS());
            

            // This branch needs Layout mode, invoked graphics switched on, and either a SaS host
            // or invoked points left from an earlier pass collection.
            if (Mode == SaMode.Layout
                &&  (   sas ||
                        (this.InvokedSaPoints != null &&  this.InvokedSaPoints.Count() > 0)
                    )
                &&  UseInvokedGraphics(sas))
            {
                List<ISaPointBase> pointsList = new List<ISaPointBase>();

                if (OriginExists || sas)
                {

                    if (this.InvokedSaPoints != null)
                    {
                        if (SpEpIds != null && SpEpIds.Count() > 0)
                        {
                            // Special vector end points of the invoked subassembly are copied,
                            // moved by the reference point vector and turned into invoked points
                            // under this subassembly's name, so they show as separate points.
                            foreach (ISaPointBase pb in this.InvokedSaPoints.Where(pb_item => SpEpIds.Contains(pb_item.Id.ToString())))
                            {
                                SaPointBase spb = new SaPointBase();
                                spb.Id = pb.Id;
                                spb.Codes = pb.Codes;
                                spb.GeometryId = pb.GeometryId;
                                spb.SetGeom(this);
                                spb.Exists = OriginExists;
                                spb.FromPoint(pb.ToPoint());
                                spb.Translate(RefPoint.ToVector());
                                spb.PointType = PointTypeEnum.Normal;
                                spb.ConvertToInvoked(this.SubassemblyName, -1, this.GeometryId);
                                pointsList.Add(spb);
                            }
                        }
                        // The end point takes EndPtVector as left by the most recent repeat loop,
                        // so it matches the end of the drawn chain.
                        if (this.InvokedSaPoints.Count()>0)
                            if (this.InvokedSaPoints.Last() != null)    
                                pt.FromPoint(new System.Windows.Point(this.EndPtVector.X, this.EndPtVector.Y)); //  - this is endpoint....take exactly what layout displays.
                    }
                    
                }

                pointsList.Add(pt);

                Vector delta_vect = RefPoint.ToVector(); // this is refpoint vector
                List<ISaPointBase> TranslatedPoints = new List<ISaPointBase>();
                // Link points are moved by the reference point vector; TranslatedPoints records
                // the points already moved, so a point shared by two links is moved only once.
                foreach (ISaLinkBase l in this.InvokedSaLinks)
                {
                    List<ISaPointBase> link_points = l.GetAllPoints();
                    IEnumerable<ISaPointBase> untranslated = link_points.Where(p => !TranslatedPoints.Contains(p));
                    if (untranslated.Count() > 0)
                    {
                        var temp = untranslated.ToList();
                        temp.ForEach(p => p.Translate(delta_vect));
                        TranslatedPoints.AddRange(untranslated);
                        
                    }
                }


                Links = InvokedSaLinks;
                Points = pointsList;
                Shapes = this.InvokedSaShapes;
                
            }
            else if (Mode == SaMode.Layout && !UseInvokedGraphics(sas))
            {
                double dox = 0;
                double doy = 0;
                // Layout deltas are read only when an origin exists or the host is SaS; otherwise
                // both stay 0 and the stub end point sits on the reference point.
                if (sas || OriginExists)
                {
                    ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.LayoutDeltaOffset,this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), s), out dox);
                    ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.LayoutDeltaElevation, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), s), out doy);
                }
                // The offset delta is multiplied by the side factor; with a factor of -1 a delta
                // of 2 becomes -2.
                dox = dox * SaRtUtils.GetSide()();

                Vector offset = new Vector(dox, doy);

                pt.Translate(offset);

                // The extension link joins the reference point to the moved end point.
                SaLinkBase lnk = new SaLinkBase();
                lnk.Id = -1;
                lnk.LinkType = LinkTypeEnum.InvokeSubassemblyExtension;
                lnk.P0 = RefPoint;
                lnk.P1 = pt;
                lnk.GeometryId = this.GeometryId;

                Points = new ISaPointBase[] { pt };
                Links = new ISaLinkBase[] { lnk };
                Shapes = null;
            }
            else if (OriginExists)
            {
                // These three fields let AlternateGetRefPointMethod answer reference point queries
                // while the passes run.
                this.GetRefPointMethod = SaRtUtils.GetRefPoint();
                this.MyRefPoint = RefPoint;
                this.MyRefPointActuallyExists = OriginExists;

                List<IdVectorPair> LoopPointVectorPairs = new List<IdVectorPair>();

                int LoopPointId = -1;
                int.TryParse(this.LoopAttachmentPointId, out LoopPointId);

                this.uj = 0;

                this.EndPtVector = new Vector(RefPoint.Offset, RefPoint.Elevation);

                Vector Delta = new Vector(0, 0);
                Vector Stable = new Vector(0, 0);

                IEnumerable<NameValuePair> RuntimeParamOverrides = null;

                // In Layout mode the pass cap comes from the subclass; otherwise MaxIterations is
                // parsed with int.Parse.
                int MaxIters = (Mode==SaMode.Layout)?GetLayoutNumIterations(SaRtUtils, RefPoint.Id):int.Parse(this.MaxIterations);

                List<ISaPointBase> RepeatedSaPoints = new List<ISaPointBase>();
                List<ISaLinkBase> RepeatedSaLinks = new List<ISaLinkBase>();
                List<ISaShapeBase> RepeatedSaShapes = new List<ISaShapeBase>();

                IEnumerable<ISaPointBase> InvokedPoints;
                IEnumerable<ISaLinkBase> InvokedLinks;
                IEnumerable<ISaShapeBase> InvokedShapes;

                try
                {
                    // The loop stops when CheckCondition returns false or MaxIters passes have
                    // run. CheckCondition is asked before every pass, including the first, so a
                    // false answer there yields no passes and leaves the end point on the
                    // reference point.
                    while (this.CheckCondition(Mode, SaRtUtils) && (this.uj < MaxIters))
                    {

                        // With the reference point at (10, 5), no loop point and each pass
                        // returning (3, -1), passes are inserted at (10, 5), (13, 4) and (16, 3),
                        // and the chain ends at (19, 2).
                        this.EndPtVector += Delta;

                        RuntimeParamOverrides = null;

                        LoopPointVectorPairs.Clear();

                        if (LoopPointId > 0)
                        {
                            IdVectorPair pair = new IdVectorPair(LoopPointId.ToString(), new Vector(0, 0));
                            LoopPointVectorPairs.Add(pair);
                        }

                        // Overrides are fetched again for every pass rather than once before the
                        // loop.
                        RuntimeParamOverrides = this.GetRuntimeParamOverrides(Mode, SaRtUtils);
                        // The subassembly is inserted at EndPtVector and the returned vector
                        // becomes Stable. The loop point pairs and the invoked geometry come back
                        // through out parameters, and the pairs replace the list built above.
                        Stable = SaRtUtils.InvokeSubassembly()(this.SubassemblyName,
                                                                this.EndPtVector,
                                                                RuntimeParamOverrides,
                                                                SpEpIds,
                                                                this.GetParentSubassembly().GetCatalog(),
                                                                delegate(ExternalParameters externalParams, InternalParameters internalParams, GsaGeometryHelper.SubassemblyRuntimeUtilities _SaRtUtils)
                                                                {
                                                                    // Postbacks and output updates run only when the
                                                                    // origin exists. Postbacks use the utilities handed
                                                                    // to the callback, and output values use the outer
                                                                    // ones.
                                                                    if (OriginExists)
                                                                    {
                                                                        HandlePostbackMappings(internalParams, _SaRtUtils);
                                                                        this.UpdateOutputParamValues(SaRtUtils, RuntimeParamOverrides, externalParams);
                                                                    }
                                                                },
                                                                out LoopPointVectorPairs,
                                                                out InvokedPoints,
                                                                out InvokedLinks,
                                                                out InvokedShapes);

                        // A single pair with the loop id makes the next pass start from that
                        // point's vector; otherwise the next pass starts at the end step Stable.
                        if (LoopPointVectorPairs!=null  &&  LoopPointVectorPairs.Count() > 0 && LoopPointId > 0)
                        {
                            IEnumerable<IdVectorPair> results = LoopPointVectorPairs.Where(ivp => ivp.Id == LoopPointId.ToString());
                            if (results.Count() == 1)
                            {
                                Delta = results.First().Vector;
                            }
                            else
                                Delta = Stable;
                        }
                        else
                            Delta = Stable;

                        // The variables are written on every pass, so after the loop they hold the
                        // last pass's values: the end point is EndPtVector + Stable and the next
                        // start is EndPtVector + Delta.
                        if (Mode != SaMode.Layout)
                        {
                            if (this.LoopEndPointElevationVariableName != string.Empty)
                                SaRtUtils.SetVariableValue()(this.LoopEndPointElevationVariableName, (this.EndPtVector + Stable).Y, this.GetParentSubassembly());
                            if (this.LoopEndPointOffsetVariableName != string.Empty)
                                SaRtUtils.SetVariableValue()(this.LoopEndPointOffsetVariableName, (this.EndPtVector + Stable).X, this.GetParentSubassembly());
                            if (this.NextLoopPointElevationVariableName != string.Empty)
                                SaRtUtils.SetVariableValue()(this.NextLoopPointElevationVariableName, (this.EndPtVector + Delta).Y, this.GetParentSubassembly());
                            if (this.NextLoopPointOffsetVariableName != string.Empty)
                                SaRtUtils.SetVariableValue()(this.NextLoopPointOffsetVariableName, (this.EndPtVector + Delta).X, this.GetParentSubassembly());
                        }

                        if (LoopPointVectorPairs == null)
                            LoopPointVectorPairs = new List<IdVectorPair>();


                        // Each pass's geometry is appended in pass order.
                        if (InvokedPoints != null)
                        {
                            if (InvokedPoints.Count() > 0)
                                RepeatedSaPoints.AddRange(InvokedPoints);
                        }
                        if (InvokedLinks != null)
                        {
                            if (InvokedLinks.Count() > 0)
                                RepeatedSaLinks.AddRange(InvokedLinks);
                        }
                        if (InvokedShapes != null)
                        {
                            if (InvokedShapes.Count() > 0)
                                RepeatedSaShapes.AddRange(InvokedShapes);
                        }

                        this.uj++;
                    }

                    // AFTER loop
                    this.EndPtVector += Stable;
                    // After the last pass, EndPtVector + Stable is the chain end and becomes the
                    // end point's position.
                    pt.FromPoint(new System.Windows.Point(this.EndPtVector.X, this.EndPtVector.Y));

                    // Clears the stored reference point once the loop finishes normally.
                    this.MyRefPoint = null;
                    this.MyRefPointActuallyExists = false;
                }
                catch (Exception ex)
                {
                    // When TrapAbort starts with "y", the error is absorbed: the end point is
                    // marked as not existing and put back on the reference point, and the passes
                    // collected before the error are still returned.
                    if (this.TrapAbort.ToLower().StartsWith("y"))
                    {
                        pt.Exists = false;
                        pt.FromPoint(RefPoint.ToPoint());
                    }
                    else
                    {
                        throw ex;
                    }
                }

                // no matter what - execute this anyway:
                RepeatedSaPoints.Add(pt);
                // The end point is appended after all passes, so it is the last entry of Points.
                Points = RepeatedSaPoints;

                // Empty link and shape lists are returned as null.
                if (RepeatedSaLinks.Count == 0)
                    Links = null;
                else
                    Links = RepeatedSaLinks;

                if (RepeatedSaShapes.Count == 0)
                    Shapes = null;
                else
                    Shapes = RepeatedSaShapes;

            }
            else
            {
                // Outside Layout mode with no origin, only the end point, placed on the reference
                // point, is returned.
                Points = new ISaPointBase[] { pt };
                Links = null;
                Shapes = null;
            }
            NullifyAttachmentPointCodes(Points);
            return true;
        }

        /// <summary>
        /// Asked before each pass of the GetGeometry loop; returning false ends the chain.
        /// </summary>
        protected abstract bool CheckCondition(SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils);

        /// <summary>
        /// Subclasses can change the word shown in front of the subassembly name in point labels.
        /// </summary>
        protected virtual string GetLabelPrefix()
        {
            return "Repeat: ";
        }

        // override 
        public override string GetPointLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod)
        {
            // Only the repeater's own point gets a label; other ids get an empty string. For
            // PointId "7", SubassemblyName "Lane" and the default prefix, the text is "(7)Repeat:
            // Lane".
            string result = string.Empty;
            if (Id == this.PointId)
            {
                StringBuilder builder = new StringBuilder();
                builder = builder.Append("(" + this.PointId + ")");
                builder = builder.Append(GetLabelPrefix().Trim() + " " + this.SubassemblyName.Trim());
                result = builder.ToString();
                builder.Length = 0;
                builder = null;
            }
            return result;
        }

        protected ISaPointBase AlternateGetPointMethod(string RefPointId)
        {
            bool b = false;
            // The string form of int.MaxValue is mapped to "n", the current chain position.
            if (RefPointId == int.MaxValue.ToString())
                RefPointId = "n";
            return AlternateGetRefPointMethod(RefPointId, out b);
        }

        /// <summary>
        /// Stands in for the host's reference point lookup during the loop. The repeater's own
        /// reference id and "n" are answered from the stored point, and other ids go to the saved
        /// host delegate.
        /// </summary>
        protected ISaPointBase AlternateGetRefPointMethod(string RefPointId, out bool ActualRefPointExists)
        {
            ISaPointBase thing = null;
            // The stored point's existence flag is reported by default; for other ids the host
            // delegate overwrites it.
            ActualRefPointExists = this.MyRefPointActuallyExists; // by default ....
            if (RefPointId == this.RefPoint || RefPointId.ToLower() == "n")
            {
                // On the first pass, or when the parameter's own RefPoint is asked for directly,
                // the stored point is returned as it is. On later passes "n" returns a clone placed
                // at EndPtVector, so it follows the chain.
                if (this.uj==0 || RefPointId==this.RefPoint)
                    thing = this.MyRefPoint;
                else
                {
                    // The clone keeps the stored point's data but is moved to EndPtVector: on pass
                    // 2 with EndPtVector at (16, 3), the point returned for "n" sits at (16, 3).
                    thing = ObjectCloner.CloneObject(this.MyRefPoint, ObjectCloner.CloneOptionEnum.CopyAll) as ISaPointBase;
                    thing.SetGeom(this.MyRefPoint.GetGeom());
                    thing.FromPoint(new System.Windows.Point(this.EndPtVector.X, this.EndPtVector.Y));

                }
            }
            else
                thing = this.GetRefPointMethod(RefPointId, out ActualRefPointExists);
            return thing;
        }

        /// <summary>
        /// Resolves a parameter tag to a value. The tag is either a parameter object or an array of
        /// XML nodes with Value and ParamType children. A target value naming a multi-target
        /// parameter of the parent is given an index for the current pass before it is evaluated.
        /// </summary>
        protected override object GetNvpTagValue(object tag, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            string pvalue = string.Empty;
            object result = null;
            bool IsTarget = false;
            double s = SaRtUtils.GetSide()();
            if (tag is ParameterBase)
            {
                pvalue = (tag as ParameterBase).Value;
                IsTarget = (tag as ParameterBase).IsSingleTarget();

            }
            else if (tag != null && tag.GetType().IsArray && tag.GetType().GetElementType() == typeof(XmlNode))
            {
                IEnumerable<XmlNode> _ptypes = (tag as XmlNode[]).Where(n => n.Name == "Value");
                if (_ptypes.Count() > 0)
                {
                    pvalue = _ptypes.First().InnerText;
                }

                _ptypes = (tag as XmlNode[]).Where(n => n.Name == "ParamType");
                // Matches when the ParamType node's text equals the Target or AutoTarget enum
                // name; either one marks the parameter as a target for indexing.
                if (_ptypes.Count() > 0)
                    IsTarget = (_ptypes.First().InnerText == SaParamTypeEnum.Target.ToString() ||
                                _ptypes.First().InnerText == SaParamTypeEnum.AutoTarget.ToString());
            }
            // Only the part after the last XP separator is used as the parent parameter name.
            if (IsTarget && pvalue.Contains("\\\\XP"))
            {
                string[] parts = StringUtilities.Split(pvalue, "\\\\XP");
                if (parts != null && parts.Count() > 0)
                {
                    // Names without a bracket, or with an "[n" suffix, are indexed; any other
                    // bracket keeps its fixed index and the value is evaluated as written.
                    if (!parts.Last().Contains("[") ||
                        parts.Last().Contains("[n"))
                    {
                        ParameterBase e = this.GetParentSubassembly().ExternalParameters.GetParameter(parts.Last());
                        if (e != null)
                        {
                            if (e.IsMultiTarget())
                            {
                                // The index defaults to the pass number, so on pass 2 a plain name
                                // "Widths" becomes "Widths[2]".
                                int index = this.uj;

                                if (parts.Last().Contains("[n"))
                                {
                                    string[] first_part = StringUtilities.Split(parts.Last(), "[n");

                                    pvalue = first_part.First();
                                    // The "[n++]" form uses the next pass index: on pass 2 it
                                    // gives [3].
                                    if (parts.Last().Contains("n++"))
                                    {
                                        index++;
                                    }
                                    else
                                    {
                                        // For "[n-1]" on pass 2, the remainder "-1]" loses its
                                        // bracket to give "-1". The minus sets the sign to -1,
                                        // Substring drops the sign to leave "1", the offset
                                        // becomes -1, and the index becomes 1.
                                        int offMult = 1;
                                        string toparse = first_part.Last().Replace("]", string.Empty);
                                        if (toparse.Contains("-"))
                                            offMult = -1;
                                        if (toparse.Length > 0)
                                            toparse = toparse.Substring(1);
                                        int offset = 0;
                                        // With "[n]" the remainder is empty, TryParse fails and
                                        // leaves 0, so the index stays at uj.
                                        if (int.TryParse(toparse, out offset))
                                            offset *= offMult;
                                        index += offset;
                                    }
                                }


                                pvalue += string.Format("[{0}]", index.ToString());

                            }
                        }
                    }
                }
            }
            // The name, indexed or not, is evaluated against the parent subassembly with no point
            // and the current side.
            result = SaRtUtils.GetParamValue2()(pvalue, GetParentSubassembly(), null, s);
            return result;
        }

        /// <summary>
        /// Lets single-target parameters take the "[n]" forms, which GetNvpTagValue turns into a
        /// per-pass index.
        /// </summary>
        public override IEnumerable<ParameterBase> GetDynamicProperties()
        {
            IEnumerable<ParameterBase> basics = base.GetDynamicProperties();

            foreach (ParameterBase bse in basics.Where(p => p.IsSingleTarget()))
                bse.AllowAutoIndexedMultiTarget = true;

            return basics;
        }
    }
}
