/*
 * Checks that wavelength calibration reads polynomial coefficients from an ini section or a cfg
 * file, builds a per-pixel wavelength table from them, and writes them back. It also checks that
 * RadomaCalibrationClass loads the amplitude and standard spectra named in a section. Each test
 * builds its input in memory or writes it inside a TempDirectory, passes it through ReadIni or a
 * loader, and asserts on the resulting fields.
 */
using System;
using System.IO;
using System.Linq;
using DorteLio;
using Xunit;

namespace IxnoTix.Tests
{
    public class CalibrationTests
    {
        private static readonly string[] CfgHeader = { "Radoma parameters", "serial 7", "", "" };

        [Fact]
        public void WavelengthCoefficientsFromAnIniSectionGiveTheWavelengthTable()
        {
            var ini = new IniFile();
            // An offset of 350, 0.5 per pixel and 0.001 per pixel squared; the nonzero third
            // coefficient gives order 2.
            ini.Put("Radoma", "WavelengthPolyCoefs", "350, 0.5, 0.001");
            var cal = new WavelengthCalibrationClass { Length = 11 };
            cal.ReadIni(ini, "Radoma");
            Assert.Equal(2, cal.PolyOrder);
            Assert.Equal(350, cal.StartWL);
            // With Length 11 the last pixel is 10, so 350 + 0.5·10 + 0.001·100 = 355.1.
            Assert.Equal(350 + 5 + 0.1f, cal.EndWL, 4);
            Assert.Equal(350 + 1.5f + 0.009f, cal.WaveLengthCal[3], 4);

            var written = new IniFile();
            cal.WriteIni(written, "Radoma");
            // Writing back always gives five coefficients, with the unused higher ones as "0".
            Assert.Equal(new[] { "350", "0.5", "0.001", "0", "0" }, written.GetList("Radoma", "WavelengthPolyCoefs"));
        }

        [Fact]
        public void UnWrapStopsAtTheFirstZeroAndRefusesAnInfiniteWavelength()
        {
            var cal = new WavelengthCalibrationClass { Length = 3 };
            // The zero at index 2 ends the polynomial, so the 5 after it is ignored and the order
            // is 1.
            cal.sWPC = new double[] { 400, 2, 0, 5, 0 };
            cal.UnWrapPolyCoeff();
            Assert.Equal(1, cal.PolyOrder);
            Assert.Equal(new float[] { 400, 402, 404 }, cal.WaveLengthCal);

            // An offset of 1e300 gives an infinite float wavelength, and UnWrapPolyCoeff throws
            // instead of filling the table.
            cal.sWPC = new double[] { 1e300, 1, 0, 0, 0 };
            Assert.Contains("Incorrect Wavelength Calibration", Assert.Throws<Exception>(() => cal.UnWrapPolyCoeff()).Message);
        }

        [Fact]
        public void CfgFileGivesNameValueLinesAfterItsHeader()
        {
            using (new TempDirectory())
            {
                // The cfg lines cover a comment line, a blank line, a space after the comma, a
                // trailing "; comment", scientific notation, and a quoted value that holds a
                // comma.
                File.WriteAllLines("unit.cfg", CfgHeader.Concat(new[] {
                    "; a comment line", "", "WPC1, 345", "WPC2,0.6 ; per pixel", "WPC3,-2E-05",
                    "Label,\"unit, seven\"", "Plain,value" }));
                var ini = new RadomaIniFile("unit.cfg");
                Assert.True(ini.IsCfgFormat());
                // Cfg values are found under a fixed section name instead of a bracketed section.
                string section = RadomaIniFile.SectionName4CfgFile;
                Assert.Equal("0.6", ini.GetString(section, "WPC2"));
                Assert.Equal("unit, seven", ini.GetString(section, "Label"));
                Assert.Null(ini.GetString(section, "Radoma parameters"));

                var cal = new WavelengthCalibrationClass { Length = 1024 };
                cal.ReadIni(ini, section);
                // WPC1 to WPC3 fill the first three coefficients, and the rest stay 0.
                Assert.Equal(new[] { 345, 0.6, -2E-05, 0, 0 }, cal.sWPC);
                Assert.Equal(2, cal.PolyOrder);
                // Writing into the cfg section adds the missing keys up to WPC5.
                cal.WriteIni(ini, section);
                Assert.Equal("0", ini.GetString(section, "WPC5"));

                File.WriteAllLines("bad.txt", CfgHeader.Concat(new[] { "WPC1 345" }));
                // A data line without a comma is refused when the file is read.
                Assert.Contains("no ','", Assert.Throws<Exception>(() => new RadomaIniFile("bad.txt")).Message);

                // A file that opens with a bracketed section is read as an ordinary ini.
                File.WriteAllLines("plain.ini", new[] { "[main]", "WPC1=1" });
                var plain = new RadomaIniFile("plain.ini");
                Assert.False(plain.IsCfgFormat());
                Assert.Equal("1", plain.GetString("main", "WPC1"));
            }
        }

        [Fact]
        public void CalibrationLoadsItsAmplitudeAndStandardFilesByName()
        {
            using (new TempDirectory())
            {
                // The amplitude file has 11 points and the standard file has 12, so their lengths
                // show which file went where.
                TempDirectory.WriteSpectrum("amp.sp", new float[] { 400, 500, 600, 700, 800, 900, 1000, 1100, 1200, 1300, 1400 },
                    Enumerable.Repeat(1f, 11).ToArray(), 10, "W/nm");
                TempDirectory.WriteSpectrum("std.sp", new float[] { 400, 500, 600, 700, 800, 900, 1000, 1100, 1200, 1300, 1400, 1500 },
                    Enumerable.Repeat(2f, 12).ToArray(), 10, "W/nm");
                var ini = new IniFile();
                ini.Put("Radoma", "AmplitudeCalibrationFilename", "amp.sp");
                ini.Put("Radoma", "StandardCalibrationFileName", "std.sp");
                var cal = new RadomaCalibrationClass();
                cal.ReadIni(ini, "Radoma");
                Assert.Equal(11, cal.calAmplitude.Length);
                Assert.Equal(12, cal.stdFile.Length);

                var written = new IniFile();
                cal.WriteIni(written, "Radoma");
                Assert.Equal("std.sp", written.GetString("Radoma", "StandardCalibrationFileName"));

                // An empty name clears calAmplitude, while a missing standard file throws a
                // message that names the call.
                cal.LoadAmplitudeCalibration("");
                Assert.Null(cal.calAmplitude);
                Assert.Contains("LoadStandardFile(none.sp)", Assert.Throws<Exception>(() => cal.LoadStandardFile("none.sp")).Message);
            }
        }
    }
}
