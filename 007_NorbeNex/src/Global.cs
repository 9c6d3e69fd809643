#region Using directives
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows.Forms;

using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.Windows;
using Autodesk.AutoCAD.AcInfoCenterConn;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.ApplicationServices.Core;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.Civil;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;

using BelviRen.Utilities;
using TordaVel;

using AcAp = Autodesk.AutoCAD.ApplicationServices.Application;
using Exception = System.Exception;
using MenuItem = System.Windows.Forms.MenuItem;
using TransactionManager = Autodesk.AutoCAD.DatabaseServices.TransactionManager;
#endregion

namespace NorbeNex
{
    public static class Global
    {
        #region Internal static properties

        private static Dictionary<string, IntellassemblyDataRecord> _CachedIdrs = null;

        private static Dictionary<long, TrayItemBubbleWindow> CorridorBubbleNotifications = null;
        private static TrayItem _ti = null;

        private static Dictionary<long, Dictionary<long, GeometryRecord>> _CachedCurrentDwgDeletedTargets = null;
        private static Dictionary<string, Dictionary<long, Dictionary<long, GeometryRecord>>> _DeletedTargetCache = null;

        #endregion

        #region internal static methods

        private static bool DwgIsLoaded(string name)
        {
            if (_CachedIdrs != null)
            {
                return _CachedIdrs.Keys.Contains(name);
            }
            return false;
        }


        public static void ClearCachedIdrs()
        {
            _CachedIdrs = null;
        } // end ClearCachedIdr()


        /// <summary>
        /// Returns the cached record for the drawing. If none is cached, it reads one from the
        /// drawing's xrecord and caches it when found, so a null result is not cached and the
        /// xrecord is read again on the next call.
        /// </summary>
        public static IntellassemblyDataRecord GetCachedIdr(string CurrentDwgName, IntellassemblyUtilities.PostDebugMessageCallbackDelegate PostDebugMessageCallback)
        {
            IntellassemblyDataRecord retval = null;

            if (_CachedIdrs != null)
            {
                if (_CachedIdrs.Keys.Contains(CurrentDwgName))
                {
                    retval = _CachedIdrs[CurrentDwgName];
                }
            } // end if (_CachedIdr != null)

            if (retval == null)
            {
                retval = IntellassemblyUtilities.GetIntellassemblyDataRecordFromXRec(PostDebugMessageCallback);
                if (retval != null)
                {
                    AddCachedIdr(CurrentDwgName, retval);
                }
            } // end if (retval == null)
            return retval;
        } // end GetCachedIdr()


        public static void AddCachedIdr(string DwgName, IntellassemblyDataRecord value)
        {
            // The cache is created lazily and reset to null by ClearCachedIdrs. Adding under an
            // existing drawing name replaces the record.
            if (_CachedIdrs == null) _CachedIdrs = new Dictionary<string, IntellassemblyDataRecord>();
            if (_CachedIdrs.Keys.Contains(DwgName))
            {
                _CachedIdrs[DwgName] = value;
            }
            else
            {
                _CachedIdrs.Add(DwgName, value);
            }
        } // end AddCachedIdr()

        public static void RemoveCachedIdr(string DwgName)
        {
            if (_CachedIdrs != null && _CachedIdrs.Keys.Contains(DwgName))
            {
                _CachedIdrs.Remove(DwgName);
            } // end if (_CachedIdrs.Keys.Contains(DwgName))
        } // end RemoveCachedIdr()

        public static void RemoveCachedIdr(IntellassemblyDataRecord value)
        {
            if (value != null && _CachedIdrs != null)
            {
                // This finds the drawing key by value position. The position lines up with
                // Keys.ElementAt because both enumerate the same unchanged dictionary. The
                // equality check then confirms the match before removal.
                int idx = _CachedIdrs.Values.ToList().IndexOf(value);
                if (idx >= 0)
                {
                    string DwgName = _CachedIdrs.Keys.ElementAt(idx);
                    if (_CachedIdrs[DwgName] == value) // should be true because we found it!
                    {
                        RemoveCachedIdr(DwgName);
                    } // end if (_CachedIdrs[DwgName] == value)
                } // end if idx >= 0
            } // end if (value != null && _CachedIdrs != null)
        } // end RemoveCachedIdr(IntellassemblyDataRecord value)


        private static void RegisterDbEventHandlers()
        {
            // DWG events
            if (AcAp.DocumentManager.MdiActiveDocument != null)
            {
                Database db = AcAp.DocumentManager.MdiActiveDocument.Database;
                if (db != null)
                {
                    db.ObjectAppended += new ObjectEventHandler(db_ObjectAppended);
                    db.BeginSave += new DatabaseIOEventHandler(db_BeginSave);
                }
            }
        } // end RegisterDbEventHandlers()

        static void db_BeginSave(object sender, DatabaseIOEventArgs e)
        {
            string DwgName = AcAp.DocumentManager.MdiActiveDocument.Name;
            // The cached record is written back into the drawing at the start of every save, so
            // in-memory edits persist.
            IntellassemblyDataRecord idr = GetCachedIdr(DwgName, null);
            if (idr != null)
            {
                IntellassemblyUtilities.WriteIntellassemblyDataRecord(idr);
            }
        }

        static void db_InitialDwgFileOpenComplete(object sender, EventArgs e)
        {
           
        }

        static void db_DwgFileOpened(object sender, DatabaseIOEventArgs e)
        {
            
        }

        static void db_ObjectAppended(object sender, ObjectEventArgs e)
        {
            
        }

        #endregion

        #region ============================== Corridor Staleness Triggers ====

        /// <summary>
        /// This holds each stamped corridor's original RebuildAutomatic flag and the temporary
        /// station value between the stamp transaction and the restore transaction.
        /// </summary>
        private struct CachedCorrData
        {
            private double _AddedStation;
            private bool _RebuildAutomatic;

            public CachedCorrData(bool rebuildAutomatic, double addedStation)
            {
                _RebuildAutomatic = rebuildAutomatic;
                _AddedStation = addedStation;
            }

            public double AddedStation
            {
                get { return _AddedStation; }
                set { _AddedStation = value; }
            }

            public bool RebuildAutomatic
            {
                get { return _RebuildAutomatic; }
                set { _RebuildAutomatic = value; }
            }
        } // end struct CachedCorrData

