using System;
using System.IO;
using Renvoto.Logging;
using Xunit;

namespace RenvotoLogging.Tests
{
    public class FileLoggerTests : IDisposable
    {
        readonly string folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"), "logs");
        DateTime now = new DateTime(2026, 1, 29, 18, 20, 12);

        public void Dispose()
        {
            if (Directory.Exists(folder)) Directory.Delete(folder, true);
        }

        FileLogger Logger(long maxLogBytes = 5 * 1024 * 1024) => new FileLogger(new FileLoggerOptions
        {
            FolderPath = folder,
            FileName = "RenvotoService.Log",
            MaxLogBytes = maxLogBytes,
            NowLocal = () => now,
            NowUtc = () => now,
        });

        string LogFile => Path.Combine(folder, "RenvotoService.Log");

        string Archive(int daysOld)
        {
            var path = Path.Combine(folder, $"RenvotoService.old{daysOld}.Log");
            File.WriteAllText(path, "x");
            File.SetLastWriteTime(path, now.AddDays(-daysOld));
            return path;
        }

        [Fact]
        public void WriteLine_CreatesTheFolderAndAppendsTimestampedLines_DropsBlankOnes()
        {
            ILogger logger = Logger();

            logger.WriteLine("started");
            logger.WriteLine("  ");
            logger.Log("done");

            Assert.Equal(new[] { "2026-01-29 18:20:12.000: started", "2026-01-29 18:20:12.000: done" }, File.ReadAllLines(LogFile));
        }

        [Fact]
        public void WriteLine_RotatesOnceTheFileReachedTheLimit_SoItCanExceedItByOneEntry()
        {
            var logger = Logger(maxLogBytes: 40);

            logger.WriteLine("first");
            logger.WriteLine("second, past the limit");
            now = now.AddSeconds(1);
            logger.WriteLine("third");

            var archive = Path.Combine(folder, "RenvotoService.20260129_182013.Log");
            Assert.Equal(2, File.ReadAllLines(archive).Length);
            Assert.True(new FileInfo(archive).Length > 40);
            Assert.Equal(new[] { "2026-01-29 18:20:13.000: third" }, File.ReadAllLines(LogFile));
        }

        [Fact]
        public void Cleanup_DeletesArchivesPastRetention_FirstThenAtMostHourly_CleanupNowAnyTime()
        {
            Directory.CreateDirectory(folder);
            var old = Archive(31);
            var recent = Archive(29);
            var logger = Logger();

            logger.WriteLine("first call cleans up");
            Assert.False(File.Exists(old));
            Assert.True(File.Exists(recent));

            var old2 = Archive(40);
            now = now.AddMinutes(59);
            logger.WriteLine("within the hour");
            Assert.True(File.Exists(old2));
            now = now.AddMinutes(1);
            logger.WriteLine("an hour later");
            Assert.False(File.Exists(old2));

            var old3 = Archive(40);
            logger.CleanupNow();
            Assert.False(File.Exists(old3));
            Assert.True(File.Exists(LogFile));
        }

        [Fact]
        public void LogEx_WritesTheExceptionChain_AndThrowsOnNull()
        {
            var logger = Logger();
            Exception ex;
            try { throw new InvalidOperationException("outer", new ArgumentException("inner")); }
            catch (Exception e) { ex = e; }

            logger.LogEx(ex);

            var text = File.ReadAllText(LogFile);
            Assert.Contains("[EXCEPTION]", text);
            Assert.Contains("Base Exception: outer", text);
            Assert.Contains("Stack Trace: ", text);
            Assert.Contains("Inner Exception # 1 | inner", text);
            Assert.Throws<ArgumentNullException>(() => logger.LogEx(null));
        }

        [Fact]
        public void Constructor_RequiresFolderAndFileName_WriteLineSwallowsWriteFailures()
        {
            Assert.Throws<ArgumentNullException>(() => new FileLogger(null));
            Assert.Throws<ArgumentException>(() => new FileLogger(new FileLoggerOptions { FolderPath = " ", FileName = "a.Log" }));
            Assert.Throws<ArgumentException>(() => new FileLogger(new FileLoggerOptions { FolderPath = folder, FileName = "" }));

            var logger = Logger();
            Directory.Delete(folder);
            logger.WriteLine("folder gone");
            Assert.False(Directory.Exists(folder));
        }
    }
}
