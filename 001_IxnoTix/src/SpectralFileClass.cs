/*
 * Holds one spectrum as paired wavelength and amplitude arrays plus header data, and reads and
 * writes it as a text spectral file in code page 1252. The file holds a version line, a
 * description, a units line and a count of bracketed extra header lines. These are followed by the
 * start wavelength, a length field, the end wavelength and then the data lines. ReadFile picks the
 * data layout from the length field: 10 or less is taken as a wavelength step with one amplitude
 * per line, while a larger value is a point count with one "wavelength,amplitude" pair per line.
 * WriteFile always writes the pair layout, and instances can also be built by copying another file
 * or from scan data.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace IxnoTix
{
    public class SpectralFileClass
    {
        /// <summary>
        /// WriteFile writes this as the first line; ReadFile discards the first line without
        /// checking it.
        /// </summary>
        private const string FirstLine = "2.0 [RenneTec Spectral File]";

        // --------------------------------
        public string FileName = "EvneLio_2.sp";
        public string Descr = "RenneTec Spectral File v2.0";
        public string Units = "";
        public Dictionary<string, string> additionalLines = new Dictionary<string, string>();
        /// <summary>
        /// ReadFile fills this from a header entry whose key contains INTEGRATION or EXPOSURE, and
        /// the scan-data constructor fills it from the scan's integration time.
        /// </summary>
        public float IT = 0.0F; // integration time in ms
        public float StartWL = 0.0F;
        public float EndWL = 0.0F;
        /// <summary>
        /// ReadFile sets this to the step in the step layout and to 0 in the pair layout; the
        /// scan-data constructor sets it to the average spacing.
        /// </summary>
        public float WLStep = 0.0F; // if 0 then then SimplePeaks .sp file for use with Process EF
        public float[] Wavelengths = null;
        public float[] Amplitudes = null;
        /// <summary>
        /// ReadFile replaces this creation time with the file's last write time.
        /// </summary>
        public DateTime dttm = DateTime.Now;
        // --------------------------------
        public int Length { get { return null != Amplitudes ? Amplitudes.Length : 0; } }

        // ----------------------------------------
        public SpectralFileClass()
        {
            // Starts with one zeroed point, so Length is 1 and both arrays are non-null.
            ReSize(1);
        }
        public SpectralFileClass(string filename)
        {
            // With a blank filename, ReadFile returns early, so the arrays stay null and Length is
            // 0.
            ReadFile(filename);
        }
        public SpectralFileClass(SpectralFileClass source)
        {
            // Header fields and extra lines are copied, but dttm is not. The arrays are new
            // copies, and they stay null when the source has no points.
            FileName = source.FileName;
            Descr = source.Descr;
            Units = source.Units;
            foreach (KeyValuePair<string, string> entry in source.additionalLines)
            {
                additionalLines[entry.Key] = entry.Value;
            }
            IT = source.IT;
            StartWL = source.StartWL;
            EndWL = source.EndWL;
            WLStep = source.WLStep;
            if (0 < source.Length)
            {
                ReSize(source.Length);
                for (int i = 0; i < source.Length; ++i)
                {
                    Amplitudes[i] = source.Amplitudes[i];
                    Wavelengths[i] = source.Wavelengths[i];
                }
            }
        }
        public SpectralFileClass(RadomaDataClass data)
        {
            // Scan data with no points leaves the arrays null and every header field at its
            // default.
            if (0 < data.iLength)
            {
                ReSize(data.iLength);
                for (int i = 0; i < data.iLength; ++i)
                {
                    Amplitudes[i] = data.Amplitudes[i];
                    Wavelengths[i] = data.Wavelengths[i];
                }

                StartWL = Wavelengths[0];
                EndWL = Wavelengths[Wavelengths.Length - 1];
                // Average spacing: 5 points from 400 to 420 give (420 - 400) / 4 = 5.
                WLStep = (EndWL - StartWL) / (float)(data.iLength - 1);

                additionalLines["Timestamp"] = DateTime.Now.ToString();
                Units = data.AmpUnits;
                // A zero integration time from the scan keeps IT at its current value.
                if (0 != data.integrationMs)
                    IT = data.integrationMs;
                additionalLines["Integration Time ms"] = IT.ToString();

                // Each description line is appended with a space and a period, so "X" plus the
                // line "dark" becomes "X dark.".
                foreach(var line in data.descLines)
                Descr = Descr + " " + line + ".";
            }
        }

        protected void ReSize(int iSize)
        {
            Wavelengths = new float[iSize];
            Amplitudes = new float[iSize];
        }

        /// <summary>
        /// Linear search for the index of the first wavelength strictly greater than wl, or the
        /// last index if there is none. With {400, 405, 410}, wl 399 gives 0, wl 405 gives 2 and wl
        /// 500 gives 2.
        /// </summary>
        public int NdxOfWL(float wl)
        {
            for(int i = 0; i < Wavelengths.Length; ++i)
            {
                if( wl < Wavelengths[i])
                    return i; // exit loop on first greater than
            }
            return Wavelengths.Length - 1;
        }

        public void ReadFile(string filename)
        {
            // A blank name only resets StartWL and IT, leaving the arrays and other fields as they
            // were.
            FileName = filename.Trim();
            StartWL = 0;
            IT = 0;
            if (FileName.Length == 0)
                return;
            if (!File.Exists(FileName))
            {
                throw new Exception("SpectralFileClass.ReadFile('" + filename + "'): file does not exist");
            }
            FileInfo fileinfo = new FileInfo(FileName);
            dttm = fileinfo.LastWriteTime;

            using (StreamReader file = new StreamReader(FileName, Encoding.GetEncoding(1252)))
            {
                // Skips the version line.
                file.ReadLine();
                Descr = file.ReadLine();
                Units = file.ReadLine();
                // Number of extra header lines that follow; each of them is consumed even if it is
                // not stored.
                int iNumAdditionalLines = Convert.ToInt32(file.ReadLine());
                for (int i = 1; i <= iNumAdditionalLines; i++)
                {
                    string line = file.ReadLine().Trim();
                    
                    // [Gain 2.06] [Outside Temp 23.82] [Inside Temp 25.45]
                    if(line.Contains("["))
                    {
                        // For a line such as "2.06 [Gain]", the key is the text between "[" and
                        // the next "]" and the value is the trimmed text before "[". A repeated
                        // key overwrites the earlier value, and a line without "[" is dropped.
                        string rhs = line.Substring(line.IndexOf("[") + 1);
                        rhs = rhs.Substring(0,rhs.IndexOf("]"));

                        string lhs = line.Substring(0,line.IndexOf("[")).Trim();

                        additionalLines[rhs] = lhs;

                        if (rhs.ToUpper().Contains("INTEGRATION") || rhs.ToUpper().Contains("EXPOSURE"))
                        {
                            // TryParse sets IT to 0 when the value does not parse.
                            float.TryParse(lhs, out IT);
                        }
                    }
                }
                StartWL = float.Parse(file.ReadLine());
                int iLength = int.Parse(file.ReadLine());
                EndWL = float.Parse(file.ReadLine());

                // Trace: a start of 400, a field value of 2 and an end of 410 give a step of 2 and
                // (10 / 2) + 1 = 6 points at 400, 402 … 410; the int cast truncates any fraction.
                if(iLength <= 10)
                { // if iLength is small then just multiply it by the wavelength step and initialize the array
                    // iLength has to be small because if its large then count*step >> range

                    WLStep = iLength;
                    iLength = (int)(((EndWL - StartWL) / WLStep) + 1);
                    
                    Wavelengths = new float[iLength];
                    Amplitudes = new float[iLength];

                    for (int i = 0; i < iLength; i++)
                    {
                        Amplitudes[i] = float.Parse(file.ReadLine());
                        Wavelengths[i] = StartWL + (WLStep * i);
                    }
                }
                else
                {
                    // Pair layout: each data line is split on commas, with the wavelength first
                    // and the amplitude second.
                    WLStep = 0;

                    Wavelengths = new float[iLength];
                    Amplitudes = new float[iLength];

                    for (int i = 0; i < iLength; i++)
                    {
                        string line = file.ReadLine();
                        string[] split = line.Split(',');

                        Wavelengths[i] = float.Parse(split[0]);
                        Amplitudes[i] = float.Parse(split[1]);
                    }
                }
            }
        }

        /// <summary>
        /// A null argument keeps the current FileName; a missing target directory is created first.
        /// </summary>
        public void WriteFile(string filename = null)
        {
            if (null != filename)
                FileName = filename;

            FileInfo fileinfo = new FileInfo(FileName);
            if (!fileinfo.Directory.Exists)
                fileinfo.Directory.Create();

            using (StreamWriter file = new StreamWriter(FileName, false, Encoding.GetEncoding(1252)))
            {
                file.WriteLine(FirstLine);

                file.WriteLine(Descr);
                file.WriteLine(Units);

                // The count written here equals the number of "value [key]" lines that follow, as
                // ReadFile expects.
                file.WriteLine(additionalLines.Count.ToString());

                foreach (KeyValuePair<string, string> entry in additionalLines)
                {
                    file.WriteLine(entry.Value + " [" + entry.Key+"]");
                }
                file.WriteLine(StartWL.ToString("0.0000"));
                // The point count goes in the length position. ReadFile reads a value of 10 or
                // less there as a step, so only spectra with more than 10 points read back in the
                // pair layout.
                file.WriteLine(Length.ToString());
                file.WriteLine(EndWL.ToString("0.0000"));

                for (int i = 0; i < Length; i++)
                {
                    // Wavelengths are written with four decimals and amplitudes in scientific
                    // notation with five decimals.
                    file.WriteLine(Wavelengths[i].ToString("0.0000") + "," + Amplitudes[i].ToString("0.00000E+00"));
                }
            }
        }
    }
}