        public static void TriggerCorridorUpdate(IntellassemblyDataRecord idr, List<BaselineRecord> ModBrList, long ModifiedTargetHandle)
        {
            // ModifiedTargetHandle is not read in the body of the four-argument overload. Only the
            // ForceRebuild flag changes behaviour: false here, true from the idle and regionate
            // paths.
            TriggerCorridorUpdate(idr, ModBrList, ModifiedTargetHandle, false); // Rebuild only on Regionate
        }
        /// <summary>
        /// Nothing happens unless there is a record and at least one modified baseline record.
        /// Corridors are collected as the union of the corridor handles across all given baseline
        /// records.
        /// </summary>
        public static void TriggerCorridorUpdate(IntellassemblyDataRecord idr, List<BaselineRecord> ModBrList, long ModifiedTargetHandle, bool ForceRebuild)
        {
            if (idr != null && ModBrList != null && ModBrList.Count > 0)
            {
                // first add a special station to each impacted corridor, this will mark them as "dirty"
                // upon regeneration, if we're rebuiding automatically, the addition of the station will result
                // in the corridor automatically rebuilding.  If we are not rebuilding automatically, then the 
                // addition and removal of the station results in the end state being the same as the begin state,
                // so rebuilding is unnecessary. In fact, autodesk cautions against triggering a rebuild like this
                // through a station addition on an entity if its state doesn't warrant it
                TransactionManager tm = HostApplicationServices.WorkingDatabase.TransactionManager;
                Dictionary<ObjectId, CachedCorrData> RemovedCorridors = new Dictionary<ObjectId, CachedCorrData>();
                bool NormalMode = false;
                using (Transaction trans = tm.StartTransaction())
                {
                    IEnumerable<long> CorrHandles = null;
                    List<DBObject> CorridorDbos = new List<DBObject>();
                    foreach (BaselineRecord br in ModBrList)
                    {
                        if (br.CorridorHandles.Count() > 0)
                        {
                            if (CorrHandles == null)
                            {
                                CorrHandles = br.CorridorHandles;
                            }
                            else
                            {
                                // Union drops handles that several baselines share, so each
                                // corridor is opened and stamped only once. Without it,
                                // RemovedCorridors.Add would throw for the second occurrence.
                                CorrHandles = CorrHandles.Union(br.CorridorHandles).ToArray();
                            } // end ifelse (CorrHandles == null)
                        } // End if corridors exist
                    } // end foreach br in brList

                    if (CorrHandles != null)
                    {
                        foreach (ObjectId id in CorrHandles.Select(chnd => IdUtilities.GetOidFromHandle(chnd)))
                        {
                            DBObject dbo = trans.GetObject(id, OpenMode.ForWrite);
                            if (dbo != null)
                            {
                                CorridorDbos.Add(dbo); // save for later disposal
                                Corridor corr = dbo as Corridor;
                                if (corr != null)
                                {
                                    bool badstation = false;
                                    if (!NormalMode)
                                    {
                                        if (corr.Baselines.Count > 0)
                                        {
                                            Baseline bl = corr.Baselines.First() as Baseline;
                                            if (bl != null && bl.BaselineRegions.Count > 0)
                                            {
                                                // get the modified stations from the first region
                                                BaselineRegion br = bl.BaselineRegions.First() as BaselineRegion;
                                                if (br != null)
                                                {
                                                    // sort the stations, move the starting station from the beginning
                                                    // to the middle of the first element in the region,
                                                    // This generates the smallest station elevation delta
                                                    double[] StationArray = br.SortedStations();
                                                    if (StationArray.Count() > 1 && StationArray[0] != StationArray[1])
                                                    {
                                                        // Midpoint of the first two sorted stations, so the
                                                        // temporary station falls strictly inside the
                                                        // region's first interval and never lands on an
                                                        // existing station. For example, with stations 100.0
                                                        // and 125.0 the added station is 112.5. The
                                                        // inequality test above rules out a zero-length
                                                        // interval, where the midpoint would coincide with
                                                        // an existing station.
                                                        double addedStation = 0.5 * (StationArray[0] + StationArray[1]);
                                                        CachedCorrData ccd = new CachedCorrData(corr.RebuildAutomatic, addedStation);
                                                        // Automatic rebuild is switched off while the
                                                        // temporary station exists, so the station itself
                                                        // cannot start a rebuild. The original flag is held
                                                        // in the CachedCorrData and restored in the second
                                                        // transaction.
                                                        corr.RebuildAutomatic = false;
                                                        br.AddStation(addedStation, "IassyTempStation");
                                                        // The dictionary Add throws on a duplicate key. A
                                                        // corridor id reaches this loop only once here,
                                                        // because the handles were merged with Union above.
                                                        RemovedCorridors.Add(corr.ObjectId, ccd);
                                                    } // end if StationArray.Count() > 1 && StationArray[0] != StationArray[1]
                                                    else
                                                    {
                                                        badstation = true;
                                                    }
                                                } // end if br != null
                                            } // End if bl != null && bl.BaselineRegions.Count > 0
                                        } // End if corr.Baselines.Count > 0
                                    } // End if (!NormalMode)

                                    // NormalMode is always false in the shown code, so a bubble
                                    // appears only when no temporary station could be placed. That
                                    // happens when the first region has fewer than two distinct
                                    // leading stations.
                                    if (NormalMode || badstation)
                                    {
                                        InfoCenterManager icm = new InfoCenterManager();
                                        TrayItemBubbleWindow tibw = null;
                                        if (CorridorBubbleNotifications == null)
                                        {
                                            CorridorBubbleNotifications = new Dictionary<long, TrayItemBubbleWindow>();
                                        }
                                        else
                                        {
                                            long handle = corr.ObjectId.Handle.Value;
                                            // One bubble is kept per corridor handle, so repeated
                                            // edits to the same target do not stack notifications.
                                            // The entry is removed again in tibw_Closed. When the
                                            // dictionary is created on this pass it is empty, so
                                            // the lookup is skipped.
                                            if (CorridorBubbleNotifications.Keys.Contains(handle))
                                            {
                                                tibw = CorridorBubbleNotifications[handle];
                                            } // end if (CorridorBubbleNotifications.Keys.Contains(handle))
                                        } // end if (CorridorBubbleNotifications == null)

                                        if (tibw == null)
                                        {
                                            tibw = new TrayItemBubbleWindow();
                                            tibw.Closed += new TrayItemBubbleWindowClosedEventHandler(tibw_Closed);

                                            tibw.Title = String.Format("*** Civil Power Tools Intellassembly Notification ***");
                                            tibw.Text = String.Format("Intellassembly: Target Modified");
                                            tibw.Text2 = String.Format("Corridor \"{0}\" is out of date and must be rebuilt!", corr.Name);
                                            tibw.IconType = IconType.Information;
                                            // _ti is only created in
                                            // DocumentManager_DocumentCreated, so this path
                                            // depends on a document having been created after
                                            // RegisterAppEventHandlers ran.
                                            _ti.ShowBubbleWindow(tibw);
                                            Autodesk.AutoCAD.ApplicationServices.Application.StatusBar.Update();

                                            CorridorBubbleNotifications.Add(corr.ObjectId.Handle.Value, tibw);
                                        } // end if (tibw == null)

                                    } // End if NormalMode || badstation
                                }
                            } // End if dbo != null
                        } // end foreach oid in oidenum
                    } // End if CorrHandles != null

                    // The temporary stations are committed in their own transaction before being
                    // deleted in a second one. That gives the corridors a real change on record
                    // rather than a net-zero edit inside a single transaction.
                    trans.Commit();
                    // Dispose of unmanaged objects passed back to us through the document's Transaction Manager
                    foreach (IDisposable dispObj in CorridorDbos.Where(c => c != null).Select(c => c as IDisposable).Where(dispObj => dispObj != null))
                    {
                        dispObj.Dispose();
                    } // end foreach IDisposable dispObj in objOids.Where(c=>c != null).Select(c=> c as IDisposable).Where(dispObj => dispObj != null)
                    CorridorDbos.Clear();
                    CorridorDbos = null;
                } // End using trans

                // second cleanup detritus added to the corridors
                if (RemovedCorridors.Count > 0)
                {
                    // This is the second pass. It deletes the temporary station and restores the
                    // saved RebuildAutomatic flag. It rebuilds only when the corridor was set to
                    // rebuild automatically or the caller forces it, so a manual-rebuild corridor
                    // ends up as it began.
                    using (Transaction trans = tm.StartTransaction())
                    {
                        List<DBObject> CorridorDbos = new List<DBObject>();
                        foreach (ObjectId id in RemovedCorridors.Keys)
                        {
                            DBObject dbo = trans.GetObject(id, OpenMode.ForWrite);
                            Corridor corr = dbo as Corridor;
                            if (corr != null)
                            {
                                CorridorDbos.Add(corr); // save for later disposal
                                if (corr.Baselines.Count > 0)
                                {
                                    Baseline bl = corr.Baselines.First() as Baseline;
                                    if (bl != null && bl.BaselineRegions.Count > 0)
                                    {
                                        // get the modified stations from the first region
                                        BaselineRegion br = bl.BaselineRegions.First() as BaselineRegion;
                                        if (br != null)
                                        {
                                            CachedCorrData ccd = RemovedCorridors[id];
                                            // The deletion uses the exact value computed in the
                                            // first pass, so it matches the station that was added
                                            // there.
                                            br.DeleteStation(ccd.AddedStation);
                                            corr.RebuildAutomatic = ccd.RebuildAutomatic;
                                            if (corr.RebuildAutomatic || ForceRebuild)
                                                corr.Rebuild();
                                        } // end if (br != null)
                                    } // End if (bl != null && bl.BaselineRegions.Count > 0)
                                } // End if (corr.Baselines.Count > 0)
                            } // end if (corr != null)
                        } // end foreach id in RemovedCorridors.Keys
                        trans.Commit();
                        // Dispose of unmanaged objects passed back to us through the document's Transaction Manager
                        foreach (IDisposable dispObj in CorridorDbos.Where(c => c != null).Select(c => c as IDisposable).Where(dispObj => dispObj != null))
                        {
                            dispObj.Dispose();
                        } // end foreach IDisposable dispObj in objOids.Where(c=>c != null).Select(c=> c as IDisposable).Where(dispObj => dispObj != null)
                        CorridorDbos.Clear();
                        CorridorDbos = null;
                    } // end using trans
                } // End if RemovedCorridors.Count > 0
            } // end if (idr != null & BrList != null & BrList.Count > 0)
        } // end TriggerUpdate()

