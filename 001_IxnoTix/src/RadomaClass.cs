/*
 * Abstract base for a spectrometer driver: subclasses supply the hardware primitives
 * (communication, shutter, integration time, triggering, scans), while this class keeps scan
 * settings, calibration, a bad-pixel table and listener lists, and builds higher-level operations
 * from those primitives. Settings flow from an ini file through ReadIni into ScanSettings and
 * calibration, and back out through WriteIni. CompleteScan runs one full measurement by calling
 * the primitives in a fixed order and leaves the result in ScanData. GetRadomaFromIni chooses the
 * concrete subclass from the "Type" key that WriteIni writes.
 */
using System;
using System.Collections.Generic;
using System.Text;
using DorteLio;
using TeldeRo;

namespace IxnoTix
{
    public abstract class RadomaClass
    {
        public const string DEFAULTSECTIONNAME = "Radoma";
        public uint lastErr = 0;
        public List<RadomaConfigListenerInterface> ConfigListeners = new List<RadomaConfigListenerInterface>();
        public List<RadomaScanListenerInterface> ScanCompleteListeners = new List<RadomaScanListenerInterface>();
        /// <summary>
        /// Re-entrancy guard for notifyScanCompleteListeners; it is true only while listeners are
        /// being called.
        /// </summary>
        public bool _notifying=false;

        protected RadomaDataClass _RawData = null;      // the data
        public RadomaDataClass RawData { get { return _RawData; } }
        /// <summary>
        /// Background scan taken with the shutter closed in CompleteScan. It persists between
        /// calls, so a later scan can subtract it without collecting a new one.
        /// </summary>
        public RadomaDataClass BackData = null;
        /// <summary>
        /// Latest scan as stored by the subclass; CompleteScan edits this object in place and may
        /// replace it with a band-limited slice.
        /// </summary>
        protected RadomaDataClass ScanData = null;      // data after being returned to the called
        public virtual RadomaDataClass GetScanData() { return ScanData; }
        public virtual void SetScanData(RadomaDataClass data) { ScanData = data; }
        public DeviceInfoStruct devInfo = null;         // information about what device we are connected to or not
        public RadomaScanSettingsClass ScanSettings = new RadomaScanSettingsClass();

        protected string _name = "RadomaClass";
        public virtual string GetName() { return _name; }

        public int MAXDEFECTIVEPIXELS = 20;
        /// <summary>
        /// Fixed-size table of bad pixel indexes, with -1 marking an unused slot.
        /// </summary>
        public int[] BadPixelLocation = null;
        public bool ShutterEnabled = false;
        public virtual bool IsShutterEnabled() { return ShutterEnabled; }

        public RadomaCalibrationClass calibration = new RadomaCalibrationClass();

        protected string _settingsFilename = null;
        public string SettingsFilename { get { return _settingsFilename; } }

        protected RadomaClass()
        {
            // Static value, so constructing any instance sets it for every RadomaIniFile user.
            RadomaIniFile.SectionName4CfgFile = DEFAULTSECTIONNAME;
            BadPixelLocation = new int[MAXDEFECTIVEPIXELS];
            for (int i = 0; i < BadPixelLocation.Length; i++)
                BadPixelLocation[i] = -1;
        }

        /// <summary>
        /// Tries the given name first, then, if the name contains a dot past position 0, the same
        /// name with ".cfg" and then ".txt"; for example a missing "unit.ini" leads to "unit.cfg",
        /// then "unit.txt". If none exists, nothing is read and SettingsFilename stays null, so
        /// SaveSettings() falls back to CreateSettingsFilename.
        /// </summary>
        public void LoadSettings( string filename ) {
            _settingsFilename = null;
            if (filename != null && 0 < filename.Length)
            {
                if (System.IO.File.Exists(filename))
                {
                    ReadIni(new RadomaIniFile(filename, ";"));
                }
                else if (0 < filename.IndexOf("."))
                {
                    filename = System.IO.Path.ChangeExtension(filename, ".cfg");
                    if (System.IO.File.Exists(filename))
                    {
                        ReadIni(new RadomaIniFile(filename, ";"));
                    }
                    else
                    {
                        filename = System.IO.Path.ChangeExtension(filename, ".txt");
                        if (System.IO.File.Exists(filename))
                            ReadIni(new RadomaIniFile(filename, ";"));
                    }
                }
            }
        }
        public string sectionname = DEFAULTSECTIONNAME;
        public virtual void ReadIni(IniFile ini) {
            if (ini != null)
            {
                _settingsFilename = ini.GetFilename();
            }
            List<string> itemList = ini.GetList(sectionname, "defectivePixelList");
            // a listed set replaces the previous one whole; without the key it stays
            for (int i = 0; 0 < itemList.Count && i < BadPixelLocation.Length; i++)
                BadPixelLocation[i] = -1;
            // Parsing stops at the first entry int.Parse rejects: entries before it are kept and
            // the remaining slots stay -1. Entries past MAXDEFECTIVEPIXELS are dropped.
            for (int i = 0; i < itemList.Count; i++)
            {
                if (i >= MAXDEFECTIVEPIXELS)
                    break;
                try { 
                    BadPixelLocation[i] = int.Parse(itemList[i]);
                }
                catch(Exception ex)
                {
                    Console.WriteLine("unable to parse(" + ini.GetValue(sectionname, "defectivePixelList") + ") at ndx=" + i.ToString() + ". ex:" + ex.Message);
                    break;
                }
            }
            // Both use the same section; calibration.ReadIni also loads calibration files, so it
            // can throw.
            ScanSettings.ReadIni(ini, sectionname);
            calibration.ReadIni(ini, sectionname);
        }

