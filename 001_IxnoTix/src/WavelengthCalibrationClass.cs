/*
 * Turns up to five polynomial coefficients into a per-pixel wavelength table, reading and writing
 * the coefficients in one of two ini layouts. ReadIni fills sWPC and then calls UnWrapPolyCoeff,
 * which derives the polynomial order and evaluates ObraTorClass.WavelengthForPixelFromPolyCal for
 * each pixel. The table length comes from WaveLengthCal, which holds a single entry until Length
 * is set, so Length must be set before ReadIni for a full table.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using DorteLio;
using TeldeRo;

namespace IxnoTix
{
    public class WavelengthCalibrationClass
    {
        public const string scWPC_format = "0.00000000E00";
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 5)]
        public double[] sWPC = new double[5];

        public int PolyOrder = 0;
        public float StartWL = 0;
        public float EndWL = 0;

        public float[] WaveLengthCal = new float[1];
        public WavelengthCalibrationClass()
        {
        }

        /// <summary>
        /// The setter allocates a fresh zero-filled table of the new size and does not re-evaluate
        /// the polynomial.
        /// </summary>
        public int Length { get { return WaveLengthCal.Length; } set { WaveLengthCal = new float[value]; } }

        public void ReadIni(IniFile ini, string section)
        {
            // The cfg layout uses separate keys WPC1..WPC5; any other ini uses a single comma
            // list, WavelengthPolyCoefs, of which at most five entries are used.
            if (ini is RadomaIniFile && ((RadomaIniFile)ini).IsCfgFormat())
            {
                for (int i = 0; i < sWPC.Length; i++)
                {
                    this.sWPC[i] = ini.GetDouble(section, "WPC" + (i + 1).ToString(), 0);
                }
            }
            else
            {
                List<string> itemList = ini.GetList(section, "WavelengthPolyCoefs");
                for (int i = 0; i < itemList.Count; i++)
                {
                    if (sWPC.Length <= i)
                        break;
                    this.sWPC[i] = double.Parse(itemList[i]);
                }
            }
            UnWrapPolyCoeff();
        }
        /// <summary>
        /// PolyOrder becomes the index of the last non-zero coefficient before the first zero.
        /// Example: {300, 0.5, 1e-5, 0, 0} gives 2. With order 0, even when only the first
        /// coefficient is set, the table, StartWL and EndWL are left unchanged.
        /// </summary>
        public void UnWrapPolyCoeff()
        {
            this.PolyOrder = 0;
            for (int i = 0; i < sWPC.Length; i++)
            {
                if (sWPC[i] == 0)
                {
                    break;
                }
                PolyOrder = i;
            }
            if (0 < PolyOrder)
            {
                StartWL = (float)ObraTorClass.WavelengthForPixelFromPolyCal(sWPC, PolyOrder, 0);
                EndWL = (float)ObraTorClass.WavelengthForPixelFromPolyCal(sWPC, PolyOrder, WaveLengthCal.Length - 1);
                for (int i = 0; i < WaveLengthCal.Length; i++)
                {
                    this.WaveLengthCal[i] = (float)ObraTorClass.WavelengthForPixelFromPolyCal(sWPC, PolyOrder, i);
                }
                // Checked after the whole table has been filled, so a bad calibration throws with
                // the table already overwritten.
                if (Double.IsInfinity(StartWL) || Double.IsNaN(StartWL) || Double.IsInfinity(EndWL) || Double.IsNaN(EndWL))
                {
                    throw new Exception("Incorrect Wavelength Calibration: sStartWL=" + StartWL.ToString() + ", sEndWL=" + EndWL.ToString());
                }
            }
        }
        public void WriteIni(IniFile ini, string section)
        {
            // Uses the same layout choice as ReadIni, so a file round-trips in its own format.
            if (ini is RadomaIniFile && ((RadomaIniFile)ini).IsCfgFormat())
            {
                for (int i = 0; i < sWPC.Length; i++)
                {
                    ini.Put(section, "WPC" + (i + 1).ToString(), sWPC[i].ToString());
                }
            }
            else
            {
                string value = "";
                for (int i = 0; i < sWPC.Length; i++)
                {
                    if (0 < value.Length)
                        value += ",";
                    value += sWPC[i].ToString();
                    // Runs on every pass with the growing string, so the value left at the end
                    // joins all five coefficients with commas.
                    ini.Put(section, "WavelengthPolyCoefs", value);
                }
            }
        }
    }
}