        public static bool TriggerRegionateAndRebuildOnCorridors(IEnumerable<ObjectId> CorrOids)
        {
            bool retval = false;
            try
            {
                // The rebuild is triggered only after every corridor regionated without an
                // exception. Any exception is swallowed and reported as false.
                if (RegionateCorridors(CorrOids))
                {
                    TriggerCorridorUpdate(CorrOids, true);
                    retval = true;
                } // end if (RegionateCorridors(CorrOids))
            } // end try
            catch (Exception exc)
            {
            } // end catch
            return retval;
        } // end TriggerRegionateAndRebuildOnCorridors()

        /// <summary>
        /// This is the same two-transaction stamp, restore and rebuild sequence as the record-based
        /// overload, applied to explicit corridor ids. Duplicate ids in CorrOids would make
        /// RemovedCorridors.Add throw, so callers must pass distinct ids.
        /// </summary>
        public static void TriggerCorridorUpdate(IEnumerable<ObjectId> CorrOids, bool ForceRebuild)
        {
            // first add a special station to each impacted corridor, this will mark them as "dirty"
            // upon regeneration, if we're rebuiding automatically, the addition of the station will result
            // in the corridor automatically rebuilding.  If we are not rebuilding automatically, then the 
            // addition and removal of the station results in the end state being the same as the begin state,
            // so rebuilding is unnecessary. In fact, autodesk cautions against triggering a rebuild like this
            // through a station addition on an entity if its state doesn't warrant it
            TransactionManager tm = HostApplicationServices.WorkingDatabase.TransactionManager;
            Dictionary<ObjectId, CachedCorrData> RemovedCorridors = new Dictionary<ObjectId, CachedCorrData>();
            bool NormalMode = false;
            using (Transaction trans = tm.StartTransaction())
            {
                List<DBObject> CorridorDbos = new List<DBObject>();

                foreach (ObjectId id in CorrOids)
                {
                    DBObject dbo = trans.GetObject(id, OpenMode.ForWrite);
                    if (dbo != null)
                    {
                        CorridorDbos.Add(dbo); // save for later disposal
                        Corridor corr = dbo as Corridor;
                        if (corr != null)
                        {
                            bool badstation = false;
                            if (!NormalMode)
                            {
                                if (corr.Baselines.Count > 0)
                                {
                                    Baseline bl = corr.Baselines.First() as Baseline;
                                    if (bl != null && bl.BaselineRegions.Count > 0)
                                    {
                                        // get the modified stations from the first region
                                        BaselineRegion br = bl.BaselineRegions.First() as BaselineRegion;
                                        if (br != null)
                                        {
                                            // sort the stations, move the starting station from the beginning
                                            // to the middle of the first element in the region,
                                            // This generates the smallest station elevation delta
                                            double[] StationArray = br.SortedStations();
                                            if (StationArray.Count() > 1 && StationArray[0] != StationArray[1])
                                            {
                                                double addedStation = 0.5 * (StationArray[0] + StationArray[1]);
                                                CachedCorrData ccd = new CachedCorrData(corr.RebuildAutomatic, addedStation);
                                                corr.RebuildAutomatic = false;
                                                br.AddStation(addedStation, "TriggerCorridorUpdateTempStation");
                                                RemovedCorridors.Add(corr.ObjectId, ccd);
                                            } // end if StationArray.Count() > 1 && StationArray[0] != StationArray[1]
                                            else
                                            {
                                                badstation = true;
                                            }
                                        } // end if br != null
                                    } // End if bl != null && bl.BaselineRegions.Count > 0
                                } // End if corr.Baselines.Count > 0
                            } // End if (!NormalMode)

                            if (NormalMode || badstation)
                            {
                                InfoCenterManager icm = new InfoCenterManager();
                                TrayItemBubbleWindow tibw = null;
                                if (CorridorBubbleNotifications == null)
                                {
                                    CorridorBubbleNotifications = new Dictionary<long, TrayItemBubbleWindow>();
                                }
                                else
                                {
                                    long handle = corr.ObjectId.Handle.Value;
                                    if (CorridorBubbleNotifications.Keys.Contains(handle))
                                    {
                                        tibw = CorridorBubbleNotifications[handle];
                                    } // end if (CorridorBubbleNotifications.Keys.Contains(handle))
                                } // end if (CorridorBubbleNotifications == null)

                                if (tibw == null)
                                {
                                    tibw = new TrayItemBubbleWindow();
                                    tibw.Closed += new TrayItemBubbleWindowClosedEventHandler(tibw_Closed);

                                    tibw.Title = String.Format("*** Civil Power Tools Intellassembly Notification ***");
                                    tibw.Text = String.Format("Intellassembly: Corridor Rebuild triggered");
                                    tibw.Text2 = String.Format("Corridor \"{0}\" is out of date and must be rebuilt!", corr.Name);
                                    tibw.IconType = IconType.Information;
                                    _ti.ShowBubbleWindow(tibw);
                                    Autodesk.AutoCAD.ApplicationServices.Application.StatusBar.Update();

                                    CorridorBubbleNotifications.Add(corr.ObjectId.Handle.Value, tibw);
                                } // end if (tibw == null)

                            } // End if NormalMode || badstation
                        }
                    } // End if dbo != null
                } // end foreach oid in oidenum

                trans.Commit();
                // Dispose of unmanaged objects passed back to us through the document's Transaction Manager
                foreach (IDisposable dispObj in CorridorDbos.Where(c => c != null).Select(c => c as IDisposable).Where(dispObj => dispObj != null))
                {
                    dispObj.Dispose();
                } // end foreach IDisposable dispObj in objOids.Where(c=>c != null).Select(c=> c as IDisposable).Where(dispObj => dispObj != null)
                CorridorDbos.Clear();
                CorridorDbos = null;
            } // End using trans

            // second cleanup detritus added to the corridors
            if (RemovedCorridors.Count > 0)
            {
                using (Transaction trans = tm.StartTransaction())
                {
                    List<DBObject> CorridorDbos = new List<DBObject>();
                    foreach (ObjectId id in RemovedCorridors.Keys)
                    {
                        DBObject dbo = trans.GetObject(id, OpenMode.ForWrite);
                        Corridor corr = dbo as Corridor;
                        if (corr != null)
                        {
                            CorridorDbos.Add(corr); // save for later disposal
                            if (corr.Baselines.Count > 0)
                            {
                                Baseline bl = corr.Baselines.First() as Baseline;
                                if (bl != null && bl.BaselineRegions.Count > 0)
                                {
                                    // get the modified stations from the first region
                                    BaselineRegion br = bl.BaselineRegions.First() as BaselineRegion;
                                    if (br != null)
                                    {
                                        CachedCorrData ccd = RemovedCorridors[id];
                                        br.DeleteStation(ccd.AddedStation);
                                        corr.RebuildAutomatic = ccd.RebuildAutomatic;
                                        if (corr.RebuildAutomatic || ForceRebuild)
                                            corr.Rebuild();
                                    } // end if (br != null)
                                } // End if (bl != null && bl.BaselineRegions.Count > 0)
                            } // End if (corr.Baselines.Count > 0)
                        } // end if (corr != null)
                    } // end foreach id in RemovedCorridors.Keys
                    trans.Commit();
                    // Dispose of unmanaged objects passed back to us through the document's Transaction Manager
                    foreach (IDisposable dispObj in CorridorDbos.Where(c => c != null).Select(c => c as IDisposable).Where(dispObj => dispObj != null))
                    {
                        dispObj.Dispose();
                    } // end foreach IDisposable dispObj in objOids.Where(c=>c != null).Select(c=> c as IDisposable).Where(dispObj => dispObj != null)
                    CorridorDbos.Clear();
                    CorridorDbos = null;
                } // end using trans
            } // End if RemovedCorridors.Count > 0
        } // end TriggerCorridorUpdate()


