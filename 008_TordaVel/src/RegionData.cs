/*
 * Keeps a region's station values in ascending order and tells whether a station falls between the
 * lowest and highest of them. The setter, AddStation and AddStations each sort after changing the
 * list, and removal keeps the order, so IsStationOnRegion can read just the two ends.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace TordaVel {
    [Serializable]
    public class RegionData {
        private List<double> _Stations = new List<double>();
        public double[] Stations {
            // Returns a new array, so changes to it do not reach the stored list.
            get { return _Stations.ToArray(); }
            set {
                _Stations.Clear();

                if (value != null) {
                    // Unlike AddStation, duplicates in the given values are kept.
                    _Stations.AddRange(value);
                    _Stations.Sort();
                }
            }
        }

        public int idx { get; set; }

        public void AddStation(double sta) {
            if (!_Stations.Contains(sta)) { _Stations.Add(sta); }
            _Stations.Sort();
        }

        public void AddStations(IEnumerable<double> stations) {
            // Union drops duplicates, even ones already stored; if the result is empty, the list
            // is left as it was.
            IEnumerable<double> sorted = _Stations.Union(stations);
            if (sorted != null && sorted.Count() > 0) { _Stations = sorted.ToList(); _Stations.Sort(); }
        }

        public void RemoveStation(double sta) {
            if (_Stations.Contains(sta)) { _Stations.Remove(sta); }
        }

        public void ClearStations() {
            _Stations.Clear();
        }

        public bool IsStationOnRegion(double sta) {
            bool val = (_Stations.Count > 0);

            if (val) {
                double firstSta = _Stations.First();
                double lastSta = _Stations.Last();

                // With stations 10, 20 and 50, station 15 gives true and 60 gives false; an empty
                // list always gives false.
                val = (firstSta <= sta) & (sta <= lastSta);
            }

            return val;

        }

    }
}
