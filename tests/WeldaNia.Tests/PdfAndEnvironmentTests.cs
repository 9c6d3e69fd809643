using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using iTextSharp.text;
using iTextSharp.text.pdf;
using Xunit;

namespace WeldaNia.Tests
{
    /// <summary>Sets the install folder (registry) and the MicroStation server (environment) before the environment classes first read them.</summary>
    public class InstallFolders
    {
        public InstallFolders()
        {
            Local = TempFolder.Create() + "\\";
            Utilities.WriteToLocalMachineRegistry("SOFTWARE\\PELTELIN\\PELTELIN2019.C3D", "PELTELIN2019.C3D.LOCAL", Local);
            Environment.SetEnvironmentVariable("FDOTSS4_SERVER", "/srv/fdot/");
        }

        public string Local { get; }
    }

    [CollectionDefinition("Environment")]
    public class EnvironmentCollection : ICollectionFixture<InstallFolders>
    {
    }

    [Collection("Environment")]
    public class PdfAndEnvironmentTests
    {
        private readonly InstallFolders folders;

        public PdfAndEnvironmentTests(InstallFolders folders)
        {
            this.folders = folders;
        }

        [Fact]
        public void EnvironmentPathsComeFromTheRegistryAndTheEnvironment()
        {
            Assert.Equal(folders.Local, Utilities.ReadFromLocalMachineRegistry("SOFTWARE\\PELTELIN\\PELTELIN2019.C3D", "PELTELIN2019.C3D.LOCAL"));
            Assert.Equal(folders.Local + "APPS\\UTL\\gs\\gswin32c.exe", PELTELINAutoCADEnvironment.GSCommandString);
            Assert.Equal("PELTELIN2019C3D", PELTELINAutoCADEnvironment.Civil3DProfileName);
            Assert.Equal("SOFTWARE\\Autodesk\\AutoCAD\\R23.0\\ACAD-2000:409\\Profiles\\PELTELIN2019C3D\\Drawing Window", PELTELINAutoCADEnvironment.ShowTabsRegistryPath);
            Assert.Equal("/srv/fdot/APPS\\UTL\\gs\\gswin32c.exe", PELTELINMicroStationEnvironment.GSCommandString);
            Assert.Equal("", Utilities.ReadFromLocalMachineRegistry("SOFTWARE\\PELTELIN\\None", "DataPath"));
        }

        [Fact]
        public void ProjectPdfMergesThePagesAndPlacesRotatedPagesByTheirOwnSize()
        {
            string root = TempFolder.Create();
            string first = Path.Combine(root, "first.pdf");
            string second = Path.Combine(root, "second.pdf");
            WritePdf(first, PageSize.Legal, PageSize.Ledger.Rotate());
            WritePdf(second, PageSize.Letter, PageSize.Letter.Rotate().Rotate());
            File.WriteAllText(Path.Combine(Directory.CreateDirectory(PELTELINAutoCADEnvironment.GSTempDirectory).FullName, "left.tmp"), "");

            Assert.True(GSUtilities.CreateProjectPDF(root, new List<string> { first, second }));
            // made again, as after a sheet changed: the first Project.pdf is not left open
            Assert.True(GSUtilities.CreateProjectPDF(root, new List<string> { first, second }));

            PdfReader project = new PdfReader(Path.Combine(root, "Project.pdf"));
            Assert.Equal(4, project.NumberOfPages);
            // the rotated ledger page is 1224 high as displayed, the legal page 1 of the same file 1008
            Assert.Contains("0 -1 1 0 0 1224 cm", Encoding.ASCII.GetString(project.GetPageContent(2)));
            // the letter page turned upside down: its sheet is placed back onto the page, not beside it
            Assert.Contains("q -1 0 0 -1 612 792 cm /Xf4 Do Q", Encoding.ASCII.GetString(project.GetPageContent(4)));
            project.Close();
            Assert.Empty(Directory.GetFiles(PELTELINAutoCADEnvironment.GSTempDirectory));
        }

        [Fact]
        public void ProjectPdfTakesTheMissingPageForAnInputThatIsNotThere()
        {
            string root = TempFolder.Create();
            string sheet = Path.Combine(root, "sheet.pdf");
            WritePdf(sheet, PageSize.Legal);

            Assert.True(GSUtilities.CreateProjectPDF(root, new List<string> { Path.Combine(root, "gone.pdf"), sheet }));

            PdfReader project = new PdfReader(Path.Combine(root, "Project.pdf"));
            Assert.Equal(2, project.NumberOfPages);
            PdfDictionary forms = project.GetPageN(1).GetAsDict(PdfName.Resources).GetAsDict(PdfName.Xobject);
            PrStream form = (PrStream)PdfReader.GetPdfObject(forms.Get(forms.Keys.Cast<PdfName>().First()));
            Assert.Contains("(File missing)", Encoding.ASCII.GetString(PdfReader.GetStreamBytes(form)));
            project.Close();
        }

        private static void WritePdf(string path, params Rectangle[] pageSizes)
        {
            Document document = new Document(pageSizes[0]);
            PdfWriter.GetInstance(document, new FileStream(path, FileMode.Create));
            document.Open();
            foreach (Rectangle pageSize in pageSizes)
            {
                document.SetPageSize(pageSize);
                document.NewPage();
                document.Add(new Paragraph("page"));
            }
            document.Close();
        }
    }
}
