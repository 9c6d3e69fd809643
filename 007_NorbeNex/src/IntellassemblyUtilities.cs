/*
 * Keeps a per-drawing record that links Civil 3D baseline alignments to the drawing objects
 * projected onto them, and uses it to insert and remove stations on corridor baseline regions.
 * AddToBaselineRecords finds the siteless alignments whose named property matches a regex. It
 * projects the source object onto each one through ProjectToAlignment and the per-type projectors,
 * which turn vertices, end points and tessellated points into station, offset and elevation
 * entries. The record lives in a cache held by Global, keyed by the active document's name; every
 * write refreshes that cache and then stores the record as XML split into numbered XRecord chunks,
 * which GetIntellassemblyDataRecordFromXRec joins back together. Writes can be deferred with
 * QueueForWrite and must then be completed with FlushQueuedIdr. SetSpecialStationsOnCorridor reads
 * the critical stations back out and keeps each processed region of a corridor's main baselines in
 * step with them.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Reflection;
using System.Text.RegularExpressions;

using Inet = Autodesk.AutoCAD.Internal;
using Acap  = Autodesk.AutoCAD.ApplicationServices;
using Acdb  = Autodesk.AutoCAD.DatabaseServices;
using Acgi  = Autodesk.AutoCAD.GraphicsInterface;
using Acgm  = Autodesk.AutoCAD.Geometry;
using Acrx = Autodesk.AutoCAD.Runtime;

using Adsk = Autodesk;

using Autodesk.AutoCAD.ApplicationServices;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;
using Environment = System.Environment;

using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;

using Autodesk.Civil;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;

using System.IO;

using TordaVel;
using SybeTraAppUtils.Serialization;

namespace NorbeNex
{
    public static class IntellassemblyUtilities
    {
        /// <summary>
        /// Passed as the last argument of GetAllCriticalStationsInRange when
        /// ApplySpecialStationsToBaseline gathers a region's critical stations.
        /// </summary>
        private const double StationFilterTolerance = 0.0;
        /// <summary>
        /// Margin cut from both ends of a baseline region before stations are synchronized. For a
        /// region from 100 to 200, only special stations between 100.1 and 199.9 can be deleted,
        /// and the critical-station range requested is the same, so the region's own start and end
        /// are left alone.
        /// </summary>
        private const double EndStationFilterTolerance = 0.1;

        // used to queue the instance of the Intellassembly data record so that multiple serialized
        // writes to the XDATA of the drawing can be reduced to one write operation.
        private static IntellassemblyDataRecord queued_idr = null;

        // Controls whether the event handlers for Intellassemblies can be disabled
        private static bool EventHandlersEnabled = true;

        #region Data Record Manipulation Methods
        /// <summary>
        /// Callback for progress and diagnostic text. Each method here that takes one checks it for
        /// null first, so passing null silences the messages without any other change in behavior.
        /// </summary>
        public delegate void PostDebugMessageCallbackDelegate(string msg);

        /// <summary>
        /// Convenience overload with no message callback. Like the next overload, it writes the
        /// record to the drawing immediately instead of queueing it.
        /// </summary>
        public static bool AddToBaselineRecords(Acdb.ObjectId Id, string Code, Dictionary<string, string> ExtData, double FrequencyOverride, double AngularFrequencyOverride, double CriticalGeometryFilterDistance, string AlignmentTargetProperty, string AlignmentMatchPattern)
        {
            return AddToBaselineRecords(Id, Code, ExtData, FrequencyOverride, AngularFrequencyOverride, CriticalGeometryFilterDistance, 
                AlignmentTargetProperty, AlignmentMatchPattern, null);
        }

        /// <summary>
        /// Forwards with QueueForWrite set to false, so a successful projection is written to the
        /// drawing's XRecords before this returns.
        /// </summary>
        public static bool AddToBaselineRecords(Acdb.ObjectId Id, string Code, Dictionary<string, string> ExtData, double FrequencyOverride, double AngularFrequencyOverride, double CriticalGeometryFilterDistance, 
            string AlignmentTargetProperty, string AlignmentMatchPattern, PostDebugMessageCallbackDelegate PostDebugMessageCallback)
        {
            return AddToBaselineRecords(Id, Code, ExtData, FrequencyOverride, AngularFrequencyOverride, CriticalGeometryFilterDistance, 
                AlignmentTargetProperty, AlignmentMatchPattern, PostDebugMessageCallback, false);
        }

        /// <summary>
        /// Creates an empty record and registers it in the Global cache under the active document's
        /// name, so later GetIntellassemblyDataRecord calls in that document return this same
        /// object. Nothing reaches the drawing until WriteIntellassemblyDataRecord runs.
        /// </summary>
        public static IntellassemblyDataRecord MakeNewIdr()
        {
            var retval = new IntellassemblyDataRecord();
            Global.AddCachedIdr(Application.DocumentManager.MdiActiveDocument.Name, retval);

            return retval;
        }

        /// <summary>
        /// Projects the object Id onto every siteless alignment whose AlignmentTargetProperty
        /// matches AlignmentMatchPattern, creating a baseline record for any alignment that lacks
        /// one. It returns true when at least one projection succeeded, and only then is the record
        /// written, or kept in queued_idr when QueueForWrite is set. A false result leaves the
        /// drawing untouched, though baseline records added during the call stay on the in-memory
        /// record object.
        /// </summary>
        public static bool AddToBaselineRecords(Acdb.ObjectId Id, string Code, Dictionary<string, string> ExtData, double FrequencyOverride, double AngularFrequencyOverride, double CriticalGeometryFilterDistance,
            string AlignmentTargetProperty, string AlignmentMatchPattern, PostDebugMessageCallbackDelegate PostDebugMessageCallback, bool QueueForWrite)
        {
            if (PostDebugMessageCallback != null)
            {
                PostDebugMessageCallback(MethodInfo.GetCurrentMethod().Name);
            }

            bool retval = false;

            // get the Intellassembly Data Record from the drawing; if it doesn't exist, create one.
            IntellassemblyDataRecord idr = (QueueForWrite && queued_idr != null) ? queued_idr : GetIntellassemblyDataRecord();
            // With QueueForWrite, a record left in queued_idr by an earlier queued call is reused,
            // so a batch of queued calls all build on one object. Otherwise the record cached for
            // the active document is used, and a new one is made and cached when none exists.
            if (idr == null)
            {
                if (PostDebugMessageCallback != null)
                {
                    PostDebugMessageCallback("No Intellassembly record found...creating...");
                }
                idr = MakeNewIdr();
            }

            // Register the Alignment change event handlers...
            Global.RegisterTargetDbObjectEventHandlers(Id);

            // get the alignment ids in the drawing where the property AlignmentTargetProperty matches the regex in AlignmentMatchPattern
            foreach (Acdb.ObjectId alignId in GetBaselineAlignmentIds(AlignmentTargetProperty, AlignmentMatchPattern))
            {
                if (PostDebugMessageCallback != null)
                {
                    PostDebugMessageCallback(string.Format("Alignment found (handle={0}; oid ={1})", alignId.Handle.Value.ToString(), alignId.ToString()));
                }
                // Baseline records are looked up by the alignment's handle value, because handles
                // persist in the drawing between sessions while ObjectIds do not.
                BaselineRecord blRec = idr.GetBaselineRecord(alignId.Handle.Value);
                if (blRec == null)
                {
                    // no baseline record for this alignment exists; create it and add it to the idr.
                    if (PostDebugMessageCallback != null)
                    {
                        PostDebugMessageCallback(string.Format("Baseline record not found...creating and adding to intellassembly record... (handle={0}; oid ={1})", alignId.Handle.Value.ToString(), alignId.ToString()));
                    }
                    blRec = new BaselineRecord();
                    blRec.BaselineHandle = alignId.Handle.Value;
                    idr.AddBaselineRecord(blRec);
                }

                // A success on any single alignment makes the whole call succeed; failures on
                // other alignments do not undo it.
                if (ProjectToAlignment(Id, Code, ExtData, FrequencyOverride, AngularFrequencyOverride, CriticalGeometryFilterDistance, blRec))
                {
                    retval = true;
                }
            }

            if (retval == true)
            {
                if (QueueForWrite)
                {
                    if (PostDebugMessageCallback != null)
                    {
                        PostDebugMessageCallback("Queueing Intellassembly data record for future write operation...");
                    }
                    // Because idr was taken from queued_idr whenever one existed, this assignment
                    // only matters for the first queued call; later calls already change the same
                    // object.
                    if(queued_idr==null) queued_idr = idr;
                }
                else
                {
                    if (PostDebugMessageCallback != null)
                    {
                        PostDebugMessageCallback("Writing Intellassembly data record...");
                    }
                    // Refreshes the Global cache and rewrites every chunk needed for the
                    // serialized record.
                    WriteIntellassemblyDataRecord(idr);
                }
            }
            else
            {
                if (PostDebugMessageCallback != null)
                {
                    PostDebugMessageCallback("No valid projections were found...Intellassembly record was NOT SAVED");
                }
            }

            if (PostDebugMessageCallback != null)
            {
                PostDebugMessageCallback(MethodInfo.GetCurrentMethod().Name + ": RetVal = " + retval.ToString());
            }

            return retval;
        }

        /// <summary>
        /// Writes the record built up by queued AddToBaselineRecords calls in one pass and clears
        /// the queue, so the next queued call starts again from the cached record. With nothing
        /// queued it only reports that through the callback.
        /// </summary>
        public static void FlushQueuedIdr(PostDebugMessageCallbackDelegate PostDebugMessageCallback)
        {
            if (queued_idr != null)
            {
                if (PostDebugMessageCallback != null)
                {
                    PostDebugMessageCallback("Flushing(writing) Queued Intellassembly data record...");
                }
                WriteIntellassemblyDataRecord(queued_idr);
                queued_idr = null;
            }
            else
            {
                if (PostDebugMessageCallback != null)
                {
                    PostDebugMessageCallback("Queued Intellassembly data record is NULL...Unable to Flush(write)");
                }
            }
        }

        /// <summary>
        /// Drops the baseline record whose handle matches AlignmentId, along with every geometry
        /// record it held, and calls RemoveEventHandlers for each removed entry. The record is
        /// rewritten only when a match was found. With no cached record or no baseline records the
        /// method does nothing.
        /// </summary>
        public static void RemoveBaselineRecord(Acdb.ObjectId AlignmentId)
        {
            IntellassemblyDataRecord idr = IntellassemblyUtilities.GetIntellassemblyDataRecord();
            if (idr != null)
            {
                IEnumerable<BaselineRecord> BaselineRecords = idr.BaselineRecords;
                if(BaselineRecords != null && BaselineRecords.Count() > 0)
                {
                    IEnumerable<BaselineRecord> Targets = null;
                    bool RecordsAreModified = false;

                    // Works on a List copy so RemoveAll can be used; the result is stored back on
                    // the record as an array.
                    List<BaselineRecord> blRecList = new List<BaselineRecord>(BaselineRecords);
                    Targets = from blRec in blRecList where blRec.BaselineHandle == AlignmentId.Handle.Value select blRec;
                    if (Targets.Count() > 0)
                    {
                        // remove all of the event handlers which have been set up for them.  note that the RemoveAllEventHandlers should have been called
                        // prior to this in the calling function...so this will have no effect if it is done that way, but should be robust enough to
                        // remove handlers if it is called in error.
                        blRecList.RemoveAll(delegate(BaselineRecord blRec) 
                        { 
                            if (Targets.Contains<BaselineRecord>(blRec))
                            {
                                RemoveEventHandlers(blRec);
                                return true;
                            }
                            else 
                                return false; 
                        });

                        RecordsAreModified = true;
                    }

                    if (RecordsAreModified)
                    {
                        idr.BaselineRecords = blRecList.ToArray();
                        WriteIntellassemblyDataRecord(idr);
                    }
                }
            }
        }

        public static void RemoveFromBaselineRecords(Acdb.ObjectId TargetId)
        {
            IntellassemblyDataRecord idr = IntellassemblyUtilities.GetIntellassemblyDataRecord();
            if (idr != null)
            {
                // check to see if there is an entry in the idr.BaselineRecords for the alignment which matches TargetId.
                // this isn't strictly necessary, but cuts down on processing for items that have nothing to do with intellassemblies.
                // it also keeps the existing geometry intact.
                List<BaselineRecord> blrl = new List<BaselineRecord>(idr.BaselineRecords);
                if (blrl.Count > 0)
                {
                    // Deferred query: Count() and the foreach below each rerun GetGeometryRecord
                    // for every baseline record. The counting pass runs before any removal, so it
                    // sees the full set.
                    IEnumerable<BaselineRecord> blRecs = blrl.Where(blRec => blRec.GetGeometryRecord(TargetId.Handle.Value) != null);

                    if (blRecs.Count() > 0)
                    {
                        foreach (BaselineRecord blRec in blRecs)
                        {
                            blRec.RemoveGeometryRecord(TargetId.Handle.Value);
                        }

                        // The geometry records were removed from the baseline record objects
                        // themselves; reassigning the array and writing stores that change.
                        idr.BaselineRecords = blrl.ToArray();
                        WriteIntellassemblyDataRecord(idr);
                    }
                }
            }
        }

        /// <summary>
        /// Builds a two-level collection key path joined with a slash; GenericXRecordUtilities
        /// interprets the path.
        /// </summary>
        public static string SaSDictKeypath()
        {
            return string.Format("{0}/{1}",
                "(SYBETRA_COMPANY_COLLECTION)",
                "(SAS_APP_COLLECTION)");
        }

        /// <summary>
        /// Base key path for the record. WriteIntellassemblyDataRecord appends /0, /1 and so on for
        /// each chunk, and the reader also tries the bare path.
        /// </summary>
        public static string IAssyDictKeypath()
        {
            return string.Format("..{0}", 
                "(SAS_IASSY_COLLECTION)");
        }

        /// <summary>
        /// Looks up the collection that holds IAssyDictKeypath and erases it in one committed
        /// transaction. When no such collection is found, the drawing is left unchanged.
        /// </summary>
        public static void RemoveAllIntellassemblyRecords()
        {
            string keypath = IAssyDictKeypath();
            Acdb.ObjectId ColId = GenericXRecordUtilities.GetXRecordParentCollection(keypath, Acdb.ObjectId.Null, GenericXRecordUtilities.GetDefaultLookupCollectionNameMethod(), false, double.NaN);
            if (!ColId.IsNull)
            {
                Acdb.TransactionManager tmgr = Acdb.HostApplicationServices.WorkingDatabase.TransactionManager;

                using (Acdb.Transaction tr = tmgr.StartTransaction())
                {
                    // Opened for write because Erase requires it. The object is disposed by the
                    // using block before the transaction ends.
                    Acdb.DBObject dbo = tr.GetObject(ColId, Acdb.OpenMode.ForWrite);
                    if (dbo != null)
                    {
                        using(dbo)
                        {
                            dbo.Erase();
                            tr.Commit();
                        }
                        dbo = null;
                    }
                }
            }
        }

        #endregion // Data Record Manipulation Methods

        #region Baseline Ids, Name Get and Validation Methods
        /// <summary>
        /// Returns the ids of the document's siteless alignments that pass ValidateAlignment, in
        /// the order GetSitelessAlignmentIds gives them; alignments placed in sites are never
        /// considered. Each check opens its own transaction.
        /// </summary>
        public static IEnumerable<Acdb.ObjectId> GetBaselineAlignmentIds(string TargetProperty, string RegExMatchPattern)
        {
            CivilDocument cvldoc = CivilApplication.ActiveDocument;
            Acdb.ObjectIdCollection ids = cvldoc.GetSitelessAlignmentIds();

            List<Acdb.ObjectId> retvalIds = new List<Acdb.ObjectId>();

            foreach(Acdb.ObjectId id in ids)
            {
                if (ValidateAlignment(id, TargetProperty, RegExMatchPattern))
                {
                    retvalIds.Add(id);
                }
            }

            return retvalIds;
        }

        /// <summary>
        /// Returns the names of the alignments GetBaselineAlignmentIds returns, read in one
        /// transaction. Null ids are skipped, and an id that fails to open or is not an Alignment
        /// is silently left out, so the list can be shorter than the id list.
        /// </summary>
        public static IEnumerable<string> GetBaselineAlignmentNames(string TargetProperty, string RegExMatchPattern)
        {
            List<string> retvalNames = new List<string>();

            IEnumerable<Acdb.ObjectId> ids = GetBaselineAlignmentIds(TargetProperty, RegExMatchPattern);
            if (ids != null && ids.Count() > 0)
            {
                Acdb.TransactionManager tmgr = Acdb.HostApplicationServices.WorkingDatabase.TransactionManager;
                using (Acdb.Transaction tr = tmgr.StartTransaction())
                {
                    Acdb.DBObject dbo = null;
                    Alignment align = null;
                    foreach (Acdb.ObjectId id in ids.Where(id => !id.IsNull))
                    {
                        try
                        {
                            dbo = tr.GetObject(id, OpenMode.ForRead);
                            if (dbo != null)
                            {
                                using (dbo)
                                {
                                    align = dbo as Autodesk.Civil.DatabaseServices.Alignment;
                                    if (align != null)
                                    {
                                        retvalNames.Add(align.Name);
                                        align = null;
                                    }
                                }
                                dbo = null;
                            }
                        }
                        catch(System.Exception)
                        {
                            // suppress the exception and move onto the next alignment...
                        }
                    }

                    // Committed after read-only access; this ends the transaction without changing
                    // anything.
                    tr.Commit();
                }
            }

            return retvalNames;
        }

        /// <summary>
        /// Reads the public property named TargetProperty from the alignment by reflection,
        /// converts its value with ToString and tests it against RegExMatchPattern. Regex.IsMatch
        /// is unanchored: with TargetProperty Name and pattern CL, both CL-Main and Ramp-CL match,
        /// while ^CL matches only the first. An unknown property name, a null value or an invalid
        /// pattern throws inside the try and yields false, as does an object that is not an
        /// Alignment.
        /// </summary>
        private static bool ValidateAlignment(Acdb.ObjectId oid, string TargetProperty, string RegExMatchPattern)
        {
            bool retval = false;

            Acdb.TransactionManager tmgr = Acdb.HostApplicationServices.WorkingDatabase.TransactionManager;
            Acdb.Transaction tr = null;
            using(tr = tmgr.StartTransaction())
            {
                Acdb.DBObject dbo = tr.GetObject(oid, Acdb.OpenMode.ForRead);
                if (dbo != null)
                {
                    using (dbo)
                    {
                        Alignment align = dbo as Alignment;
                        if (align != null)
                        {
                            try
                            {
                                PropertyInfo propInfo = align.GetType().GetProperty(TargetProperty);
                                Regex regex = new Regex(RegExMatchPattern);

                                string stringPropValue = propInfo.GetValue(align, null).ToString();

                                retval = regex.IsMatch(stringPropValue);
                            }
                            catch(System.Exception)
                            {
                                retval = false;
                            }
                            // Commit happens only when the object is an Alignment; otherwise the
                            // transaction is disposed without a commit, which for a read-only open
                            // discards nothing.
                            tr.Commit();
                            align = null;
                        }
                    }
                    dbo = null;
                }
            }
            tr = null;

            return retval;
        }

        #endregion // Baseline Ids, Name Get and Validation Methods

        #region Data Record Get and Set Methods
        /// <summary>
        /// Returns the record Global caches for the active document, with no message callback; it
        /// does not read the XRecords itself. Callers such as AddToBaselineRecords treat a null
        /// result as "no record yet".
        /// </summary>
        public static IntellassemblyDataRecord GetIntellassemblyDataRecord()
        {
            return Global.GetCachedIdr(Application.DocumentManager.MdiActiveDocument.Name, null);
        }

        /// <summary>
        /// Rebuilds the record from the drawing by reading chunk XRecords /0, /1, ... in order. The
        /// last value of each chunk is appended to one string until a chunk ends with the closing
        /// &lt;/IntellassemblyDataRecord&gt; tag or a chunk is missing or empty, and the string is
        /// then deserialized. Returns null when nothing is stored or deserialization throws; in
        /// that case the exception text goes to the callback.
        /// </summary>
        public static IntellassemblyDataRecord GetIntellassemblyDataRecordFromXRec(PostDebugMessageCallbackDelegate PostDebugMessageCallback)
        {
            IntellassemblyDataRecord idr = null;
            StringBuilder sb = new StringBuilder();

            int cnt = 0;
            bool bMoreData = true;
            IEnumerable<object> xrecdata;
            do
            {
                xrecdata = GenericXRecordUtilities.GetXRecordData(IAssyDictKeypath() + "/" + cnt.ToString(), GenericXRecordUtilities.GetDefaultLookupCollectionNameMethod(), double.NaN);
                // Only the last value of each XRecord is treated as data; any values before it are
                // ignored.
                if (xrecdata != null && xrecdata.Count() > 0 && (xrecdata.Last() as string).Length > 0)
                {
                    string actualdata = xrecdata.Last() as string;
                    sb.Append(actualdata);
                    // WriteIntellassemblyDataRecord writes only as many chunks as the current
                    // record needs and deletes none itself. If a 25,000-character record once
                    // filled chunks 0–2 and a later 12,000-character one filled 0–1, the end tag
                    // in chunk 1 stops reading before the old chunk 2.
                    bMoreData = !actualdata.EndsWith("</IntellassemblyDataRecord>");
                }
                else
                {
                    bMoreData = false;
                }

                ++cnt;
            } while (bMoreData);

            // No numbered chunk was found, so fall back to a single XRecord stored directly under
            // the base key path.
            if (sb.Length == 0)
            {
                xrecdata = GenericXRecordUtilities.GetXRecordData(IAssyDictKeypath(), GenericXRecordUtilities.GetDefaultLookupCollectionNameMethod(), double.NaN);
                if (xrecdata != null && xrecdata.Count() > 0 && (xrecdata.Last() as string).Length > 0)
                {
                    sb.Append(xrecdata.Last() as string);
                }
            }

            if (sb.Length > 0)
            {
                string Data = sb.ToString();

                if (Data != null)
                {
                    try
                    {
                        idr = Utilities.DeserializeIntellassemblyDataRecord(Data);
                    }
                    catch (System.Exception e)
                    {
                        if (PostDebugMessageCallback != null)
                        {
                            PostDebugMessageCallback(MethodInfo.GetCurrentMethod().Name + ": Exception: " + e.ToString());
                        }

                        idr = null;
                    }
                }
            }

            return idr;
        }

        /// <summary>
        /// Same as the parameterless overload, except that Global receives the callback.
        /// </summary>
        public static IntellassemblyDataRecord GetIntellassemblyDataRecord(PostDebugMessageCallbackDelegate PostDebugMessageCallback)
        {
            return Global.GetCachedIdr(Application.DocumentManager.MdiActiveDocument.Name, PostDebugMessageCallback);
        }

        // replaces the baseline records in the idr with the matching blr's from NewBlRecs when KeepNew is set,
        // and adds the blr's from NewBlRecs that have no match in the idr
        public static void MergeBaselineRecords(IEnumerable<BaselineRecord> NewBlRecs, bool KeepNew)
        {
            // Changes only the cached record object in memory. Nothing is written, so the caller
            // must call WriteIntellassemblyDataRecord to store the merge. With no cached record or
            // an empty NewBlRecs, nothing happens.
            if (NewBlRecs != null && NewBlRecs.Count<BaselineRecord>() > 0)
            {
                IntellassemblyDataRecord idr = GetIntellassemblyDataRecord();

                if (idr != null)
                {
                    BaselineRecord oldblRec;
                    foreach (BaselineRecord newblRec in NewBlRecs)
                    {
                        oldblRec = idr.GetBaselineRecord(newblRec.BaselineHandle);

                        // With KeepNew false, an existing record for the same handle wins and the
                        // new one is discarded. With KeepNew true, the old record is removed first
                        // so that one record per handle remains.
                        if ((oldblRec == null) || (KeepNew == true))
                        {
                            if(oldblRec != null)
                                idr.RemoveBaselineRecord(newblRec.BaselineHandle);
                            idr.AddBaselineRecord(newblRec);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Serializes value through SerializationUtilities into a memory stream and reads it back
        /// as text. With ReduceWhitespace, every run of three spaces becomes one, repeated until
        /// the length stops changing: a run of 7 spaces becomes 3 and then 1, a run of 4 becomes 2,
        /// and runs of 1 or 2 stay as they are.
        /// </summary>
        static string SerializeToString<T>(T value, bool ReduceWhitespace)
        {
            StringBuilder sb = new StringBuilder();

            try
            {
                MemoryStream ms = SerializationUtilities.SerializeToMemoryStream<T>(value);

                if (ms != null)
                {
                    StreamReader sr = new StreamReader((Stream)ms);
                    // Rewinds before reading so the whole stream is read, wherever the serializer
                    // left the position.
                    sr.BaseStream.Position = 0;
                    sb.Append(sr.ReadToEnd());
                }

                if (ReduceWhitespace)
                {
                    bool go = true;
                    do
                    {
                        int baselen = sb.Length;

                        sb.Replace("   ", " ");

                        // The loop ends on the first pass that replaced nothing, because only then
                        // does the length stay the same.
                        go = sb.Length != baselen;
                    } while (go);
                }

                return sb.ToString();
            }
            finally
            {
                // Runs after the return expression has been evaluated, so clearing the builder
                // does not affect the returned string.
                sb.Length = 0;
                sb = null;
            }
        }

        /// <summary>
        /// Stores the record in two places: first the Global cache for the active document, then
        /// the drawing as whitespace-reduced XML. The XML is split into chunks of at most 10,000
        /// characters under IAssyDictKeypath()/0, /1 and so on; a 25,000-character string goes out
        /// as chunks 0, 1 and 2 of 10,000, 10,000 and 5,000 characters. The do-while writes at
        /// least one chunk, so an empty string still produces an empty chunk 0.
        /// </summary>
        public static void WriteIntellassemblyDataRecord(IntellassemblyDataRecord value)
        {
            Global.AddCachedIdr(Application.DocumentManager.MdiActiveDocument.Name, value);

            string serialized = SerializeToString<IntellassemblyDataRecord>(value, true);

            int ChunkSize = 10000;
            int cnt = 0;
            do
            {
                // The last chunk takes whatever remains when fewer than ChunkSize characters are
                // left.
                int len = (ChunkSize < serialized.Length) ? ChunkSize : serialized.Length;
                string data2save = serialized.Substring(0, len);

                // Strips the written part; the loop ends when nothing remains.
                serialized = serialized.Substring(data2save.Length);

                GenericXRecordUtilities.SetXRecordData(IAssyDictKeypath() + "/" + cnt.ToString(), data2save, GenericXRecordUtilities.GetDefaultLookupCollectionNameMethod(), double.NaN);

                ++cnt;
            } while (serialized.Length > 0);
        }

        #endregion  // Data Record Get and Set Methods

        #region BaselineRecord Get and Set Methods
        /// <summary>
        /// Looks up the baseline record for the alignment's handle in the cached record, so a
        /// record must already be cached for the active document.
        /// </summary>
        public static BaselineRecord GetBaselineRecord(Acdb.ObjectId AlignId)
        {
            return GetIntellassemblyDataRecord().GetBaselineRecord(AlignId.Handle.Value);
        }

        /// <summary>
        /// Replaces any baseline records that have the same BaselineHandle with blRec, appending it
        /// at the end of the list, and writes the whole record immediately. A record that is new
        /// for its handle is simply added.
        /// </summary>
        public static void WriteBaselineRecord(BaselineRecord blRec)
        {
            IntellassemblyDataRecord idr = GetIntellassemblyDataRecord();

            IEnumerable<BaselineRecord> blRecs = idr.BaselineRecords;

            List<BaselineRecord> blRecList = (blRecs == null || blRecs.Count() == 0) ? new List<BaselineRecord>(): new List<BaselineRecord>(blRecs);

            // Deferred query over blRecList; RemoveAll below evaluates it for each element.
            IEnumerable<BaselineRecord> Targets = from blr in blRecList where blr.BaselineHandle == blRec.BaselineHandle select blr;
            if (Targets != null || Targets.Count() > 0)
            {
                blRecList.RemoveAll(blr => Targets.Contains(blr));
            }
            // Added after the removal so that exactly one entry with this handle remains.
            blRecList.Add(blRec);
            idr.BaselineRecords = blRecList.ToArray();

            WriteIntellassemblyDataRecord(idr);
        }
        #endregion // BaselineRecord Get and Set Methods

        #region Generic Get/Set GeometryRecord Methods
        /// <summary>
        /// Turns one drawing object into a geometry record on blRec. It opens the object and the
        /// baseline alignment in one transaction, drops any previous record for the object, runs
        /// the projector that matches the object's type, and stamps the result with source handle,
        /// name, style, ExtData, Code and frequency settings. It returns false when the baseline
        /// handle no longer resolves or an exception occurs; after an exception the previous record
        /// is restored. An unsupported type, or an object with no projecting point, still gets an
        /// empty record and returns true.
        /// </summary>
        public static bool ProjectToAlignment(Acdb.ObjectId Id, string Code, Dictionary<string, string> ExtData, double FrequencyOverride, double AngularFrequencyOverride,  double CriticalGeometryFilterDistance, BaselineRecord blRec)
        {
            bool retval = false;

            Acdb.TransactionManager tmgr = Acdb.HostApplicationServices.WorkingDatabase.TransactionManager;

            // Handles stored in the record are turned back into ObjectIds. A null id means the
            // alignment is no longer in the drawing, so no projection is tried.
            Acdb.ObjectId BaselineOid = IdUtilities.GetOidFromHandle(blRec.BaselineHandle);
            if (!BaselineOid.IsNull)
            {
                using (Acdb.Transaction tr = tmgr.StartTransaction())
                {
                    Acdb.DBObject dbo = null;
                    Acdb.DBObject alignDbo = null;
                    Alignment align = null;
                    GeometryRecord oldgeom = null;
                    try
                    {
                        dbo = tr.GetObject(Id, Acdb.OpenMode.ForRead);
                        // align stays null when the baseline object is not an Alignment.
                        // GetStationOnAlignment then catches the failure, and no station is
                        // produced.
                        alignDbo = tr.GetObject(BaselineOid, Acdb.OpenMode.ForRead);
                        align = alignDbo as Alignment;
                        if (dbo != null && alignDbo != null)
                        {
                            // Any earlier geometry record for this source object is dropped first.
                            // Re-projecting an object therefore replaces its stations instead of
                            // adding a second copy. If the projection throws, it is put back.
                            GeometryRecord lclgeom = (blRec.GetGeometryListSrc().Count > 0) ? blRec.GetGeometryRecord(Id.Handle.Value) : null;
                            if (lclgeom != null)
                            {
                                // remove the old record.  it will be replaced with a new one...
                                blRec.GetGeometryListSrc().Remove(lclgeom);
                                oldgeom = lclgeom;
                                lclgeom = null;
                            }

                            // Dispatches by runtime type. A type not listed here leaves lclgeom
                            // null and falls through to the empty record below.
                            if (dbo is Acdb.Polyline)
                            {
                                lclgeom = ProjectPolylineToAlignment(dbo as Autodesk.AutoCAD.DatabaseServices.Polyline, Code, FrequencyOverride, AngularFrequencyOverride, CriticalGeometryFilterDistance, tr, align);
                            }
                            else if (dbo is Acdb.Polyline2d)
                            {
                                lclgeom = ProjectPolyline2DToAlignment(dbo as Autodesk.AutoCAD.DatabaseServices.Polyline2d, Code, FrequencyOverride, AngularFrequencyOverride, CriticalGeometryFilterDistance, tr, align);
                            }
                            else if (dbo is Acdb.Polyline3d)
                            {
                                lclgeom = ProjectPolyline3DToAlignment(dbo as Autodesk.AutoCAD.DatabaseServices.Polyline3d, Code, FrequencyOverride, AngularFrequencyOverride, CriticalGeometryFilterDistance, tr, align);
                            }
                            else if (dbo is Acdb.Line)
                            {
                                lclgeom = ProjectLineToAlignment(dbo as Autodesk.AutoCAD.DatabaseServices.Line, Code, FrequencyOverride, AngularFrequencyOverride, CriticalGeometryFilterDistance, tr, align);
                            }
                            else if (dbo is Acdb.Arc)
                            {
                                lclgeom = ProjectArcToAlignment(dbo as Autodesk.AutoCAD.DatabaseServices.Arc, Code, FrequencyOverride, AngularFrequencyOverride, CriticalGeometryFilterDistance, tr, align);
                            }
                            else if (dbo is Acdb.Spline)
                            {
                                lclgeom = ProjectSplineToAlignment(dbo as Autodesk.AutoCAD.DatabaseServices.Spline, Code, FrequencyOverride, AngularFrequencyOverride, CriticalGeometryFilterDistance, tr, align);
                            }
                            else if (dbo is Alignment)
                            {
                                lclgeom = ProjectAlignmentToAlignment(dbo as Alignment, Code, FrequencyOverride, AngularFrequencyOverride, CriticalGeometryFilterDistance, tr, align);
                            }
                            else if (dbo is Autodesk.Civil.DatabaseServices.FeatureLine)
                            {
                                lclgeom = ProjectFeatureLineToAlignment(dbo as Autodesk.Civil.DatabaseServices.FeatureLine, Code, FrequencyOverride, AngularFrequencyOverride, CriticalGeometryFilterDistance, tr, align);
                            }
                            else if (dbo is Autodesk.Civil.DatabaseServices.SurveyFigure)
                            {
                                lclgeom = ProjectFigureToAlignment(dbo as Autodesk.Civil.DatabaseServices.SurveyFigure, Code, FrequencyOverride, AngularFrequencyOverride, CriticalGeometryFilterDistance, tr, align);
                            }
                            else if (dbo is Acdb.Ellipse)
                            {
                                lclgeom = ProjectEllipseToAlignment(dbo as Autodesk.AutoCAD.DatabaseServices.Ellipse, Code, FrequencyOverride, AngularFrequencyOverride, CriticalGeometryFilterDistance, tr, align);
                            }
                            else
                            {
                                lclgeom = null;
                            }

                            // Placeholder record for an unsupported type, such as a Circle, or for
                            // an object whose points never projected. It has no stations but still
                            // marks the object as belonging to this baseline, and the method still
                            // returns true.
                            if (lclgeom == null)
                            {
                                lclgeom = new GeometryRecord();
                                lclgeom.SrcObjectHandle = dbo.ObjectId.Handle.Value;
                                lclgeom.SrcObjectType = dbo.GetType().ToString();
                                lclgeom.SrcObjLayer = (dbo as Autodesk.AutoCAD.DatabaseServices.Entity).Layer;
                                lclgeom.IsOffsetTargetCompatible = true;
                            }

                            if (lclgeom != null)
                            {
                                // A spline, alignment, feature line or survey figure is projected through a
                                // polyline made for it: the record keeps the source object's handle.
                                lclgeom.SrcObjectHandle = dbo.ObjectId.Handle.Value;
                                // Only Civil 3D entities have a Name and style name; plain AutoCAD
                                // entities get empty strings.
                                Autodesk.Civil.DatabaseServices.Entity civdbo = dbo as Autodesk.Civil.DatabaseServices.Entity;
                                if (civdbo != null)
                                {
                                    lclgeom.SrcObjName = civdbo.Name;
                                    lclgeom.SrcObjStyle = civdbo.StyleName;
                                }
                                else
                                {
                                    lclgeom.SrcObjName = string.Empty;
                                    lclgeom.SrcObjStyle = string.Empty;
                                }

                                // Each ExtData key/value pair is appended to the record's data
                                // list in the dictionary's enumeration order.
                                if (ExtData != null && ExtData.Count > 0)
                                {
                                    foreach (string key in ExtData.Keys)
                                    {
                                        lclgeom.GetRecordDataSrc().Add(new NameStringValuePair(key, ExtData[key]));
                                    }
                                }

                                // Set after projection, so the record keeps the values that
                                // produced its tessellated stations.
                                lclgeom.Code = Code;
                                lclgeom.FrequencyOverride = FrequencyOverride;
                                lclgeom.AngularFrequencyOverride = AngularFrequencyOverride;
                                lclgeom.CriticalGeometryFilterDistance = CriticalGeometryFilterDistance;

                                blRec.GetGeometryListSrc().Add(lclgeom);

                                retval = true;
                            }
                        }
                    }
                    catch (System.Exception)
                    {
                        // Restores the record removed at the start, so a failed re-projection
                        // leaves the object's earlier stations in place; retval stays false.
                        if (oldgeom != null) blRec.GetGeometryListSrc().Add(oldgeom);
                    }
                    finally
                    {
                        // Commit runs on every path, including after an exception. Besides ending
                        // the read-only opens, it keeps the erase of the temporary polyline made
                        // for alignment sources.
                        tr.Commit();

                        if (dbo != null) { dbo.Dispose(); dbo = null; }
                        if (alignDbo != null) { alignDbo.Dispose(); alignDbo = null; }
                        align = null;
                    }
                }
            }

            return retval;
        }

        /// <summary>
        /// Walks the lightweight polyline's vertices in order. Each vertex that projects onto
        /// BlAlign and lies more than CriticalGeometryFilterDistance from the last recorded station
        /// adds a Line or Arc station carrying its bulge and Z. When the segment frequency is
        /// positive, it also adds tessellated stations along the segment to the next vertex.
        /// Returns null when no vertex qualifies.
        /// </summary>
        private static GeometryRecord ProjectPolylineToAlignment(Autodesk.AutoCAD.DatabaseServices.Polyline pline, string Code, double FrequencyOverride, double AngularFrequencyOverride, double CriticalGeometryFilterDistance, Autodesk.AutoCAD.DatabaseServices.Transaction OpenTr, Autodesk.Civil.DatabaseServices.Alignment BlAlign)
        {
            GeometryRecord retval = null;

            int cnt = pline.NumberOfVertices;
            for (int i1 = 0; i1 < cnt; ++i1)
            {
                double Station = double.NaN, Offset = double.NaN;
                Acgm.Point3d p3d = pline.GetPoint3dAt(i1);

                // Compared only with the last station added, which may be a tessellated one. With
                // a filter of 0.5 and a last station of 100.0, a vertex at 100.3 is skipped, and
                // so is the tessellation of the segment that starts at it. With a filter of 0,
                // only an exactly repeated station is skipped.
                if (GetStationOnAlignment(p3d, BlAlign, out Station, out Offset)
                    && (retval == null || retval.CriticalStations.Count() == 0 || Math.Abs(Station - retval.CriticalStations.Last().Station) > CriticalGeometryFilterDistance)) // suppress critical stations that are too close together...
                {
                    double bulge = pline.GetBulgeAt(i1);

                    if (retval == null) retval = new GeometryRecord();

                    double SegmentOverrideFreq = FrequencyOverride;
                    // For an arc segment, the step becomes AngularFrequencyOverride times the arc
                    // length per degree. Radius 10 and a sweep of π/2 give 15.708 over 90 degrees,
                    // or 0.1745 per degree; an AngularFrequencyOverride of 5 then gives a step of
                    // about 0.873 along the curve.
                    if (bulge != 0.0)
                    {
                        Acgm.CircularArc2d ca = pline.GetArcSegment2dAt(i1);
                        double angle = ca.EndAngle - ca.StartAngle;
                        if (angle != 0.0)
                        {
                            // Radius times sweep, which is the arc length despite the variable
                            // name.
                            double radius = Math.Abs(ca.Radius * angle);
                            double len = radius / (180.0 * angle / Math.PI);

                            SegmentOverrideFreq = AngularFrequencyOverride * len;
                        }
                    }

                    CriticalStationData csd1 = new CriticalStationData(Station, Offset, p3d.Z, bulge, TypeCodeEnum.Polyline, bulge == 0.0 ? SubTypeCodeEnum.Line : SubTypeCodeEnum.Arc, SegmentOverrideFreq);

                    retval.AddStation(csd1);

                    // Tessellates only toward the next vertex, so the last vertex adds none; the
                    // closing segment of a closed polyline is not tessellated here.
                    if (SegmentOverrideFreq > 0.0 && i1 < cnt - 1)
                    {
                        double dist1 = pline.GetDistAtPoint(p3d);
                        Acgm.Point3d nextp3d = pline.GetPoint3dAt(i1 + 1);
                        double dist2 = pline.GetDistAtPoint(nextp3d);


                        // dist1 and dist2 are distances along the whole polyline, so TessCurve
                        // samples between this vertex and the next on its fixed grid.
                        foreach (Acgm.Point3d p3d1 in TessCurve(pline, dist1, SegmentOverrideFreq, dist2 - dist1))
                        {
                            if (GetStationOnAlignment(p3d1, BlAlign, out Station, out Offset))
                            {
                                CriticalStationData csd2 = new CriticalStationData(Station, Offset, p3d1.Z, bulge, TypeCodeEnum.Polyline, SubTypeCodeEnum.TessCrv, SegmentOverrideFreq);
                                retval.AddStation(csd2);
                            }
                        }
                    }
                }
            }

            // Source fields are filled only when some station was recorded; ProjectToAlignment
            // overwrites SrcObjectHandle in any case.
            if (retval != null)
            {
                retval.SrcObjectHandle = pline.ObjectId.Handle.Value;
                retval.SrcObjectType = pline.GetType().ToString();
                retval.SrcObjLayer = pline.Layer;
                retval.SrcObjStyle = string.Empty;
                retval.SrcObjName = string.Empty;
                retval.IsOffsetTargetCompatible = true;
            }

            pline = null;
            return retval;
        }

        /// <summary>
        /// Applies the same scheme as ProjectPolylineToAlignment to an old-style 2D polyline, whose
        /// vertices are separate Vertex2d objects opened through OpenTr. Straight segments use
        /// FrequencyOverride. A bulged segment's frequency comes from the turning angle between the
        /// tangents at its two ends.
        /// </summary>
        private static GeometryRecord ProjectPolyline2DToAlignment(Autodesk.AutoCAD.DatabaseServices.Polyline2d pline, string Code, double FrequencyOverride, double AngularFrequencyOverride, double CriticalGeometryFilterDistance, Autodesk.AutoCAD.DatabaseServices.Transaction OpenTr, Autodesk.Civil.DatabaseServices.Alignment BlAlign)
        {
            GeometryRecord retval = null;

            List<ObjectId> oidslst = new List<ObjectId>();
            // Enumerating the polyline yields its vertex ids; they are collected once so the next
            // vertex can be reached by index.
            foreach (ObjectId oid in pline)
            {
                oidslst.Add(oid);
            }

            // Vertex i1+1 is read only to find where the segment ends.
            for(int i1=0; i1<oidslst.Count; ++i1)
            {
                double Station = double.NaN, Offset = double.NaN;

                Acdb.Vertex2d v2d = OpenTr.GetObject(oidslst.ElementAt(i1), Acdb.OpenMode.ForRead) as Acdb.Vertex2d;
                // Z comes from the polyline's Elevation, since a 2D polyline has a single
                // elevation for all its vertices.
                Acgm.Point3d p3d = new Acgm.Point3d(v2d.Position.X, v2d.Position.Y, pline.Elevation);
                double bulge = v2d.Bulge;
                // Each vertex object is disposed as soon as its data is copied.
                v2d.Dispose();
                v2d = null;

                if(GetStationOnAlignment(p3d, BlAlign, out Station, out Offset)
                    && (retval == null || retval.CriticalStations.Count() == 0 || Math.Abs(Station - retval.CriticalStations.Last().Station) > CriticalGeometryFilterDistance)) // suppress critical stations that are too close together...
                {
                    if (retval == null) retval = new GeometryRecord();

                    // Bulged vertices start with a frequency of 0. Their arc is tessellated when an
                    // angular frequency is given, and the block below then works out their
                    // frequency from it.
                    CriticalStationData csd1 = new CriticalStationData(Station, Offset, p3d.Z, bulge, TypeCodeEnum.Polyline2D, bulge == 0.0 ? SubTypeCodeEnum.Line : SubTypeCodeEnum.Arc, bulge == 0.0 ? FrequencyOverride : 0.0);

                    retval.AddStation(csd1);

                    // Bulged vertices enter this block when AngularFrequencyOverride is positive,
                    // straight ones when FrequencyOverride is; the last vertex never does.
                    if ((bulge == 0.0 ? csd1.SegmentFrequencyOverride : AngularFrequencyOverride) > 0.0 && i1 < oidslst.Count - 1)
                    {
                        double dist1 = pline.GetDistAtPoint(p3d);

                        v2d = OpenTr.GetObject(oidslst.ElementAt(i1 + 1), Acdb.OpenMode.ForRead) as Acdb.Vertex2d;
                        Acgm.Point3d nextp3d = new Point3d(v2d.Position.X, v2d.Position.Y, pline.Elevation);
                        v2d.Dispose();
                        v2d = null;

                        double dist2 = pline.GetDistAtPoint(nextp3d);

                        double SegmentOverrideFreq = FrequencyOverride;
                        if (bulge != 0.0)
                        {
                            Acgm.Vector3d vector1 = pline.GetFirstDerivative(p3d);
                            Acgm.Vector3d vector2 = pline.GetFirstDerivative(nextp3d);
                            // Measured the way the arc turns (counter-clockwise for a positive
                            // bulge), so an arc over a half circle gets its whole sweep.
                            double angle = vector1.GetAngleTo(vector2, bulge > 0.0 ? Acgm.Vector3d.ZAxis : -Acgm.Vector3d.ZAxis);

                            if (angle != 0.0)
                            {
                                // Segment length per degree of turn: a segment of length 15.708
                                // turning 90 degrees gives 0.1745, and with
                                // AngularFrequencyOverride 5 the step is about 0.873. The derived
                                // value is also stored on the vertex's station entry. When the
                                // angle is zero, FrequencyOverride is used instead.
                                double len = Math.Abs((dist2 - dist1) / (180.0 * angle / Math.PI));

                                SegmentOverrideFreq = AngularFrequencyOverride * len;
                                csd1.SegmentFrequencyOverride = SegmentOverrideFreq;
                            }
                        }

                        foreach (Acgm.Point3d p3d1 in TessCurve(pline, dist1, SegmentOverrideFreq, dist2 - dist1))
                        {
                            if (GetStationOnAlignment(p3d1, BlAlign, out Station, out Offset))
                            {
                                CriticalStationData csd2 = new CriticalStationData(Station, Offset, p3d1.Z, bulge, TypeCodeEnum.Polyline2D, SubTypeCodeEnum.TessCrv, SegmentOverrideFreq);
                                retval.AddStation(csd2);
                            }
                        }
                    }
                }
            }


            if (retval != null)
            {
                retval.SrcObjectHandle = pline.ObjectId.Handle.Value;
                retval.SrcObjectType = pline.GetType().ToString();
                retval.SrcObjLayer = pline.Layer;
                retval.SrcObjStyle = string.Empty;
                retval.SrcObjName = string.Empty;
                retval.IsOffsetTargetCompatible = true;
            }

            pline = null;
            return retval;
        }

        /// <summary>
        /// 3D polyline vertices are read as PolylineVertex3d with their own Z. A 3D polyline has no
        /// bulge, so bulge stays 0 and every vertex is recorded as a Line station with
        /// FrequencyOverride. Tessellation between vertices follows the same rules as in the other
        /// polyline projectors.
        /// </summary>
        private static GeometryRecord ProjectPolyline3DToAlignment(Autodesk.AutoCAD.DatabaseServices.Polyline3d pline, string Code, double FrequencyOverride, double AngularFrequencyOverride, double CriticalGeometryFilterDistance, Autodesk.AutoCAD.DatabaseServices.Transaction OpenTr, Autodesk.Civil.DatabaseServices.Alignment BlAlign)
        {
            GeometryRecord retval = null;

            List<ObjectId> oidslst = new List<ObjectId>();
            foreach (ObjectId oid in pline)
            {
                oidslst.Add(oid);
            }

            for (int i1 = 0; i1 < oidslst.Count; ++i1)
            {
                double Station = double.NaN, Offset = double.NaN;

                Acdb.PolylineVertex3d v3d = OpenTr.GetObject(oidslst.ElementAt(i1), Acdb.OpenMode.ForRead) as Acdb.PolylineVertex3d;
                Acgm.Point3d p3d = new Acgm.Point3d(v3d.Position.X, v3d.Position.Y, v3d.Position.Z);
                v3d.Dispose();
                v3d = null;

                if(GetStationOnAlignment(p3d, BlAlign, out Station, out Offset)
                    && (retval == null || retval.CriticalStations.Count() == 0 || Math.Abs(Station - retval.CriticalStations.Last().Station) > CriticalGeometryFilterDistance)) // suppress critical stations that are too close together...
                {
                    double bulge = 0.0;

                    if (retval == null) retval = new GeometryRecord();

                    CriticalStationData csd1 = new CriticalStationData(Station, Offset, p3d.Z, bulge, TypeCodeEnum.Polyline3D, bulge == 0.0 ? SubTypeCodeEnum.Line : SubTypeCodeEnum.Arc, bulge == 0.0 ? FrequencyOverride : 0.0);

                    retval.AddStation(csd1);

                    if (csd1.SegmentFrequencyOverride > 0.0 && i1 < oidslst.Count - 1)
                    {
                        double dist1 = pline.GetDistAtPoint(p3d);

                        v3d = OpenTr.GetObject(oidslst.ElementAt(i1 + 1), Acdb.OpenMode.ForRead) as Acdb.PolylineVertex3d;
                        Acgm.Point3d nextp3d = new Point3d(v3d.Position.X, v3d.Position.Y, v3d.Position.Z);
                        v3d.Dispose();
                        v3d = null;

                        double dist2 = pline.GetDistAtPoint(nextp3d);

                        double SegmentOverrideFreq = FrequencyOverride;
                        if (bulge != 0.0)
                        {
                            Acgm.Vector3d vector1 = pline.GetFirstDerivative(p3d);
                            Acgm.Vector3d vector2 = pline.GetFirstDerivative(nextp3d);
                            double angle = vector1.GetAngleTo(vector2);

                            if (angle != 0.0)
                            {
                                double len = Math.Abs((dist2 - dist1) / (180.0 * angle / Math.PI));

                                SegmentOverrideFreq = AngularFrequencyOverride * len;
                                csd1.SegmentFrequencyOverride = SegmentOverrideFreq;
                            }
                        }

                        foreach (Acgm.Point3d p3d1 in TessCurve(pline, dist1, SegmentOverrideFreq, dist2 - dist1))
                        {
                            if (GetStationOnAlignment(p3d1, BlAlign, out Station, out Offset))
                            {
                                CriticalStationData csd2 = new CriticalStationData(Station, Offset, p3d1.Z, bulge, TypeCodeEnum.Polyline3D, SubTypeCodeEnum.TessCrv, SegmentOverrideFreq);
                                retval.AddStation(csd2);
                            }
                        }
                    }
                }
            }

            if (retval != null)
            {
                retval.SrcObjectHandle = pline.ObjectId.Handle.Value;
                retval.SrcObjectType = pline.GetType().ToString();
                retval.SrcObjLayer = pline.Layer;
                retval.SrcObjStyle = string.Empty;
                retval.SrcObjName = string.Empty;
                retval.IsOffsetTargetCompatible = true;
            }

            pline = null;
            return retval;
        }

        /// <summary>
        /// A line gives a start station, tessellated stations along its length when
        /// FrequencyOverride is positive, and an end station, each added only if it projects. No
        /// CriticalGeometryFilterDistance check is made here. Returns null when none of these
        /// points projects.
        /// </summary>
        private static GeometryRecord ProjectLineToAlignment(Autodesk.AutoCAD.DatabaseServices.Line line, string Code, double FrequencyOverride, double AngularFrequencyOverride, double CriticalGeometryFilterDistance, Autodesk.AutoCAD.DatabaseServices.Transaction OpenTr, Autodesk.Civil.DatabaseServices.Alignment BlAlign)
        {
            GeometryRecord retval = null;

            double Station = double.NaN, Offset = double.NaN;

            Acgm.Point3d p3d = line.StartPoint;
            double bulge = 0.0;

            double SegmentOverrideFreq = FrequencyOverride;

            if (GetStationOnAlignment(p3d, BlAlign, out Station, out Offset))
            {
                if (retval == null) retval = new GeometryRecord();

                CriticalStationData csd = new CriticalStationData(Station, Offset, p3d.Z, bulge, TypeCodeEnum.Line, SubTypeCodeEnum.Line, SegmentOverrideFreq);

                retval.AddStation(csd);

            }

            // Tessellation runs even when the start point did not project, so points farther along
            // can still be recorded.
            if (SegmentOverrideFreq > 0.0)
            {
                // For a line, GetDistAtPoint at the start point is 0, so tessellated points fall
                // at whole multiples of the frequency from the start.
                double dist1 = line.GetDistAtPoint(p3d);
                Acgm.Point3d endp3d = line.EndPoint;
                double dist2 = line.GetDistAtPoint(endp3d);

                foreach (Acgm.Point3d p3d1 in TessCurve(line, dist1, SegmentOverrideFreq, dist2 - dist1))
                {
                    if (GetStationOnAlignment(p3d1, BlAlign, out Station, out Offset))
                    {
                        if (retval == null) retval = new GeometryRecord();

                        CriticalStationData csd = new CriticalStationData(Station, Offset, p3d1.Z, bulge, TypeCodeEnum.Line, SubTypeCodeEnum.TessCrv, SegmentOverrideFreq);
                        retval.AddStation(csd);
                    }
                }
            }

            p3d = line.EndPoint;
            if (GetStationOnAlignment(p3d, BlAlign, out Station, out Offset))
            {
                if (retval == null) retval = new GeometryRecord();

                CriticalStationData csd = new CriticalStationData(Station, Offset, p3d.Z, bulge, TypeCodeEnum.Line, SubTypeCodeEnum.Line, FrequencyOverride);

                retval.AddStation(csd);
            }

            if (retval != null)
            {
                retval.SrcObjectHandle = line.ObjectId.Handle.Value;
                retval.SrcObjectType = line.GetType().ToString();
                retval.SrcObjLayer = line.Layer;
                retval.SrcObjStyle = string.Empty;
                retval.SrcObjName = string.Empty;
                retval.IsOffsetTargetCompatible = true;
            }

            line = null;
            return retval;
        }

        /// <summary>
        /// Follows the same start, tessellation and end pattern as ProjectLineToAlignment for an
        /// arc. The step is derived from AngularFrequencyOverride, and all stations are typed Arc.
        /// </summary>
        private static GeometryRecord ProjectArcToAlignment(Autodesk.AutoCAD.DatabaseServices.Arc arc, string Code, double FrequencyOverride, double AngularFrequencyOverride, double CriticalGeometryFilterDistance, Autodesk.AutoCAD.DatabaseServices.Transaction OpenTr, Autodesk.Civil.DatabaseServices.Alignment BlAlign)
        {
            GeometryRecord retval = null;

            double Station = double.NaN, Offset = double.NaN;

            Acgm.Point3d p3d = arc.StartPoint;
            // Bulge of the whole arc, the tangent of a quarter of its sweep: a 90-degree arc gives
            // tan(22.5°) ≈ 0.414.
            double bulge = Math.Tan(arc.TotalAngle / 4.0);

            double SegmentOverrideFreq = FrequencyOverride;

            if (GetStationOnAlignment(p3d, BlAlign, out Station, out Offset))
            {
                // The step is derived only when the start point projects; otherwise tessellation
                // uses FrequencyOverride unchanged.
                if (bulge != 0.0)
                {
                    // Arc length per degree of sweep: radius 10 and a 90-degree sweep give 15.708
                    // / 90 = 0.1745, so an AngularFrequencyOverride of 5 spaces the points about
                    // 0.873 apart.
                    double len = arc.Length / (180.0 * arc.TotalAngle / Math.PI);

                    SegmentOverrideFreq = AngularFrequencyOverride * len;
                }

                if (retval == null) retval = new GeometryRecord();

                CriticalStationData csd = new CriticalStationData(Station, Offset, p3d.Z, bulge, TypeCodeEnum.Arc, SubTypeCodeEnum.Arc, SegmentOverrideFreq);
                retval.AddStation(csd);
            }

            if (SegmentOverrideFreq > 0.0)
            {
                double dist1 = arc.GetDistAtPoint(p3d);
                Acgm.Point3d endp3d = arc.EndPoint;
                double dist2 = arc.GetDistAtPoint(endp3d);

                foreach (Acgm.Point3d p3d1 in TessCurve(arc, dist1, SegmentOverrideFreq, dist2 - dist1))
                {
                    if (GetStationOnAlignment(p3d1, BlAlign, out Station, out Offset))
                    {
                        if (retval == null) retval = new GeometryRecord();

                        CriticalStationData csd = new CriticalStationData(Station, Offset, p3d1.Z, bulge, TypeCodeEnum.Arc, SubTypeCodeEnum.TessCrv, SegmentOverrideFreq);
                        retval.AddStation(csd);
                    }
                }
            }

            p3d = arc.EndPoint;
            if (GetStationOnAlignment(p3d, BlAlign, out Station, out Offset))
            {
                if (retval == null) retval = new GeometryRecord();

                CriticalStationData csd = new CriticalStationData(Station, Offset, p3d.Z, bulge, TypeCodeEnum.Arc, SubTypeCodeEnum.Arc, SegmentOverrideFreq);

                retval.AddStation(csd);
            }

            if (retval != null)
            {
                retval.SrcObjectHandle = arc.ObjectId.Handle.Value;
                retval.SrcObjectType = arc.GetType().ToString();
                retval.SrcObjLayer = arc.Layer;
                retval.SrcObjStyle = string.Empty;
                retval.SrcObjName = string.Empty;
                retval.IsOffsetTargetCompatible = true;
            }

            arc = null;
            return retval;
        }

        /// <summary>
        /// Distance between the curve's start and end points as measured by GetDistAtPoint, taken
        /// as an absolute value.
        /// </summary>
        private static double GetCurveLength(Acdb.Curve crv)
        {
            return Math.Abs(crv.GetDistAtPoint(crv.EndPoint) - crv.GetDistAtPoint(crv.StartPoint));
        }

        /// <summary>
        /// An ellipse or elliptical arc is handled like an arc, with a start station, tessellation
        /// and an end station. The step is the curve length per degree of the span between
        /// StartAngle and EndAngle, times AngularFrequencyOverride, and it is derived only when the
        /// start point projects.
        /// </summary>
        private static GeometryRecord ProjectEllipseToAlignment(Autodesk.AutoCAD.DatabaseServices.Ellipse ellipse, string Code, double FrequencyOverride, double AngularFrequencyOverride, double CriticalGeometryFilterDistance, Autodesk.AutoCAD.DatabaseServices.Transaction OpenTr, Autodesk.Civil.DatabaseServices.Alignment BlAlign)
        {
            GeometryRecord retval = null;

            double Station = double.NaN, Offset = double.NaN;

            Acgm.Point3d p3d = ellipse.StartPoint; 
            double bulge = 0.0;

            double SegmentOverrideFreq = FrequencyOverride;

            if (GetStationOnAlignment(p3d, BlAlign, out Station, out Offset))
            {
                // Absolute value is taken below, so the order of StartAngle and EndAngle does not
                // change the step.
                double deltaang = (ellipse.StartAngle - ellipse.EndAngle);
                if (deltaang != 0.0)
                {
                    double len = GetCurveLength(ellipse) / (180.0 * Math.Abs(deltaang) / Math.PI);

                    SegmentOverrideFreq = AngularFrequencyOverride * len;
                }

                if (retval == null) retval = new GeometryRecord();

                CriticalStationData csd = new CriticalStationData(Station, Offset, p3d.Z, bulge, TypeCodeEnum.Ellipse, SubTypeCodeEnum.Ellipse, SegmentOverrideFreq);
                retval.AddStation(csd);
            }

            if (SegmentOverrideFreq > 0.0)
            {
                double dist1 = ellipse.GetDistAtPoint(p3d);
                Acgm.Point3d endp3d = ellipse.EndPoint;
                double dist2 = ellipse.GetDistAtPoint(endp3d);

                foreach (Acgm.Point3d p3d1 in TessCurve(ellipse, dist1, SegmentOverrideFreq, dist2 - dist1))
                {
                    if (GetStationOnAlignment(p3d1, BlAlign, out Station, out Offset))
                    {
                        if (retval == null) retval = new GeometryRecord();

                        CriticalStationData csd = new CriticalStationData(Station, Offset, p3d1.Z, bulge, TypeCodeEnum.Ellipse, SubTypeCodeEnum.TessCrv, SegmentOverrideFreq);
                        retval.AddStation(csd);
                    }
                }
            }

            p3d = ellipse.EndPoint; 
            if (GetStationOnAlignment(p3d, BlAlign, out Station, out Offset))
            {
                if (retval == null) retval = new GeometryRecord();

                CriticalStationData csd = new CriticalStationData(Station, Offset, p3d.Z, bulge, TypeCodeEnum.Ellipse, SubTypeCodeEnum.Ellipse, SegmentOverrideFreq);

                retval.AddStation(csd);
            }

            if (retval != null)
            {
                retval.SrcObjectHandle = ellipse.ObjectId.Handle.Value;
                retval.SrcObjectType = ellipse.GetType().ToString();
                retval.SrcObjLayer = ellipse.Layer;
                retval.SrcObjStyle = string.Empty;
                retval.SrcObjName = string.Empty;
                retval.IsOffsetTargetCompatible = true;
            }

            ellipse = null;
            return retval;
        }


        /// <summary>
        /// Converts the spline with ToPolyline and projects the result through the projector for
        /// whichever polyline type comes back; any other curve type yields null. The record's
        /// source fields describe the converted curve until ProjectToAlignment replaces the handle.
        /// </summary>
        private static GeometryRecord ProjectSplineToAlignment(Autodesk.AutoCAD.DatabaseServices.Spline spline, string Code, double FrequencyOverride, double AngularFrequencyOverride, double CriticalGeometryFilterDistance, Autodesk.AutoCAD.DatabaseServices.Transaction OpenTr, Autodesk.Civil.DatabaseServices.Alignment BlAlign)
        {
            GeometryRecord retval = null;

            Acdb.Curve crv = spline.ToPolyline();

            if (crv is Autodesk.AutoCAD.DatabaseServices.Polyline)
            {
                retval = ProjectPolylineToAlignment(crv as Autodesk.AutoCAD.DatabaseServices.Polyline, Code, FrequencyOverride, AngularFrequencyOverride, CriticalGeometryFilterDistance, OpenTr, BlAlign);
            }
            else if (crv is Autodesk.AutoCAD.DatabaseServices.Polyline2d)
            {
                retval = ProjectPolyline2DToAlignment(crv as Autodesk.AutoCAD.DatabaseServices.Polyline2d, Code, FrequencyOverride, AngularFrequencyOverride, CriticalGeometryFilterDistance, OpenTr, BlAlign);
            }
            else if (crv is Autodesk.AutoCAD.DatabaseServices.Polyline3d)
            {
                retval = ProjectPolyline3DToAlignment(crv as Autodesk.AutoCAD.DatabaseServices.Polyline3d, Code, FrequencyOverride, AngularFrequencyOverride, CriticalGeometryFilterDistance, OpenTr, BlAlign);
            }

            crv = null;
            spline = null;

            return retval;
        }

        private static GeometryRecord ProjectAlignmentToAlignment(Alignment align, string Code, double FrequencyOverride, double AngularFrequencyOverride, double CriticalGeometryFilterDistance, Autodesk.AutoCAD.DatabaseServices.Transaction OpenTr, Autodesk.Civil.DatabaseServices.Alignment BlAlign)
        {
            GeometryRecord retval = null;

            // The alignment's polyline is projected the same way a drawn polyline is. GetPolyline adds
            // it to the drawing, so it is erased once projected.
            ObjectId oid = align.GetPolyline();
            Autodesk.AutoCAD.DatabaseServices.Polyline crv = null;

            try
            {
                // Opened for write because Erase needs it; the polyline is erased only if
                // projection returns normally.
                crv = (Autodesk.AutoCAD.DatabaseServices.Polyline)OpenTr.GetObject(oid, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite);
                retval = ProjectPolylineToAlignment(crv, Code, FrequencyOverride, AngularFrequencyOverride, CriticalGeometryFilterDistance, OpenTr, BlAlign);
                crv.Erase();
                crv = null;
            }
            finally
            {
                crv = null;
            }

            return retval;
        }

        /// <summary>
        /// Projects the feature line through its Spline property, so it follows the spline route
        /// and ends as a polyline projection.
        /// </summary>
        private static GeometryRecord ProjectFeatureLineToAlignment(FeatureLine featureline, string Code, double FrequencyOverride, double AngularFrequencyOverride, double CriticalGeometryFilterDistance, Autodesk.AutoCAD.DatabaseServices.Transaction OpenTr, Autodesk.Civil.DatabaseServices.Alignment BlAlign)
        {
            return ProjectSplineToAlignment(featureline.Spline, Code, FrequencyOverride, AngularFrequencyOverride, CriticalGeometryFilterDistance, OpenTr, BlAlign);
        }

        private static GeometryRecord ProjectFigureToAlignment(Autodesk.Civil.DatabaseServices.SurveyFigure figure, string Code, double FrequencyOverride, double AngularFrequencyOverride, double CriticalGeometryFilterDistance, Autodesk.AutoCAD.DatabaseServices.Transaction OpenTr, Autodesk.Civil.DatabaseServices.Alignment BlAlign)
        {
            // A SurveyFigure is passed where a FeatureLine is expected, so figures are projected
            // exactly like feature lines.
            return ProjectFeatureLineToAlignment(figure, Code, FrequencyOverride, AngularFrequencyOverride, CriticalGeometryFilterDistance, OpenTr, BlAlign);
        }

        /// <summary>
        /// Returns points on crvObj at distances that are whole multiples of Interval, measured
        /// from the curve's start, lying strictly after startStation and strictly before
        /// startStation + MaxDist. A NaN startStation means the curve start, and a NaN or infinite
        /// MaxDist means up to the curve end. Interval must be positive.
        /// </summary>
        public static IEnumerable<Acgm.Point3d> TessCurve(Acdb.Curve crvObj, double startStation, double Interval, double MaxDist)
        {
            List<Acgm.Point3d> retval = new List<Autodesk.AutoCAD.Geometry.Point3d>();

            if (double.IsNaN(startStation))
            {
                startStation = crvObj.GetDistAtPoint(crvObj.StartPoint);
            }

            if (double.IsNaN(MaxDist) || double.IsInfinity(MaxDist))
            {
                MaxDist = crvObj.GetDistAtPoint(crvObj.EndPoint) - startStation;
            }

            // First multiple past startStation: with startStation 12.5 and Interval 5, counter = 2
            // + 1 = 3, so the first point is at 15. With MaxDist 10 the points are 15 and 20,
            // since 25 lies past 22.5. A startStation of exactly 10 also gives 15 first, so the
            // start itself is never repeated.
            double counter = (int)(startStation / Interval) + 1.0;
            double CurrSta = counter * Interval;
            // No point is produced when MaxDist is zero or smaller than the distance to the first
            // multiple, so no point lies past startStation + MaxDist.
            while (CurrSta < startStation + MaxDist)
            {
                Acgm.Point3d newp3d = crvObj.GetPointAtDist(CurrSta);
                retval.Add(newp3d);

                CurrSta = ++counter * Interval;
            }

            return retval;
        }

        /// <summary>
        /// Wraps Alignment.StationOffset, returning station and offset through the out parameters.
        /// The result is true only when a station was obtained. Any exception from StationOffset,
        /// including one from a null alignment, gives NaN for both values and false.
        /// </summary>
        private static bool GetStationOnAlignment(Acgm.Point3d pt, Alignment align, out double station, out double offset)
        {
            station = double.NaN;
            offset = double.NaN;


            try
            {
                align.StationOffset(pt.X, pt.Y, ref station, ref offset);
            }
            catch (System.Exception)
            {
                station = double.NaN;
                offset = double.NaN;
            }

            return (!double.IsNaN(station));
        }

        /// <summary>
        /// Finds where the target curve crosses the line perpendicular to the baseline alignment at
        /// CurrentStation. Each crossing becomes a station entry holding CurrentStation, the
        /// crossing's signed offset from the alignment and the target curve's Z there. Returns
        /// null, not an empty list, when there are no crossings, the baseline is not an Alignment,
        /// or anything throws.
        /// </summary>
        public static IEnumerable<CriticalStationData> IntersectOffsetTargetAtStation(double CurrentStation, long TargetHandle, long BaselineHandle)
        {
            List<CriticalStationData> retval = null;

            Acdb.TransactionManager tmgr = Acdb.HostApplicationServices.WorkingDatabase.TransactionManager;
            using (Acdb.Transaction tr = tmgr.StartTransaction())
            {
                Acdb.DBObject BaseDbo = tr.GetObject(IdUtilities.GetOidFromHandle(BaselineHandle), Acdb.OpenMode.ForRead);
                Acdb.DBObject TargetDbo = tr.GetObject(IdUtilities.GetOidFromHandle(TargetHandle), Acdb.OpenMode.ForRead);
                Alignment align = BaseDbo as Alignment;

                try
                {
                    if (align != null)
                    {
                        // Endpoints sit at offsets +999 and -999. ExtendArgument extends this line
                        // during the intersection, so the 999 only fixes its direction, and
                        // targets farther away are still found.
                        double dist = 999.0;
                        double easting = double.NaN, northing = double.NaN;
                        // Both endpoints lie at the Z of the alignment's plane. The intersection
                        // is taken in projection onto that plane, so the target's own elevation
                        // does not prevent a crossing.
                        double z = align.GetPlane().PointOnPlane.Z;

                        align.PointLocation(CurrentStation, dist, ref easting, ref northing);

                        Point3d start = new Point3d(easting, northing, z);

                        easting = double.NaN; 
                        northing = double.NaN;
                        align.PointLocation(CurrentStation, -dist, ref easting, ref northing);

                        Point3d end = new Point3d(easting, northing, z);

                        Line xLine = new Line(start, end);

                        Point3dCollection p3cl = new Point3dCollection();

                        (TargetDbo as Acdb.Curve).IntersectWith(xLine, Intersect.ExtendArgument, align.GetPlane(), p3cl, 0, 0);

                        // The temporary line is never added to the drawing and is disposed right
                        // after use.
                        xLine.Dispose();

                        if (p3cl.Count > 0)
                        {
                            // Every crossing found becomes an entry; two crossings give two
                            // entries at the same station with different offsets.
                            retval = p3cl.Cast<Point3d>().Select(p => new CriticalStationData(CurrentStation, DistanceToAlignment(p, align), ZOnCurveAtPoint(p, TargetDbo as Acdb.Curve), 0.0, TypeCodeEnum.Unspecified, SubTypeCodeEnum.Unspecified, 0.0)).ToList();
                        }
                    }
                }
                catch (System.Exception)
                {
                    retval = null;
                }
                finally
                {
                    tr.Commit();
                    align = null;

                    if (TargetDbo != null) { TargetDbo.Dispose(); TargetDbo = null; }
                    if (BaseDbo != null) { BaseDbo.Dispose(); BaseDbo = null; }
                }
            }

            return retval;
        }

        /// <summary>
        /// Z of crv at the point matching pt. For a Line, the distance is the plan (XY) distance
        /// from its start point, clamped to the line's length; other curves use GetDistAtPoint. The
        /// point at that distance along the curve supplies the Z.
        /// </summary>
        private static double ZOnCurveAtPoint(Point3d pt, Acdb.Curve crv)
        {
            double dist = 0;

            Acdb.Line lineobj = crv as Acdb.Line;
            if (lineobj == null)
            {
                dist = crv.GetDistAtPoint(pt);
            }
            else
            {
                dist = Math.Sqrt(Math.Pow(pt.X-lineobj.StartPoint.X, 2)+ Math.Pow(pt.Y-lineobj.StartPoint.Y, 2));
                if (dist < 0.0) dist = 0.0;
                else if (dist > lineobj.Length) dist = lineobj.Length;
            }

            Point3d p3d = crv.GetPointAtDist(dist);

            return p3d.Z;
        }

        /// <summary>
        /// Signed offset of pt from the alignment. Unlike GetStationOnAlignment, this method does
        /// not catch exceptions.
        /// </summary>
        private static double DistanceToAlignment(Point3d pt, Alignment align)
        {
            double Station = double.NaN, Offset = double.NaN;

            align.StationOffset(pt.X, pt.Y, ref Station, ref Offset);

            return Offset;
        }
        #endregion // Generic Get/Set GeometryRecord Methods

        #region Set/Remove Event Handlers
        #region Event Handler Stuff
        public static void SetAllEventHandlers()
        {
        }

        public static void RemoveEventHandlers(Acdb.ObjectId BaselineId)
        {
        }

        /// <summary>
        /// Resolves the stored handle to an ObjectId and defers to the ObjectId overload.
        /// </summary>
        public static void RemoveEventHandlers(BaselineRecord blRec)
        {
            RemoveEventHandlers(IdUtilities.GetOidFromHandle(blRec.BaselineHandle));
        }

        public static void RemoveAllEventHandlers()
        {
        }

        /// <summary>
        /// Sets the shared flag reported by EventHandlersAreEnabled; it stays false until
        /// EnableAllEventHandlers is called.
        /// </summary>
        public static void DisableAllEventHandlers()
        {
            EventHandlersEnabled = false;
        }

        public static void EnableAllEventHandlers()
        {
            EventHandlersEnabled = true;
        }

        public static bool EventHandlersAreEnabled()
        {
            return EventHandlersEnabled;
        }
        #endregion

        #region Special Station and Critical Station Managment Methods
        /// <summary>
        /// Opens the corridor by handle and brings every processed region of each Main baseline in
        /// step with the recorded critical stations; offset baselines are not processed. The record
        /// is written once at the end, and only if some baseline reported a change. An object that
        /// is not a Corridor is opened and closed without changes.
        /// </summary>
        public static void SetSpecialStationsOnCorridor(long CorridorHandle)
        {
            IntellassemblyDataRecord idr = GetIntellassemblyDataRecord();
            bool needsWrite = false;
            Acdb.TransactionManager tmgr = Acdb.HostApplicationServices.WorkingDatabase.TransactionManager;
            using (Acdb.Transaction tr = tmgr.StartTransaction())
            {
                // Opened for write because regions get stations added and deleted through it.
                Acdb.DBObject corridordbo = tr.GetObject(IdUtilities.GetOidFromHandle(CorridorHandle), OpenMode.ForWrite);
                Autodesk.Civil.DatabaseServices.Corridor corr = corridordbo as Autodesk.Civil.DatabaseServices.Corridor;
                using (corridordbo)
                {
                    if (corr != null)
                    {
                        foreach (Autodesk.Civil.DatabaseServices.Baseline bl in corr.Baselines.Where(item => item.BaselineType == CorridorBaselineType.Main))
                        {
                            if (ApplySpecialStationsToBaseline(idr, bl) == true)
                            {
                                needsWrite = true;
                            }
                        }
                        corr = null;
                    }
                    tr.Commit();
                }
                corridordbo = null;
            }

            if (needsWrite)
            {
                WriteIntellassemblyDataRecord(idr);
            }
        }

        static private bool ReprojectStationsToBaseline(IntellassemblyDataRecord idr, BaselineRecord blRec, IEnumerable<double> staList)
        {
            return true;
        }

        /// <summary>
        /// Synchronizes one baseline with the record. For each processed region it rebuilds the
        /// region data and collects the critical stations inside the region, less
        /// EndStationFilterTolerance at each end, minus those that are already regular stations. It
        /// then deletes special stations that are no longer critical, adds new critical ones, and
        /// tracks both changes in the corridor's special-stations record. Returns true when the
        /// record needs writing; does nothing when the alignment has no baseline record.
        /// </summary>
        private static bool ApplySpecialStationsToBaseline(IntellassemblyDataRecord idr, Autodesk.Civil.DatabaseServices.Baseline bl)
        {
            bool needswrite = false;

            BaselineRecord blRec = idr.GetBaselineRecord(bl.AlignmentId.Handle.Value);
            // Special stations are tracked per corridor, so all regions and baselines of one
            // corridor share this record.
            CorridorSpecialStationsRecord ssr = idr.GetCorridorSpecialStationsRecord(bl.CorridorId.Handle.Value);
            if (blRec != null)
            {
                // Region data is rebuilt from scratch on each call, so regions that no longer
                // qualify leave no stale entries.
                blRec.ClearRegionData();
                foreach (Autodesk.Civil.DatabaseServices.BaselineRegion blr in bl.BaselineRegions.Where(blr => blr.IsProcessed))
                {
                    RegionData rd = new RegionData();
                    // Index among all regions of the baseline, processed or not, so it matches the
                    // position in bl.BaselineRegions.
                    rd.idx = bl.BaselineRegions.AsEnumerable().ToList().IndexOf(blr);

                    rd.Stations = blr.SortedStations();

                    blRec.AddRegionData(rd);

                    // On a true result, the corridor's handle is added to CorridorHandles once and
                    // the record is marked for writing.
                    if (ReprojectStationsToBaseline(idr, blRec, blr.SortedStations()))
                    {
                        if (!blRec.CorridorHandles.Contains(bl.CorridorId.Handle.Value))
                        {
                            blRec.CorridorHandles = blRec.CorridorHandles.Union(new long[] { bl.CorridorId.Handle.Value }).ToArray();
                        }
                        needswrite = true;
                    }


                    // Critical stations within the shrunk range, after FilterStations removes
                    // regular stations and the region ends.
                    IEnumerable<double> BaselineCriticalStationsInRegion = FilterStations(blRec.GetAllCriticalStationsInRange(blr.StartStation + IntellassemblyUtilities.EndStationFilterTolerance, blr.EndStation - IntellassemblyUtilities.EndStationFilterTolerance, IntellassemblyUtilities.StationFilterTolerance), bl, blr);

                    if(IsIntellassemblyRegion(blr))
                    {
                        // The corridor's record is created the first time it is needed.
                        if (ssr == null)
                        {
                            ssr = new CorridorSpecialStationsRecord();
                            ssr.CorridorHandle = bl.CorridorId.Handle.Value;
                            idr.AddCorridorSpecialStationsRecord(ssr);
                        }

                        IEnumerable<double> RemovableStations = ssr.Stations.Where(sta => ((sta >= blr.StartStation + EndStationFilterTolerance) && (sta <= blr.EndStation - EndStationFilterTolerance)));
                        // Special stations inside the region that are no longer critical. Except
                        // compares doubles exactly, so 50.0 and 50.0000001 count as different
                        // stations. Example: for region 0–100 with stored special stations 20 and
                        // 50 and current critical stations 50 and 70, 20 is deleted here.
                        IEnumerable<double> ActiveSpecialStations = RemovableStations.Except(BaselineCriticalStationsInRegion).Distinct().ToArray();
                        if (ActiveSpecialStations.Count() > 0)
                        {
                            needswrite = true;
                            // Removed from the record as well as from the region, so the two stay
                            // in step.
                            ssr.Stations = ssr.Stations.Except(ActiveSpecialStations).ToArray();
                            foreach (double ActiveStation in ActiveSpecialStations)
                            {
                                blr.DeleteStation(ActiveStation);
                            }
                        }

                        // Continuing the example, 70 is new: it is added to the region with a
                        // description and to the record, leaving 50 and 70.
                        IEnumerable<double> NewStations = BaselineCriticalStationsInRegion.Except(ssr.Stations).Distinct().ToArray();
                        if (NewStations.Count() > 0)
                        {
                            needswrite = true;
                            foreach (double newsta in NewStations)
                            {
                                blr.AddStation(newsta, "Intellassembly Inserted Station");
                            }

                            ssr.Stations = ssr.Stations.Union(NewStations).Distinct().ToArray();
                        }

                        // Adds all of the corridor's special stations to this region's data,
                        // including ones recorded for other regions.
                        rd.AddStations(ssr.Stations);
                    }
                    else
                    {
                        // For a region not handled above, stations currently critical within it
                        // are dropped from the corridor's record, and the region itself is left
                        // untouched.
                        if (ssr != null)
                        {
                            List<double> AllStations = ssr.Stations.ToList();
                            int cnt = AllStations.Count;
                            if (cnt > 0)
                            {
                                AllStations.RemoveAll(sta => BaselineCriticalStationsInRegion.Contains(sta));
                                if (AllStations.Count != cnt)
                                {
                                    ssr.Stations = AllStations.ToArray();
                                    needswrite = true;
                                }
                            }
                        }
                    }
                }
            }

            return needswrite;
        }

        private static bool IsIntellassemblyRegion(Autodesk.Civil.DatabaseServices.BaselineRegion blr)
        {
            return true;
        }

        /// <summary>
        /// Keeps the raw stations that are not regular region stations, where regular means every
        /// sorted station except the additional ones, plus the region's start and end. Example:
        /// region 0–100 with stations 0, 25, 50, 75 and 100, where 50 is additional; raw stations
        /// 25, 50 and 60 give 50 and 60, so a station already inserted as additional stays tracked.
        /// </summary>
        private static IEnumerable<double> FilterStations(IEnumerable<double> RawStationList, Autodesk.Civil.DatabaseServices.Baseline bl, Autodesk.Civil.DatabaseServices.BaselineRegion blr)
        {
            IEnumerable<double> intermediary = blr.SortedStations().Except(blr.AdditionalStations());
            IEnumerable<double> AllStationsExceptSpecial = intermediary.Union(new double[] { blr.StartStation, blr.EndStation });
            return RawStationList.Except(AllStationsExceptSpecial).Distinct().ToArray();
        }
        #endregion // Special Station and Critical Station Managment Methods

        #endregion
    }
}
