/*
 * Adapts a native camera driver library, called through P/Invoke, to the Radoma1220Class base so
 * that the rest of the program can connect to a camera, push and pull sensor settings, set the
 * integration time, take scans, and drive the shutter and ND filter. Driver initialization is
 * process-wide and is guarded by the static flag mGS1220. The parameterless constructor triggers
 * it, and every other constructor chains into that one. Most per-camera operations first select
 * the camera with GS1220_SetActiveDeviceId(_deviceId) and only then issue their call. SimpleScan
 * captures one frame in a single call, while MultiUnitStart and MultiUnitFinish split the start of
 * acquisition from the collection of its data.
 */
using System;
using System.Runtime.InteropServices;
using System.Threading;
using System.Text;
using DorteLio;

namespace IxnoTix
{
    /// <summary>
    /// Each instance represents one camera, identified by _deviceId. The static native entry points
    /// act on whichever device the driver currently has active, so an instance selects its own id
    /// before it talks to the camera.
    /// </summary>
    public class Legacy1220Class : Radoma1220Class
    {

        // supports up to "MAXDEVICES" RADOMA cameras with "Legacy1220Radoma.dll" driver
        public const int MAXDEVICES = 12;



        /// <summary>
        /// Init and Finish are called only through mGS1220_initialize and mGS1220_finish, which
        /// record whether the driver is currently initialized.
        /// </summary>
        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern void GS1220_Init();
        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern void GS1220_Finish();

        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern void GS1220_SetDisplayErrorMessages(int p);
        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern void GS1220_SetConsoleDump(int p);

        /// <summary>
        /// The value returned here is stored as the instance's _deviceId by OpenComm, and the later
        /// active-device checks compare against that stored value.
        /// </summary>
        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern Int32 GS1220_OpenComm(int iDevice);
        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern Int32 GS1220_CloseComm();

        /// <summary>
        /// IsConnected treats any nonzero result as online.
        /// </summary>
        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern Int32 GS1220_GetOnline();

        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern Int32 GS1220_SetDefaults();

        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern Int32 GS1220_GetSettings();

        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern void GS1220_SetBackgroundClear();



        // Duration of exposure - check while acquiring
        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern double GS1220_GetExposureTime();
        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern double GS1220_GetExposureTimeMin();
        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern Int32 GS1220_GetExposureTimeValid(double	dExpT);
        /// <summary>
        /// Exposure time is passed in seconds. SetIntegrationTime converts from its millisecond
        /// value and always passes 1 for iALine.
        /// </summary>
        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern Int32 GS1220_SetExposureTime(		
            double	dExpTime,			// Desired exposure time in seconds
            Int32	iALine);		// Auto Line Time
        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern Int32 GS1220_GetLineTimeClocks();
        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern Int32 GS1220_SetLineTime(				
            Int32	iLineTime);

        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern Int32 GS1220_SetMPP(Int32	iMPP);

        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern Int32 GS1220_SetGain(Int32 iGain);

        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern Int32 GS1220_SetOffset(Int32 iOffset);

        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern Int32 GS1220_GetGain();

        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern Int32 GS1220_GetOffset();


        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern Int32 GS1220_SetElectronicShutterMode(Int32	iShutterMode);



        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern Int32 GS1220_AutoEtScan(		
            int			iADCTarget,		
            int			iSetLineTime,	
            ref Int32[] defectivePixelList,
            Int32		defectivePixelListLength,
            ref double	maxMeasuredValue,
            ref double	dIT_New);

        /// <summary>
        /// The caller allocates the float array, and the actual element count comes back through
        /// iLength.
        /// </summary>
        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern Int32 GS1220_GetScanData(float[] cx,  ref Int32	iLength);

        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern Int32 GS1220_GetImageSize();

        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern Int32 GS1220_GetBackgroundData(float[]	cx,  ref Int32	iLength);




