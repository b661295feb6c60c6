/*
 * Exercises Radoma1290Class and Legacy1290Class against units chosen by index. Each test opens
 * communication, checks one behaviour, then closes in a finally block so the next test finds the
 * unit released. Together the tests check several things: opening fills the device info and
 * wavelength calibration; integration time reads back and is clamped at both ends; scan levels
 * follow the shutter and scale with integration time; settings persist per device; and an absent
 * index fails to open.
 */
using System;
using Xunit;

namespace IxnoTix.Tests
{
    public class Radoma1290Tests
    {
        /// <summary>
        /// Peak count expected from every scan taken with the shutter closed. Light readings
        /// subtract it before being compared.
        /// </summary>
        private const float Dark = 500;

        [Fact]
        public void OpenCommReadsTheSensorAndItsWavelengthCoefficientsIntoTheCalibration()
        {
            // Unit index 2. Other tests use 1 or 0, and index 5 is expected to have no unit behind
            // it.
            var rad = new Radoma1290Class(2);
            rad.OpenComm();
            try
            {
                Assert.True(rad.IsConnected());
                // The sensor reports 1044 pixels while spectra come back as 1024 points, so the
                // spectrum size is not the raw sensor length.
                Assert.Equal(1044, rad.GS1290DevInfo.sparams.scfConfig.sSensorLength);
                Assert.Equal(1044, rad.GS1290DevInfo.hwsettings.scSensor[0].sSensorLength);
                Assert.Equal(1024, rad.GetSpectraSize());
                Assert.Equal(1024, rad.calibration.calWave.Length);
                // The calibration's second coefficient must equal the dC1 value read from the
                // device during OpenComm.
                Assert.Equal(rad.GS1290DevInfo.sparams.scoCoeffs.dC1, rad.calibration.calWave.sWPC[1]);
                Assert.InRange(rad.calibration.calWave.StartWL, 200, 500);
                Assert.InRange(rad.calibration.calWave.EndWL - rad.calibration.calWave.StartWL, 100, 1000);
                Assert.True(rad.GetIntegrationTime() > 0);
            }
            finally { rad.CloseComm(); }
            // Checked after CloseComm has run, so it confirms the close itself.
            Assert.False(rad.IsConnected());
        }

        [Fact]
        public void IntegrationTimeUsesItsThreeRangesAndIsCappedAtBothEnds()
        {
            var rad = new Radoma1290Class(1);
            rad.OpenComm();
            try
            {
                // Each of these times falls in a different one of the three ranges, and each must
                // read back exactly, including the half millisecond in 250.5.
                foreach (float ms in new[] { 250.5f, 20000f, 100000f })
                {
                    rad.SetIntegrationTime(ms);
                    Assert.Equal(ms, rad.GetIntegrationTime());
                }
                // Below the floor, a request of 1 ms reads back as 3. Above the cap, 600000 reads
                // back as 520000.
                rad.SetIntegrationTime(1);
                Assert.Equal(3, rad.GetIntegrationTime());
                rad.SetIntegrationTime(600000);
                Assert.Equal(520000, rad.GetIntegrationTime());
            }
            finally { rad.CloseComm(); }
        }

        [Fact]
        public void SimpleScanReadsTheUnitWithTheShutterOnDigitalOutput1()
        {
            var rad = new Radoma1290Class(1);
            rad.OpenComm();
            try
            {
                rad.SetIntegrationTime(5);
                rad.OpenShutter(false);
                RadomaDataClass dark = rad.SimpleScan();
                Assert.Equal(1024, dark.iLength);
                // With the shutter closed the peak equals the dark level exactly, with no signal
                // on top.
                Assert.Equal(Dark, dark.stats().max);

                rad.OpenShutter(true);
                Assert.True(rad.IsShutterOpen());
                float at5 = rad.SimpleScan().stats().max - Dark;
                rad.SetIntegrationTime(10);
                RadomaDataClass light = rad.SimpleScan();
                Assert.Equal(10, light.integrationMs);
                // Doubling integration time from 5 to 10 ms must double the signal above dark to
                // within 0.5%. For example, 1000 counts above dark at 5 ms should be 2000 at 10
                // ms.
                Assert.InRange((light.stats().max - Dark) / at5, 1.99, 2.01);
                // RawData keeps the amplitudes of the most recent SimpleScan.
                Assert.Equal(light.Amplitudes, rad.RawData.Amplitudes);
            }
            finally { rad.CloseComm(); }
        }

