using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Autodesk.AutoCAD.DatabaseServices;
using EntityManager20.User_Controls;
using Host;
using Microsoft.Win32;
using PELTELIN.CADD.Common.Xml.Data;
using Xunit;

namespace EntityManager20.Tests
{
    /// <summary>
    /// The Entity Manager in the host, as a user drives it: the palettes (UISELECT, UICLICK), the drawing commands they
    /// queue and the pay-item commands, on the sample drawing, catalog and block library of 014_EntityManager20/data.
    /// One class: the host session and the palette set are one per process, as in AutoCAD.
    /// </summary>
    public class EntityManagerTests : IClassFixture<EntityManagerTests.OpenWindows>, IDisposable
    {
        /// <summary>Disposes the windows left open at the end (Mono's WinForms crashes when finalizers do it).</summary>
        public sealed class OpenWindows : IDisposable
        {
            public void Dispose()
            {
                foreach (Form form in Application.OpenForms.Cast<Form>().ToList()) form.Dispose();
            }
        }

        private static readonly string Data = Path.Combine(Session.RepositoryRoot, "014_EntityManager20", "data");
        private readonly Session session = new Session();

        static EntityManagerTests()
        {
            // the install and projects folders, read once by PELTELIN2027C3DEnvironment
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\PELTELIN\PELTELIN2027.C3D"))
            {
                key.SetValue("PELTELIN2027.C3D.LOCAL", Data + "/");
                key.SetValue("PELTELIN2027.C3D.PROJECTS", Data + "/");
            }
        }

        public EntityManagerTests()
        {
            session.Load(typeof(EntityManager20).Assembly);
            session.Open(Path.Combine(Data, "Roadway.dwg"));
            session.Run("EMX20", "UISELECT", "toolStripComboBoxAlignments", "CL Main");
        }

        public void Dispose() => session.Run("UISELECT", "treeViewCategories", "Roadway");

        private string Pick(string category, string payItems) =>
            session.Run("UISELECT", "treeViewCategories", category, "UISELECT", "dataGridViewItems", payItems);

        private ObjectId Last() => Autodesk.AutoCAD.Internal.Utils.EntLast();

        private T Open<T>(ObjectId id) where T : DBObject
        {
            using (Transaction tr = session.Document.TransactionManager.StartTransaction())
            {
                return (T)tr.GetObject(id, OpenMode.ForRead);
            }
        }

        [Fact]
        public void Emx20_OpensBothPalettes_AndADrawButtonTagsTheNewEntity_AndNoneWhenItsCommandIsCancelled()
        {
            Form palettes = Application.OpenForms.Cast<Form>().Single(f => f.Text == "Entity Manager 2.0");
            Assert.True(palettes.Visible);
            Assert.Equal(new[] { "Entity Manager", "Favorite Pay Items" }, palettes.Controls.OfType<TabControl>().Single().TabPages.Cast<TabPage>().Select(p => p.Text));

            Pick("Roadway", "0520 1 10");
            string listed = session.Run("UICLICK", "toolStripButtonDrawLine", "0,10", "100,10", "", "LIST", "0,10", "");
            session.Run("LINE", "0,40", "100,40", "", "UICLICK", "toolStripButtonDrawPolyline", "*Cancel*");

            Assert.Contains("Line handle=", listed);
            Assert.Contains("layer=C-ROAD-CURB start=0,10,0 end=100,10,0", listed);
            Assert.Contains("value code=1000 ItemName=CURB", listed);
            Assert.Contains("value code=1000 AlignmentName=CL Main", listed);
            Assert.Contains("xdata app=AeccUiQTOEntityPayItemData\n      value code=1070 2\n      value code=1000 0520 1 10", listed);
            Assert.Contains("PropertySet handle=", listed);
            Assert.Contains("value id=7 CL Main", listed);
            Assert.Null(Open<Line>(Last()).GetXDataForApplication("EntityManager20"));
        }

