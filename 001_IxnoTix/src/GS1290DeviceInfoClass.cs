/*
 * Holds the hardware settings, sensor parameters, integration-time limits and averaging count for
 * one device. The constructor sets each structure's lSize to its marshalled size and allocates
 * sixteen sensor-config slots.
 */
using System;
using DorteLio;
using System.Runtime.InteropServices;

namespace IxnoTix
{
	public class GS1290DeviceInfoClass : DeviceInfoStruct
	{
		public CSDACQ32MP.HWSETTINGS_X hwsettings = new CSDACQ32MP.HWSETTINGS_X();
		public CSDACQ32MP.SENSORPARAMS_X sparams = new CSDACQ32MP.SENSORPARAMS_X();
		public double minIT_ms = 3;
		public double maxIT_ms = 520000.0;
		public Int64 num_averages = 1;
		public GS1290DeviceInfoClass()
		{
			hwsettings.lSize = Marshal.SizeOf (hwsettings);
			hwsettings.scSensor = new CSDACQ32MP.SENSORCONFIG_X[16];
			sparams.lSize = Marshal.SizeOf (sparams);
		}
	}
}
