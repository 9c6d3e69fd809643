using System;
using System.IO;
using Host;
using Microsoft.Win32;
using PELTELIN.CADD.Common;
using TalleRio;
using Xunit;

namespace TalleRio.Tests
{
    // The install folder (LocalDirectoryReg) is read once: a throw-away registry store points it at a temp folder whose
    // APPS\PELTELINRibbonTab\PELTELINRibbonTab.xml each test writes before it rebuilds the tab.
    public class RibbonTabTests
    {
        private static readonly string Local = Path.Combine(Path.GetTempPath(), "talle-rio-" + Guid.NewGuid().ToString("N"));
        private static readonly string TabFolder = Path.Combine(Local, "APPS", "PELTELINRibbonTab");

        static RibbonTabTests()
        {
            Directory.CreateDirectory(TabFolder);
            string before = Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH");
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Local, "registry"));
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\PELTELIN\PELTELIN2027.C3D"))
                key.SetValue("PELTELIN2027.C3D.LOCAL", Local);
            Assert.Equal(Local, PELTELIN2027C3DEnvironment.LocalDirectoryReg);
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", before);
        }

        private static string Rebuild(string xml)
        {
            File.WriteAllText(Path.Combine(TabFolder, "PELTELINRibbonTab.xml"), xml);
            var session = new Session();
            session.Load(typeof(PELTELINRibbonTab).Assembly);
            return session.Run("RemoveTalleRio", "TalleRio", "RIBBON");
        }

        [Fact]
        public void ShippedTabListsTheSuiteAndAClickRunsTheButtonsCommand()
        {
            string shipped = File.ReadAllText(Path.Combine(Session.RepositoryRoot, "024_TalleRio", "APPS", "PELTELINRibbonTab", "PELTELINRibbonTab.xml"));
            string shown = Rebuild(shipped);

            Assert.Contains("Tab \"PELTELIN\" Id=PELTELIN_RIBBON_TAB_ID", shown);
            Assert.Contains("Button \"Create File\" Size=Large Orientation=Vertical ShowText=True Command=\"CreateFileAcad \"", shown);
            // buttons, then the main flow panel, the break, and the slide-out flow panel
            int create = shown.IndexOf("Create File"), flow = shown.IndexOf("FlowPanel"), update = shown.IndexOf("Update Sheet Sets"),
                pause = shown.IndexOf("PanelBreak"), clear = shown.IndexOf("Clear File Preferences");
            Assert.True(create < flow && flow < update && update < pause && pause < clear);

            string clicked = new Session().Run("RIBBONCLICK", "Remove PELTELIN Tab", "RIBBON");
            Assert.Contains("Command: RemoveTalleRio", clicked);
            Assert.Contains("The ribbon has no tabs.", clicked);
        }

        [Fact]
        public void CommandTypesGiveLispAppBrowserOrScriptTextAndHelpOnlyHttpIsAUrl()
        {
            string shown = Rebuild(@"<PELTELINRibbonTab><RibbonPanel><SubPanel Title='Tools'><Buttons>
                <ButtonData Text='App'><CommandParameter>bin\tool.exe</CommandParameter><CommandType>Application</CommandType>
                  <HelpSource>https://example.org/help</HelpSource><ShowText>false</ShowText></ButtonData>
                <ButtonData Text='Web'><CommandParameter>http://example.org</CommandParameter><CommandType>URL</CommandType>
                  <HelpSource>http://example.org/help</HelpSource></ButtonData>
              </Buttons></SubPanel></RibbonPanel></PELTELINRibbonTab>".Replace('\'', '"'));

            string app = Path.Combine(Local, "APPS", @"bin\tool.exe").Replace(@"\", @"\\");
            Assert.Contains("Button \"App\" Size=Standard Orientation=Horizontal ShowText=True Command=\"(startapp \"" + app + "\") \" Help=file://" +
                            Path.Combine(TabFolder, "Help", "https:"), shown);
            Assert.Contains("Command=\"Browser \"http://example.org\" \" Help=http://example.org/help", shown);
            Assert.Contains("Panel \"Tools\"", shown);
        }
    }
}
