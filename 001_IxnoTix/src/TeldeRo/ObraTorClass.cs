using System;
using System.Collections;
using System.Collections.Generic;
using IxnoTix;

namespace TeldeRo
{
    public static class ObraTorClass
    {
        /// <summary>
        /// Computational method as follows:
        /// λ = c0 + c1∙pix1 + c2∙pix2 + c3∙pix3 +We use λ for wavelength and pix for pixel number.
        /// 
        /// </summary>
        /// <param name="polynomialCoefficients"></param>
        /// <param name="polynomialOrder"></param>
        /// <param name="pixel"></param>
        /// <returns></returns>
        public static double WavelengthForPixelFromPolyCal(Double[] polynomialCoefficients, Int32 polynomialOrder, double pixel)
        {
            double result = 0;
            // 20190416判斷空間軸是否為負數

            if (pixel < 0)
                return 0;
            for (int i = 0; (i <= polynomialOrder); i++)
            {
                result = (result + (polynomialCoefficients[i] * Math.Pow(pixel, i)));
            }
            return result;
        }


        /***********************************************************************
                     Moments 

         Given a set of data of length ndata, this routine returns the mean ave, the 
         average deviation adev, the standard deviation sdev, the variance var, the 
         skewness skew, and the kurtosis curt.

        parameters:
            [IN] float data[]       - Data index array.
            [IN] int    n;     - Number of data.
            [OUT]typ_moments moment- contain mean, averagedeviation, standarddeviation,
                                     variance, skewness and kurtosis.

        return: int 0 error, 1 normal


        ***********************************************************************/
        public static Int32 Moments(float[] data, int n, ref typ_moments moment)
        {
            float sum;
            float difference;
            float exponential;
            float var_root;
            float eps = 0.0f;

            if (n <= 0 || data == null)                    // As per, NR 2nd edition, to return error
            {
                return 0;
            }

            moment.mean = data[0];
            moment.averagedeviation = 0.0f;
            moment.standarddeviation = 0.0f;
            moment.variance = 0.0f;
            moment.skewness = 0.0f;
            moment.kurtosis = 0.0f;

            if (n == 1)                 // single value
            {
                return 1;
            }


            sum = 0.0f;

            for (int i = 0; i < n; i++)
                sum += data[i];


            moment.mean = sum / n;       // equivalent to     *ave=gsl_stats_mean(data,1,n);
            eps = 0.0f;

            for (int i = 0; i < n; i++)
            {

                difference = data[i] - moment.mean;
                moment.averagedeviation += Math.Abs(difference);
                eps += difference;
                exponential = difference * difference;
                moment.variance += exponential;
                moment.skewness += (exponential *= difference);
                moment.kurtosis += (exponential *= difference);
            }

            moment.averagedeviation /= n;
            moment.variance = (moment.variance - (eps * eps) / n) / (n - 1);
            var_root = (float)Math.Sqrt(moment.variance);
            moment.standarddeviation = var_root;                    // std. deviation

            if (0.0 < moment.variance)
            {
                moment.skewness /= (n * moment.variance * moment.standarddeviation);
                moment.kurtosis = (float)(moment.kurtosis / (n * moment.variance * moment.variance) - 3.0);
            }

            return 1;
        }




        /// <summary>
        /// Box Car Averaging
        /// </summary>
        /// <param name="data"></param>
        /// <param name="boxCarWidth"></param>
        /// <returns></returns>
        public static Int32 BoxcarAveraging(float[] data, int boxCarWidth)
        {
            if (data.Length < 2 || data.Length < (boxCarWidth * 3))
            {
                return -1;// means error
            }

            if (boxCarWidth < 2 || boxCarWidth > 10)
            {
                return -2; // means that the box car width is too wide or too thin
            }

            float[] buffer = new float[data.Length];

            for (int i = 0; i < data.Length; i++)
            {
                buffer[i] = data[i];
            }

            // Apply the BoxCar
            int offset = (int)(boxCarWidth / 2.0);


            // start at offset
            for (int i = 1; i < offset; i++)
            {
                data[i] = (float)((buffer[i - 1] + buffer[i] + buffer[i + 1]) / 3.0);
            }

            for (int i = offset; i < data.Length - offset; i++)
            {
                double sum = 0.0;
                int nSum = 0;
                for (int j = 0; j <= offset * 2; j++)
                {
                    if (i + j - offset >= 0 && i + j - offset < data.Length)
                    {
                        sum += buffer[i + j - offset];
                        ++nSum;
                    }
                }

                if (nSum > 0)
                {
                    data[i] = (float)(sum / nSum);
                }
            }

            for (int i = data.Length - offset; i < (data.Length - 1); i++)
            {
                data[i] = (float)((buffer[i - 1] + buffer[i] + buffer[i + 1]) / 3.0);
            }


            return 1;                                      // as successfully done
        }


