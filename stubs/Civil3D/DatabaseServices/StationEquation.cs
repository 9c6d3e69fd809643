// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.StationEquation (see stubs/Civil3D): where the station numbering
// jumps: at raw station RawStationBack the station StationBack becomes StationAhead. In the drawing file, inside the
// alignment: <stationEquation rawStationBack="1050" stationBack="1050" stationAhead="1000"/>.
namespace Autodesk.Civil.DatabaseServices
{
    public class StationEquation
    {
        public double RawStationBack { get; set; }
        public double StationBack { get; set; }
        public double StationAhead { get; set; }
    }
}
