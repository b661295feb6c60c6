/*
 * Holds the scan parameters for a spectrometer run and moves them between three forms: an INI
 * section, an XML element, and a text file of "value;key" lines. ReadIni and UpdateFromXml pass
 * each field's current value as the default for its key, so calling them after the constructor or
 * after another load layers the new values over the existing ones. WriteIni and ScanSettingsToXml
 * write the same keys the readers expect, with the shutter delay under "ShutterDelay" and the
 * calibration enum stored by name. ReadLightTouchSettings overrides only five fields, and Filename
 * is not stored in any of the three forms.
 */
using DorteLio;
using System;
using System.IO;
using System.Text;
using System.Xml.Linq;

namespace IxnoTix
{
    /// <summary>
    /// Stored by name in INI and XML; CalibrationModeFromString maps a name back to a value.
    /// </summary>
    public enum CalibrationEnum { NONE, CAL_WAVE, CAL_AMP}

    public class RadomaScanSettingsClass
    {
        /// <summary>
        /// Initial value of Filename, which both ToString and GetFilename return.
        /// </summary>
        public const string DEFAULTFILENAME = "LansaNorClass.ini";

        /// <summary>
        /// Default section used by ReadIni and WriteIni when no section is passed.
        /// </summary>
        public const string SECTIONNAME = "ScanSettings";
        // -----------------------------
        public string Filename = DEFAULTFILENAME;
        public bool RunAutoIT = false;
        /// <summary>
        /// Starts at 65535, the largest ushort; ReadLightTouchSettings can replace it with its
        /// target-counts entry.
        /// </summary>
        public int MaximumCount = ushort.MaxValue;
        public int MinimumCount = 40000;
        /// <summary>
        /// The class stores the minimum and maximum integration times but does not clamp
        /// IntegrationTime to them.
        /// </summary>
        public float IntegrationTime = 5.0F;
        public float MinimumIntegrationTime = 0.1F;
        public float MaximumIntegrationTime = 1000F;
        public bool CollectBackground = false;
        public bool SubtractBackground = false;
        /// <summary>
        /// Persisted under the key "ShutterDelay" rather than the field name.
        /// </summary>
        public int ShutterDelayMs = 0;
        public CalibrationEnum ApplyCalibration = CalibrationEnum.NONE;

        public bool ApplySpectralBandLimit = false;
        /// <summary>
        /// Both band limits start at -1 and are read and written exactly as given;
        /// ApplySpectralBandLimit is a separate switch.
        /// </summary>
        public float SpectralBandLimitStart = -1.0F; // wavelength nm
        public float SpectralBandLimitEnd = -1.0F;

        //---------------------------------------------------
        public RadomaScanSettingsClass()
        {
        }

        //---------------------------------------------------
        public override string ToString()
        {
            return Filename;
        }

        //---------------------------------------------------
        public virtual String GetFilename()
        {
            return Filename;
        }

        //---------------------------------------------------
        public virtual string GetFileStatus()
        {
            return GetFileStatus(Filename);
        }
        /// <summary>
        /// Returns "(not found)" when the file is missing; otherwise it returns the last write time
        /// in the "G" format of the current culture.
        /// </summary>
        public static string GetFileStatus(string filename)
        {
            if (!File.Exists(filename))
                return "(not found)";
            DateTime dttm = File.GetLastWriteTime(filename);
            return "last write: " + dttm.ToString("G");
        }

