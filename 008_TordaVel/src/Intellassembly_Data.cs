/*
 * Serializable records that store per-corridor design data keyed by drawing-object handles.
 * IntellassemblyDataRecord keeps BaselineRecords and CorridorSpecialStationsRecords, and its Add
 * methods replace any entry that has the same handle. A BaselineRecord owns GeometryRecords,
 * corridor handles and RegionData. It also works as a cursor over CriticalStationData:
 * SetInitialPosition loads and sorts the station data and picks a start index, then Peek reads
 * relative to that index and Pop reads and advances in the LookRight direction. Each
 * CriticalStationData links back to its owning GeometryRecord. That link is set when stations are
 * assigned or intersected, and it is how named record values are looked up.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using SybeTraAppUtils.AutoCad.Base;

namespace TordaVel
{
    [Serializable]
    public class IntellassemblyDataRecord
    {
        /// <summary>
        /// Backing lists for the array properties; each getter returns a new array, so edits to a
        /// returned array never reach these lists.
        /// </summary>
        private List<BaselineRecord> BaselineRecordsList = new List<BaselineRecord>();
        private List<CorridorSpecialStationsRecord> CorridorSpecialStationsRecordList = new List<CorridorSpecialStationsRecord>();

        /// <summary>
        /// The setter drops null entries and entries whose BaselineHandle is 0 but keeps repeated
        /// handles as given; setting [a(5), null, b(0)] stores only a.
        /// </summary>
        public BaselineRecord[] BaselineRecords { get { return BaselineRecordsList.ToArray(); } set { BaselineRecordsList.Clear(); if (value != null) { BaselineRecordsList.AddRange(value.Where(br => br != null && br.BaselineHandle != 0).ToArray()); } } }
        /// <summary>
        /// Unlike BaselineRecords, this setter applies no filtering; a null value just empties the
        /// list.
        /// </summary>
        public CorridorSpecialStationsRecord[] CorridorSpecialStationsRecords { get { return CorridorSpecialStationsRecordList.ToArray(); } set { CorridorSpecialStationsRecordList.Clear(); if (value != null) { CorridorSpecialStationsRecordList.AddRange(value); } } }

        /// <summary>
        /// Returns the last record with the given handle, so when the setter loaded duplicates the
        /// latest one wins; returns null when none match.
        /// </summary>
        public BaselineRecord GetBaselineRecord(long AlignmentHandle)
        {
            var blr = from blRec in BaselineRecordsList
                      where blRec.BaselineHandle == AlignmentHandle
                      select blRec;

            if(blr != null && blr.Count() > 0)
            {
                return blr.Last();
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Removes only the record GetBaselineRecord picks, which is the last match; earlier
        /// duplicates for the same handle stay.
        /// </summary>
        public void RemoveBaselineRecord(long AlignmentHandle)
        {
            BaselineRecord br = GetBaselineRecord(AlignmentHandle);

            if(br != null)
            {
                BaselineRecordsList.Remove(br);
            }
        }

        public void RemoveBaselineRecord(BaselineRecord value)
        {
            if(value != null)
            {
                BaselineRecordsList.Remove(value);
            }
        }

        public void PurgeAllBaselineRecords()
        {
            BaselineRecordsList.Clear();
        }

        /// <summary>
        /// Keeps at most one record per handle by removing the current match before appending.
        /// value must not be null because its BaselineHandle is read first. Unlike the setter, a
        /// handle of 0 is accepted here.
        /// </summary>
        public void AddBaselineRecord(BaselineRecord value)
        {
            RemoveBaselineRecord(value.BaselineHandle);
            BaselineRecordsList.Add(value);
        }



        /// <summary>
        /// Same lookup rule as GetBaselineRecord: the last record with a matching CorridorHandle,
        /// or null.
        /// </summary>
        public CorridorSpecialStationsRecord GetCorridorSpecialStationsRecord(long CorridorHandle)
        {
            var css = from cssRec in CorridorSpecialStationsRecordList
                      where cssRec.CorridorHandle == CorridorHandle
                      select cssRec;

            if (css != null && css.Count() > 0)
            {
                return css.Last();
            }
            else
            {
                return null;
            }
        }

        public void RemoveCorridorSpecialStationsRecord(long CorridorHandle)
        {
            CorridorSpecialStationsRecord cs = GetCorridorSpecialStationsRecord(CorridorHandle);

            if (cs != null)
            {
                CorridorSpecialStationsRecordList.Remove(cs);
            }
        }

        /// <summary>
        /// Replaces any record with the same CorridorHandle and appends the new one at the end.
        /// </summary>
        public void AddCorridorSpecialStationsRecord(CorridorSpecialStationsRecord value)
        {
            RemoveCorridorSpecialStationsRecord(value.CorridorHandle);
            CorridorSpecialStationsRecordList.Add(value);
        }

        /// <summary>
        /// Collects the geometry SrcObjectHandles of every baseline and removes repeats, keeping
        /// first-seen order; with no baselines the result is empty.
        /// </summary>
        public IEnumerable<long> GetAllTargetGeometryHandles()
        {
            List<long> handles = new List<long>();

            if (BaselineRecordsList != null)
            {
                IEnumerable<long> temp;
                foreach (BaselineRecord br in BaselineRecordsList)
                {
                    temp = br.GetAllTargetGeometryHandles();
                    if (temp != null && temp.Count() > 0)
                    {
                        handles.AddRange(temp);
                    }
                }
            }

            return handles.Distinct();
        }

        /// <summary>
        /// Finds the corridors that use a target: baselines that reference TargetHandle and have at
        /// least one corridor handle. For example, A targets {7,9} with corridors {100} and B
        /// targets {7} with {100,200}; for 7 this yields 100, 200.
        /// </summary>
        public IEnumerable<long> GetCorridorHandlesByTarget(long TargetHandle)
        {
            List<long> corridors = new List<long>();
            IEnumerable<BaselineRecord> brs = BaselineRecordsList.Where(br => br.GetAllTargetGeometryHandles().Contains(TargetHandle) && br.CorridorHandles.Count() > 0);
            if (brs != null && brs.Count() > 0)
            {
                foreach (BaselineRecord br in brs)
                {
                    corridors.AddRange(br.CorridorHandles);
                }
            }

            return corridors.Distinct();
        }
    }

    [Serializable]
    public class CorridorSpecialStationsRecord
    {
        private List<Double> StationsList = new List<double>();

        public long CorridorHandle { get; set; }
        /// <summary>
        /// A null or empty value leaves the list empty.
        /// </summary>
        public Double[] Stations { get { return StationsList.ToArray(); } set { StationsList.Clear(); if (value != null && value.Count() > 0) { StationsList.AddRange(value); } } }

    }

    [Serializable]
    public class CriticalStationData : MideLia.TaggedItemBase, IComparable<CriticalStationData>
    {
        /// <summary>
        /// Not set by either constructor; it is filled by SetOwner, by the
        /// GeometryRecord.CriticalStations setter, or by BaselineRecord.GetStationData for freshly
        /// intersected data.
        /// </summary>
        GeometryRecord owner = null;

        /// <summary>
        /// Defaults every number to 0 and both codes to Unspecified.
        /// </summary>
        public CriticalStationData()
            : this(0, 0, 0, 0, TypeCodeEnum.Unspecified, SubTypeCodeEnum.Unspecified, 0)
        {
        }

        public CriticalStationData(double Station, double OffsetToBaseline, double Elevation, double Bulge, TypeCodeEnum TypeCode, SubTypeCodeEnum SubTypeCode, double SegmentFrequencyOverride)
        {
            this.Station = Station;
            this.OffsetToBaseline = OffsetToBaseline;
            this.Elevation = Elevation;
            this.Bulge = Bulge;
            this.TypeCode = TypeCode;
            this.SubTypeCode = SubTypeCode;
            this.SegmentFrequencyOverride = SegmentFrequencyOverride;
            
        }

        public void SetOwner(GeometryRecord owner)
        {
            this.owner = owner;
        }

        public GeometryRecord GetOwner()
        {
            return owner;
        }

        public Double Station { get; set; }
        public Double OffsetToBaseline { get; set; }
        public Double Elevation { get; set; }
        public Double Bulge { get; set; }
        public TypeCodeEnum TypeCode { get; set; }
        public SubTypeCodeEnum SubTypeCode { get; set; }
        public Double SegmentFrequencyOverride { get; set; }

        /// <summary>
        /// Matches names case-insensitively through ToLower and returns the first matching Value.
        /// The result is an empty string with no owner, no record data or no match, and null when
        /// the matching pair's Value is null. name must not be null once the owner has data.
        /// </summary>
        public string GetOwnerNamedPropertyValue(string name)
        {
            string result = String.Empty;
            
            if (owner != null && owner.HasRecordData())
            {
                IEnumerable<string> queryvalue = owner.GetRecordDataSrc().Where(nvp => nvp.Name.ToLower() == name.ToLower()).Select(nvp => nvp.Value);
                if (queryvalue != null && queryvalue.Count() > 0)
                {
                    result = queryvalue.First();
                }
            }

            return result;
        }

        #region IComparable<CriticalStationData> Members

        /// <summary>
        /// Orders by Station, then by OffsetToBaseline when the stations are exactly equal;
        /// List.Sort in GetStationData relies on this. Because it is an explicit implementation, it
        /// is reached only through IComparable&lt;CriticalStationData&gt;.
        /// </summary>
        int IComparable<CriticalStationData>.CompareTo(CriticalStationData other)
        {
            int result = 0;

            if(other.Station != Station)
            {
                result = Station.CompareTo(other.Station);
            }
            else
            {
                result = OffsetToBaseline.CompareTo(other.OffsetToBaseline);
            }
            return result;
        }

        #endregion

        /// <summary>
        /// Diagnostic text that includes the owner's own ToString when present; Elevation and Bulge
        /// are not printed. The finally block runs after the returned string is built, so clearing
        /// the builder doesn't affect it.
        /// </summary>
        public override string ToString()
        {
            StringBuilder sb = new StringBuilder();
            try
            {
                sb.Append("csd:");
                if (owner != null)
                {
                    sb.Append("  owner = [");
                    sb.Append(owner.ToString());
                    sb.Append("]");
                }

                sb.Append("; sta = ");
                sb.Append(Station.ToString());
                sb.Append("; offToBL = ");
                sb.Append(OffsetToBaseline.ToString());
                sb.Append("; SegFreqOverride = ");
                sb.Append(SegmentFrequencyOverride.ToString());
                
                sb.Append("; TypeCode = ");
                sb.Append(TypeCode.ToString());
                

                return sb.ToString();
            }
            finally
            {
                sb.Length = 0;
                sb = null;
            }
    
        }

    }

    [Serializable]
    public class GeometryRecord : MideLia.TaggedItemBase
    {
        private List<NameStringValuePair> RecordDataList = new List<NameStringValuePair>();
        private List<CriticalStationData> CriticalStationsList = new List<CriticalStationData>();

        /// <summary>
        /// CriticalGeometryFilterDistance starts at 0.5; every other field starts at 0, false or an
        /// empty string.
        /// </summary>
        public GeometryRecord()
        {
            Code = string.Empty;
            FrequencyOverride = 0;
            AngularFrequencyOverride = 0;
            IsOffsetTargetCompatible = false;
            SrcObjLayer = string.Empty;
            SrcObjStyle = string.Empty;
            SrcObjectType = string.Empty;
            SrcObjectHandle = 0;
            SrcObjName = string.Empty;
            CriticalGeometryFilterDistance = 0.5;
            XRefBtrObjectHandle = 0;
        }

        public Boolean IsOffsetTargetCompatible { get; set; }
        public string Code { get; set; }
        public Double CriticalGeometryFilterDistance { get; set; }
        public Double FrequencyOverride { get; set; }
        public Double AngularFrequencyOverride { get; set; }
        public long SrcObjectHandle { get; set; }
        public string SrcObjectType { get; set; }
        public string SrcObjStyle { get; set; }
        public string SrcObjLayer { get; set; }
        public string SrcObjName { get; set; }
        public long XRefBtrObjectHandle { get; set; }

        /// <summary>
        /// Diagnostic text built from the code and the source object's handle, name, style and
        /// layer.
        /// </summary>
        public override string ToString()
        {
            StringBuilder sb = new StringBuilder();
            try
            {
                sb.Append("gr: ");
                sb.Append("code = ");
                sb.Append(Code);
                sb.Append("; SrcObjHandle = ");
                sb.Append(SrcObjectHandle.ToString());
                sb.Append("; SrcObjName = ");
                sb.Append(SrcObjName);
                sb.Append("; SrcObjStyle = ");
                sb.Append(SrcObjStyle);
                sb.Append("; SrcObjLayer = ");
                sb.Append(SrcObjLayer);

                return sb.ToString();
            }
            finally
            {
                sb.Length = 0;
                sb = null;
            }
    
        }

        /// <summary>
        /// The setter replaces the contents with the given items, and the getter hands out a copy.
        /// </summary>
        public NameStringValuePair[] RecordData 
        {
            get
            {
                return RecordDataList.ToArray();
            }
            set
            {
                RecordDataList.Clear();
                RecordDataList.AddRange(value);
            }
        }

        /// <summary>
        /// Returns the live list, so changes made through it alter this record directly, unlike the
        /// copying RecordData property.
        /// </summary>
        public List<NameStringValuePair> GetRecordDataSrc()
        {
            return RecordDataList;
        }

        public Boolean HasRecordData()
        {
            return (RecordDataList != null && RecordDataList.Count > 0);
        }

        /// <summary>
        /// The setter stamps this record as owner on every incoming station while AddRange
        /// enumerates the Select, then orients the list with SortStations.
        /// </summary>
        public CriticalStationData[] CriticalStations
        {
            get
            {
                return CriticalStationsList.ToArray();
            }
            set
            {
                CriticalStationsList.Clear();
                CriticalStationsList.AddRange(value.Select(cd => { cd.SetOwner(this); return cd; }));
                SortStations();
            }
        }

        /// <summary>
        /// Appends without setting the owner or calling SortStations.
        /// </summary>
        public void AddStation(CriticalStationData value)
        {
            CriticalStationsList.Add(value);
        }

        public List<CriticalStationData> GetCriticalStationsSrc()
        {
            return CriticalStationsList;
        }

        public Boolean HasCriticalStations()
        {
            return (CriticalStationsList != null && CriticalStationsList.Count > 0);
        }

        /// <summary>
        /// Only reverses the list when the last station is lower than the first, so it expects
        /// entries already in station order one way or the other. [30,20,10] becomes [10,20,30],
        /// while [10,30,20] is left as is.
        /// </summary>
        public void SortStations()
        {
            if(CriticalStationsList.Count() > 0)
            {
                if (CriticalStationsList.Last().Station < CriticalStationsList.First().Station)
                {
                    CriticalStationsList.Reverse();
                }
            }
        }

        /// <summary>
        /// Matches Station with exact double equality and is evaluated lazily against the live
        /// list.
        /// </summary>
        public IEnumerable<CriticalStationData> GetStationDataAtStation(double station)
        {
            return CriticalStationsList.Where(csd => csd.Station == station);
        }

        /// <summary>
        /// Calls SortStations first, so it may reverse the list in place. It then tests whether
        /// station lies between the first and last entries inclusive; an empty list gives false.
        /// </summary>
        public bool ValidateStation(double station)
        {
            SortStations();
            return (CriticalStationsList.Count() > 0 && CriticalStationsList.First().Station <= station && station <= CriticalStationsList.Last().Station);
        }
    }

    [Serializable]
    public class BaselineRecord : MideLia.TaggedItemBase
    {
        public BaselineRecord()
        {
        }

        /// <summary>
        /// Stays null until SetInitialPosition (delegate overload) or SetCurrentStationData runs,
        /// and Peek and Pop return null while it is null.
        /// </summary>
        private List<CriticalStationData> MyCurrentStationData;

        private List<long> MyCorridorHandleList = new List<long>();
        public long[] CorridorHandles { get { return MyCorridorHandleList.ToArray(); }  set { MyCorridorHandleList.Clear(); MyCorridorHandleList.AddRange(value); } }
        public void ClearCorridorHandles()
        {
            MyCorridorHandleList.Clear();
        }

        /// <summary>
        /// List.Remove drops only the first occurrence of hnd.
        /// </summary>
        public void RemoveCorridorHandle(long hnd)
        {
            if (MyCorridorHandleList.Contains(hnd))
            {
                MyCorridorHandleList.Remove(hnd);
            }
        }
        public long BaselineHandle { get; set; }

        private List<GeometryRecord> MyGeometryRecordList = new List<GeometryRecord>();
        /// <summary>
        /// The setter does not deduplicate by SrcObjectHandle; only AddGeometryRecord does that.
        /// </summary>
        public GeometryRecord[] GeometryRecords { get { return MyGeometryRecordList.ToArray(); } set { MyGeometryRecordList.Clear(); MyGeometryRecordList.AddRange(value);  } }

        public List<GeometryRecord> GetGeometryListSrc()
        {
            return MyGeometryRecordList;
        }

        /// <summary>
        /// Returns a record whose SrcObjectHandle matches, or null; once AddGeometryRecord has kept
        /// handles unique there is at most one candidate.
        /// </summary>
        public GeometryRecord GetGeometryRecord(long srcObjHnd)
        {
            return MyGeometryRecordList.AsParallel().FirstOrDefault<GeometryRecord>(gr => gr.SrcObjectHandle == srcObjHnd);
        }

        public void ClearGeometryRecords()
        {
            MyGeometryRecordList.Clear();
        }

        public void RemoveGeometryRecord(long srcObjHnd)
        {
            GeometryRecord target = GetGeometryRecord(srcObjHnd);
            if (target != null)
            {
                MyGeometryRecordList.Remove(target);
            }
        }

        /// <summary>
        /// Replaces any record with the same SrcObjectHandle; a null value is ignored.
        /// </summary>
        public void AddGeometryRecord(GeometryRecord value)
        {
            if (value != null)
            {
                RemoveGeometryRecord(value.SrcObjectHandle);
                MyGeometryRecordList.Add(value);
            }
        }

        public void AddGeometryRecords(IEnumerable<GeometryRecord> values)
        {
            if (values != null)
            {
                foreach (GeometryRecord gr in values)
                {
                    AddGeometryRecord(gr);
                }
            }
        }

       
        /// <summary>
        /// Cursor state used by Peek and Pop: the direction, an index into MyCurrentStationData
        /// where -1 means no position, and a station that stays NaN until set.
        /// </summary>
        private bool LookRight = true;
        private int PositionIndex = -1;
        private double CurrentStation = double.NaN;

        /// <summary>
        /// Builds the sorted station data at Station across all geometry records. For each record
        /// it may start from cached stations, asks the delegate for new intersections, stamps them
        /// with their owner and merges them. An exception from one record skips only that record.
        /// </summary>
        private List<CriticalStationData> GetStationData(double Station, Utilities.IntersectOffsetTargetDelegate IntersectOffsetTargetMethod, bool UseCachedValues)
        {
            int precision = 5;
            List<CriticalStationData> StationData = new List<CriticalStationData>();

            // GeometryRecords returns a copy, so the loop works on a snapshot of the records.
            foreach (GeometryRecord gr in GeometryRecords)
            {
                try
                {
                    // With UseCachedValues it starts from the record's stored stations at exactly
                    // this Station; otherwise it starts empty.
                    List<CriticalStationData> Intersections = (UseCachedValues) ? gr.GetStationDataAtStation(Station).ToList() : new List<CriticalStationData>();
                    IEnumerable<CriticalStationData> newIntersections = IntersectOffsetTargetMethod(Station, gr.SrcObjectHandle, BaselineHandle);

                    if (newIntersections != null && newIntersections.Count() > 0)
                    {
                        foreach (CriticalStationData csd in newIntersections)
                        {
                            csd.SetOwner(gr);
                        }

                        if (Intersections == null)
                        {
                            Intersections = newIntersections.ToList();
                        }
                        else if (Intersections.Count == 0) // or if what we pulled from the cache was empty.
                        {
                            Intersections.AddRange(newIntersections);
                        }
                        else // if we have cached some values and have new ones then lets compare and make sure we are not adding duplicate criticalstationdata elements to our Intersections list
                        {
                            // Offsets are rounded to 5 decimals, so 3.000001 and 3.000004 both
                            // count as 3.00000 and the second is skipped. The Select is deferred,
                            // so each Contains also sees items added earlier in this loop, which
                            // filters repeats within newIntersections too.
                            IEnumerable<double> currentIntersections = Intersections.Select(item => Math.Round(item.OffsetToBaseline, precision));

                            foreach (CriticalStationData cri in newIntersections)
                            {
                                if (!currentIntersections.Contains(Math.Round(cri.OffsetToBaseline, precision)))
                                {
                                    Intersections.Add(cri);
                                }
                            }
                        }
                    }

                    if (Intersections != null && Intersections.Count() > 0)
                    {
                        StationData.AddRange(Intersections);
                    }
                }
                catch (Exception) { }
            }

            // Sorts by Station then OffsetToBaseline, using CriticalStationData's CompareTo.
            StationData.Sort();
            return StationData;
        }

        /// <summary>
        /// Cache-only variant: it looks only at records whose station range covers Station, which
        /// may reverse their lists through ValidateStation. It takes stations with an exactly equal
        /// value and returns them unsorted.
        /// </summary>
        private List<CriticalStationData> GetStationData(double Station)
        {
            List<CriticalStationData> StationData = new List<CriticalStationData>();

            foreach (GeometryRecord gr in GeometryRecords.Where(gr => gr.ValidateStation(Station)))
            {
                IEnumerable<CriticalStationData> Intersections = gr.GetStationDataAtStation(Station);

                if (Intersections != null && Intersections.Count() > 0)
                {
                    StationData.AddRange(Intersections);
                }
            }

            return StationData;
        }

        /// <summary>
        /// Returns every critical station of every record in ascending order, keeping duplicates.
        /// </summary>
        public IEnumerable<double>GetAllCriticalStations()
        {
            List<CriticalStationData> AllCurrentStationData = new List<CriticalStationData>();
            
            foreach (GeometryRecord gr in GeometryRecords)
            {
                if (gr.CriticalStations.Count() > 0)
                {
                    AllCurrentStationData.AddRange(gr.CriticalStations);
                }
            }

            List<double> retval = new List<double>(AllCurrentStationData.Select(item => item.Station));
            retval.Sort();
            return retval;
        }

        /// <summary>
        /// Keeps stations inside the inclusive range, then drops any within StationFilterTolerance
        /// of its predecessor in the input, not of the last kept value. With 0, 0.3, 0.6, 0.9 and
        /// tolerance 0.5 only 0 is kept; with tolerance 0 everything is kept, duplicates included.
        /// </summary>
        public IEnumerable<double> GetAllCriticalStationsInRange(double StartStation, double EndStation, double StationFilterTolerance)
        {
            var allCriticalStationsInRange = (GetAllCriticalStations().Where(sta => sta >= StartStation && sta <= EndStation).ToArray());
            List<double> retval = new List<double>();

            for (int i = 0; i < allCriticalStationsInRange.Count(); i++)
            {
                if (i == 0)
                {
                    retval.Add(allCriticalStationsInRange.ElementAt(i));
                    continue;
                }

                if (Math.Abs(allCriticalStationsInRange.ElementAt(i) - allCriticalStationsInRange.ElementAt(i - 1)) >= StationFilterTolerance)
                {
                    retval.Add(allCriticalStationsInRange.ElementAt(i));
                }
            }

            return retval;
        }

        public int GetCurrentPositionIndex()
        {
            return PositionIndex;
        }

        public Boolean GetLookRight()
        {
            return LookRight;
        }

        public double GetCurrentStation()
        {
            return CurrentStation;
        }

        /// <summary>
        /// Sets the index directly without loading any station data, so it is used together with
        /// SetCurrentStationData.
        /// </summary>
        public void SetInitialPosition(double CurrentStation, int CurrentPositionIndex, bool LookRight)
        {
            this.CurrentStation = CurrentStation;
            this.LookRight = LookRight;
            this.PositionIndex = CurrentPositionIndex;
        }

        public List<CriticalStationData> GetCurrentCriticalStationData()
        {
            return MyCurrentStationData;
        }

        public void SetCurrentStationData(List<CriticalStationData> value)
        {
            MyCurrentStationData = value;
        }

        /// <summary>
        /// Loads fresh data with the cache off, then chooses the start index. Looking right it
        /// takes the first entry with offset at least offset; looking left it takes the last entry
        /// at most offset. With offsets [-5,-1,2,6] and offset 0, right gives index 2 and left
        /// gives index 1. When nothing qualifies, PositionIndex keeps its previous value.
        /// </summary>
        public void SetInitialPosition(double CurrentStation, double offset, bool LookRight, Utilities.IntersectOffsetTargetDelegate IntersectOffsetTargetMethod)
        {
            this.CurrentStation = CurrentStation;
            this.LookRight = LookRight;
            MyCurrentStationData = GetStationData(CurrentStation, IntersectOffsetTargetMethod, false);

            if (MyCurrentStationData.Count > 0)
            {
                IEnumerable<CriticalStationData> NearestCurrentStationData = LookRight ? 
                                                                    MyCurrentStationData.Where(sd => sd.OffsetToBaseline >= offset) : 
                                                                    MyCurrentStationData.Where(sd => sd.OffsetToBaseline <= offset).Reverse();

                if (NearestCurrentStationData != null && NearestCurrentStationData.Count() > 0)
                {
                    PositionIndex = MyCurrentStationData.IndexOf(NearestCurrentStationData.First());
                }
            }

        }

        // IdxOffset is the number of elements to offset by AND is positive looking to the right, and negative looking to the left. 
        // Pass in zero to get what is at the current position.  
        public CriticalStationData Peek(int IdxOffset) 
        {
            // Does not move the cursor. For example, with PositionIndex 2 and LookRight false,
            // Peek(1) reads index 1.
            CriticalStationData retval = null;

            // make sure we don't have an index out of bounds. the valid range is 0 <= PositionIndex less than MyCurrentStationData.Count
            if (MyCurrentStationData != null && PositionIndex >= 0)
            {
                if (!LookRight)
                {
                    IdxOffset *= -1;
                }

                int val = PositionIndex + IdxOffset;

                if (val < MyCurrentStationData.Count() && val >= 0)
                {
                    retval = MyCurrentStationData.ElementAt(val);
                }
            }

            return retval;
        }

        /// <summary>
        /// Returns the entry at the current index, or null, then steps one place in the LookRight
        /// direction. Below 0 the index is held at -1, while past the end it keeps growing and
        /// later pops return null. From -1 looking right, the first Pop returns null and moves to
        /// index 0.
        /// </summary>
        public CriticalStationData Pop()
        {
            CriticalStationData retval = (MyCurrentStationData != null && PositionIndex >= 0 && PositionIndex < MyCurrentStationData.Count()) ? MyCurrentStationData.ElementAt(PositionIndex) : null;

            int step = LookRight ? 1 : -1;

            PositionIndex += step;

            if (PositionIndex < 0)
            {
                PositionIndex = -1;
            }

            return retval;
        }

        /// <summary>
        /// Lazily projects the live geometry list, so later additions show up when the result is
        /// enumerated.
        /// </summary>
        public IEnumerable<long> GetAllTargetGeometryHandles()
        {
            if (MyGeometryRecordList != null)
            {
                return MyGeometryRecordList.Select<GeometryRecord, long>(gr => gr.SrcObjectHandle);
            }
            else
            {
                return new long[] { };
            }
        }

        private List<RegionData> _RegionData = new List<RegionData>();
        /// <summary>
        /// The setter treats null as empty, and the getter returns a copy.
        /// </summary>
        public RegionData[] RegionData
        {
            get
            {
                return _RegionData.ToArray();
            }
            set
            {
                _RegionData.Clear();
                if (value != null)
                {
                    _RegionData.AddRange(value);
                }
            }
        }

        /// <summary>
        /// Keeps one region per idx by removing any existing region with val's idx before appending
        /// val.
        /// </summary>
        public void AddRegionData(RegionData val)
        {
            if (val != null)
            {
                RegionData tmp = _RegionData.Find(delegate(RegionData item) { return item.idx == val.idx; });
                if (tmp != null)
                {
                    _RegionData.Remove(tmp);
                }

                _RegionData.Add(val);
            }
        }

        public void RemoveRegionData(RegionData val)
        {
            if (val != null && _RegionData.Contains(val))
            {
                _RegionData.Remove(val);
            }
        }

        public void RemoveRegionData(int idx)
        {
            RegionData tmp = _RegionData.Find(delegate(RegionData item) { return item.idx == idx; });
            if (tmp != null)
            {
                _RegionData.Remove(tmp);
            }
        }

        public void ClearRegionData()
        {
            _RegionData.Clear();
        }

        public RegionData GetRegionData(int idx)
        {
            return _RegionData.Find(delegate(RegionData item) { return item.idx == idx; });
        }

        /// <summary>
        /// Returns the first region whose IsStationOnRegion accepts sta, or null.
        /// </summary>
        public RegionData GetRegionData(double sta)
        {
            return _RegionData.Find(delegate(RegionData item) { return item.IsStationOnRegion(sta); });
        }



        /// <summary>
        /// Merges the Stations of every region, skipping any region whose Stations throws, then
        /// sorts them and removes repeats.
        /// </summary>
        public IEnumerable<Double> GetAllBaselineStations()
        {
            List<double> stations = new List<double>();
            foreach (RegionData r in _RegionData)
            {
                try
                {
                    stations.AddRange(r.Stations);
                }
                catch (Exception) { }
            }

            stations.Sort();

            return stations.Distinct().ToArray();
        }

    }

    [Serializable]
    public class NameStringValuePair : MideLia.TaggedItemBase
    {
        /// <summary>
        /// Value starts as null and Name as an empty string.
        /// </summary>
        public NameStringValuePair()
        {
            Value = null;
            Name = string.Empty;
        }

        public NameStringValuePair(string name, string value) : this()
        {
            this.Name = name;
            this.Value = value;
        }

        public string Name { get; set; }
        public string Value { get; set; }
        public KeyValuePair<string, string> ToKeyValuePair()
        {
            return new KeyValuePair<string, string>(Name, Value);
        }

        public void FromKeyValuePair(KeyValuePair<string, string> val) 
        {
            Name = val.Key;
            Value = val.Value;
        }
        /// <summary>
        /// Adds the tag part only when GetTag() returns something other than null.
        /// </summary>
        public override string ToString()
        {
            return String.Format("Name: {0}; Val: {1}{2}", Name, Value, GetTag() == null ? String.Empty : String.Format("; Tag: {0}", GetTag().ToString()));
        }
    
    }
}
