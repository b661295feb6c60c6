/*
 * Drives Radoma1220Class and Legacy1220Class through the units these tests expect as connected.
 * The tests cover enumeration, open and close, setters read back after their cached fields are
 * cleared, integration time limits, scans with and without the shutters or an external trigger,
 * light-touch settings files and refused units. Each test that opens a unit closes it in finally,
 * so a failing assertion doesn't leave it open for the next test.
 */
using System;
using System.IO;
using System.Linq;
using Xunit;

namespace IxnoTix.Tests
{
    public class Radoma1220Tests
    {
        /// <summary>
        /// The level every pixel reads when no light gets in; light scans are checked against
        /// multiples of it.
        /// </summary>
        private const float Dark = 500;

        [Fact]
        public void EnumeratingFindsTheConnectedUnitsOfEachModel()
        {
            var dcam = Radoma1220Class.GetConnectedDeviceInfo(false);
            Assert.Equal(new[] { 0, 1 }, dcam.Select(d => d.deviceNdx));
            Assert.All(dcam, d => Assert.True(d.Is1220 && !string.IsNullOrEmpty(d.serialNum) && d.openErrcode == 0));
            // DeviceList is the same list object that
            // DeviceInfoStruct.GetConnectedDeviceInfo(true) returns.
            Assert.Same(Radoma1220Class.DeviceList, DeviceInfoStruct.GetConnectedDeviceInfo(true));
            Assert.Same(dcam[1], DeviceInfoStruct.FindSerialNum(dcam[1].serialNum));
            Assert.Null(DeviceInfoStruct.FindSerialNum("no such unit"));

            // With false, DeviceInfoStruct lists units with IDs 1 and 2, and FindSerialNum with
            // false finds "GS1290_2" among them.
            var gs1290 = DeviceInfoStruct.GetConnectedDeviceInfo(false);
            Assert.Equal(new[] { 1, 2 }, gs1290.Select(d => d.deviceID));
            Assert.Equal("GS1290_2", DeviceInfoStruct.FindSerialNum("GS1290_2", false).serialNum);
            Assert.Single(Legacy1290Class.GetConnectedDeviceInfo());
        }

        [Fact]
        public void OpenCommConnectsReadsTheUnitAndCloseCommDisconnects()
        {
            var rad = new Radoma1220Class(1);
            Assert.False(rad.IsConnected());
            rad.OpenComm();
            try
            {
                Assert.True(rad.IsConnected());
                // The image holds 2068 pixels, but a spectrum has 2048.
                Assert.Equal(2068, rad.imageWidth * rad.imageHeight);
                Assert.Equal(2048, rad.GetSpectraSize());
                Assert.False(string.IsNullOrEmpty(rad.cameraArrayType));
                Assert.Equal(16, rad.bitSize);
                Assert.Equal(Radoma1220Class.DCAM_CCD_TYPE13, rad._CCDType);
                Assert.Equal(1, rad._SensorGain);
            }
            finally { rad.CloseComm(); }
            Assert.False(rad.IsConnected());
        }

        [Fact]
        public void SettersReachTheUnitAndGettersReadItBack()
        {
            var rad = new Radoma1220Class(0);
            rad.OpenComm();
            try
            {
                // Each setter is followed by overwriting its cached field, so the getter after it
                // passes only if it reads the unit back.
                rad.SetSensorGain(3); rad._SensorGain = 0;
                Assert.Equal(3, rad.GetSensorGain());
                rad.SetSensorOffset(20); rad._SensorOffset = 0;
                Assert.Equal(20, rad.GetSensorOffset());
                rad.SetMPPMode(false); rad._MPPMode = true;
                Assert.False(rad.GetMPPMode());
                rad.SetTriggerMode(Radoma1220Class.DCAM_TRIGMODE_EXT_EDGE); rad._TriggerMode = 0;
                Assert.Equal(Radoma1220Class.DCAM_TRIGMODE_EXT_EDGE, rad.GetTriggerMode());
                rad.SetTriggerMode(Radoma1220Class.DCAM_TRIGMODE_INT);
                rad.SetTriggerPolarity(Radoma1220Class.DCAM_TRIGPOL_NEGATIVE); rad._TriggerPolarity = 0;
                Assert.Equal(Radoma1220Class.DCAM_TRIGPOL_NEGATIVE, rad.GetTriggerPolarity());
                rad.SetCCDType(Radoma1220Class.DCAM_CCD_TYPE5); rad._CCDType = 0;
                Assert.Equal(Radoma1220Class.DCAM_CCD_TYPE5, rad.GetCCDType());

                rad.SetExposureTime(5);
                Assert.Equal(5, rad.GetExposureTime(), 3);
                rad.SetLineTime(5);   // MPP off adds 9 clocks
                // 5 ms plus 9 clocks, converted from microseconds to milliseconds by the /1000.
                Assert.Equal(5 + 9 * Radoma1220Class.EXPOSURETIME_CLOCK_TO_TIME_us / 1000, rad.GetLineTime(), 4);

                rad.SetIntegrationTime(8);
                Assert.Equal(8, rad.GetIntegrationTime(), 3);
                Assert.Equal(8, rad.GetScanData().integrationMs, 3); // the scan that SetIntegrationTime runs
            }
            finally { rad.CloseComm(); }
        }

