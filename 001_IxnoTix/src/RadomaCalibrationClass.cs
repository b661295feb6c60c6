/*
 * Bundles a polynomial wavelength calibration with two optional spectral files, an amplitude
 * calibration and a standard, and moves them to and from one ini section. ReadIni reads the
 * coefficients, then both filenames, then loads each file immediately, so a missing or unreadable
 * file surfaces as an exception during settings load. WriteIni stores only the filenames, not the
 * file contents.
 */
using System;
using System.Text;
using DorteLio;
using TeldeRo;

namespace IxnoTix
{
    public class RadomaCalibrationClass
    {
        public WavelengthCalibrationClass calWave = new WavelengthCalibrationClass();
        public string AmpCalFilename = null;
        public SpectralFileClass calAmplitude = null;

        public string StdFilename = null;
        public SpectralFileClass stdFile = null;
        public RadomaCalibrationClass()
        {
        }

        /// <summary>
        /// A missing or empty filename key leaves the matching SpectralFileClass null rather than
        /// failing; a named file that cannot be loaded throws.
        /// </summary>
        public void ReadIni(IniFile ini, string section)
        {
            calWave.ReadIni(ini, section);

            AmpCalFilename = ini.GetString(section, "AmplitudeCalibrationFilename");
            StdFilename = ini.GetString(section, "StandardCalibrationFileName");
            LoadAmplitudeCalibration(AmpCalFilename);
            LoadStandardFile(StdFilename);
        }
        public void WriteIni(IniFile ini, string section)
        {
            calWave.WriteIni(ini, section);

            ini.Put(section, "AmplitudeCalibrationFilename", AmpCalFilename);
            ini.Put(section, "StandardCalibrationFileName", StdFilename);
        }
        /// <summary>
        /// Clears calAmplitude first, so an empty name or a failed load never leaves an older
        /// calibration in place. On failure only the inner message survives in the new exception,
        /// and AmpCalFilename is updated only after a successful load, keeping its previous value
        /// otherwise.
        /// </summary>
        public void LoadAmplitudeCalibration(string filename)
        {
            calAmplitude = null;
            if (filename == null || filename.Length < 1)
                return;
            try
            {
                calAmplitude = new SpectralFileClass(filename);
            }
            catch (Exception ex)
            {
                throw new Exception("RadomaConfigClass.LoadAmplitudeCalibration(" + filename + ") threw: " + ex.Message);
            }
            AmpCalFilename = filename;
        }
        /// <summary>
        /// Follows the same rules as LoadAmplitudeCalibration: stdFile is cleared first, empty
        /// names are ignored, and StdFilename changes only on success.
        /// </summary>
        public void LoadStandardFile(string filename)
        {
            stdFile = null;
            if (filename == null || filename.Length < 1)
                return;
            try
            {
                stdFile = new SpectralFileClass(filename);
            }
            catch (Exception ex)
            {
                throw new Exception("RadomaConfigClass.LoadStandardFile(" + filename + ") threw: " + ex.Message);
            }
            StdFilename = filename;
        }
    }
}