        static void tibw_Closed(object sender, TrayItemBubbleWindowClosedEventArgs e)
        {
            TrayItemBubbleWindow tibw = sender as TrayItemBubbleWindow;
            if (tibw != null)
            {
                // The bubble is located by value position and removed by its key, freeing the
                // corridor's slot for a new notification.
                int idx = CorridorBubbleNotifications.Values.ToList().IndexOf(tibw);
                if (idx >= 0)
                {
                    CorridorBubbleNotifications.Remove(CorridorBubbleNotifications.Keys.ElementAt(idx));
                }
            }
        }

        public static void UnregisterDbEventHandlers()
        {
            // DWG events
            Database db = AcAp.DocumentManager.MdiActiveDocument.Database;
            if (db != null)
            {
                // Only ObjectAppended is detached here. BeginSave stays subscribed.
                db.ObjectAppended -= new ObjectEventHandler(db_ObjectAppended);
            }
        } // end UnregisterDbEventHandlers()

        private static void RegisterCurrentDwgEventHandlers(Document doc)
        {
            try
            {
                if (doc != null)
                {
                    doc.BeginDocumentClose += new DocumentBeginCloseEventHandler(MdiActiveDocument_BeginDocumentClose);
                    doc.CloseAborted += new EventHandler(MdiActiveDocument_CloseAborted);
                }
            }
            catch (Exception)
            {
            } // end catch
        } // end RegisterCurrentDwgEventHandlers()

        private static void MdiActiveDocument_CloseAborted(object sender, EventArgs e)
        {
            Document doc = sender as Document;
            if (doc != null)
            {
                // Close handlers were removed in BeginDocumentClose, so they are re-attached when
                // the close is aborted.
                RegisterCurrentDwgEventHandlers(doc);
                // see if there are cached deleted targets for this doc and restore them
                string DwgName = doc.Name;

                // _CachedCurrentDwgDeletedTargets is never cleared, so a later abort for another
                // drawing would restore this set under that drawing's name.
                if (_DeletedTargetCache != null && _CachedCurrentDwgDeletedTargets != null)
                {
                    if (_DeletedTargetCache.Keys.Contains(DwgName))
                    {
                        _DeletedTargetCache[DwgName] = _CachedCurrentDwgDeletedTargets;
                    }
                    else
                    {
                        _DeletedTargetCache.Add(DwgName, _CachedCurrentDwgDeletedTargets);
                    }
                } // end if (_DeletedTargetCache != null)
            } // end if (doc != null)
        } // end MdiActiveDocument_CloseAborted()

        private static void MdiActiveDocument_BeginDocumentClose(object sender, DocumentBeginCloseEventArgs e)
        {
            Document doc = sender as Document;
            if (doc != null)
            {
                UnregisterCurrentDwgEventHandlers(doc);
                // set this document's deleted targets aside in case the user
                // aborts closing the active document
                string DwgName = doc.Name;
                // The drawing's deleted-target cache is moved aside while it closes, so an aborted
                // close can put it back. Only one such slot exists, so it holds whichever document
                // began closing last.
                if (_DeletedTargetCache != null)
                {
                    if (_DeletedTargetCache.Keys.Contains(DwgName))
                    {
                        _CachedCurrentDwgDeletedTargets = _DeletedTargetCache[DwgName];
                        _DeletedTargetCache.Remove(DwgName);
                    }
                } // end if (_DeletedTargetCache != null)
            } // end if (doc != null)
        } // end MdiActiveDocument_BeginDocumentClose()

        public static void UnregisterCurrentDwgEventHandlers(Document doc)
        {
            if (doc != null)
            {
                doc.BeginDocumentClose -= new DocumentBeginCloseEventHandler(MdiActiveDocument_BeginDocumentClose);
                doc.CloseAborted -= new EventHandler(MdiActiveDocument_CloseAborted);
            }
        } // end UnregisterCurrentDwgEventHandlers()


        public static void RegisterAppEventHandlers()
        {
            Autodesk.AutoCAD.ApplicationServices.Core.Application.BeginQuit += new EventHandler(Application_BeginQuit);
            AcAp.DocumentManager.DocumentCreated += new DocumentCollectionEventHandler(DocumentManager_DocumentCreated);
        }

        static void DocumentManager_DocumentCreated(object sender, DocumentCollectionEventArgs e)
        {
            // The drawing name is the cache key, so a drawing whose record is already cached is
            // not wired up again. RegisterDbEventHandlers attaches to the active document's
            // database, not necessarily to e.Document.
            if (!DwgIsLoaded(e.Document.Name))
            {
                RegisterCurrentDwgEventHandlers(e.Document);
                RegisterDbEventHandlers();

                // at startup, the Db doesn't exist, so our only way
                // to be signalled is actually through this event, we 
                // will assume we're reading this dwg for the first time
                // if there's an idr in the Db, we'll need to cache it
                IntellassemblyDataRecord idr = GetCachedIdr(e.Document.Name, null);
                if (idr != null)
                {
                    // register event handlers on each of these targets
                    foreach (ObjectId oid in idr.GetAllTargetGeometryHandles().Select(hndId => IdUtilities.GetOidFromHandle(hndId)))
                    {
                        RegisterTargetDbObjectEventHandlers(oid);
                    } // end foreach ObjectId oid
                    foreach (BaselineRecord br in idr.BaselineRecords)
                    {
                        foreach (ObjectId oid in br.CorridorHandles.Select(hndId => IdUtilities.GetOidFromHandle(hndId)))
                        {
                            RegisterCorridorDbObjectEventHandlers(oid);
                        } // end foreach ObjectId oid
                    } // end foreach br in idr.BaselineRecords
                } // end if idr != null

                // register this doc with the tray, first make the tray       
                if (_ti == null)
                {
                    _ti = new TrayItem();
                    _ti.ToolTipText = "Civil Power Tools Intellassembly";
                    _ti.Icon = UiUtilities.MakeIcon(UiUtilities.GetIntellassemblyIconImage(),16,true);
                    _ti.MouseDown += new StatusBarMouseDownEventHandler(_ti_MouseDown);
                    AcAp.StatusBar.TrayItems.Add(_ti);
                    _ti.Visible = true;
                    _ti.Enabled = true;
                    AcAp.StatusBar.Update();
                } // end if (_ti == null)
            } // end if (!DwgIsLoaded(e.Document.Name))
        } // end DocumentManager_DocumentCreated

