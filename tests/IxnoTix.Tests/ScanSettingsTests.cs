using System.IO;
using DorteLio;
using IxnoTix;
using Xunit;

namespace IxnoTix.Tests
{
    public class ScanSettingsTests
    {
        [Fact]
        public void ScanSettingsSectionWrittenToAnIniFileReadsBackTheSame()
        {
            string path = Path.Combine(Path.GetTempPath(), "scansettings-" + Path.GetRandomFileName() + ".ini");
            var written = new RadomaScanSettingsClass
            {
                RunAutoIT = true, MaximumCount = 60000, MinimumCount = 30000, IntegrationTime = 12.5F,
                MinimumIntegrationTime = 2F, MaximumIntegrationTime = 800F, CollectBackground = true,
                SubtractBackground = true, ShutterDelayMs = 40, ApplyCalibration = CalibrationEnum.CAL_AMP,
                ApplySpectralBandLimit = true, SpectralBandLimitStart = 400F, SpectralBandLimitEnd = 700F
            };
            var ini = new IniFile();
            written.WriteIni(ini);
            ini.WriteFile(path);

            var read = new RadomaScanSettingsClass();
            read.ReadIni(new IniFile(path));

            Assert.Equal(written.RunAutoIT, read.RunAutoIT);
            Assert.Equal(written.MaximumCount, read.MaximumCount);
            Assert.Equal(written.MinimumCount, read.MinimumCount);
            Assert.Equal(written.IntegrationTime, read.IntegrationTime);
            Assert.Equal(written.MinimumIntegrationTime, read.MinimumIntegrationTime);
            Assert.Equal(written.MaximumIntegrationTime, read.MaximumIntegrationTime);
            Assert.Equal(written.CollectBackground, read.CollectBackground);
            Assert.Equal(written.SubtractBackground, read.SubtractBackground);
            Assert.Equal(written.ShutterDelayMs, read.ShutterDelayMs);
            Assert.Equal(written.ApplyCalibration, read.ApplyCalibration);
            Assert.Equal(written.ApplySpectralBandLimit, read.ApplySpectralBandLimit);
            Assert.Equal(written.SpectralBandLimitStart, read.SpectralBandLimitStart);
            Assert.Equal(written.SpectralBandLimitEnd, read.SpectralBandLimitEnd);
            File.Delete(path);
        }
    }
}
