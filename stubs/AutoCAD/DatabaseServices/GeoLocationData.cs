// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.GeoLocationData (see stubs/AutoCAD): ties a design point of the
// drawing to a reference point on the earth (longitude, latitude, altitude); drawing units are HorizontalUnitScale metres.
// The transforms use a plane tangent to a sphere of radius 6378137 m at the reference point (no map projection), true
// north along +Y. Kept in the named-objects dictionary under ACAD_GEOGRAPHICDATA; in the drawing file:
// <GeoLocationData key="ACAD_GEOGRAPHICDATA" coordinateSystem="..." designPoint="x,y,z" referencePoint="lon,lat,alt" unitScale="0.3048006096"/>.
using System;
using Autodesk.AutoCAD.Geometry;
using StandIn;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class GeoLocationData : DBObject
    {
        private const double EarthRadius = 6378137;

        public string CoordinateSystem { get; set; } = "";
        public Point3d DesignPoint { get; set; }
        public Point3d ReferencePoint { get; set; }
        public double HorizontalUnitScale { get; set; } = 1;

        /// <summary>A drawing point as (longitude, latitude, altitude) in degrees.</summary>
        public Point3d TransformToLonLatAlt(Point3d dwgPoint)
        {
            double lat0 = ReferencePoint.Y * Math.PI / 180;
            double north = (dwgPoint.Y - DesignPoint.Y) * HorizontalUnitScale, east = (dwgPoint.X - DesignPoint.X) * HorizontalUnitScale;
            return new Point3d(ReferencePoint.X + east / (EarthRadius * Math.Cos(lat0)) * 180 / Math.PI,
                ReferencePoint.Y + north / EarthRadius * 180 / Math.PI, ReferencePoint.Z + (dwgPoint.Z - DesignPoint.Z) * HorizontalUnitScale);
        }

        /// <summary>(longitude, latitude, altitude) in degrees as a drawing point.</summary>
        public Point3d TransformFromLonLatAlt(Point3d geoPoint)
        {
            double lat0 = ReferencePoint.Y * Math.PI / 180;
            double east = (geoPoint.X - ReferencePoint.X) * Math.PI / 180 * EarthRadius * Math.Cos(lat0);
            double north = (geoPoint.Y - ReferencePoint.Y) * Math.PI / 180 * EarthRadius;
            return new Point3d(DesignPoint.X + east / HorizontalUnitScale, DesignPoint.Y + north / HorizontalUnitScale,
                DesignPoint.Z + (geoPoint.Z - ReferencePoint.Z) / HorizontalUnitScale);
        }

        protected internal override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("coordinateSystem", CoordinateSystem);
            filer.Write("designPoint", DesignPoint);
            filer.Write("referencePoint", ReferencePoint);
            filer.Write("unitScale", HorizontalUnitScale);
        }

        protected internal override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            CoordinateSystem = filer.ReadString("coordinateSystem", "");
            DesignPoint = filer.ReadPoint3d("designPoint");
            ReferencePoint = filer.ReadPoint3d("referencePoint");
            HorizontalUnitScale = filer.ReadDouble("unitScale", 1);
        }
    }
}