        private static ContextMenu _TrayItemContextMenu = null;
        private static void MakeContextMenu()
        {
            if (_TrayItemContextMenu == null)
            {
                _TrayItemContextMenu = new ContextMenu();
                _TrayItemContextMenu.MenuItems.Add(MakeContextMenuItem("Edit Intellassembly Targets", "EditIntellassemblyTargets"));
                _TrayItemContextMenu.MenuItems.Add(MakeContextMenuItem("Regionate Corridor", "Regionate"));
                _TrayItemContextMenu.MenuItems.Add(new MenuItem("--"));
                _TrayItemContextMenu.MenuItems.Add(MakeContextMenuItem("Edit Code Map File", "EditIassyCodeMap"));
                _TrayItemContextMenu.MenuItems.Add(new MenuItem("--"));
                _TrayItemContextMenu.MenuItems.Add(MakeContextMenuItem("Dump IDR to Editor", "DumpIassyXRecToEditor"));

                _TrayItemContextMenu.Popup += new EventHandler(_TrayItemContextMenu_Popup);
            } // end if (_TrayItemContextMenu == null)
        } // end MakeContextMenu()

        static void _TrayItemContextMenu_Popup(object sender, EventArgs e)
        {
            AcAp.DocumentManager.MdiActiveDocument.Editor.WriteMessage("DEBUG: MenuItemPopup executed");
        } // end _TrayItemContextMenu_Popup()

        private static MenuItem MakeContextMenuItem(string Text, string AcCommand)
        {
            MenuItem retval = new MenuItem();
            retval.Text = Text;
            retval.Click += new EventHandler(retval_Click);
            retval.Select += new EventHandler(retval_Select);
            retval.Tag = AcCommand;
            return retval;
        } // end MakeContextMenuItem

        static void retval_Select(object sender, EventArgs e)
        {
            AcAp.DocumentManager.MdiActiveDocument.Editor.WriteMessage("DEBUG: ContextMenuItem Selected");
        } // end retval_Select

        static void retval_Click(object sender, EventArgs e)
        {
            AcAp.DocumentManager.MdiActiveDocument.Editor.WriteMessage("DEBUG: ContextMenuItem Clicked");
            MenuItem mi = sender as MenuItem;
            if (mi != null && mi.Tag != null)
            {
                string s = mi.Tag as string;
                if (s != null && s != String.Empty)
                {
                    // The menu item's Tag holds the command name. An empty or non-string Tag sends
                    // nothing.
                    AcAp.DocumentManager.MdiActiveDocument.SendStringToExecute(s, true, false, true);
                } // end if (s != null && s != string.Empty
            } // end if (mi != null && mi.Tag != null)
        } // end retval_Click()


        static void _ti_MouseDown(object sender, StatusBarMouseDownEventArgs e)
        {
            MakeContextMenu();
            Control main = Control.FromHandle(AcAp.MainWindow.Handle);
            _TrayItemContextMenu.Show(main, main.PointToClient(new System.Drawing.Point(e.X, e.Y)));
        }


        private static void Application_BeginQuit(object sender, EventArgs e)
        {
        }
        

        public static void UnregisterAppEventHandlers()
        {
            Autodesk.AutoCAD.ApplicationServices.Core.Application.BeginQuit -= new EventHandler(Application_BeginQuit);
        }


        #endregion

        #region ============================== Regionate Code =================

        public static bool WriteIntellassemblyMessagesOnRegionate = false;
        public static bool ForceRebuildOnRegionateOverride = false;
        public static bool IsConcurrentIntellassembly = false;
        private static ObjectId[] _RegionatedCorrOidsPendingRebuild = null;

        /// <summary>
        /// Regionates corridors. The single interface to any action that triggers a corridor
        /// to be regionated. Calls regionate on each of the given corridors.
        /// </summary>
        /// <param name="CorridorIds"></param>
        /// <returns></returns>
        public static bool RegionateCorridors(IEnumerable<ObjectId> CorridorIds)
        {
            bool retval = true;
            // An empty or null selection counts as a cancel and still returns true.
            if (CorridorIds == null || CorridorIds.Count() == 0)
            {
                AcAp.DocumentManager.MdiActiveDocument.Editor.WriteMessage("\nCancelled.");
            } // end if (CorridorIds == null || CorridorIds.Count() == 0)
            else
            {
                try
                {
                    foreach (ObjectId id in CorridorIds)
                    {
                        // ok, call this exported method to generate the special stations we
                        // need and physically add then to the corridor.  This is the ONLY
                        // sanctioned way to get special stations on an Intellassembly corridor No one can call this and prove they're an intellassembly,
                        // you must call it through a method in this assembly
                        IntellassemblyUtilities.SetSpecialStationsOnCorridor(id.Handle.Value);
                    } // end foreach id in EntSelRes.Value.GetObjectIds()
                } // end try
                catch (Exception exc)
                {
                    AcAp.DocumentManager.MdiActiveDocument.Editor.WriteMessage(exc.Message);
                    retval = false;
                } // end catch
            } // end if (CorridorIds == null || CorridorIds.Count() == 0) else

            if (retval && WriteIntellassemblyMessagesOnRegionate)
            {
                string message = String.Format("\r\nInitializing Intellassembly Post-Regionate Build in {0} mode...\r\n",
                    IsConcurrentIntellassembly ? "Multi-Threaded" : "Single-Threaded");

                AcAp.DocumentManager.MdiActiveDocument.Editor.WriteMessage(message);
            } // end if (WriteIntellassemblyMessagesOnRegionate)

            // The override is one-shot. The ids are captured here and the rebuild is deferred to
            // the next Idle, because a command cannot be sent while the regionate is still
            // running.
            if (ForceRebuildOnRegionateOverride)
            {
                AcAp.Idle += new EventHandler(RegionatedCorridorsRebuildOnApplication_Idle);
                // ToArray materialises the sequence now, so later changes to the caller's
                // enumerable do not affect the pending rebuild.
                _RegionatedCorrOidsPendingRebuild = CorridorIds.ToArray();
            }

            // Now reset our flags and exit
            WriteIntellassemblyMessagesOnRegionate = false;
            IsConcurrentIntellassembly = false;
            ForceRebuildOnRegionateOverride = false;
            return retval;
        } // end RegionateCorridors()

        private static void RegionatedCorridorsRebuildOnApplication_Idle(object sender, EventArgs e)
        {
            // The handler detaches itself after one run. It pre-selects the corridors so the sent
            // UPDATECORRIDOR command acts on them. The trailing space in the command string ends
            // the command name.
            if (_RegionatedCorrOidsPendingRebuild != null && _RegionatedCorrOidsPendingRebuild.Count() > 0)
            {
                AcAp.DocumentManager.MdiActiveDocument.Editor.SetImpliedSelection(_RegionatedCorrOidsPendingRebuild);
                AcAp.DocumentManager.MdiActiveDocument.SendStringToExecute("UPDATECORRIDOR ", true, false, false);
            }
            _RegionatedCorrOidsPendingRebuild = null;
            AcAp.Idle -= new EventHandler(RegionatedCorridorsRebuildOnApplication_Idle);
        } // end RegionatedCorridorsRebuildOnApplication_Idle()

        #endregion

        #region ============================== DBO Event Handlers =============

