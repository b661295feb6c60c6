/*
 * Tests behaviour shared through RadomaClass. This covers the full CompleteScan pipeline,
 * amplitude calibration from a spectral file, and auto integration time. It also covers settings
 * saved to and loaded from INI, CFG and TXT files, choosing the concrete class from an INI, and
 * the console test. Tests that read or write files run inside a TempDirectory so relative names
 * land in a fresh folder. Every unit that is opened is closed in a finally block.
 */
using System;
using System.IO;
using System.Linq;
using DorteLio;
using Xunit;

namespace IxnoTix.Tests
{
    public class RadomaClassTests
    {
        /// <summary>
        /// Same closed-shutter peak level as in the 1290 tests.
        /// </summary>
        private const float Dark = 500;

        [Fact]
        public void CompleteScanTakesBackgroundSubtractsItCalibratesAndLimitsTheBand()
        {
            var rad = new Radoma1290Class(1);
            int told = 0;
            // Counts listener calls. Exactly one is expected for one CompleteScan.
            rad.ScanCompleteListeners.Add(new ScanListener(() => told++));
            rad.OpenComm();
            try
            {
                // Auto integration time aims the peak between 30000 and 50000 counts. A background
                // is taken and subtracted, the wavelength calibration is applied, and the result
                // is limited to 450–650 nm.
                var settings = new RadomaScanSettingsClass
                {
                    RunAutoIT = true, MinimumCount = 30000, MaximumCount = 50000, IntegrationTime = 5,
                    CollectBackground = true, SubtractBackground = true, ApplyCalibration = CalibrationEnum.CAL_WAVE,
                    ApplySpectralBandLimit = true, SpectralBandLimitStart = 450, SpectralBandLimitEnd = 650
                };
                RadomaDataClass data = rad.CompleteScan(settings);

                Assert.Equal(Dark, rad.BackData.stats().max);          // taken with the shutter closed
                // The shutter must be open again after the closed-shutter background.
                Assert.True(rad.IsShutterOpen());
                Assert.InRange(data.stats().max, 30000 - Dark, 50000);  // auto IT, less the background
                // The data records the integration time that auto IT left set on the unit.
                Assert.Equal(rad.GetIntegrationTime(), data.integrationMs);
                // Both edges may sit up to one nanometre past the limit. This matches SliceWL,
                // whose band starts at the first point above the start and runs through the first
                // point past the end.
                Assert.InRange(data.Wavelengths.First(), 450, 451);
                Assert.InRange(data.Wavelengths.Last(), 650, 651);
                Assert.Contains("SpectralBand: 450 to 650", data.descLines);
                Assert.Equal(1, told);
            }
            finally { rad.CloseComm(); }
        }

        [Fact]
        public void CompleteScanWithAmplitudeCalibrationScalesByTheFileAndItsIntegrationTime()
        {
            using (new TempDirectory())
            {
                // Writes 40 points from 300 to 1080 nm, each with factor 0.5, recorded at 20 ms
                // and in uW/nm.
                TempDirectory.WriteSpectrum("amp.sp", Enumerable.Range(0, 40).Select(i => 300f + 20 * i).ToArray(),
                    Enumerable.Repeat(0.5f, 40).ToArray(), 20, "uW/nm");
                var rad = new Radoma1290Class(1);
                rad.calibration.LoadAmplitudeCalibration("amp.sp");
                rad.OpenComm();
                try
                {
                    rad.OpenShutter(true);
                    // An uncalibrated scan at the same 10 ms gives the raw counts to compare
                    // against.
                    RadomaDataClass counts = rad.CompleteScan(new RadomaScanSettingsClass { IntegrationTime = 10 });
                    float[] raw = counts.Amplitudes.ToArray();
                    RadomaDataClass data = rad.CompleteScan(new RadomaScanSettingsClass { IntegrationTime = 10, ApplyCalibration = CalibrationEnum.CAL_AMP });
                    Assert.Equal("uW/nm", data.AmpUnits);
                    Assert.Equal("uW/nm", rad.GetUnits());
                    Assert.Equal("nm", data.WaveUnits);
                    // Checks every 100th pixel to one decimal place. Calibrated equals raw × 0.5 ×
                    // file time 20 / scan time 10, so 1000 counts become 1000 uW/nm.
                    for (int i = 0; i < raw.Length; i += 100)
                        Assert.Equal(raw[i] * 0.5 * 20 / 10, data.Amplitudes[i], 1);
                }
                finally { rad.CloseComm(); }
            }
        }

        [Fact]
        public void RunAutoIntegrationTimeBringsThePeakBetweenTheCountLimits()
        {
            var rad = new Radoma1290Class(1);
            rad.OpenComm();
            try
            {
                // Starts from 200 ms and aims for a peak between 40000 and 60000.
                var settings = new RadomaScanSettingsClass { IntegrationTime = 200, MinimumCount = 40000, MaximumCount = 60000 };
                // The returned time must be the one left set on the unit. A fresh scan at that
                // time must then peak inside the window.
                float it = rad.RunAutoIntegrationTime(settings, false);
                Assert.Equal(it, rad.GetIntegrationTime());
                Assert.InRange(rad.SimpleScan(false).stats().max, 40000, 60000);
            }
            finally { rad.CloseComm(); }
        }

