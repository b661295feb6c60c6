/*
 * Tests SpectralFileClass reading and writing, and RadomaDataClass arithmetic, statistics,
 * slicing, interpolation, calibration and XML. Two helpers build data from plain arrays so each
 * test states its numbers inline. Arithmetic changes the data in place, so chained calls on one
 * object each start from the previous result.
 */
using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Xunit;

namespace IxnoTix.Tests
{
    public class SpectralDataTests
    {
        /// <summary>
        /// Sizes the data to the wavelength count. Amplitudes must not be longer than wavelengths,
        /// or the copy throws.
        /// </summary>
        private static RadomaDataClass Data(float[] wavelengths, float[] amplitudes)
        {
            var data = new RadomaDataClass(wavelengths.Length);
            wavelengths.CopyTo(data.Wavelengths, 0);
            amplitudes.CopyTo(data.Amplitudes, 0);
            return data;
        }

        /// <summary>
        /// Gives count evenly spaced values; Range(11, 400, 5) runs 400, 405, …, 450.
        /// </summary>
        private static float[] Range(int count, float start, float step)
        {
            return Enumerable.Range(0, count).Select(i => start + step * i).ToArray();
        }

        [Fact]
        public void SpectralFileWithAStepReadsItsHeadersAndWritesThemBackUnchanged()
        {
            using (new TempDirectory())
            {
                // After the bracketed header lines come 400, 5 and 450, followed by 11 amplitudes.
                // The wavelengths come out as 400 to 450 in steps of 5.
                File.WriteAllLines("step.sp", new[] { "2.0 [RenneTec Spectral File]", "lamp", "W/nm", "2",
                    "12.5 [Integration Time]", "23.8 [Outside Temp]", "400", "5", "450" }
                    .Concat(Enumerable.Range(1, 11).Select(i => i.ToString())));
                var spf = new SpectralFileClass("step.sp");
                Assert.Equal("W/nm", spf.Units);
                Assert.Equal(5, spf.WLStep);
                Assert.Equal(Range(11, 400, 5), spf.Wavelengths);
                Assert.Equal(Range(11, 1, 1), spf.Amplitudes);
                Assert.Equal(12.5f, spf.IT);
                // Bracketed lines that are not otherwise used are kept by their label, with the
                // value as text.
                Assert.Equal("23.8", spf.additionalLines["Outside Temp"]);

                // Writing keeps the integration time header line exactly as it was read.
                spf.WriteFile("copy.sp");
                Assert.Contains("12.5 [Integration Time]", File.ReadAllLines("copy.sp"));
                var copy = new SpectralFileClass("copy.sp");
                Assert.Equal(spf.additionalLines, copy.additionalLines);
                Assert.Equal(spf.Wavelengths, copy.Wavelengths);
                Assert.Equal(spf.Amplitudes, copy.Amplitudes);
                Assert.Equal(0, copy.WLStep);   // written as points
            }
        }

        [Fact]
        public void SpectralFileWithPointsTakesTheIntegrationTimeFromAnExposureHeader()
        {
            using (new TempDirectory())
            {
                // Each data line here is a wavelength,amplitude pair, for example "455,4.55".
                File.WriteAllLines("points.sp", new[] { "2.0 [RenneTec Spectral File]", "lamp", "counts", "1",
                    "7 [Exposure ms]", "400", "12", "455" }.Concat(Range(12, 400, 5).Select(w => w + "," + (w / 100))));
                var spf = new SpectralFileClass("points.sp");
                // A "[Exposure ms]" header also sets IT.
                Assert.Equal(7, spf.IT);
                Assert.Equal(12, spf.Length);
                Assert.Equal(455, spf.Wavelengths[11]);
                Assert.Equal(4.55f, spf.Amplitudes[11]);
                // Returns the point after the target rather than the nearest one. 452 is closer to
                // 450 (index 10), but 11 (455) comes back.
                Assert.Equal(11, spf.NdxOfWL(452));
                Assert.Contains("does not exist", Assert.Throws<Exception>(() => new SpectralFileClass("missing.sp")).Message);
            }
        }

        [Fact]
        public void DataSavedAsASpectralFileReadsBackAsData()
        {
            using (new TempDirectory())
            {
                // Twenty points from 400 to 447.5 nm in steps of 2.5, with amplitudes from 100 to
                // 290.
                RadomaDataClass data = Data(Range(20, 400, 2.5f), Range(20, 100, 10));
                data.integrationMs = 8;
                data.AmpUnits = "uW";
                data.SaveAs("scan.sp");
                // Building data from a SpectralFileClass carries over the integration time and
                // amplitude units, and sets wavelength units to nm.
                var back = new RadomaDataClass(new SpectralFileClass("scan.sp"));
                Assert.Equal(data.Wavelengths, back.Wavelengths);
                Assert.Equal(data.Amplitudes, back.Amplitudes);
                Assert.Equal(8, back.integrationMs);
                Assert.Equal("uW", back.AmpUnits);
                Assert.Equal("nm", back.WaveUnits);
                // Saving under a path whose folder is actually a file must throw some IOException.
                Assert.ThrowsAny<IOException>(() => data.SaveAs("scan.sp/into a file"));
            }
        }