        public static void RegisterBaselineDbObjectEventHandlers(ObjectId oid)
        {
            DBObject dbo = null;
            TransactionManager tm = HostApplicationServices.WorkingDatabase.TransactionManager;
            using (Transaction trans = tm.StartTransaction())
            {
                try
                {
                    dbo = trans.GetObject(oid, OpenMode.ForWrite);
                    // This handler only attaches to Corridor objects, even though it is named for
                    // baselines. Open failures are swallowed, and the object is disposed after
                    // commit.
                    if (dbo as Corridor != null)
                    {
                        dbo.Modified += new EventHandler(BaselineDbo_Modified);
                        dbo.ModifyUndone += new EventHandler(BaselineDbo_ModifyUndone);
                    }
                } // end try
                catch (Exception e)
                {
                } // end catch
                trans.Commit();
            } // end using trans
            if (dbo != null)
            {
                dbo.Dispose();
                dbo = null;
            }
        }

        static void BaselineDbo_ModifyUndone(object sender, EventArgs e)
        {
            long modifiedObjectHandle = (sender as DBObject).ObjectId.Handle.Value;
            string DwgName = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Name;
            IntellassemblyDataRecord idr = GetCachedIdr(DwgName, null);
            if (idr != null)
            {
                List<BaselineRecord> ModBrList = new List<BaselineRecord>();
                BaselineRecord br = idr.GetBaselineRecord(modifiedObjectHandle);
                if (br != null)
                {
                    ModBrList.Add(br);
                } // end if (br != null)
                else
                {
                    // see if there's a cached baseline record
                    if (_CachedBaselineRecords.Keys.Contains(DwgName))
                    {
                        Dictionary<long, BaselineRecord> brs = _CachedBaselineRecords[DwgName];
                        if (brs != null && brs.Keys.Contains(modifiedObjectHandle))
                        {
                            br = brs[modifiedObjectHandle];
                            brs.Remove(modifiedObjectHandle);
                            idr.AddBaselineRecord(br);
                            ModBrList.Add(br);
                            if (br.CorridorHandles.Count() > 0)
                            {
                                // regionate here since he wont get taken care of later
                                // by the regionate/rebuild on complete event since the brs
                                // arent coming to the tcecd method that queues them
                                RegionateCorridors(br.CorridorHandles.Select(hnd => IdUtilities.GetOidFromHandle(hnd)));
                            } // end if (br.CorridorHandles.Count() > 0)
                        } // end if brs != null
                    } // end if CachedBaselineRecords.Keys.Contains(DwgName)
                } // end ifelse (br != null)

                // Now, tcecd
                if (ModBrList.Count > 0)
                {
                    TriggerCorridorUpdate(idr, ModBrList, 0/*This the notification of modification, not an actual DBO mod*/);
                }
            } // end if (idr != null)
        }

        private static Dictionary<string, Dictionary<long, BaselineRecord>> _CachedBaselineRecords = new Dictionary<string, Dictionary<long, BaselineRecord>>();
        
        static void BaselineDbo_Modified(object sender, EventArgs e)
        {
            ObjectId oid = (sender as DBObject).ObjectId;
            long modifiedObjectHandle = oid.Handle.Value;
            string DwgName = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Name;
            bool IsErased = false;
            DBObject dbo = null;
            TransactionManager tm = HostApplicationServices.WorkingDatabase.TransactionManager;
            using (Transaction trans = tm.StartTransaction())
            {
                try
                {
                    // The object is opened only to read IsErased. Any failure, such as an object
                    // that cannot be opened, leaves IsErased false, and the edit is then handled
                    // as an ordinary modification.
                    dbo = trans.GetObject(oid, OpenMode.ForRead, true);
                    IsErased = dbo.IsErased;
                } // end try
                catch (Exception exc)
                {
                } // end catch
                trans.Commit();
            } // end using trans
            
            IntellassemblyDataRecord idr = GetCachedIdr(DwgName, null);
            if (idr != null)
            {
                List<BaselineRecord> ModBrList = new List<BaselineRecord>();
                BaselineRecord br = idr.GetBaselineRecord(modifiedObjectHandle);
                if (br != null)
                {

                    // When a baseline is erased, its record is set aside per drawing and per
                    // handle, so an undo can restore it. brs.Add throws if the same handle is
                    // already cached for this drawing.
                    if (IsErased)
                    {
                        Dictionary<long, BaselineRecord> brs = null;
                        if (_CachedBaselineRecords.Keys.Contains(DwgName))
                        {
                            brs = _CachedBaselineRecords[DwgName];
                        }
                        else
                        {
                            brs = new Dictionary<long, BaselineRecord>();
                            _CachedBaselineRecords.Add(DwgName, brs);
                        }
                        brs.Add(modifiedObjectHandle, br);

                        idr.RemoveBaselineRecord(br);
                        ModBrList.Add(br);

                        // Every other baseline that shares a corridor with the erased one is also
                        // queued, because those corridors now lose a baseline. The break stops
                        // after the first shared corridor, so each baseline is added at most once
                        // from this loop.
                        foreach (BaselineRecord CorrBr in idr.BaselineRecords)
                        {
                            foreach (long l in br.CorridorHandles)
                            {
                                if (CorrBr.CorridorHandles.Contains(l))
                                {
                                    ModBrList.Add(CorrBr);
                                    break;
                                }
                            } // end foreach (long l in br.CorridorHandles)
                        } // end foreach CurrentBr in idr.BaselineRecords
                    } // end if (IsErased)
                    else
                    {
                        ModBrList.Add(br);
                    } // end ifelse (erased)
                } // end if (br != null)

                // Now, tcecd
                if (ModBrList.Count > 0)
                {
                    TriggerCorridorUpdate(idr, ModBrList, 0/* This is the notification of modification, not an actual DBO mod*/);
                }
            } // end if (idr != null)
        }

        private static Dictionary<string, Dictionary<long, CorridorSpecialStationsRecord>> _CachedCorridorSpecialStationRecords = new Dictionary<string,Dictionary<long,CorridorSpecialStationsRecord>>();
        private static Dictionary<string, Dictionary<long, List<long>>> _CachedBaselineCorridors = new Dictionary<string, Dictionary<long, List<long>>>();



        public static void RegisterCorridorDbObjectEventHandlers(ObjectId oid)
        {
            DBObject dbo = null;
            TransactionManager tm = HostApplicationServices.WorkingDatabase.TransactionManager;
            using (Transaction trans = tm.StartTransaction())
            {
                try
                {
                    dbo = trans.GetObject(oid, OpenMode.ForWrite);

                    if (dbo as Corridor != null)
                    {
                        dbo.Modified += new EventHandler(CorridorDbo_Modified);
                        dbo.ModifyUndone += new EventHandler(CorridorDbo_ModifyUndone);
                    }
                } // end try
                catch (Exception e)
                {
                } // end catch
                trans.Commit();
            } // end using trans
            if (dbo != null)
            {
                dbo.Dispose();
                dbo = null;
            }
        }

