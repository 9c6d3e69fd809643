using System.IO;
using AssemblyLabelToggle;
using Autodesk.AutoCAD.ApplicationServices.Core;
using Host;
using Xunit;

namespace AssemblyLabelToggle.Tests
{
    // The overrule's on/off flag is static, so each test leaves the labels off.
    public class AssemblyLabelToggleTests
    {
        private static Session Start()
        {
            var session = new Session();
            session.Load(typeof(MyDrawOverrule).Assembly);
            session.Open(Path.Combine(Session.RepositoryRoot, "tests", "AssemblyLabelToggle.Tests", "two-assemblies.xml"));
            return session;
        }

        [Fact]
        public void ToggleLabelsEachAssemblyWithItsNameOneTextHeightBelowItsExtents()
        {
            Session session = Start();

            string on = session.Run("AssemblyLabelToggle");
            string off = session.Run("AssemblyLabelToggle");

            // INSUNITS 2: height 6; X mid of the extents, top at the lowest Y less 6; the assembly's colour
            Assert.Contains("Assembly 6: mtext \"Lane 12ft\" at (106,192.76,0) height 6 TopCenter color 3", on);
            Assert.Contains("Assembly 7: mtext \"Shoulder\" at (300.5,190.5,0) height 6 TopCenter color 256", on);
            Assert.Contains("Assembly 7: polyline (300,200,0) (290,199.5,0) color 256", off);
            Assert.DoesNotContain("mtext", off);
        }

        [Fact]
        public void AnyOtherInsunitsGivesHeightOnePointFive()
        {
            Session session = Start();
            Application.SetSystemVariable("INSUNITS", 6);

            string on = session.Run("AssemblyLabelToggle");
            session.Run("AssemblyLabelToggle");

            Assert.Contains("mtext \"Lane 12ft\" at (106,197.26,0) height 1.5 TopCenter", on);
        }
    }
}
