/*
 * Drives a spectrometer through a native acquisition library that all instances share, and lists
 * the connected units. OpenComm opens the unit and reads its sensor parameters. Those parameters
 * then set the spectrum length and the wavelength polynomial used by GetSpectraSize and
 * UpdateWaveCalWithInternaleSettings. SimpleScan triggers an acquisition and copies the stored raw
 * data into a RadomaDataClass. Settings from an ini file reach the hardware only once the unit is
 * connected.
 */
using System;
using System.Collections.Generic;
using DorteLio;

namespace IxnoTix
{
	public class Radoma1290Class : RadomaClass, RadomaConfigInterface
	{
		public const int ERR_OK = 0;
		public const int ERR_NOK = -1;
		public const int ERR_WNG = -2;

		public const int MAXINTERFACE = 8;      //maximum no. of devices probed when enumerating connected units
		public const int DEFAULT_SPECTRA_SIZE = 1024;
		public const int CHANNEL_ID = 0;
		/// <summary>
		/// Index of the first raw-data element copied into a scan amplitude; SimpleScan also
		/// enlarges its read buffer by this amount.
		/// </summary>
		public static int SPECTRA_OFFSET = 0;

		private static CSDACQ32MP _mysdacq32mp = null;
		/// <summary>
		/// Creates the shared driver object on first use, opens the library on the USB interface
		/// and turns error pop-ups on. A missing native library is logged and rethrown, which
		/// leaves the field null, so the next access tries again.
		/// </summary>
		private static CSDACQ32MP mysdacq32mp
		{
			get
			{
				if (_mysdacq32mp == null)
				{
					try {
						_mysdacq32mp = new CSDACQ32MP();
						_mysdacq32mp.InitLibrary(0, CSDACQ32MP.PD_USB01, 0);
						_mysdacq32mp.ErrorMessages(1);
					}
					catch (System.DllNotFoundException e) {
						Console.WriteLine("Radoma1290Class could not find " + e.ToString());
						throw (e);
					}
				}
				return _mysdacq32mp;
			}
		}
		private int _deviceID = 0x1;   //default device ID
		private int _channelID = 0x0;

		/// <summary>
		/// Device IDs are 1-based, so devID 1 maps to DeviceList[0]. An ID outside the list leaves
		/// devInfo unset and keeps the default GS1290DevInfo.
		/// </summary>
		public Radoma1290Class(int devID = 1, string filename = null)
		{
			_deviceID = devID;
			int id = _deviceID - 1;
			// Reading DeviceList here can start enumeration the first time. During enumeration the
			// list already exists, so the check just fails instead of re-entering the probe.
			if ((0 <= id) && (id < DeviceList.Count)) {
				devInfo = DeviceList [id];

				if (devInfo is GS1290DeviceInfoClass)
					GS1290DevInfo = (GS1290DeviceInfoClass)devInfo;
			}
			_name = "Radoma1290Class[" + _deviceID.ToString () + "]";
			ShutterEnabled = true;      //1290 can control the shutter
			calibration.calWave.Length = DEFAULT_SPECTRA_SIZE;
			ScanSettings.MinimumIntegrationTime = 3f;   //default value at start up

			if (filename != null)
				LoadSettings(filename);
		}

		/// <summary>
		/// Field initialisers run before the constructor body, so this default instance exists
		/// before the constructor may swap in the one from DeviceList.
		/// </summary>
		public GS1290DeviceInfoClass GS1290DevInfo = new GS1290DeviceInfoClass ();

		/// <summary>
		/// Chains to the default constructor, so the object is always device 1 with no settings
		/// file before the ini section is read.
		/// </summary>
		public Radoma1290Class (DorteLio.IniFile ini, string section) : this() {
			sectionname = section;
			ReadIni (ini);
		}

		public Radoma1290Class(DeviceInfoStruct dev) : this(dev.deviceID, "GS1290_" + dev.deviceID + ".ini") {
		}

		public int GetDeviceId()
		{
			return _deviceID;
		}

		public int GetChannelId ()
		{
			return _channelID;
		}

		public RadomaCalibrationClass GetCalibration()
		{
			return calibration;
		}

		/// <summary>
		/// The calibration is refreshed after the base class reads the ini, and settings are pushed
		/// to the hardware only while connected.
		/// </summary>
		public override void ReadIni (IniFile ini)
		{
			base.ReadIni (ini);

			UpdateWaveCalWithInternaleSettings ();
			if (IsConnected ()) {
				WriteSettingsToHardware ();
			}
		}

