using System;
using System.IO;
using Xunit;

namespace PELTELIN.CADD.Common.Tests
{
    public class UtilitiesTests
    {
        [Fact]
        public void WriteToLogFile_creates_the_folder_and_appends_each_entry()
        {
            string logFilePath = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString(), "Logs", "log.txt");

            Utilities.WriteToLogFile(logFilePath, "first", null);
            Utilities.WriteToLogFile(logFilePath, "second", new InvalidOperationException("broken"));

            string[] lines = File.ReadAllLines(logFilePath);
            Assert.Equal(7, lines.Length);
            Assert.Equal(new[] { "Message: first", "" }, new[] { lines[1], lines[2] });
            Assert.Equal(new[] { "Message: second", "Exception: broken", "" }, new[] { lines[4], lines[5], lines[6] });
        }
    }
}
