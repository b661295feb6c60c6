/*
 * Checks the numeric helpers of ObraTorClass on small hand-worked inputs: polynomial wavelengths,
 * statistical moments, boxcar smoothing, matrix multiplication, grid, polynomial and linear
 * interpolation. Each call writes into the arrays passed in and returns a status: 1 on success, 0
 * or a negative code on input it refuses.
 */
using System.Linq;
using TeldeRo;
using Xunit;

namespace IxnoTix.Tests
{
    public class ObraTorClassTests
    {
        [Fact]
        public void WavelengthForPixelEvaluatesThePolynomial()
        {
            var c = new double[] { 300, 0.5, 0.001, 0, 0 };
            // Pixel 10 at order 2 gives 300 + 0.5·10 + 0.001·100 = 305.1; order 1 drops the
            // squared term and gives 305; pixel -1 gives 0.
            Assert.Equal(305.1, ObraTorClass.WavelengthForPixelFromPolyCal(c, 2, 10), 9);
            Assert.Equal(305, ObraTorClass.WavelengthForPixelFromPolyCal(c, 1, 10), 9);
            Assert.Equal(0, ObraTorClass.WavelengthForPixelFromPolyCal(c, 2, -1));
        }

        [Fact]
        public void MomentsOfASampleAndOfNone()
        {
            var m = new typ_moments();
            // Mean 5 and deviations -3,-1,-1,-1,0,0,2,4: absolute sum 12/8 = 1.5, squares
            // 32/(8-1), cubes 42, fourth powers 356, which gives the expected values below.
            Assert.Equal(1, ObraTorClass.Moments(new float[] { 2, 4, 4, 4, 5, 5, 7, 9 }, 8, ref m));
            Assert.Equal(5, m.mean);
            Assert.Equal(1.5f, m.averagedeviation);
            Assert.Equal(32f / 7, m.variance, 5);
            Assert.Equal(System.Math.Sqrt(32.0 / 7), m.standarddeviation, 5);
            Assert.Equal(42 / (8 * (32.0 / 7) * System.Math.Sqrt(32.0 / 7)), m.skewness, 5);
            Assert.Equal(356 / (8 * (32.0 / 7) * (32.0 / 7)) - 3, m.kurtosis, 5);
            // An empty sample returns 0.
            Assert.Equal(0, ObraTorClass.Moments(new float[0], 0, ref m));
        }

        [Fact]
        public void BoxcarAveragesNeighboursAndRefusesAWidthOutOfRange()
        {
            var data = new float[] { 0, 0, 3, 0, 0, 6, 0, 0, 0 };
            // With width 3 the 3 at index 2 spreads as 1 over indexes 1–3, and the 6 at index 5 as
            // 2 over indexes 4–6; index 0 keeps its value.
            Assert.Equal(1, ObraTorClass.BoxcarAveraging(data, 3));
            Assert.Equal(new float[] { 0, 1, 1, 1, 2, 2, 2, 0, 0 }, data);
            // Widths 1 and 11 return -2, even though 40 points are long enough for width 11.
            Assert.Equal(-2, ObraTorClass.BoxcarAveraging(data, 1));
            Assert.Equal(-2, ObraTorClass.BoxcarAveraging(new float[40], 11));
            Assert.Equal(-1, ObraTorClass.BoxcarAveraging(new float[3], 10));   // shorter than three widths
        }

        [Fact]
        public void MatrixMultiplicationAndMismatchedSizes()
        {
            var c = new float[4];
            // A 2×3 times a 3×2, row-major: 1·7+2·9+3·11 = 58, 1·8+2·10+3·12 = 64, 4·7+5·9+6·11 =
            // 139, 4·8+5·10+6·12 = 154.
            Assert.Equal(1, ObraTorClass.MatrixMultiplication(new float[] { 1, 2, 3, 4, 5, 6 }, 2, 3,
                new float[] { 7, 8, 9, 10, 11, 12 }, 3, 2, c));
            Assert.Equal(new float[] { 58, 64, 139, 154 }, c);
            // The inner sizes 3 and 2 differ, so -1 is returned and the product isn't formed.
            Assert.Equal(-1, ObraTorClass.MatrixMultiplication(new float[6], 2, 3, new float[6], 2, 3, c));
        }