        /// <summary>
        /// matrix multiplication
        /// </summary>
        /// <param name="aMatrix"></param>
        /// <param name="rowsA"></param>
        /// <param name="colsA"></param>
        /// <param name="bMatrix"></param>
        /// <param name="rowsB"></param>
        /// <param name="colsB"></param>
        /// <param name="cMatrix"></param>
        /// <returns></returns>
        public static Int32 MatrixMultiplication(float[] aMatrix, int rowsA, int colsA,
            float[] bMatrix, int rowsB, int colsB, float[] cMatrix)
        {
            double value = 0;

            if (colsA != rowsB)          // condition
            {
                return -1;           // means error
            }

            Array.Clear(cMatrix, 0, cMatrix.Length);                // clear 

            for (int i = 0; i < rowsA; i++)          // rows of first matrix
            {
                for (int j = 0; j < colsB; j++)
                {
                    value = 0;

                    for (int k = 0; k < colsA; k++)                     // columns of first matrix
                    {
                        value = value + aMatrix[i * colsA + k] * bMatrix[k * colsB + j];           // co-efficient values
                    }

                    cMatrix[i * colsB + j] = (float)value;
                }
            }

            return 1;                                             // done
        }




        /// <summary>
        /// Interpolate
        /// </summary>
        /// <param name="xa"></param>
        /// <param name="wl"></param>
        /// <param name="ra"></param>
        /// <param name="rwl"></param>
        /// <returns></returns>
        public static Int32 Interpolate(float[] xa, typ_wlinfo wl,
            float[] ra, typ_wlinfo rwl)
        {
            Int32 k = 0;         //int
            Int32 contador = 0;
            Int32 count;
            float[] pol_x = new float[7];
            float[] pol_y = new float[7];
            float x;              //float
            float wl_i;           //float
            float dy = 0;
            Int32 j;             // int
            Int32 m;             // int
            Int32 n;             // int
            Int32 ret;           //int


            if (rwl.WLNumPts() > 3 && wl.step == rwl.step)
            {
                wl_i = (rwl.start - wl.start) / wl.step;
                x = (wl.end - rwl.end) / wl.step;
                if (wl_i >= 0 && x >= 0)
                {
                    if ((Math.Abs(wl.start + wl.step * (int)(wl_i) - rwl.start) < 0.000001) &&
                        (Math.Abs(rwl.end + rwl.step * (int)x - wl.end) < 0.000001))
                    {
                        for (int i = (int)wl_i; i < rwl.WLNumPts() + (int)wl_i; i++)
                        {
                            ra[i - (int)wl_i] = xa[i];
                        }
                        return 1;
                    }
                }
            }

            contador = rwl.WLNumPts();
            k = wl.WLNumPts();

            if (contador < 4 || k < 4) return -1; // Not enought points for interpolation
            // in original wavelength array. 
            // As per NR book minimum 4 points required.

            for (int i = 0; i < contador; i++)
            {
                wl_i = rwl.start + rwl.step * i;
                x = (wl_i - wl.start) / wl.step;
                if (x != (int)x || x < 0 || k <= x)
                {
                    // Interpolate only if the value is not exact or lies outside the source
                    // Decide which points should we use to interpolate the data.   

                    m = (int)((wl_i - wl.start) / wl.step);
                    j = (m - 3 >= 0) ? m - 3 : 0;
                    n = (m + 3 < k) ? m + 3 : k - 1;

                    count = 0;

                    for (int index = j; index <= n; index++)
                    {
                        pol_y[count] = xa[index];
                        pol_x[count] = wl.start + wl.step * index;
                        count++;
                    }

                    ret = PolynomialInt(pol_x, pol_y, n - j + 1, wl_i,
                                                        ref ra[i], ref dy);

                }
                else
                {
                    ra[i] = xa[(int)x];
                }
            }

            return 1;

        }



