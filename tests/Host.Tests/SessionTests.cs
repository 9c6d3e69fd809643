using System.IO;
using Host;
using Xunit;

namespace Host.Tests
{
    public class SessionTests
    {
        private static string Sample => Path.Combine(Session.RepositoryRoot, "tests", "Host.Tests", "sample.xml");

        [Fact]
        public void ScriptCreatesListsSavesAndReopensObjects()
        {
            var session = new Session();
            session.Open(Sample);
            string saved = Path.Combine(Path.GetTempPath(), "host-test-" + System.Guid.NewGuid().ToString("N") + ".xml");

            session.Run("LINE", "0,0", "3,4", "", "PLINE", "0,0", "10,0", "10,10", "C", "SAVEAS", saved);
            string listed = session.Run("OPEN", saved, "LIST", "ALL", "");
            File.Delete(saved);

            Assert.Contains("Line handle=A0 layer=PIPES start=0,0,0 end=30,40,0", listed);
            Assert.Contains("value code=1000 0430-11", listed);
            Assert.Contains("BlockReference handle=A1 layer=0 block=TAG position=10,5,0", listed);
            Assert.Contains("drawn: circle (10,5,0) radius 1", listed);
            Assert.Contains("AttributeReference handle=", listed);
            Assert.Contains("drawn: text \"17\" at (10,5,0) height 0.5", listed);
            Assert.Contains("start=0,0,0 end=3,4,0", listed);
            Assert.Contains("Polyline handle=", listed);
            Assert.Contains("closed=true", listed);
        }

        [Fact]
        public void PluginListLoadsEachPluginAndRegistersItsCommands()
        {
            var session = new Session();
            string list = Path.Combine(Path.GetTempPath(), "plugins-" + System.Guid.NewGuid().ToString("N") + ".txt");
            File.WriteAllLines(list, new[] { "# a comment", "", "002_AssemblyLabelToggle/src/bin/Debug/AssemblyLabelToggle.dll" });

            string loaded = session.LoadPluginList(list);
            File.Delete(list);
            session.Open(null);
            string ran = session.Run("ASSEMBLYLABELTOGGLE", "NOSUCHCOMMAND");

            Assert.Contains("Loaded AssemblyLabelToggle (1 command).", loaded);
            Assert.Contains("Command: ASSEMBLYLABELTOGGLE\nRegenerating model.", ran);
            Assert.Contains("Unknown command \"NOSUCHCOMMAND\".", ran);
        }
    }
}