        static void CorridorDbo_ModifyUndone(object sender, EventArgs e)
        {
            long modifiedObjectHandle = (sender as DBObject).ObjectId.Handle.Value;
            string DwgName = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Name;
            IntellassemblyDataRecord idr = GetCachedIdr(DwgName, null);
            if (idr != null)
            {
                if (_CachedCorridorSpecialStationRecords.Keys.Contains(DwgName))
                {
                    Dictionary<long, CorridorSpecialStationsRecord> csrs = _CachedCorridorSpecialStationRecords[DwgName];
                    if (csrs != null)
                    {
                        if (csrs.Keys.Contains(modifiedObjectHandle))
                        {
                            CorridorSpecialStationsRecord csr = csrs[modifiedObjectHandle];
                            if (csr != null)
                            {
                                idr.AddCorridorSpecialStationsRecord(csr);
                            }
                            csrs.Remove(modifiedObjectHandle);
                        } // end if brs.Keys.Contains(modifiedObjectHandle)
                    } // end if (csrs != null)

                    if (csrs == null || csrs.Count == 0)
                    {
                        _CachedCorridorSpecialStationRecords.Remove(DwgName);
                    } // end if (csrs == null || csrs.Count == 0)

                } // end if CachedBaselineRecords.Keys.Contains(DwgName)
                
                if (_CachedBaselineCorridors.Keys.Contains(DwgName))
                {
                    Dictionary<long, List<long>> bcs = null;
                    bcs = _CachedBaselineCorridors[DwgName];
                    foreach (BaselineRecord CurrentBr in idr.BaselineRecords)
                    {

                        long BlHandle = CurrentBr.BaselineHandle;
                        if (bcs != null)
                        {
                            if (bcs.Keys.Contains(BlHandle))
                            {
                                List<long> ch = bcs[BlHandle];
                                if (ch != null)
                                {
                                    // Union keeps the restore from duplicating a handle that is
                                    // already present on the baseline.
                                    if (ch.Contains(modifiedObjectHandle))
                                    {
                                        // if we've found it, move it back to the list of corridor handles for this baseline
                                        CurrentBr.CorridorHandles = CurrentBr.CorridorHandles.Union(
                                            new long[] { modifiedObjectHandle }).ToArray();
                                        ch.Remove(modifiedObjectHandle);
                                    } // end if (ch.Contains(modifiedObjectHandle))

                                    if (ch.Count == 0)
                                    {
                                        bcs.Remove(BlHandle);
                                    } // end if (ch.Count == 0)
                                } // end if (ch != null)
                            } // end if (bcs.Keys.Contains(BlHandle))
                        } // end if (bcs != null)

                        // The single | evaluates both sides, so a null bcs would throw on
                        // bcs.Count here. The entry is removed from inside the loop, so the
                        // remaining iterations work on a detached dictionary.
                        if (bcs == null | bcs.Count == 0)
                        {
                            _CachedBaselineCorridors.Remove(DwgName);
                        } // end if (bcs == null || bcs.Count == 0)
                    } // end foreach CurrentBr in idr.BaselineRecords
                } // end if CachedBaselineRecords.Keys.Contains(DwgName)
            } // end if (idr != null)
        }

        static void CorridorDbo_Modified(object sender, EventArgs e)
        {
            // store the Ids of corridors that have been modified in a list
            // and use the same mechanism as terrain changes to trigger
            // regionates and rebuilds before validation
            ObjectId oid = (sender as DBObject).ObjectId;
            long modifiedObjectHandle = oid.Handle.Value;
            string DwgName = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Name;
            bool IsErased = false;
            DBObject dbo = null;
            TransactionManager tm = HostApplicationServices.WorkingDatabase.TransactionManager;
            using (Transaction trans = tm.StartTransaction())
            {
                try
                {
                    dbo = trans.GetObject(oid, OpenMode.ForRead, true);
                    IsErased = dbo.IsErased;
                } // end try
                catch (Exception exc)
                {
                } // end catch
                trans.Commit();
            } // end using trans
            if (IsErased)
            {
                IntellassemblyDataRecord idr = GetCachedIdr(DwgName, null);
                if (idr != null)
                {
                    // check to see if this corridor is in the record
                    CorridorSpecialStationsRecord csr = idr.GetCorridorSpecialStationsRecord(modifiedObjectHandle);
                    if (csr != null)
                    {
                        Dictionary<long, CorridorSpecialStationsRecord> ccsr = null;
                        if (_CachedCorridorSpecialStationRecords.Keys.Contains(DwgName))
                        {
                            ccsr = _CachedCorridorSpecialStationRecords[DwgName];
                        }

                        if (ccsr == null)
                        {
                            ccsr = new Dictionary<long, CorridorSpecialStationsRecord>();
                            _CachedCorridorSpecialStationRecords.Add(DwgName, ccsr);
                        } // end if (ccsr == null)
                        // The first cached special-station record for a corridor is kept. The live
                        // record is removed from the record either way.
                        if (!ccsr.Keys.Contains(modifiedObjectHandle))
                        {
                            ccsr.Add(oid.Handle.Value, csr);
                        } // end if (!_CachedCorridorSpecialStationRecords.Keys.Contains(modifiedObjectHandle))
                        idr.RemoveCorridorSpecialStationsRecord(modifiedObjectHandle);
                    } // end if (csr != null)

                    // If the modified object was an erased corridor, we need to cache it
                    // then, if not it will be in this idr.BaselineRecords list and we need to
                    // update them all
                    foreach (BaselineRecord CurrentBr in idr.BaselineRecords)
                    {
                        // remove this corridor from the Baselinerecord, but save it
                        // it if it is the corridor that has been deleted
                        if (CurrentBr.CorridorHandles.Contains(modifiedObjectHandle))
                        {
                            Dictionary<long, List<long>> bcs = null;
                            if (_CachedBaselineCorridors.Keys.Contains(DwgName))
                            {
                                bcs = _CachedBaselineCorridors[DwgName];
                            }
                            else
                            {
                                bcs = new Dictionary<long, List<long>>();
                                _CachedBaselineCorridors.Add(DwgName, bcs);
                            }

                            List<long> ch = null;
                            if (bcs.Keys.Contains(CurrentBr.BaselineHandle))
                            {
                                ch = bcs[CurrentBr.BaselineHandle];
                            }
                            else
                            {
                                ch = new List<long>();
                                bcs.Add(CurrentBr.BaselineHandle, ch);
                            } // end if (ch == null)
                            ch.Add(modifiedObjectHandle);
                            CurrentBr.RemoveCorridorHandle(modifiedObjectHandle);
                        } // end if (CurrentBr.CorridorHandles.Contains(modifiedObjectHandle))
                    } // end foreach CurrentBr in idr.BaselineRecords
                } // end if (idr != null)
            } // end if (IsErased)
        } // end CorridorDbo_Modified()

        public static void RegisterTargetDbObjectEventHandlers(ObjectId oid)
        {
            DBObject dbo = null;
            TransactionManager tm = HostApplicationServices.WorkingDatabase.TransactionManager;
            using (Transaction trans = tm.StartTransaction())
            {
                try
                {
                    // Any object can be a target, so there is no type check. If it fails to open,
                    // no handlers are attached and nothing is reported.
                    dbo = trans.GetObject(oid, OpenMode.ForWrite);
                    dbo.Modified += new EventHandler(TargetDbo_Modified);
                    dbo.Erased += new ObjectErasedEventHandler(TargetDbo_Erased);
                    dbo.ModifyUndone += new EventHandler(TargetDbo_ModifyUndone);
                } // end try
                catch (Exception e)
                {
                } // end catch
                trans.Commit();
            } // end using trans
            if (dbo != null)
            {
                dbo.Dispose();
                dbo = null;
            }
        }

        static void TargetDbo_ModifyUndone(object sender, EventArgs e)
        {
            // An undo is handled like any other modification. The erased or unerased state of the
            // object decides whether records are cached or restored.
            TargetDbo_Modified(sender, e);
        }

        static void TargetDbo_Erased(object sender, ObjectErasedEventArgs e)
        {
        }