        /***********************************************************************
           Interpolate2 

           For each wavelength in wlb, this routine finds the nearest wavelength in wla
           and either takes its value directly or interpolates a polynomial through
           the points around it.

          parameters:
              [IN] double wla[] - array of wavelengths corresponding to the measurements
              [IN] double ya[] - array of the values of the measurements
              [IN] int lengtha - the number of elements in the wla[] and ya[] arrays
              [IN] double wlb[] - array of wavelengths for which we wish to estimate the interpolated 
              [OUT] double yb[] - array of the interpolated values of the measurements
              [IN] int lengthb - the number of elements in the wlb[] (and yb[]) arrays

          return: int -1 error, 1 normal


          ***********************************************************************/
        public static Int32 Interpolate2(float[] wla, float[] ya, int lengtha, float[] wlb, ref float[] yb, int lengthb)
        {
            float Dy = 0;
            Int32 ret = 1;
            Int32 nearest_index = 0;    //int
            double distance;            //double

            if (lengtha < 4 || lengthb < 4)                //As per NR 2nd edition, 4 points are required.
            {
                ret = -1;
            }
            else
            {
                for (int i = 0; i < lengthb; i++)
                {
                    nearest_index = 0;
                    distance = 99999999.9;
                    //We identify the closest neighbour.
                    for (int j = 0; j < lengtha; j++)
                    {
                        if (Math.Abs(wlb[i] - wla[j]) < distance)
                        {
                            distance = Math.Abs(wlb[i] - wla[j]);
                            nearest_index = j;
                        }
                    }
                    //In case that the difference between wlb and wla are really small, we use the value in ya.
                    if (Math.Abs(wlb[i] - wla[nearest_index]) < 0.0001)
                    {
                        yb[i] = ya[nearest_index];
                    }
                    else //we interpolate the data using 6 points centered in the nearest neighbour.
                    {
                        int n1 = (nearest_index - 3 >= 0) ? nearest_index - 3 : 0;
                        int n2 = (nearest_index + 3 < lengtha) ? nearest_index + 3 : lengtha - 1;
                        ret = Math.Min(ret, PolynomialInt(new ArraySegment<float>(wla, n1, (n2 - n1) + 1),
                            new ArraySegment<float>(ya, n1, (n2 - n1) + 1),
                            (n2 - n1) + 1, wlb[i], ref yb[i], ref Dy));
                    }
                }
            }

            return ret;
        }

        /***********************************************************************
            PolynomialInt 

            Given two array are the abscissas and ordinates of a tabulated function yi = f(xi)
            and given a value x , this routine returns a value of y and an estimated error dy.
            If P(x) is the polynomial of degree N -1 such that P(xai) =yai equal, then the
            returned value y = P(x) 

           parameters:
               [IN] float xa[]    -  array with the abscissas values, should be greater than zero
               [IN] float ya[]    -  array with the ordinates values,should be greater than zero
               [IN] int n         - equal to the order+1, sizes for xa and ya.
               [IN] float x       - value to retrieve y on the xa and ya array
               [OUT] float &y     - value of the polynomial at value x.
               [OUT float &dy    - estimate of the error of the approximation


           return: int 0 error, 1 normal


           ***********************************************************************/
        public static Int32 PolynomialInt(IList<float> xa, IList<float> ya,
            Int32 n, float x, ref float y, ref float dy)
        {
            Int32 ns = 1;
            if (n < 1)
                return 0;                                 // problem

            float[] c = new float[n + 1];
            float[] d = new float[n + 1];
            float f, g, h;
            float ho;

            float dif = Math.Abs(x - xa[0]);

            for (int i = 1; i <= n; i++)
            {
                float dift;
                if ((dift = Math.Abs(x - xa[i - 1])) < dif)
                {
                    ns = i;
                    dif = dift;
                }
                c[i] = ya[i - 1];
                d[i] = ya[i - 1];
            }
            y = c[ns--];
            f = 0;
            g = 0;
            h = 0;
            ho = 0;

            for (int m = 1; m < n; m++)
            {
                for (int i = 1; i <= n - m; i++)
                {
                    f = xa[i - 1] - x;           // condition 
                    g = xa[i + m - 1] - x;
                    h = c[i + 1] - d[i];
                    ho = f - g;
                    if (Math.Abs(ho) < 1.0e-18)
                        return 0;                  // singularity given

                    ho = h / ho;
                    d[i] = g * ho;
                    c[i] = f * ho;
                }
                dy = ((2 * ns < (n - m)) ? c[ns + 1] : d[ns--]);
                y += dy;
            }

            return 1;
        }





