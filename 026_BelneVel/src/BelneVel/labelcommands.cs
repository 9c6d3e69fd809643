/*
 * Defines the commands that print the xrecord values stored on sign panels, posts and connectors,
 * and that place Civil 3D note labels for panels, posts and panel-assembly connector counts. A
 * label command takes its sign from PeltelinSigns.contextId when that is set, and otherwise from
 * LabelSelectJig, which indexes sign extents and shows a hover window. The text lines go into a
 * C3DLabelStyleBuilder, a note label style is found or created under a name that encodes the
 * settings, and the new label is tagged and then dragged by LabelPlaceJig. Older labels are erased
 * and the command reruns only after a placement succeeds; AUTOSNAP and contextId are reset in
 * finally blocks.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Forms;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.DatabaseServices.Styles;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using Applic = Autodesk.AutoCAD.ApplicationServices.Core.Application;
using Label = Autodesk.Civil.DatabaseServices.Label;
using Entity = Autodesk.AutoCAD.DatabaseServices.Entity;
using Exception = System.Exception;
using BelneVel.Forms;

namespace BelneVel
{
    /// <summary>
    /// The shape codes declared further down are RECTANGLE = 2, ROUNDED = 1 and NOSHAPE = 0. Every
    /// helper that touches the database opens and commits its own open-close transaction, so each
    /// step of a label placement is already stored before the user is asked for a point.
    /// </summary>
    public static class LabelCommands
    {
        //--> AutoCAD Command Methods
        [CommandMethod("FDOTPANELXDATA")]
        public static void ReadPanelXData()
        {
            // Any entity can be picked here. Whether it carries panel data only shows in what
            // GetXrecordValues returns for it.
            PromptEntityOptions peo = new PromptEntityOptions(Environment.NewLine + "Select Panel: ");
            peo.SetRejectMessage("Must select panel.");

            PromptEntityResult acSSPrevDlgRes = null;
            acSSPrevDlgRes = Active.Editor.GetEntity(peo);

            // Escape or a failed pick ends the command here without the rerun at the bottom. This
            // is how the user leaves the repeat loop.
            if (acSSPrevDlgRes.Status != PromptStatus.OK)
            {
                Active.InfoMessage("Read Panel XDATA Canceled");
                return;
            }

            // Here the transaction only serves as a read context for GetXrecordValues. Nothing is
            // written in it, and it is disposed without Commit.
            using (Transaction acTrans = Active.Database.TransactionManager.StartTransaction())
            {
                Autodesk.AutoCAD.Internal.Utils.SetFocusToDwgView();

                // Reads the values of the xrecord keyed "Panel". The label commands below take
                // index 0 as the assembly or group name, 3 as the panel name, 5 as the size and 6
                // as the state code.
                TypedValue[] tvArr = PeltelinSigns.GetXrecordValues(acSSPrevDlgRes.ObjectId, "Panel");

                List<TypedValue> listTv = tvArr.ToList();

                Active.InfoMessage(Environment.NewLine);
                foreach (TypedValue val in listTv)
                {
                    // GetType().Name is always "TypedValue" here, so each printed line has the
                    // form "TypedValue >> (1,text)": the type code and the value in brackets.
                    Active.InfoMessage(val.GetType().Name + " >> " + val.ToString());
                }

                // Starts the same command again so the user can inspect another entity at once.
                // The loop ends when the selection prompt is cancelled.
                Active.RunCommand("FDOTPANELXDATA"); //window keeps closing: this is a re-write to reset the window
            }
        }

        [CommandMethod("FDOTPOSTXDATA")]
        public static void ReadPostXData()
        {
            PromptEntityOptions peo = new PromptEntityOptions(Environment.NewLine + "Select Post: ");
            peo.SetRejectMessage("Must select post.");

            PromptEntityResult acSSPrevDlgRes = null;
            acSSPrevDlgRes = Active.Editor.GetEntity(peo);

            if (acSSPrevDlgRes.Status != PromptStatus.OK)
            {
                Active.InfoMessage("Read Post XDATA Canceled");
                return;
            }

            using (Transaction acTrans = Active.Database.TransactionManager.StartTransaction())
            {
                Autodesk.AutoCAD.Internal.Utils.SetFocusToDwgView();

                // Same steps as the panel reader, but for the "Post" xrecord. The post label
                // command reads its index 0 as the post name, 1 as the first pay item and 4 as the
                // state code.
                TypedValue[] tvArr = PeltelinSigns.GetXrecordValues(acSSPrevDlgRes.ObjectId, "Post");

                List<TypedValue> listTv = tvArr.ToList();

                Active.InfoMessage(Environment.NewLine);
                foreach (TypedValue val in listTv)
                {
                    Active.InfoMessage(val.GetType().Name + " >> " + val.ToString());
                }

                Active.RunCommand("FDOTPOSTXDATA"); //window keeps closing: this is a re-write to reset the window
            }
        }

        [CommandMethod("FDOTCONNECTORXDATA")]
        public static void ReadConnectorData()
        {
            PromptEntityOptions peo = new PromptEntityOptions(Environment.NewLine + "Select Connector: ");
            peo.SetRejectMessage("Must select connector.");

            PromptEntityResult acSSPrevDlgRes = null;
            acSSPrevDlgRes = Active.Editor.GetEntity(peo);

            if (acSSPrevDlgRes.Status != PromptStatus.OK)
            {
                Active.InfoMessage("Read Connector XDATA Canceled");
                return;
            }

            using (Transaction acTrans = Active.Database.TransactionManager.StartTransaction())
            {
                Autodesk.AutoCAD.Internal.Utils.SetFocusToDwgView();

                // Connector values are printed without the type-name prefix that the panel and
                // post readers add.
                TypedValue[] tvArr = PeltelinSigns.GetXrecordValues(acSSPrevDlgRes.ObjectId, "Connector");

                List<TypedValue> listTv = tvArr.ToList();

                Active.InfoMessage(Environment.NewLine);
                foreach (TypedValue val in listTv)
                {
                    // Only the bracketed type code and value form is printed for each connector
                    // entry.
                    Active.InfoMessage(val.ToString());
                }

                Active.RunCommand("FDOTCONNECTORXDATA"); //window keeps closing: this is a re-write to reset the window
            }
        }

        [CommandMethod("FDOTPANELLABEL")]
        public static void CreatePanelLabel()
        {
            // AUTOSNAP is read before the try so that the finally block can always restore the
            // user's value. The parse expects the variable's value to print as an integer.
            int autosnap = int.Parse(Applic.GetSystemVariable("AUTOSNAP").ToString());

            try
            {
                using (Transaction acTrans = Active.Database.TransactionManager.StartTransaction())
                {
                    // With none of the three panel label parts switched on there is nothing to
                    // build, so the command stops. This return still runs the finally block but
                    // skips the rerun below.
                    if (!BelneVel.Properties.Settings.Default.userLabelPanelName &&
                        !BelneVel.Properties.Settings.Default.userLabelPanelSize &&
                        !BelneVel.Properties.Settings.Default.userLabelPanelState)
                    {
                        PeltelinSigns.DisplayMessage("Nothing to draw.", false);
                        acTrans.Commit();
                        return;
                    }

                    // AUTOSNAP stays 0 through the selection and placement prompts and is restored
                    // in finally, even after an exception.
                    Applic.SetSystemVariable("AUTOSNAP", 0);
                    Autodesk.AutoCAD.Internal.Utils.SetFocusToDwgView();

                    ObjectId panelId = ObjectId.Null;
                    // A non-null contextId means a panel was already chosen for this run, so the
                    // selection jig is skipped. The finally block resets it to Null, so the rerun
                    // goes back to interactive selection.
                    if (PeltelinSigns.contextId.IsNull)
                    {
                        //user selects panel
                        Point3d insertPoint = new Point3d();
                        // With true, the jig indexes only blocks that carry a "Panel" xrecord and
                        // shows the panel hover window.
                        LabelSelectJig aJig = new LabelSelectJig(true);
                        string messageJig = aJig.Run(ref insertPoint);
                        // Finished closes both hover windows, whatever Run returned.
                        aJig.Finished();

                        // LabelSelectJig.Run reports a cancelled prompt by setting the point to
                        // Point3d.Origin, so that value is the cancel signal here.
                        if (insertPoint.IsEqualTo(Point3d.Origin))
                        {
                            //message is not empty
                            if (!string.IsNullOrWhiteSpace(messageJig)) PeltelinSigns.DisplayMessage(messageJig, false);
                            return; //user escaped
                        }
                        // A pick outside every indexed panel extent leaves the jig's SignCurrent
                        // null, which gives a Null SignId.
                        if (aJig.SignId.IsNull)
                        {
                            PeltelinSigns.DisplayMessage("Not a valid panel.", false);
                            return;
                        }
                        panelId = aJig.SignId;
                    }
                    else
                    {//reactor triggered
                        panelId = PeltelinSigns.contextId;
                    }
                    // The context id goes through this check too, so an id without a "Panel"
                    // xrecord is rejected before its values are indexed.
                    if (!PeltelinSigns.ContainsXrecord(panelId, "Panel"))
                    {
                        PeltelinSigns.DisplayMessage("Not a valid panel.", false);
                        return;
                    }
                    TypedValue[] tvArr = PeltelinSigns.GetXrecordValues(panelId, "Panel");

                    //build combined payitem list
                    List<string> combinedPayItemNames = new List<string>();
                    // The panel's own name (index 3) goes first because
                    // InitializeC3DLabelStyleProperties gives the rounded shape only to the first
                    // entry of a panel list.
                    combinedPayItemNames.Add(tvArr[3].Value.ToString());

                    string signGroupName = tvArr[0].Value.ToString();
                    string signSizeOrStation = tvArr[5].Value.ToString();
                    // The stored state code is turned into display text by GetLabelStateText. That
                    // text can be blank, which the check below handles.
                    string signLabelState = PeltelinSigns.appSettings.GetLabelStateText(tvArr[6].Value.ToString());
                    // Appends, after the panel name, the pay item from a "PostCombined" xrecord on
                    // the panel, if there is one.
                    LabelCommands.GetCombinedPayItemNames(panelId, ref combinedPayItemNames);

                    // The first settings check lets the state part through alone. If only the
                    // state is enabled and its text is blank, no label line would result, so the
                    // command stops with a message.
                    if (!BelneVel.Properties.Settings.Default.userLabelPanelName &&
                        !BelneVel.Properties.Settings.Default.userLabelPanelSize &&
                        string.IsNullOrWhiteSpace(signLabelState))
                    {
                        PeltelinSigns.DisplayMessage("Nothing to draw: State is blank for panel.", false);
                        return;
                    }

                    //create label
                    List<ObjectId> labelIds = PeltelinSigns.GetLabels(panelId);
                    // Existing labels are only listed here. DrawC3DLabel erases them after the new
                    // label is placed, and Cancel in the warning leaves the drawing unchanged.
                    // With userLabelWarning off, they are replaced without asking.
                    if (labelIds.Count != 0 && BelneVel.Properties.Settings.Default.userLabelWarning)
                    {
                        if (System.Windows.Forms.MessageBox.Show(
                                "Placing label will delete " + labelIds.Count.ToString() + " existing label(s).  Continue?",
                                "Warning", System.Windows.Forms.MessageBoxButtons.OKCancel) != System.Windows.Forms.DialogResult.OK) return;
                    }
                    // A false result means cancel or failure, and returning skips Commit and the
                    // rerun. Example: a panel with name A, combined pay item B, a size and a state
                    // gets a four-line label.
                    if (!DrawC3DLabel(combinedPayItemNames, signSizeOrStation, signLabelState, true, false, 
                        signGroupName, ObjectId.Null, panelId, labelIds)) return;

                    // Commit is reached only after a label was placed. Only from here does
                    // execution fall through to the rerun after the finally block.
                    acTrans.Commit();
                }
            }
            catch (Exception ex)
            {
                // Any exception is logged and ends the command without the rerun, while finally
                // still restores AUTOSNAP and contextId.
                LoggerUtility.Log("labelcmds - CreatePanelLabel: " + ex.Message);
                return;
            }
            finally
            {
                Applic.SetSystemVariable("AUTOSNAP", autosnap);
                PeltelinSigns.contextId = ObjectId.Null; 
            }
            //run again: keeps dialog open
            Active.RunCommand("FDOTPANELLABEL");
        }

        /// <summary>
        /// Places an "N EA" label that counts the distinct connectors of every panel in the picked
        /// panel's assembly group. Selection, AUTOSNAP handling and the rerun loop work as in the
        /// panel label command.
        /// </summary>
        [CommandMethod("FDOTPOSTLABELCOUNT")]
        public static void CreatePostLabelCount()
        {
            int autosnap = int.Parse(Applic.GetSystemVariable("AUTOSNAP").ToString());

            try
            {
                using (Transaction acTrans = Active.Database.TransactionManager.StartTransaction())
                {
                    // The enable test uses the panel label settings, because the sign for this
                    // label is picked as a panel.
                    if (!BelneVel.Properties.Settings.Default.userLabelPanelName &&
                        !BelneVel.Properties.Settings.Default.userLabelPanelSize &&
                        !BelneVel.Properties.Settings.Default.userLabelPanelState)
                    {
                        PeltelinSigns.DisplayMessage("Nothing to draw.", false);
                        acTrans.Commit();
                        return;
                    }

                    Applic.SetSystemVariable("AUTOSNAP", 0);
                    Autodesk.AutoCAD.Internal.Utils.SetFocusToDwgView();

                    ObjectId panelId = ObjectId.Null;
                    if (PeltelinSigns.contextId.IsNull)
                    {
                        //user selects panel
                        Point3d insertPoint = new Point3d();
                        LabelSelectJig aJig = new LabelSelectJig(true);
                        string messageJig = aJig.Run(ref insertPoint);
                        aJig.Finished();

                        if (insertPoint.IsEqualTo(Point3d.Origin))
                        {
                            //message is not empty
                            if (!string.IsNullOrWhiteSpace(messageJig)) PeltelinSigns.DisplayMessage(messageJig, false);
                            return; //user escaped
                        }
                        if (aJig.SignId.IsNull)
                        {
                            PeltelinSigns.DisplayMessage("Not a valid panel.", false);
                            return;
                        }
                        panelId = aJig.SignId;
                    }
                    else
                    {//reactor triggered
                        panelId = PeltelinSigns.contextId;
                    }
                    if (!PeltelinSigns.ContainsXrecord(panelId, "Panel"))
                    {
                        PeltelinSigns.DisplayMessage("Not a valid panel.", false);
                        return;
                    }
                    TypedValue[] tvArr = PeltelinSigns.GetXrecordValues(panelId, "Panel");

                    // Only the group name at index 0 is needed. It identifies the panel assembly
                    // and also the count labels tagged with it.
                    string signGroupName = tvArr[0].Value.ToString();

                    //get label connector count
                    List<ObjectId> panelAssemblyIds = PeltelinSigns.GetAssemblyPanelIds(signGroupName);
                    List<ObjectId> panelAssemblyConnectorIds = new List<ObjectId>();

                    // A null list from GetAssemblyPanelIds leaves the connector list empty, which
                    // gives a "0 EA" label.
                    if (panelAssemblyIds != null)
                    {
                        foreach (ObjectId panelAssemblyId in panelAssemblyIds)
                        {
                            panelAssemblyConnectorIds.AddRange(Connector.GetPanelConnectorIds(panelAssemblyId));
                        }
                    }
                    // Distinct counts a connector shared by two panels once. Example: panel 1
                    // gives C1, C2 and panel 2 gives C1, C3; the list C1, C2, C1, C3 yields 3,
                    // shown as "3 EA".
                    int signConnectorCount = panelAssemblyConnectorIds.Distinct().Count();

                    //create label
                    List<ObjectId> labelIds = GetPostLabelCountLabels(signGroupName);
                    // Old count labels are found by the group name stored in their
                    // "PostLabelCount" xrecord, not by a link to one panel, so a single count
                    // label stands for the whole assembly.
                    if (labelIds.Count != 0 && BelneVel.Properties.Settings.Default.userLabelWarning)
                    {
                        if (System.Windows.Forms.MessageBox.Show(
                                "Placing label will delete " + labelIds.Count.ToString() + " existing label(s).  Continue?",
                                "Warning", System.Windows.Forms.MessageBoxButtons.OKCancel) != System.Windows.Forms.DialogResult.OK) return;
                    }
                    if (!DrawC3DPostLabelCount(panelId, signConnectorCount, signGroupName, labelIds)) return;

                    acTrans.Commit();
                }
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("labelcmds - CreatePanelLabelCount: " + ex.Message);
                return;
            }
            finally
            {
                Applic.SetSystemVariable("AUTOSNAP", autosnap);
                PeltelinSigns.contextId = ObjectId.Null;
            }
            //run again: keeps dialog open
            Active.RunCommand("FDOTPOSTLABELCOUNT");
        }

        /// <summary>
        /// Post labels stack the post's pay items, its station and its state text.
        /// </summary>
        [CommandMethod("FDOTPOSTLABEL")]
        public static void CreatePostLabel()
        {
            int autosnap = int.Parse(Applic.GetSystemVariable("AUTOSNAP").ToString());

            try
            {
                using (Transaction acTrans = Active.Database.TransactionManager.StartTransaction())
                {
                    // Unlike the panel commands, this command stops without a message when no post
                    // label part is enabled.
                    if (!BelneVel.Properties.Settings.Default.userLabelPostPayItem &&
                        !BelneVel.Properties.Settings.Default.userLabelPostStation &&
                        !BelneVel.Properties.Settings.Default.userLabelPostState)
                    {
                        return;
                    }

                    Applic.SetSystemVariable("AUTOSNAP", 0);
                    Autodesk.AutoCAD.Internal.Utils.SetFocusToDwgView();

                    ObjectId postId = ObjectId.Null;
                    if (PeltelinSigns.contextId.IsNull)
                    {
                        //user selects post
                        Point3d insertPoint = new Point3d();
                        // With false, the jig indexes only blocks that carry a "Post" xrecord and
                        // shows the post hover window.
                        LabelSelectJig aJig = new LabelSelectJig(false);
                        string messageJig = aJig.Run(ref insertPoint);
                        aJig.Finished();

                        if (insertPoint.IsEqualTo(Point3d.Origin))
                        {
                            //message is not empty
                            if (!string.IsNullOrWhiteSpace(messageJig)) PeltelinSigns.DisplayMessage(messageJig, false);
                            return; //user escaped
                        }
                        if (aJig.SignId.IsNull)
                        {
                            PeltelinSigns.DisplayMessage("Not a valid post.", false);
                            return;
                        }
                        postId = aJig.SignId;
                    }
                    else
                    {//reactor triggered
                        postId = PeltelinSigns.contextId;
                    }
                    if (!PeltelinSigns.ContainsXrecord(postId, "Post"))
                    {
                        PeltelinSigns.DisplayMessage("Not a valid post.", false);
                        return;
                    }
                    TypedValue[] tvArr = PeltelinSigns.GetXrecordValues(postId, "Post");

                    //build combined payitem list
                    List<string> combinedPayItemNames = new List<string>();
                    // Index 1 is the post's own pay item, so it is listed first.
                    combinedPayItemNames.Add(tvArr[1].Value.ToString());
                    // Entries from index 10 on are read at even positions only: 10, 12, 14 and so
                    // on. Each comes from the TypedValue text form, which for type code 1 looks
                    // like "(1,ABC)". The prefix and closing bracket are stripped, leaving ABC.
                    int ctr = 0;
                    string str;
                    foreach (var val in tvArr)
                    {
                        if (ctr > 9)
                        {
                            if (ctr % 2 == 0)
                            {
                                str = val.ToString().Replace("(1,", "");
                                str = str.Replace(")", "");
                                combinedPayItemNames.Add(str);
                            }
                        }
                        ctr++;
                    }
                    // XData entries of the form "PayItem=..." are appended next. Any text already
                    // in the list is skipped, so repeats of the entries above are dropped.
                    GetEntityManagerPayItems(postId, ref combinedPayItemNames);

                    string signName = tvArr[0].Value.ToString();
                    // A post's state code sits at index 4, where a panel's sits at index 6.
                    string signLabelState = PeltelinSigns.appSettings.GetLabelStateText(tvArr[4].Value.ToString());
                    string signStation = PeltelinSigns.GetStation(postId);

                    if (!BelneVel.Properties.Settings.Default.userLabelPostPayItem &&
                        !BelneVel.Properties.Settings.Default.userLabelPostStation &&
                        string.IsNullOrWhiteSpace(signLabelState))
                    {
                        PeltelinSigns.DisplayMessage("Nothing to draw: State is blank for post.", false);
                        return;
                    }

                    // The station line always gets the "STA. " prefix, and DrawC3DLabel relies on
                    // it: it only looks for a decimal point beyond index 5, past the dot in "STA.
                    // ". A blank station becomes "STA. N/A".
                    if (signStation.Trim().Length > 0)
                        signStation = "STA. " + signStation;
                    else
                        signStation = "STA. N/A";

                    //create label
                    List<ObjectId> labelIds = PeltelinSigns.GetLabels(postId);
                    if (labelIds.Count != 0 && BelneVel.Properties.Settings.Default.userLabelWarning)
                    {
                        if (System.Windows.Forms.MessageBox.Show(
                                "Placing label will delete " + labelIds.Count.ToString() + " existing label(s).  Continue?",
                                "Warning", System.Windows.Forms.MessageBoxButtons.OKCancel) != System.Windows.Forms.DialogResult.OK) return;
                    }
                    // The station string goes into the size slot. With isPanel false, every pay
                    // item line gets the rectangle shape.
                    if (!DrawC3DLabel(combinedPayItemNames, signStation, signLabelState, false, false, 
                        signName, ObjectId.Null, postId, labelIds)) return;

                    acTrans.Commit();
                }
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("labelcmds - CreatePostLabel: " + ex.Message);
                return;
            }
            finally
            {
                Applic.SetSystemVariable("AUTOSNAP", autosnap);
                PeltelinSigns.contextId = ObjectId.Null;
            }

            //run again: keeps dialog open
            Active.RunCommand("FDOTPOSTLABEL");    //window keeps closing: this is a re-write to reset the window
        }


        //--> NON AutoCAD Command Methods
        private static int RECTANGLE = 2, ROUNDED = 1, NOSHAPE = 0;

        /// <summary>
        /// Wraps a single id in a collection for the overload below.
        /// </summary>
        private static void AddLabelToGroup(string groupName, ObjectId objId)
        {
            ObjectIdCollection ids = new ObjectIdCollection();
            ids.Add(objId);
            AddLabelToGroup(groupName, ids);
        }
        /// <summary>
        /// Searches the group dictionary for the first group whose name matches exactly, reopens
        /// only that group for write and appends the ids. If no group matches, the transaction
        /// commits with no edits. Errors are logged and swallowed, so a failed grouping leaves the
        /// already stored label in place.
        /// </summary>
        private static void AddLabelToGroup(string groupName, ObjectIdCollection objIds)
        {
            try
            {
                using (Transaction acTrans = Active.Database.TransactionManager.StartOpenCloseTransaction())
                {
                    //collection of groups
                    DBDictionary grpDict = (DBDictionary)acTrans.GetObject(Active.Database.GroupDictionaryId, OpenMode.ForRead);
                    foreach (var entry in grpDict)
                    {
                        //group
                        Group grp = (Group)acTrans.GetObject(entry.Value, OpenMode.ForRead);
                        if (grp.Name == groupName)
                        {
                            grp = (Group)acTrans.GetObject(entry.Value, OpenMode.ForWrite);
                            grp.Append(objIds);
                            break;
                        }
                    }
                    acTrans.Commit();
                }
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("labelcmds - AddLabelToGroup: " + ex.Message);
            }
        }
        /// <summary>
        /// Fills the builder's label lines in a fixed order: names or pay items, then size or
        /// station, then state. Each part is added only when its text is present and its setting is
        /// on. A panel's first name gets ROUNDED (1) and later names RECTANGLE (2). Every post pay
        /// item gets RECTANGLE, and size, station and state lines get NOSHAPE (0). Example: panel
        /// names A and B with size S and state T give A(1), B(2), S(0), T(0).
        /// </summary>
        private static void InitializeC3DLabelStyleProperties(ref C3DLabelStyleBuilder csb,
            List<string> sNameOrPI, string sSizeOrStation, string sLabelState, bool isPanel)
        {
            try
            {
                // The list is replaced, so the builder starts empty. When no part qualifies it
                // stays empty, and the caller stops on a count of zero.
                csb.LabelLines = new List<C3DLabelStyleBuilder.LabelLine>();
                csb.IsPanel = isPanel;

                // Each flag pairs a panel setting with its post counterpart: name with pay item,
                // size with station, and state with state.
                var canSignName = (sNameOrPI.Count > 0 && ((isPanel && BelneVel.Properties.Settings.Default.userLabelPanelName) || (!isPanel && BelneVel.Properties.Settings.Default.userLabelPostPayItem)));
                var canSignSize = (!string.IsNullOrWhiteSpace(sSizeOrStation) && ((isPanel && BelneVel.Properties.Settings.Default.userLabelPanelSize) || (!isPanel && BelneVel.Properties.Settings.Default.userLabelPostStation)));
                var canSignState = (!string.IsNullOrWhiteSpace(sLabelState) && ((isPanel && BelneVel.Properties.Settings.Default.userLabelPanelState) || (!isPanel && BelneVel.Properties.Settings.Default.userLabelPostState)));

                if (canSignName)
                {
                    bool first = true;
                    foreach (var cur in sNameOrPI)
                    {
                        if (isPanel && first)
                        {
                            csb.LabelLines.Add(
                                new C3DLabelStyleBuilder.LabelLine(cur, ROUNDED));
                            first = false;
                        }
                        else
                        {
                            csb.LabelLines.Add(
                                new C3DLabelStyleBuilder.LabelLine(cur, RECTANGLE));
                        }
                    }
                }

                if (canSignSize) csb.LabelLines.Add(
                    new C3DLabelStyleBuilder.LabelLine(sSizeOrStation, NOSHAPE));

                if (canSignState) csb.LabelLines.Add(
                    new C3DLabelStyleBuilder.LabelLine(sLabelState, NOSHAPE));

                // AddShapes, Drag and Spacing also feed GetLabelName, so changing any of these
                // settings leads to a differently named style.
                csb.AddShapes = BelneVel.Properties.Settings.Default.userAddLabelShapes;
                // Drag is true only for the exact text "Left". Any other value, including another
                // casing, gives false.
                csb.Drag = BelneVel.Properties.Settings.Default.userLabelDrag == "Left";

                if (isPanel) csb.Spacing = BelneVel.Properties.Settings.Default.userLabelPanelSpacing;
                else csb.Spacing = BelneVel.Properties.Settings.Default.userLabelPostSpacing;
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("labelcmds - InitializeC3DLabelStyleProperties: " + ex.Message);
            }
        }
        /// <summary>
        /// Builds a one-line "N EA" label, tags it with the assembly group name and lets the user
        /// place it. isPanel is fixed to true, so the style name and style layer follow the panel
        /// branches of the helpers. The label's own layer comes from userLabelPostCountLayer,
        /// passed as the layer argument.
        /// </summary>
        private static bool DrawC3DPostLabelCount(ObjectId entityId, int numberOfConnectors, string groupName,
            List<ObjectId> labelIds)
        {
            bool isPanel = true;
            try
            {
                C3DLabelStyleBuilder csb = new C3DLabelStyleBuilder();
                csb.LabelLines = new List<C3DLabelStyleBuilder.LabelLine>();
                csb.IsPanel = isPanel;

                var countString = string.Format("{0} EA", numberOfConnectors);
                csb.LabelLines.Add(new C3DLabelStyleBuilder.LabelLine(countString, NOSHAPE));

                if (csb.LabelLines.Count == 0) return false;

                ObjectId styleId = ObjectId.Null;
                var layerList = LabelUtility.GetLayerList();
                string labelName = GetLabelName(csb, isPanel, layerList);
                // Styles are shared by name. An existing style with the same encoded name is
                // reused; otherwise the builder creates one.
                if (!Active.NoteLabelStyles.Contains(labelName)) styleId = csb.CreateSignsLabelStyle(labelName);
                else styleId = GetLabelStyleId(labelName);
                if (styleId.IsNull) return false;

                // Style properties are applied even to a reused style, so the current layer and
                // text style settings take effect on it.
                SetLabelStyleProperties(styleId, isPanel, layerList);

                // The label starts at the origin with no reference object, and LabelPlaceJig then
                // moves it under the cursor.
                ObjectId noteId = NoteLabel.Create(Point3d.Origin, styleId, ObjectId.Null);

                SetLabelLayer(noteId, isPanel, layerList, BelneVel.Properties.Settings.Default.userLabelPostCountLayer);
                OverrideText(csb, noteId);
                // GetPostLabelCountLabels matches this stored group name on a later run to find
                // the label and replace it.
                AddPostLabelCountXrecord(noteId, groupName);

                // Old labels are erased after a successful placement, in their own committed
                // transaction.

                Point3d insertPoint = new Point3d();
                LabelPlaceJig aJig = new LabelPlaceJig(noteId);
                string messageJig = aJig.Run(ref insertPoint);
                        
                // The helpers above have already committed the new label, so on cancel it has to
                // be erased explicitly. The old labels stay.
                if (insertPoint.IsEqualTo(Point3d.Origin))
                {
                    //escape was pressed
                    if (!string.IsNullOrWhiteSpace(messageJig)) PeltelinSigns.DisplayMessage(messageJig, false);
                    RemoveLabels(new List<ObjectId> { noteId });
                    return false;
                }
                // Old labels are replaced only now, after the placement has succeeded.
                RemoveLabels(labelIds);
                if (!string.IsNullOrWhiteSpace(groupName) && BelneVel.Properties.Settings.Default.userGroupPanels) 
                    AddLabelToGroup(groupName, noteId);
                
                // Regen refreshes the display after the label edits.
                Active.Editor.Regen();

                return true;
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("labelcmds - DrawC3DLabelCount: " + ex.Message);
            }
            return false;
        }
        /// <summary>
        /// Creates and places a panel or post label from the given text parts, using the same
        /// create, tag, place and replace sequence as the count label. signId is written into the
        /// label's xrecord, tying the label back to its sign.
        /// </summary>
        private static bool DrawC3DLabel(List<string> sNameOrPI, string sSizeOrStation, string sLabelState, bool isPanel, bool isXref, 
            string groupName, ObjectId xrefId, ObjectId signId, List<ObjectId> labelIds)
        {
            try
            {
                // Station trimming applies only to posts with the station setting on. Example with
                // "STA. 10+25.4567": the last dot is at index 10, so "0" cuts from it to give
                // "STA. 10+25" and "2" keeps two decimals to give "STA. 10+25.45". "STA. N/A" has
                // its only dot at index 3 and is left alone.
                if (!isPanel && BelneVel.Properties.Settings.Default.userLabelPostStation && sSizeOrStation.Length > 5)
                {
                    string decimalPlaces = BelneVel.Properties.Settings.Default.userDecimalPlaces;
                    // With the "Request" setting the user picks 0 or 2 each time, and only a
                    // cancel aborts. A stored value other than "0" or "2" leaves the station
                    // untouched.
                    if (decimalPlaces == "Request")
                    {
                        PromptResult acSSPrevDlgRes = null;
                        PromptKeywordOptions pKeyOpts = new PromptKeywordOptions("\nSelect number of decimal places for station:");
                        pKeyOpts.Keywords.Add("0");
                        pKeyOpts.Keywords.Add("2");
                        pKeyOpts.AllowArbitraryInput = false;
                        pKeyOpts.AllowNone = false;

                        acSSPrevDlgRes = Active.Editor.GetKeywords(pKeyOpts);
                        if (acSSPrevDlgRes.Status == PromptStatus.Cancel) return false;
                            
                        decimalPlaces = acSSPrevDlgRes.StringResult;
                    }

                    int dotPosition = sSizeOrStation.LastIndexOf('.');
                    if (dotPosition > 5)
                    {
                        // The "2" case trims only when more than two digits follow the dot. "STA.
                        // 10+25.4" stays as it is, because 10 is not less than 9 (its length 12
                        // minus 3).
                        if (decimalPlaces == "0") sSizeOrStation = sSizeOrStation.Remove(dotPosition);
                        else if (decimalPlaces == "2" && dotPosition < sSizeOrStation.Length - 3) sSizeOrStation = sSizeOrStation.Remove(dotPosition + 3);
                    }
                }

                C3DLabelStyleBuilder csb = new C3DLabelStyleBuilder();
                InitializeC3DLabelStyleProperties(ref csb, sNameOrPI, sSizeOrStation, sLabelState, isPanel);

                // No enabled part had text, so there is nothing to label. Nothing has been created
                // in the drawing yet.
                if (csb.LabelLines.Count == 0) return false;

                ObjectId styleId = ObjectId.Null;
                List<string> layerList = LabelUtility.GetLayerList();
                string labelName = GetLabelName(csb, isPanel, layerList);
                // Two signs labelled under the same settings and line shapes share one style,
                // because their encoded names match.
                if (!Active.NoteLabelStyles.Contains(labelName)) styleId = csb.CreateSignsLabelStyle(labelName);
                else styleId = GetLabelStyleId(labelName);
                if (styleId.IsNull) return false;

                SetLabelStyleProperties(styleId, isPanel, layerList);

                ObjectId labelObjId = NoteLabel.Create(Point3d.Origin, styleId, ObjectId.Null);

                // For posts, SetLabelLayer ignores this panel layer argument and uses
                // userLabelPostLayer.
                SetLabelLayer(labelObjId, isPanel, layerList, BelneVel.Properties.Settings.Default.userLabelPanelLayer);
                OverrideText(csb, labelObjId);
                // Both callers pass isXref false and a Null xrefId, so a "Sign" record holding the
                // sign's handle is written.
                AddLabelXrecord(labelObjId, signId, isXref, xrefId);

                Point3d insertPoint = new Point3d();
                LabelPlaceJig aJig = new LabelPlaceJig(labelObjId);
                string messageJig = aJig.Run(ref insertPoint);

                if (insertPoint.IsEqualTo(Point3d.Origin))
                {
                    //escape was pressed
                    if (!string.IsNullOrWhiteSpace(messageJig)) PeltelinSigns.DisplayMessage(messageJig, false);
                    RemoveLabels(new List<ObjectId> { labelObjId });
                    return false;
                }
                RemoveLabels(labelIds);
                // Xref labels are never grouped. Grouping also needs the userGroupPanels setting
                // and a non-blank group name.
                if (!string.IsNullOrWhiteSpace(groupName) && !isXref && BelneVel.Properties.Settings.Default.userGroupPanels)
                    AddLabelToGroup(groupName, labelObjId);

                Active.Editor.Regen();

                return true;
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("labelcmds - DrawC3DLabel: " + ex.Message);
            }
            return false;
        }
        /// <summary>
        /// Encodes every setting that shapes the style into its name, so a style is reused only
        /// when all of them match. Example: a panel with shapes on, text style Standard, a panel
        /// layer missing from the drawing, spacing 2, drag Left and lines shaped 1, 2, 0 gives
        /// "zzFSL¦Panel¦T¦Standard¦0¦2¦T¦O¦R¦N". An exception yields an empty string.
        /// </summary>
        private static string GetLabelName(C3DLabelStyleBuilder csb, bool isPanel, List<string> layerList)
        {
            try
            {
                var curLabelName = "zzFSL";
                //Panel: <panel/post¦><t/f¦><style-name¦><layer¦><spacing¦><true/false¦><RO¦>
                //Post:  <panel/post¦><t/f¦><style-name¦><layer¦><spacing¦><true/false¦><RO¦>

                if (isPanel)
                {
                    curLabelName += "¦Panel";
                    if (csb.AddShapes) curLabelName += "¦T";
                    else curLabelName += "¦F";

                    // Text style names longer than 100 characters contribute only their first 100
                    // characters.
                    if (BelneVel.Properties.Settings.Default.userLabelTextStyle.Length <= 100)
                        curLabelName = curLabelName + "¦" + BelneVel.Properties.Settings.Default.userLabelTextStyle;
                    else
                        curLabelName = curLabelName + "¦" + BelneVel.Properties.Settings.Default.userLabelTextStyle.Substring(0, 100);

                    // A layer missing from layerList is encoded as "0", matching the fallback that
                    // SetLabelStyleProperties applies to the style.
                    if (layerList.Contains(BelneVel.Properties.Settings.Default.userLabelPanelLayer))
                        curLabelName = curLabelName + "¦" + BelneVel.Properties.Settings.Default.userLabelPanelLayer;
                    else
                        curLabelName += "¦0";

                    curLabelName = curLabelName + "¦" + csb.Spacing.ToString();

                    if (csb.Drag) curLabelName += "¦T";
                    else curLabelName += "¦F";

                    foreach (var lline in csb.LabelLines)
                    {
                        // Any shape code other than NOSHAPE and ROUNDED is encoded as R.
                        if (lline.ShapeType == NOSHAPE) curLabelName += "¦N";
                        else if (lline.ShapeType == ROUNDED) curLabelName += "¦O";
                        else curLabelName += "¦R";
                    }
                }
                else
                {
                    // The post branch differs from the panel branch only in its kind marker and in
                    // using userLabelPostLayer.
                    curLabelName += "¦Post";
                    if (csb.AddShapes) curLabelName += "¦T";
                    else curLabelName += "¦F";

                    if (BelneVel.Properties.Settings.Default.userLabelTextStyle.Length <= 100)
                        curLabelName = curLabelName + "¦" + BelneVel.Properties.Settings.Default.userLabelTextStyle;
                    else
                        curLabelName = curLabelName + "¦" + BelneVel.Properties.Settings.Default.userLabelTextStyle.Substring(0, 100);

                    if (layerList.Contains(BelneVel.Properties.Settings.Default.userLabelPostLayer))
                        curLabelName = curLabelName + "¦" + BelneVel.Properties.Settings.Default.userLabelPostLayer;
                    else
                        curLabelName += "¦0";

                    curLabelName = curLabelName + "¦" + csb.Spacing.ToString();

                    if (csb.Drag) curLabelName += "¦T";
                    else curLabelName += "¦F";

                    foreach (var lline in csb.LabelLines)
                    {
                        if (lline.ShapeType == NOSHAPE) curLabelName += "¦N";
                        else if (lline.ShapeType == ROUNDED) curLabelName += "¦O";
                        else curLabelName += "¦R";
                    }
                }

                return curLabelName;
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("labelcmds - GetLabelName: " + ex.Message);
            }
            return string.Empty;
        }
        /// <summary>
        /// Reads the block reference's XData and appends each value whose text contains "PayItem=",
        /// minus its first eight characters (the length of "PayItem="), so "PayItem=ABC" adds
        /// "ABC". Values of eight characters or fewer, and values already in the list, are skipped.
        /// For a non-block entity the as-cast gives null, which ends in the catch with the list
        /// unchanged.
        /// </summary>
        internal static void GetEntityManagerPayItems(ObjectId blockId, ref List<string> payitems)
        {
            try
            {
                using (Transaction acTrans = Active.Database.TransactionManager.StartOpenCloseTransaction())
                {
                    var acBlk = acTrans.GetObject(blockId, OpenMode.ForRead) as BlockReference;

                    // A block with no XData at all is a normal case, and the list is left as it
                    // is.
                    if (acBlk.XData == null)
                    {
                        acTrans.Commit();
                        return;
                    }
                    ResultBufferEnumerator rbEnum = acBlk.XData.GetEnumerator();
                    while (rbEnum.MoveNext())
                    {
                        TypedValue typedVal = rbEnum.Current;
                        string s = typedVal.Value.ToString();
                        if (!s.Contains("PayItem=")) continue;
                        if (s.Length <= 8) continue;
                        s = s.Substring(8);

                        if (!payitems.Contains(s)) payitems.Add(s);
                    }

                    acTrans.Commit();
                }
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("labelcmds - GetEntityManagerPayItems: " + ex.Message);
            }
        }
        /// <summary>
        /// Searches the general note label styles one by one for an exact, case-sensitive name
        /// match. It returns Null when none matches or on error, and both draw methods then give
        /// up.
        /// </summary>
        internal static ObjectId GetLabelStyleId(string labelName)
        {
            try
            {
                using (Transaction acTrans = Active.Database.TransactionManager.StartOpenCloseTransaction())
                {
                    LabelStyleCollection labelStyleDlgs = Active.CivilDoc.Styles.LabelStyles.GeneralNoteLabelStyles;
                    foreach (ObjectId labelStyleDlgId in labelStyleDlgs)
                    {
                        LabelStyle labelStyleDlg = acTrans.GetObject(labelStyleDlgId, OpenMode.ForRead) as LabelStyle;
                        if (labelStyleDlg.Name == labelName)
                        {
                            var ret = labelStyleDlg.Id;
                            acTrans.Commit();
                            return ret;
                        }
                    }

                    acTrans.Commit();
                }
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("labelcmds - GetLabelStyleId: " + ex.Message);
            }

            return ObjectId.Null;
        }
        /// <summary>
        /// Opens the style for write and sets view-relative orientation and stacked text for the
        /// dragged state, then the layer and text style from settings. A layer not in layerList
        /// falls back to "0". A text style missing from the drawing's list leaves the style's
        /// current text style as it is.
        /// </summary>
        internal static void SetLabelStyleProperties(ObjectId styleId, bool isPanel, List<string> layerList)
        {
            try
            {
                using (Transaction acTrans = Active.Database.TransactionManager.StartOpenCloseTransaction())
                {
                    LabelStyle labelStyleDlg = acTrans.GetObject(styleId, OpenMode.ForWrite) as LabelStyle;

                    labelStyleDlg.Properties.Behavior.OrientationReference.Value = Autodesk.Civil.OrientationReferenceType.View;
                    labelStyleDlg.Properties.DraggedStateComponents.DisplayType.Value = Autodesk.Civil.LabelContentDisplayType.StackedText;

                    if (isPanel)
                    {
                        if (layerList.Contains(BelneVel.Properties.Settings.Default.userLabelPanelLayer))
                            labelStyleDlg.Properties.Label.Layer.Value = BelneVel.Properties.Settings.Default.userLabelPanelLayer;
                        else
                            labelStyleDlg.Properties.Label.Layer.Value = "0";
                    }
                    else
                    {
                        if (layerList.Contains(BelneVel.Properties.Settings.Default.userLabelPostLayer))
                            labelStyleDlg.Properties.Label.Layer.Value = BelneVel.Properties.Settings.Default.userLabelPostLayer;
                        else
                            labelStyleDlg.Properties.Label.Layer.Value = "0";
                    }

                    if (LabelUtility.GetTextStylesList().Contains(BelneVel.Properties.Settings.Default.userLabelTextStyle))
                        labelStyleDlg.Properties.Label.TextStyle.Value = BelneVel.Properties.Settings.Default.userLabelTextStyle;

                    acTrans.Commit();
                }
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("labelcmds - SetLabelStyleProperties: " + ex.Message);
            }
        }
        /// <summary>
        /// Sets the layer of the label entity itself. The panel branch uses the layerName argument,
        /// so the count label can use its own layer, while the post branch always uses
        /// userLabelPostLayer. In both branches a missing layer falls back to "0".
        /// </summary>
        internal static void SetLabelLayer(ObjectId noteId, bool isPanel, List<string> layerList, string layerName)
        {
            try
            {
                using (Transaction acTrans = Active.Database.TransactionManager.StartOpenCloseTransaction())
                {
                    NoteLabel note = (NoteLabel)acTrans.GetObject(noteId, OpenMode.ForWrite);

                    if (isPanel)
                    {
                        if (layerList.Contains(layerName))
                            note.Layer = layerName;
                        else
                            note.Layer = "0";
                    }
                    else
                    {
                        if (layerList.Contains(BelneVel.Properties.Settings.Default.userLabelPostLayer))
                            note.Layer = BelneVel.Properties.Settings.Default.userLabelPostLayer;
                        else
                            note.Layer = "0";
                    }

                    acTrans.Commit();
                }
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("labelcmds - SetLabelLayer: " + ex.Message);
            }
        }
        internal static void OverrideText(C3DLabelStyleBuilder csb, ObjectId noteId)
        {
            try
            {
                using (Transaction acTrans = Active.Database.TransactionManager.StartOpenCloseTransaction())
                {
                    var note = (NoteLabel)acTrans.GetObject(noteId, OpenMode.ForWrite);
                    var textIds = note.GetTextComponentIds();
                    foreach (ObjectId textId in textIds)
                    {
                        var textComp = (Autodesk.Civil.DatabaseServices.Styles.LabelStyleTextComponent)
                            acTrans.GetObject(textId, OpenMode.ForWrite);

                        // n counts lines from 0 while the component names count from 1, hence n +
                        // 1.
                        var n = 0;
                        foreach (var cur in csb.LabelLines)
                        {
                            if (textComp.Name == "L" + (n + 1).ToString())
                            {
                                note.SetTextComponentOverride(textId, cur.LabelText);
                                break;

                            }
                            n++;
                        }
                    }
                    acTrans.Commit();
                }
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("labelcmds - OverrideText: " + ex.Message);
            }
        }

        /// <summary>
        /// Scans model space for general note labels whose "PostLabelCount" xrecord has the group
        /// name as its first value, comparing without regard to case. A blank group name returns an
        /// empty list, so no old labels get replaced. Errors also give an empty list.
        /// </summary>
        internal static List<ObjectId> GetPostLabelCountLabels(string groupName)
        {
            try
            {
                using (Transaction acTrans = Active.Database.TransactionManager.StartOpenCloseTransaction())
                {
                    var labels = new List<ObjectId>();

                    if (string.IsNullOrWhiteSpace(groupName))
                    {
                        acTrans.Commit();
                        return labels;
                    }

                    var acTable = (BlockTable)acTrans.GetObject(Active.Database.BlockTableId, OpenMode.ForRead);
                    var space = (BlockTableRecord)acTrans.GetObject(acTable[BlockTableRecord.ModelSpace], OpenMode.ForRead);

                    foreach (ObjectId entId in space)
                    {
                        // Checking the DXF class name on the ObjectId skips opening entities that
                        // are not note labels.
                        if (entId.ObjectClass.DxfName != "AECC_GENERAL_NOTE_LABEL") continue;
                        var ent = (Entity)acTrans.GetObject(entId, OpenMode.ForRead);
                        var extDicId = ent.ExtensionDictionary;
                        if (extDicId.IsNull) continue;
                        var extensionDictionary = (DBDictionary)acTrans.GetObject(extDicId, OpenMode.ForRead);
                        if (!extensionDictionary.Contains("PostLabelCount")) continue;
                        var rec = (Xrecord)acTrans.GetObject(extensionDictionary.GetAt("PostLabelCount"), OpenMode.ForRead);
                        var data = rec.Data.AsArray();
                        if (data.Length == 0) continue;
                        if (!String.Equals(data[0].Value.ToString(), groupName, StringComparison.OrdinalIgnoreCase)) continue;
                        labels.Add(ent.Id);
                    }

                    acTrans.Commit();
                    return labels;
                }
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("labelcmds - GetPostLabelCountLabels: " + ex.Message);
            }
            return new List<ObjectId>();
        }

        /// <summary>
        /// Stores the group name as a single text value under the "PostLabelCount" key of the
        /// label's extension dictionary. That is the exact key and position GetPostLabelCountLabels
        /// reads.
        /// </summary>
        internal static void AddPostLabelCountXrecord(ObjectId noteId, string groupName)
        {
            try
            {
                using (Transaction acTrans = Active.Database.TransactionManager.StartOpenCloseTransaction())
                {
                    var note = (NoteLabel)acTrans.GetObject(noteId, OpenMode.ForWrite);

                    note.CreateExtensionDictionary();
                    DBDictionary extensionDictionary =
                        (DBDictionary)acTrans.GetObject(note.ExtensionDictionary, OpenMode.ForWrite);

                    Xrecord recordPostLabelCountGroupName = new Xrecord();

                    ResultBuffer rb = new ResultBuffer();
                    rb.Add(new TypedValue((int)DxfCode.Text, groupName));

                    recordPostLabelCountGroupName.Data = rb;
                    extensionDictionary.SetAt("PostLabelCount", recordPostLabelCountGroupName);
                    // The new Xrecord is registered with the transaction after SetAt, so it is
                    // committed along with the dictionary.
                    acTrans.AddNewlyCreatedDBObject(recordPostLabelCountGroupName, true);

                    acTrans.Commit();
                }
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("labelcmds - AddPostLabelCountXrecord: " + ex.Message);
            }
        }
        /// <summary>
        /// Ties a label to its sign by handle in the label's extension dictionary. Key "Sign" holds
        /// one handle; key "SignXref" holds the xref's handle followed by the sign's. Handles,
        /// unlike ObjectIds, persist when the drawing is saved and reopened.
        /// </summary>
        internal static void AddLabelXrecord(ObjectId noteId, ObjectId signId, bool isXref, ObjectId xrefId)
        {
            try
            {
                using (Transaction acTrans = Active.Database.TransactionManager.StartOpenCloseTransaction())
                {
                    var note = (NoteLabel)acTrans.GetObject(noteId, OpenMode.ForWrite);

                    note.CreateExtensionDictionary();
                    DBDictionary extensionDictionary =
                        (DBDictionary)acTrans.GetObject(note.ExtensionDictionary, OpenMode.ForWrite);

                    Xrecord recordD = new Xrecord();

                    ResultBuffer rb = new ResultBuffer();

                    Entity xrefSign = null;
                    // The xref entity is opened only when an id is given. The xref branch
                    // dereferences it, so isXref true needs a non-null xrefId.
                    if (!xrefId.IsNull) xrefSign = (Entity)acTrans.GetObject(xrefId, OpenMode.ForRead);
                    Entity sign = (Entity)acTrans.GetObject(signId, OpenMode.ForRead);

                    if (!isXref)
                    {
                        rb.Add(new TypedValue((int)DxfCode.Handle, sign.Handle));
                        recordD.Data = rb;
                        extensionDictionary.SetAt("Sign", recordD);
                        acTrans.AddNewlyCreatedDBObject(recordD, true);
                    }
                    else
                    {
                        rb.Add(new TypedValue((int)DxfCode.Handle, xrefSign.Handle));
                        rb.Add(new TypedValue((int)DxfCode.Handle, sign.Handle));
                        recordD.Data = rb;
                        extensionDictionary.SetAt("SignXref", recordD);
                        acTrans.AddNewlyCreatedDBObject(recordD, true);
                    }
                    acTrans.Commit();
                }
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("labelcmds - AddLabelXrecord: " + ex.Message);
            }
        }
        /// <summary>
        /// Erases every listed label in one transaction, and an empty list commits with nothing
        /// erased. A failure is logged and stops the loop at that id, before Commit.
        /// </summary>
        internal static void RemoveLabels(List<ObjectId> labelIds)
        {
            try
            {
                using (Transaction acTrans = Active.Database.TransactionManager.StartOpenCloseTransaction())
                {
                    foreach (ObjectId id in labelIds)
                    {
                        Entity ent = (Entity)acTrans.GetObject(id, OpenMode.ForWrite);
                        ent.Erase();
                    }

                    acTrans.Commit();
                }
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("labelcmds - RemoveLabels: " + ex.Message);
            }
        }
        /// <summary>
        /// Appends the second value of the entity's "PostCombined" xrecord to names, if the entity
        /// has such a record. Without an extension dictionary or that record, the list is
        /// unchanged.
        /// </summary>
        internal static void GetCombinedPayItemNames(ObjectId entityId, ref List<string> names)
        {
            try
            {
                using (Transaction acTrans = Active.Database.TransactionManager.StartOpenCloseTransaction())
                {                    
                    Entity ent = (Entity)acTrans.GetObject(entityId, OpenMode.ForRead);
                    ObjectId extDicId = ent.ExtensionDictionary;
                    if (!extDicId.IsNull)
                    {
                        DBDictionary extensionDictionary = (DBDictionary)acTrans.GetObject(extDicId, OpenMode.ForRead);
                        if (extensionDictionary.Contains("PostCombined"))
                        {
                            Xrecord record = (Xrecord)acTrans.GetObject(extensionDictionary.GetAt("PostCombined"), OpenMode.ForRead);
                            TypedValue[] values = record.Data.AsArray();
                            names.Add(values[1].Value.ToString());
                        }
                    }                    
                    acTrans.Commit();
                }
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("labelcmds - GetCombinedPayItemNames: " + ex.Message);
            }
        }

        //--> Jigs for jig methods
        /// <summary>
        /// Jig for selecting sign
        /// </summary>
        public class LabelSelectJig
        {
            /// <summary>
            /// Selects panel or post handling for indexing, for the prompt and for which hover
            /// window is used.
            /// </summary>
            private bool isPanel;
            /// <summary>
            /// Cursor position in screen pixels; the hover window is moved to this point.
            /// </summary>
            private System.Drawing.Point screenPoint = System.Drawing.Point.Empty;
            /// <summary>
            /// Extents index of all candidate signs. It is filled once in the constructor and
            /// queried on each cursor move.
            /// </summary>
            private SignsInfo signsInfo = new SignsInfo();
            /// <summary>
            /// Both windows are created whatever the mode. Only the one matching isPanel is shown,
            /// and Finished closes both.
            /// </summary>
            private WindowPanel windowPanel = null;
            private WindowPost windowPost = null;

            /// <summary>
            /// Jig sign selection
            /// </summary>
            /// <param name="_isPanel"></param>
            public LabelSelectJig(bool _isPanel)
            {
                // All candidate signs are indexed up front, so each cursor move is a lookup in
                // memory rather than a database scan. A failure is logged and leaves the jig with
                // whatever had been indexed so far.
                try
                {
                    isPanel = _isPanel;
                    windowPanel = new WindowPanel();
                    windowPost = new WindowPost();
                    GetSigns(isPanel);                    
                }
                catch (Exception ex)
                {
                    LoggerUtility.Log("labelcmds - LabelSelectJig: " + ex.Message);
                }
            }

            /// <summary>
            /// Runs the jig
            /// </summary>
            /// <param name="insertPoint">result insert point from running jig</param>
            /// <returns>return message from running jig</returns>
            public string Run(ref Point3d insertPoint)
            {
                try
                {
                    Active.Editor.PointMonitor += PeltelinSigns.DoNothing; //For whatever reason,
                    // Removing the handler before adding it keeps a single subscription if the
                    // handler was still attached.
                    Active.Editor.PointMonitor -= PointMonitor;        //if you don't have
                    Active.Editor.PointMonitor += PointMonitor;        //this line here, the
                    Active.Editor.PointMonitor -= PeltelinSigns.DoNothing; //tooltip does not display.

                    string prompt = "";
                    if (isPanel) prompt = "\nSelect Panel:";
                    else prompt = "\nSelect Post:";

                    PromptEntityOptions peOptions = new PromptEntityOptions(prompt);
                    // The pick is a plain entity prompt. While it waits, the point monitor feeds
                    // the hover window.
                    PromptEntityResult peResult = Active.Editor.GetEntity(peOptions);

                    if (peResult.Status != PromptStatus.OK)
                    {
                        // A cancelled or failed pick reports Point3d.Origin, which the callers
                        // treat as escape.
                        insertPoint = Point3d.Origin;
                        return string.Empty;
                    }
                    insertPoint = peResult.PickedPoint;
                    // Looking up the picked point sets SignCurrent to the sign under the click
                    // itself, so SignId matches the click and not the last hover position.
                    UpdatePosition(peResult.PickedPoint);
                    return string.Empty;
                }
                catch (Exception ex)
                {
                    LoggerUtility.Log("labelcmds - Run: " + ex.Message);
                }
                finally
                {
                    // Detaches the monitor in every case, so the hover window stops following the
                    // cursor once the prompt ends.
                    Active.Editor.PointMonitor += PeltelinSigns.DoNothing;
                    Active.Editor.PointMonitor -= PointMonitor;
                    Active.Editor.PointMonitor -= PeltelinSigns.DoNothing;
                }
                return string.Empty;
            }
            /// <summary>
            /// The editor calls this on each cursor move during the prompt. ComputedPoint is the
            /// point after snaps and tracking.
            /// </summary>
            internal void PointMonitor(object sender, PointMonitorEventArgs e)
            {
                UpdatePosition(e.Context.ComputedPoint);
            }
            internal void UpdatePosition(Point3d point)
            {
                try
                {
                    // GetBlock also updates SignCurrent, and clears it when the point is over no
                    // sign.
                    bool hasBlock = signsInfo.GetBlock(point.X, point.Y);
                    if (!hasBlock)
                    {
                        // Only the window for the current mode is hidden.
                        if (isPanel && windowPanel.Visibility != System.Windows.Visibility.Hidden) windowPanel.Hide();
                        else if (!isPanel && windowPost.Visibility != System.Windows.Visibility.Hidden) windowPost.Hide();
                        return;
                    }

                    // Cursor.Position is in screen coordinates, unlike the drawing point used for
                    // the lookup.
                    screenPoint = Cursor.Position;
                    if (isPanel)
                    {
                        string pi = string.Empty;
                        // A panel with no combined pay item shows an empty pay item field.
                        if (signsInfo.SignCurrent.PayItems.Count > 0) pi = signsInfo.SignCurrent.PayItems[0];
                        windowPanel.SetText(signsInfo.SignCurrent.PanelName, signsInfo.SignCurrent.Size, pi, signsInfo.SignCurrent.Assembly, signsInfo.SignCurrent.Alignment);
                        windowPanel.Move(screenPoint.X, screenPoint.Y);
                        if (windowPanel.Visibility != Visibility.Visible)
                        {
                            // Showing the window moves focus away from the drawing, so focus is
                            // handed back to the drawing view.
                            Applic.ShowModelessWindow(null, windowPanel, false);
                            Autodesk.AutoCAD.Internal.Utils.SetFocusToDwgView();
                        }
                    }
                    else
                    {
                        windowPost.SetText(signsInfo.SignCurrent.PayItems, signsInfo.SignCurrent.Station, signsInfo.SignCurrent.Assembly, signsInfo.SignCurrent.Alignment);
                        windowPost.Move(screenPoint.X, screenPoint.Y);
                        if (windowPost.Visibility != Visibility.Visible)
                        {
                            Applic.ShowModelessWindow(null, windowPost, false);
                            Autodesk.AutoCAD.Internal.Utils.SetFocusToDwgView();
                        }
                    }
                }
                catch (Exception ex)
                {
                    LoggerUtility.Log("labelcmds - UpdatePosition: " + ex.Message);
                }
            }

            /// <summary>
            /// Walks every block reference from PeltelinSigns.GetIds("INSERT") and indexes those
            /// with the mode's xrecord and a placement bound, storing the min, mid and max of their
            /// extents. Example: extents from (0,0) to (10,4) store X 0, 5, 10 and Y 0, 2, 4.
            /// Panels carry their combined pay item; posts carry their own pay item, then their
            /// XData pay items and their station.
            /// </summary>
            private void GetSigns(bool isPanel)
            {
                try
                {
                    List<ObjectId> blockIds = PeltelinSigns.GetIds("INSERT");

                    foreach (ObjectId id in blockIds)
                    {
                        string alignment = PeltelinSigns.GetAlignmentNameFromSign(id);
                        if (isPanel && PeltelinSigns.ContainsXrecord(id, "Panel"))
                        {
                            // A block without bounds from PlacementGuide cannot be hit-tested, so
                            // it is left out.
                            if (!PlacementGuide.HasBounds(id)) continue;
                            Extents3d ext = PlacementGuide.GetExtents(id);
                            List<string> payItems = new List<string>();
                            LabelCommands.GetCombinedPayItemNames(id, ref payItems);
                            TypedValue[] tvArr = PeltelinSigns.GetXrecordValues(id, "Panel");

                            signsInfo.AddPanel(id, alignment, tvArr[0].Value.ToString(),
                                                tvArr[3].Value.ToString(), tvArr[5].Value.ToString(),
                                                PeltelinSigns.appSettings.GetLabelStateText(tvArr[6].Value.ToString()), 
                                                payItems,
                                                ext.MinPoint.X, (ext.MinPoint.X + ext.MaxPoint.X) / 2, ext.MaxPoint.X,
                                                ext.MinPoint.Y, (ext.MinPoint.Y + ext.MaxPoint.Y) / 2, ext.MaxPoint.Y);
                        }
                        else if (!isPanel && PeltelinSigns.ContainsXrecord(id, "Post"))
                        {
                            if (!PlacementGuide.HasBounds(id)) continue;
                            Extents3d ext = PlacementGuide.GetExtents(id);
                            TypedValue[] tvArr = PeltelinSigns.GetXrecordValues(id, "Post");
                            List<string> payItems = new List<string>();
                            payItems.Add(tvArr[1].Value.ToString());
                            LabelCommands.GetEntityManagerPayItems(id, ref payItems);
                            string station = PeltelinSigns.GetStation(id);

                            signsInfo.AddPost(id, alignment, tvArr[0].Value.ToString(), payItems,
                                                PeltelinSigns.appSettings.GetLabelStateText(tvArr[4].Value.ToString()), station,
                                                ext.MinPoint.X, (ext.MinPoint.X + ext.MaxPoint.X) / 2, ext.MaxPoint.X,
                                                ext.MinPoint.Y, (ext.MinPoint.Y + ext.MaxPoint.Y) / 2, ext.MaxPoint.Y);
                        }
                    }
                }
                catch (Exception ex)
                {
                    LoggerUtility.Log("labelcmds - GetSigns: " + ex.Message);
                }
            }
            /// <summary>
            /// Closes the info windows when the jig is done
            /// </summary>
            public void Finished()
            {
                try
                {
                    if (windowPanel != null) windowPanel.Close();
                    if (windowPost != null) windowPost.Close();
                }
                catch (Exception ex)
                {
                    LoggerUtility.Log("labelcmds - Finished: " + ex.Message);
                }
            }

            /// <summary>
            /// Returns selected sign's ID
            /// </summary>
            public ObjectId SignId
            {
                get
                {
                    // This is Null when the last lookup found no sign, including when the
                    // constructor indexed nothing.
                    if (signsInfo.SignCurrent != null)
                        return signsInfo.SignCurrent.SignId;
                    else
                        return ObjectId.Null;
                }                
            }

            /// <summary>
            /// Holds the extents index and the result of the last point lookup.
            /// </summary>
            private class SignsInfo
            {
                /// <summary>
                /// List of SignInfo
                /// </summary>
                private List<SignInfo> Signs { get; set; }

                /// <summary>
                /// Current SignInfo for sign found on point
                /// </summary>
                public SignInfo SignCurrent { get; set; }
                
                public SignsInfo()
                {
                    Signs = new List<SignInfo>();
                }

                /// <summary>
                ///Add a sign panel to SignsInfo
                /// </summary>
                /// <param name="panelId">Panel ObjectId</param>
                /// <param name="alignment">sign alignment</param>
                /// <param name="assembly">sign assembly</param>
                /// <param name="panelName">panel name/payitem</param>
                /// <param name="size">panel size</param>
                /// <param name="state">label state</param>
                /// <param name="payItems">combined payitem list</param>
                /// <param name="minX">sign extent min X</param>
                /// <param name="midX">sign extent mid X</param>
                /// <param name="maxX">sign extent max X</param>
                /// <param name="minY">sign extent min Y</param>
                /// <param name="midY">sign extent mid Y</param>
                /// <param name="maxY">sign extent max Y</param>
                public void AddPanel(ObjectId panelId, string alignment, string assembly, string panelName, string size, string state, List<string> payItems,
                    double minX, double midX, double maxX, double minY, double midY, double maxY)
                {
                    try
                    {
                        var sign = new SignInfo();
                        sign.SignId = panelId;
                        sign.Alignment = alignment;
                        sign.Assembly = assembly;
                        sign.PanelName = panelName;
                        sign.Size = size;
                        sign.State = state;
                        sign.PayItems = payItems;

                        sign.MinX = minX; sign.MidX = midX; sign.MaxX = maxX;
                        sign.MinY = minY; sign.MidY = midY; sign.MaxY = maxY;

                        Signs.Add(sign);
                    }
                    catch (Exception ex)
                    {
                        LoggerUtility.Log("labelcmds - AddPanel: " + ex.Message);
                    }
                }
                /// <summary>
                /// Posts get no panel name or size. An empty or null station is stored as "N/A" for
                /// the hover window.
                /// </summary>
                public void AddPost(ObjectId postId, string alignment, string assembly, List<string> payItems, string state, string station, 
                    double minX, double midX, double maxX, double minY, double midY, double maxY)
                {
                    try
                    {
                        var sign = new SignInfo();
                        sign.SignId = postId;
                        sign.Alignment = alignment;
                        sign.Assembly = assembly;
                        sign.PayItems = payItems;
                        sign.State = state;
                        if (!string.IsNullOrEmpty(station)) sign.Station = station;
                        else sign.Station = "N/A";

                        sign.MinX = minX; sign.MidX = midX; sign.MaxX = maxX;
                        sign.MinY = minY; sign.MidY = midY; sign.MaxY = maxY;

                        Signs.Add(sign);
                    }
                    catch (Exception ex)
                    {
                        LoggerUtility.Log("labelcmds - AddPost: " + ex.Message);
                    }
                }

                /// <summary>
                /// Get sign on point
                /// </summary>
                /// <param name="x">point x coordinate</param>
                /// <param name="y">point y coordinate</param>
                /// <returns>return if sign is on point</returns>
                public bool GetBlock(double x, double y)
                {
                    // Keeps the signs whose extents contain the point, edges included, then takes
                    // the one whose centre is nearest by |dx| + |dy|. Example: at (5,5), a sign
                    // centred at (4,4) scores 2 and one at (6,8) scores 4, so the first wins.
                    // OrderBy is stable, so on a tie the sign indexed first wins.
                    try
                    {                        
                        var tempSigns = new List<SignInfo>();
                        // SignCurrent is cleared first, so a miss or an exception leaves no stale
                        // sign selected.
                        SignCurrent = null;
                        foreach (SignInfo a in Signs)
                        {
                            if (a.MinX > x || a.MaxX < x) continue;
                            if (a.MinY > y || a.MaxY < y) continue;
                            tempSigns.Add(a);
                        }
                        if (tempSigns.Count == 0) return false;
                        tempSigns = tempSigns.OrderBy(a => (Math.Abs(a.MidX - x)) + (Math.Abs(a.MidY - y))).ToList();
                        SignCurrent = tempSigns.First();

                        return true;
                    }
                    catch (Exception ex)
                    {
                        LoggerUtility.Log("labelcmds - GetBlock: " + ex.Message);
                    }
                    return false;
                }

                /// <summary>
                /// Plain record of one indexed sign. Min and Max bound the hit test, and Mid ranks
                /// overlapping hits.
                /// </summary>
                public class SignInfo
                {
                    public ObjectId SignId { get; set; }
                    public string Alignment { get; set; }
                    public string Assembly { get; set; }
                    public string PanelName { get; set; }
                    public List<string> PayItems { get; set; }
                    public string Size { get; set; }
                    public string State { get; set; }
                    public string Station { get; set; }

                    public double MinX { get; set; }
                    public double MidX { get; set; }
                    public double MaxX { get; set; }
                    public double MinY { get; set; }
                    public double MidY { get; set; }
                    public double MaxY { get; set; }
                }
            }
        }
        /// <summary>
        /// Jig for selecting label placement
        /// </summary>
        public class LabelPlaceJig
        {
            /// <summary>
            /// The note label this jig moves. It is already stored in the database when the jig is
            /// built.
            /// </summary>
            private ObjectId labelId;

            /// <summary>
            /// Jig label placement
            /// </summary>
            /// <param name="_labelId">Label's ObjectId</param>
            public LabelPlaceJig(ObjectId _labelId)
            {
                labelId = _labelId;
            }

            /// <summary>
            /// Runs the jig
            /// </summary>
            /// <param name="insertPoint">result insert point from running jig</param>
            /// <returns>return message from running jig</returns>
            public string Run(ref Point3d insertPoint)
            {
                // While GetPoint waits, the point monitor drags the label with the cursor. With
                // AllowNone false, an empty Enter is not accepted as an answer.
                try
                {
                    Active.Editor.PointMonitor += PeltelinSigns.DoNothing; //For whatever reason,
                    Active.Editor.PointMonitor -= PointMonitor;        //if you don't have
                    Active.Editor.PointMonitor += PointMonitor;        //this line here, the
                    Active.Editor.PointMonitor -= PeltelinSigns.DoNothing; //tooltip does not display.

                    PromptPointOptions ppOpts = new PromptPointOptions("\nPlace label: ");
                    ppOpts.AllowNone = false;
                    PromptPointResult ppRes = Active.Editor.GetPoint(ppOpts);

                    if (ppRes.Status != PromptStatus.OK)
                    {
                        // Cancel reports Point3d.Origin. The label then stays where the last
                        // cursor move left it until the caller erases it.
                        insertPoint = Point3d.Origin;
                        return string.Empty;
                    }
                    insertPoint = ppRes.Value;
                    // Moves the label onto the picked point itself, not the last monitored
                    // position.
                    UpdatePosition(ppRes.Value);
                    return string.Empty;
                }
                catch (Exception ex)
                {
                    LoggerUtility.Log("labelcmds - Run: " + ex.Message);
                }
                finally
                {
                    Active.Editor.PointMonitor += PeltelinSigns.DoNothing;
                    Active.Editor.PointMonitor -= PointMonitor;
                    Active.Editor.PointMonitor -= PeltelinSigns.DoNothing;
                }
                return string.Empty;
            }
            internal void PointMonitor(object sender, PointMonitorEventArgs e)
            {
                UpdatePosition(e.Context.ComputedPoint);
            }
            /// <summary>
            /// Moves the label by the difference between the target point and its current
            /// LabelLocation. Example: a label at the origin with the cursor at (10,5,0) is moved
            /// by (10,5,0); a following call at (12,5,0) moves it by (2,0,0). Each call commits its
            /// own transaction.
            /// </summary>
            internal void UpdatePosition(Point3d point)
            {
                try
                {
                    using (Transaction acTrans = Active.Database.TransactionManager.StartOpenCloseTransaction())
                    {
                        Label alabel = (Label)acTrans.GetObject(labelId, OpenMode.ForWrite);
                        Vector3d delta = point - alabel.LabelLocation;
                        Matrix3d displacement = Matrix3d.Displacement(delta);
                        alabel.TransformBy(displacement);
                        acTrans.Commit();
                    }
                }
                catch (Exception ex)
                {
                    LoggerUtility.Log("labelcmds - UpdatePosition: " + ex.Message);
                }
            }
        }
    }
}