        static void TargetDbo_Modified(object sender, EventArgs e)
        {
            ObjectId oid = (sender as DBObject).ObjectId;
            long modifiedObjectHandle = oid.Handle.Value;
            string DwgName = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Name;
            IntellassemblyDataRecord idr = GetCachedIdr(DwgName, null);
            if (idr != null)
            {
                List<BaselineRecord> ModBrList = new List<BaselineRecord>();
                foreach(BaselineRecord br in idr.BaselineRecords)
                {
                    // A target that is still listed under a baseline is either erased now or just
                    // modified. CacheErasedTarget returns null unless the object is erased, and in
                    // that case the record stays and the baseline is only queued.
                    if (br.GeometryRecords.Select(gr => gr.SrcObjectHandle).Contains(modifiedObjectHandle))
                    {
                        GeometryRecord gr = CacheErasedTarget(oid, br);
                        if (gr != null)
                        {
                            br.RemoveGeometryRecord(gr.SrcObjectHandle);
                        } // end if (gr != null)
                        ModBrList.Add(br);
                    } // end if contains
                    else
                    {
                        // A target that is no longer listed may be coming back through undo of an
                        // erase. It is restored only if it was cached under this same baseline.
                        GeometryRecord gr = UnCacheErasedTarget(oid, br);
                        if (gr != null)
                        {
                            br.AddGeometryRecord(gr);
                            ModBrList.Add(br);
                        } // end if (gr != null)
                    } // end ifelse contains
                } // end foreach BaselineRecord br in idr.BaselineRecords

                // Now, tcecd
                if (ModBrList.Count > 0)
                {
                    TriggerCorridorUpdate(idr, ModBrList, modifiedObjectHandle);
                }
            } // end if (idr != null)
        }

        private static GeometryRecord CacheErasedTarget(ObjectId ModifiedObjId, BaselineRecord br)
        {
            GeometryRecord retval = null;
            // Only erased objects are cached. For a live object this returns null and touches no
            // cache.
            if (ModifiedObjId.IsErased)
            {
                long handle = ModifiedObjId.Handle.Value;
                // move this geometry record to the non-erased list and return it
                // return null if no geometry was actually moved
                string DwgName = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Name;
                if (_DeletedTargetCache == null) _DeletedTargetCache = new Dictionary<string, Dictionary<long, Dictionary<long, GeometryRecord>>>();
                Dictionary<long, Dictionary<long, GeometryRecord>> tBrs = null;
                if (_DeletedTargetCache.Keys.Contains(DwgName))
                {
                    tBrs = _DeletedTargetCache[DwgName];
                }
                else
                {
                    tBrs = new Dictionary<long, Dictionary<long, GeometryRecord>>();
                    _DeletedTargetCache.Add(DwgName, tBrs);
                }
                Dictionary<long, GeometryRecord> grs = null;
                if (tBrs.Keys.Contains(br.BaselineHandle))
                {
                    grs = tBrs[br.BaselineHandle];
                }
                else
                {
                    grs = new Dictionary<long, GeometryRecord>();
                    tBrs.Add(br.BaselineHandle, grs);
                }

                retval = br.GetGeometryRecord(handle);
                if (grs.Keys.Contains(handle))
                {
                    // A repeated erase of the same handle overwrites the cached record rather than
                    // throwing.
                    grs[handle] = retval;
                }
                else
                {
                    grs.Add(handle, retval);
                }
            } // end if ModifiedObj.Erased
            return retval;
        } // end CacheErasedTarget

        private static GeometryRecord UnCacheErasedTarget(ObjectId UnErasedObjId, BaselineRecord br)
        {
            GeometryRecord retval = null;
            long handle = UnErasedObjId.Handle.Value;
            string DwgName = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Name;
            if (_DeletedTargetCache != null)
            {
                Dictionary<long, Dictionary<long, GeometryRecord>> tBrs = null;
                if (_DeletedTargetCache.Keys.Contains(DwgName))
                {
                    tBrs = _DeletedTargetCache[DwgName];
                }
                if (tBrs != null)
                {
                    Dictionary<long, GeometryRecord> grs = null;
                    if (tBrs.Keys.Contains(br.BaselineHandle))
                    {
                        grs = tBrs[br.BaselineHandle];
                    }
                    if (grs != null)
                    {
                        if (grs.Keys.Contains(handle))
                        {
                            retval = grs[handle];
                            // The cached entry is consumed on restore, so a second undo pass finds
                            // nothing and adds no duplicate.
                            grs.Remove(handle);
                            
                        } // end if (grs.Keys.Contains(handle)
                    } // end if (grs != null)
                } // end if (tBrs != null
            } // end if (_DeletedTargetCache != null)

            return retval;
        } // end UnCacheErasedTarget

        #endregion
        

        #region Regionate and Rebuild Corridors

        private static Dictionary<long, Dictionary<long, double>> _CachedRegionStations = new Dictionary<long, Dictionary<long, double>>();

        public static void RegisterStationForConcurrentBuild(long CorrId, long RegionId, double station)
        {
        } // end RegisterStationForConcurrentBuild


        private static bool _RebuildOnCompleteEventIsRegistered = false;
        private static Dictionary<long, CorrInfo> _CorridorsToRebuild = new Dictionary<long, CorrInfo>();

        public static void RegisterRebuildOnCompleteEventHandler(IntellassemblyDataRecord idr, List<BaselineRecord> BrList, long CorrHandle)
        {
            // _RebuildOnCompleteEventIsRegistered ensures only one Idle subscription exists
            // until UnregisterRebuildOnCompleteEventHandler removes it.
            if (!_RebuildOnCompleteEventIsRegistered)
            {
                AcAp.Idle += new EventHandler(AcApplication_Idle);
                _RebuildOnCompleteEventIsRegistered = true;
            }

            // The first registration for a corridor handle wins. Later calls with the same handle
            // keep the earlier record and baseline list.
            if (!_CorridorsToRebuild.Keys.Contains(CorrHandle))
            {
                 _CorridorsToRebuild.Add(CorrHandle, new CorrInfo(idr, BrList, CorrHandle));
            } // end if (!_CorridorsToRebuild.Keys.Contains(CorrHandle))
        } // end RegisterRebuildOnCompleteEventHandler()

        struct CorrInfo
        {
            public IntellassemblyDataRecord idr;
            public List<BaselineRecord> BrList;
            public long CorrHandle;
            public CorrInfo(IntellassemblyDataRecord idr, List<BaselineRecord> BrList, long CorrHandle)
            {
                this.idr = idr;
                this.BrList = BrList;
                this.CorrHandle = CorrHandle;
            }
        }

        private static void UnregisterRebuildOnCompleteEventHandler()
        {
            if (_RebuildOnCompleteEventIsRegistered)
            {
                AcAp.Idle -= new EventHandler(AcApplication_Idle);
                _RebuildOnCompleteEventIsRegistered = false;
            }
        } // end UnregisterRebuildOnCompleteEventHandler()

        private static void AcApplication_Idle(object sender, EventArgs e)
        {
            // we assume we can only get here after a regionate events completes,
            // we disconnect the event first
            UnregisterRebuildOnCompleteEventHandler();
            // _CorridorsToRebuild is cleared after the queued corridors are processed.
            foreach (CorrInfo ci in _CorridorsToRebuild.Values)
            {
                TriggerCorridorUpdate(ci.idr, ci.BrList, ci.CorrHandle, true);
            }
            _CorridorsToRebuild.Clear();
        }

        #endregion
        public class HandleCommandEventArgs
        {
            public delegate void HandleCommandEventMethodDelegate(object sender, CommandEventArgs e);
            public HandleCommandEventArgs HandleCommandEventMethod = null;
            public enum ModeEnum
            {
                WillStart,
                Ended,
                Cancelled,
                Failed
            };

            public string CommandName { get; set; }

            public string DwgName { get; set; }

            public ModeEnum Mode { get; set; }
        }
    } // end static class Global
} // end namespace NorbeNex