        [Fact]
        public void ArithmeticWithASpectrumAndWithANumber()
        {
            RadomaDataClass a = Data(Range(4, 0, 1), new float[] { 2, 4, 6, 8 });
            RadomaDataClass b = Data(Range(4, 0, 1), new float[] { 1, 0, 2, 4 });
            // a becomes {3,4,8,12}. Each line below works on a as left by the line before.
            Assert.Equal(new float[] { 3, 4, 8, 12 }, a.Add(b).Amplitudes);
            Assert.Equal(new float[] { 2, 4, 6, 8 }, a.Subtract(b).Amplitudes);
            Assert.Equal(new float[] { 2, 0, 12, 32 }, a.Multiply(b).Amplitudes);
            Assert.Equal(new float[] { 2, 0, 6, 8 }, a.Divide(b).Amplitudes);   // 0 where b is 0
            Assert.Equal(new float[] { 3, 1, 7, 9 }, a.Add(1).Amplitudes);
            Assert.Equal(new float[] { 6, 2, 14, 18 }, a.Multiply(2).Amplitudes);
            Assert.Equal(new float[] { 5, 1, 13, 17 }, a.Subtract(1).Amplitudes);
            Assert.Equal(new float[] { 5, 1, 13, 17 }, a.Divide(0).Amplitudes);   // unchanged
            Assert.Equal(new float[] { 2.5f, 0.5f, 6.5f, 8.5f }, a.Divide(2).Amplitudes);
            // A null operand returns the same object, unchanged.
            Assert.Same(a, a.Add(null));
        }

        [Fact]
        public void StatsAndMomentsAreKeptUntilTheDataChanges()
        {
            // The sum is 40 over 8 points, so the mean is 5. The minimum 2 is at index 0 and the
            // maximum 9 at index 7.
            RadomaDataClass data = Data(Range(8, 0, 1), new float[] { 2, 4, 4, 4, 5, 5, 7, 9 });
            Assert.Equal(9, data.stats().max);
            Assert.Equal(7, data.maxAtNdx);
            Assert.Equal(2, data.stats().min);
            Assert.Equal(5, data.stats().mean);
            Assert.Equal(5, data.moments().mean);

            // A direct write to Amplitudes does not refresh the kept statistics, so max stays 9
            // and mean stays 5.
            data.Amplitudes[0] = 20;
            Assert.Equal(9, data.stats().max);
            Assert.Equal(5, data.moments().mean);
            // Add recomputes them: the amplitudes sum to 40 − 2 + 20 + 8 = 66, giving mean 8.25,
            // and max 21 at index 0.
            data.Add(1);
            Assert.Equal(21, data.stats().max);
            Assert.Equal(0, data.maxAtNdx);
            Assert.Equal(8.25f, data.moments().mean);
        }

        [Fact]
        public void SliceExtractOverlapAndRadiance()
        {
            RadomaDataClass data = Data(Range(10, 0, 1), Range(10, 0, 1));
            data.descLines.Add("lamp");
            // On points 0 to 9, the band 2.5–6.5 keeps 3 to 7, so the end takes in the first point
            // past 6.5. A SpectralBand line is added to descLines.
            RadomaDataClass slice = data.SliceWL(2.5f, 6.5f);
            Assert.Equal(new float[] { 3, 4, 5, 6, 7 }, slice.Wavelengths);
            Assert.Equal(new[] { "lamp", "SpectralBand: 2.5 to 6.5" }, slice.descLines);
            // When the start is above the end, the original object is returned.
            Assert.Same(data, data.SliceWL(6, 2));

            RadomaDataClass other = Data(Range(10, 4, 1), Range(10, 0, 1));
            // other spans 4 to 13. The overlap with 0 to 9 comes back as 5 to 9, so the shared
            // point 4 is not kept.
            Assert.Equal(new float[] { 5, 6, 7, 8, 9 }, data.ExtractOverlap(other).Wavelengths);

            // Trapezoid areas: a flat 2 over 0–4 gives 8, and 0,1,0 at 0,1,3 gives 0.5 + 1 = 1.5.
            Assert.Equal(8, Data(Range(5, 0, 1), new float[] { 2, 2, 2, 2, 2 }).Radiance());
            Assert.Equal(1.5, Data(new float[] { 0, 1, 3 }, new float[] { 0, 1, 0 }).Radiance());
        }

