using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using BelviRen;
using BelviRen.Enumerations;
using BelviRen.GsaGeometry;
using BelviRen.SaGeometryBase;
using Xunit;

/// <summary>
/// Plays the host's part for one subassembly: holds the points made so far by id and hands the
/// components the callbacks they read (parameter values, points, side, mode).
/// </summary>
class Host
{
    public readonly Subassembly Subassembly = new Subassembly();
    public readonly Dictionary<string, ISaPointBase> Points = new Dictionary<string, ISaPointBase>();
    public double Side = 1.0;
    public GsaGeometryHelper.SubassemblyRuntimeUtilities Utils;

    public Host()
    {
        var callbacks = new Dictionary<string, object>
        {
            ["GetPoint"] = new GsaGeometryHelper.GetPointDelegate(GetPoint),
            ["GetRefPoint"] = new GsaGeometryHelper.GetRefPointDelegate(GetRefPoint),
            ["GetParamRuntimeValue"] = new GsaGeometryHelper.GetParamValueDelegate((text, sa, gp, id, side) =>
                GsaGeometryHelper.GetParamValueGseLayout(text, sa, gp, SaMode.Runtime, side)),
            ["GetSide"] = new GsaGeometryHelper.GetSideDelegate(() => Side),
            ["GetCurrentMode"] = new GsaGeometryHelper.GetCurrentModeDelegate(() => SaMode.Runtime),
            ["GetHostIsSaS"] = new GsaGeometryHelper.HostIsSaSDelegate(() => false),
        };
        ConstructorInfo ctor = typeof(GsaGeometryHelper.SubassemblyRuntimeUtilities).GetConstructors().Single();
        Utils = (GsaGeometryHelper.SubassemblyRuntimeUtilities)ctor.Invoke(ctor.GetParameters()
            .Select(p => callbacks.TryGetValue(p.Name, out object cb) ? cb : null).ToArray());
    }

    public void AddPoint(int id, double offset, double elevation)
    {
        Points[id.ToString()] = new SaPointBase { Id = id, Offset = offset, Elevation = elevation, Exists = true };
    }

    ISaPointBase GetPoint(string id) => Points.TryGetValue(id, out ISaPointBase p) ? p : null;

    ISaPointBase GetRefPoint(string id, out bool exists)
    {
        ISaPointBase p = GetPoint(id);
        exists = p != null && p.Exists;
        return p;
    }

    /// <summary>Runs one component as the host does and keeps the points it makes.</summary>
    public ISaPointBase Run(GsaGeometryBase component)
    {
        Subassembly.AddGeometry(component);
        Assert.True(component.GetGeometry(SaMode.Runtime, Utils, out IEnumerable<ISaPointBase> points, out _, out _));
        ISaPointBase made = points.Single();
        Points[made.Id.ToString()] = made;
        return made;
    }
}