        // whereas 'iPortIndexToAssign >= 0', we assume that we're using 'multi-'RADOMA and their associated shared-Shutter/ND-Filter
        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern Int32 GS1220_ShutterND_OpenComm(Int32 iPort,		
            Int32	iPortIndexToAssign);		// valid range is 0 - (MAXDEVICES-1)
        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern void  GS1220_ShutterND_CloseComm();

        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern Int32 GS1220_ShutterND_GetNDfilterInPlay();
        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern Int32 GS1220_ShutterND_GetNDfilterInstalled();
        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern Int32 GS1220_ShutterND_GetOnLine();
        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern Int32 GS1220_ShutterND_GetPortStates(Int32 portIndex,   // port to query - ONLY SUPPORT MULTI NEW RADOMAS
            ref Int32 cd,
            ref Int32 cts,
            ref Int32 dsr,
            ref Int32 dtr,
            ref Int32 rd,
            ref Int32 rts,
            ref Int32 td,
            ref Int32 fInX,
            ref Int32 fOutX,
            ref Int32 fOutxCtsFlow,
            ref Int32 fOutxDsrFlow);

        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern Int32 GS1220_ShutterND_GetShutterInPlay();
        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern Int32 GS1220_ShutterND_GetShutterInstalled();

        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern Int32 GS1220_ShutterND_SetNdFilter(Int32 iState);
        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern void  GS1220_ShutterND_SetNdFilterInstalled(Int32	iState);
        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern Int32 GS1220_ShutterND_GetNDfilterPosition();
        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern Int32 GS1220_ShutterND_SetShutter(Int32	 iState);
        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern void  GS1220_ShutterND_SetShutterInstalled(Int32	iState);
        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern Int32 GS1220_ShutterND_GetShutterPosition();