        [Fact]
        public void IntegrationTimeIsHeldWithinTheExposureLimits()
        {
            var rad = new Radoma1220Class(0);
            rad.OpenComm();
            try
            {
                // 0.0001 ms is below the minimum and is raised to EXPOSURETIME_MIN_CLOCKS clocks;
                // 10000 ms is capped at the MPP maximum.
                rad.SetIntegrationTime(0.0001f);
                Assert.Equal(Radoma1220Class.EXPOSURETIME_MIN_CLOCKS * Radoma1220Class.EXPOSURETIME_CLOCK_TO_TIME_us / 1000, rad.GetIntegrationTime(), 5);
                rad.SetIntegrationTime(10000);   // MPP is on after OpenComm
                Assert.Equal(Radoma1220Class.EXPOSURETIME_MAX_CLKS_MPP * Radoma1220Class.EXPOSURETIME_CLOCK_TO_TIME_us / 1000, rad.GetIntegrationTime(), 1);
            }
            finally { rad.CloseComm(); }
        }

        [Fact]
        public void SimpleScanAndMultiUnitScanReadTheUnitThroughTheElectronicShutter()
        {
            var rad = new Radoma1220Class(0);
            int told = 0;
            var listener = new ScanListener(() => told++);
            // The listener counts ScanComplete calls; after SetIntegrationTime and the two
            // SimpleScan calls it has been told once.
            rad.ScanCompleteListeners.Add(listener);
            rad.OpenComm();
            try
            {
                rad.SetIntegrationTime(10);
                RadomaDataClass dark = rad.SimpleScan();   // the electronic shutter is on after OpenComm
                Assert.Equal(2048, dark.iLength);
                // Max and min both equal Dark, so every pixel read the dark level.
                Assert.Equal(Dark, dark.stats().max);
                Assert.Equal(Dark, dark.stats().min);   // the whole image is captured

                // After SetElectronicShutter(true) the maximum is over ten times Dark.
                rad.SetElectronicShutter(true);
                RadomaDataClass light = rad.SimpleScan(false);
                Assert.True(light.stats().max > 10 * Dark);
                Assert.Equal(rad.GetIntegrationTime(), light.integrationMs);
                Assert.Equal(1, told);

                // MultiUnitStart followed by MultiUnitFinish gives the same amplitudes as the last
                // scan, and RawData holds them too.
                Assert.True(rad.MultiUnitStart());
                RadomaDataClass multi = rad.MultiUnitFinish();
                Assert.Equal(light.Amplitudes, multi.Amplitudes);
                Assert.Equal(light.Amplitudes, rad.RawData.Amplitudes);
            }
            finally { rad.CloseComm(); }
        }

        [Fact]
        public void ScanWithAnExternalTriggerThatNeverComesTimesOut()
        {
            var rad = new Radoma1220Class(0);
            rad.OpenComm();
            try
            {
                rad.SetIntegrationTime(200);
                rad.SetTriggerMode(Radoma1220Class.DCAM_TRIGMODE_EXT_EDGE);
                var watch = System.Diagnostics.Stopwatch.StartNew();
                var ex = Assert.Throws<Exception>(() => rad.SimpleScan());
                Assert.Contains("Timeout", ex.Message);
                Assert.True(watch.ElapsedMilliseconds >= 200);   // the exposure is waited for
            }
            finally { rad.CloseComm(); }
        }

        [Fact]
        public void OpenShutterWithESEnabledDrivesTheElectronicShutter()
        {
            // With both flags set, OpenShutter works through the electronic shutter instead of the
            // serial port.
            var rad = new Radoma1220Class(0) { ShutterEnabled = true, ESEnabled = true };
            rad.COMPort.PortName = "COM1";   // no serial port
            int changes = 0;
            rad.AddConfigListener(new ConfigListener(() => changes++));
            rad.OpenComm();
            try
            {
                // OpenShutter(false) gives a dark scan, and OpenShutter(true) a light one.
                rad.OpenShutter(false);
                Assert.False(rad.IsShutterOpen());
                Assert.Equal(Dark, rad.SimpleScan(false).stats().max);
                rad.OpenShutter(true);
                Assert.True(rad.IsShutterOpen());
                Assert.True(rad.SimpleScan(false).stats().max > 10 * Dark);
                Assert.True(changes >= 3);   // OpenComm and each OpenShutter
            }
            finally { rad.CloseComm(); }
        }