        [Fact]
        public void InsertBlock_ImportsTheLibraryBlock_AndAMissingOneIsReportedWithoutTaggingTheNextCommand()
        {
            Pick("Drainage", "0425 1 351");
            string inserted = session.Run("UICLICK", "toolStripButtonInsertBlock", "50,15", "LIST", "50,15", "");
            Pick("Drainage", "0425 2 41");
            string missing = session.Run("UICLICK", "toolStripButtonInsertBlock", "LINE", "200,5", "300,5", "", "LIST", "250,5", "");

            Assert.Contains("BlockReference handle=", inserted);
            Assert.Contains("layer=C-DRNG-STRC block=INLET-P5 position=50,15,0", inserted);
            Assert.Contains("value code=1000 PayItem=0425 1 351", inserted);
            Assert.Contains("[Insert Block] Block \"MANHOLE-P7\" Not Found in PELTELIN Block Library.", missing);
            Assert.DoesNotContain("xdata", missing);
        }

        [Fact]
        public void DrawingToolsQueueTheirCommands_OnlyWithAnAlignmentChosen()
        {
            Pick("Roadway\\Pavement", "0334 1 13");
            string drawn = session.Run("UICLICK", "toolStripButtonDrawRectangle", "0,-30", "90,-10",
                "UICLICK", "toolStripButtonDrawCircle", "300,50", "10",
                "UICLICK", "toolStripButtonDrawPolygon", "6", "400,50", "", "10",
                "UICLICK", "toolStripButtonDrawOffset", "5", "45,-30", "45,-40", "",
                "UICLICK", "toolStripButtonDrawEllipseArc", "0,60", "20,60", "5", "0", "180",
                "UICLICK", "toolStripButtonDrawSpline", "0,100", "10,110", "20,100", "",
                "UICLICK", "toolStripButtonDrawMLine", "0,200", "50,200", "");
            var tagged = new List<string>();
            double ellipseArc = 0;
            using (Transaction tr = session.Document.TransactionManager.StartTransaction())
            {
                foreach (ObjectId id in (BlockTableRecord)tr.GetObject(session.Document.Database.CurrentSpaceId, OpenMode.ForRead))
                {
                    if (tr.GetObject(id, OpenMode.ForRead).GetXDataForApplication("EntityManager20") != null) tagged.Add(tr.GetObject(id, OpenMode.ForRead).GetType().Name);
                    if (tr.GetObject(id, OpenMode.ForRead) is Ellipse ellipse) ellipseArc = ellipse.GetDistanceAtParameter(ellipse.EndParam);
                }
                tr.Commit();
            }
            string withoutAlignment = session.Run("UISELECT", "toolStripComboBoxAlignments", "None", "UICLICK", "toolStripButtonDrawLine");

            Assert.Equal(new[] { "Polyline", "Circle", "Polyline", "Polyline", "Ellipse", "Spline", "Mline" }, tagged);
            // half of the ellipse of radii 10 and 5 (its whole length is 48.442)
            Assert.Equal(24.221, ellipseArc, 2);
            Assert.Contains("Command: _.ELLIPSE", drawn);
            Assert.Contains("[Entity Manager 2.0] Alignment Not Selected!", withoutAlignment);
            Assert.DoesNotContain("Command: _.LINE", withoutAlignment);
        }

        [Fact]
        public void AssignPayItems_TagsWithEverySelectedItem_AndTheDataReadsBackPlaceable()
        {
            session.Run("LINE", "0,10", "100,10", "");
            Pick("Roadway\\Pavement", "0334 1 13|0327 70 1");
            string assigned = session.Run("AssignPayItems", "50,10", "", "LIST", "50,10", "");

            List<ItemXmlData> items = XDataManager.GetEntityManager20XData(Last());
            Assert.Equal(new[] { "ASPHALT", "MILLING" }, items.Select(i => i.ItemName));
            Assert.All(items, i => Assert.True(i.Placeable));
            Assert.Equal("\"CYCLES\",0,0,\"2\"", items[1].Adhocs.Single().Adhoc);
            Assert.Contains("2 pay item(s) assigned on 1 object(s).", assigned);
            Assert.Contains("layer=C-ROAD-PAVE", assigned);
            Assert.Contains("value id=1 ASPHALT,MILLING", assigned);
            Assert.Contains("value id=2 0334 1 13,0327 70 1", assigned);
        }

