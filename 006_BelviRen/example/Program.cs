using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml.Serialization;
using BelviRen;
using BelviRen.Parameters;
using BelviRen.SaGeometryBase;
using BelviRen.SaUtils;
using SubassemblyHost;

/// <summary>
/// Loads a subassembly definition (its XML form) and runs it at stations of a baseline in a drawing, printing the points,
/// links and shapes it makes (codes, offsets from the baseline, elevations) and its variables and parameters after the run.
/// Usage: BelviRenExample subassembly.xml drawing.xml alignment profile side [parameter=value...] station...
/// </summary>
static class Program
{
    static int Main(string[] args)
    {
        if (args.Length < 6)
        {
            Console.WriteLine("usage: BelviRenExample subassembly.xml drawing.xml alignment profile side(1 right, -1 left) [parameter=value...] station...");
            return 1;
        }
        CultureInfo.DefaultThreadCurrentCulture = CultureInfo.InvariantCulture;
        Subassembly sa;
        using (StreamReader reader = new StreamReader(args[0]))
        {
            sa = (Subassembly)new XmlSerializer(typeof(Subassembly)).Deserialize(reader);
        }
        CorridorHost host = new CorridorHost(args[1], args[2], args[3]);
        double side = double.Parse(args[4], CultureInfo.InvariantCulture);

        foreach (string[] nameValue in args.Skip(5).Where(a => a.Contains("=")).Select(a => a.Split(new[] { '=' }, 2)))
        {
            sa.ExternalParameters.GetParameter(nameValue[0]).Value = nameValue[1];
        }

        foreach (double station in args.Skip(5).Where(a => !a.Contains("=")).Select(a => double.Parse(a, CultureInfo.InvariantCulture)))
        {
            SubassemblyRunner runner = host.Run(sa, station, side);
            double z0 = host.OriginElevation;
            Console.WriteLine("station {0:0.00}: {1} (origin elevation {2:0.000})", station, sa.Name, z0);
            foreach (ISaPointBase p in sa.GetPointsCollection().Where(p => p.Exists && !p.IsVirtual))
                Console.WriteLine("  point {0} [{1}] offset {2:0.000} elevation {3:0.000}", p.Id, p.Codes, p.Offset, z0 + p.Elevation);
            foreach (ISaPointBase p in sa.GetPointsCollection().Where(p => p.Exists && p.IsVirtual && p.Id > 1))
                Console.WriteLine("  flow point {0} ({1})", p.Id, p.PointType);
            foreach (ISaLinkBase l in sa.GetLinksCollection().Where(l => l.Exists && l.Id > 0))
                Console.WriteLine("  link {0} [{1}] {2}", l.Id, l.Codes,
                    string.Join(" ", l.GetAllPoints().Select(p => string.Format("{0:0.000},{1:0.000}", p.Offset, z0 + p.Elevation))));
            foreach (ISaShapeBase s in sa.GetShapesCollection().Where(s => s.Exists))
                Console.WriteLine("  shape {0} [{1}] links {2}", s.Id, s.Codes,
                    string.Join(",", ((SaShapeBase)s).GetSaLinks().Select(l => l.Id)));
            foreach (ParameterBase v in sa.InternalParameters.Items.Concat(sa.ExternalParameters.Items))
                Console.WriteLine("  {0} = {1}", v.Name, v.GetValue());
            foreach (string m in host.Messages) Console.WriteLine("  " + m);
            host.Messages.Clear();
            if (runner.AbortMessage != null) Console.WriteLine("  run ended: " + runner.AbortMessage);
        }
        return 0;
    }
}