        [Fact]
        public void LightTouchSettingsFilesSetPixelsCalibrationShutterPortGainAndOffset()
        {
            using (new TempDirectory())
            {
                TempDirectory.WriteSpectrum("amp.sp", Enumerable.Range(0, 20).Select(i => 300f + 40 * i).ToArray(),
                    Enumerable.Repeat(2f, 20).ToArray(), 10, "W/nm");
                // Each line is "value;name". The "x" for pixel 4 is not a number and leaves -1 at
                // index 3. The coefficients give order 2, port 4 becomes "COM4", and "1" turns a
                // flag on.
                File.WriteAllLines("GS1220_Settings.txt", new[] {
                    "; light touch settings", "",
                    "512;GS1220 Defective Pixel 3",
                    "x;GS1220 Defective Pixel 4",
                    "350, 0.3, -5E-06;GS1220 Wavelength Polynomial Coefficients",
                    "amp.sp;GS1220 Amplitude Calibration File",
                    "4;GS1220 Shutter ND Filter COM Port",
                    "1;GS1220 Shutter Installed",
                    "1;GS1220 ND Filter Installed" });
                // "GS1220 Gain x" doesn't match the gain name, so the gain stays 3.
                File.WriteAllLines("GS1220_Factory.txt", new[] { "3;GS1220 Gain", "12;GS1220 Offset", "5;GS1220 Gain x" });

                var rad = new Radoma1220Class(0);
                rad.OpenComm();
                try
                {
                    rad.ReadLightTouchSettings();
                    Assert.Equal(512, rad.BadPixelLocation[2]);
                    Assert.Equal(-1, rad.BadPixelLocation[3]);
                    Assert.Equal(350, rad.calibration.calWave.StartWL, 3);
                    Assert.Equal(2, rad.calibration.calWave.PolyOrder);
                    Assert.Equal(20, rad.calibration.calAmplitude.Length);
                    Assert.Equal("COM4", rad.COMPort.PortName);
                    Assert.True(rad.ShutterEnabled && rad.NDEnabled);
                    // The cached fields are cleared, so the getters must return the gain and
                    // offset that the factory file sent to the unit.
                    rad._SensorGain = rad._SensorOffset = 0;
                    Assert.Equal(3, rad.GetSensorGain());
                    Assert.Equal(12, rad.GetSensorOffset());
                }
                finally { rad.CloseComm(); }
            }
        }

        [Fact]
        public void ANegativeCameraIdOrAMissingUnitCannotBeOpened()
        {
            // A negative id throws in the constructor, while id 5 constructs and fails only in
            // OpenComm, leaving the unit disconnected.
            Assert.Throws<Exception>(() => new Radoma1220Class(-1));
            var missing = new Radoma1220Class(5);
            Assert.Contains("failed", Assert.Throws<Exception>(() => missing.OpenComm()).Message);
            Assert.False(missing.IsConnected());
        }

        [Fact]
        public void Legacy1220ClassRunsItsUnitThroughItsOwnDll()
        {
            var rad = new Legacy1220Class(0) { ShutterEnabled = true };
            rad.COMPort.PortName = "COM1";   // no serial port
            int told = 0;
            rad.ScanCompleteListeners.Add(new ScanListener(() => told++));
            rad.OpenComm();
            try
            {
                Assert.True(rad.IsConnected());
                rad.SetIntegrationTime(10);
                Assert.Equal(10, rad.GetIntegrationTime());
                rad.SetTriggerMode(1); rad._TriggerMode = 0;
                Assert.Equal(1, rad.GetTriggerMode());
                // With trigger mode 1 no trigger comes, so SimpleScan throws and the listener
                // isn't told.
                Assert.Throws<Exception>(() => rad.SimpleScan());   // no trigger comes
                Assert.Equal(0, told);
                rad.SetTriggerMode(0);
                rad.SetTriggerPolarity(1); rad._TriggerPolarity = 0;
                Assert.Equal(1, rad.GetTriggerPolarity());

                RadomaDataClass light = rad.SimpleScan();
                Assert.Equal(2048, light.iLength);
                Assert.Equal(10, light.integrationMs);
                // 10 ms of light gives between 19000 and 20000 counts above Dark.
                Assert.InRange(light.stats().max - Dark, 19000, 20000);   // 10 ms of light
                Assert.True(rad.MultiUnitStart());
                Assert.Equal(light.Amplitudes, rad.MultiUnitFinish().Amplitudes);

                rad.SetNDState(true);   // the ND filter takes nine tenths of the light
                // With the ND filter in, the signal above Dark drops to about a tenth.
                Assert.InRange((light.stats().max - Dark) / (rad.SimpleScan().stats().max - Dark), 9.9, 10.1);
                rad.SetNDState(false);
                // After the ND filter is out and ClearBackground runs, the scan matches the first
                // light scan exactly.
                rad.ClearBackground();
                Assert.Equal(light.Amplitudes, rad.SimpleScan().Amplitudes);

                rad.ESEnabled = true;   // without it the shutter is on the serial port
                rad.OpenShutter(false);
                Assert.Equal(Dark, rad.SimpleScan().stats().max);

                // ReadSettingsFromHardware sets _SensorGain to 1.
                rad.ReadSettingsFromHardware();
                Assert.Equal(1, rad._SensorGain);
            }
            finally { rad.CloseComm(); }
            Assert.False(rad.IsConnected());
            // After CloseComm a scan throws.
            Assert.Throws<Exception>(() => rad.SimpleScan());
        }
    }
}
