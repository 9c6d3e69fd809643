// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.BaselineRegion (see stubs/Civil3D): a region of a corridor's
// baseline, from its start to its end station, built at the frequency's stations and at the stations added to it.
using Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.Civil.DatabaseServices
{
    public class BaselineRegion
    {
        private readonly Corridor corridor;

        internal BaselineRegion(Corridor corridor)
        {
            this.corridor = corridor;
        }

        public double StartStation => corridor.StartStation;
        public double EndStation => corridor.EndStation;
        public bool IsProcessed => true;

        /// <summary>Every station the region is built at, in order.</summary>
        public double[] SortedStations() => corridor.SortedStations();

        /// <summary>The stations added to the region (beyond its frequency's).</summary>
        public double[] AdditionalStations() => corridor.AdditionalStations();

        public void AddStation(double station, string description) => corridor.AddStation(station, description);

        public void DeleteStation(double station) => corridor.DeleteStation(station);
    }
}