        [Fact]
        public void CompleteScanAppliesTheUnitsOwnWavelengthCalibration()
        {
            var rad = new Radoma1290Class(1);
            rad.OpenComm();
            try
            {
                float startWL = rad.calibration.calWave.StartWL;
                // The offset coefficient is overwritten after opening. The scan's wavelengths must
                // still run from the StartWL read before the change to EndWL, so the edit does not
                // reach them.
                rad.calibration.calWave.sWPC[0] = 999;
                var settings = new RadomaScanSettingsClass { IntegrationTime = 5, ApplyCalibration = CalibrationEnum.CAL_WAVE };
                RadomaDataClass data = rad.CompleteScan(settings);
                Assert.Equal("nm", data.WaveUnits);
                Assert.Equal(startWL, data.Wavelengths[0]);
                Assert.Equal(rad.calibration.calWave.EndWL, data.Wavelengths[1023]);
            }
            finally { rad.CloseComm(); }
        }

        [Fact]
        public void Legacy1290SettingsSavedUnderItsOwnNameLoadForItsDevice()
        {
            // Gives the settings file a fresh working folder, since it is written under a relative
            // name.
            using (new TempDirectory())
            {
                DeviceInfoStruct dev = Legacy1290Class.GetConnectedDeviceInfo()[0];
                var saved = new Legacy1290Class(dev);
                saved.ScanSettings.IntegrationTime = 42;
                saved.SaveSettings();
                // A second instance for the same device reads back 42, so the settings name
                // depends on the device rather than on the instance.
                Assert.Equal(42, new Legacy1290Class(dev).ScanSettings.IntegrationTime);
            }
        }

        [Fact]
        public void AMissingUnitCannotBeOpened()
        {
            // Index 5 has no unit, and the exception message must mention OpenComm. Legacy index 1
            // also fails, so the legacy class counts its own devices.
            var ex = Assert.Throws<Exception>(() => new Radoma1290Class(5).OpenComm());
            Assert.Contains("OpenComm() failed", ex.Message);
            Assert.Throws<Exception>(() => new Legacy1290Class(1).OpenComm());
        }

        [Fact]
        public void Legacy1290ClassOpensSetsItsIntegrationTimeAndScansBehindItsShutter()
        {
            var rad = new Legacy1290Class(0);
            rad.OpenComm();
            try
            {
                Assert.True(rad.IsConnected());
                Assert.Equal(1024, rad.GetSpectraSize());
                Assert.InRange(rad.calibration.calWave.StartWL, 200, 500);
                rad.SetIntegrationTime(20);
                // Clearing ScanSettings.IntegrationTime afterwards must not change what
                // GetIntegrationTime reports, because the time is read from the unit.
                rad.ScanSettings.IntegrationTime = 0;
                Assert.Equal(20, rad.GetIntegrationTime());

                RadomaDataClass light = rad.SimpleScan();
                Assert.Equal(1024, light.iLength);
                Assert.Equal(20, light.integrationMs);
                // The first legacy scan is taken without opening the shutter, yet it is expected
                // to be well above ten times dark.
                Assert.True(light.stats().max > 10 * Dark);
                rad.OpenShutter(false);
                Assert.False(rad.IsShutterOpen());
                Assert.Equal(Dark, rad.SimpleScan().stats().max);
            }
            finally { rad.CloseComm(); }
            Assert.False(rad.IsConnected());
        }
    }
}
