/*
 * Highlights alignments by drawing a transient copy of each one's base curve in thick magenta
 * rather than relying on AutoCAD's own highlight. SetAlignmentHighlight chooses between showing
 * and removing. Shown overlays are held in a static dictionary keyed by drawing and alignment, so
 * each alignment has at most one, and showing again replaces it. A lock guards only the
 * dictionary, and the transient calls run outside it. Errors are logged, not thrown.
 */
using System;
using System.Collections.Generic;
using Autodesk.Civil.DatabaseServices;

namespace PavementMarkingToolsCore
{
    internal static class AlignmentHighlight
    {
        /// <summary>
        /// Keys compare case-insensitively; values are cloned entities owned here and disposed when
        /// removed.
        /// </summary>
        private static readonly Dictionary<string, Autodesk.AutoCAD.DatabaseServices.Entity> AlignmentHighlightOverlays =
            new Dictionary<string, Autodesk.AutoCAD.DatabaseServices.Entity>(StringComparer.OrdinalIgnoreCase);

        private static readonly object AlignmentHighlightLock = new object();

        /// <summary>
        /// Joins a drawing key and an alignment key with a colon. The drawing key is the database
        /// fingerprint as 32 digits when it parses as a GUID, else the raw fingerprint, or NoDb
        /// without a database. The alignment key is the handle in hex, or the name when the
        /// ObjectId is null. A handle 2A1 gives the fingerprint digits, a colon, then 2A1.
        /// </summary>
        private static string GetAlignmentHighlightKey(Alignment alignment)
        {
            string fingerprint = alignment?.Database?.FingerprintGuid;
            Guid dbGuid;
            string dbKey = Guid.TryParse(fingerprint, out dbGuid)
                ? dbGuid.ToString("N")
                : (fingerprint ?? "NoDb");
            string handleKey = (alignment != null && !alignment.ObjectId.IsNull)
                ? alignment.ObjectId.Handle.ToString()
                : (alignment?.Name ?? string.Empty);

            return dbKey + ":" + handleKey;
        }

        /// <summary>
        /// Clears AutoCAD's own highlight so that only the overlay shows.
        /// </summary>
        private static void TryClearNativeAlignmentHighlight(Autodesk.Civil.DatabaseServices.Alignment alignment)
        {
            try
            {
                alignment?.Unhighlight();
            }
            catch
            {
                // Native highlight is a fallback only.
            }
        }
        /// <summary>
        /// Needs a base curve. It replaces any overlay under the same key, clones the curve,
        /// colours it magenta at 1.00 mm lineweight, records it and adds it as a transient. It then
        /// clears the native highlight and refreshes the screen; on failure the clone is disposed
        /// and the error logged.
        /// </summary>
        private static void ShowAlignmentHighlightOverlay(Autodesk.Civil.DatabaseServices.Alignment alignment)
        {
            if (alignment?.BaseCurve == null) return;

            Autodesk.AutoCAD.DatabaseServices.Entity highlightTransient = null;
            try
            {
                // Removing first keeps repeated calls from stacking overlays.
                RemoveAlignmentHighlightOverlay(alignment);

                highlightTransient = alignment.BaseCurve.Clone() as Autodesk.AutoCAD.DatabaseServices.Entity;
                if (highlightTransient == null) return;

                highlightTransient.Color = Autodesk.AutoCAD.Colors.Color.FromRgb(255, 0, 255);
                highlightTransient.LineWeight = Autodesk.AutoCAD.DatabaseServices.LineWeight.LineWeight100;

                string key = GetAlignmentHighlightKey(alignment);
                lock (AlignmentHighlightLock)
                {
                    AlignmentHighlightOverlays[key] = highlightTransient;
                }

                // An empty viewport collection shows the transient in all viewports.
                Autodesk.AutoCAD.GraphicsInterface.TransientManager.CurrentTransientManager.AddTransient(
                    highlightTransient,
                    Autodesk.AutoCAD.GraphicsInterface.TransientDrawingMode.Main,
                    128,
                    new Autodesk.AutoCAD.Geometry.IntegerCollection());

                TryClearNativeAlignmentHighlight(alignment);
                Active.Editor.UpdateScreen();
            }
            catch (Exception ex)
            {
                highlightTransient?.Dispose();
                LoggerUtility.Log("ShowAlignmentHighlightOverlay: Failed for alignment '" + alignment?.Name + "'.");
                LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        /// Takes the overlay out of the dictionary under the lock, then erases and disposes it
        /// outside the lock, disposing it even when the erase throws. The native highlight is
        /// cleared and the screen refreshed even when no overlay was tracked.
        /// </summary>
        private static void RemoveAlignmentHighlightOverlay(Autodesk.Civil.DatabaseServices.Alignment alignment)
        {
            if (alignment == null) return;

            try
            {
                string key = GetAlignmentHighlightKey(alignment);
                Autodesk.AutoCAD.DatabaseServices.Entity highlightTransient = null;
                lock (AlignmentHighlightLock)
                {
                    if (AlignmentHighlightOverlays.TryGetValue(key, out highlightTransient))
                    {
                        AlignmentHighlightOverlays.Remove(key);
                    }
                }

                if (highlightTransient != null)
                {
                    try
                    {
                        Autodesk.AutoCAD.GraphicsInterface.TransientManager.CurrentTransientManager.EraseTransient(
                            highlightTransient,
                            new Autodesk.AutoCAD.Geometry.IntegerCollection());
                    }
                    finally
                    {
                        highlightTransient.Dispose();
                    }
                }

                TryClearNativeAlignmentHighlight(alignment);
                Active.Editor.UpdateScreen();
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("RemoveAlignmentHighlightOverlay: Failed for alignment '" + alignment?.Name + "'.");
                LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        /// Snapshots and clears the dictionary under the lock, then erases and disposes each
        /// overlay from every drawing; a failure on one is logged and the rest still go.
        /// </summary>
        public static void RemoveAllAlignmentHighlightOverlays()
        {
            List<Autodesk.AutoCAD.DatabaseServices.Entity> overlays;
            lock (AlignmentHighlightLock)
            {
                overlays = new List<Autodesk.AutoCAD.DatabaseServices.Entity>(AlignmentHighlightOverlays.Values);
                AlignmentHighlightOverlays.Clear();
            }

            foreach (Autodesk.AutoCAD.DatabaseServices.Entity overlay in overlays)
            {
                try
                {
                    Autodesk.AutoCAD.GraphicsInterface.TransientManager.CurrentTransientManager.EraseTransient(
                        overlay,
                        new Autodesk.AutoCAD.Geometry.IntegerCollection());
                }
                catch (Exception ex)
                {
                    LoggerUtility.Log("RemoveAllAlignmentHighlightOverlays: Failed to erase transient overlay.");
                    LoggerUtility.LogEx(ex);
                }
                finally
                {
                    overlay.Dispose();
                }
            }

            try
            {
                Active.Editor.UpdateScreen();
            }
            catch
            {
                // Ignore best-effort cleanup UI update failures.
            }
        }



        /// <summary>
        /// Null is ignored; true shows or replaces the overlay, and false removes it.
        /// </summary>
        public static void SetAlignmentHighlight(Autodesk.Civil.DatabaseServices.Alignment alignment, bool highlight)
        {
            if (alignment == null) return;

            if (highlight) ShowAlignmentHighlightOverlay(alignment);
            else RemoveAlignmentHighlightOverlay(alignment);
        }
    }
}
