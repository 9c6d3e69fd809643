// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.Surface (see stubs/Civil3D): the base of the surfaces.
namespace Autodesk.Civil.DatabaseServices
{
    public abstract class Surface : Entity
    {
        public string Name { get; set; } = "";

        /// <summary>The surface's elevation at a plan point; throws outside the surface.</summary>
        public abstract double FindElevationAtXY(double x, double y);
    }
}