        public void SaveSettings()
        {
            // Writes back to the file last loaded or saved, or otherwise to the name the subclass
            // builds.
            if (_settingsFilename != null)
                SaveSettings(_settingsFilename);
            else
                SaveSettings(CreateSettingsFilename());
        }
        public abstract string CreateSettingsFilename();
        public void SaveSettings(string filename) {
            // Recorded before writing so that a later SaveSettings() without arguments targets the
            // same file.
            _settingsFilename = filename;
            RadomaIniFile ini = new RadomaIniFile();
            WriteIni(ini);
            ini.WriteFile(filename);
        }
        public virtual void WriteIni(IniFile ini) {
            // The runtime class name stored here is what GetRadomaFromIni matches on when
            // rebuilding an instance.
            ini.Put(sectionname, "Type", GetType().Name);
            string def_loc_str = "";
            // All slots are written, unused ones included, for example "12, 340, -1, -1, ...";
            // ReadIni reads the -1 entries back as unused slots.
            for (int i = 0; i < BadPixelLocation.Length; i++)
            {
                if (0 < def_loc_str.Length)
                    def_loc_str += ", ";
                def_loc_str += BadPixelLocation[i].ToString();
            }
            ini.Put(sectionname, "defectivePixelList", def_loc_str);
            ScanSettings.WriteIni(ini, sectionname);
            calibration.WriteIni(ini, sectionname);
        }
        public virtual string GetUnits()
        {
            // Reports the amplitude calibration's units when one is loaded, otherwise "pixels".
            string ret = "pixels";
            if (calibration != null) {
                if (calibration.calAmplitude != null)
                {
                    ret = calibration.calAmplitude.Units;
                }
            }
            return ret;
        }
        /// <summary>
        /// Adjusts integration time until the peak count lies in [MinimumCount, MaximumCount),
        /// scanning after each change. The loop checks and adjusts up to 5 times, and the scan
        /// after the fifth adjustment is not checked. The result is whatever
        /// ScanSettings.IntegrationTime holds afterwards.
        /// </summary>
        public float RunAutoIntegrationTime(RadomaScanSettingsClass settings=null, bool notifyListeners=true) {
            try
            {
                if (settings != null)
                    ScanSettings = settings;
                OpenShutter(true, ScanSettings.ShutterDelayMs);
                float new_it = ScanSettings.IntegrationTime;
                // Clamps the starting time into [MinimumIntegrationTime, MaximumIntegrationTime]
                // before the first scan.
                new_it = new_it < ScanSettings.MinimumIntegrationTime ? ScanSettings.MinimumIntegrationTime : new_it;
                new_it = ScanSettings.MaximumIntegrationTime < new_it ? ScanSettings.MaximumIntegrationTime : new_it;
                SetIntegrationTime(new_it);
                // Continues from the value held in ScanSettings after SetIntegrationTime, not from
                // the local clamped value.
                new_it = ScanSettings.IntegrationTime;
                SimpleScan(notifyListeners);
                System.Threading.Thread.Yield();
                RadomaDataClass data = GetScanData();
                for (int t = 0; t < 5; t++)
                {
                    Console.WriteLine("RunAutoIntegrationTime() try " + new_it.ToString("0.0000") + "ms ... " + data.stats().max.ToString("0") + " counts");
                    if (data.stats().max < ScanSettings.MinimumCount)
                    {
                        // Rescales so the peak lands at 90% of MaximumCount. Example: 20 ms giving
                        // a peak of 10000 with MaximumCount 50000 gives 20*0.9*50000/10000 = 90
                        // ms. A peak of 0 gives infinity, which the maximum-time clamp below
                        // catches.
                        new_it = new_it * 0.9f * ScanSettings.MaximumCount / data.stats().max;
                    }
                    else if (ScanSettings.MaximumCount <= data.stats().max)
                    {
                        // A peak of 65535 or more is treated as saturated, so the counts cannot be
                        // trusted for scaling; the time is cut to a quarter instead.
                        if (data.stats().max < 65535)
                            new_it = new_it * 0.9f * ScanSettings.MaximumCount / data.stats().max;
                        else
                            new_it = new_it * 0.25f;
                    }
                    else
                        break;
                    // Hitting either limit sets that limit and stops without a confirming scan.
                    if (new_it < ScanSettings.MinimumIntegrationTime)
                    {
                        SetIntegrationTime(ScanSettings.MinimumIntegrationTime);
                        break;
                    }
                    if (ScanSettings.MaximumIntegrationTime < new_it)
                    {
                        SetIntegrationTime(ScanSettings.MaximumIntegrationTime);
                        break;
                    }
                    SetIntegrationTime(new_it);
                    SimpleScan(notifyListeners);
                    System.Threading.Thread.Yield();
                    data = GetScanData();
                }
            }
            catch (Exception ex)
            {
                // Only the message of the inner exception is kept.
                throw new Exception("RunAutoIntegrationTime() error:" + ex.Message);
            }
            Console.WriteLine("RunAutoIntegrationTime() use " + ScanSettings.IntegrationTime.ToString("0.000") + "ms");
            return ScanSettings.IntegrationTime;
        }