        /***********************************************************************
            LinearInterpolation 

            With the parameters rawDataWavelengths \ rawData[i], rawDataLength of rawData[],
            interpolatedData_Z[j], interpolatedDataLength of interpolatedData_Z[],
            to get interpolatedData_Z of rawData, we use the basic
            principle of similar triangle as follows

            interpolatedData_Z        (rawData.y1 - rawData.y0)
            ------------------   =   -------------------------------
            interpolated.X            (rawData.x1 - rawData.x0)

           x0< interpolated.X  < x1

           wl_new(i-1), wl_rec(j-1), wl_rec(j)
           wl_new(i), wl_rec(j-1), wl_rec(j)
           wl_new(i+1), wl_rec(j-1), wl_rec(j)
           wl_new(i+2), wl_rec(j-1), wl_rec(j)

            where data_new is the interpolated spectra, rawData is original data

           parameters:
               [IN] float rawDataWavelengths[] - Original wavelengths index array.
               [IN] float rawData[] - Original data index array.
               [IN] int rawDataLength - Number of elements in rawData[]

               [IN] float interpolatedWavelengths[] - Interpolated wavelengths index array.
               [INOUT] float *interpolatedData[] - Interpolated data index array.
               [IN] int interpolatedDataLength - Number of elements in interpolatedData[]

           return: int -1 error, 1 normal
        ***********************************************************************/

        public static Int32 LinearInterpolation(float[] rawDataWavelengths, float[] rawData, int rawDataLength,
            float[] interpolatedWavelengths, ref float[] interpolatedData, int interpolatedDataLength)
        {
            float Y0;
            float Y1;
            float yi;
            float xi;
            float xp;
            float x;
            int i;
            int j;

            // interpolation preprocess

            for (i = 0; i < interpolatedDataLength; i++)
            {
                if (i == 0 && interpolatedWavelengths[i] < rawDataWavelengths[0])
                {
                    interpolatedData[i] = rawData[0];
                }
                else if (i == (interpolatedDataLength - 1) && interpolatedWavelengths[i] > rawDataWavelengths[rawDataLength - 1])
                {
                    interpolatedData[i] = rawData[rawDataLength - 1];
                }
                else
                {
                    for (j = 0; j < rawDataLength - 1; j++)
                    {
                        if (interpolatedWavelengths[i] >= rawDataWavelengths[j] &&
                            interpolatedWavelengths[i] <= rawDataWavelengths[j + 1])
                        {
                            if (Math.Abs(interpolatedWavelengths[i] - rawDataWavelengths[j]) < 0.0001)
                            {
                                interpolatedData[i] = rawData[j];
                                break;
                            }
                            Y0 = rawData[j];
                            Y1 = rawData[j + 1];
                            xi = rawDataWavelengths[j];
                            xp = rawDataWavelengths[j + 1];
                            x = interpolatedWavelengths[i];

                            //            yi
                            //          -------  = (Y1-Y0) / (X2-X1)
                            //            xi

                            yi = Y0 + (x - xi) / (xp - xi) * (Y1 - Y0);
                            interpolatedData[i] = yi;

                            break;
                        }
                    }
                }
            }
            return 1;
        }
    }



    public class typ_wlinfo
    {

        public float start = 0.0f;
        public float end = 0.0f;
        public float step = 0.0f;

        /// <summary>
        /// Computes the number of points of a wavelength array
        /// </summary>
        public int WLNumPts()
        {
            if (start < 0 || start > end || step < 0.0000001 || step > end) return 0;
            else
            {
                // Using a wavelength structure. 
                double t = end - start;
                double d = (t / step) + 1.001;      // avoid precision rounding.
                return (int)d;
            }
        }
    }

    // added for 3Decon file
    public class differential
    {
        public float y = 0.0f;
        public float dy = 0.0f;
    }
}
