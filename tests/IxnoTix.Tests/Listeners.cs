using System;

namespace IxnoTix.Tests
{
    /// <summary>Listeners such as a program's window hands in; each calls back the test.</summary>
    public class ScanListener : RadomaScanListenerInterface
    {
        private readonly Action _told;
        public ScanListener(Action told) { _told = told; }
        public void ScanComplete() { _told(); }
    }

    public class ConfigListener : RadomaConfigListenerInterface
    {
        private readonly Action _told;
        public ConfigListener(Action told) { _told = told; }
        public void ConfigChanged() { _told(); }
    }
}