        [Fact]
        public void SettingsSavedToAnIniFileLoadBackAndOpenCommScansWithThem()
        {
            using (new TempDirectory())
            {
                // Sets many settings on a 1220 unit, including a COM port name that is only stored
                // and never opened here.
                var saved = new Radoma1220Class(0) { ShutterEnabled = true, NDEnabled = true };
                saved.ScanSettings.IntegrationTime = 12;
                saved.BadPixelLocation[0] = 77;
                saved._SensorGain = 3;
                saved._TriggerPolarity = Radoma1220Class.DCAM_TRIGPOL_NEGATIVE;
                saved.COMPort.PortName = "COM7";   // no serial port
                saved.calibration.calWave.sWPC = new double[] { 350, 0.3, 0, 0, 0 };
                saved.SaveSettings();
                // CreateSettingsFilename must give the same name that SaveSettings wrote to.
                string filename = saved.CreateSettingsFilename();
                Assert.Equal(filename, saved.SettingsFilename);

                // This constructor loads the named settings file at once, before any OpenComm.
                var loaded = new Radoma1220Class(0, filename);
                Assert.Equal(filename, loaded.SettingsFilename);
                Assert.Equal(12, loaded.ScanSettings.IntegrationTime);
                Assert.Equal(77, loaded.BadPixelLocation[0]);
                Assert.Equal(350, loaded.calibration.calWave.StartWL);
                Assert.True(loaded.ShutterEnabled && loaded.NDEnabled);
                Assert.Equal("COM7", loaded.COMPort.PortName);

                loaded.OpenComm();   // writes the loaded settings, and scans once to set the time
                try
                {
                    // Compared to three decimal places rather than exactly, because the value is
                    // read back from the unit.
                    Assert.Equal(12, loaded.GetIntegrationTime(), 3);
                    // The 1220 gives 2048 points, against 1024 for the 1290.
                    Assert.Equal(2048, loaded.GetScanData().iLength);
                    Assert.Equal(3, loaded.GetSensorGain());   // read from the unit
                    Assert.Equal(Radoma1220Class.DCAM_TRIGPOL_NEGATIVE, loaded.GetTriggerPolarity());
                }
                finally { loaded.CloseComm(); }
            }
        }

        [Fact]
        public void LoadSettingsFallsBackToTheCfgAndTheTxtForm()
        {
            using (new TempDirectory())
            {
                // Four header lines come before the key,value lines. The body adds a comment line,
                // a trailing "; ms" after a value, and a quoted calibration mode.
                string[] header = { "Radoma settings", "unit 1", "", "" };
                File.WriteAllLines("unit.cfg", header.Concat(new[] {
                    "; wavelength calibration", "WPC1,360", "WPC2,0.25", "IntegrationTime,33 ; ms", "CalibrationMode,\"CAL_WAVE\"" }));
                var rad = new Radoma1220Class(0);
                // Only unit.cfg exists, so asking for unit.ini loads the .cfg and records it as
                // SettingsFilename.
                rad.LoadSettings("unit.ini");
                Assert.Equal("unit.cfg", rad.SettingsFilename);
                Assert.Equal(33, rad.ScanSettings.IntegrationTime);
                Assert.Equal(CalibrationEnum.CAL_WAVE, rad.ScanSettings.ApplyCalibration);
                // WPC1 sets the start wavelength, so it is the offset coefficient: 360 gives
                // StartWL 360.
                Assert.Equal(360, rad.calibration.calWave.StartWL);

                File.WriteAllLines("other.txt", header.Concat(new[] { "IntegrationTime,44" }));
                // With neither .ini nor .cfg present, the .txt form is loaded.
                rad.LoadSettings("other.ini");
                Assert.Equal("other.txt", rad.SettingsFilename);
                Assert.Equal(44, rad.ScanSettings.IntegrationTime);

                // When none of the forms exists, SettingsFilename ends up null.
                rad.LoadSettings("none.ini");
                Assert.Null(rad.SettingsFilename);
            }
        }

        [Fact]
        public void GetRadomaFromIniMakesTheClassThatTheIniNames()
        {
            // The INI is built in memory. Type picks the class to construct, and IntegrationTime
            // from the same section must reach its ScanSettings.
            var ini = new IniFile();
            ini.Put("Radoma", "IntegrationTime", "15");
            ini.Put("Radoma", "Type", "Radoma1290Class");
            RadomaClass rad = RadomaClass.GetRadomaFromIni(ini);
            Assert.IsType<Radoma1290Class>(rad);
            Assert.Equal(15, rad.ScanSettings.IntegrationTime);
            ini.Put("Radoma", "Type", "Legacy1290Class");
            Assert.IsType<Legacy1290Class>(RadomaClass.GetRadomaFromIni(ini));
            ini.Put("Radoma", "Type", "Radoma1220Class");
            Assert.IsType<Radoma1220Class>(RadomaClass.GetRadomaFromIni(ini));
        }

        /// <summary>
        /// Runs once per unit class. The 1220 produces 2048 points and the 1290 produces 1024.
        /// </summary>
        [Theory]
        [InlineData(true, 2048)]
        [InlineData(false, 1024)]
        public void ConsoleTestScansAndWritesItsLastScan(bool use1220, int points)
        {
            using (new TempDirectory())
            {
                // ConsoleTest must leave data.csv in the working folder, recorded at 20 ms with a
                // peak well above dark.
                RadomaClass.ConsoleTest(use1220);
                var spf = new SpectralFileClass("data.csv");
                Assert.Equal(points, spf.Length);
                Assert.Equal(20, spf.IT, 3);
                Assert.True(spf.Amplitudes.Max() > 10 * Dark);
            }
        }
    }
}
