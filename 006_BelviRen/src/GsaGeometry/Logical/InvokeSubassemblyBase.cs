/*
 * Invokes another catalog subassembly from a reference point and reports the result as points,
 * links and shapes of the host. The invoked subassembly's external parameters appear as dynamic
 * properties, held in a per-instance cache that GetDynamicProperties reconciles with the catalog
 * and SetProperty edits. GetGraphicsElements clones the catalog entry, applies the cached
 * overrides, draws it and stores its points, links and shapes in three protected fields.
 * GetGeometry reuses those fields in Design mode when layout drawing is on, draws a plain
 * extension link when it is off, and otherwise runs the subassembly through the runtime utilities.
 * Subclasses adjust behaviour through virtual hooks for export point ids, postback mappings and
 * the origin offset.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Media.Media3D;
using System.Xml;
using SybeTraAppUtils.Cloning;
using SybeTraAppUtils.Conversion;
using BelviRen.Autodesk.Civil.Interop;
using BelviRen.Autodesk.Civil.Runtime;
using BelviRen.Autodesk.Civil.Runtime2009;
using BelviRen.GraphicsElements;
using BelviRen.GsaGeometry;
using BelviRen.Parameters;
using BelviRen.Properties;
using BelviRen.SaGeometryBase;
using SybeTraUiAttributes.PropertyGrid;
using MoreLinq;

namespace BelviRen.GsaGeometry.Logical
{
	/// <summary>
	/// Abstract base for invocation geometries; all settings are strings edited through the
	/// parameter attributes, and yes/no flags are later tested only by their first letter,
	/// case-insensitively.
	/// </summary>
	[Serializable]
    [GeometrySubcategory("Subassembly Invocation")]
    public abstract class InvokeSubassemblyBase : LogicalGeometryBase, IHasDynamicProperties, IHasInvokedSaGraphics,
                                                  IInvokeSubassemblyComponent
    {
        /// <summary>
        /// Defaults: both flags on, layout drawing off, and a layout stub one unit sideways with no
        /// rise; PointId stays null until SetMyPointIds assigns it.
        /// </summary>
        public InvokeSubassemblyBase()
            : base()
        {
            SubassemblyName = string.Empty;
            LayoutDeltaElevation = "0.0";
            LayoutDeltaOffset = "1.0";
            DrawSaInLayout = "No";
            TrapAbort = "Yes";
            NullifyInvokedAttachmentPointCodes = "Yes";
        }

        /// <summary>
        /// Changing the name selects a different catalog entry, so the next GetDynamicProperties
        /// returns that entry's parameters and the cache drops names it no longer has.
        /// </summary>
        [Param("Subassembly Name", ParamAttribute.ParamTypeEnum.CatalogSubassembly, Category = "_References")]
        [TriggerDynamicPropertyRefresh]
        public string SubassemblyName { get; set; }

        /// <summary>
        /// Held as an expression, not a number; GetGeometry resolves it through the runtime
        /// utilities and parses the result as a double.
        /// </summary>
        [Param("Layout Delta Offset", ParamAttribute.ParamTypeEnum.LayoutDeltaOffset, false, Category = "Layout Geometry")]
        public string LayoutDeltaOffset { get; set; }

        [Param("Layout Delta Elevation", ParamAttribute.ParamTypeEnum.LayoutDeltaElevation, false, Category = "Layout Geometry")]
        public string LayoutDeltaElevation { get; set; }      

        /// <summary>
        /// Must parse as an integer before GetGeometry runs, because the end point id and the ids
        /// of exported invoked points are derived from it with int.Parse.
        /// </summary>
        [Param("Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string PointId { get; set; }

        [Param("Draw Invoked SA In Layout", ParamAttribute.ParamTypeEnum.BoolYesNo, false, Category = "Layout Geometry")]
        public string DrawSaInLayout { get; set; }

        /// <summary>
        /// When yes, a failed invocation hides the end point at the origin instead of aborting the
        /// host or letting the exception escape.
        /// </summary>
        [Param("Trap Abort", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string TrapAbort { get; set; }

        [Param("Nullify Invoked Attachment Point Codes", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string NullifyInvokedAttachmentPointCodes { get; set; }  
 
        /// <summary>
        /// Clears the attachment flag on every non-null attachment point and gives it the parent's
        /// null point code, so points taken over from the invoked subassembly stop acting as
        /// attachments of the host; runs only when the nullify flag starts with 'y' and the list is
        /// not null.
        /// </summary>
        protected virtual void NullifyAttachmentPointCodes(IEnumerable<ISaPointBase> pts)
        {
            if (pts != null && NullifyInvokedAttachmentPointCodes.ToLowerInvariant().StartsWith("y"))
            {
                var AttachmentPoints = pts.ToList().FindAll(p => p != null && p.IsAttachment);
                
                foreach (var pt in AttachmentPoints)
                {
                    pt.IsAttachment = false;
                    pt.Codes = GetParentSubassembly().GetNullPointCode();                    
                }
            }
        }

        /// <summary>
        /// Adds at most one name error (blank name, or a name matching no non-null catalog item)
        /// and then appends the base class's errors after it.
        /// </summary>
        public override IEnumerable<string> FindErrors()
        {
            var export = new List<string>();
            var geomErrs = base.FindErrors();
           
            if (SubassemblyName.Trim() == string.Empty)
            {
                export.Add(Resources.SubassemblyNameRequiredNotSpecified);                
            }
            else 
            if (
                GetParentSubassembly().GetCatalog().Items.Where(item => (item != null))
                                      .Where(item => item.Name == SubassemblyName).Count() == 0)
            {
                export.Add(Resources.SubassemblyNotInCatalog);                
            }

            if (geomErrs != null && geomErrs.Count() > 0)
                export.AddRange(geomErrs);

            return export;
        }

		/// <summary>
		/// Returns a one-element list even when PointId is still null.
		/// </summary>
		public override List<string> GetMyPointIds()
		{
			return new[] { PointId }.ToList();
		}

		public override void SetMyPointIds(int seed)
		{
			PointId = seed.ToString();
		}

		/// <summary>
		/// Only numeric ids at or above StartAt move: with Offset 3 and StartAt 10, "12" becomes
		/// "15", while "8" and non-numeric text stay unchanged.
		/// </summary>
		public override void OffsetPointIds(int Offset, int StartAt)
		{
			var id = -1;
			if (int.TryParse(PointId, out id) && id >= StartAt)
			{
				id += Offset;
				PointId = id.ToString();
			}
		}
		
		#region DynamicProperty Methods

        /// <summary>
        /// Name/value entries for the invoked subassembly's parameters; the Tag of an entry holds
        /// the parameter clone it came from, and the entries are the source of the runtime
        /// overrides.
        /// </summary>
        private List<DynamicProperty> MyDynamicPropertiesCache = new List<DynamicProperty>();

        /// <summary>
        /// Makes the cache match the given parameter names without losing values already set: with
        /// cache {A, B} and list {B, C}, A is dropped, B keeps its old value, and C is added with
        /// its parameter value and the parameter as tag. A null or empty list empties the cache.
        /// </summary>
        private void SynchronizeDynamicPropertyCache(IEnumerable<ParameterBase> DynamicPropsList)
        {
            var _dynamicPropsList = DynamicPropsList == null ? null : DynamicPropsList.ToArray();

            if (_dynamicPropsList != null && _dynamicPropsList.Count() > 0)
            {
                var DynPropParamNames = _dynamicPropsList.Select(p => p.Name);

                var ItemsToRemove = new List<DynamicProperty>();
                foreach (var dp in MyDynamicPropertiesCache)
                {
                    if (!DynPropParamNames.Contains(dp.Name)) ItemsToRemove.Add(dp);
                }

                MyDynamicPropertiesCache.RemoveAll(nvp => ItemsToRemove.Contains(nvp));

                MyDynamicPropertiesCache.ToArray();

                // This query is lazy, so names added in the loop below are seen by later checks,
                // and a name appearing twice in the list gets only one entry.
                var CachedNames = MyDynamicPropertiesCache.Select(nvp => nvp.Name);

                foreach (var param in _dynamicPropsList)
                {
                    if (!CachedNames.Contains(param.Name))
                        MyDynamicPropertiesCache.Add(new DynamicProperty(param.Name, param.Value, param));
                }
            }
            else
            {
                MyDynamicPropertiesCache.Clear();
            }
        }

        #endregion
        
		/// <summary>
		/// Default of -1 for subclasses that do not override it.
		/// </summary>
		protected virtual int GetN()
		{
			return -1;
		}

		#region DynamicProperty Subassembly Arguments related Methods

		/// <summary>
		/// The Select is lazy, so each enumeration resolves every cached entry again through
		/// GetNvpTagValue; each pair keeps the entry's tag so UpdateOutputParamValues can pick out
		/// output parameters later.
		/// </summary>
		protected IEnumerable<NameValuePair> GetRuntimeParamOverrides(Enumerations.SaMode Mode , GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
		{
		    return MyDynamicPropertiesCache.Select(dp => new NameValuePair(dp.Name, GetNvpTagValue(dp.Tag,SaRtUtils), dp.Tag));
		}

        /// <summary>
        /// Reads the raw text from the tag, from a ParameterBase or from the first node named
        /// "Value" of an XmlNode array, and falls back to an empty string; the text is then
        /// resolved against the parent subassembly and the current side.
        /// </summary>
        protected virtual object GetNvpTagValue(object tag , GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            var val = string.Empty;
            object retObj = null;
            if (tag is ParameterBase)
            {
                val = (tag as ParameterBase).Value;
            }
            else if (tag != null && tag.GetType().IsArray && tag.GetType().GetElementType() == typeof(XmlNode))
            {
                var nList = (tag as XmlNode[]).Where(n => n.Name == "Value");
                if (nList.Count() > 0)
                    val = nList.First().InnerText;
            }
            retObj = SaRtUtils.GetParamValue2()(val, GetParentSubassembly(), null , SaRtUtils.GetSide()());
            return retObj;
        }
        #endregion

		#region IHasProperties Members
        /// <summary>
        /// Builds fresh clones of the catalog component's external parameters and restores values
        /// the user already set, then reconciles the cache; a failure returns the list without
        /// reconciling, so the cached values are kept.
        /// </summary>
        public virtual IEnumerable<ParameterBase> GetDynamicProperties()
        {
            // Starts empty, so a missing catalog match or an exception yields an empty array.
            var parms = new ParameterBase[] { };

            try
            {
                var sas = GetParentSubassembly().GetCatalog().Items;
                // Catalog items are matched by exact name; only the first match is used.
                var subassemblies = sas.Where(sa => sa.Name == SubassemblyName);
                if (subassemblies != null && subassemblies.Count() > 0)
                {
                    var CloneableParams = subassemblies.First().ExternalParameters.GetItemsSource();
                    // Clones are returned so that setting values or attributes here never changes
                    // the catalog's own parameters.
                    parms = CloneableParams.Select(p => CloneParam(p)).ToArray();

                    foreach (var p in parms)
                    {
                        DynamicProperty dp = new DynamicProperty();
                        // Restores a value only when a cached entry has the same name and a
                        // compatible tag; ParamIsCached also deletes incompatible entries of that
                        // name.
                        if (ParamIsCached(p,out dp))
                        {
                            // Rebuilds the grid attribute from the clone; a TargetParameter
                            // supplies its logical name type as the single allowed entry, other
                            // parameters pass null there.
                            var attr = new ParamAttribute(p.Name,
                                                          false,
                                                          true,
                                                          true,
                                                          !p.IsTarget(),
                                                          p.AllowableParamDataTypeList,
                                                          p.IsTarget()
                                                              ? new[]
                                                                    {
                                                                        (p as TargetParameter).ParamLogicalNameType
                                                                    }
                                                              : null);

                            p.SetDynPropParamAttrib(attr);
                            // The user's cached value replaces the catalog default on the clone.
                            p.Value = dp.Value.ToString();
                        }
                    }
                }
            }
            catch (Exception ex)
            {                                
                return parms;
            }

            // Reconciling after the restore adds entries for names not yet cached, using the
            // possibly restored clone values, and drops names the catalog entry no longer has.
            SynchronizeDynamicPropertyCache(parms); 
            return parms;
        }

        /// <summary>
        /// A cached entry matches when the name is equal, the tag is not null, ParamDataType and
        /// ParamType agree and, if both are TargetParameters, so does the logical name type; the
        /// first match is returned. If the name exists but nothing matches, every entry with that
        /// name is removed, so a parameter whose type changed later gets a fresh entry with the
        /// catalog value.
        /// </summary>
        private bool ParamIsCached(ParameterBase param, out DynamicProperty CachedProperty)
	    {
            CachedProperty = null;

		    if (MyDynamicPropertiesCache.Select(item => item.Name).Contains(param.Name))
            {
                var matches = MyDynamicPropertiesCache
                .Where(item => item.Name == param.Name).Where(item => item.Tag != null)
                .Where(item => item.Tag.ParamDataType == param.ParamDataType && item.Tag.ParamType == param.ParamType &&
                               ((param is TargetParameter && item.Tag is TargetParameter ) ? (param as TargetParameter).ParamLogicalNameType == (item.Tag as TargetParameter).ParamLogicalNameType : true));

                if (matches.Count() > 0)
                {
                    CachedProperty = matches.First();
                }
                else
                {
                    Predicate<DynamicProperty> deletePredicate = null;

                    var RemoveTargets = MyDynamicPropertiesCache.Where(item => item.Name == param.Name).ToArray();
                   
                    if (RemoveTargets.Count() > 0)
                    {
                        deletePredicate = (target => RemoveTargets.Contains(target));                                
                        MyDynamicPropertiesCache.RemoveAll(deletePredicate);
                    }                
                }
            }

            return !(CachedProperty == null);
	    }

        /// <summary>
        /// Uses the Alpha clone option; the 'as' cast gives null if the clone is not a
        /// ParameterBase.
        /// </summary>
        private ParameterBase CloneParam(ParameterBase param)
        {
            var clone = ObjectCloner.CloneObject(param, ObjectCloner.CloneOptionEnum.Alpha);
            return clone as ParameterBase;
        }

        /// <summary>
        /// The getter hands out an array copy, so changing it leaves the cache alone; the setter
        /// refills the same list, and a null value throws from AddRange after the list has already
        /// been cleared.
        /// </summary>
        [Ignore]
        public DynamicProperty[] DynamicPropertiesCache
        {
            get { return MyDynamicPropertiesCache.ToArray(); }
            set
            {
                MyDynamicPropertiesCache.Clear();
                MyDynamicPropertiesCache.AddRange(value);
            }
        }
        #endregion

        public string GetDynamicPropertiesCategoryName()
        {
            return "Subassembly Parameters";
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        /// <summary>
        /// Maps an exported invoked point to a host id: PointId plus its position in the export
        /// list plus one. With PointId "20" and list {"3","7","9"}, id 7 is at index 1 and becomes
        /// 22; an id not in the list gives -1.
        /// </summary>
        private int GetInvokedPointId(int OldId, IEnumerable<string> SpecialVectorEndPointIds)
        {
            var baseId = int.Parse(PointId);
            var index = SpecialVectorEndPointIds.ToList().IndexOf(OldId.ToString());
            var newId = -1;
            if (index >= 0)
                newId = baseId + index + 1;
            return newId;
        }

        /// <summary>
        /// Three outcomes: Design mode with stored invoked graphics, Design mode with a plain
        /// extension link, or a runtime invocation in any other case; each replaces all three
        /// outputs, nullifies attachment codes and returns true.
        /// </summary>
        public override bool GetGeometry(Enumerations.SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            // The side is read once here for resolving the layout expressions; the layout branch
            // reads it again as the x multiplier.
            double inSide = SaRtUtils.GetSide()();

            base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);

            bool OriginExists = false;
            // p0 is the resolved reference point; the out flag tells whether that origin exists.
            var p0 = SaRtUtils.GetRefPoint()(RefPoint, out OriginExists);
            var p1 = new SaPointBase();

            // p1 is the end point carrying this geometry's PointId; it starts on p0 and each
            // branch moves it.
            p1.Id = int.Parse(PointId);
            p1.Codes = string.Empty;
            p1.PointType = PointTypeEnum.Normal;
            p1.GeometryId = GeometryId;
            p1.SetGeom(this);

            p1.FromPoint(p0.ToPoint());
            p1.PointType = PointTypeEnum.InvokeSubassemblyEndPoint;
            var epIds = GetSpecialVectorEndPointIds();

            var hostIsSas = SaRtUtils.GetHostIsSaS()();
            // The end point exists if the origin does, or whenever the host is SaS.
            p1.Exists = OriginExists ? true : hostIsSas;
            if (hostIsSas)
            {
                p1.SetActualExistsForCalcInSaS(p0.ActualExistsForCalcInSaS());
            }

            // Design mode with layout drawing on but neither a SaS host nor stored invoked points
            // does not enter here and falls through to the runtime invocation branch.
            if (Mode == Enumerations.SaMode.Design && (hostIsSas || (InvokedSaPoints != null && InvokedSaPoints.Count() > 0)) && UseInvokedGraphics(hostIsSas))
            {
                var retPts = new List<ISaPointBase>();

                if (OriginExists || hostIsSas)
                {
                    if (InvokedSaPoints != null)
                    {
                        if (epIds != null && epIds.Count() > 0)
                        {
                            // Only invoked points whose ids are listed as export points are
                            // copied, renumbered via GetInvokedPointId and moved by p0.
                            foreach (var pb in InvokedSaPoints.Where(pb_item => epIds.Contains(pb_item.InvokedSaId.ToString())))
                            {
                                var sp = new SaPointBase();
                                sp.Id = GetInvokedPointId(pb.InvokedSaId, epIds);
                                sp.Codes = pb.Codes;

                                sp.GeometryId = pb.GeometryId;
                                sp.InvokedSaName = pb.InvokedSaName;
                                sp.InvokedSaId = pb.InvokedSaId;
                                sp.InvokedSaGeometryId = pb.InvokedSaGeometryId;
                                sp.IsInvokedSa = true;

                                sp.SetGeom(this);
                                // Exported copies exist only with a real origin, not merely
                                // because the host is SaS.
                                sp.Exists = OriginExists;

                                sp.FromPoint(pb.ToPoint());
                                sp.Translate(p0.ToVector());
                                sp.PointType = PointTypeEnum.Normal;
                                retPts.Add(sp);
                            }
                        }

                        // As GetGraphicsElements builds the list, its last point is the virtual
                        // attachment point, so the end point is moved by that point's coordinates.
                        if (InvokedSaPoints.Count() > 0 && InvokedSaPoints.Last() != null)
                            p1.Translate(InvokedSaPoints.Last().ToVector());
                    }
                }

                retPts.Add(p1);

                // Invoked links and their points are moved by p0 in place; TranslatedPoints
                // ensures a point shared by several links moves only once.
                var MyVect = p0.ToVector();
                var TranslatedPoints = new List<ISaPointBase>();
                foreach (var plink in InvokedSaLinks ?? Enumerable.Empty<ISaLinkBase>())
                {
                    // Invoked links are drawn masked.
                    plink.LinkType = LinkTypeEnum.Masked;

                    var AllPts = plink.GetAllPoints();
                    var UntranslatedPts = AllPts.Where(p => !TranslatedPoints.Contains(p));

                    if (UntranslatedPts.Count() > 0)
                    {
                        var UntranslatedList = UntranslatedPts.ToList();
                        UntranslatedList.ForEach(p => p.Translate(MyVect));
                        TranslatedPoints.AddRange(UntranslatedPts);
                    }
                }

                Links = InvokedSaLinks;
                Points = retPts;
                Shapes = InvokedSaShapes;
            }

            else if (Mode == Enumerations.SaMode.Design && !UseInvokedGraphics(hostIsSas))
            {
                // Offsets stay zero unless the host is SaS or the origin exists; otherwise both
                // expressions are resolved relative to the reference point.
                double xOffset = 0.0;
                double yOffset = 0.0;

                if (hostIsSas || OriginExists)
                {
                    var Xoffparam = SaRtUtils.GetParamValue()(LayoutDeltaOffset, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), inSide);
                    var Yoffparam = SaRtUtils.GetParamValue()(LayoutDeltaElevation, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), inSide);

                    ConversionUtils.TryParseDouble(Xoffparam, out xOffset);
                    ConversionUtils.TryParseDouble(Yoffparam, out yOffset); 
                }

                // The side sets direction: the default offset "1.0" with a side of -1 puts the end
                // point at x -1.0 from p0.
                xOffset *= SaRtUtils.GetSide()();
                
                var OffsetVect = new System.Windows.Vector(xOffset, yOffset);
                p1.Translate(OffsetVect);

                // The extension link joins the reference point to the offset end point and has no
                // id of its own.
                var pl = new SaLinkBase();
                pl.Id = -1;
                pl.LinkType = LinkTypeEnum.InvokeSubassemblyExtension;
                pl.P0 = p0;
                pl.P1 = p1;
                pl.GeometryId = GeometryId;
               
                Points = new ISaPointBase[] { p1 };
                Links = new ISaLinkBase[] { pl };
                Shapes = null;
            }
                       
            else
            {

                // Without an origin these stay null, so only the end point is returned.
                IEnumerable<ISaPointBase> ShpPoints = null;
                IEnumerable<ISaLinkBase> ShpLinks = null;
                IEnumerable<ISaShapeBase> ShpShapes = null;

                if (OriginExists)
                {
                    List<IdVectorPair> RtOutputMappings = new List<IdVectorPair>();
                    // Resolved lazily, at the moment the invocation enumerates them.
                    var RuntimeParamOverrides = GetRuntimeParamOverrides(Mode, SaRtUtils);

                    try
                    {
                        var inVec = p0.ToVector();
                        var InvokeSub = SaRtUtils.InvokeSubassembly();
                        var SubName = SubassemblyName;
                        var InvRtParams = RuntimeParamOverrides;
                        var ExportPortNames = epIds;
                        var catal = GetParentSubassembly().GetCatalog();
                        // The returned vector is the end point's displacement from p0; the
                        // callback runs postback mappings and writes output parameters back while
                        // the origin exists.
                        var outToApply = InvokeSub(SubName,
                                                    inVec,
                                                    InvRtParams,
                                                    ExportPortNames,
                                                    catal,
                                                    new GsaGeometryHelper.HandlePostbackMappingsDelegate(
                                                        (externalParams, internalParams, _SaRtUtils) =>
                                                        {
                                                            if (OriginExists)
                                                            {
                                                                HandlePostbackMappings(internalParams, _SaRtUtils);
                                                                UpdateOutputParamValues(SaRtUtils, RuntimeParamOverrides, externalParams);
                                                            }
                                                        })
                                                   , out RtOutputMappings, out ShpPoints, out ShpLinks, out ShpShapes);

                        // A NaN length marks a failed invocation: with TrapAbort on, the end point
                        // is hidden at p0, otherwise the host subassembly is aborted with an empty
                        // message.
                        if (double.IsNaN(outToApply.Length))
                        {
                            if (TrapAbort.ToLower().StartsWith("y"))
                            {
                                p1.Exists = false;
                                p1.FromPoint(p0.ToPoint());
                            }
                            else
                            {
                                SaRtUtils.AbortSubassembly()(string.Empty);
                            }
                        }
                        else
                        {
                            p1.FromPoint(p0.ToPoint() + outToApply);
                        }                        
                    }
                    catch (Exception ex)
                    {
                        // Exceptions are treated like a NaN result when TrapAbort is on and
                        // rethrown otherwise.
                        if (TrapAbort.ToLower().StartsWith("y"))
                        {
                            p1.Exists = false;
                            p1.FromPoint(p0.ToPoint());
                        }
                        else
                        {
                            throw ex;
                        }
                    }                   
                }

                // Union appends the end point to the invoked points and drops duplicates.
                Points = ShpPoints != null && ShpPoints.Count() > 0 ? ShpPoints.Union(new ISaPointBase[] { p1 }).ToArray() : new ISaPointBase[] { p1 };
                Links = ShpLinks;
                Shapes = ShpShapes;
            }
            // Applies to the output of all three branches.
            NullifyAttachmentPointCodes(Points);
            return true;
        }

        /// <summary>
        /// For every override whose tag is an Output parameter and whose value is not empty, reads
        /// the invoked subassembly's external parameter of the same name and passes the override's
        /// text, that value and the parent subassembly to SetVariableValue; overrides with no
        /// matching parameter are skipped.
        /// </summary>
        protected void UpdateOutputParamValues(GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, IEnumerable<NameValuePair> RuntimeParamOverrides, ExternalParameters invSaExtParams)
        {
            if (RuntimeParamOverrides != null)
            {
                var OutputSaParams =
                    RuntimeParamOverrides.Where(
                        nvp => nvp != null && nvp.Tag != null && nvp.Tag is ParameterBase && (nvp.Tag as ParameterBase).ParamType == SaParamTypeEnum.Output);

                foreach (var OutputSaParam in OutputSaParams)
                {
                    if (OutputSaParam.Value != null && OutputSaParam.Value.ToString() != string.Empty)
                    {
                        var invSaExtParam = invSaExtParams.GetParameter(OutputSaParam.Name);
                        if (invSaExtParam != null)
                            SaRtUtils.SetVariableValue()(OutputSaParam.Value.ToString(), invSaExtParam.GetValue(), this.GetParentSubassembly());
                    }
                }
            }
        }
         
		/// <summary>
		/// Defaults to false; subclasses can override.
		/// </summary>
		public virtual bool AllowAddLink()
		{
			return false;
		}

		public override bool UseGetLabelText()
		{
			return true;
		}

		/// <summary>
		/// Updates the first cached entry of that name and its tag, since GetDynamicProperties
		/// restores from the entry value while GetNvpTagValue reads the tag. An unknown name is
		/// added without a tag; ParamIsCached never matches such an entry, so the next
		/// GetDynamicProperties removes it or replaces it with a fresh one.
		/// </summary>
		public void SetProperty(string name, object value)
		{
			var matchSetEntry = MyDynamicPropertiesCache.Where(nvp => nvp.Name == name);
			if (matchSetEntry.Count() > 0)
			{
				matchSetEntry.First().Value = value.ToString();
				if (matchSetEntry.First().Tag != null)
					matchSetEntry.First().Tag.Value = value.ToString();
			}
			else
			{
				MyDynamicPropertiesCache.Add(new DynamicProperty(name, value.ToString()));
			}
		}

        /// <summary>
        /// Adds the parent's origin offset to the vector: (2, 1) with an offset of (0.5, 0) gives
        /// (2.5, 1).
        /// </summary>
        protected virtual System.Windows.Vector OverrideOriginOffsetVector(Vector DefaultVect)
        {
            var transformed = DefaultVect + this.GetParentSubassembly().OriginOffset;

            return new Vector(transformed.X, transformed.Y);
        }

        /// <summary>
        /// Builds the drawn copy of the invoked subassembly and stores its points, links and shapes
        /// for GetGeometry; First throws if the catalog has no item with this name.
        /// </summary>
        public virtual System.Collections.Generic.IEnumerable<IGraphicElement> GetGraphicsElements(GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, System.Windows.FrameworkElement Vp3dx)
        {
            var retList = new List<IGraphicElement>();
            Subassembly SaCopy = null;

            SaCopy = ObjectCloner.Clone(GetParentSubassembly().GetCatalog().GetItemsSource().Where(item => item.Name == this.SubassemblyName).First(), ObjectCloner.CloneOptionEnum.Alpha);
            // The copy is pointed back at the parent's catalog.
            SaCopy.SetCatalog(GetParentSubassembly().GetCatalog());

            var runtimeOverrides = GetRuntimeParamOverrides(Enumerations.SaMode.Layout,SaRtUtils);
            foreach (var paramRtOverride in runtimeOverrides)
            {
                var matchSaCopyParams = SaCopy.ExternalParameters.GetParameter(paramRtOverride.Name);
                if (matchSaCopyParams != null)
                {
                    // Resolved override values are written as text; names the copy does not have
                    // are ignored.
                    matchSaCopyParams.Value = paramRtOverride.Value.ToString();
                }
            }

            var HasInvalidParamValue = false;            
            // The out flag is the same origin flag GetGeometry receives from this call.
            var RefPt = SaRtUtils.GetRefPoint()(RefPoint, out HasInvalidParamValue);
            var InvokeVector = OverrideOriginOffsetVector(RefPt.ToVector());
                        
            SaCopy.OriginOffset = new Point(InvokeVector.X, InvokeVector.Y);

            ISaGraphicsElement modelVisual3DX = null;            

            Point InvokedAttachmentPt = RefPt.ToPoint();
            var AllPts = new List<ISaPointBase>();

            var HostIsSaS = SaRtUtils.GetHostIsSaS()();
            // Same rule as the end point's Exists in GetGeometry: true with a real origin or a SaS
            // host.
            var OriginExists = HasInvalidParamValue ? true : HostIsSaS;

            if (OriginExists)
            {
                modelVisual3DX = GraphicElementUtilities.CreateNewInvokedSaGraphicElementInstance();
                modelVisual3DX.SetViewport3DX(Vp3dx);
                modelVisual3DX.IsInvokedSa = true;

                modelVisual3DX.SetDataSourceElement(SaCopy ,false);

                // The element's existing transform is applied first, then the translation to the
                // invoke position.
                var TransformGroup = modelVisual3DX.Transform;
                var InvokedSaXform = new TranslateTransform3D(InvokeVector.X, InvokeVector.Y, 0.0);

                var gp = new Transform3DGroup();
                gp.Children.Add(TransformGroup);
                gp.Children.Add(InvokedSaXform);
                modelVisual3DX.Transform = gp;

                modelVisual3DX.AddToModel(Vp3dx);
                retList.Add(modelVisual3DX);

                AllPts.AddRange(SaCopy.GetPointsCollection());
                // Picks the attachment position from the copy's own points.
                InvokedAttachmentPt = GetInvokedGraphicsAttachmentPoint(AllPts);
            }

            // A virtual attachment point is always added last, which GetGeometry relies on through
            // Last(); without an origin it is the only point and sits on the reference point.
            var AttachmentPt = new SaPointBase();
            AttachmentPt.FromPoint(InvokedAttachmentPt);
            AttachmentPt.Exists = true;
            AttachmentPt.IsAttachment = true;
            AttachmentPt.GeometryId = -1;
            AttachmentPt.IsVirtual = true;
            AllPts.Add(AttachmentPt);

            if (OriginExists)
            {
                // Links and shapes are marked as invoked with this subassembly's name and this
                // geometry's id.
                var invokedSaLinkGeometry = SaCopy.GetLinksCollection().Cast<ISaGeometryBase>().Union(SaCopy.GetShapesCollection().Cast<ISaGeometryBase>());
                foreach (var plink in invokedSaLinkGeometry)
                {
                    plink.ConvertToInvoked(this.SubassemblyName ,-1,this.GeometryId);            
                }
            }

            InvokedSaPoints = AllPts;
            // Links and shapes are stored even when no origin exists.
            InvokedSaLinks = SaCopy.GetLinksCollection();
            InvokedSaShapes = SaCopy.GetShapesCollection();
            
            // Every stored point, including the virtual one, is marked as invoked and bound to
            // this geometry.
            foreach (var p in this.InvokedSaPoints)
            {
                p.ConvertToInvoked(this.SubassemblyName ,-1,this.GeometryId);
                p.SetGeom(this);
            }

            // Postback mappings and output parameters are handled only when the origin exists.
            if (OriginExists)
            {
                HandlePostbackMappings(SaCopy.InternalParameters, SaRtUtils);
                UpdateOutputParamValues(SaRtUtils, runtimeOverrides, SaCopy.GetExternalParametersSrc());
            }
            return retList;
        }

        /// <summary>
        /// Prefers the last existing, non-virtual, non-deferred attachment point with a positive
        /// id, falls back to the last such point of any kind, and returns (0, 0) if none qualifies.
        /// </summary>
        protected Point GetInvokedGraphicsAttachmentPoint(IEnumerable<ISaPointBase> AllPts)
        {
            Point retPt = new Point();
            var ActualAttachmentPts = AllPts.Where(p => p != null && p.Exists && p.IsAttachment && p.Id > 0 && !p.IsVirtual && !p.IsDeferred);
            
            if (ActualAttachmentPts != null && ActualAttachmentPts.Count() > 0)
            {
                var matchingPt = ActualAttachmentPts.Last();

                retPt = matchingPt.ToPoint();
            }
            else
            {
                var ActualExportPts = AllPts.Where(p => p != null && p.Exists && p.Id > 0 && !p.IsVirtual && !p.IsDeferred);
                if (ActualExportPts != null && ActualExportPts.Count() > 0)
                {
                    retPt = ActualExportPts.Last().ToPoint();
                }
            }
            return retPt;
        }

        /// <summary>
        /// Filled by GetGraphicsElements and read by GetGeometry; null until graphics have been
        /// built.
        /// </summary>
        protected IEnumerable<ISaPointBase> InvokedSaPoints;
		protected IEnumerable<ISaLinkBase> InvokedSaLinks;
		protected IEnumerable<ISaShapeBase> InvokedSaShapes;

		/// <summary>
		/// Depends only on whether DrawSaInLayout starts with 'y'.
		/// </summary>
		public bool UseInvokedGraphics(bool HostIsSaS)
		{           
            return DrawSaInLayout.ToLower().StartsWith("y");
		}

		/// <summary>
		/// No-op hook called with the invoked subassembly's internal parameters after graphics
		/// building and after a runtime invocation when the origin exists.
		/// </summary>
		protected virtual void HandlePostbackMappings(InternalParameters InvokedSaInternalParams, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
		{            
		}

		/// <summary>
		/// Null by default, so no invoked points are exported in Design mode and the runtime
		/// invocation receives no export names.
		/// </summary>
		protected virtual IEnumerable<string> GetSpecialVectorEndPointIds()
		{
            return null;

		}
    }
}
