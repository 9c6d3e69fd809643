using System;
using System.IO;
using System.Linq;
using PELTELIN.Survey.FeatureCodes.Xml;
using PELTELIN.Survey.FeatureCodes.Xml.Data;
using Xunit;

namespace PELTELINSurveyFeatureCodesXml.Tests
{
    public class FeatureCodesXmlTests : IDisposable
    {
        readonly string folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
        readonly string mappings;

        public FeatureCodesXmlTests()
        {
            Directory.CreateDirectory(folder);
            mappings = Write("mappings.xml", @"<FeatureCodePickListMappings>
  <Mapping FeatureCode=""TREE"" PlaceHolder=""Species"" PickList=""Oak"" />
  <Mapping FeatureCode=""TREE"" PlaceHolder=""Species"" PickList=""Ash"" />
  <Mapping FeatureCode=""POLE"" PlaceHolder=""Material"" PickList=""Wood"" />
  <Mapping FeatureCode=""POLE"" PlaceHolder=""Species"" PickList=""Elm"" />
  <Mapping FeatureCode=""TREE"" PlaceHolder=""Species"" PickList=""Oak"" />
</FeatureCodePickListMappings>");
        }

        public void Dispose() => Directory.Delete(folder, true);

        string Write(string name, string text)
        {
            var path = Path.Combine(folder, name);
            File.WriteAllText(path, text);
            return path;
        }

        [Fact]
        public void GetFeatureCodes_IsDistinctAndSorted()
        {
            Assert.Equal(new[] { "POLE", "TREE" }, PickListMappingXml.GetFeatureCodes(mappings));
        }

        [Fact]
        public void GetPlaceHolders_AllOrOfOneFeatureCode_MatchedExactly()
        {
            Assert.Equal(new[] { "Material", "Species" }, PickListMappingXml.GetPlaceHolders(mappings));
            Assert.Equal(new[] { "Material", "Species" }, PickListMappingXml.GetPlaceHolders(mappings, "POLE"));
            Assert.Empty(PickListMappingXml.GetPlaceHolders(mappings, "pole"));
        }

        [Fact]
        public void GetPickListOptions_AllOrOfOnePlaceHolder_MergedOverFeatureCodes()
        {
            Assert.Equal(new[] { "Ash", "Elm", "Oak", "Wood" }, PickListMappingXml.GetPickListOptions(mappings));
            Assert.Equal(new[] { "Ash", "Elm", "Oak" }, PickListMappingXml.GetPickListOptions(mappings, "Species"));
        }

        [Fact]
        public void GetFeatureCodePickList_KeepsDuplicatesAndDocumentOrder()
        {
            var list = FeatureCodePickListMappingXmlData.GetFeatureCodePickList(mappings, "TREE");

            Assert.Equal(new[] { "Oak", "Ash", "Oak" }, list.Select(m => m.PickList));
            Assert.All(list, m => Assert.Equal(("TREE", "Species"), (m.FeatureCode, m.PlaceHolder)));
        }

        [Fact]
        public void Serialize_WritesAFileThatDeserializeAndTheQueriesRead()
        {
            var data = FeatureCodePickListMappingXmlData.Deserialize(mappings);
            Assert.Equal(5, data.Mappings.Count);
            data.Mappings.Add(new Mapping { FeatureCode = "CURB", PlaceHolder = "Type", PickList = "F" });
            var copy = Path.Combine(folder, "copy.xml");

            FeatureCodePickListMappingXmlData.Serialize(data, copy);

            Assert.Equal(6, FeatureCodePickListMappingXmlData.Deserialize(copy).Mappings.Count);
            Assert.Equal(new[] { "CURB", "POLE", "TREE" }, PickListMappingXml.GetFeatureCodes(copy));
        }

        [Fact]
        public void GetFeatureCodeXmlData_ReadsFeatureCodesAtAnyDepth_MissingAttributesAreNull()
        {
            var settings = Write("settings.xml", @"<Settings>
  <Group><FeatureCode fc_type=""Point"" geometry=""Point"" units=""ft"" feature=""TREE"" alias=""TR"" prompt=""Tree""
     dtm_attrib=""Ignore"" zone=""2"" point_prefix=""T"" builder_template=""Tree.tpl"" /></Group>
  <FeatureCode feature=""EP"" />
</Settings>");

            var codes = SOLVETRASettingXml.GetFeatureCodeXmlData(settings);

            Assert.Equal(2, codes.Count);
            var t = codes[0];
            Assert.Equal(new[] { "Point", "Point", "ft", "TREE", "TR", "Tree", "Ignore", "2", "T", "Tree.tpl" },
                new[] { t.FcType, t.Geometry, t.Units, t.Feature, t.Alias, t.Prompt, t.DtmAttrib, t.Zone, t.PointPrefix, t.BuilderTemplate });
            Assert.Equal("EP", codes[1].Feature);
            Assert.Null(codes[1].FcType);
            Assert.Null(codes[1].BuilderTemplate);
        }

        [Fact]
        public void MissingFile_QueriesGiveEmptyLists_DeserializeThrows()
        {
            var missing = Path.Combine(folder, "none.xml");

            Assert.Empty(PickListMappingXml.GetFeatureCodes(missing));
            Assert.Empty(SOLVETRASettingXml.GetFeatureCodeXmlData(missing));
            Assert.Empty(FeatureCodePickListMappingXmlData.GetFeatureCodePickList(missing, "TREE"));
            Assert.Throws<FileNotFoundException>(() => FeatureCodePickListMappingXmlData.Deserialize(missing));
        }

        [Fact]
        public void MappingWithoutAnAttribute_MakesTheQueriesThrow()
        {
            var partial = Write("partial.xml", @"<FeatureCodePickListMappings>
  <Mapping FeatureCode=""TREE"" PlaceHolder=""Species"" PickList=""Oak"" />
  <Mapping PlaceHolder=""Species"" />
</FeatureCodePickListMappings>");

            Assert.Throws<NullReferenceException>(() => PickListMappingXml.GetFeatureCodes(partial));
            Assert.Throws<NullReferenceException>(() => PickListMappingXml.GetPickListOptions(partial, "Species"));
            Assert.Throws<NullReferenceException>(() => FeatureCodePickListMappingXmlData.GetFeatureCodePickList(partial, "TREE"));
        }
    }
}
