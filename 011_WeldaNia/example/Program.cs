// Example of the 011_WeldaNia electronic delivery library: runs each job on files it makes in a try folder.
// Start: MONO_IOMAP=all mono 011_WeldaNia/example/bin/Debug/WeldaNiaExample.exe [try folder]
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;
using iTextSharp.text;
using iTextSharp.text.pdf;
using WeldaNia;
using Utilities = WeldaNia.Utilities;

namespace WeldaNiaExample
{
    public static class Program
    {
        public static void Main(string[] args)
        {
            string root = Path.GetFullPath(args.Length > 0 ? args[0] : "weldania-try");
            string metaInfo = Path.Combine(root, "_meta_info");
            Directory.CreateDirectory(metaInfo);
            Console.WriteLine("Try folder: " + root);

            // Project ID: the 4.0 model written as a 4.0 file, read back, then written in 3.21 format and read back.
            ProjectIdXMLData projectId = NewProjectId();
            string projectId40File = Path.Combine(root, "projectId40.xml");
            using (StreamWriter writer = new StreamWriter(projectId40File))
            {
                new XmlSerializer(typeof(ProjectIdXMLData)).Serialize(writer, projectId);
            }
            string projectId321File = Path.Combine(metaInfo, "projectId.xml");
            using (ProjectIdXMLUtilities projectIdUtilities = new ProjectIdXMLUtilities())
            {
                ProjectIdXMLData read40 = projectIdUtilities.DeserializeProjectIdXMLFile(projectId40File);
                Console.WriteLine("4.0 file read: " + read40.GetFinancialProjectId() + ", county " + read40.Location.Segments.Segment[0].CountyCode + " " + read40.Location.Segments.Segment[0].CountyName);
                projectIdUtilities.SerializeProjectIdXMLFile(read40, projectId321File);
                Console.WriteLine("3.21 file written: " + projectId321File);
                Console.WriteLine(File.ReadAllText(projectId321File));
                ProjectIdXMLData read321 = projectIdUtilities.DeserializeProjectIdXMLFile(projectId321File);
                ProjectIdXMLData.SegmentXmlData segment = read321.Location.Segments.Segment[0];
                Console.WriteLine("3.21 file read: financial project " + read321.GetFinancialProjectId() + ", federal aid number " + read321.GetFederalAidNumber()
                    + ", county " + segment.CountyCode + " " + segment.CountyName + ", section " + segment.Section + " " + segment.SubSection
                    + ", contract date " + read321.Identification.Contract.Date + ", in house " + read321.Identification.Contract.InHouse);
                string again321File = Path.Combine(root, "projectId321-again.xml");
                projectIdUtilities.SerializeProjectIdXMLFile(read321, again321File);
                Console.WriteLine("3.21 round trip gives the same file: " + (File.ReadAllText(again321File) == File.ReadAllText(projectId321File)));
            }
            Console.WriteLine("Financial project id from the project folder: " + ProjectIdXMLUtilities.GetFinancialProjectId(root));

            // Manifest, project index, signatory and SSO manifest files.
            string manifestFile = Path.Combine(metaInfo, "manifest.xml");
            using (ManifestXMLUtilities manifestUtilities = new ManifestXMLUtilities())
            {
                ManifestXMLData manifest = new ManifestXMLData();
                manifest.ManifestHeaderXMLData.Processed.ProccesedBy.Name = "J. Engineer";
                manifest.ProjectFiles.Add(new ManifestXMLData.ProjectFile { URL = "plans/roadway.pdf", SHA1 = "0" });
                manifestUtilities.SerializeManifestXMLData(manifest, manifestFile);
                ManifestXMLData readManifest = manifestUtilities.DeserializeManifestXMLFile(manifestFile);
                Console.WriteLine("Manifest read: " + readManifest.ProjectFiles.Count + " file(s), processed by " + readManifest.ManifestHeaderXMLData.Processed.ProccesedBy.Name + ", created by " + readManifest.CreatedBy);
            }
            string indexFile = Path.Combine(root, "projectIndex.xml");
            using (ProjectIndexXMLUtilities indexUtilities = new ProjectIndexXMLUtilities())
            {
                ProjectIndexXMLData index = new ProjectIndexXMLData { ProjectRootDirectoryPath = root };
                indexUtilities.SerializeProjectIndexXMLFile(index, indexFile);
                ProjectIndexXMLData readIndex = indexUtilities.DeserializeProjectIndexXMLFile(indexFile);
                Console.WriteLine("Project index read: " + readIndex.ComponentMetadata.Components.ComponentList.Count + " components, path " + readIndex.ProjectRootDirectoryPath);
            }
            using (SignatoryXMLUtilities signatoryUtilities = new SignatoryXMLUtilities())
            {
                SignatoryXMLData signatory = new SignatoryXMLData();
                signatory.HeaderData.ProcessionalData.Name = "J. Engineer";
                signatory.SignedFiles.SignedFileData.Add(new SignatoryXMLData.SignedFileXMLData { URL = "plans/roadway.pdf" });
                signatoryUtilities.SerializeSignatoryXMLFile(signatory, Path.Combine(metaInfo, "PE_20240305_090507.xml"));
                List<SignatoryXMLData> signatories = new List<SignatoryXMLData>();
                foreach (string signatoryFile in signatoryUtilities.GetSignatoryFilesList(root))
                {
                    Console.WriteLine("Signatory file: " + Path.GetFileName(signatoryFile));
                    signatories.Add(signatoryUtilities.DeserializeSignatoryXMLFile(signatoryFile));
                }
                Console.WriteLine("Signatories of plans/roadway.pdf: " + signatoryUtilities.GetSignatoryXMLDataBySignedFile(signatories, "plans/roadway.pdf").Count);
            }
            string ssoManifestFile = Path.Combine(root, "SSOManifest.xml");
            using (SSOManifestXMLUtilities ssoUtilities = new SSOManifestXMLUtilities())
            {
                SSOManifestXMLData ssoManifest = new SSOManifestXMLData { ProjectKey = "KEY-1" };
                ssoManifest.ForeignSheets.ForeignSheetsList.Add(new SSOManifestXMLData.ForeignSheetXMLData { SheetNumber = "1", County = "Lee" });
                ssoUtilities.SerializeSSOManifestXMLFile(ssoManifest, ssoManifestFile);
                SSOManifestXMLData readSso = ssoUtilities.DeserializeSSOManifestXMLFile(ssoManifestFile);
                Console.WriteLine("SSO manifest read: project " + readSso.ProjectKey + ", " + readSso.ForeignSheets.ForeignSheetsList.Count + " foreign sheet(s), created " + readSso.CreateDateTime);
            }

            // Utilities, file lists, system information and the value maps.
            Console.WriteLine("Valid project structure: " + Utilities.IsValidProjectStructure(root));
            Console.WriteLine("SHA-1 of the manifest: " + Utilities.GetFormattedSHA1HashCode(manifestFile));
            Console.WriteLine("Date stamp " + Utilities.GetDateStamp() + ", unformatted " + Utilities.GetUnformattedDateString(Utilities.GetDateStamp()));
            Console.WriteLine("IsNumeric(\"123\") " + Utilities.IsNumeric("123") + ", IsDecimalFormat(\"1.5\") " + Utilities.IsDecimalFormat("1.5"));
            Console.WriteLine("Florida counties: " + Utilities.GetFloridaCounties().CountiesList.Count + ", sheet components: " + Utilities.GetDefaultSheetComponents().ComponentsList.Count);
            File.WriteAllText(Path.Combine(root, "sheets.dst"), "");
            File.WriteAllText(Path.Combine(root, "plot.ps"), "%!PS");
            Console.WriteLine("Sheet set files: " + AutoCAD_File_Utilities.GetSheetSetFilesList(root).Count + ", postscript files: " + AutoCAD_File_Utilities.GetPostscriptFilesList(root).Count);
            foreach (object label in vmf.vmf1_inputtoresult.Create("I"))
            {
                Console.WriteLine("Federal aid type I: " + label);
            }
            SystemInfoUtilities systemInfo = new SystemInfoUtilities();
            Console.WriteLine("System: " + systemInfo.OsPlatform + " " + systemInfo.OsVersionStr + ", " + systemInfo.ProcessorCount + " processors, CLR " + systemInfo.ClrMajorVersionNum + "." + systemInfo.ClrMinorVersionNum);

            // Environment paths: the install folder set in the (emulated) registry, the MicroStation server from the environment.
            Utilities.WriteToLocalMachineRegistry("SOFTWARE\\PELTELIN\\PELTELIN2019.C3D", "PELTELIN2019.C3D.LOCAL", root + "\\");
            Console.WriteLine("AutoCAD apps folder: " + PELTELINAutoCADEnvironment.AppsDirectory + ", Ghostscript: " + PELTELINAutoCADEnvironment.GSCommandString);
            Console.WriteLine("MicroStation apps folder (FDOTSS4_SERVER): " + PELTELINMicroStationEnvironment.AppsDirectory);

            // Project PDF: two PDF sheets, one of them landscape (rotated), merged into Project.pdf.
            string portrait = Path.Combine(root, "sheet1.pdf");
            string landscape = Path.Combine(root, "sheet2.pdf");
            WriteSheet(portrait, PageSize.Letter, "Sheet 1");
            WriteSheet(landscape, PageSize.Ledger.Rotate(), "Sheet 2");
            GSUtilities.CreateProjectPDF(root, new List<string> { portrait, landscape });
            PdfReader project = new PdfReader(Path.Combine(root, "Project.pdf"));
            Console.WriteLine("Project.pdf: " + project.NumberOfPages + " pages");
            project.Close();
        }