        [Fact]
        public void InterpolateToTakesTheOtherWavelengths()
        {
            // Amplitude is 3w + 1 on even wavelengths, and the target sits on odd ones. Because
            // the function is linear, interpolated values must match exactly to three places; at w
            // = 1 the amplitude is 4.
            RadomaDataClass data = Data(Range(10, 0, 2), Range(10, 0, 2).Select(w => 3 * w + 1).ToArray());
            RadomaDataClass target = Data(Range(8, 1, 2), new float[8]);
            target.integrationMs = 4;
            target.WaveUnits = "nm";
            // data takes the target's wavelengths, integration time and wavelength units.
            data.InterpolateTo(target);
            Assert.Equal(target.Wavelengths, data.Wavelengths);
            for (int i = 0; i < 8; i++)
                Assert.Equal(3 * target.Wavelengths[i] + 1, data.Amplitudes[i], 3);
            Assert.Equal(4, data.integrationMs);
            Assert.Equal("nm", data.WaveUnits);
        }

        [Fact]
        public void WavelengthAndAmplitudeCalibration()
        {
            RadomaDataClass data = Data(Range(6, 0, 1), new float[] { 10, 20, 30, 40, 50, 60 });
            data.integrationMs = 5;
            // Length 6 matches the data, and coefficients 400 and 10 map pixel i to 400 + 10i,
            // from 400 to 450.
            var calWave = new WavelengthCalibrationClass { Length = 6 };
            calWave.sWPC[0] = 400;
            calWave.sWPC[1] = 10;
            calWave.UnWrapPolyCoeff();
            data.ApplyWavelengthCalibration(calWave);
            Assert.Equal(Range(6, 400, 10), data.Wavelengths);
            Assert.Equal("nm", data.WaveUnits);
            // A calibration length of 7 against 6 points throws.
            Assert.Throws<Exception>(() => data.ApplyWavelengthCalibration(new WavelengthCalibrationClass { Length = 7 }));

            // The lamp file is flat at 3 from 380 to 470 nm, recorded at 10 ms, so it covers
            // 400–450.
            var calAmp = new SpectralFileClass { FileName = "lamp.sp", Units = "W/nm", IT = 10,
                Wavelengths = Range(10, 380, 10), Amplitudes = Enumerable.Repeat(3f, 10).ToArray() };
            data.ApplyAmplitudeCalibration(calAmp);
            Assert.Equal("W/nm", data.AmpUnits);
            Assert.Contains("Amplitude Calibration : lamp.sp", data.descLines);
            // Each value is scaled by 3 and by the lamp time over the data time, 10/5: 10 counts
            // become 10 × 3 × 10 / 5 = 60.
            for (int i = 0; i < 6; i++)
                Assert.Equal(10 * (i + 1) * 3 * 10 / 5, data.Amplitudes[i], 2);
        }

        [Fact]
        public void XmlRoundTripAndItsErrors()
        {
            // Fractional wavelengths and amplitudes check that the decimal text parses.
            RadomaDataClass data = Data(Range(3, 500, 0.5f), new float[] { 1.5f, 2, 2.5f });
            data.integrationMs = 6;
            data.AmpUnits = "uW";
            XElement xml = data.ToXml();
            RadomaDataClass back = RadomaDataClass.FromXml(xml);
            Assert.Equal(data.Wavelengths, back.Wavelengths);
            Assert.Equal(data.Amplitudes, back.Amplitudes);
            Assert.Equal(6, back.integrationMs);
            Assert.Equal("uW", back.AmpUnits);
            // The start times are compared as strings, so they only need to agree to the string's
            // precision.
            Assert.Equal(data.dttmStart.ToString(), back.dttmStart.ToString());

            var culture = System.Threading.Thread.CurrentThread.CurrentCulture;
            // Under a culture with a decimal comma the same XML must still parse, so reading does
            // not follow the thread culture.
            System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("de-DE");
            try { Assert.Equal(data.Wavelengths, RadomaDataClass.FromXml(xml).Wavelengths); }   // decimal comma
            finally { System.Threading.Thread.CurrentThread.CurrentCulture = culture; }

            // Null input gives null, and a root element with the wrong name throws.
            Assert.Null(RadomaDataClass.FromXml(null));
            Assert.Throws<Exception>(() => RadomaDataClass.FromXml(new XElement("Other")));
            // Spoils the Amplitude attribute on the first Point only; the failure message must say
            // "failed to parse".
            xml.Element("Point").SetAttributeValue("Amplitude", "many");
            Assert.Contains("failed to parse", Assert.Throws<Exception>(() => RadomaDataClass.FromXml(xml)).Message);
        }
    }
}
