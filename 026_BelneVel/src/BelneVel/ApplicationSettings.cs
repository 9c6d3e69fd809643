/*
 * Loads sign-drafting settings from the shared XML document held by PeltelinSignsXmlDocument into
 * public fields and answers lookups against them. The constructor makes sure the document is
 * loaded, then fills the line type folder, layout spacings, panel definitions, state symbologies
 * and three string maps in one pass. Later lookups only read those fields, so they return null or
 * empty results when the constructor bailed out or a loader failed. Panel definitions merge XML
 * panels with blocks from the guide sign library and are kept sorted, which gives the application,
 * class and panel name queries their order. Most methods catch and log their own exceptions and
 * return null, zero or empty instead of throwing.
 */
#pragma warning disable IDE0011, IDE0017
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Security.Principal;
using System.Xml;
using System.Xml.Serialization;

namespace BelneVel;

public class ApplicationSettings
{
    /// <summary>
    /// Relative XPaths evaluated from the document node, so each selects the named section under
    /// the ApplicationSettings root element; a missing section makes SelectSingleNode return null
    /// and the matching loader ends in its catch block.
    /// </summary>
    public const string Path_State_Symbology = "ApplicationSettings/StateSymbology";
    public const string Path_Panel_Class_Layer = "ApplicationSettings/PanelClassLayer";
    public const string Path_Mounting_Layer = "ApplicationSettings/MountingLayer";
    public const string Path_Label_State = "ApplicationSettings/LabelState";

    /// <summary>
    /// Filled by the constructor from the panel class, mounting and label state sections; null if
    /// the document could not be loaded or the section failed to parse.
    /// </summary>
    public Dictionary<string, string> panelClassLayers;
    public Dictionary<string, string> mountingLayers;
    public Dictionary<string, string> labelStates;

    /// <summary>
    /// Sorted by App, then ClassName, then PanelBlock; RefreshPanelDefs replaces the whole list.
    /// </summary>
    public List<PanelDef> panelDefs;

    public string lineTypeFolder;
    public double assemblyLayoutSpacingFrontback;
    public double assemblyLayoutSpacingHorizontal;
    public double assemblyLayoutSpacingVertical;

