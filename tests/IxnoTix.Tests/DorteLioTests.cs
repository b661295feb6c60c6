/*
 * Checks IniFile and LoggerClass. For IniFile it covers write and read-back, comments and quotes,
 * values before any section, typed getters with defaults and limits, and appending "value;name"
 * text files. For LoggerClass it covers time-stamped lines, the shared static log, and starting a
 * new file once the maximum size is passed. The logger writes in the background, so its tests poll
 * the files with WaitForLines before asserting.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using DorteLio;
using Xunit;

namespace IxnoTix.Tests
{
    public class DorteLioTests
    {
        [Fact]
        public void IniFileWrittenAndReadBackKeepsSectionsAndValues()
        {
            using (new TempDirectory())
            {
                var ini = new IniFile();
                // HeaderList lines are written ahead of the sections.
                ini.HeaderList.Add("; made by a test");
                ini.Put("Unit", "Name", "lamp one");
                // A list value is written and read back as the same three strings.
                ini.Put("Unit", "Pixels", new List<string> { "3", "17", "40" });
                ini.Put("Scan", "Time", "12.5");
                ini.WriteFile("unit.ini");

                var read = new IniFile("unit.ini");
                Assert.Equal("unit.ini", read.GetFilename());
                Assert.Equal("lamp one", read.GetString("Unit", "Name"));
                Assert.Equal(new[] { "3", "17", "40" }, read.GetList("Unit", "Pixels"));
                Assert.Equal(12.5, read.GetDouble("Scan", "Time"));
                // The keys come back in the order they were put.
                Assert.Equal(new[] { "Name", "Pixels" }, read.GetSection("Unit").Keys);
                Assert.Null(read.GetSection("None"));
                // WriteFile with no name, on an IniFile made without a file, throws.
                Assert.Throws<Exception>(() => new IniFile().WriteFile());
            }
        }

        [Fact]
        public void IniFileSkipsCommentsUnquotesValuesAndKeepsLinesBeforeASection()
        {
            using (new TempDirectory())
            {
                // "early=1" sits before any section, "[ Main ]" is trimmed to Main, and the last
                // two lines cover an unparsable date and a line without '='.
                File.WriteAllLines("in.ini", new[] { "early=1", "; comment", "[ Main ]", "Title = \"a b\" ; note", "Flag=0",
                    "Count=3.7", "Big=900", "When=2015-11-26 08:46:09", "Bad date=soon", "no value line" });
                var ini = new IniFile("in.ini");
                Assert.Equal("1", ini.GetString(IniFile.DEFAULTSECTIONNAME, "early"));
                Assert.Equal("a b", ini.GetString("Main", "Title"));
                // Flag=0 reads false even with a default of true; a missing key gives the default,
                // which is false when none is passed.
                Assert.False(ini.GetBoolean("Main", "Flag", true));
                Assert.True(ini.GetBoolean("Main", "Missing", true));
                Assert.False(ini.GetBoolean("Main", "Missing"));
                // 3.7 reads as the integer 3.
                Assert.Equal(3, ini.GetInteger("Main", "Count"));
                Assert.Equal(500, ini.GetInteger("Main", "Big", 0, 0, 500));
                Assert.Equal(-4, ini.GetInteger("Main", "Missing", -4));
                // "a b" is not a number, so the default 10 is returned.
                Assert.Equal(10, ini.GetDouble("Main", "Title", 10));
                Assert.Equal(1, ini.GetDouble("Main", "Big", 0, 0, 1));
                Assert.Equal(new DateTime(2015, 11, 26, 8, 46, 9), ini.GetDateTime("Main", "When", DateTime.MinValue));
                Assert.Equal(DateTime.MinValue, ini.GetDateTime("Main", "Missing", DateTime.MinValue));
                // A line without '=' makes no key, so the default comes back.
                Assert.Equal("d", ini.GetValue("Main", "no value line", "d"));

                // In an appended text file the part before ';' becomes the key and the part after
                // it the value; the comment and the line without ';' add nothing, which leaves a
                // single entry.
                File.WriteAllLines("extra.txt", new[] { "; settings", "512;Defective Pixel", "plain line" });
                ini.AppendTxtFile("extra.txt", "Extra");
                Assert.Equal("in.ini", ini.GetFilename());   // the ini keeps its own name
                Assert.Equal("Defective Pixel", ini.GetString("Extra", "512"));
                Assert.Single(ini.GetSection("Extra"));
            }
        }

        /// <summary>
        /// Polls up to 100 times, 50 ms apart (about 5 s), until the file has at least count lines.
        /// On timeout it returns whatever is there, or an empty array, so the caller's assertion
        /// reports the shortfall.
        /// </summary>
        private static string[] WaitForLines(string file, int count)
        {
            for (int t = 0; t < 100; t++)
            {
                if (File.Exists(file))
                {
                    string[] lines = File.ReadAllLines(file);
                    if (lines.Length >= count) return lines;
                }
                Thread.Sleep(50);
            }
            return File.Exists(file) ? File.ReadAllLines(file) : new string[0];
        }

        [Fact]
        public void LoggerWritesTimeStampedLinesIntoItsFolder()
        {
            using (new TempDirectory())
            {
                // The header is the first line of the file, so three lines means the header plus
                // both logged lines.
                var log = new LoggerClass("Unit") { header = "log of unit" };
                log.LogLine("first", false);
                log.ErrorLine("second");
                string[] lines = WaitForLines(log.Filename, 3);
                // With no settings, the log goes into the relative folder "Log".
                Assert.Equal("Log", Path.GetDirectoryName(log.Filename));
                Assert.Equal("log of unit", lines[0]);
                Assert.Single(lines, l => l.EndsWith(" first"));   // each line is written by its own task
                Assert.Single(lines, l => l.EndsWith(" ERROR: second"));
                // The first 19 characters of a logged line are its time stamp; ParseExact throws,
                // and fails the test, if they don't match dttmLogFmt.
                DateTime.ParseExact(lines[1].Substring(0, 19), log.dttmLogFmt, null);

                LoggerClass.WriteLine("from anywhere");   // into Log/Log-<time>.log
                string[] all = null;
                // Polls every Log-*.log file until two lines are there; all[1] is taken as the
                // logged line, after the file's first line.
                for (int t = 0; t < 100 && (all == null || all.Length < 2); t++, Thread.Sleep(50))
                    all = Directory.GetFiles("Log", "Log-*.log").SelectMany(File.ReadAllLines).ToArray();
                Assert.EndsWith(" from anywhere", all[1]);
            }
        }

        [Fact]
        public void LoggerStartsANewFileOnceItsMaximumSizeIsPassed()
        {
            using (new TempDirectory())
            {
                var ini = new IniFile();
                ini.Put("Unit", "Dirname", "logs");
                ini.Put("Unit", "dttmFilenameFmt", "HH-mm-ss-fffffff");
                ini.Put("Unit", "maxFilesize", "0.00001");   // 10 bytes
                // The logger reads Dirname, the filename format and maxFilesize from the section
                // named after it.
                var log = new LoggerClass("Unit", ini);
                string first = log.Filename;
                log.LogLine("a line longer than ten bytes", false);
                // Waits until the header and the long line are in the first file, so its size is
                // past the limit before the next line.
                WaitForLines(first, 2);
                log.LogLine("next", false);
                // Filename changes once the logger starts a new file; the filename format has
                // fractions of a second, so the two names differ.
                for (int t = 0; t < 100 && log.Filename == first; t++) Thread.Sleep(50);
                Assert.NotEqual(first, log.Filename);
                Assert.EndsWith(" next", WaitForLines(log.Filename, 2)[1]);
                Assert.Equal(2, Directory.GetFiles("logs").Length);

                var saved = new IniFile();
                // SaveIni writes the settings back under the logger's own section.
                log.SaveIni(saved);
                Assert.Equal("logs", saved.GetString("Unit", "Dirname"));
                Assert.Equal(0.00001, saved.GetDouble("Unit", "maxFilesize"));
            }
        }
    }
}