		public override void OpenComm()
		{
			int retVal;
			CSDACQ32MP.LLErrorCode myerror;
			double it;

			// Any failure here throws with the library's decoded error record, before the device
			// info is touched.
			retVal = mysdacq32mp.OpenOperationElectronicsDeviceEx(0, CSDACQ32MP.PD_USB01, _deviceID, 0, 0);
			if (retVal != ERR_OK) {
				myerror = new CSDACQ32MP.LLErrorCode ();
				mysdacq32mp.GetErrorCode (ref myerror);
				throw (new System.Exception (GetName () + ".OpenComm() failed with err=" + retVal.ToString ()
				+ " " + LLErrorCodeToString (myerror)));
			}
			if (GS1290DevInfo == null) {
				GS1290DevInfo = new GS1290DeviceInfoClass ();
			}

			retVal = mysdacq32mp.InitializeOperationElectronics(0, _deviceID); //0 for standard conn module
			// Step order matters: the sensor parameters read here feed GetSpectraSize and the
			// wavelength coefficients. AllocRawData supplies the channel ID that the mapping,
			// stored-data and free calls use.
			retVal = mysdacq32mp.HWConfig_ParaGetHWConfigurationEx2 (0, ref GS1290DevInfo.hwsettings, _deviceID); //0 is index
			Console.WriteLine ("hwsettings = " + GS1290DevInfo.hwsettings.scSensor);
			retVal = mysdacq32mp.HWConfig_GetSensorParamsEx2 (0, ref GS1290DevInfo.sparams, CSDACQ32MP.CHANNEL_1, _deviceID);
			retVal = mysdacq32mp.AllocRawData (ref _channelID);
			retVal = mysdacq32mp.ParaSetMapping (ref _channelID, CSDACQ32MP.CHANNEL_1, _deviceID);    //SetMapping for ConnModId
			retVal = mysdacq32mp.ParaGetIntegrationTimeLimits (ref GS1290DevInfo.minIT_ms, ref GS1290DevInfo.maxIT_ms, _deviceID); //necessary for checking which 'extended mode' must be used...

			// The current setting is passed in as the starting value, and the stored value read
			// back replaces ScanSettings.IntegrationTime.
			it = ScanSettings.IntegrationTime;
			retVal = mysdacq32mp.GetStoredIntegrationtime (ref _channelID, ref it);
			ScanSettings.IntegrationTime = (float)it;

			// Set before the calibration update so GetSpectraSize uses the sensor length rather
			// than the 1024 default.
			_connected = true;
			UpdateWaveCalWithInternaleSettings ();
			retVal = mysdacq32mp.ParaSetSensorWorkMode (0, CSDACQ32MP.StartNewScanWithCleaning, _deviceID);
			retVal = mysdacq32mp.ParaSetAverageNumber (ref GS1290DevInfo.num_averages, _deviceID);
			retVal = mysdacq32mp.ParaSetDarkCurrentCorrectionMode (ref _channelID, 0);    //No Dark correction

			retVal = mysdacq32mp.IOSetDigOutput2 (0, _deviceID); //allow ext. synch on DIQOUT2 channel (io_digout1...)
																 //Set hardwire synchonization individually for each spectrometer. The output trigger (if enabled) becomes each time active,
																 //when the integration time becomes shorter than actual hardware polling rate. Pin 7 of D connector, travel 4 ms.

			//set ini parameters
			if (_settingsFilename != null)
				WriteSettingsToHardware();


		}

		public override void CloseComm()
		{
			// The flag is cleared first, so GetSpectraSize falls back to 1024 even if the free or
			// close calls throw.
			_connected = false;
			mysdacq32mp.FreeRawData(ref _channelID);
			mysdacq32mp.CloseOperationElectronics(_deviceID);
		}

		public override bool IsConnected()
		{
			return _connected;
		}

		private bool _connected = false;

		/// <summary>
		/// Picks the library call by range and stores the value the hardware accepted. For example,
		/// 1 ms is raised to 3 and sent as a double. 10000 ms goes as an int through
		/// ParaSetIntegrationTime2. 600000 ms is capped to 520000 and sent through
		/// ParaSetIntegrationTime3. Exactly 6500 falls into the int path.
		/// </summary>
		public override void SetIntegrationTime(float ms)
		{
			int retVal = 0;
			double dValue;
			int iValue;

			if (ms < 6500.0) {
				//normal mode using double up to 6500ms
				if(ms < 3) ms= 3; //min value
				dValue = ms;
				retVal = mysdacq32mp.ParaSetIntegrationTime(ref dValue, _deviceID);               //normal mode using double, up to 6.5s
				ms = (float)dValue;
			}
			else if(ms < 65000.0)
			{
				iValue = (int)ms;
				retVal = mysdacq32mp.ParaSetIntegrationTime2(ref iValue, _deviceID);              //extended 1 mode using int, up to 65s
				ms = iValue;
			} else {
				if (520000 < ms) {
					// cap the integration time at "max" value
					ms = 520000;
				}
				iValue = (int)ms;
				retVal = mysdacq32mp.ParaSetIntegrationTime3(ref iValue, _deviceID);              //extended 2 mode using int, up to max int = 520s = 520000ms
				ms = iValue;
			}

			ScanSettings.IntegrationTime = ms;
		}

