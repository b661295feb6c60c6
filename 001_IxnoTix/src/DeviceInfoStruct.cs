/*
 * Holds the identity and open status of one connected spectrometer, and finds a device by serial
 * number in the static device list kept by Radoma1220Class or Radoma1290Class, chosen by a flag
 * that defaults to the 1220 list.
 */
using System.Collections.Generic;

namespace IxnoTix
{
    public class DeviceInfoStruct
    {
        public bool Is1220 = false;
        public int deviceNdx = 0;
        public int deviceID = 0;
        public int openErrcode = 0;
        public int channelId = 0;
        public string serialNum = null;

        public DeviceInfoStruct()
        {
        }
        /// <summary>
        /// Overwrites every field with the value from source, which must not be null; serialNum
        /// ends up referring to the same string instance.
        /// </summary>
        public void Copy( DeviceInfoStruct source)
        {
            Is1220 = source.Is1220;
            deviceNdx = source.deviceNdx;
            deviceID = source.deviceID;
            openErrcode = source.openErrcode;
            channelId = source.channelId;
            serialNum = source.serialNum;
        }
        /// <summary>
        /// Returns the device class's own static list rather than a copy, so changes to it are
        /// visible to that class.
        /// </summary>
        public static List<DeviceInfoStruct> GetConnectedDeviceInfo(bool use1220 = true)
        {
            if (use1220)
                return Radoma1220Class.DeviceList;
            else
                return Radoma1290Class.DeviceList;
        }
        /// <summary>
        /// Linear scan with string equality that returns the first matching entry, or null when
        /// nothing matches or the list is empty.
        /// </summary>
        public static DeviceInfoStruct FindSerialNum(string serialnumber, bool use1220 = true)
        {
            List<DeviceInfoStruct> list = GetConnectedDeviceInfo(use1220);
            for (int dev = 0; dev < list.Count; dev++)
            {
                if (list[dev].serialNum == serialnumber)
                    return list[dev];
            }
            return null;
        }
    }
}