        //---------------------------------------------------
        public virtual void ReadIni(IniFile ini, string section = SECTIONNAME)
        {
            RunAutoIT = ini.GetBoolean(section, "RunAutoIT", RunAutoIT);
            MaximumCount = ini.GetInteger(section, "MaximumCount", MaximumCount);
            MinimumCount = ini.GetInteger(section, "MinimumCount", MinimumCount);
            // The INI value is read as a double and narrowed to float, as are the other float
            // fields below.
            IntegrationTime = (float)ini.GetDouble(section, "IntegrationTime", IntegrationTime);
            MinimumIntegrationTime = (float)ini.GetDouble(section, "MinimumIntegrationTime", MinimumIntegrationTime);
            MaximumIntegrationTime = (float)ini.GetDouble(section, "MaximumIntegrationTime", MaximumIntegrationTime);
            CollectBackground = ini.GetBoolean(section, "CollectBackground", CollectBackground);
            SubtractBackground = ini.GetBoolean(section, "SubtractBackground", SubtractBackground);
            ShutterDelayMs = ini.GetInteger(section, "ShutterDelay", ShutterDelayMs);
            // The current calibration name serves as the default string. Unrecognised text in the
            // INI yields NONE rather than keeping the current mode.
            string mode = ini.GetString(section, "CalibrationMode", ApplyCalibration.ToString());
            ApplyCalibration = CalibrationModeFromString(mode);
            ApplySpectralBandLimit = ini.GetBoolean(section, "ApplySpectralBandLimit", ApplySpectralBandLimit);
            SpectralBandLimitStart = (float)ini.GetDouble(section, "SpectralBandLimitStart", SpectralBandLimitStart);
            SpectralBandLimitEnd = (float)ini.GetDouble(section, "SpectralBandLimitEnd", SpectralBandLimitEnd);

            
        }
        /// <summary>
        /// Every value is written with ToString, so bools appear as "True"/"False" and floats use
        /// the current culture's number format.
        /// </summary>
        public virtual void WriteIni(IniFile ini, string section = SECTIONNAME)
        {
            ini.Put(section, "RunAutoIT", this.RunAutoIT.ToString());
            ini.Put(section, "MaximumCount", this.MaximumCount.ToString());
            ini.Put(section, "MinimumCount", this.MinimumCount.ToString());
            ini.Put(section, "IntegrationTime", this.IntegrationTime.ToString());
            ini.Put(section, "MinimumIntegrationTime", this.MinimumIntegrationTime.ToString());
            ini.Put(section, "MaximumIntegrationTime", this.MaximumIntegrationTime.ToString());
            ini.Put(section, "CollectBackground", this.CollectBackground.ToString());
            ini.Put(section, "SubtractBackground", this.SubtractBackground.ToString());
            ini.Put(section, "ShutterDelay", this.ShutterDelayMs.ToString());
            ini.Put(section, "CalibrationMode", this.ApplyCalibration.ToString());
            ini.Put(section, "ApplySpectralBandLimit", this.ApplySpectralBandLimit.ToString());
            ini.Put(section, "SpectralBandLimitStart", this.SpectralBandLimitStart.ToString());
            ini.Put(section, "SpectralBandLimitEnd", this.SpectralBandLimitEnd.ToString());


        }

        //---------------------------------------------------
        public static CalibrationEnum CalibrationModeFromString(string value)
        {
            // String == is an exact, case-sensitive comparison: "CAL_AMP" gives CAL_AMP, but
            // "cal_amp" or null falls through to NONE.
            if(value == CalibrationEnum.CAL_AMP.ToString())
                return CalibrationEnum.CAL_AMP;
            if(value == CalibrationEnum.CAL_WAVE.ToString())
                return CalibrationEnum.CAL_WAVE;
            return CalibrationEnum.NONE;
        }

        //---------------------------------------------------
        public void ReadLightTouchSettings()
        {
            // A relative name, so the file is looked up in the process's current working
            // directory; if it is absent nothing changes.
            string filename = "WELBETIX_Settings.txt";
            if (File.Exists(filename))
            {
                using (StreamReader file = new StreamReader(filename))
                {
                    string line;
                    // Each useful line has the value before the first semicolon and the key after
                    // it.
                    while ((line = file.ReadLine()) != null)
                    {
                        line = line.Trim();
                        if (line.Length == 0)
                            continue;
                        // Lines starting with ";" are comments and are skipped like blank lines.
                        if (line.StartsWith(";"))
                            continue;

                        // WELBETIX 700;WELBETIX Shutter Delay (ms)
                        if (!line.Contains(";"))
                            continue;
                        try
                        {
                            string[] split = line.Split(';');

                            // Text after a second semicolon is ignored, since only the first two
                            // pieces are read.
                            if (1 < split.Length)
                            {
                                string key = split[1];
                                string value = split[0];

                                // Keys are matched by substring in this order, and the first
                                // matching branch wins; a line that matches none of them is
                                // ignored.
                                if (key.Contains("WELBETIX Shutter Delay"))
                                    ShutterDelayMs = int.Parse(value);

                                else if (key.Contains("WELBETIX Apply Spectral Band Limit"))
                                    ApplySpectralBandLimit = (value != "0");

                                else if (key.Contains("WELBETIX Spectral Band Limit Start Wavelength"))
                                    SpectralBandLimitStart = float.Parse(value);

                                else if (key.Contains("WELBETIX Spectral Band Limit End Wavelength"))
                                    SpectralBandLimitEnd = float.Parse(value);

                                else if (key.Contains("WELBETIX Auto ET - Target Counts"))
                                    MaximumCount = int.Parse(value);

                            }
                        }

                        catch (Exception e)
                        {
                            // A line that fails to parse is reported on the console and skipped.
                            // Fields set by earlier lines keep their values, and reading
                            // continues.
                            Console.WriteLine("ReadLightTouchSettings(" + filename + ") line=" + line);
                            Console.WriteLine("threw " + e.Message);
                        }
                    }
                }
            }
        }

