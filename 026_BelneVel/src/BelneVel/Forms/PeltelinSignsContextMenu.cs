/*
 * Adds a PELTELIN Signs submenu to the right-click menu for sign panels, posts, connector lines
 * and sign note labels. One Popup handler serves all three registered extensions. On every popup
 * it rebuilds the menu from the implied selection, reading each object's xrecords to find the
 * assembly it belongs to, and offers items only when the whole selection resolves to exactly one
 * assembly name. The name, the panel-or-post flag and the id lists are kept in static fields, so
 * each click handler acts on the selection seen by the most recent popup.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.Windows;
using Autodesk.Civil.DatabaseServices;
using BelneVel;
using System;
using System.Collections.Generic;
using System.Linq;

namespace BelneVel.Forms
{
    /// <summary>
    /// This module provides context menu functionality for PELTELIN signs
    /// </summary>
    internal static class PeltelinSignsContextMenu
    {
        /// <summary>
        /// Set only when the panel/post menu is built; Label_Click uses it to choose between the
        /// panel and the post label command.
        /// </summary>
        private static bool isPanel = true;
        /// <summary>
        /// The single assembly shared by the current selection, or empty when the last popup found
        /// none; every click handler passes it on.
        /// </summary>
        private static string assemblyName = string.Empty;

        /// <summary>
        /// Ids from the last popup, sorted by kind; Label_Click reads panelIds and postIds.
        /// </summary>
        static List<ObjectId> panelIds;
        static List<ObjectId> postIds;
        static List<ObjectId> labelIds;
        static List<ObjectId> lineIds;

        /// <summary>
        /// Attaches an event handler to populate the right click context menu events.
        /// </summary>
        public static void AddContextMenu()
        {
            try
            {
                // There is one extension per object class registered below, and all share the same
                // Popup handler, so the menu content depends only on the selection, not on which
                // object was right-clicked.
                var cm1 = new ContextMenuExtension();
                cm1.Title = "PELTELIN Signs";
                cm1.Popup += new EventHandler(ContextMenu_Popup);

                var cm2 = new ContextMenuExtension();
                cm2.Title = "PELTELIN Signs";
                cm2.Popup += new EventHandler(ContextMenu_Popup);

                var cm3 = new ContextMenuExtension();
                cm3.Title = "PELTELIN Signs";
                cm3.Popup += new EventHandler(ContextMenu_Popup);

                // block reference for the sign panel or post
                Application.AddObjectContextMenuExtension(RXObject.GetClass(typeof(BlockReference)), cm1);
                // line is for connector
                Application.AddObjectContextMenuExtension(RXObject.GetClass(typeof(Line)), cm2);

                // Label covers Civil labels; the popup narrows these to general note labels that
                // carry a Sign xrecord.
                Application.AddObjectContextMenuExtension(RXObject.GetClass(typeof(Label)), cm3);
            }
            catch (System.Exception ex)
            {
                LoggerUtility.Log("ContextMenuExt - AddContextMenu: " + ex.Message);
            }
        }

        private static void ContextMenu_Popup(object sender, EventArgs e)
        {
            try {

                // These are reset on each popup so that a click acts only on the selection that
                // produced the menu, never on an earlier one.
                panelIds = new List<ObjectId>();
                postIds = new List<ObjectId>();
                labelIds = new List<ObjectId>();
                lineIds = new List<ObjectId>();

                assemblyName = string.Empty;

                var contextMenu = (ContextMenuExtension)sender;
                if (contextMenu == null)
                    return;

                // Clear menu
                contextMenu.MenuItems.Clear();

                // Get implied selection
                PromptSelectionResult psr = Active.Editor.SelectImplied();

                // Without a pickfirst selection the menu stays empty, because it was cleared
                // above.
                if (psr.Status == PromptStatus.OK)
                {
                    // Get selection set
                    SelectionSet ss = psr.Value;

                    // Get selected object ids
                    ObjectId[] ids = ss.GetObjectIds();

                    // A List to track assemblyNames. (This is for not allowing mixed objects and enforcing single selection.)
                    List<string> panelNames = new List<string>();
                    List<string> postNames = new List<string>();
                    List<string> connectorNames = new List<string>();
                    List<string> labelNames = new List<string>();

                    // The document lock and open-close transaction cover the label and line reads;
                    // committing writes nothing, because every object is opened for read.
                    using (Active.Document.LockDocument())
                    {
                        using (Transaction tr = Active.Database.TransactionManager.StartOpenCloseTransaction())
                        {
                            // iterate each object in the selection
                            foreach (ObjectId id in ids)
                            {
                                // Block references are sorted by xrecord: Panel is checked before
                                // Post, and a block with neither is ignored. Names are
                                // de-duplicated here, but every id is kept.
                                if (id.ObjectClass.DxfName == "INSERT")
                                {
                                    if (PeltelinSigns.ContainsXrecord(id, "Panel"))
                                    {
                                        string panelName = PeltelinSigns.GetPanelAssemblyNameXrecord(id);
                                        if (!panelNames.Contains(panelName))
                                            panelNames.Add(panelName);

                                        panelIds.Add(id);
                                    }
                                    else if (PeltelinSigns.ContainsXrecord(id, "Post"))
                                    {
                                        string postName = PeltelinSigns.GetPostAssemblyNameXrecord(id);
                                        if (!postNames.Contains(postName))
                                            postNames.Add(postName);

                                        postIds.Add(id);
                                    }
                                }
                                else if (id.ObjectClass.DxfName == "AECC_GENERAL_NOTE_LABEL")
                                {
                                    // The first value of a label's Sign xrecord is the hex handle
                                    // of a panel, and the label is counted under that panel's
                                    // assembly; labels without an extension dictionary or a Sign
                                    // entry are skipped.
                                    var label = (NoteLabel)tr.GetObject(id, OpenMode.ForRead);
                                    ObjectId extId = label.ExtensionDictionary;

                                    if (extId.IsNull)
                                    {
                                        continue;
                                    }

                                    var extDict = (DBDictionary)tr.GetObject(extId, OpenMode.ForRead);
                                    if (!extDict.Contains("Sign"))
                                    {
                                        continue;
                                    }

                                    var xrecord = (Xrecord)tr.GetObject(extDict.GetAt("Sign"), OpenMode.ForRead);
                                    var data = xrecord.Data.AsArray();
                                    // The handle text is parsed in base 16, e.g. "2A3F" becomes
                                    // 10815. Text that is not hex throws, and the catch below ends
                                    // the popup with an empty menu.
                                    Handle handle = new Handle(Convert.ToInt64(data[0].Value.ToString(), 16));
                                    ObjectId fromId = Active.Database.GetObjectId(false, handle, 0);
                                    if (fromId.IsNull || !fromId.IsValid || fromId.IsErased || fromId.IsEffectivelyErased)
                                    {
                                        continue;
                                    }

                                    // This local hides the static assemblyName field, which stays
                                    // empty here until a menu is built.
                                    string assemblyName = PeltelinSigns.GetPanelAssemblyNameXrecord(fromId);
                                    labelNames.Add(assemblyName);
                                    labelIds.Add(id);

                                }
                                else if (id.ObjectClass.DxfName == "LINE")
                                {
                                    var line = (Line)tr.GetObject(id, OpenMode.ForRead);
                                    ObjectId extId = line.ExtensionDictionary;

                                    if (extId.IsNull)
                                    {
                                        continue;
                                    }

                                    var extDict = (DBDictionary)tr.GetObject(extId, OpenMode.ForRead);
                                    if (!extDict.Contains("Connector"))
                                    {
                                        continue;
                                    }

                                    var xrecord = (Xrecord)tr.GetObject(extDict.GetAt("Connector"), OpenMode.ForRead);
                                    var data = xrecord.Data.AsArray();
                                    // If value 0 is blank, the handle in value 1 is used;
                                    // otherwise, if value 2 is blank, the handle in value 3 is
                                    // used. If neither is blank, connectorId stays Null and the
                                    // line is skipped below.
                                    ObjectId connectorId = ObjectId.Null;

                                    // first post or panel, or both
                                    if (string.IsNullOrWhiteSpace(data[0].Value.ToString()))
                                    {
                                        Handle handle = new Handle(Convert.ToInt64(data[1].Value.ToString(), 16));
                                        // A handle that is not found leaves no valid id, which the
                                        // check below rejects.
                                        Active.Database.TryGetObjectId(handle, out connectorId);
                                    }
                                    else if (string.IsNullOrWhiteSpace(data[2].Value.ToString()))
                                    {
                                        Handle handle = new Handle(Convert.ToInt64(data[3].Value.ToString(), 16));
                                        Active.Database.TryGetObjectId(handle, out connectorId);
                                    }

                                    if (connectorId.IsNull || !connectorId.IsValid || connectorId.IsErased || connectorId.IsEffectivelyErased)
                                    {
                                        continue;
                                    }

                                    // take either panel or post to turn into assembly name to add
                                    string assemblyName = string.Empty;
                                    // The line takes the assembly name of the object its handle
                                    // resolves to: a panel if it has a Panel xrecord, otherwise it
                                    // is read as a post.
                                    if (PeltelinSigns.ContainsXrecord(connectorId, "Panel"))
                                        assemblyName = PeltelinSigns.GetPanelAssemblyNameXrecord(connectorId);
                                    else
                                        assemblyName = PeltelinSigns.GetPostAssemblyNameXrecord(connectorId);

                                    connectorNames.Add(assemblyName);
                                    lineIds.Add(id);
                                }
                            }

                            tr.Commit();
                        }
                    }

                    // All four lists are merged and de-duplicated. E.g. two panels and their
                    // label, all of assembly A, give one name and a menu, while a panel of A plus
                    // a post of B give two names and no menu.
                    var assemblyNames = new List<string>();
                    assemblyNames.AddRange(panelNames);
                    assemblyNames.AddRange(postNames);
                    assemblyNames.AddRange(connectorNames);
                    assemblyNames.AddRange(labelNames);

                    assemblyNames = assemblyNames.Distinct().ToList();

                    // ignore mixed objects
                    // could have all panels of the same assemblyName
                    if (assemblyNames.Count != 1) return;

                    // Branches are tried in order, so a selection that mixes kinds but shares one
                    // assembly, such as a panel and its connector line, gets the full panel/post
                    // menu. Since postNames is de-duplicated, Count == 1 means one or more posts
                    // of that assembly.
                    if (panelNames.Count != 0 || postNames.Count == 1)
                    {
                        // root
                        MenuItem root = new MenuItem("PELTELIN Signs");
                        contextMenu.MenuItems.Add(root);

                        // childs
                        MenuItem child = new MenuItem("Connect");
                        child.Click += new EventHandler(Connect_Click);
                        root.MenuItems.Add(child);

                        child = new MenuItem("Edit");
                        child.Click += new EventHandler(Edit_Click);
                        root.MenuItems.Add(child);

                        child = new MenuItem("Highlight");
                        child.Click += new EventHandler(Highlight_Click);
                        root.MenuItems.Add(child);

                        child = new MenuItem("Label");
                        child.Click += new EventHandler(Label_Click);
                        root.MenuItems.Add(child);

                        child = new MenuItem("View");
                        child.Click += new EventHandler(View_Click);
                        root.MenuItems.Add(child);

                        assemblyName = assemblyNames[0];
                        // isPanel is set only here, and Label is offered only from this branch, so
                        // Label_Click always sees a value from the same popup; panels win when
                        // both kinds are selected.
                        if (panelNames.Count != 0) isPanel = true; else isPanel = false;
                    }
                    else if (connectorNames.Count != 0)
                    {
                        // root
                        MenuItem root = new MenuItem("PELTELIN Signs");
                        // Connector lines get no Connect or Label entry.
                        contextMenu.MenuItems.Add(root);

                        // childs
                        MenuItem child = new MenuItem("Edit");
                        child.Click += new EventHandler(Edit_Click);
                        root.MenuItems.Add(child);

                        child = new MenuItem("Highlight");
                        child.Click += new EventHandler(Highlight_Click);
                        root.MenuItems.Add(child);

                        child = new MenuItem("View");
                        child.Click += new EventHandler(View_Click);
                        root.MenuItems.Add(child);

                        assemblyName = assemblyNames[0];
                    }
                    else if (labelNames.Count != 0)
                    {
                        // root
                        MenuItem root = new MenuItem("PELTELIN Signs");
                        // Note labels get the same three entries as connector lines.
                        contextMenu.MenuItems.Add(root);

                        // childs
                        MenuItem child = new MenuItem("Edit");
                        child.Click += new EventHandler(Edit_Click);
                        root.MenuItems.Add(child);

                        child = new MenuItem("Highlight");
                        child.Click += new EventHandler(Highlight_Click);
                        root.MenuItems.Add(child);

                        child = new MenuItem("View");
                        child.Click += new EventHandler(View_Click);
                        root.MenuItems.Add(child);

                        assemblyName = assemblyNames[0];
                    }
                }
            }
            catch (System.Exception ex)
            {
                // Only the message is logged, and the menu is left without PELTELIN items because
                // they are added only after every object has been read.
                LoggerUtility.Log("ContextMenuExt - ContextMenu_Popup: " + ex.Message);
            }
        }

        /// <summary>
        /// Uses the assembly name from the latest popup; unlike most handlers here, it catches no
        /// exception itself.
        /// </summary>
        private static void Connect_Click(object sender, EventArgs e)
        {
            Connector.AddConnector(assemblyName);
        }

        private static void Edit_Click(object sender, EventArgs e)
        {
            try
            {
                // The name read from the drawing may have no entry in Assemblies; in that case the
                // click does nothing.
                if (!PeltelinSigns.Assemblies.Any(a => a.Name == assemblyName))
                    return;

                PeltelinSigns.toolboxPS.Visible = true;
                PeltelinSigns.toolboxPS.Activate(0);
                PeltelinSigns.toolboxAssembly.SelectAssembly(assemblyName);
                PeltelinSigns.Mode = "Edit"; // careful when changing toolbox visibility, will switch mode
            }
            catch (System.Exception ex)
            {
                LoggerUtility.Log("ContextMenuExt - Edit_Click: " + ex.Message);
            }
        }

        private static void View_Click(object sender, EventArgs e)
        {
            try
            {
                if (!PeltelinSigns.Assemblies.Any(a => a.Name == assemblyName))
                    return;

                // View selects the assembly before showing the toolbox, the reverse of Edit; in
                // both, Mode is assigned only after Visible.
                PeltelinSigns.toolboxAssembly.SelectAssembly(assemblyName);
                PeltelinSigns.toolboxPS.Visible = true;
                PeltelinSigns.toolboxPS.Activate(0);
                PeltelinSigns.Mode = "View"; // careful when changing toolbox visibility, will switch mode
            }
            catch (System.Exception ex)
            {
                LoggerUtility.Log("ContextMenuExt - View_Click: " + ex.Message);
            }
        }

        private static void Label_Click(object sender, EventArgs e)
        {
            try
            {
                // if more than 1 panel selected, ignore it
                // only pass panelId if 1 panel selected
                if (isPanel)
                {
                    // With several panels selected, contextId is Null, so the label command starts
                    // with no preset panel. In the post case postIds holds at least one id,
                    // because the menu needed postNames.Count == 1, and the first post is passed
                    // even when several are selected.
                    if (panelIds.Count == 1)
                        PeltelinSigns.contextId = panelIds[0];
                    else
                        PeltelinSigns.contextId = ObjectId.Null;
                }
                else
                    PeltelinSigns.contextId = postIds[0];

                // clear any outstanding command
                PlacementGuide.ClearCommand();

                // Any pending PlacementGuide command is cleared and focus is moved to the drawing
                // view before the label command is sent; which command runs depends on isPanel
                // from the last popup.
                Autodesk.AutoCAD.Internal.Utils.SetFocusToDwgView();
                if (isPanel)
                    Active.RunCommand("FDOTPANELLABEL");
                else
                    Active.RunCommand("FDOTPOSTLABEL");
            }
            catch (System.Exception ex)
            {
                LoggerUtility.Log("ContextMenuExt - Label_Click: " + ex.Message);
            }
        }

        /// <summary>
        /// Passes only the assembly name to ZoomAndHighlight, not the selected ids, and catches no
        /// exception itself.
        /// </summary>
        private static void Highlight_Click(object sender, EventArgs e)
        {
            // Highlight the sign itself
            ZoomAndHighlight.ProcessHighlight(assemblyName);
        }
    }
}