        /// <summary>
        /// Holds a fixed 50-byte buffer that is marshaled inline. Text in such a buffer ends at the
        /// first zero byte, which is the form GetString decodes.
        /// </summary>
        public struct StrSN
        {
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 50)]
            public byte[] Name;
        };
        /// <summary>
        /// Receives up to eight port numbers from GS1220_ShutterND_FindDevice.
        /// </summary>
        public struct sCOM
        {
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
            public Int32[] PortNum;
        };
        public struct sMulti
        {
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
            public Int32[] A_8;
        };
        public struct sMulti_D
        {
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
            public double[] A_8;
        };

        /// <summary>
        /// Laid out sequentially as a 4-byte id followed by a 100-byte serial number buffer.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]	
        public struct tDeviceList
        {
            [MarshalAs(UnmanagedType.U4)]
            public Int32		nDeviceID;				    //index to the device
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 100)]	
            public byte[]		deviceSerialNumber;	//device serial number as a byte array.
        };

        /// <summary>
        /// An opaque fixed-size block that GS1220_GetDeviceList fills by reference. It is declared
        /// unsafe because a fixed buffer requires unsafe code.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Size = 1248)]	
        public unsafe struct tDeviceList2
        {
            public fixed byte devInfo[1248];
        }

        /// <summary>
        /// Three single-byte flags; as a struct it gets the default sequential layout.
        /// </summary>
        public struct tscanInfo
        {
            public byte radOmaInPlay;	// Was defined Sep 2018.
            public byte triggerSet;	// Was defined Sep 2018. 
            public byte scanReceived;	// Was defined Sep 2018 (for clarity).
        } // tscanInfo;



        /// <summary>
        /// iCount is passed by reference, so the driver can report back how many devices it placed
        /// in the list.
        /// </summary>
        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern Int32 GS1220_GetDeviceList(      // For multi camera systems
            ref Int32				iCount,							// Actual number of Radomas in system - size of the list
            ref tDeviceList2		aDEVList);						// Array of device attribute structures   

        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern Int32 GS1220_ShutterND_FindDevice(// For multi camera systems
            ref sCOM sCOM);
        /// <summary>
        /// The class treats any returned id that differs from the requested one as a failed
        /// selection.
        /// </summary>
        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern Int32 GS1220_SetActiveDeviceId(     //For multi camera systems
            Int32	iActiveID);
        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern Int32 GS1220_GetActiveId();         // For multi camera systems   
        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern Int32 GS1220_ShutterND_SetActiveDeviceIndex(// For multi camera systems
            Int32	iCOM_index);								// Port(s) to return data

        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern void GS1220_GetCameraSerialNum(ref StrSN xSN); // returns the physical SN present in the camera, NOT anything in the dll config files.
        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern void GS1220_GetCameraVersion(ref StrSN xSN);
        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern void GS1220_SetDemoMode(Int32 mode);


        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern Int32 GS1220_ShutterND_GetCommMask(Int32 iPortIndex,// port to query - ONLY SUPPORT MULTI NEW RADOMAS
            ref Int32 iCOMportMask);



        /* trigger capture (multi-mode)  */
        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern Int32 GS1220_CaptureFrame();
        /// <summary>
        /// Writes frame amplitudes into the caller's array and reports the count through iLength.
        /// Callers in this class size the array with LastPixelPlusOne.
        /// </summary>
        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern void GS1220_GetCaptureFrameData(float[] cx, ref Int32	iLength);
        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern Int32 GS1220_SetTriggerMode(Int32 mode);
        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern Int32 GS1220_SetTriggerPolarity(Int32 polarity);
        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern Int32 GS1220_GetTriggerMode(ref Int32 mode);
        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern Int32 GS1220_GetTriggerPolarity(ref Int32 polarity);

        /// <summary>
        /// Used by MultiUnitStart to begin acquisition without waiting for data;
        /// GS1220_CaptureFrameGetData is its counterpart in MultiUnitFinish.
        /// </summary>
        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern Int32 GS1220_CaptureFrameStartAcquisition();
        [DllImport("Legacy1220Radoma.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern Int32 GS1220_CaptureFrameGetData();

        /// <summary>
        /// Holds the last result of GS1220_CaptureFrame. SimpleScan treats 1 as success, and the
        /// initial -1 means no capture has been attempted yet.
        /// </summary>
        public int gsErr = -1;
        /// <summary>
        /// A snapshot of serial port names taken when the instance is constructed. PortExists
        /// checks only this list, so ports that appear later do not match.
        /// </summary>
        string[] portnames = System.IO.Ports.SerialPort.GetPortNames();

        /// <summary>
        /// Initializes the driver once per process, then sets defaults. The first filename
        /// assignment is replaced two lines later by one built from serialNumber as it stands after
        /// base construction.
        /// </summary>
        public Legacy1220Class() : base(0)
        {
            mGS1220_initialize();

            _name = "Radoma1220Class";
            _settingsFilename = "GS1220_00.ini";
            _deviceId = 0;
            _settingsFilename = "GS1220_" + serialNumber + ".ini";
        }
        /// <summary>
        /// Runs the parameterless constructor first, then overrides the device id and rebuilds the
        /// settings filename.
        /// </summary>
        public Legacy1220Class(int cameraID):this()
        {
            _deviceId = cameraID;
            _settingsFilename = "GS1220_" + serialNumber + ".ini";
        }
        /// <summary>
        /// Chains through the id constructor so the device id is set first. It then takes the name
        /// and serial number from info and rebuilds the filename so that it matches that serial.
        /// </summary>
        public Legacy1220Class(DeviceInfoStruct info) : this(info.deviceID)
        {
            _name = info.serialNum;
            serialNumber = info.serialNum;
            _settingsFilename = "GS1220_" + serialNumber + ".ini";
        }
        /// <summary>
        /// Defaults from the parameterless constructor are set before LoadSettings runs, so loaded
        /// values override them.
        /// </summary>
        public Legacy1220Class(string filename) : this()
        {
            LoadSettings(filename);
        }
        /// <summary>
        /// The section name must be assigned before ReadIni so that reading uses that section.
        /// </summary>
        public Legacy1220Class(DorteLio.IniFile ini, string section = DEFAULTSECTIONNAME) : this()
        {
            sectionname = section;
            ReadIni(ini);
        }

        /// <summary>
        /// For a serial number of X1, this yields GS1220_X1.ini.
        /// </summary>
        public override string CreateSettingsFilename()
            => "GS1220_" + serialNumber + ".ini";

        public override int GetSpectraSize()
            => LastPixelPlusOne;

        /// <summary>
        /// The timestamp in yyyy-MM-dd-HH-mm-ss form is appended directly after the serial number
        /// with no separator, and ".ini" follows, giving GS1220-X1 plus the timestamp plus .ini.
        /// </summary>
        public string    CreateFilename()
        {
            string value_string = "";
            value_string = value_string + "GS1220-" + serialNumber;
            value_string = value_string + DateTime.Now.ToString("yyyy-MM-dd-HH-mm-ss");
            value_string = value_string + ".ini";
            return value_string;
        }

        /// <summary>
        /// Reopens from a clean state when already connected. Driver settings are fetched and
        /// defaults applied before the shutter port is opened. The serial port is opened only when
        /// its name is in the startup snapshot and either the shutter or the ND filter is enabled.
        /// Because the constructors shown always produce a non-null filename, the write branch is
        /// the one these constructors lead to, and the read branch runs only if _settingsFilename
        /// is later set to null.
        /// </summary>
        public override void OpenComm()
        {
            if (IsConnected())
            {
                CloseComm();
            } //if already opened, close and restart

            // The id returned by the driver replaces the requested one, and later active-device
            // checks compare against it.
            _deviceId = GS1220_OpenComm(_deviceId); // initiate communication
            GS1220_GetSettings();
            GS1220_SetDefaults();   // do prior to open shutter
            if (PortExists(COMPort.PortName) && (ShutterEnabled || NDEnabled))
                OpenCOMPort(COMPort.PortName);

            if (_settingsFilename != null)
            { // we have some settings already created by default, so write them
                WriteSettingsToHardware();
            }
            else
            { // we don't have any previously saved settings, so read from camera, save in ini
                ReadSettingsFromHardware();
            }
            notifyConfigListeners();
        }

        /// <summary>
        /// Returns false without querying the online state if the driver does not confirm selection
        /// of this device's id.
        /// </summary>
        public override bool IsConnected()
        {
            if (GS1220_SetActiveDeviceId(_deviceId) != _deviceId)
                return false;
            int res = GS1220_GetOnline();
            return res != 0;
        }
        /// <summary>
        /// If selection fails, the method returns before closing anything, which leaves COMPort in
        /// its current state. The native close acts on the device just made active.
        /// </summary>
        public override void CloseComm()
        {
            if (GS1220_SetActiveDeviceId(_deviceId) != _deviceId)
                return; // bad device Id
            GS1220_CloseComm();
            if (COMPort.IsOpen)
            {
                COMPort.Close();
            }
        }

        /// <summary>
        /// The cached value is stored before the selection check, so it keeps the new value even
        /// when the driver call is skipped. For example, 250 ms is sent as 0.25 s.
        /// </summary>
        public override void SetIntegrationTime(float ms)
        {
            ScanSettings.IntegrationTime = ms;
            if (GS1220_SetActiveDeviceId(_deviceId) != _deviceId)
                return; // bad device Id
            GS1220_SetExposureTime(ScanSettings.IntegrationTime / 1000.0, 1);
        }
        /// <summary>
        /// The cache is refreshed only when selection succeeds; otherwise the last stored value is
        /// returned. A driver reading of 0.05 s becomes 50 ms.
        /// </summary>
        public override float GetIntegrationTime()
        {
            if (GS1220_SetActiveDeviceId(_deviceId) == _deviceId)
                ScanSettings.IntegrationTime = (float)(GS1220_GetExposureTime() * 1000.0);
            return ScanSettings.IntegrationTime;
        }
        /// <summary>
        /// A new buffer sized LastPixelPlusOne is created on every call. If the camera is not
        /// connected, or the capture returns anything other than 1, an exception is thrown. The
        /// catch logs it and rethrows, so the end timestamp, listener notification and _RawData
        /// update happen only after a successful capture.
        /// </summary>
        public override RadomaDataClass SimpleScan(bool notifyListeners = true, int timeout_ms = -1)
        {
            ScanData = new RadomaDataClass(LastPixelPlusOne);
            if (IsConnected())
            { // device online
              
                try
                {
                    gsErr = GS1220_CaptureFrame();
                    if (gsErr == 1)
                    {
                        Int32 length = 0;
                        ScanData.integrationMs = GetIntegrationTime();
                        // The driver writes directly into the Amplitudes array that was just
                        // allocated. length starts at 0 and receives the count the driver reports.
                        GS1220_GetCaptureFrameData(ScanData.Amplitudes, ref length);
                    }
                    else
                        throw new Exception("GS1220_CaptureFrame() = " + gsErr.ToString());
                }
                catch (Exception ex)
                {
                    Console.WriteLine(ex);
                    Console.WriteLine(".SimpleScan() failed: " + gsErr + ". " + ex.Message);
                    throw;
                }
            }
            else
            {
                // DEVICE not ONLINE
                throw new Exception(GetName() + ".SimpleScan() is not connected");
            }
            
            ScanData.dttmEnd = DateTime.Now;
            if (notifyListeners)
                notifyScanCompleteListeners();
            // _RawData is set to a new RadomaDataClass constructed from ScanData.
            _RawData = new RadomaDataClass(ScanData);
            return ScanData;
        }

        /// <summary>
        /// Only starts the acquisition and ignores the driver's result. The frame is collected
        /// later by MultiUnitFinish.
        /// </summary>
        public override bool MultiUnitStart()
        {
            if (IsConnected())
            {
                GS1220_CaptureFrameStartAcquisition();
                return true;
            }
            return false;
        }
        /// <summary>
        /// Unlike SimpleScan, when the camera is not connected this method does not throw; it
        /// returns the freshly allocated buffer without data. It also sets no end timestamp and
        /// notifies no listeners.
        /// </summary>
        public override RadomaDataClass MultiUnitFinish(int timeout_ms = -1)
        {
            ScanData = new RadomaDataClass(LastPixelPlusOne);
            if (IsConnected())
            {
                GS1220_CaptureFrameGetData();
                Int32 length = 0;
                ScanData.integrationMs = GetIntegrationTime();
                GS1220_GetCaptureFrameData(ScanData.Amplitudes, ref length);

                
            }
            _RawData = new RadomaDataClass(ScanData);
            return ScanData;
        }

        /// <summary>
        /// Selects this camera first, so the clear applies to it rather than to whichever device
        /// was last active.
        /// </summary>
        public void ClearBackground()
        {
            GS1220_SetActiveDeviceId(_deviceId);
            GS1220_SetBackgroundClear();
        }

        /// <summary>
        /// Applies the cached values in order: gain, offset, MPP, electronic shutter mode,
        /// background clear, integration time, shutter, then ND filter. OpenShutter may change the
        /// electronic shutter mode again after the earlier call. The background is cleared only
        /// after the sensor settings have been written.
        /// </summary>
        public override void WriteSettingsToHardware()
        {
            GS1220_SetActiveDeviceId(_deviceId);
            GS1220_SetGain(_SensorGain);
            GS1220_SetOffset(_SensorOffset);
            GS1220_SetMPP(_MPPMode ? 1 : 0);
            GS1220_SetElectronicShutterMode(ESEnabled ? 1 : 0);
            GS1220_SetBackgroundClear();
            SetIntegrationTime(ScanSettings.IntegrationTime);
            OpenShutter(true, ScanSettings.ShutterDelayMs);
            SetNDFilterIn(NDFilterIn);
        }

        /// <summary>
        /// Only gain and offset are read back from the camera. MPP and electronic shutter mode are
        /// written from the cached flags instead of being read, and exposure time is not read at
        /// all.
        /// </summary>
        public override void ReadSettingsFromHardware()
        {
            GS1220_GetSettings();
            _SensorGain = GS1220_GetGain();
            _SensorOffset = GS1220_GetOffset();
            // Not able to get EXPOSURE TIME (fast mode)
            GS1220_SetMPP(_MPPMode ? 1 : 0);
            GS1220_SetElectronicShutterMode(ESEnabled ? 1 : 0);
        }
        /// <summary>
        /// An exact, case-sensitive match against the name snapshot taken at construction.
        /// </summary>
        private bool PortExists(string portname)
        {
            for (int i = 0; i < portnames.Length; i++) {
                if (portname == portnames[i])
                    return true;
            } // for: all SerialPort names
            return false;
        }


        /// <summary>
        /// With the electronic shutter enabled, the sensor's shutter mode follows open while RTS
        /// stays asserted. Otherwise electronic mode is forced on and the RTS line follows open.
        /// The delay applies only when it is positive and the shutter is enabled. The open state is
        /// recorded and listeners are notified even when the shutter is disabled.
        /// </summary>
        public override void OpenShutter(bool open, int delay_ms = 0)
        {
            if (ShutterEnabled)
            {
                if (ESEnabled) {
                    GS1220_SetElectronicShutterMode(open ? 1 : 0);
                    SerialPinUpdate("RTS", true);
                }
                else {
                    GS1220_SetElectronicShutterMode(1);
                    SerialPinUpdate("RTS", open);
                }
                if (0 < delay_ms)
                    Thread.Sleep(delay_ms);
            }
            _bShutterIsOpen = open;
            notifyConfigListeners();
        }
        /// <summary>
        /// Returns the state last recorded by OpenShutter; it does not query the hardware.
        /// </summary>
        public override bool IsShutterOpen()
        {
            return _bShutterIsOpen;
        }
        /// <summary>
        /// The mode is cached before it is sent, and the driver's result is ignored.
        /// </summary>
        public override void SetTriggerMode(int mode)
        {
            _TriggerMode = mode;
            GS1220_SetTriggerMode(mode);
        }
        /// <summary>
        /// The driver writes into _TriggerMode by reference, so the cached field takes whatever
        /// value the driver reports.
        /// </summary>
        public override int GetTriggerMode()
        {
            GS1220_GetTriggerMode(ref _TriggerMode);
            return _TriggerMode;
        }
        public override void SetTriggerPolarity(int polarity)
        {
            _TriggerPolarity = polarity;
            GS1220_SetTriggerPolarity(polarity);
        }
        /// <summary>
        /// The polarity is read into the cached field by reference and then returned.
        /// </summary>
        public override int GetTriggerPolarity()
        {
            GS1220_GetTriggerPolarity(ref _TriggerPolarity);
            return _TriggerPolarity;
        }

        /// <summary>
        /// Uses _deviceId as the shutter/ND port index. Nothing happens unless the driver reports
        /// an ND filter in play. After switching, the method waits NDFDelay milliseconds and then
        /// queries the position, but the result is not used.
        /// </summary>
        public void SetNDState(bool state)
        {
            GS1220_ShutterND_SetActiveDeviceIndex(_deviceId);
            var x = GS1220_ShutterND_GetNDfilterInPlay();
            if (x != 0) {
                GS1220_ShutterND_SetNdFilter(state ? 1 : 0);
                Thread.Sleep(NDFDelay);
                GS1220_ShutterND_GetNDfilterPosition();
            }
        }

        /// <summary>
        /// Shared by all instances, so the driver is initialized once per process rather than once
        /// per camera.
        /// </summary>
        static bool mGS1220 = false;
        /// <summary>
        /// Passing force calls GS1220_Init again even if initialization has already been recorded.
        /// </summary>
        public static void mGS1220_initialize(bool force = false)
        {
            if (force || !mGS1220)
            {
                GS1220_Init();
                mGS1220 = true;
            }
        }
        /// <summary>
        /// Does nothing unless initialization was recorded. The flag is cleared only if
        /// GS1220_Finish returns normally; an exception is logged and the flag stays set.
        /// </summary>
        public static void mGS1220_finish()
        {
            if (mGS1220)
            {
                try
                {
                    GS1220_Finish();
                    mGS1220 = false;
                }
                catch (Exception ex)
                {
                    Console.WriteLine("mGS1220_finish().mGS1220_finish() threw: " + ex.Message);
                }
            }
        }



        /// <summary>
        /// Decodes bytes up to the first zero byte, or the whole array if there is none, as UTF-8
        /// and trims the result. For example, the bytes A, B, 0, C give "AB".
        /// </summary>
        private static string GetString(byte[] bytes)
        {
            int n = 0;
            for (n = 0; n < bytes.Length; n++)
            {
                if (bytes[n] == 0)
                {
                    break;
                }
            }
            return Encoding.UTF8.GetString(bytes, 0, n).Trim();
        }
    }
}