        [Fact]
        public void ReplaceMatchEditAndRemove_RewriteThePayItemsOfTheChosenObjects()
        {
            session.Run("LINE", "0,10", "100,10", "");
            ObjectId line = Last();
            session.Run("CIRCLE", "300,50", "10");
            ObjectId circle = Last();
            Pick("Roadway", "0520 1 10");
            session.Run("AssignPayItems", "50,10", "");
            Pick("Roadway\\Pavement", "0327 70 1");
            string replaced = session.Run("ReplacePayItems", "50,10", "", "LIST", "50,10", "");
            string matched = session.Run("MatchProperties", "50,10", "310,50", "", "LIST", "310,50", "");
            session.Run("EditItemAttributes", "310,50", "CL Side", "5");
            List<ItemXmlData> edited = XDataManager.GetEntityManager20XData(circle);
            string listedEdit = session.Run("LIST", "310,50", "");
            string removed = session.Run("RemovePayItems", "50,10", "", "LIST", "50,10", "");

            Assert.Contains("value code=1000 ItemName=MILLING", replaced);
            Assert.DoesNotContain("CURB", replaced);
            Assert.Contains("Circle handle=", matched);
            Assert.Contains("layer=C-ROAD-PAVE", matched);
            Assert.Contains("value code=1000 ItemName=MILLING", matched);
            Assert.Equal("\"CYCLES\",0,0,\"5\"", edited.Single().Adhocs.Single().Adhoc);
            Assert.Contains("AlignmentName=CL Side", listedEdit);
            Assert.Contains("value id=8 \"CYCLES\",0,0,\"5\"", listedEdit);
            Assert.Equal(XDataManager.PlacingApplication.None, XDataManager.GetPlacingApplication(line));
            Assert.DoesNotContain("PropertySet handle=", removed.Substring(removed.IndexOf("Command: LIST")));
        }

        [Fact]
        public void FillClosedRegionWithHatch_FillsClosedBoundariesOnly_AndTagsTheHatch()
        {
            session.Run("RECTANG", "0,-30", "90,-10", "LINE", "0,10", "100,10", "");
            Pick("Roadway\\Pavement", "0334 1 13");
            string filled = session.Run("FillClosedRegionWithHatch", "45,-30", "50,10", "", "LIST", "ALL", "");

            Assert.Contains("Not a closed boundary: skipped.", filled);
            Assert.Contains("Hatch handle=", filled);
            Assert.Contains("layer=C-ROAD-PAVE pattern=SOLID", filled);
            Assert.Equal(1800, Open<Hatch>(Last()).Area, 6);
            Assert.Contains("value code=1000 ItemName=ASPHALT", filled.Substring(filled.IndexOf("Hatch handle=")));
        }

        [Fact]
        public void HighlightCommands_PickTheObjectsByTheirPayItems_AndClearHighlightsUndoesThem()
        {
            session.Run("LINE", "0,10", "100,10", "", "LINE", "0,20", "100,20", "", "LINE", "0,30", "100,30", "");
            Pick("Roadway", "0520 1 10");
            session.Run("AssignPayItems", "50,10", "");
            Pick("Roadway\\Pavement", "0334 1 13");
            session.Run("AssignPayItems", "50,20", "");

            string selected = session.Run("HighlightObjectsWithSelectedPayItems", "LIST", "ALL", "");
            string without = session.Run("ClearHighlights", "HighlightObjectsWithoutPayItems", "LIST", "ALL", "");
            string all = session.Run("ClearHighlights", "HighlightObjectsWithNewPayItems", "HighlightObjectsWithOldPayItems");
            string cleared = session.Run("ClearHighlights", "LIST", "ALL", "");

            Assert.Contains("Highlighted 1 entities.", selected);
            Assert.Contains("start=0,20,0 end=100,20,0\n", selected.Substring(0, selected.IndexOf("highlighted")).Split(new[] { "Line handle=" }, StringSplitOptions.None).Last());
            Assert.Contains("Highlighted 1 entities.", without);
            Assert.Contains("start=0,30,0 end=100,30,0", without.Substring(0, without.IndexOf("highlighted")).Split(new[] { "Line handle=" }, StringSplitOptions.None).Last());
            Assert.Contains("Highlighted 2 entities.\nCommand: HighlightObjectsWithOldPayItems\nHighlighted 0 entities.", all);
            Assert.DoesNotContain("highlighted", cleared);
        }

