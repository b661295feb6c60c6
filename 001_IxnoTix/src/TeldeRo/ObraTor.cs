/*
 * Declares plain value structs for array summary statistics and statistical moments, plus an
 * internal enum that names the scan modes; none of them has behaviour.
 */
namespace TeldeRo
{
    public struct typ_arraystats_basic
    {
        public float min;
        public float max;
        public float mean;
    }
    public struct typ_moments
    {
        public float mean;
        public float averagedeviation;
        public float standarddeviation;
        public float variance;
        public float skewness;
        public float kurtosis;
    }
}

namespace IxnoTix
{
    internal enum ScanModeEnum
    {
        BCKGND,
        SCAN_NOBCK,
        SCAN_WBCKSUB,
        SCAN_WBCKSUNNONEG
    }
}
