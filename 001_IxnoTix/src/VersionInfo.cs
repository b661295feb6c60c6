/*
 * Builds a version label from the executing assembly's version number: Major and Minor form the
 * "vN.M" part, and Build and Revision are turned into a build date. The code treats Build as a
 * count of days from a fixed base date and Revision as a count of two-second steps after midnight.
 * GetVersion joins both parts as "vMajor.Minor (yyyy-MM-dd)", and ToString returns the same text.
 */
using System;
using System.Reflection;

namespace IxnoTix
{
    public class VersionInfo
    {
        public static int GetMajorRevision()
        {
            Version vNum = Assembly.GetExecutingAssembly().GetName().Version;
            int iNum = vNum.Major;
            return iNum;
        }
        public static int GetMinorRevision()
        {
            Version vNum = Assembly.GetExecutingAssembly().GetName().Version;
            int iNum = vNum.Minor;
            return iNum;
        }

        public static String GetVersion()
        {
            String vString = "v" + VersionInfo.GetMajorRevision() + "." + VersionInfo.GetMinorRevision() + " (" + VersionInfo.GetBuildDttmString() + ")";

            return (vString);
        }
        public static DateTime GetBuildDttm()
        {
            Version vNum = Assembly.GetExecutingAssembly().GetName().Version;

            DateTime bDttm;
            DateTime d = new DateTime(2000, 1, 1); // start with new years, first year (2000)
            d = d.AddDays(vNum.Build); // add the build numbers (examples: 2655 -> 2007/03/05 ; 2658 -> 2007/03/08 )
            // Example: Build 10 and Revision 1800 give the base date plus 10 days and 3600
            // seconds, which is one hour into that day; only the date part reaches
            // GetBuildDttmString.
            bDttm = d.AddSeconds(vNum.Revision * 2); // add revsion times two seconds  (examples: 101833 -> 1,416.6458 15:29 ; 102661 -> 1,428.6539 15:42)

            return bDttm;
        }

        public static String GetBuildDttmString()
        {
            DateTime d = GetBuildDttm();
            // The month and day are padded to two digits, so the result always has the form
            // yyyy-MM-dd.
            return d.Year + "-" + d.Month.ToString().PadLeft(2, '0') + "-" + d.Day.ToString().PadLeft(2, '0');

        }

        public override string ToString()
        {
            return GetVersion();
        }


    }
}
