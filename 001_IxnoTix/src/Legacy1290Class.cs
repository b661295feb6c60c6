/*
 * Wraps the native acquisition library GS1290_Radoma.dll as a RadomaClass spectrometer device. The
 * constructor resets the library's settings and sizes the wavelength calibration from the array's
 * active length. OpenComm selects the unit and opens a fresh connection. It then copies the
 * library's internal settings into the shared GSDACQ struct, which supplies the integration time
 * and five calibration coefficients. SimpleScan selects the unit, scans, refreshes GSDACQ again
 * and copies its spectrum into a new data object. Shutter state is kept in a local flag, and the
 * trigger and multi-unit members throw NotImplementedException.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using DorteLio;

namespace IxnoTix
{
    /// <summary>
    /// Each native call acts on whichever unit was last passed to GSDACQSetActiveUnit, so the
    /// methods that talk to a specific camera select _cameraID first.
    /// </summary>
    public class Legacy1290Class : RadomaClass, RadomaConfigInterface
    {
        // parameters returned by the DLL write functions are declared here
        [StructLayout(LayoutKind.Sequential)]
        public struct StrSENSORCONFIG_X
        {
            /// <summary>
            /// Sequential layout means field order and sizes must match the native struct exactly;
            /// these are four 16-bit integers.
            /// </summary>
            public Int16 sSensorType;
            public Int16 sSensorLength;
            public Int16 sSensorBinAreas;
            public Int16 sSensorPhysRows;
        }
        /// <summary>
        /// These five doubles are the calibration coefficients that OpenComm copies, in order, into
        /// calibration.calWave.sWPC[0] through sWPC[4].
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct StrSENSORCOEFFS_X
        {
            public double dC0;
            public double dC1;
            public double dC2;
            public double dC3;
            public double dC4;
        }
        /// <summary>
        /// Nested inside StrGSDACQ as spdata; its layout, including the Int32 fields around the
        /// nested structs, must match the native definition for later fields to land at the right
        /// offsets.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct StrSENSORPARAMS_X
        {
            public Int32 lSize;
            public StrSENSORCONFIG_X scfConfig;
            public Int32 lReserved;
            public StrSENSORCOEFFS_X scoCoeffs;
        }
        /// <summary>
        /// Each ByValArray member is marshaled inline as exactly eight Int32 values, so the native
        /// struct must reserve the same space.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct StrHWSETTINGSTYPE_EXT
        {
            public Int32 l_IF_type;
            public Int32 l_IB_type;
            public Int32 l_FEE_type;
            public Int32 l_MUX_type;
            public Int32 l_SENSOR_number;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
            public Int32[] l_SENSOR_type;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
            public Int32[] l_SENSOR_length;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
            public Int32[] l_SENSOR_rows;
        }
        /// <summary>
        /// Mirror of the native settings block that GSDACQGetInternalSettings fills by reference;
        /// the class reads IntegrationTime_ms, spdata.scoCoeffs and SpectralScanData from it.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct StrGSDACQ
        {
            public Int32 OnLine;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 1)]
            public Int32[] Channel_ID;
            public Int32 l_device;
            public Int32 Averages;      
            public Int32 ArrayActiveLength;
            public Double IntegrationTime_ms;
            public Int32 WorkMode;
            public Int32 Channels;
            public Int32 TimeoutPC_milliseconds;
            public Int32 DigitalInput1;
            public Int32 DigitalInput2;
            public Int32 DigitalInput3;
            public Int32 DigitalOutput1;
            public Int32 DigitalOutput2;
            public Int32 DigitalOutput3;
            public StrHWSETTINGSTYPE_EXT HWSettings_Ext;
            public StrSENSORPARAMS_X spdata;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 2)]
            public Double[] IntegrationTimeLimits_ms;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 2)]
            public Int32[] IntensityLimits_counts;
            /// <summary>
            /// Each spectrum buffer holds 2048 values, and SimpleScan reads SpectralScanData up to
            /// index GetSpectraSize()-1, so the active array length must not exceed 2048.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 2048)]
            public Double[] PixelNumber;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 2048)]
            public Double[] SpectralScanData;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 2048)]
            public Double[] DarkCurrentData;
            public Int32 ShutterLockedOpen;
        }

        /// <summary>
        /// Every DllImport below binds to this one library, which is loaded at the first native
        /// call.
        /// </summary>
        const string DLLFILENAME = "GS1290_Radoma.dll";

        /// <summary>
        /// Refreshed only by GSDACQGetInternalSettings, in OpenComm and after each SimpleScan;
        /// until then it is the default struct, with null arrays.
        /// </summary>
        private StrGSDACQ GSDACQ;
        /// <summary>
        /// Passed as the shutter position to GSDACQSpectralScan in SimpleScan, distinct from the 1
        /// and 0 that OpenShutter sends to GSDACQShutter.
        /// </summary>
        private const int SHUTTERDONOTHING = 2;

        // all of the GSDACQ DLL functions used in this project are declared here
        [DllImport(DLLFILENAME, CharSet = CharSet.Auto, SetLastError = true, EntryPoint = "GSDACQSetWarnings")]
        public static extern int GSDACQSetWarnings(Int32 enable);

        [DllImport(DLLFILENAME, CharSet = CharSet.Auto, SetLastError = true, EntryPoint = "GSDACQSetErrors")]
        public static extern int GSDACQSetErrors(Int32 enable);

        [DllImport(DLLFILENAME, CharSet = CharSet.Auto, SetLastError = true, EntryPoint = "GSDACQInitSettings")]
        public static extern void GSDACQInitSettings();

        [DllImport(DLLFILENAME, CharSet = CharSet.Auto, SetLastError = true, EntryPoint = "GSDACQOpenComm")]
        public static extern Int32 GSDACQOpenComm(Int32 useDefaults);

        [DllImport(DLLFILENAME, CharSet = CharSet.Auto, SetLastError = true, EntryPoint = "GSDACQCloseComm")]
        public static extern Int32 GSDACQCloseComm();

        [DllImport(DLLFILENAME, CharSet = CharSet.Auto, SetLastError = true, EntryPoint = "GSDACQGetInternalSettings")]
        public static extern void GSDACQGetInternalSettings(Int32 unit, ref StrGSDACQ sdacSettings);

        [DllImport(DLLFILENAME, CharSet = CharSet.Auto, SetLastError = true, EntryPoint = "GSDACQGetHardwareSettings")]
        public static extern Int32 GSDACQGetHardwareSettings(Int32 channelindex);
        [DllImport(DLLFILENAME, CharSet = CharSet.Auto, SetLastError = true, EntryPoint = "GSDACQSetIntegrationTime")]
        public static extern float GSDACQSetIntegrationTime(float newexptime_ms);

        [DllImport(DLLFILENAME, CharSet = CharSet.Auto, SetLastError = true, EntryPoint = "GSDACQSetWorkMode")]
        public static extern int GSDACQSetWorkMode(Int32 mode);

        [DllImport(DLLFILENAME, CharSet = CharSet.Auto, SetLastError = true, EntryPoint = "GSDACQSetAverages")]
        public static extern int GSDACQSetAverages(Int32 averages);

        [DllImport(DLLFILENAME, CharSet = CharSet.Auto, SetLastError = true, EntryPoint = "GSDACQSpectralScan")]
        public static extern int GSDACQSpectralScan(Int32 shutterposition, Int32 channelindex, Int32 shutterOpenDelay_ms);

        [DllImport(DLLFILENAME, CharSet = CharSet.Auto, SetLastError = true, EntryPoint = "_GSDACQMultiSpectralScan@16")]
        public static extern int GSDACQMultiSpectralScan (Int32 shutterposition, Int32 channelindex, Int32 shutterOpenDelay_ms, Int32 averages);

        [DllImport(DLLFILENAME, CharSet = CharSet.Auto, SetLastError = true, EntryPoint = "GSDACQDarkCurrent")]
        public static extern int GSDACQDarkCurrent(Int32 cameraChannel, ref float[] darkCurrent, ref Int32 nPts);

        [DllImport(DLLFILENAME, CharSet = CharSet.Auto, SetLastError = true, EntryPoint = "GSDACQBackgroundScan")]
        public static extern int GSDACQBackgroundScan(Int32 delaytime_ms);

        [DllImport(DLLFILENAME, CharSet = CharSet.Auto, SetLastError = true, EntryPoint = "GSDACQDarkCurrentCollectionMode")]
        public static extern int GSDACQDarkCurrentCollectionMode(Int32 allowDarkCorrection);

        [DllImport(DLLFILENAME, CharSet = CharSet.Auto, SetLastError = true, EntryPoint = "GSDACQAutoIntegrationTime")]
        public static extern int GSDACQAutoIntegrationTime(ref float newintegrationtime, Int32 shutterOpenDelay_ms);

        [DllImport(DLLFILENAME, CharSet = CharSet.Auto, SetLastError = true, EntryPoint = "GSDACQAutoIntegrationTime2")]
        public static extern int GSDACQAutoIntegrationTime2(float targetIntTime_ms, ref float newintegrationtime, Int32 shutterOpenDelay_ms,
            Int32[] defectivePixelList);
        [DllImport(DLLFILENAME, CharSet = CharSet.Auto, SetLastError = true, EntryPoint = "GSDACQAutoIntegrationTime3")]
        public static extern int GSDACQAutoIntegrationTime3(float targetIntTime_ms, int targetCounts, int backgroundSubtract,
            int shutterOpenDelay_ms, int startPixel, int endPixel,
            Int32[] defectivePixelList, ref float newintegrationtime);
        [DllImport(DLLFILENAME, CharSet = CharSet.Auto, SetLastError = true, EntryPoint = "GSDACQAutoIntegrationTime4")]
        public static extern int GSDACQAutoIntegrationTime4(float targetIntTime_ms, int targetCounts, int backgroundSubtract,
            int shutterOpenDelay_ms, int startPixel, int endPixel,
            Int32[] defectivePixelList, ref float newintegrationtime);
        
        [DllImport(DLLFILENAME, CharSet = CharSet.Auto, SetLastError = true, EntryPoint = "GSDACQShutterTogglePositionFlag")]
        public static extern void GSDACQShutterTogglePositionFlag();

        [DllImport(DLLFILENAME, CharSet = CharSet.Auto, SetLastError = true, EntryPoint = "GSDACQGetShutterPosition")]
        public static extern int GSDACQGetShutterPosition();

        [DllImport(DLLFILENAME, CharSet = CharSet.Auto, SetLastError = true, EntryPoint = "GSDACQShutter")]
        public static extern int GSDACQShutter(Int32 shutterposition);

        [DllImport(DLLFILENAME, CharSet = CharSet.Auto, SetLastError = true, EntryPoint = "GSDACQFlagLockShutterOpen")]
        public static extern int GSDACQFlagLockShutterOpen(Int32 shutterLockOpen);

        [DllImport(DLLFILENAME, CharSet = CharSet.Auto, SetLastError = true, EntryPoint = "GSDACQSetExternalTriggerTimeout")]
        public static extern int GSDACQSetExternalTriggerTimeout(ref int value);

        [DllImport(DLLFILENAME, CharSet = CharSet.Auto, SetLastError = true, EntryPoint = "GSDACQSetDigitalLine1")]
        public static extern int GSDACQSetDigitalLine1(Int32 value);

        [DllImport(DLLFILENAME, CharSet = CharSet.Auto, SetLastError = true, EntryPoint = "GSDACQSetDigitalLine2")]
        public static extern int GSDACQSetDigitalLine2(Int32 value);

        [DllImport(DLLFILENAME, CharSet = CharSet.Auto, SetLastError = true, EntryPoint = "GSDACQSetDigitalLine3")]
        public static extern int GSDACQSetDigitalLine3(Int32 value);

        [DllImport(DLLFILENAME, CharSet = CharSet.Auto, SetLastError = true, EntryPoint = "GSDACQSetHardwareFlash2")]
        public static extern int GSDACQSetHardwareFlash2(Int32 scanTrigger);

        [DllImport(DLLFILENAME, CharSet = CharSet.Auto, SetLastError = true, EntryPoint = "GSDACQGetIntegrationTime")]
        public static extern int GSDACQGetIntegrationTime(ref Single currentIntTime_ms, ref Single maxIntTime_ms, ref Single minIntTime_ms);

        [DllImport(DLLFILENAME, CharSet = CharSet.Auto, SetLastError = true, EntryPoint = "GSDACQCompleteScan3")]
        public static extern Int32 GSDACQCompleteScan3(Int32 backgroundSubtract, Int32 averages, Int32 shutterOpenDelay_ms,
            Int32 broadbandFilterWIdth, Int32 bandlimitedFilterWidth, Int32 boxCarWidth,
            Int32[] defectivePixelList,
            ref double minBkgndCounts, ref double maxBkgndCounts, ref double minScanCounts, ref double maxScanCounts);

        [DllImport(DLLFILENAME, CharSet = CharSet.Auto, SetLastError = true, EntryPoint = "GSDACQGetArrayActiveLength")]
        public static extern int GSDACQGetArrayActiveLength();

        [DllImport(DLLFILENAME, CharSet = CharSet.Auto, SetLastError = true, EntryPoint = "GSDACQGetLastScanData")]
        public static extern int GSDACQGetLastScanData(float[] dataArray);

        [DllImport(DLLFILENAME, CharSet = CharSet.Auto, SetLastError = true, EntryPoint = "GSDACQGetBackgroundData")]
        public static extern int GSDACQGetBackgroundData(float[] dataArray);

        [DllImport(DLLFILENAME, CharSet = CharSet.Auto, SetLastError = true, EntryPoint = "GSDACQGetDigitalOutput1")]
        public static extern int GSDACQGetDigitalOutput1();

        [DllImport(DLLFILENAME, CharSet = CharSet.Auto, SetLastError = true, EntryPoint = "GSDACQGetDigitalOutput2")]
        public static extern int GSDACQGetDigitalOutput2();

        [DllImport(DLLFILENAME, CharSet = CharSet.Auto, SetLastError = true, EntryPoint = "GSDACQGetDigitalOutput3")]
        public static extern int GSDACQGetDigitalOutput3();

        [DllImport(DLLFILENAME, CharSet = CharSet.Auto, SetLastError = true, EntryPoint = "GSDACQSetTriggerMode")]
        public static extern void GSDACQSetTriggerMode(Int32 mode);

        [DllImport(DLLFILENAME, CharSet = CharSet.Auto, SetLastError = true, EntryPoint = "GSDACQGetErrorCode")]
        public static extern int GSDACQGetErrorCode(ref int lastErrorCode);

        /// <summary>
        /// ExactSpelling makes the runtime look up only this exact export name, without trying
        /// suffixed variants.
        /// </summary>
        [DllImport(DLLFILENAME, SetLastError = true, CharSet = CharSet.Ansi, ExactSpelling = true, EntryPoint = "GSDACQSetDllId")]
        public static extern int GSDACQSetDllId(Int32 dllID, Int32 deviceID);

        [DllImport(DLLFILENAME, CharSet = CharSet.Auto, SetLastError = true, EntryPoint = "GSDACQSetActiveUnit")]
        public static extern void GSDACQSetActiveUnit(Int32 unit);


        [DllImport(DLLFILENAME, CharSet = CharSet.Auto, SetLastError = true, EntryPoint = "GSDACQGetActiveUnit")]
        public static extern int GSDACQGetActiveUnit();

        [DllImport(DLLFILENAME, CharSet = CharSet.Auto, SetLastError = true, EntryPoint = "GSDACQOnLine")]
        public static extern int GSDACQOnLine();

        [DllImport(DLLFILENAME, CharSet = CharSet.Auto, SetLastError = true, EntryPoint = "GSDACQSetDeviceID")]
        public static extern int GSDACQSetDeviceID(Int32 deviceID);

        /// <summary>
        /// Changed only by OpenShutter when ShutterEnabled is true; IsShutterOpen reports this
        /// cached value rather than querying the device.
        /// </summary>
        bool _bShutterIsOpen = false;
        /// <summary>
        /// Used as the unit for GSDACQSetActiveUnit and GSDACQGetInternalSettings, as the id in
        /// GSDACQSetDllId, and in the name and settings filename.
        /// </summary>
        public int _cameraID = 0;
        /// <summary>
        /// Passed as the channel index to GSDACQSpectralScan; no constructor here sets it, so it
        /// stays 0 unless changed from outside.
        /// </summary>
        public int _channelID = 0;

        /// <summary>
        /// The native calls run during construction, so the DLL must be loadable before any
        /// instance can exist.
        /// </summary>
        public Legacy1290Class(int cameraID = 0, string filename = null)
        {
            _cameraID = cameraID;
            _name = "Legacy1290Class[" + _cameraID.ToString() + "]";
            ShutterEnabled = true;

            GSDACQInitSettings();   // initialize device settings
            // GetSpectraSize returns this length, so it decides the buffer size of every later
            // scan.
            calibration.calWave.Length = GSDACQGetArrayActiveLength();

            if (filename != null)
                LoadSettings(filename);
        }    

        /// <summary>
        /// Chains to the default constructor (camera 0, no file) and sets sectionname before
        /// ReadIni so it is already in place when base.ReadIni runs.
        /// </summary>
        public Legacy1290Class(IniFile ini, string section=DEFAULTSECTIONNAME)
            : this()
        {
            sectionname = section;
            ReadIni(ini);
        }

        /// <summary>
        /// Builds the same filename pattern as CreateSettingsFilename, e.g. deviceID 2 gives
        /// "Legacy1290Class_2.ini"; only deviceID is used, so _channelID keeps 0.
        /// </summary>
        public Legacy1290Class(DeviceInfoStruct dev)
            :this(dev.deviceID, "Legacy1290Class_"+dev.deviceID.ToString()+".ini")
        {

        }

        /// <summary>
        /// For camera 0 this yields "Legacy1290Class_0.ini".
        /// </summary>
        public override string CreateSettingsFilename()
        {
            return "Legacy1290Class_" + _cameraID.ToString() + ".ini";
        }

        public int GetDeviceId()
        {
            return _cameraID;
        }

        public int GetChannelId()
        {
            return _channelID;
        }

        public RadomaCalibrationClass GetCalibration()
        {
            return calibration;
        }

        /// <summary>
        /// Values are pushed to the device only when it is online; reading an ini before OpenComm
        /// just stores them.
        /// </summary>
        public override void ReadIni(IniFile ini)
        {
            base.ReadIni(ini);
            if (IsConnected())
            {
                WriteSettingsToHardware();
            }
        }

        public override void OpenComm()
        {
            // The unit is selected first so that the close, reset and open calls that follow act
            // on this camera.
            GSDACQSetActiveUnit(_cameraID);
            // Closing before opening lets OpenComm be called again on an already open unit.
            GSDACQCloseComm();
            GSDACQInitSettings();
            // The device id is one more than the camera id, e.g. camera 0 is registered as (0, 1).
            GSDACQSetDllId(_cameraID, _cameraID+1);
            GSDACQSetErrors(0);
            // A return of 1 means success; any other value aborts OpenComm before settings,
            // calibration or shutter are touched.
            int retval = GSDACQOpenComm(1);
            if (retval != 1)
                throw new Exception(this.GetType().Name + ".GSDACQOpenComm(1) failed with err=" + retval);
            // Hardware settings are fetched before the internal settings are copied into GSDACQ,
            // so the struct reflects the connected unit.
            GSDACQGetHardwareSettings(_cameraID);
            GSDACQGetInternalSettings(_cameraID, ref GSDACQ);

            // The device's current integration time replaces any value loaded from a settings
            // file.
            ScanSettings.IntegrationTime = (float)GSDACQ.IntegrationTime_ms;

            // setup calibration polynomial
            calibration.calWave.sWPC[0] = GSDACQ.spdata.scoCoeffs.dC0;
            calibration.calWave.sWPC[1] = GSDACQ.spdata.scoCoeffs.dC1;
            calibration.calWave.sWPC[2] = GSDACQ.spdata.scoCoeffs.dC2;
            calibration.calWave.sWPC[3] = GSDACQ.spdata.scoCoeffs.dC3;
            calibration.calWave.sWPC[4] = GSDACQ.spdata.scoCoeffs.dC4;
            // Called only after all five coefficients are set, since it works from the complete
            // sWPC array.
            calibration.calWave.UnWrapPolyCoeff();

            // Opens the shutter with no delay, but only when ShutterEnabled is true.
            OpenShutter(true, 0);
            
        }

        public override void CloseComm()
        {
            GSDACQCloseComm();
        }

        public override bool IsConnected()
        {
            // Only an exact return of 1 counts as online.
            return 1 == GSDACQOnLine();
        }

        /// <summary>
        /// The requested value is stored before the native call, and the float the native call
        /// returns is discarded, so ScanSettings holds the requested time until GetIntegrationTime
        /// reads the device.
        /// </summary>
        public override void SetIntegrationTime(float ms)
        {
            ScanSettings.IntegrationTime = ms;
            GSDACQSetIntegrationTime(ms);
        }
 
        public override float GetIntegrationTime()
        {
            float maxIntTime = 0f;
            float minIntTime = 0f;
            // Passing ScanSettings.IntegrationTime by ref requires it to be a field, and the
            // native call writes the current time straight into it; the maximum and minimum are
            // discarded.
            GSDACQGetIntegrationTime(ref ScanSettings.IntegrationTime, ref maxIntTime, ref minIntTime);
            return ScanSettings.IntegrationTime;
        }

        /// <summary>
        /// The shutter lock is cleared, the shutter moved (1 open, 0 closed) and the lock set
        /// again. When ShutterEnabled is false nothing happens, including the delay, and the cached
        /// flag keeps its old value.
        /// </summary>
        public override void OpenShutter(bool open, int delay = 0)
        {       
            if (ShutterEnabled )
            {
                GSDACQFlagLockShutterOpen(0);
                GSDACQShutter(open ? 1 : 0);
                GSDACQFlagLockShutterOpen(1);  // this is set when the comm is opened, to leave the shutter alone
                _bShutterIsOpen = open;
                // The delay applies only when positive, giving the shutter time to settle before
                // the caller scans.
                if (0 < delay)
                    System.Threading.Thread.Sleep(delay);
            }
        }

        public override bool IsShutterOpen()
        {
            return _bShutterIsOpen;
        }

        /// <summary>
        /// The trigger mode and polarity members are not supported on this device and throw.
        /// </summary>
        public override void SetTriggerMode(int mode)
        {
            throw new NotImplementedException();
        }

        public override int GetTriggerMode()
        {
            throw new NotImplementedException();
        }

        public override void SetTriggerPolarity(int polarity)
        {
            throw new NotImplementedException();
        }

        public override int GetTriggerPolarity()
        {
            throw new NotImplementedException();
        }

        public override RadomaDataClass SimpleScan(bool notifyListeners = true, int timeout_ms = -1)
        {
            // Reselected on every scan so the scan and the settings read both target this camera.
            GSDACQSetActiveUnit(_cameraID);
          
            int arraySize = GetSpectraSize();
            // A fresh buffer of calibration length is allocated for each scan.
            _RawData = new RadomaDataClass(arraySize);

            // The scan leaves the shutter as it is and uses no shutter delay; a return of 1 means
            // success.
            lastErr = (uint)GSDACQSpectralScan(SHUTTERDONOTHING, _channelID, 0);
            
            if (lastErr != 1)
                throw new Exception(this.GetType().Name + ".SimpleScan() errcode=" + lastErr);
                                 
            // The spectrum is only available through the settings struct, so it is re-read after
            // the scan rather than taken from the scan call.
            GSDACQGetInternalSettings(_cameraID, ref GSDACQ);
            _RawData.integrationMs = (float)GSDACQ.IntegrationTime_ms;
            // The device's doubles are narrowed to float, one per pixel, for the first arraySize
            // entries only.
            for (int i = 0; i < arraySize; i++)
            {
                _RawData.Amplitudes[i] = (float)GSDACQ.SpectralScanData[i];
            }

            // The end timestamp is taken after the copy, on the local clock.
            _RawData.dttmEnd = DateTime.Now;
            // ScanData is built from _RawData and becomes the scan's returned result.
            ScanData = new RadomaDataClass(_RawData);

            // Listeners are notified only after ScanData has been set.
            if (notifyListeners)
                notifyScanCompleteListeners();

            return ScanData;
        }

        /// <summary>
        /// Multi-unit acquisition is not supported on this device; both members throw.
        /// </summary>
        public override bool MultiUnitStart()
        {
            throw new NotImplementedException("Legacy1290Class.MultiUnitStart() has not been implemented.");
        }

        public override RadomaDataClass MultiUnitFinish(int timeout_ms = -1 )
        {
            throw new NotImplementedException("Legacy1290Class.MultiUnitFinish() has not been implemented.");
        }

 
        /// <summary>
        /// Equals the active length read in the constructor, unless calibration.calWave.Length is
        /// changed later.
        /// </summary>
        public override int GetSpectraSize()
        {
            return calibration.calWave.Length ;
        }    

        #region RadomaConfigInterface

        /// <summary>
        /// Left empty: OpenComm already reads the integration time and calibration from the
        /// hardware.
        /// </summary>
        public override void ReadSettingsFromHardware()
        {

        }

        /// <summary>
        /// Applies the integration time first, then opens the shutter and waits
        /// ScanSettings.ShutterDelayMs when the delay is positive.
        /// </summary>
        public override void WriteSettingsToHardware()
        {
            SetIntegrationTime(ScanSettings.IntegrationTime);
            OpenShutter(true, ScanSettings.ShutterDelayMs);
        }

        #endregion RadomaConfigInterface
                     

        /// <summary>
        /// The loop runs once, for deviceID 0, and yields one entry with channel 0 and serial
        /// "GS1290_0". No native call is made, so the list is the same whether or not a device is
        /// attached.
        /// </summary>
        public static List<DeviceInfoStruct> GetConnectedDeviceInfo()
        {
            var deviceList = new List<DeviceInfoStruct>();
            // just a single deviceID supported for now
            for (int deviceID = 0; deviceID < 1; deviceID++)
            {
                DeviceInfoStruct deviceInfo = new DeviceInfoStruct();
                deviceInfo.deviceID = deviceID;
                deviceInfo.channelId = 0;
                deviceInfo.serialNum = "GS1290_" + deviceID.ToString();

                deviceList.Add(deviceInfo);
            }

            return deviceList;
        }
    }
}