        /// <summary>
        /// Runs one measurement in a fixed order: optional auto integration time, optional
        /// background with the shutter closed, the light scan with the shutter open, then
        /// background subtraction and calibration. The settings object passed in replaces
        /// ScanSettings for later calls too. Listeners are notified once, only when every step
        /// succeeded, and the inner scans run with notification off.
        /// </summary>
        public virtual RadomaDataClass CompleteScan(RadomaScanSettingsClass settings)
        {
            try { 
                if (settings != null)
                    ScanSettings = settings;
                if (ScanSettings.RunAutoIT)
                    RunAutoIntegrationTime(ScanSettings, false);
                else
                    SetIntegrationTime(ScanSettings.IntegrationTime);
                if (ScanSettings.CollectBackground)
                {
                    OpenShutter(false, ScanSettings.ShutterDelayMs);
                    SimpleScan(false);
                    // Kept as a separate copy, so BackData stays independent of whatever object
                    // ScanData refers to after the next scan.
                    BackData = new RadomaDataClass(ScanData);
                }
                OpenShutter(true, ScanSettings.ShutterDelayMs);
                SimpleScan(false);
                // With CollectBackground off, a background kept from an earlier call is still
                // subtracted.
                if (ScanSettings.SubtractBackground && BackData != null)
                {
                    ScanData.Subtract(BackData);
                }
                // CAL_AMP implies the wavelength calibration too, and the band limit applies only
                // when some calibration ran. The wavelength step throws if the calibration length
                // differs from the scan length.
                if( ScanSettings.ApplyCalibration == CalibrationEnum.CAL_AMP || ScanSettings.ApplyCalibration== CalibrationEnum.CAL_WAVE)
                {
                    ScanData.ApplyWavelengthCalibration(calibration.calWave);
                    if (ScanSettings.ApplyCalibration == CalibrationEnum.CAL_AMP)
                    {
                        ScanData.ApplyAmplitudeCalibration(calibration.calAmplitude);
                    }
                    if (ScanSettings.ApplySpectralBandLimit)
                    {
                        // SliceWL returns the same object when the band selects fewer than two
                        // points, so ScanData may stay unsliced.
                        ScanData = ScanData.SliceWL(ScanSettings.SpectralBandLimitStart, ScanSettings.SpectralBandLimitEnd);
                    }
                }
            }
            catch (Exception ex)
            {
                throw new Exception("CompleteScan() error: " + ex.Message);

            }
            // Outside the try block, so it runs only after a scan completed without an exception.
            notifyScanCompleteListeners();
            return ScanData;
        }