    /// <summary>
    /// Every read goes to the shared static document, so all instances see the same XML, including
    /// in-place edits such as GetChildren's reordering.
    /// </summary>
    public XmlDocument Doc => PeltelinSignsXmlDocument.Doc;
    /// <summary>
    /// Null until the constructor loads it; PopulateStateSymbologies and TryGetStateByName read it.
    /// </summary>
    public List<State> stateSymbologies = null;
    public ApplicationSettings()
    {
        try
        {
            // Init is tried only when no document is loaded yet; if it also yields null, the
            // constructor returns with every field left at null or zero.
            if (Doc == null)
            {
                if (PeltelinSignsXmlDocument.Init() == null)
                {
                    return;
                }
            }
            lineTypeFolder = GetLineTypePath();
            assemblyLayoutSpacingFrontback = GetAssemblyLayoutSpacing("frontback");
            assemblyLayoutSpacingHorizontal = GetAssemblyLayoutSpacing("horizontal");
            assemblyLayoutSpacingVertical = GetAssemblyLayoutSpacing("vertical");
            panelDefs = GetPanelDefs();
            stateSymbologies = GetStatesFromXml();
            panelClassLayers = GetPanelClassLayersFromXml();
            mountingLayers = GetMountingLayersFromXml();
            labelStates = GetLabelStatesFromXml();
        }
        catch(Exception ex)
        {
            // The loaders called above catch their own exceptions, so this mainly covers a failure
            // while checking or initializing the document.
            LoggerUtility.Log($"ApplicationSettings - ApplicationSettings: {ex.Message}");
            LoggerUtility.LogEx(ex);
        }
    }
    #region Global Methods
    public string GetLineTypePath()
    {
        try
        {
            // Absolute XPath, unlike the relative section constants; both resolve under the same
            // root element.
            string xpath = "/ApplicationSettings/LineType";
            string newPath = XmlUtility.GetAttributeValue(Doc, xpath, "folder");
            // Trim runs before the emptiness check, so if the attribute value comes back null,
            // Trim throws and the catch returns string.Empty.
            newPath = newPath.Trim();
            // Example: "lines//" becomes "lines" and then gets one separator appended; a blank
            // value is returned as empty, with no separator.
            if (!string.IsNullOrWhiteSpace(newPath))
            {
                //strip all trailing slashes from path
                newPath = newPath.TrimEnd('/', '\\');
                //put one on at the end
                newPath = $"{newPath}{Path.DirectorySeparatorChar}";
            }
            return newPath;
        }
        catch (Exception ex)
        {
            LoggerUtility.Log($"ApplicationSettings - GetLineTypePath: {ex.Message}");
        }
        return string.Empty;
    }
    public double GetAssemblyLayoutSpacing(string name)
    {
        try
        {
            // Reads the attribute named by name ("frontback", "horizontal" or "vertical" from the
            // constructor) on the Spacing element, passing 0 as the fallback value.
            return XmlUtility.GetAttributeValueAsDouble(Doc, "/ApplicationSettings/AssemblyLayout/Spacing", name, 0);
        }
        catch (Exception ex)
        {
            LoggerUtility.Log($"ApplicationSettings - GetAssemblyLayoutSpacing: {ex.Message}");
        }
        return 0;
    }
    /// <summary>
    /// Copies the child nodes into a list in their current document order without changing the
    /// parent; a null Parent throws inside and the method returns null.
    /// </summary>
    public List<XmlNode> GetChildrenDocOrder(XmlNode Parent)
    {
        try
        {
            var lstGetChildren = new List<XmlNode>();
            var children = Parent.ChildNodes;
            foreach (XmlNode Item in children)
            {
                lstGetChildren.Add(Item);
            }
            return lstGetChildren;
        }
        catch (Exception ex)
        {
            LoggerUtility.Log($"ApplicationSettings - GetChildrenDocOrder: {ex.Message}");
        }
        return null;
    }
    public List<XmlNode> GetChildren(XmlNode Parent) => GetChildren(Parent, true);
    /// <summary>
    /// Sorts the children alphabetically by name attribute or by parsed size, then rewrites the
    /// parent in that order. RemoveAll drops both attributes and children, so the attributes are
    /// copied out first and re-appended before the sorted children are put back. The parent in the
    /// shared document is therefore reordered in place, not just the returned list.
    /// </summary>
    public List<XmlNode> GetChildren(XmlNode Parent, bool sort)
    {
        try
        {
            var lstGetChildren = new List<XmlNode>();
            var children = Parent.ChildNodes;
            foreach (XmlNode Item in children)
            {
                lstGetChildren.Add(Item);
            }
            if (sort) lstGetChildren.Sort(CompareNodesByName);
            else lstGetChildren.Sort(CompareNodesNumerically);

            XmlAttribute[] attributes = new XmlAttribute[Parent.Attributes.Count];
            Parent.Attributes.CopyTo(attributes, 0);
            Parent.RemoveAll();
            foreach (XmlAttribute attribute in attributes)
                Parent.Attributes.Append(attribute);

            foreach (XmlNode node in lstGetChildren)
                Parent.AppendChild(node);
            return lstGetChildren;
        }
        catch (Exception ex)
        {
            LoggerUtility.Log($"ApplicationSettings - GetChildren: {ex.Message}");
        }
        return null;
    }
    /// <summary>
    /// Builds one PanelDef per Application element under SignPanels/Class/Panel, reading panel
    /// attributes from its parent and class attributes from its grandparent, then adds guide sign
    /// entries and sorts the result. A missing name, block, description or library attribute throws
    /// and makes the whole method return null.
    /// </summary>
    public List<PanelDef> GetPanelDefs()
    {
        try
        {
            List<PanelDef> panelDefs = new List<PanelDef>();

            LoggerUtility.Log(">>>>> DEFINE PANEL DEFINITIONS!!! <<<<< ");
            XmlNodeList xmlPanelDefs = Doc.SelectNodes("ApplicationSettings/SignPanels/Class/Panel/Application");

            LoggerUtility.Log("xmlPanelDefs");
            foreach (XmlNode xmlPanelDef in xmlPanelDefs)
            {
                PanelDef panelDef = new PanelDef();
                panelDef.App = xmlPanelDef.Attributes["name"].Value;
                XmlNode xmlPanel = xmlPanelDef.ParentNode;
                panelDef.PanelName = xmlPanel.Attributes["name"].Value;
                panelDef.PanelBlock = xmlPanel.Attributes["block"].Value;
                panelDef.PanelDesc = xmlPanel.Attributes["description"].Value;
                XmlNode xmlPanelClass = xmlPanel.ParentNode;
                panelDef.ClassName = xmlPanelClass.Attributes["name"].Value;
                
                panelDef.ClassLibrary = xmlPanelClass.Attributes["library"].Value;
                // Example: library "signs.cel" is stored as "signs.dwg"; this is set before the
                // Spec check, but skipped classes never reach the list.
                panelDef.ClassLibrary = panelDef.ClassLibrary.Replace(".cel", ".dwg");
                // Classes whose name starts with Spec are dropped here; their entries are
                // re-created below from the guide sign library.
                if (UseGuideSign(panelDef.ClassName)) continue;  // skip top two tabs

                panelDef.Sizes = new List<string>();
                // Each child of the Application element contributes its name attribute as one
                // size, in document order.
                XmlNodeList xmlPanelSizes = xmlPanelDef.ChildNodes;
                foreach (XmlNode xmlPanelSize in xmlPanelSizes)
                    panelDef.Sizes.Add(xmlPanelSize.Attributes["name"].Value);
                panelDefs.Add(panelDef);
            }
            if (panelDefs == null) LoggerUtility.Log("panelDefs is null"); else LoggerUtility.Log("panelDefs Should be Defined");

            List<string> GuideSignLibBlockNames = PeltelinSigns.GetGuideSignLibBlockNames();
            List<string> GuideApplications = new List<string>();
            GuideApplications.Add("Conventional");
            GuideApplications.Add("Expressway");
            GuideApplications.Add("Freeway");
            GuideApplications.Add("Minimum");
            GuideApplications.Add("Oversized");
            foreach (var BlockName in GuideSignLibBlockNames)
            {
                // Block names starting with '*' are AutoCAD's reserved anonymous and layout-space
                // names, so they are skipped along with empty names.
                if (BlockName.Length == 0 || BlockName[0] == '*') continue;
                // Each remaining block is added once per guide application, five times in all,
                // under class Spec with no sizes and no ClassLibrary; for example, 3 blocks yield
                // 15 entries.
                foreach (var GuideApplication in GuideApplications)
                {
                    PanelDef panelDef = new PanelDef();
                    panelDef.App = GuideApplication;
                    panelDef.PanelName = BlockName;
                    panelDef.PanelBlock = BlockName;
                    panelDef.PanelDesc = "Guide Sign";
                    panelDef.ClassName = "Spec";
                    panelDef.Sizes = new List<string>(); // we only have one panel, that is why this has no sizes
                    panelDefs.Add(panelDef);
                }
            }

            // OrderBy and ThenBy are stable, so entries equal on all three keys keep their
            // insertion order.
            panelDefs = panelDefs.OrderBy(a => a.App).ThenBy(a => a.ClassName).ThenBy(a => a.PanelBlock).ToList();

            if (panelDefs == null) LoggerUtility.Log("panelDefs after order list is null"); else LoggerUtility.Log("panelDefs after order list Should be Defined");
            return panelDefs;
        }
        catch (Exception ex)
        {
            LoggerUtility.Log($"ApplicationSettings - GetPanelDef: {ex.Message}");
        }
        return null;
    }
    /// <summary>
    /// Rebuilds panelDefs from the current document and guide sign library; if the rebuild fails,
    /// panelDefs becomes null and the queries below return null until a later refresh succeeds.
    /// </summary>
    public void RefreshPanelDefs()
    {
        panelDefs = GetPanelDefs();
    }
    /// <summary>
    /// Distinct keeps first occurrences, so applications come back in the sorted order of
    /// panelDefs; a null panelDefs is caught and yields null.
    /// </summary>
    public List<string> GetApplications()
    {
        try
        {
            return panelDefs.Select(a => a.App).Distinct().ToList();
        }
        catch (Exception ex)
        {
            LoggerUtility.Log($"ApplicationSettings - GetApplications: {ex.Message}");
        }
        return null;
    }
    /// <summary>
    /// The match is exact and case-sensitive; an unknown application yields an empty list, not
    /// null.
    /// </summary>
    public List<string> GetClasses(string application)
    {
        try
        {
            return panelDefs.Where(a => a.App == application).Select(a => a.ClassName).Distinct().ToList();
        }
        catch (Exception ex)
        {
            LoggerUtility.Log($"ApplicationSettings - GetClasses: {ex.Message}");
        }
        return null;
    }
    public List<string> GetPanelNames(string application, string className)
    {
        try
        {
            return panelDefs.Where(a => (a.App == application) && (a.ClassName == className)).Select(a => a.PanelName).Distinct().ToList();
        }
        catch (Exception ex)
        {
            LoggerUtility.Log($"ApplicationSettings - GetPanelNames: {ex.Message}");
        }
        return null;
    }
    /// <summary>
    /// Returns whole definitions rather than names, so the caller also gets each size list; the
    /// filter is the same as in GetPanelNames.
    /// </summary>
    public List<PanelDef> GetPanelNameDefs(string application, string className)
    {
        try
        {
            return panelDefs.Where(a => (a.App == application) && (a.ClassName == className)).Distinct().ToList();
        }
        catch (Exception ex)
        {
            LoggerUtility.Log($"ApplicationSettings - GetPanelNames: {ex.Message}");
        }
        return null;
    }
    #endregion
    #region STATE SYMBOLOGIES
    /// <summary>
    /// Deserializes each child of the StateSymbology section into a State, reusing one
    /// XmlSerializer for the whole loop. Any element the serializer cannot read throws, and the
    /// catch returns null for the whole list.
    /// </summary>
    public List<State> GetStatesFromXml()
    {
        try
        {
            XmlNodeList xmllstSymbologies = Doc.SelectSingleNode(Path_State_Symbology).ChildNodes;
            XmlSerializer serializer = new XmlSerializer(typeof(State));
            List<State> stateSymbologies1 = new List<State>();
            foreach (XmlNode xmlNode in xmllstSymbologies)
            {
                XmlNodeReader reader = new XmlNodeReader(xmlNode);
                // The as cast leaves state null for a node that is not a State, and the following
                // line then throws into the catch.
                var state = serializer.Deserialize(new XmlNodeReader(xmlNode)) as State;
                // only states that are used in AppSetings.xml will be added to system
                if (!state.@set) continue;
                stateSymbologies1.Add(state);
            }
            return stateSymbologies1;
        }
        catch (Exception ex)
        {
            LoggerUtility.Log($"ApplicationSettings - GetStatesFromXml: {ex.Message}");
        }
        return null;
    }
    /// <summary>
    /// Reloads the states only when none are held, so a list that is already loaded is never
    /// re-read.
    /// </summary>
    private void PopulateStateSymbologies()
    {
        if (stateSymbologies == null || stateSymbologies.Count == 0)
        {
            stateSymbologies = GetStatesFromXml();
        }
    }
    /// <summary>
    /// Requires stateSymbologies to be loaded; names come back in the section's document order,
    /// limited to the states kept by GetStatesFromXml.
    /// </summary>
    public List<string> GetStateNames()
    {
        return stateSymbologies.ConvertAll(a => a.name);
    }
    #endregion
    #region panel class layers, mounting layers, label states
    /// <summary>
    /// Maps each child's name attribute to its layer attribute; a duplicate name makes
    /// Dictionary.Add throw, so the whole map comes back null rather than partly filled.
    /// </summary>
    public Dictionary<string, string> GetPanelClassLayersFromXml()
    {
        try
        {
            var dic = new Dictionary<string, string>();
            var children = Doc.SelectSingleNode(Path_Panel_Class_Layer).ChildNodes;
            foreach (XmlNode child in children)
                dic.Add(child.Attributes["name"].Value, child.Attributes["layer"].Value);
            return dic;
        }
        catch (Exception ex)
        {
            LoggerUtility.Log($"ApplicationSettings - GetPanelClassLayers: {ex.Message}");
        }
        return null;
    }
    public Dictionary<string, string> GetMountingLayersFromXml()
    {
        try
        {
            var dic = new Dictionary<string, string>();
            var children = Doc.SelectSingleNode(Path_Mounting_Layer).ChildNodes;
            foreach (XmlNode child in children)
                dic.Add(child.Attributes["name"].Value, child.Attributes["layer"].Value);
            return dic;
        }
        catch (Exception ex)
        {
            LoggerUtility.Log($"ApplicationSettings - GetMountingLayers: {ex.Message}");
        }
        return null;
    }
    /// <summary>
    /// Keyed by each child element's tag name, not an attribute, with the text attribute as the
    /// value; duplicate tags make the result null, as with the layer maps.
    /// </summary>
    public Dictionary<string, string> GetLabelStatesFromXml()
    {
        try
        {
            var dic = new Dictionary<string, string>();
            var children = Doc.SelectSingleNode(Path_Label_State).ChildNodes;
            foreach (XmlNode child in children)
                dic.Add(child.Name, child.Attributes["text"].Value);
            return dic;
        }
        catch (Exception ex)
        {
            LoggerUtility.Log($"ApplicationSettings - GetLabelStates: {ex.Message}");
        }
        return null;
    }
    #endregion
    #region SIGN PANEL CLASSES
    /// <summary>
    /// Case-sensitive prefix match: "Spec" and "Specialty" return true, "spec" does not; a null
    /// name throws inside, is logged and returns false.
    /// </summary>
    public bool UseGuideSign(string panelClassName)
    {
        try
        {
            if (panelClassName.StartsWith("Spec")) return true;
        }
        catch (Exception ex)
        {
            LoggerUtility.Log($"ApplicationSettings - UseGuideSign: {ex.Message}");
        }
        return false;
    }
    #endregion
    #region COMPARE NODES
    /// <summary>
    /// Orders nodes by a size parsed from the name attribute, putting sized names before unsized
    /// ones. The name is reduced to its digits and lowercase 'x', and it counts as sized only with
    /// exactly one 'x' that is neither first nor last. Example: "24 x 36 in" reduces to "24x36"
    /// (length 24, height 36) and sorts before "30x12" because 24 &lt; 30. "48X30" keeps no 'x' and
    /// is treated as unsized, as is any size whose length parses to 0.
    /// </summary>
    int CompareNodesNumerically(XmlNode x, XmlNode y)
    {
        // xNode, yNode valid 
        // use numeric value for name attribute
        int result;
        // Null nodes sort first.
        if (x == null)
        {
            if (y == null)
                result = 0;
            else
                result = -1;
        }
        else
        {
            if (y == null)
                result = 1;
            else
            {
                try
                {
                    string sX = x.Attributes["name"].Value;
                    string sY = y.Attributes["name"].Value;
                    double area1_length = 0;
                    double area1_height = 0;
                    double area2_length = 0;
                    double area2_height = 0;
                    string area1_name = string.Empty;
                    string area2_name = string.Empty;
                    // if string is not -->  ndigit x ndigit
                    // then skip
                    sX = new string((from c in sX where char.IsDigit(c) || c == 'x' select c).ToArray());
                    sY = new string((from c in sY where char.IsDigit(c) || c == 'x' select c).ToArray());
                    if (sX.Count(c => c == 'x') == 1 && sX.IndexOf('x') != 0 && sX.IndexOf('x') != ((sX.Length) - 1))
                    {
                        area1_length = double.Parse(sX.Substring(0, sX.IndexOf('x')));
                        area1_height = double.Parse(sX.Substring(sX.IndexOf('x') + 1));
                    }
                    if (sY.Count(c => c == 'x') == 1 && sY.IndexOf('x') != 0 && sY.IndexOf('x') != ((sY.Length) - 1))
                    {
                        area2_length = double.Parse(sY.Substring(0, sY.IndexOf('x')));
                        area2_height = double.Parse(sY.Substring(sY.IndexOf('x') + 1));
                    }

                    if (area1_length != 0 && area2_length == 0)
                    {
                        result = -1;
                    }
                    else
                    {
                        if (area1_length == 0 && area2_length != 0)
                        {
                            result = 1;
                        }
                        else
                        {
                            // Two unsized names compare by their reduced strings, so "A12" and
                            // "B12" tie as "12".
                            if (area1_length == 0 && area2_length == 0)
                            {
                                // sort by string
                                result = sX.CompareTo(sY);
                            }
                            else
                            {
                                if (area1_length > area2_length)
                                {
                                    result = 1;
                                }
                                else
                                {
                                    if (area2_length > area1_length)
                                    {
                                        result = -1;
                                    }
                                    else
                                    {
                                        // Example: "24x36" and "24x18" tie on length, so the first
                                        // sorts after the second because 36 > 18.
                                        if (area1_length == area2_length)
                                        {
                                            // equal XlenghtX
                                            // now sort by height
                                            if (area1_height > area2_height)
                                            {
                                                result = 1;
                                            }
                                            else
                                            {
                                                if (area2_height > area1_height)
                                                {
                                                    result = -1;
                                                }
                                                else
                                                {
                                                    if (area1_height == area2_height)
                                                    {
                                                        // equal XlenghtXheightX
                                                        result = 0;
                                                    }
                                                    else
                                                    {
                                                        result = sX.CompareTo(sY);
                                                    }
                                                }
                                            }
                                        }
                                        else
                                        {
                                            result = sX.CompareTo(sY);
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
                catch
                {
                    // Any failure, such as a missing name attribute, makes the pair compare equal.
                    result = 0;
                }
            }
        }
        return result;
    }
    /// <summary>
    /// Compares name attributes with string.CompareTo, which is culture-sensitive; null nodes sort
    /// first and a missing name attribute counts as equal.
    /// </summary>
    public int CompareNodesByName(XmlNode x, XmlNode y)
    {
        int result;
        if (x == null)
        {
            if (y == null)
                result = 0;
            else
                result = -1;
        }
        else
        {
            if (y == null)
                result = 1;
            else
            {
                try
                {
                    string sX = x.Attributes["name"].Value;
                    string sY = y.Attributes["name"].Value;
                    result = sX.CompareTo(sY);
                }
                catch
                {
                    result = 0;
                }
            }
        }
        return result;
    }
    #endregion
    #region state stuff
    /// <summary>
    /// Returns the first state whose name matches case-insensitively through ToLower. A null or
    /// empty name returns false at once, and a null state list is caught and logged and also
    /// returns false, with stateOut left null.
    /// </summary>
    public bool TryGetStateByName(string stateName, out State stateOut)
    {
        stateOut = null;
        try
        {
            if (string.IsNullOrEmpty(stateName))
            {
                return false;
            }
            var index = stateSymbologies.FindIndex(a => a.name.ToLower() == stateName.ToLower());
            if (index >= 0)
            {
                {
                    stateOut = stateSymbologies[index];
                    return true;
                }
            }
            return false;
        }
        catch (Exception ex)
        {
            LoggerUtility.Log($"ApplicationSettings - GetStateByName: {ex.Message}");
        }
        return false;
    }
    /// <summary>
    /// Returns string.Empty, not null, for an unknown state; GetPostLayer follows the same rule.
    /// </summary>
    public string GetPanelLayer(string stateName)
    {
        if (TryGetStateByName(stateName, out var state))
        {
            return state.PanelLayer;
        }
        return string.Empty;
    }
    public string GetPostLayer(string stateName)
    {
        if (TryGetStateByName(stateName, out var state))
        {
            return state.PostLayer;
        }
        return string.Empty;
    }
    #endregion
    #region panel class layer
    /// <summary>
    /// Exact, case-sensitive key lookup that returns null for a null, empty or unknown class, and
    /// also when the map failed to load.
    /// </summary>
    public string GetPanelClassLayer(string panelClass)
    {
        try
        {
            if (string.IsNullOrEmpty(panelClass)) return null;
            if (!panelClassLayers.ContainsKey(panelClass)) return null;
            return panelClassLayers[panelClass];
        }
        catch (Exception ex)
        {
            LoggerUtility.Log($"ApplicationSettings - GetPanelClassLayer : {ex.Message}");
        }
        return null;
    }
    #endregion
    #region mounting layer
    /// <summary>
    /// Same lookup rules as GetPanelClassLayer, applied to the mounting map.
    /// </summary>
    public string GetMountingLayer(string mounting)
    {
        try
        {
            if (string.IsNullOrEmpty(mounting)) return null;
            if (!mountingLayers.ContainsKey(mounting)) return null;
            return mountingLayers[mounting];
        }
        catch (Exception ex)
        {
            LoggerUtility.Log($"ApplicationSettings - GetMountingLayer : {ex.Message}");
        }
        return null;
    }
    #endregion
    #region label states
    /// <summary>
    /// Searches the values, not the keys, and returns the first value that contains state as a
    /// case-insensitive substring, in dictionary enumeration order. Example: "ab" matches the value
    /// "xABc". Returns null for a null or empty state or when nothing matches.
    /// </summary>
    public string GetLabelStateText(string state)
    {
        try
        {
            if (string.IsNullOrEmpty(state)) return null;
            {
                foreach (var item in labelStates)
                {
                    if (item.Value.ToString().ToLower().Contains(state.ToLower()))
                    {
                        return item.Value;
                    }
                }
            }
            return null;
        }
        catch (Exception ex)
        {
            LoggerUtility.Log($"ApplicationSettings - GetLabelStateText: {ex.Message}");
        }
        return null;
    }
    #endregion
    /// <summary>
    /// return the application version 
    /// </summary>
    public string VersionName 
    {
        get
        {
            // Reads the file version resource from this assembly's file on disk on every access,
            // so it reports the file version rather than the assembly version.
            Assembly thisAssemWithVersion = Assembly.GetExecutingAssembly();
            FileVersionInfo fvi = FileVersionInfo.GetVersionInfo(thisAssemWithVersion.Location);
            return fvi.FileVersion;
        }
    }
}