        [Fact]
        public void Favorites_AssignFromTheFavoritesList_AndSaveAndLoadIt()
        {
            session.Run("LINE", "0,10", "100,10", "");
            Pick("Drainage", "0425 1 351|0425 2 41");
            session.Run("UICLICK", "addToFavoritesListToolStripMenuItem", "UISELECT", "dataGridViewFavoritePayItems", "0425 2 41");
            session.Run("AssignPayItemsFromFavorites", "50,10", "");
            string file = Path.Combine(Path.GetTempPath(), "favorites-" + Guid.NewGuid().ToString("N") + ".xml");
            FavoritePayItemsPalette.SaveFavorites(file);
            session.Run("UICLICK", "buttonClear");
            FavoritePayItemsPalette.LoadFavorites(file);
            EntityManagerItemXmlData saved = EntityManagerItemXmlData.DeserializeEntityManagerItemXmlData(file);
            File.Delete(file);

            Assert.Equal("MANHOLE", XDataManager.GetEntityManager20XData(Last()).Single().ItemName);
            Assert.Equal("Favorites", saved.Categories.Single().Category);
            Assert.Equal(new[] { "0425 1 351", "0425 2 41" }, saved.Categories[0].Items.Select(i => i.PayItemId).OrderBy(i => i));
            Assert.Equal(2, EntityManager20.favoritePayItemsPalette.dataGridViewFavoritePayItems.Rows.Count);
        }

        [Fact]
        public void EmxDbViewer_ShowsTheCatalogWithCategoryHeaders()
        {
            session.Run("EMXDBVIEWER");
            Form viewer = EntityManagerDatabaseViewer.entityManagerDatabaseViewerForm;
            var tree = viewer.Controls.Find("treeViewCategories", true).OfType<TreeView>().Single();
            viewer.Close();

            Assert.Equal(new[] { "Roadway", "Drainage" }, tree.Nodes.Cast<TreeNode>().Select(n => n.Text));
            Assert.Equal("Pavement", tree.Nodes[0].Nodes[0].Text);
        }

        [Fact]
        public void Gxd_PrintsEveryTypedValue()
        {
            Pick("Roadway", "0520 1 10");
            string printed = session.Run("UICLICK", "toolStripButtonDrawLine", "0,10", "100,10", "", "GXD", "50,10");

            Assert.Contains("TypedValue 0 - type: 1001, value: EntityManager20", printed);
            Assert.Contains("TypedValue 13 - type: 1000, value: Placeable=True", printed);
            Assert.Contains("TypedValue 26 - type: 1000, value: 0520 1 10", printed);
        }

        [Fact]
        public void AssignPropertySetToPoint_StoresTheValueInThePointsCustomTextProperty()
        {
            string drawing = Path.Combine(Path.GetTempPath(), "point-" + Guid.NewGuid().ToString("N") + ".dwg");
            File.WriteAllText(drawing, "<Drawing><BlockTable><BlockTableRecord name=\"*Model_Space\"><Line start=\"0,0\" end=\"10,0\" />" +
                                       "<DBPoint position=\"50,50\" /></BlockTableRecord></BlockTable><DBDictionary><DBDictionary key=\"AEC_PROPERTY_SET_DEFS\">" +
                                       "<PropertySetDefinition key=\"SurveyPoint\" appliesTo=\"POINT\"><property id=\"1\" name=\"Source\" dataType=\"Text\" default=\"field\" />" +
                                       "<property id=\"2\" name=\"CustomTextProperty\" dataType=\"Text\" default=\"\" /></PropertySetDefinition></DBDictionary></DBDictionary></Drawing>");
            session.Open(drawing);
            File.Delete(drawing);
            string ran = session.Run("AssignPropertySetToPoint", "A value", "5,0", "50,50", "LIST", "50,50", "");

            Assert.Contains("Selected object must be a point.", ran);
            Assert.Contains("DBPoint handle=", ran);
            Assert.Contains("key=SurveyPoint definition=SurveyPoint\n        value id=1 field\n        value id=2 A value", ran);
        }

        [Fact]
        public void PlaceBlockGroupAndPavementMarking_ReportTheirMissingAssemblies()
        {
            Pick("Drainage", "0425 1 351");
            string launched = session.Run("UICLICK", "placeBlockGroupToolStripMenuItem", "UICLICK", "placePavementMarkingToolStripMenuItem");

            Assert.Contains("Unable to Load Place Block Group: ", launched);
            Assert.Contains("Unable to Load Pavement Marking Tool: ", launched);
        }
    }
}