        [Fact]
        public void InterpolateOntoAnotherWavelengthGrid()
        {
            var wl = new typ_wlinfo { start = 400, end = 440, step = 5 };
            // Nine points from 400 to 440 with values twice the wavelength, so a linear
            // interpolation must reproduce 2·wavelength exactly.
            float[] xa = Enumerable.Range(0, 9).Select(i => 2f * (400 + 5 * i)).ToArray();
            // Ten targets, 401 to 437 in steps of 4, none on a source point.
            var rwl = new typ_wlinfo { start = 401, end = 437, step = 4 };
            var ra = new float[10];
            Assert.Equal(1, ObraTorClass.Interpolate(xa, wl, ra, rwl));
            for (int i = 0; i < 10; i++)
                Assert.Equal(2 * (401 + 4 * i), ra[i], 2);

            var same = new float[9];
            Assert.Equal(1, ObraTorClass.Interpolate(xa, wl, same, wl));
            Assert.Equal(xa, same);
            // This grid gives three points while ra holds ten, and the call returns -1.
            Assert.Equal(-1, ObraTorClass.Interpolate(xa, wl, ra, new typ_wlinfo { start = 400, end = 410, step = 5 }));

            var halfStep = new float[8];   // the same step, half a step along
            Assert.Equal(1, ObraTorClass.Interpolate(xa, wl, halfStep, new typ_wlinfo { start = 402.5f, end = 437.5f, step = 5 }));
            for (int i = 0; i < 8; i++)
                Assert.Equal(2 * (402.5 + 5 * i), halfStep[i], 2);
            var inside = new float[7];     // whole steps inside the source
            Assert.Equal(1, ObraTorClass.Interpolate(xa, wl, inside, new typ_wlinfo { start = 405, end = 435, step = 5 }));
            Assert.Equal(xa.Skip(1).Take(7), inside);

            var before = new float[9];     // near targets before the source are extrapolated, far ones left
            Assert.Equal(1, ObraTorClass.Interpolate(xa, wl, before, new typ_wlinfo { start = 380, end = 420, step = 5 }));
            // The 380 target lies four steps before the source start and stays 0, while 390
            // onwards are extrapolated; for 367.5 the first point kept is 387.5.
            Assert.Equal(0, before[0]);
            for (int i = 2; i < 9; i++)
                Assert.Equal(2 * (380 + 5 * i), before[i], 2);
            var farBefore = new float[9];
            Assert.Equal(1, ObraTorClass.Interpolate(xa, wl, farBefore, new typ_wlinfo { start = 367.5f, end = 407.5f, step = 5 }));
            Assert.Equal(0, farBefore[0]);
            for (int i = 4; i < 9; i++)
                Assert.Equal(2 * (367.5 + 5 * i), farBefore[i], 2);
        }

        [Fact]
        public void Interpolate2AndPolynomialIntFollowAPolynomial()
        {
            float[] wla = Enumerable.Range(0, 10).Select(i => 1.5f * i).ToArray();
            // y = x² − 2x on x = 0, 1.5, …, 13.5, so a polynomial interpolation reproduces it at
            // the targets in between.
            float[] ya = wla.Select(x => x * x - 2 * x).ToArray();
            float[] wlb = { 0.7f, 3f, 6.1f, 12.4f };
            var yb = new float[4];
            Assert.Equal(1, ObraTorClass.Interpolate2(wla, ya, 10, wlb, ref yb, 4));
            for (int i = 0; i < 4; i++)
                Assert.Equal(wlb[i] * wlb[i] - 2 * wlb[i], yb[i], 3);
            // With n = 3, Interpolate2 refuses the input and returns -1.
            Assert.Equal(-1, ObraTorClass.Interpolate2(wla, ya, 3, wlb, ref yb, 4));

            float y = 0, dy = 0;   // the n points of the arrays
            // Three points of y = x² give 2.5² = 6.25 at 2.5; n = 0 returns 0.
            Assert.Equal(1, ObraTorClass.PolynomialInt(new float[] { 1, 2, 3 }, new float[] { 1, 4, 9 }, 3, 2.5f, ref y, ref dy));
            Assert.Equal(6.25f, y, 4);
            Assert.Equal(0, ObraTorClass.PolynomialInt(new float[2], new float[2], 0, 1, ref y, ref dy));
        }

        [Fact]
        public void LinearInterpolationBetweenNeighbours()
        {
            float[] wavelengths = { 0, 10, 20, 30 }, data = { 7, 100, 200, 300 };
            var result = new float[5];
            // 5 lies halfway between 7 and 100, giving 53.5; -5 and 35 lie outside 0–30.
            Assert.Equal(1, ObraTorClass.LinearInterpolation(wavelengths, data, 4, new float[] { -5, 5, 15, 25, 35 }, ref result, 5));
            Assert.Equal(new float[] { 7, 53.5f, 150, 250, 300 }, result);   // the ends take the nearest point
            // With a count of 2 only the first two targets are asked for.
            Assert.Equal(1, ObraTorClass.LinearInterpolation(wavelengths, data, 4, new float[] { 5, 25 }, ref result, 2));
            Assert.Equal(new float[] { 53.5f, 250 }, result.Take(2));
        }
    }
}
