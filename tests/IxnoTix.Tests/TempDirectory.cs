using System;
using System.IO;
using Xunit;

// The tests share the simulated units and the working folder, so they run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace IxnoTix.Tests
{
    /// <summary>
    /// A new empty working folder for one test, since the code reads and writes files by relative
    /// names; the previous one is restored on Dispose.
    /// </summary>
    public sealed class TempDirectory : IDisposable
    {
        private readonly string _previous = Directory.GetCurrentDirectory();
        public readonly string FullName = Path.Combine(Path.GetTempPath(), "IxnoTixTests_" + Guid.NewGuid().ToString("N"));

        public TempDirectory()
        {
            Directory.CreateDirectory(FullName);
            Directory.SetCurrentDirectory(FullName);
        }

        public void Dispose()
        {
            Directory.SetCurrentDirectory(_previous);
            try { Directory.Delete(FullName, true); } catch (IOException) { }
        }

        /// <summary>Writes a spectral file of the given points with an integration time header.</summary>
        public static void WriteSpectrum(string filename, float[] wavelengths, float[] amplitudes, float it, string units)
        {
            var spf = new SpectralFileClass { Wavelengths = wavelengths, Amplitudes = amplitudes, Units = units };
            spf.StartWL = wavelengths[0];
            spf.EndWL = wavelengths[wavelengths.Length - 1];
            spf.additionalLines["Integration Time"] = it.ToString();
            spf.WriteFile(filename);
        }
    }
}