        private static ProjectIdXMLData NewProjectId()
        {
            ProjectIdXMLData projectId = new ProjectIdXMLData();
            projectId.Identification.ProjectKey = "KEY-1";
            projectId.Identification.Financial.Item = "123456";
            projectId.Identification.Financial.Segment = "1";
            projectId.Identification.Financial.PhaseGroup = "5";
            projectId.Identification.Financial.PhaseType = "2";
            projectId.Identification.Financial.Sequence = "01";
            projectId.Identification.FederalAidNumber.FANRoute = "1234";
            projectId.Identification.FederalAidNumber.FANImprovement = "567";
            projectId.Identification.FederalAidNumber.FANType = "I: INTERSTATE";
            projectId.Identification.Contract.Number = "E1234";
            projectId.Identification.Contract.Date = "3/7/2021";
            projectId.Location.Designation = "SR 80";
            projectId.Location.Segments.Segment.Add(new ProjectIdXMLData.SegmentXmlData { CountyCode = "07", Section = "030", SubSection = "001", BegMilePost = "1.5", EndMilePost = "2.25" });
            projectId.Location.StateRoads.StateRoad.Add(new ProjectIdXMLData.StateRoadXmlData { Number = "80" });
            projectId.Disciplines.Roadway = true;
            projectId.Disciplines.Drainage = true;
            projectId.Bridges.BridgeData.Add(new ProjectIdXMLData.BridgeXmlData { Number = "120001", On = "SR 80", Over = "Caloosahatchee" });
            projectId.Description.General = "Widening";
            projectId.Management.PELTELINManager = "A. Manager";
            projectId.Management.ProjectBy.FirmName = "Firm";
            projectId.Management.ProfessionalsOfRecord.ProfessionalOfRecordData.Add(new ProjectIdXMLData.ProfessionalOfRecordXmlData { Name = "J. Engineer", AreaOfResponsibility = "Roadway" });
            projectId.LocationAddress.Address.Add(new ProjectIdXMLData.AddressXmlData { Address1 = "1 Main St", City = "LaBelle", County = "Hendry", State = "FL", ZipCode = "33935" });
            return projectId;
        }

        private static void WriteSheet(string path, Rectangle pageSize, string text)
        {
            Document document = new Document(pageSize);
            PdfWriter.GetInstance(document, new FileStream(path, FileMode.Create));
            document.Open();
            document.Add(new Paragraph(text));
            document.Close();
        }
    }
}
