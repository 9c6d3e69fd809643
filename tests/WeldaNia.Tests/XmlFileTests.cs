using System;
using System.Collections.Generic;
using System.IO;
using Xunit;

namespace WeldaNia.Tests
{
    public class XmlFileTests
    {
        [Fact]
        public void ManifestKeepsTheValuesRead()
        {
            string file = Path.Combine(TempFolder.Create(), "manifest.xml");
            using (ManifestXMLUtilities utilities = new ManifestXMLUtilities())
            {
                ManifestXMLData manifest = new ManifestXMLData { CreatedBy = "Other tool", Version = "2.0" };
                manifest.ProjectFiles.Add(new ManifestXMLData.ProjectFile { URL = " plans/a.pdf ", SHA1 = "AB" });
                utilities.SerializeManifestXMLData(manifest, file);

                ManifestXMLData read = utilities.DeserializeManifestXMLFile(file);
                Assert.Equal("Other tool", read.CreatedBy);
                Assert.Equal("2.0", read.Version);
                Assert.Equal("plans/a.pdf", read.ProjectFiles[0].URL);
                Assert.Equal(new ManifestXMLData.ProjectFile { URL = "PLANS/A.PDF" }, read.ProjectFiles[0]);
            }
        }

        [Fact]
        public void ManifestWithAnUnknownElementIsRefused()
        {
            string file = Path.Combine(TempFolder.Create(), "manifest.xml");
            File.WriteAllText(file, "<Manifest><Extra /></Manifest>");
            using (ManifestXMLUtilities utilities = new ManifestXMLUtilities())
            {
                Assert.Throws<InvalidOperationException>(() => utilities.DeserializeManifestXMLFile(file));
            }
        }

        [Fact]
        public void ProjectIndexReadsBackWithItsComponentsAndSheets()
        {
            string file = Path.Combine(TempFolder.Create(), "index.xml");
            using (ProjectIndexXMLUtilities utilities = new ProjectIndexXMLUtilities())
            {
                ProjectIndexXMLData index = new ProjectIndexXMLData { ProjectRootDirectoryPath = "C:\\Proj", ManualSheetOrder = true };
                index.FileSheetInfo.Add(new ProjectIndexXMLData.FileSheetInfoData { FileName = "roadway.dwg" });
                utilities.SerializeProjectIndexXMLFile(index, file);

                ProjectIndexXMLData read = utilities.DeserializeProjectIndexXMLFile(file);
                Assert.Equal("C:\\Proj", read.ProjectRootDirectoryPath);
                Assert.True(read.ManualSheetOrder);
                Assert.Equal(12, read.ComponentMetadata.Components.ComponentList.Count);
                Assert.Equal("roadway.dwg", read.FileSheetInfo[0].FileName);
            }
        }

        [Fact]
        public void SignatoryFilesAreListedByPrefixAndDateAndFoundBySignedFile()
        {
            string project = TempFolder.Create();
            string metaInfo = Directory.CreateDirectory(Path.Combine(project, "_meta_info")).FullName;
            using (SignatoryXMLUtilities utilities = new SignatoryXMLUtilities())
            {
                SignatoryXMLData signatory = new SignatoryXMLData();
                signatory.SignedFiles.SignedFileData.Add(new SignatoryXMLData.SignedFileXMLData { URL = "plans/a.pdf" });
                utilities.SerializeSignatoryXMLFile(signatory, Path.Combine(metaInfo, "PE_20240305_090507.xml"));
                utilities.SerializeSignatoryXMLFile(new SignatoryXMLData(), Path.Combine(metaInfo, "LA_18991231_090507.xml"));
                File.WriteAllText(Path.Combine(metaInfo, "manifest.xml"), "<Manifest />");

                List<string> files = utilities.GetSignatoryFilesList(project);
                Assert.Equal(new[] { Path.Combine(metaInfo, "PE_20240305_090507.xml") }, files);

                List<SignatoryXMLData> signatories = new List<SignatoryXMLData> { utilities.DeserializeSignatoryXMLFile(files[0]), new SignatoryXMLData() };
                Assert.Single(utilities.GetSignatoryXMLDataBySignedFile(signatories, "plans/a.pdf"));
                Assert.Empty(utilities.GetSignatoryXMLDataBySignedFile(signatories, "plans/b.pdf"));
            }
        }

        [Fact]
        public void SignatoryListingSkipsAPrefixedFileWithoutADate()
        {
            string project = TempFolder.Create();
            string metaInfo = Directory.CreateDirectory(Path.Combine(project, "_meta_info")).FullName;
            File.WriteAllText(Path.Combine(metaInfo, "SSOManifest.xml"), "<SSOManifest />");
            File.WriteAllText(Path.Combine(metaInfo, "PE_20240305_090507.xml"), "<Signatory />");
            using (SignatoryXMLUtilities utilities = new SignatoryXMLUtilities())
            {
                Assert.Equal(new[] { Path.Combine(metaInfo, "PE_20240305_090507.xml") }, utilities.GetSignatoryFilesList(project));
            }
        }

        [Fact]
        public void SsoManifestKeepsItsCreationTime()
        {
            string file = Path.Combine(TempFolder.Create(), "sso.xml");
            using (SSOManifestXMLUtilities utilities = new SSOManifestXMLUtilities())
            {
                SSOManifestXMLData manifest = new SSOManifestXMLData { ProjectKey = "KEY-1", CreateDateTime = "2020-01-02T03:04:05" };
                manifest.ForeignSheets.ForeignSheetsList.Add(new SSOManifestXMLData.ForeignSheetXMLData { SheetNumber = "7" });
                utilities.SerializeSSOManifestXMLFile(manifest, file);

                SSOManifestXMLData read = utilities.DeserializeSSOManifestXMLFile(file);
                Assert.Equal("2020-01-02T03:04:05", read.CreateDateTime);
                Assert.Equal("7", read.ForeignSheets.ForeignSheetsList[0].SheetNumber);
            }
        }
    }
}
