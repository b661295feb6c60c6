/*
 * One spectrum held as parallel wavelength and amplitude arrays, plus integration time, scan
 * timestamps, units and description lines. Most operations change the object in place and return
 * it for chaining; after any amplitude change they call ClearStats so the cached statistics are
 * recomputed on the next request. Calibration is applied by copying a wavelength table onto the
 * data, then resampling an amplitude calibration onto the same grid and multiplying. Slicing and
 * overlap build new objects using index searches that assume ascending wavelengths. Data can be
 * written to spectral files and converted to and from XML.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using TeldeRo;
using System.Xml.Linq;

namespace IxnoTix
{
    public class RadomaDataClass
    {
        public float integrationMs = 0;         // actual integration time for this data
        public DateTime dttmStart = DateTime.Now;
        public DateTime dttmEnd = DateTime.Now;
        public string AmpUnits = "counts";
        public string WaveUnits = "pixels";
        public float[] Amplitudes = null;
        public float[] Wavelengths = null;
        public List<string> descLines = new List<string>();
        public RadomaDataClass otherData = null;
        /// <summary>
        /// Wavelengths start as pixel indexes 0..size-1 with zero amplitudes, which matches the
        /// default "pixels" units.
        /// </summary>
        public RadomaDataClass(int size)
        {
            Amplitudes = new float[size];
            Wavelengths = new float[size];
            for (int i = 0; i < Wavelengths.Length; i++)
            {
                Wavelengths[i] = i;
                Amplitudes[i] = 0;
            }
        }
        /// <summary>
        /// Arrays are sized from source first, so Copy always finds room.
        /// </summary>
        public RadomaDataClass(RadomaDataClass source) : this( source.iLength)
        {
            Copy(source);
        }
        public RadomaDataClass(SpectralFileClass spf ) : this(spf.Length)
        {
            dttmStart = spf.dttm;
            dttmEnd = spf.dttm;
            integrationMs = spf.IT;
            for (int i = 0; i < Wavelengths.Length; i++)
            {
                Amplitudes[i] = spf.Amplitudes[i];
                Wavelengths[i] = spf.Wavelengths[i];
            }
            AmpUnits = spf.Units;
            WaveUnits = "nm";
            // Treated as uncalibrated when the axis runs exactly 0 to Length-1; for example 1024
            // points from 0 to 1023 give "pixels", otherwise "nm".
            if (Wavelengths[0] == 0.0f && Wavelengths[Wavelengths.Length - 1] == Wavelengths.Length -1)
                WaveUnits = "pixels";
        }
        /// <summary>
        /// Copies as many points as this object holds, so source must be at least as long.
        /// descLines and otherData are not copied, and the cached stats are not cleared.
        /// </summary>
        public void Copy(RadomaDataClass source)
        {
            dttmStart = source.dttmStart;
            dttmEnd = source.dttmEnd;
            integrationMs = source.integrationMs;
            for (int i = 0; i < Wavelengths.Length; i++)
            {
                Amplitudes[i] = source.Amplitudes[i];
                Wavelengths[i] = source.Wavelengths[i];
            }
            AmpUnits = source.AmpUnits;
            WaveUnits = source.WaveUnits;
        }

        /// <summary>
        /// Elapsed time between scan start and end in milliseconds.
        /// </summary>
        public double ScanMS { get { return (dttmEnd - dttmStart).TotalMilliseconds; } }
        public int iLength { get { return Amplitudes != null ? Amplitudes.Length : 0; } }

        // ----------------------------------------------------------------------------
        // --- writes the radoma data to a spectral file --
        public void SaveAs(string filename)
        {
            try { 
                SpectralFileClass spf = new SpectralFileClass(this);
                spf.WriteFile(filename);
            }
            catch (Exception ex)
            {
                System.Console.WriteLine("RadomaDataClass.SaveAs(" + filename + "):" + ex.Message);
                throw;
            }
        }

        /// <summary>
        /// The calibration table length must equal the data length exactly. Only the wavelength
        /// axis changes; amplitudes stay as they are.
        /// </summary>
        public void ApplyWavelengthCalibration(WavelengthCalibrationClass calWave)
        {
            if (iLength != calWave.WaveLengthCal.Length)
                throw new Exception("calibration length(" + calWave.WaveLengthCal.Length.ToString() + ") does not match data length(" + iLength.ToString() + ")");
            for (int i = 0; i < calWave.WaveLengthCal.Length; i++)
            {
                Wavelengths[i] = calWave.WaveLengthCal[i];
            }
            ClearStats();
            WaveUnits = "nm";
        }
        /// <summary>
        /// Resamples the calibration curve onto this data's wavelengths, multiplies point by point,
        /// then scales by calibration time over data time. Example: a calibration taken at 100 ms
        /// applied to 50 ms data multiplies by 2. A data time of 0.0001 ms or less uses factor 1,
        /// which avoids division by zero.
        /// </summary>
        public void ApplyAmplitudeCalibration(SpectralFileClass calAmp)
        {
            if (calAmp == null || calAmp.Amplitudes == null)
                return;
            RadomaDataClass amp = new RadomaDataClass(calAmp);
            amp.InterpolateTo(this);
            Multiply(amp);
            float iCal = 0.0001 < integrationMs ? (float)(calAmp.IT / integrationMs) : 1.0f;
            Multiply(iCal);
            ClearStats();
            AmpUnits = calAmp.Units;
            this.descLines.Add("Amplitude Calibration : " + calAmp.FileName);
        }

        protected bool _HaveMoments = false;
        protected typ_moments _moments = new typ_moments();
        /// <summary>
        /// Computed once and cached until ClearStats; code that writes Amplitudes directly must
        /// call ClearStats or it will read stale values.
        /// </summary>
        public typ_moments moments()
        {
            if (!_HaveMoments)
            {
                ObraTorClass.Moments(Amplitudes, iLength, ref _moments);
                _HaveMoments = true;
            }
            return _moments;
        }
        /// <summary>
        /// Index of the first occurrence of the maximum; updated only when stats() recomputes.
        /// </summary>
        public int maxAtNdx = 0;
        protected bool _HaveBasicStats = false;
        protected typ_arraystats_basic _stats = new typ_arraystats_basic();
        /// <summary>
        /// Single pass for min, max and mean; empty data gives zeros for all three. Cached until
        /// ClearStats.
        /// </summary>
        public typ_arraystats_basic stats()
        {
            if (!_HaveBasicStats)
            {
                _stats.min = 0;
                _stats.max = 0;
                _stats.mean = 0;
                if (0 < iLength)
                {
                    _stats.min = Amplitudes[0];
                    _stats.max = Amplitudes[0];
                    maxAtNdx = 0;
                    for (int i = 0; i < Amplitudes.Length; i++)
                    {
                        if (Amplitudes[i] < _stats.min)
                            _stats.min = Amplitudes[i];
                        if (_stats.max < Amplitudes[i])
                        {
                            _stats.max = Amplitudes[i];
                            maxAtNdx = i;
                        }
                        _stats.mean += Amplitudes[i];
                    }
                    _stats.mean /= iLength;
                }
                _HaveBasicStats = true;
            }
            return _stats;
        }
        public void ClearStats()
        {
            _HaveMoments = false;
            _HaveBasicStats = false;
        }
        /// <summary>
        /// Both ends are taken from the array ends, which assumes wavelengths in ascending order.
        /// </summary>
        public float MinWavelength()
        {
            return 0 < iLength ? Wavelengths[0] : 0;
        }
        public float MaxWavelength()
        {
            return 0 < Wavelengths.Length ? Wavelengths[Wavelengths.Length - 1] : 0;
        }
        
        /// <summary>
        /// Returns the first index whose wavelength is strictly greater than wl, or the last index.
        /// Example on 400, 401, 402: 400 gives 1, 399 gives 0, and 500 gives 2.
        /// </summary>
        public int NdxOfWL( float wl)
        {
            for( int i=0; i<Wavelengths.Length; i++ )
            {
                if (wl < Wavelengths[i])
                    return i;
            }
            return Wavelengths.Length - 1;
        }
        /// <summary>
        /// Trapezoidal integral of amplitude over wavelength. Example: points (400, 2) and (402, 4)
        /// give (2+4)/2*2 = 6.
        /// </summary>
        public double Radiance()
        {
            double level = 0;
            for( int i=1; i<Amplitudes.Length; i++ )
            {
                if (Wavelengths.Length <= i)
                    break;
                level += (Amplitudes[i - 1] + Amplitudes[i])/2.0* (Wavelengths[i] - Wavelengths[i - 1]);
            }
            return level;
        }
        /// <summary>
        /// Inclusive slice between the indexes NdxOfWL finds, so it starts just above startWL.
        /// Example on a 1 nm grid from 400: 402.5 to 405.5 gives 403..406, four points. When the
        /// end index is not past the start index, this same object is returned unchanged.
        /// </summary>
        public RadomaDataClass SliceWL( float startWL, float endWL)
        {
            int startat = NdxOfWL(startWL);
            int endat = NdxOfWL(endWL);
            if (endat <= startat)
                return this;
            RadomaDataClass ret = new RadomaDataClass(endat - startat + 1);
            ret.integrationMs = this.integrationMs;
            ret.dttmStart = this.dttmStart;
            ret.dttmEnd = this.dttmEnd;
            ret.AmpUnits = this.AmpUnits;
            ret.WaveUnits = this.WaveUnits;
            for ( int i= startat; i <= endat; i++)
            {
                ret.Amplitudes[i - startat] = this.Amplitudes[i];
                ret.Wavelengths[i - startat] = this.Wavelengths[i];
            }
            foreach (string item in descLines)
                ret.descLines.Add(item);
            ret.descLines.Add("SpectralBand: " + startWL.ToString() + " to " + endWL.ToString());
            return ret;
        }
        /// <summary>
        /// The element-wise operations work in place over the shorter of the two lengths, leave
        /// extra points untouched, and do nothing on null.
        /// </summary>
        public RadomaDataClass Add(RadomaDataClass spectra)
        {
            if (spectra == null)
                return this;
            for (int i = 0; i < iLength && i < spectra.iLength; i++)
            {
                Amplitudes[i] += spectra.Amplitudes[i];
            }
            ClearStats();
            return this;
        }
        public RadomaDataClass Subtract(RadomaDataClass spectra)
        {
            if (spectra == null)
                return this;
            for (int i = 0; i < iLength && i < spectra.iLength; i++)
            {
                Amplitudes[i] -= spectra.Amplitudes[i];
            }
            ClearStats();
            return this;
        }
        public RadomaDataClass Multiply(RadomaDataClass spectra)
        {
            if (spectra == null)
                return this;
            for (int i = 0; i < iLength && i < spectra.iLength; i++)
            {
                Amplitudes[i] *= spectra.Amplitudes[i];
            }
            ClearStats();
            return this;
        }
        public RadomaDataClass Divide(RadomaDataClass spectra)
        {
            if (spectra == null)
                return this;
            for (int i = 0; i < iLength && i < spectra.iLength; i++)
            {
                // A zero divisor yields 0 for that point rather than infinity or NaN.
                if (spectra.Amplitudes[i] == 0)
                {
                    Amplitudes[i] = 0;
                }
                else
                {
                    Amplitudes[i] /= spectra.Amplitudes[i];
                }
            }
            ClearStats();
            return this;
        }
        public RadomaDataClass Add(float value)
        {
            for (int i = 0; i < iLength; i++)
            {
                Amplitudes[i] += value;
            }
            ClearStats();
            return this;
        }
        public RadomaDataClass Subtract(float value)
        {
            for (int i = 0; i < iLength; i++)
            {
                Amplitudes[i] -= value;
            }
            ClearStats();
            return this;
        }
        public RadomaDataClass Multiply(float value)
        {
            for (int i = 0; i < iLength; i++)
            {
                Amplitudes[i] *= value;
            }
            ClearStats();
            return this;
        }
        public RadomaDataClass Divide(float value)
        {
            // Dividing by zero leaves the data unchanged.
            if (value == 0)
                return this;
            for (int i = 0; i < iLength; i++)
            {
                Amplitudes[i] /= value;
            }
            ClearStats();
            return this;
        }
        /// <summary>
        /// Replaces this object's arrays with new ones the length of source, taking source's
        /// wavelengths and integration time. Amplitudes are filled by ObraTorClass.Interpolate2
        /// from a copy of the old wavelength and amplitude pairs. Here source supplies only the
        /// target grid.
        /// </summary>
        public RadomaDataClass InterpolateTo( RadomaDataClass source)
        {
            RadomaDataClass thisCopy = new RadomaDataClass(this);
            Amplitudes = new float[source.iLength];
            Wavelengths = new float[source.iLength];
            for( int i=0; i<Wavelengths.Length && i<source.Wavelengths.Length; i++)
            {
                Wavelengths[i] = source.Wavelengths[i];
            }
            ObraTorClass.Interpolate2(thisCopy.Wavelengths, thisCopy.Amplitudes, thisCopy.iLength, Wavelengths, ref Amplitudes, iLength);
            WaveUnits = source.WaveUnits;
            integrationMs = source.integrationMs;
            ClearStats();
            return this;
        }
        /// <summary>
        /// Keeps the part of this spectrum inside both wavelength ranges, using the larger of the
        /// two minima and the smaller of the two maxima; it slices only this object.
        /// </summary>
        public RadomaDataClass ExtractOverlap(RadomaDataClass source)
        {
            float startwl = MinWavelength();
            if (MinWavelength() < source.MinWavelength())
            {
                startwl = source.MinWavelength();
            }
            float endwl = MaxWavelength();
            if (source.MaxWavelength() < MaxWavelength())
            {
                endwl = source.MaxWavelength();
            }
            return SliceWL(startwl, endwl);
        }
        public static string XMLELEMENTNAME = "RadomaDataClass";
        /// <summary>
        /// Header values are written as text in the current culture, followed by one Point element
        /// per sample with Wavelength and Amplitude attributes.
        /// </summary>
        public XElement ToXml()
        {
            XElement ret = new XElement(XMLELEMENTNAME);
            ret.SetElementValue("integrationMs", integrationMs.ToString());
            ret.SetElementValue("dttmStart", dttmStart.ToString());
            ret.SetElementValue("dttmEnd", dttmEnd.ToString());
            ret.SetElementValue("AmpUnits", AmpUnits.ToString());
            ret.SetElementValue("WaveUnits", WaveUnits.ToString());
            for (int i = 0; i < iLength; i++)
            {
                XElement point = new XElement("Point");
                point.SetAttributeValue("Wavelength", Wavelengths[i]);
                point.SetAttributeValue("Amplitude", Amplitudes[i]);
                ret.Add(point);
            }
            return ret;
        }
        public static RadomaDataClass FromXml(XElement xml)
        {
            if (xml == null)
                return null;
            // Only elements produced by ToXml, which share this name, are accepted.
            if (xml.Name != XMLELEMENTNAME)
                throw new Exception("xml.Name (" + xml.Name + ") != " + XMLELEMENTNAME);

            MessageClass msg = new MessageClass(xml);
            IEnumerable<XElement> elements = xml.Elements("Point");
            // Arrays are sized from the Point count before parsing. The guard below catches a
            // mismatch if the lazily evaluated sequence yields more items on the second pass.
            RadomaDataClass ret = new RadomaDataClass(elements.Count());
            ret.integrationMs = msg.GetElementFloat("integrationMs", ret.integrationMs);
            ret.dttmStart = msg.GetElementDttm("dttmStart", ret.dttmStart);
            ret.dttmEnd = msg.GetElementDttm("dttmEnd", ret.dttmEnd);
            ret.AmpUnits = msg.GetElementValue("AmpUnits");
            ret.WaveUnits = msg.GetElementValue("WaveUnits");
            int ndx = 0;
            foreach (XElement pt in elements)
            {
                if (ret.iLength <= ndx)
                    throw new Exception("! RadomaDataClass.FromXml() elements.Count() grew after creation!");
                try
                {
                    // Point values are parsed with the invariant culture; a missing attribute or a
                    // bad number is rethrown with the offending element in the message.
                    float wavelength = float.Parse(pt.Attribute("Wavelength").Value, System.Globalization.CultureInfo.InvariantCulture);
                    float amplitude = float.Parse(pt.Attribute("Amplitude").Value, System.Globalization.CultureInfo.InvariantCulture);
                    ret.Wavelengths[ndx] = wavelength;
                    ret.Amplitudes[ndx] = amplitude;
                    ndx++;
                }
                catch(Exception ex)
                {
                    throw new Exception("failed to parse xml " + pt.ToString() + ". ex=" + ex.Message);
                }
            }
            return ret;
        }
    }
}