		public override float GetIntegrationTime()
		{
			return ScanSettings.IntegrationTime;
		}
		
		public override bool IsShutterOpen()
		{
			return _bShutterIsOpen;
		}
		private bool _bShutterIsOpen = false;

		/// <summary>
		/// Does nothing, and leaves the recorded state and delay untouched, unless ShutterEnabled
		/// is true. The state returned by IsShutterOpen is only what was last written, not read
		/// back from the device.
		/// </summary>
		public override void OpenShutter(bool open, int delay = 0)
		{
			if (ShutterEnabled)
			{
				int open_val = (open) ? 1 : 0;
				mysdacq32mp.IOSetDigOutput1(open_val, _deviceID);
				_bShutterIsOpen = open;
				if(0 < delay) System.Threading.Thread.Sleep (delay);
			}
		}

		public override void SetTriggerMode(int mode)
		{
			throw new System.NotImplementedException();
		}

		public override int GetTriggerMode()
		{
			throw new System.NotImplementedException();
		}
		public override void SetTriggerPolarity(int polarity)
		{
			throw new System.NotImplementedException();
		}

		public override int GetTriggerPolarity()
		{
			throw new System.NotImplementedException();
		}

		public override RadomaDataClass SimpleScan(bool notifyListeners = true, int timeout_ms = -1)
		{
			int i;
			int err;
			double[] data;

			_RawData = new RadomaDataClass(GetSpectraSize());

			//returns 0 for success
			lastErr = (uint)mysdacq32mp.GetSpectra (_deviceID);
			if (lastErr != 0) {
				var llerr = new CSDACQ32MP.LLErrorCode ();
				err = mysdacq32mp.GetErrorCode (ref llerr);
				throw (new System.Exception(GetName() + ".SimpleScan() errcode=" + lastErr.ToString() + " " + LLErrorCodeToString(llerr)));
			}

			_RawData.integrationMs = GetIntegrationTime();

			// The buffer is sized from the 1024 default and reallocated only when the live
			// spectrum size differs. With a sensor length of 1044, for example, the size is 1024
			// and the first buffer is kept.
			data = new double[DEFAULT_SPECTRA_SIZE + SPECTRA_OFFSET];
			if (data.Length != GetSpectraSize () + SPECTRA_OFFSET)
				data = new double[GetSpectraSize () + SPECTRA_OFFSET];
			mysdacq32mp.GetStoredRawData (ref _channelID, data);
			// Element i of the amplitudes takes raw element i + SPECTRA_OFFSET. The copy stops
			// early if that index passes the buffer end.
			for (i = 0; i < _RawData.Amplitudes.Length; i++) {
				int j = i + SPECTRA_OFFSET;
				if (data.Length <= j)
					break;
				_RawData.Amplitudes [i] = (float)data [j];
			}
			_RawData.dttmEnd = System.DateTime.Now;

			// ScanData is a new RadomaDataClass built from _RawData, and it is what listeners see
			// and the caller gets.
			ScanData = new RadomaDataClass(_RawData);

			if (notifyListeners) notifyScanCompleteListeners();

			return ScanData;
		}

        public override bool MultiUnitStart()
        {
            throw new NotImplementedException("Radoma1290Class.MultiUnitStart() has not been implemented.");
        }

        public override RadomaDataClass MultiUnitFinish(int timeout_ms = -1)
        {
            throw new NotImplementedException("Radoma1290Class.MultiUnitFinish() has not been implemented.");
        }

        /// <summary>
        /// When bAlwaysUseMyWaveCal is set, a null settings argument becomes ScanSettings. The
        /// wavelength calibration is reloaded from the sensor coefficients before the base scan
        /// runs.
        /// </summary>
        public override RadomaDataClass CompleteScan(RadomaScanSettingsClass settings)
		{
			if (bAlwaysUseMyWaveCal)
			{
				if (settings == null) settings = ScanSettings;
				UpdateWaveCalWithInternaleSettings();
			}

			return base.CompleteScan(settings);
		}
		public bool bAlwaysUseMyWaveCal = true;

