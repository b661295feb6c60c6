using System;
using System.IO;
using System.Threading;
using DorteLio;
using IxnoTix;
using TeldeRo;

namespace ScanExample
{
    /// <summary>
    /// Opens the first DCam unit with the settings of Example.ini, takes one complete scan with
    /// its wavelength calibration, saves it as a spectral file and prints its figures.
    /// </summary>
    class Program
    {
        static void Main(string[] args)
        {
            string dir = AppDomain.CurrentDomain.BaseDirectory;
            var log = new LoggerClass("ScanExample");

            var radoma = new Radoma1220Class(0);
            radoma.LoadSettings(Path.Combine(dir, "Example.ini"));
            radoma.OpenComm();
            log.LogLine("opened " + radoma.GetName() + " with " + radoma.SettingsFilename);

            RadomaDataClass data = radoma.CompleteScan(radoma.ScanSettings);
            string filename = Path.Combine(dir, "ExampleScan.sp");
            data.SaveAs(filename);
            log.LogLine("saved " + data.iLength + " points, " + data.MinWavelength().ToString("0.0") + " to "
                + data.MaxWavelength().ToString("0.0") + " " + data.WaveUnits + ", in " + filename);

            typ_arraystats_basic stats = data.stats();
            log.LogLine("integration time " + data.integrationMs.ToString("0.000") + " ms: min " + stats.min.ToString("0")
                + ", max " + stats.max.ToString("0") + " at " + data.Wavelengths[data.maxAtNdx].ToString("0.0") + " "
                + data.WaveUnits + ", mean " + stats.mean.ToString("0.0") + " " + data.AmpUnits);
            radoma.CloseComm();
            Thread.Sleep(200); // the logger writes its file in the background
        }
    }
}
