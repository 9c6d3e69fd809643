/*
 * Keeps string parameter values in one process-wide static tree keyed by corridor id, baseline id,
 * station, side, SA name and parameter name. Every public read, write and clear takes the same
 * lock. The private _Get*Dict helpers are only called under that lock, and each one walks one
 * level, calling the helper for the level above. SetCachedValue asks them to create missing levels
 * and GetCachedValue does not, so reading an unknown key creates nothing and returns null. Outside
 * concurrent mode, the station lookup also prunes each baseline on reads as well as on writes.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace BelviRen.SaUtils {
  public class GlobalStaticCache {
    //  == CacheKeys
    //    = CorrId  (long)  
    //    = BaselineId  (long) 
    //    = Station (double)     
    //    = IsRightSide (bool) 
    //    = SaName (string)
    //    = ParamName (string)
    //
    
    // == private vars
    private static Dictionary<long, // CorrId
              Dictionary<long, // BaselineId
                Dictionary<double, // Station
                  Dictionary<bool, // Right Side
                    Dictionary<string, // SA Name
                      Dictionary<string, string> // ParamName | Value
                    >
                  >
                >
              >
           > _CachedOutputParams = new Dictionary<long,
                           Dictionary<long,
                             Dictionary<double,
                                 Dictionary<bool,
                                   Dictionary<string,
                                     Dictionary<string, string>
                                   >
                                 >
                               >
                             >
                          >();

    /// <summary>
    /// Guards the whole _CachedOutputParams tree; all accessors and clear methods lock this one
    /// object, so their calls run one at a time.
    /// </summary>
    private static Object _CachedOutputParamsThreadlock = new Object();
    /// <summary>
    /// Static like the cache, so the setting applies to every corridor and baseline at once.
    /// </summary>
    private static bool _ConcurrentModeEnabled = false;

    public static void ClearAllCachedValues() {
      lock(_CachedOutputParamsThreadlock) {
        _CachedOutputParams.Clear();
      }
    }

    /// <summary>
    /// Drops every baseline, station and value under one corridor; an unknown id does nothing.
    /// </summary>
    public static void ClearCorridorCache(long CorrId) {
      lock(_CachedOutputParamsThreadlock) {
        if(_CachedOutputParams.ContainsKey(CorrId)) {
          _CachedOutputParams.Remove(CorrId);
        }
      }
    }

    /// <summary>
    /// Removes one baseline and its stations but keeps the corridor entry and its other baselines;
    /// unknown ids do nothing.
    /// </summary>
    public static void ClearBaselineCache(long CorrId, long BaselineId) {
      lock(_CachedOutputParamsThreadlock) {
        if(_CachedOutputParams.ContainsKey(CorrId)) {
          var d1 = _CachedOutputParams[CorrId];
          if(d1.ContainsKey(BaselineId)) {
            d1.Remove(BaselineId);
          }
        }
      }
    }

    /// <summary>
    /// When true, _GetStationDict neither clears a baseline on a lower station nor removes the
    /// lowest station when adding one, so stations pile up until a clear method runs.
    /// </summary>
    public static bool ConcurrentModeEnabled { 
      get { return _ConcurrentModeEnabled; }
      set { _ConcurrentModeEnabled = value; }
    }

    // >>>>>>>> ACCESSOR METHODS
    public static string GetCachedValue(long CorrId, long BaselineId, double Station,
        bool RightSide, string SaName, string ParamName) {
      // make this thread safe
      string retval = null;
      lock(_CachedOutputParamsThreadlock) {
        // CreateIfNull is false, so a missing level gives a null dict instead of an empty one,
        // though the station pruning in _GetStationDict can still run.
        var paramDict = _GetParamDict(CorrId, BaselineId, Station, RightSide, SaName, false);

        // Matching is case-insensitive: a value stored under Width is found by a request for
        // WIDTH.
        int idx = _GetKeyIdx(paramDict, ParamName);

        // ElementAt on the dictionary and IndexOf on its Keys walk the same order, so idx points
        // at the matching entry.
        retval = paramDict == null || idx < 0
                        ? null
                        : paramDict.ElementAt(idx).Value;
      }
      return retval;
    }

    


    public static void SetCachedValue(long CorrId, long BaselineId, double Station,
        bool RightSide, string SaName, string ParamName, string Value) {
      // make this thread safe
      lock(_CachedOutputParamsThreadlock) {
        // Creates every missing level down to the SA name, so paramDict is not null here.
        var paramDict = _GetParamDict(CorrId, BaselineId, Station, RightSide, SaName, true);
        
        int idx = _GetKeyIdx(paramDict, ParamName);
        // Removes the old entry under its stored casing before adding, so a value stored as Width
        // and set again as WIDTH leaves one entry keyed WIDTH.
        if(idx >= 0) { paramDict.Remove(paramDict.Keys.ElementAt(idx)); }
        paramDict.Add(ParamName, Value);
      }
    }
    
    #region BACKING METHODS

    /// <summary>
    /// Lowercases the keys and the requested name with the invariant culture and returns the
    /// position of the match, or -1 when the dict is null or lacks the name.
    /// </summary>
    private static int _GetKeyIdx(Dictionary<string, string> ParamDict, string ParamName) {
      var keys = ParamDict == null ? null : ParamDict.Keys.Select(key => key.ToLowerInvariant());
      string key1 = ParamName.ToLowerInvariant();
      return keys == null ? -1 : keys
                          .ToList()
                          .IndexOf(key1);
    }

    /// <summary>
    /// Returns the parameter dict for one SA name and adds an empty one only when CreateIfNull is
    /// set; SA names match case-sensitively, unlike parameter names.
    /// </summary>
    private static Dictionary<string, string> _GetParamDict(long CorrId, long BaselineId, 
                            double Station, bool RightSide, string SaName, bool CreateIfNull) {
      Dictionary<string,string> paramDict = null;

      var saDict = _GetSaSideDict(CorrId, BaselineId, Station, RightSide, CreateIfNull);

      if(saDict != null) {
        if(saDict.Keys.Contains(SaName)) {
          paramDict = saDict[SaName];
        } else if(CreateIfNull) {
          // add it
          paramDict = new Dictionary<string, string>();
          saDict.Add(SaName, paramDict);
        }
      }
      return paramDict;
    }

    private static Dictionary<string, Dictionary<string, string>> // SAName | ParamDict
                      _GetSaSideDict(long CorrId, long BaselineId, 
                                 double Station, bool RightSide, bool CreateIfNull) {
      var saDict = default(Dictionary<string, Dictionary<string, string>>);
      var sideDict = _GetStationDict(CorrId, BaselineId, Station, CreateIfNull);

      if(sideDict != null) {
        if(sideDict.Keys.Contains(RightSide)) {
          saDict = sideDict[RightSide];
        } else if(CreateIfNull) {
          // add it
          saDict = new Dictionary<string, Dictionary<string, string>>(); 
          sideDict.Add(RightSide, saDict);
        }
      }
      
      return saDict;
    }

    /// <summary>
    /// Station keys are doubles compared exactly, so 10.0 and 10.0001 are separate entries.
    /// </summary>
    private static Dictionary<bool, Dictionary<string, Dictionary<string,string>>>
                    _GetStationDict(long CorrId, long BaselineId, double Station, bool CreateIfNull) {
      Dictionary<bool, Dictionary<string, Dictionary<string, string>>> stationDict = null;
      var baselineDict = _GetBaselineDict(CorrId, BaselineId, CreateIfNull);

      // A station below the lowest stored one empties the baseline first. With 20 and 30 stored, a
      // request for 10 clears both, so a read returns null and a write leaves only 10.
      if(baselineDict != null) {

        // let's clear depending on concurrency requirements
        if(!_ConcurrentModeEnabled && baselineDict.Count > 0) {
         // Outside concurrent mode, asking for a station below the lowest stored key is taken as a
         // restart along the baseline, and every cached station for that baseline is dropped.
         if(Station < baselineDict.Keys.Min()) {
            // clear
            baselineDict.Clear();
          }
        }
        
        if(baselineDict.Keys.Contains(Station)) {
          stationDict = baselineDict[Station];
        } else if(CreateIfNull) {
          // add it
          stationDict = new Dictionary<bool, Dictionary<string, Dictionary<string, string>>>();
          // With more than one station already stored, the lowest one is removed before the new one
          // is added, so at most two stations stay per baseline; for example stations 10 and 20
          // stored and 30 requested leave 20 and 30.
          if(!_ConcurrentModeEnabled && baselineDict.Count > 1) {
            baselineDict.Remove(baselineDict.Keys.Min());
          }
          baselineDict.Add(Station, stationDict);
        }
      }

      return stationDict;
    }

    private static Dictionary<double, Dictionary<bool, Dictionary<string, Dictionary<string, string>>>>
                          _GetBaselineDict(long CorrId, long BaselineId, bool CreateIfNull) {
      Dictionary<double, Dictionary<bool, Dictionary<string, Dictionary<string, string>>>> baselineDict = null;
      var corrDict = _GetCorrDict(CorrId, CreateIfNull);

      if(corrDict != null) {
        if(corrDict.Keys.Contains(BaselineId)) {
          baselineDict = corrDict[BaselineId];
        } else if(CreateIfNull) {
          // add it
          baselineDict = new Dictionary<double, Dictionary<bool, Dictionary<string, Dictionary<string, string>>>>();
          corrDict.Add(BaselineId, baselineDict);
        }
      }

      return baselineDict;
    }

    private static Dictionary<long, Dictionary<double,Dictionary<bool,Dictionary<string,Dictionary<string, string>>>>>
                         _GetCorrDict(long CorrId, bool CreateIfNull) {
      Dictionary<long, Dictionary<double, Dictionary<bool, 
        Dictionary<string, Dictionary<string, string>>>>> dict = null;

      // Top of the chain: a missing corridor is added to the static root only when CreateIfNull is
      // set.
      if(_CachedOutputParams.Keys.Contains(CorrId)) {
        dict = _CachedOutputParams[CorrId];
      } else if(CreateIfNull) {
        // add it
        dict = new Dictionary<long, Dictionary<double, Dictionary<bool, 
          Dictionary<string, Dictionary<string, string>>>>>();
        _CachedOutputParams.Add(CorrId, dict);
      }
      return dict;
    }
    #endregion
  }
}