		public override string CreateSettingsFilename()
		{
			return "GS1290_" + _deviceID.ToString() + ".ini";
		}

		public override int GetSpectraSize()
		{
			int retVal = DEFAULT_SPECTRA_SIZE;
			// Returns 1024 when disconnected. Otherwise it returns the sensor length minus 20, so
			// 1044 gives 1024.
			if (IsConnected() && GS1290DevInfo != null)
			{
				retVal = GS1290DevInfo.sparams.scfConfig.sSensorLength - 20;
			}
			return retVal;
		}

		public override void ReadSettingsFromHardware()
		{
			throw new NotImplementedException ("dont't use" + GetType ().Name
				+ "ReadSettingsFromHardware(), initial setting are in DeviceList");
		}

		/// <summary>
		/// Causes the Radoma class to send the current Integration Time setting 
		/// and other settings to the hardware - settings which came from an ini-file. 
		/// Make sure that GetSetting().IntegrationTime has correct value at time when calling!	
		/// </summary>
		public override void WriteSettingsToHardware()
		{
			SetIntegrationTime(ScanSettings.IntegrationTime);
			OpenShutter(true, ScanSettings.ShutterDelayMs);
		}

		public void UpdateWaveCalWithInternaleSettings()
		{
			// Copies polynomial coefficients dC0 to dC4 into sWPC[0] to sWPC[4], then calls
			// UnWrapPolyCoeff on them.
			calibration.calWave.Length = GetSpectraSize();
			if (GS1290DevInfo != null) {
				calibration.calWave.sWPC [0] = GS1290DevInfo.sparams.scoCoeffs.dC0;
				calibration.calWave.sWPC [1] = GS1290DevInfo.sparams.scoCoeffs.dC1;
				calibration.calWave.sWPC [2] = GS1290DevInfo.sparams.scoCoeffs.dC2;
				calibration.calWave.sWPC [3] = GS1290DevInfo.sparams.scoCoeffs.dC3;
				calibration.calWave.sWPC [4] = GS1290DevInfo.sparams.scoCoeffs.dC4;
				calibration.calWave.UnWrapPolyCoeff();
			}
		}
		public static List<DeviceInfoStruct> GetConnectedDeviceInfo()
		{
			// This first access to the driver can throw DllNotFoundException, which escapes
			// because it is outside the try block.
			mysdacq32mp.ErrorMessages(0);   //turn off error messages with 'Pop-ups'
			// Assigned before probing, so the constructor's DeviceList read sees this list and
			// does not start a nested enumeration.
			_devList = new List<DeviceInfoStruct>();

			// Probes IDs 1 to MAXINTERFACE by opening and closing each one, and stops at the first
			// failure. With units 1 and 2 present, the probe of 3 throws and two entries are
			// returned. A gap in the IDs hides every later unit.
			for (int i = 0; i < MAXINTERFACE; i++)
			{
				// Start at device 1, and count upward until an error occurrs.
				try {
					var dev = new GS1290DeviceInfoClass();
					var d = new Radoma1290Class(i+1);
					d.OpenComm();
					d.CloseComm();
					dev.deviceID = d._deviceID;
					dev.channelId = d._channelID;
					dev.serialNum = "GS1290_" + d._deviceID;
					_devList.Add(dev);
				}
				catch(Exception ex) {
					Console.WriteLine (ex);
					break;
				}
			}
			return _devList;
		}

		/// <summary>
		/// Produces text such as "error{level:…, code:…, fn:…, info:…, interface:…}" from the
		/// library's error record.
		/// </summary>
		public static string LLErrorCodeToString(CSDACQ32MP.LLErrorCode error)
		{
			string s = "error{";
			s = s + "level:" + error.l_errorlevel.ToString();
			s = s + ", code:" + error.l_errorcode.ToString();
			s = s + ", fn:" + error.str_func_name;
			s = s + ", info:" + error.l_errorinfo.ToString();
			s = s + ", interface:" + error.l_interfacenumber.ToString();
			s = s + "}";
			return s;
		}

		/// <summary>
		/// Enumerates the hardware lazily on first read. Later reads return the cached list until
		/// GetConnectedDeviceInfo is called again and replaces it.
		/// </summary>
		public static List<DeviceInfoStruct> DeviceList {
			get {
				if (_devList == null)
					_devList = GetConnectedDeviceInfo ();
				return _devList;
			}
		}
		private static List<DeviceInfoStruct> _devList = null;
	}
}