        //-------------------------------------------------------------------
        public XElement ScanSettingsToXml()
        {
            // SetElementValue creates or replaces a child with the given name, and each value is
            // written as text through ToString.
            XElement e = new XElement(XMLELEMENTNAME);
            e.SetElementValue("RunAutoIT", RunAutoIT.ToString());
            e.SetElementValue("MaximumCount", MaximumCount.ToString());
            e.SetElementValue("MinimumCount", MinimumCount.ToString());
            e.SetElementValue("IntegrationTime", IntegrationTime.ToString());
            e.SetElementValue("MinimumIntegrationTime", MinimumIntegrationTime.ToString());
            e.SetElementValue("MaximumIntegrationTime", MaximumIntegrationTime.ToString());
            e.SetElementValue("MinimumIntegrationTime", MinimumIntegrationTime.ToString());
            e.SetElementValue("CollectBackground", CollectBackground.ToString());
            e.SetElementValue("SubtractBackground", SubtractBackground.ToString());
            e.SetElementValue("ShutterDelay", ShutterDelayMs.ToString());
            e.SetElementValue("CalibrationMode", ApplyCalibration.ToString());
            e.SetElementValue("ApplySpectralBandLimit", ApplySpectralBandLimit.ToString());
            e.SetElementValue("SpectralBandLimitStart", SpectralBandLimitStart.ToString());
            e.SetElementValue("SpectralBandLimitEnd", SpectralBandLimitEnd.ToString());

            return e;
        }

        //---------------------------------------------------------------------
        public void UpdateFromXml(XElement xml)
        {
            // A null element leaves every field unchanged.
            if (xml == null)
                return;
            // Wrapping the element gives the typed getters, so a missing or unparsable child keeps
            // the field's current value.
            MessageClass msg = new MessageClass(xml);

            RunAutoIT = msg.GetElementBool("RunAutoIT", RunAutoIT);
            MaximumCount = msg.GetElementInteger("MaximumCount", MaximumCount);
            MinimumCount = msg.GetElementInteger("MinimumCount", MinimumCount);
            IntegrationTime = msg.GetElementFloat("IntegrationTime", IntegrationTime);
            MinimumIntegrationTime = msg.GetElementFloat("MinimumIntegrationTime", MinimumIntegrationTime);
            MaximumIntegrationTime = msg.GetElementFloat("MaximumIntegrationTime", MaximumIntegrationTime);
            CollectBackground = msg.GetElementBool("CollectBackground", CollectBackground);
            SubtractBackground = msg.GetElementBool("SubtractBackground", SubtractBackground);
            ShutterDelayMs = msg.GetElementInteger("ShutterDelay", ShutterDelayMs);
            // If the CalibrationMode child is absent, the current name converts back to the same
            // mode. A present but unrecognised name yields NONE.
            ApplyCalibration = CalibrationModeFromString(msg.GetElementValue("CalibrationMode") ?? ApplyCalibration.ToString());
            ApplySpectralBandLimit = msg.GetElementBool("ApplySpectralBandLimit", ApplySpectralBandLimit);
            SpectralBandLimitStart = msg.GetElementFloat("SpectralBandLimitStart", SpectralBandLimitStart);
            SpectralBandLimitEnd = msg.GetElementFloat("SpectralBandLimitEnd", SpectralBandLimitEnd);
        }


        /// <summary>
        /// Root element name used by ScanSettingsToXml; UpdateFromXml does not check the name of
        /// the element it receives.
        /// </summary>
        public static string XMLELEMENTNAME = "ScanSettings";
    }
}
