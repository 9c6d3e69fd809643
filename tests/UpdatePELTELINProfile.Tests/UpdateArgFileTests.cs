using System;
using System.IO;
using System.Reflection;
using Xunit;

namespace UpdatePELTELINProfile.Tests
{
    // The tool joins "\Support\Profiles\..." with backslashes: run under MONO_IOMAP=all (build/test.sh sets it).
    public class UpdateArgFileTests : IDisposable
    {
        const string Profile = "\"ACAD\"=\"c:\\\\peltelin2027.c3d\\\\Support;C:\\\\PELTELIN2027.C3D\\\\Fonts;c:\\\\PELTELIN2027.c3d\\\\Lisp;c:\\\\Peltelin2027.C3d\\\\Hatch\"";
        readonly string root = Path.Combine(Path.GetTempPath(), "argtest" + Guid.NewGuid().ToString("N").Substring(0, 8));
        readonly string c3dFile, acadFile;

        public UpdateArgFileTests()
        {
            string profiles = Path.Combine(root, "Inst", "Support", "Profiles");
            Directory.CreateDirectory(profiles);
            c3dFile = Path.Combine(profiles, "PELTELIN2027C3D.arg");
            acadFile = Path.Combine(profiles, "PELTELIN2027Acad.arg");
            File.WriteAllText(c3dFile, Profile);
            File.WriteAllText(acadFile, Profile);
        }

        public void Dispose() => Directory.Delete(root, true);

        static void RunMain(params string[] args)
        {
            MethodInfo main = Assembly.Load("UpdatePELTELINProfile").EntryPoint;
            try { main.Invoke(null, new object[] { args }); }
            catch (TargetInvocationException e) { throw e.InnerException; }
        }

        [Fact]
        public void Civil3D_RewritesTheC3DProfileWithTheEscapedUpperCaseFolder()
        {
            RunMain(root + "\\Inst", "Civil3D");

            string folder = root.ToUpper() + "\\\\INST\\\\";
            Assert.Equal("\"ACAD\"=\"" + folder + "Support;" + folder + "Fonts;" + folder + "Lisp;c:\\\\Peltelin2027.C3d\\\\Hatch\"",
                File.ReadAllText(c3dFile));
            Assert.Equal(Profile, File.ReadAllText(acadFile));
        }

        [Fact]
        public void AnyOtherPlatform_EvenInOtherCase_RewritesTheAcadProfile()
        {
            RunMain(root + "\\Inst", "civil3d");

            Assert.Equal(Profile, File.ReadAllText(c3dFile));
            Assert.StartsWith("\"ACAD\"=\"" + root.ToUpper() + "\\\\INST\\\\Support;", File.ReadAllText(acadFile));
        }

        [Fact]
        public void MissingPlatformArgument_Throws()
        {
            Assert.Throws<IndexOutOfRangeException>(() => RunMain(root + "\\Inst"));
        }
    }
}