        public static string GetVersion()
        {
            // Build is read as days and Revision as two-second units from a fixed base date, which
            // gives the build date shown after the major.minor version.
            Version ver = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
            string version = ver.Major.ToString() + "." + ver.Minor.ToString();
            DateTime buildDateTime = (new DateTime(2000, 1, 1)).AddDays(ver.Build).AddSeconds(ver.Revision * 2);
            string result = " v" + version + " (" + buildDateTime.Year.ToString() + "-" + buildDateTime.Month.ToString().PadLeft(2, '0') + "-" + buildDateTime.Day.ToString().PadLeft(2, '0') + ")";
            return result;
        }
        /// <summary>
        /// An unrecognised or missing Type falls back to Radoma1220Class. The new instance then
        /// reads the whole ini using its own default section name, not the sectionname argument.
        /// </summary>
        public static RadomaClass GetRadomaFromIni(IniFile ini, string sectionname = DEFAULTSECTIONNAME)
        {
            RadomaClass rad = null;
            string type = ini.GetString(sectionname, "Type");
            if (type == "Radoma1290Class")
                rad = new Radoma1290Class(1 );
            else if (type == "Legacy1290Class")
                rad = new Legacy1290Class(0);
            else
                rad = new Radoma1220Class(0);
            rad.ReadIni(ini);
            return rad;
        }
        public void AddConfigListener(RadomaConfigListenerInterface listener)
        {
            ConfigListeners.Add(listener);
        }
        public void notifyConfigListeners()
        {
            foreach (RadomaConfigListenerInterface listener in ConfigListeners)
            {
                listener.ConfigChanged();
            }
        }
        /// <summary>
        /// The _notifying flag makes a notification triggered from inside a listener return at once
        /// instead of nesting. Config listeners are notified after the scan listeners.
        /// </summary>
        public void notifyScanCompleteListeners()
        {
            if (_notifying)
                return;
            _notifying = true;
            foreach (RadomaScanListenerInterface listener in ScanCompleteListeners)
            {
                listener.ScanComplete();
            }
            notifyConfigListeners();
            _notifying = false;
        }

        public static bool printDebugInfo = false;
        /// <summary>
        /// Manual hardware exercise: it opens the selected device, takes 20 scans at 20 ms, prints
        /// quarter-point samples and the peak of each scan, and writes each scan to data.csv,
        /// overwriting the previous one.
        /// </summary>
        public static void ConsoleTest(bool use1220)
        {
            float it = 20.0f;
            RadomaClass rad = null;
            if(use1220)
                rad = new Radoma1220Class(0);
            else
                rad = new Radoma1290Class(1);
            rad.OpenComm();
            rad.ShutterEnabled = true;
            Console.WriteLine("radoma.GetIntegrationTime()=" + rad.GetIntegrationTime().ToString("0.00"));
            rad.OpenShutter(true, 100);
            Console.WriteLine("IntegrationTime=" + rad.ScanSettings.IntegrationTime);
            for (int i = 0; i < 20; i++)
            {
                Console.Write("---------- loop #"+ i);
                rad.SetIntegrationTime(it);
                DateTime st = DateTime.Now;
                rad.SimpleScan(true);
                DateTime ed = DateTime.Now;
                // A DateTime tick is 100 ns, so dividing by 10000 gives milliseconds.
                double ms = (ed.Ticks - st.Ticks)/10000.0;
                RadomaDataClass data = rad.GetScanData();
                for (int t = 0; t < data.Amplitudes.Length; t += data.Amplitudes.Length / 4)
                    Console.Write(" " + t + ":" + data.Amplitudes[t].ToString("0.0"));
                int maxndx = 0;
                float maxval = data.Amplitudes[0];
                for (int t = 1; t < data.Amplitudes.Length; t++)
                {
                    if (maxval < data.Amplitudes[t])
                    {
                        maxval = data.Amplitudes[t];
                        maxndx = t;
                    }
                }
                System.Console.WriteLine(", max: [" + maxndx + "]= " + maxval.ToString("0.0"));
                SpectralFileClass spf = new SpectralFileClass(data);
                spf.WriteFile("data.csv");
            }

            rad.CloseComm();
        }
        /// <summary>
        /// Hardware primitives every subclass supplies; CompleteScan and RunAutoIntegrationTime
        /// rely on SimpleScan leaving its result where GetScanData returns it.
        /// </summary>
        public abstract int GetSpectraSize();
        public abstract void OpenComm();
        public abstract void CloseComm();
        public abstract bool IsConnected();
        public abstract void OpenShutter(bool open, int delay_ms=0);
        public abstract bool IsShutterOpen();

        public abstract void SetIntegrationTime(float ms);
        public abstract float GetIntegrationTime();
        public abstract void SetTriggerMode(int mode);
        public abstract int GetTriggerMode();
        public abstract void SetTriggerPolarity(int polarity);
        public abstract int GetTriggerPolarity();

        public abstract RadomaDataClass SimpleScan(bool notifyListeners=true, int timeout_ms = -1);
        public abstract bool MultiUnitStart();
        public abstract RadomaDataClass MultiUnitFinish(int timeout_ms = -1);
        public abstract void ReadSettingsFromHardware();
        public abstract void WriteSettingsToHardware();
    }
}
