/*
 * Checks that RadomaScanSettingsClass survives each of its persisted forms. These are an INI
 * section written to and reread from a file, XML passed back through MessageClass.Parse, a
 * calibration mode parsed from text, and the LightTouch settings text file. Bad or missing values
 * must leave fields as they were or at the values the asserts name, rather than throw.
 */
using System;
using System.IO;
using System.Xml.Linq;
using DorteLio;
using IxnoTix;
using Xunit;

namespace IxnoTix.Tests
{
    public class ScanSettingsTests
    {
        [Fact]
        public void ScanSettingsSectionWrittenToAnIniFileReadsBackTheSame()
        {
            // Uses a random name in the temp folder instead of a TempDirectory. The file is
            // deleted at the end only if every assert passes.
            string path = Path.Combine(Path.GetTempPath(), "scansettings-" + Path.GetRandomFileName() + ".ini");
            // Every field gets a value, including fractional floats and the CAL_AMP mode, so a key
            // dropped on either side shows up as a mismatch.
            var written = new RadomaScanSettingsClass
            {
                RunAutoIT = true, MaximumCount = 60000, MinimumCount = 30000, IntegrationTime = 12.5F,
                MinimumIntegrationTime = 2F, MaximumIntegrationTime = 800F, CollectBackground = true,
                SubtractBackground = true, ShutterDelayMs = 40, ApplyCalibration = CalibrationEnum.CAL_AMP,
                ApplySpectralBandLimit = true, SpectralBandLimitStart = 400F, SpectralBandLimitEnd = 700F
            };
            var ini = new IniFile();
            written.WriteIni(ini);
            ini.WriteFile(path);

            var read = new RadomaScanSettingsClass();
            // Reads through a new IniFile loaded from disk, so the text written to the file is
            // what gets tested.
            read.ReadIni(new IniFile(path));

            Assert.Equal(written.RunAutoIT, read.RunAutoIT);
            Assert.Equal(written.MaximumCount, read.MaximumCount);
            Assert.Equal(written.MinimumCount, read.MinimumCount);
            Assert.Equal(written.IntegrationTime, read.IntegrationTime);
            Assert.Equal(written.MinimumIntegrationTime, read.MinimumIntegrationTime);
            Assert.Equal(written.MaximumIntegrationTime, read.MaximumIntegrationTime);
            Assert.Equal(written.CollectBackground, read.CollectBackground);
            Assert.Equal(written.SubtractBackground, read.SubtractBackground);
            Assert.Equal(written.ShutterDelayMs, read.ShutterDelayMs);
            Assert.Equal(written.ApplyCalibration, read.ApplyCalibration);
            Assert.Equal(written.ApplySpectralBandLimit, read.ApplySpectralBandLimit);
            Assert.Equal(written.SpectralBandLimitStart, read.SpectralBandLimitStart);
            Assert.Equal(written.SpectralBandLimitEnd, read.SpectralBandLimitEnd);
            File.Delete(path);
        }
    
        [Fact]
        public void ScanSettingsXmlReadsBackThroughAMessage()
        {
            var written = new RadomaScanSettingsClass { RunAutoIT = true, MaximumCount = 50000, IntegrationTime = 7.5F,
                ShutterDelayMs = 15, ApplyCalibration = CalibrationEnum.CAL_WAVE, SpectralBandLimitEnd = 800F };
            // The XML is turned into a string and parsed back, as it would be when carried in a
            // message.
            XElement xml = MessageClass.Parse(written.ScanSettingsToXml().ToString());
            var read = new RadomaScanSettingsClass();
            read.UpdateFromXml(xml);
            Assert.True(read.RunAutoIT);
            Assert.Equal(50000, read.MaximumCount);
            Assert.Equal(7.5F, read.IntegrationTime);
            Assert.Equal(15, read.ShutterDelayMs);
            Assert.Equal(CalibrationEnum.CAL_WAVE, read.ApplyCalibration);
            Assert.Equal(800F, read.SpectralBandLimitEnd);

            // Null input must leave every field unchanged.
            read.UpdateFromXml(null);
            Assert.Equal(50000, read.MaximumCount);
            // An unparseable MaximumCount keeps 50000, and the absent ApplyCalibration element
            // leaves CAL_WAVE in place.
            read.UpdateFromXml(new XElement("ScanSettings", new XElement("MaximumCount", "many")));
            Assert.Equal(50000, read.MaximumCount);
            Assert.Equal(CalibrationEnum.CAL_WAVE, read.ApplyCalibration);
        }

        [Fact]
        public void CalibrationModeFromStringKnowsTheModesAndFallsBackToNone()
        {
            Assert.Equal(CalibrationEnum.CAL_AMP, RadomaScanSettingsClass.CalibrationModeFromString("CAL_AMP"));
            Assert.Equal(CalibrationEnum.CAL_WAVE, RadomaScanSettingsClass.CalibrationModeFromString("CAL_WAVE"));
            // Matching is case-sensitive, so lowercase text and null both give NONE.
            Assert.Equal(CalibrationEnum.NONE, RadomaScanSettingsClass.CalibrationModeFromString("cal_amp"));
            Assert.Equal(CalibrationEnum.NONE, RadomaScanSettingsClass.CalibrationModeFromString(null));
        }

        [Fact]
        public void LightTouchSettingsFileSetsDelayBandAndTargetCounts()
        {
            using (new TempDirectory())
            {
                var settings = new RadomaScanSettingsClass();
                // With no file present, the status reads "(not found)".
                Assert.Equal("(not found)", settings.GetFileStatus());
                // Each line is value;label. The file also holds a comment line, a non-numeric end
                // wavelength and a line with no separator, none of which may stop the read.
                File.WriteAllLines("WELBETIX_Settings.txt", new[] {
                    "; settings", "700;WELBETIX Shutter Delay (ms)", "1;WELBETIX Apply Spectral Band Limit",
                    "380.5;WELBETIX Spectral Band Limit Start Wavelength", "x;WELBETIX Spectral Band Limit End Wavelength",
                    "52000;WELBETIX Auto ET - Target Counts", "no separator" });
                settings.ReadLightTouchSettings();
                Assert.Equal(700, settings.ShutterDelayMs);
                Assert.True(settings.ApplySpectralBandLimit);
                Assert.Equal(380.5F, settings.SpectralBandLimitStart);
                // The unparseable "x" leaves the end wavelength at -1 instead of throwing.
                Assert.Equal(-1F, settings.SpectralBandLimitEnd);
                // "Auto ET - Target Counts" feeds MaximumCount.
                Assert.Equal(52000, settings.MaximumCount);

                settings.Filename = "WELBETIX_Settings.txt";
                // With Filename pointing at the existing file, the status reports its last write.
                Assert.StartsWith("last write: ", settings.GetFileStatus());
            }
        }
    }
}
