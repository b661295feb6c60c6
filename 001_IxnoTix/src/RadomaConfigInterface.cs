namespace IxnoTix
{
    /// <summary>
    /// Classes implementing this interface can interact with a radoma spectrometer
    /// </summary>
    public interface RadomaConfigInterface
    {
        string GetName();
        int GetDeviceId();
        int GetChannelId();

        RadomaCalibrationClass GetCalibration();
        bool IsShutterEnabled();
        void OpenShutter(bool open, int delay_ms = 0);

        void AddConfigListener(RadomaConfigListenerInterface listener);
        void notifyConfigListeners();
        RadomaDataClass SimpleScan(bool notifyListeners = true, int timeout_ms = -1);
    }

    /// <summary>
    /// Gui components will implement this interface so that they
    /// receive updates in case of spectrometer changes
    /// </summary>
    public interface RadomaConfigListenerInterface
    {
        /// <summary>
        /// typically called after a new spectrometer settings ini file has been downloaded
        /// </summary>
        void ConfigChanged();
    }

    public interface RadomaScanListenerInterface
    {
        void ScanComplete();
    }
}
