/*
 * Exposes the native sdacq32mp.dll acquisition library to managed code through P/Invoke. Integer
 * constants supply the codes and bit flags that the native calls take, and the nested structs
 * mirror native record layouts so they can be passed by reference. Private static externs bind the
 * exported entry points with the StdCall convention, and public instance methods forward their
 * arguments unchanged and hand back the native int status. Only GetErrorCode does more, copying a
 * fixed character buffer into a managed string. The class keeps no state of its own and enforces
 * no call order, so all sequencing rests with the native library.
 */
namespace IxnoTix
{
    using System;
    using System.Runtime.InteropServices;
    using System.Text;
    
    /// <summary>
    /// Has no fields, so separate instances behave identically: every call lands on the same static
    /// externs and therefore on the one copy of the native library loaded in the process.
    /// </summary>
    public class CSDACQ32MP
    {
        /// <summary>
        /// Device or card type codes. The numbering has gaps (5 and 8 are not defined here), so a
        /// value inside 4..14 is not necessarily one of these codes; compare against the names
        /// instead of a range.
        /// </summary>
        public const int PD_PCI01V1 = 4;
        
        public const int PD_USB01 = 6;
        
        public const int PD_ETH01 = 7;
        
        public const int COE_USB11 = 9;
        
        public const int DEV_SIMUL = 10;
        
        public const int PD_PCIE01 = 11;
        
        public const int SEU_CGS = 12;
        
        public const int CME_USB = 13;
        
        public const int CFE_USB = 14;
        
        /// <summary>
        /// Written as the literal 6, so it equals PD_USB01 by value only; changing PD_USB01 would
        /// not move this default along with it.
        /// </summary>
        public const int DEFAULT_INTERFACECARD = 6;
        
        /// <summary>
        /// Codes 0, 1 and 3; no constant here uses 2.
        /// </summary>
        public const int DIN_FEE = 0;
        
        public const int DIN_DSUB = 1;
        
        public const int DIN_AUX = 3;
        
        /// <summary>
        /// Codes 3, 6, 9, 10, 11 and 14. DIN_AUX is also 3, so a bare integer does not tell which
        /// of these groups it came from.
        /// </summary>
        public const int FEE_HS = 3;
        
        public const int FEE_HSMO = 6;
        
        public const int FEE_1M_NMOS = 9;
        
        public const int FEE_1M_NIR = 10;
        
        public const int FEE_1M_CCD = 11;
        
        public const int FEE_1M_CMOS = 14;

        /// <summary>
        /// The literal 3 equals FEE_HS by value only, not by reference to that constant.
        /// </summary>
        public const int DEFAULT_FEETYPE = 3;

        /// <summary>
        /// Multiplexer type codes: 0 for none, then 4 to 7, 10 and 11.
        /// </summary>
        public const int NO_MUX = 0;

        public const int MUX_4P = 4;

        public const int MUX_8A = 5;

        public const int MUX_2OPT = 6;

        public const int MUX_FSM = 7;

        public const int MUX_O = 10;

        public const int MUX_BUILT_IN = 11;

        /// <summary>
        /// Defined through NO_MUX, so it follows that constant if it changes.
        /// </summary>
        public const int DEFAULT_MUXTYPE = NO_MUX;

        /// <summary>
        /// Sensor type codes in no numeric order, with gaps. The largest, 128, still fits the Int16
        /// sSensorType field of SENSORCONFIG_X.
        /// </summary>
        public const int SEN_PDA_HA_S390X = 0;

        public const int SEN_CCD_HA_S7030_4 = 7;

        public const int SEN_CCD_HA_S7010_1 = 8;

        public const int SEN_CCD_HA_S9840 = 23;

        public const int SEN_CCD_HA_S11071 = 24;

        public const int SEN_CCD_HA_S1115X = 25;

        public const int SEN_PDA_SU_LX_LD = 5;

        public const int SEN_PDA_HA_G92XX = 13;

        public const int SEN_PDA_HA_G9212_14 = 21;

        public const int SEN_PDA_JU_MB = 3;

        public const int SEN_PDA_HA_S12198 = 30;

        public const int SEN_PDA_HA_S11637 = 31;
        
        public const int SEN_PDA_HA_S11639 = 32;
        
        public const int SEN_PDA_HA_S13496 = 33;
        
        public const int SEN_PDA_HA_S11639_AB = 34;
        
        public const int SEN_PDA_HA_S13496_AB = 35;

        public const int SEN_SS_CZ_MMS = 16;

        public const int SEN_SS_CZ_MMS_UV = 1;

        public const int SEN_SS_CZ_MCS = 2;

        public const int SEN_SS_CZ_MCS_CCD = 17;

        public const int SEN_SS_CZ_CGS = 26;

        public const int SEN_SS_CZ_PGS_NIR_17_SUI = 14;

        public const int SEN_SS_CZ_PGS_NIR_22_HPK = 15;

        public const int SEN_SS_CZ_MMS_NIR_17 = 18;

        public const int SEN_SS_CZ_MMS_NIR_17_HR = 19;

        public const int SEN_SS_CZ_MMS_NIR_17_JU = 20;

        public const int SEN_HEAD_HA_C806X = 10;

        public const int SEN_HEAD_HA_C7221 = 4;

        public const int SEN_HEAD_HA_C702X = 9;

        public const int SEN_HEAD_HA_C704X = 6;

        public const int SEN_HEAD_HA_C5964 = 11;

        /// <summary>
        /// Shares the value 128 with PX128, though the two belong to different groups (sensor type
        /// versus pixel count).
        /// </summary>
        public const int SEN_GEN_XX_CFGFILE = 128;

        /// <summary>
        /// Pixel counts per sensor line. Even the largest, 4096, fits the Int16 sSensorLength
        /// field, whose maximum is 32767.
        /// </summary>
        public const int PX128 = 128;

        public const int PX256 = 256;

        public const int PX512 = 512;

        public const int PX532 = 532;
        
        public const int PX1024 = 1024;

        public const int PX1044 = 1044;
        
        public const int PX2048 = 2048;

        public const int PX2068 = 2068;
        
        public const int PX2080 = 2080;
        
        public const int PX4096 = 4096;

        /// <summary>
        /// Refers to PX256, so it is 256 and tracks that constant.
        /// </summary>
        public const int DEFAULT_SENSORLENGTH = PX256;

        public const int DEFAULT_SENSORROWS = 1;

        /// <summary>
        /// Mode codes for how multiplexed channels are handled; 0 is kept for the not-available
        /// case.
        /// </summary>
        public const int NOT_AVAILABLE = 0;
        
        public const int SEQUENTIELL = 1;

        public const int SIMULTAN = 2;

        /// <summary>
        /// Defined through SEQUENTIELL, so it is 1.
        /// </summary>
        public const int DEFAULT_MUXMODE = SEQUENTIELL;

        /// <summary>
        /// Channel numbers start at 1, not 0. With eight channels, the highest one, CHANNEL_8,
        /// equals MAX_CHANNEL_NUMBER_EL, so a loop over them runs from 1 to 8 inclusive.
        /// </summary>
        public const int CHANNEL_1 = 1;
        
        public const int CHANNEL_2 = 2;
        
        public const int CHANNEL_3 = 3;
        
        public const int CHANNEL_4 = 4;
        
        public const int CHANNEL_5 = 5;
        
        public const int CHANNEL_6 = 6;
        
        public const int CHANNEL_7 = 7;
        
        public const int CHANNEL_8 = 8;
        
        public const int MAX_CHANNEL_NUMBER_EL = 8;
        
        /// <summary>
        /// Upper channel count paired with the FSM codes; twice MAX_CHANNEL_NUMBER_EL.
        /// </summary>
        public const int MAX_CHANNEL_NUMBER_FSM = 16;

        /// <summary>
        /// These values are codes, not channel counts: MUX_FSM_16CH is 6, MUX_FSM_9CH is 4, and the
        /// code 5 is not defined here.
        /// </summary>
        public const int MUX_FSM_3CH = 1;

        public const int MUX_FSM_4CH = 2;

        public const int MUX_FSM_6CH = 3;

        public const int MUX_FSM_9CH = 4;

        public const int MUX_FSM_16CH = 6;

        public const int DEFAULT_AVERAGE = 1;

        /// <summary>
        /// 60000 with no unit stated in this code; the LS_DEF_TIMEOUT values below are likewise
        /// unitless here.
        /// </summary>
        public const int DEFAULT_TIMEOUTTIME = 60000;
        
        /// <summary>
        /// Two polarity codes, 0 and 1; the default further down is the 0 value.
        /// </summary>
        public const int SHUTTER_POL_POSITIV = 0;

        public const int SHUTTER_POL_NEGATIV = 1;

        public const int DEFAULT_SHUTTER_POL = SHUTTER_POL_POSITIV;

        /// <summary>
        /// Refers to CHANNEL_1, so the default channel is 1.
        /// </summary>
        public const int DEFAULT_CHANNEL_NUMBER = CHANNEL_1;
        
        /// <summary>
        /// Work mode codes. They run 1 through 13 without gaps, then jump to 48..51 for the
        /// buffered variants and to 65320 for the last one; the default further down is
        /// SyncToContScan, 3.
        /// </summary>
        public const int StartNewScanWithCleaning = 1;
        
        public const int StartNewScanWithoutCleaning = 2;
        
        public const int SyncToContScan = 3;
        
        public const int ExternalTriggerSlope = 4;
        
        public const int ExternalTriggerPulse = 5;
        
        public const int GetLastScan = 6;
        
        public const int GetBufferedScan = 7;
        
        public const int ExternalTriggerSlopeWithCleaning = 8;
        
        public const int ExternalTriggerPulseWithCleaning = 9;
        
        public const int ExternalTriggerScanSlope = 10;
        
        public const int ExternalTriggerScanPulse = 11;
        
        public const int ExternalTriggerCycleSlope_WithCleaningSync = 12;
        
        public const int ExternalTriggerCyclePulse_WithCleaningSync = 13;
        
        /// <summary>
        /// Buffered counterparts of the scan and cycle trigger modes 10 to 13, numbered from 48
        /// upward in the same order.
        /// </summary>
        public const int ExternalTriggerScanSlope_Buffered = 48;
        
        public const int ExternalTriggerScanPulse_Buffered = 49;
        
        public const int ExternalTriggerCycleSlope_Buffered = 50;
        
        public const int ExternalTriggerCyclePulse_Buffered = 51;
        
        /// <summary>
        /// Stands apart from both numeric ranges above. Any field that stores a work mode must hold
        /// at least 16-bit unsigned values to keep 65320.
        /// </summary>
        public const int CS_ExternalTrigger_WBOMS_3PointCycle = 65320;

        public const int DEFAULT_SENSOR_WORK_MODE = SyncToContScan;

        /// <summary>
        /// Single-bit flags (1, 2, 4, 16) that can be combined with bitwise OR; bit value 8 is not
        /// defined here. For example, SWM_SUPPRESS_ERROR_MESSAGES | SWM_ENABLE_EXTTRIG_RISING_EDGE
        /// gives 1 | 16 = 17.
        /// </summary>
        public const int SWM_SUPPRESS_ERROR_MESSAGES = 1;

        public const int SWM_SUPPRESS_FIFO_OVERFLOW_PROT = 2;

        public const int SWM_ENABLE_EXTTRIG_READY_SIGNAL = 4;

        public const int SWM_ENABLE_EXTTRIG_RISING_EDGE = 16;

        /// <summary>
        /// WNG_DISABLE_ALL is 0, meaning no bits set. The other three are single bits, so enabling
        /// all of them gives 1 | 2 | 4 = 7.
        /// </summary>
        public const int WNG_DISABLE_ALL = 0;

        public const int WNG_ADC_OVERFLOW = 1;

        public const int WNG_SPEC_BUFFER_OVERFLOW = 2;

        public const int WNG_FIFO_OVERFLOW = 4;

        /// <summary>
        /// Timeout values for the LS_ calls: 80000 for lamps and 1000 for the shutter, units not
        /// stated in this code.
        /// </summary>
        public const int LS_DEF_TIMEOUT_LAMPS = 80000;

        public const int LS_DEF_TIMEOUT_SHUTTER = 1000;

        /// <summary>
        /// LS_HAL_AND_D2 (3) equals LS_HAL_ONLY | LS_D2_ONLY (1 | 2), while LS_FLASH takes the
        /// separate bit 4.
        /// </summary>
        public const int LS_HAL_ONLY = 1;

        public const int LS_D2_ONLY = 2;

        public const int LS_HAL_AND_D2 = 3;

        public const int LS_FLASH = 4;

        /// <summary>
        /// Two state codes, 0 and 1.
        /// </summary>
        public const int LS_FLASH_STATE_MANUALLY = 0;

        public const int LS_FLASH_STATE_REMOTE = 1;

        /// <summary>
        /// Three shutter control codes 0..2; SCM_DEFAULT_MODE refers to SCM_DEFAULT_OPEN, so it is
        /// 0.
        /// </summary>
        public const int SCM_DEFAULT_OPEN = 0;

        public const int SCM_DEFAULT_CLOSED = 1;

        public const int SCM_DEFAULT_OPEN_V1 = 2;

        public const int SCM_DEFAULT_MODE = SCM_DEFAULT_OPEN;

        /// <summary>
        /// Three codes 1..3 with no zero value.
        /// </summary>
        public const int ELC_INTERFACE = 1;

        public const int ELC_FRONTEND = 2;

        public const int ELC_MUX = 3;

        /// <summary>
        /// Every DllImport below names this file. The runtime loads it on the first call to any
        /// extern rather than when the class is constructed, so a missing file shows up as a
        /// DllNotFoundException at that first call.
        /// </summary>
        public const string DLLFILENAME = "sdacq32mp.dll";

        /// <summary>
        /// No StructLayout attribute, so the C# default of sequential layout applies and the fields
        /// are marshalled in declaration order. Eight UInt16 values make 16 bytes, from usec up to
        /// year. SDACQMP_GetStoredTimeStamp fills it through a ref parameter.
        /// </summary>
        public struct TIMEDATE_EXT          //Date/Time of sensor channel
        {
            public UInt16 usec;
            public UInt16 msec;
            public UInt16 sec;
            public UInt16 min;
            public UInt16 hour;
            public UInt16 day;
            public UInt16 month;
            public UInt16 year;
        }

        /// <summary>
        /// The form that actually crosses to native code in SDACQMP_GetErrorCode, with the function
        /// name held as a fixed in-struct buffer. GetErrorCode copies it into the string-based
        /// LLErrorCode.
        /// </summary>
        public struct LLErrorCodeInternal      //error code of functions
        {
            public int l_errorlevel;
            public int l_errorcode;
            /// <summary>
            /// SizeConst fixes the buffer at 50 characters stored inline. GetErrorCode reads all 50
            /// and cuts the text at the first '\0', so a name with no terminator comes back as the
            /// full 50 characters.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 50)]
            public char[] str_func_name;
            public int l_errorinfo;
            public int l_interfacenumber;
        }

        /// <summary>
        /// Four Int16 fields, 8 bytes in sequential layout. HWSETTINGS_X embeds 16 of these, and
        /// SENSORPARAMS_X embeds one.
        /// </summary>
        public struct SENSORCONFIG_X      //sensorconfig
        {
	        public Int16 sSensorType;		//cf. interface file (interface.h)
	        public Int16 sSensorLength;		//length of sensor, cf. interface file (interface.h)
	        public Int16 sSensorBinAreas;
	        public Int16 sSensorPhysRows;
        }

        /// <summary>
        /// Sequential layout gives lSize at offset 0, scfConfig at 4 to 11, lReserved at 12 to 15
        /// and the five doubles of scoCoeffs at 16 to 55, 56 bytes in all. Because the doubles
        /// start on an 8-byte boundary, no padding is inserted.
        /// SDACQMP_HWConfig_ChangeSensorParamsEx2 and SDACQMP_HWConfig_GetSensorParamsEx2 both take
        /// this struct by ref.
        /// </summary>
        public struct SENSORPARAMS_X    //SensorParams
        {
	        /// <summary>
	        /// Nothing in this class sets lSize. The native call sees whatever value the caller
	        /// left here, which is 0 in a freshly created struct.
	        /// </summary>
	        public int lSize;				//sizeof(sensorbufferinfo)
	        public SENSORCONFIG_X scfConfig;
	        public int lReserved;
	        public SENSORCOEFFS_X scoCoeffs;
        }

        /// <summary>
        /// Layout: lSize at 0, four Int16 fields at 4 to 11, lReserved at 12 to 15, and 16 × 8 =
        /// 128 bytes of scSensor starting at 16, 144 bytes in all. It is passed by ref to
        /// SDACQMP_HWConfig_ParaGetHWConfigurationEx2.
        /// </summary>
        public struct HWSETTINGS_X
        {
	        public int lSize;				//sizeof(gethwsdata)
	        public Int16 sIFType;			//cf. interface file (interface.h)
	        public Int16 sFEEType;			//Type of the connected frontend
	        public Int16 sMUXType;			//Type of MUX 0..unused, 1..4Port, 2..8Port
	        public Int16 sNumSensorChannels;	//Number of valid sensorchannels
	        public int lReserved;
            /// <summary>
            /// ByValArray with SizeConst 16 marshals exactly sixteen SENSORCONFIG_X records inline
            /// instead of a pointer to them.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
            public SENSORCONFIG_X[] scSensor;		//16x SENSORCONFIG_X
        }

        /// <summary>
        /// Five doubles, 40 bytes. As a nested member of SENSORPARAMS_X it is marshalled inline
        /// rather than by pointer.
        /// </summary>
        public struct SENSORCOEFFS_X
        {
	        public double dC0;
	        public double dC1;
	        public double dC2;
	        public double dC3;
	        public double dC4;
        }

        /// <summary>
        /// Layout: lSize at 0, sNumVal and sReserrved at 4 to 7, eight Int16 addresses at 8 to 23
        /// and eight floats at 24 to 55, 56 bytes. The two arrays are parallel, so entry i of
        /// sAddress pairs with entry i of fTemperature.
        /// </summary>
        public struct TEMPERATURE_RESULTS      //temperaturesensor-information
        {
	        public int lSize;
	        public Int16 sNumVal;					//number of valid temperature addresses
	        public Int16 sReserrved;
	        /// <summary>
	        /// Both arrays are fixed at 8 slots by SizeConst, so sNumVal is read against that
	        /// capacity of 8.
	        /// </summary>
	        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
	        public Int16[] sAddress;					//temperature address
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
            public float[] fTemperature; 					//temperature values
        }

        /// <summary>
        /// Layout: two Int32 fields at 0 to 7, dRotSpeed at 8 to 15, the three Int32 entries of
        /// sPosition at 16 to 27, then lNumPulsesPerRev, lCurPosition and lReserve at 28 to 39, 40
        /// bytes. The double already sits on an 8-byte boundary, so no padding is needed.
        /// </summary>
        public struct WBOMS_UNIT_STATUS
        {
            public Int32 lSize;						// Size of this structure in byte
            public Int32 lVersion;					// Version number of this structure. Versions will start at 1.
            public Double dRotSpeed;				// Estimated rotation speed in degrees/second
            /// <summary>
            /// Despite the s prefix, the entries are Int32, and SizeConst fixes them at 3.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 3)]
            public Int32[] sPosition;                      // Identified position, one for each sensor channel (i.e. up to 3).
            public Int32 lNumPulsesPerRev;			// number of detector pulses per revolution of filters reported in last scan, -1 if not determined yet.
            public Int32 lCurPosition;				// Identified position of filter at current time.
            public Int32 lReserve;					// reserved for internal firmware use
        }

        /// <summary>
        /// Managed-side result of GetErrorCode. It is never handed to native code; GetErrorCode
        /// overwrites each field from LLErrorCodeInternal, and the name arrives as an ordinary
        /// string already cut at its terminator.
        /// </summary>
        public struct LLErrorCode   
        {
            public int l_errorlevel;
            public int l_errorcode;
            public string str_func_name;
            public int l_errorinfo;
            public int l_interfacenumber;
        }


        /// <summary>
        /// Like every extern here, it is private, uses StdCall and returns an int status. The
        /// public wrapper passes that status back without interpreting it.
        /// </summary>
        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_InitLibrary", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_InitLibrary(int lFlags, int lDeviceType, int lRes);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_UnInitLibrary", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_UnInitLibrary(int lRes);

        /// <summary>
        /// The struct goes by ref, so the native side both receives the zeroed fields and writes
        /// the result back into them.
        /// </summary>
        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_GetErrorCode", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_GetErrorCode(ref LLErrorCodeInternal p_errors);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_ErrorMessages", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_ErrorMessages(int l_errMessages);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_WarningMessagesEx", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_WarningMessagesEx(int l_warnings, int l_dialog, int l_ID);

        /// <summary>
        /// ulAddress and ulPIN are unsigned 32-bit values, so they are passed with no sign
        /// conversion.
        /// </summary>
        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_OpenOperationElectronicsDeviceEx", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_OpenOperationElectronicsDeviceEx(int l_initflags, int l_cardtype, int l_ID, uint ulAddress, uint ulPIN);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_InitializeOperationElectronics", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_InitializeOperationElectronics(int l_initflags, int l_ID);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_DeInitializeOperationElectronics", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_DeInitializeOperationElectronics(int l_ID);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_CloseOperationElectronics", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_CloseOperationElectronics(int l_ID);

        /// <summary>
        /// channel_ID is passed by ref, so the native call can write a value back into it. The same
        /// variable is the first argument of FreeRawData, ParaSetMapping,
        /// ParaSetDarkCurrentCorrectionMode, the GetStored calls and LinearizationChannel.
        /// </summary>
        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_AllocRawData", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_AllocRawData(ref int channel_ID);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_FreeRawData", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_FreeRawData(ref int channel_ID);

        /// <summary>
        /// Takes three things together: the channel_ID variable by ref, a channel number l_channel
        /// and the device value l_ID.
        /// </summary>
        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_ParaSetMapping", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_ParaSetMapping(ref int channel_ID, int l_channel, int l_ID);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_GetSpectra", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_GetSpectra(int l_ID);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_GetSpectraEx", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_GetSpectraEx(int lWithShutterCtrl, int l_ID);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_GetDarkCurrent", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_GetDarkCurrent(int l_ID);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_GetDarkCurrentWithShutter", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_GetDarkCurrentWithShutter(int l_delaytime, int l_ID);

        /// <summary>
        /// Two int counters come back through refs alongside the status, one for acquired spectra
        /// and one for lost spectra.
        /// </summary>
        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_GetBufferedSpectra", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_GetBufferedSpectra(ref int pl_AcquiredSpectra, ref int pl_LostSpectra, int l_ID);

        /// <summary>
        /// The 144-byte HWSETTINGS_X goes by ref, so the caller's struct, including its 16-entry
        /// sensor array, receives the result.
        /// </summary>
        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_HWConfig_ParaGetHWConfigurationEx2", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_HWConfig_ParaGetHWConfigurationEx2(int l_Reserved, ref HWSETTINGS_X phwsdata, int l_ID);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_ParaSetSensorWorkMode", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_ParaSetSensorWorkMode(int l_workflags, int l_sensorworkmode, int l_ID);

        /// <summary>
        /// Both limits come back as doubles through refs, in the same type that
        /// SDACQMP_ParaSetIntegrationTime takes.
        /// </summary>
        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_ParaGetIntegrationTimeLimits", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_ParaGetIntegrationTimeLimits(ref double pd_low, ref double pd_high, int l_ID);

        /// <summary>
        /// The time goes by ref, so the native side can write a value back into the caller's
        /// variable.
        /// </summary>
        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_ParaSetIntegrationTime", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_ParaSetIntegrationTime(ref double pd_inttime, int l_ID);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_ParaSetIntegrationTimeForDeleting", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_ParaSetIntegrationTimeForDeleting(ref double pd_inttime, int l_ID);

        /// <summary>
        /// The variants 2 and 3 take the time as an int by ref, unlike the double of
        /// SDACQMP_ParaSetIntegrationTime.
        /// </summary>
        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_ParaSetIntegrationTime2", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_ParaSetIntegrationTime2(ref int pl_inttime, int l_ID);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_ParaSetIntegrationTime3", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_ParaSetIntegrationTime3(ref int pl_inttime, int l_ID);

        /// <summary>
        /// Limits come back as ints, unlike the double integration time limits.
        /// </summary>
        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_ParaGetIntensityLimits", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_ParaGetIntensityLimits(ref int pl_low, ref int pl_high, int l_ID);

        /// <summary>
        /// C# long is 64 bits, so these ref long parameters pass a pointer to an 8-byte value. This
        /// applies to the average, burst, flash mode and trigger timeout calls.
        /// </summary>
        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_ParaSetAverageNumber", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_ParaSetAverageNumber(ref long pl_average, int l_ID);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_ParaGetAverageNumberLimit", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_ParaGetAverageNumberLimit(ref long pl_MaxAverage, int l_ID);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_ParaSetBurstNumber", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_ParaSetBurstNumber(ref long pl_burst, int l_ID);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_ParaGetBurstNumberLimit", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_ParaGetBurstNumberLimit(ref long pl_MaxBurst, int l_ID);

        /// <summary>
        /// Takes two plain ints and the device value; the matching getter returns its result
        /// through a ref long.
        /// </summary>
        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_ParaSetHardwareFlashMode2", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_ParaSetHardwareFlashMode2(int l_active, int l_mode, int l_ID);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_ParaGetHardwareFlashMode", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_ParaGetHardwareFlashMode(ref long pl_active, int l_ID);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_ParaSetExtTriggTimeout", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_ParaSetExtTriggTimeout(ref long pl_timeouttime, int l_ID);

        /// <summary>
        /// Addressed by channel_ID rather than by a device l_ID argument.
        /// </summary>
        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_ParaSetDarkCurrentCorrectionMode", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_ParaSetDarkCurrentCorrectionMode(ref int channel_ID, int l_darkcorr);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_ParaSetInputSource", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_ParaSetInputSource(int l_InSource, int l_ID);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_ParaSetInputLatchMode", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_ParaSetInputLatchMode(int l_flags, int l_ID);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_ParaSetShutterPolarity", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_ParaSetShutterPolarity(int l_shutterpolarity, int l_ID);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_ParaSetSpecBuffer", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_ParaSetSpecBuffer(int l_SpecBufferSize, int l_ID);

        /// <summary>
        /// Unlike the neighbouring setters, it takes no device ID; its second argument is a delay
        /// time.
        /// </summary>
        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_ParaSetShutterControlMode", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_ParaSetShutterControlMode(int l_shutter_ctrl_mode, int l_delaytime);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_ParaSetFlashPolarity", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_ParaSetFlashPolarity(int l_flashpolarity, int l_ID);

        /// <summary>
        /// Three single-output setters, each taking one level, plus SDACQMP_IOSetDigOutputs, which
        /// takes outputs and a mask together.
        /// </summary>
        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_IOSetDigOutput1", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_IOSetDigOutput1(int l_level, int l_ID);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_IOSetDigOutput2", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_IOSetDigOutput2(int l_level, int l_ID);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_IOSetDigOutput3", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_IOSetDigOutput3(int l_level, int l_ID);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_IOSetDigOutputs", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_IOSetDigOutputs(int l_outputs, int l_mask, int l_ID);

        /// <summary>
        /// The single-input getters return the level through a ref int, and SDACQMP_IOGetDigInputs
        /// adds a mask argument.
        /// </summary>
        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_IOGetDigInput1", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_IOGetDigInput1(ref int pl_polarity, int l_ID);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_IOGetDigInput2", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_IOGetDigInput2(ref int pl_polarity, int l_ID);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_IOGetDigInput3", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_IOGetDigInput3(ref int pl_polarity, int l_ID);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_IOGetDigInputs", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_IOGetDigInputs(ref int pl_inputs, int l_mask, int l_ID);

        /// <summary>
        /// Takes the mode and a channel number; l_channelnr uses the 1-based CHANNEL_ numbering
        /// defined above.
        /// </summary>
        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_ParaSetMUXMode", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_ParaSetMUXMode(int l_muxmode, int l_channelnr, int l_ID);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_ParaSetMUXActiveChannel", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_ParaSetMUXActiveChannel(int l_channelnr, int l_ID);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_SetInterfaceActive", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_SetInterfaceActive(int l_ID);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_SetInterfaceInActive", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_SetInterfaceInActive(int l_ID);

        /// <summary>
        /// double is blittable, so the marshaller pins the caller's array and the native code
        /// writes straight into it. No length travels with the pointer, so the array's size is up
        /// to the caller, and nothing in this class checks it.
        /// </summary>
        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_GetStoredRawData", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_GetStoredRawData(ref int channel_ID, [In, Out] double[] pd_data);

        /// <summary>
        /// Same as SDACQMP_GetStoredRawData, plus an l_index argument naming one entry of a burst.
        /// </summary>
        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_GetStoredRawDataBurst", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_GetStoredRawDataBurst(ref int channel_ID, int l_index, [In, Out] double[] pd_data);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_GetStoredPixelnumber", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_GetStoredPixelnumber(ref int channel_ID, [In, Out] double[] pd_data);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_GetStoredDarkcurrentData", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_GetStoredDarkcurrentData(ref int channel_ID, [In, Out] double[] pd_data);

        /// <summary>
        /// Takes only channel_ID.
        /// </summary>
        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_DeleteDarkcurrentData", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_DeleteDarkcurrentData(ref int channel_ID);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_GetStoredDarkModeSettings", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_GetStoredDarkModeSettings(ref int channel_ID, ref int pl_darkcorr_done);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_GetStoredAverageNumber", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_GetStoredAverageNumber(ref int channel_ID, ref int pl_average);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_GetStoredBurstNumber", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_GetStoredBurstNumber(ref int channel_ID, ref int pl_burst);

        /// <summary>
        /// The single stored values come back through typed refs: int for the dark mode, average
        /// and burst number, double for the integration time.
        /// </summary>
        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_GetStoredIntegrationtime", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_GetStoredIntegrationtime(ref int channel_ID, ref double pd_integrationtime);

        /// <summary>
        /// Fills three outputs at once: an int counter, the 16-byte TIMEDATE_EXT and a 64-bit
        /// unsigned relative time stamp, all selected by lIndex.
        /// </summary>
        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_GetStoredTimeStamp", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_GetStoredTimeStamp(ref int channel_ID, int lIndex, ref int plCounter, ref TIMEDATE_EXT pTimeDateExt, ref UInt64 pllTimeStampRelative_us);

        /// <summary>
        /// Four doubles come back through refs in the order min counts, max counts, min percent,
        /// max percent.
        /// </summary>
        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_GetStoredIntensity", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_GetStoredIntensity(ref int channel_ID, ref double pd_MinCounts, ref double pd_MaxCounts, ref double pd_MinPercent, ref double pd_MaxPercent);

        /// <summary>
        /// The change and get calls share the 56-byte SENSORPARAMS_X passed by ref, with a channel
        /// number and the device value.
        /// </summary>
        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_HWConfig_ChangeSensorParamsEx2", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_HWConfig_ChangeSensorParamsEx2(int l_Reserved, ref SENSORPARAMS_X pspdata, int l_channel, int l_ID);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_HWConfig_GetSensorParamsEx2", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_HWConfig_GetSensorParamsEx2(int l_Reserved, ref SENSORPARAMS_X pspdata, int l_channel, int l_ID);

        /// <summary>
        /// The change call takes three ints by value, and its get counterpart returns the same
        /// three ints through refs.
        /// </summary>
        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_HWConfig_ChangeMUXParams", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_HWConfig_ChangeMUXParams(int l_MUXType, int l_port, int l_assembly, int l_ID);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_HWConfig_GetMUXParams", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_HWConfig_GetMUXParams(ref int pl_MUXType, ref int pl_port, ref int pl_assembly, int  l_ID);

        /// <summary>
        /// Uses its own addressing with two ID values, l_IF_ID and l_LS_ID, as do all the LS_ calls
        /// below, instead of the single l_ID.
        /// </summary>
        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_LS_Initialize", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_LS_Initialize(int l_IF_ID, int l_LS_ID, int l_dummy, ref int pl_result);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_LS_OpenShutter", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_LS_OpenShutter(int l_IF_ID, int l_LS_ID, int l_timeout);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_LS_CloseShutter", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_LS_CloseShutter(int l_IF_ID, int l_LS_ID, int l_timeout);

        /// <summary>
        /// Power on and off also take l_LS, which matches the LS_HAL_ONLY to LS_FLASH codes in
        /// type, and a timeout such as LS_DEF_TIMEOUT_LAMPS.
        /// </summary>
        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_LS_PowerON", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_LS_PowerON(int l_IF_ID, int l_LS_ID, int l_LS, int l_timeout);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_LS_PowerOFF", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_LS_PowerOFF(int l_IF_ID, int l_LS_ID, int l_LS, int l_timeout);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_LS_GetShutterPosition", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_LS_GetShutterPosition(int l_IF_ID, int l_LS_ID, ref int pl_position);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_LS_GetStatus", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_LS_GetStatus(int l_IF_ID, int l_LS_ID, ref int pl_status);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_LS_GetActualTemperature", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_LS_GetActualTemperature(int l_IF_ID, int l_LS_ID, ref int pl_temperature);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_LS_SetTemperatureAlarm", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_LS_SetTemperatureAlarm(int l_IF_ID, int l_LS_ID, int l_Tos, int l_Thyst);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_LS_GetRemoteStatus", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_LS_GetRemoteStatus(int l_IF_ID, int l_LS_ID, ref int pl_rem_status);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_LS_SavePowerStatus", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_LS_SavePowerStatus(int l_IF_ID, int l_LS_ID);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_LS_ReadFlashRate", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_LS_ReadFlashRate(int l_IF_ID, int l_LS_ID, ref int pl_flashrate);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_LS_SetFlashCounter", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_LS_SetFlashCounter(int l_IF_ID, int l_LS_ID, int l_counter);

        /// <summary>
        /// byte arrays are blittable and get pinned, so reads land directly in the caller's buffer.
        /// l_bytes sets the count, and the buffer must be at least that long.
        /// </summary>
        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_I2C_Write_1", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_I2C_Write_1(int l_device_address, [In, Out] byte[] puc_wbuf, int l_bytes, int l_ID);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_I2C_Read_1", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_I2C_Read_1(int l_device_address, [In, Out] byte[] puc_rbuf, int l_bytes, int l_ID);

        /// <summary>
        /// The _N variants take an l_index in addition to the byte count.
        /// </summary>
        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_I2C_Write_N", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_I2C_Write_N(int l_device_address, [In, Out] byte[] puc_wbuf, int l_index, int l_bytes, int l_ID);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_I2C_Read_N", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_I2C_Read_N(int l_device_address, [In, Out] byte[] puc_rbuf, int l_index, int l_bytes, int l_ID);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_I2C_Programming", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_I2C_Programming(int l_device_address, [In, Out] byte[] puc_wbuf, int l_index, int l_bytes, int l_ID);

        /// <summary>
        /// The EEPROM calls take only the device address and a buffer, with no length or index, so
        /// the buffer's required size is not expressed in these signatures.
        /// </summary>
        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_I2C_Read_EEPROM", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_I2C_Read_EEPROM(int l_device_address, [In, Out] byte[] puc_rbuf, int l_ID);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_I2C_Write_EEPROM", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_I2C_Write_EEPROM(int l_device_address, [In, Out] byte[] puc_rbuf, int l_ID);

        /// <summary>
        /// Fills the 56-byte TEMPERATURE_RESULTS by ref; the single-value call returns one float
        /// through a ref instead.
        /// </summary>
        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_I2C_GetAllTemperatures", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_I2C_GetAllTemperatures(int l_reserved, ref TEMPERATURE_RESULTS p_temperature_results, int l_ID);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_I2C_GetTemperature", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_I2C_GetTemperature(int l_reserved, int l_index, ref float pf_temperature, int l_ID);

        /// <summary>
        /// Three levels of control: device-wide with l_ID, per channel with channel_ID, and per
        /// channel with a file name.
        /// </summary>
        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_Linearization", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_Linearization(int l_Enable, int l_ID);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_LinearizationChannel", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_LinearizationChannel(ref int channel_ID, int l_Enable);

        /// <summary>
        /// LPStr marshals the .NET string as a null-terminated ANSI string converted with the
        /// system code page, and a null string goes across as a null pointer.
        /// </summary>
        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_LinearizationChannelEx", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_LinearizationChannelEx(ref int channel_ID, int l_Enable,
            [MarshalAs(UnmanagedType.LPStr)] string pszFileName);

        /// <summary>
        /// Lock and unlock share the same signature, a reserved int and the device value.
        /// </summary>
        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_ParaLock", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_ParaLock(int l_Reserved, int l_ID);

        [DllImport(DLLFILENAME, EntryPoint = "SDACQMP_ParaUnlock", CallingConvention = CallingConvention.StdCall)]
        private static extern int SDACQMP_ParaUnlock(int l_Reserved, int l_ID);

        /// <summary>
        /// Fills every field of p_errors, whatever status the native call returns. Example: a
        /// buffer holding "GetSpectra" followed by '\0' gives the name "GetSpectra", and a buffer
        /// that starts with '\0' gives an empty string.
        /// </summary>
        public int GetErrorCode(ref LLErrorCode p_errors)
        {
            // Starts zeroed, with a null character array, so any field the native side does not
            // write comes back as 0.
            LLErrorCodeInternal xErrorCode = new LLErrorCodeInternal();
            StringBuilder sb = new StringBuilder();

            // On return, the marshaller fills xErrorCode.str_func_name with the 50 characters from
            // the native buffer.
            int iRet = SDACQMP_GetErrorCode(ref xErrorCode);

            // Copied one field at a time because the two structs store the name differently.
            p_errors.l_errorcode = xErrorCode.l_errorcode;
            p_errors.l_errorinfo = xErrorCode.l_errorinfo;
            p_errors.l_errorlevel = xErrorCode.l_errorlevel;
            p_errors.l_interfacenumber = xErrorCode.l_interfacenumber;
            // Appends all 50 characters, including any '\0' padding after the text.
            sb.Append(xErrorCode.str_func_name, 0, 50);
            // Split always returns at least one element, so [0] exists even when there is no '\0'.
            // In that case the whole 50-character text is kept.
            p_errors.str_func_name = sb.ToString().Split('\0')[0];

            // The native status is returned unchanged; the copied fields do not alter it.
            return iRet;
        }

        public int ErrorMessages(int l_errMessages)
        {
            return SDACQMP_ErrorMessages(l_errMessages);
        }

        public int WarningMessagesEx(int l_warnings, int l_dialog, int l_ID)
        {
            return SDACQMP_WarningMessagesEx(l_warnings, l_dialog, l_ID);
        }

        /// <summary>
        /// Forwards all three arguments unchanged; which flag or device values are valid is decided
        /// by the native library.
        /// </summary>
        public int InitLibrary(int lFlags, int lDeviceType, int lRes)
        {
            return SDACQMP_InitLibrary(lFlags, lDeviceType, lRes);
        }

        public int UnInitLibrary(int lRes)
        {
            return SDACQMP_UnInitLibrary(lRes);
        }

        /// <summary>
        /// The caller's uint values pass straight through, and the int status comes back unchanged.
        /// </summary>
        public int OpenOperationElectronicsDeviceEx(int l_initflags, int l_cardtype, int l_ID, uint ulAddress, uint ulPIN)
        {
            return SDACQMP_OpenOperationElectronicsDeviceEx(l_initflags, l_cardtype, l_ID, ulAddress, ulPIN);
        }

        public int InitializeOperationElectronics(int l_initflags, int l_ID)
        {
            return SDACQMP_InitializeOperationElectronics(l_initflags, l_ID);
        }

        public int DeInitializeOperationElectronics(int l_ID)
        {
            return SDACQMP_DeInitializeOperationElectronics(l_ID);
        }

        public int CloseOperationElectronics(int l_ID)
        {
            return SDACQMP_CloseOperationElectronics(l_ID);
        }

        /// <summary>
        /// Because channel_ID is ref at both levels, a value the native side writes reaches the
        /// caller's own variable.
        /// </summary>
        public int AllocRawData(ref int channel_ID)
        {
            return SDACQMP_AllocRawData(ref channel_ID);
        }

        public int FreeRawData(ref int channel_ID)
        {
            return SDACQMP_FreeRawData(ref channel_ID);
        }

        public int ParaSetMapping(ref int channel_ID, int l_channel, int l_ID)
        {
            return SDACQMP_ParaSetMapping(ref channel_ID, l_channel, l_ID);
        }

        public int GetSpectra(int l_ID)
        {
            return SDACQMP_GetSpectra(l_ID);
        }

        public int GetSpectraEx(int lWithShutterCtrl, int l_ID)
        {
            return SDACQMP_GetSpectraEx(lWithShutterCtrl, l_ID);
        }

        public int GetDarkCurrent(int l_ID)
        {
            return SDACQMP_GetDarkCurrent(l_ID);
        }

        public int GetDarkCurrentWithShutter(int l_delaytime, int l_ID)
        {
            return SDACQMP_GetDarkCurrentWithShutter(l_delaytime, l_ID);
        }

        /// <summary>
        /// Both counters reach the caller through the forwarded refs.
        /// </summary>
        public int GetBufferedSpectra(ref int pl_AcquiredSpectra, ref int pl_LostSpectra, int l_ID)
        {
            return SDACQMP_GetBufferedSpectra(ref pl_AcquiredSpectra, ref pl_LostSpectra, l_ID);
        }

        /// <summary>
        /// The caller's struct is updated in place through the forwarded ref.
        /// </summary>
        public int HWConfig_ParaGetHWConfigurationEx2(int l_Reserved, ref HWSETTINGS_X phwsdata, int l_ID)
        {
            return SDACQMP_HWConfig_ParaGetHWConfigurationEx2(l_Reserved, ref phwsdata, l_ID);
        }

        public int ParaSetSensorWorkMode(int l_workflags, int l_sensorworkmode, int l_ID)
        {
            return SDACQMP_ParaSetSensorWorkMode(l_workflags, l_sensorworkmode, l_ID);
        }

        public int ParaGetIntegrationTimeLimits(ref double pd_low, ref double pd_high, int l_ID)
        {
            return SDACQMP_ParaGetIntegrationTimeLimits(ref pd_low, ref pd_high, l_ID);
        }

        public int ParaSetIntegrationTime(ref double pd_inttime, int l_ID)
        {
            return SDACQMP_ParaSetIntegrationTime(ref pd_inttime, l_ID);
        }

        public int ParaSetIntegrationTimeForDeleting(ref double pd_inttime, int l_ID)
        {
            return SDACQMP_ParaSetIntegrationTimeForDeleting(ref pd_inttime, l_ID);
        }

        public int ParaSetIntegrationTime2(ref int pl_inttime, int l_ID)
        {
            return SDACQMP_ParaSetIntegrationTime2(ref pl_inttime, l_ID);
        }

        public int ParaSetIntegrationTime3(ref int pl_inttime, int l_ID)
        {
            return SDACQMP_ParaSetIntegrationTime3(ref pl_inttime, l_ID);
        }

        public int ParaGetIntensityLimits(ref int pl_low, ref int pl_high, int l_ID)
        {
            return SDACQMP_ParaGetIntensityLimits(ref pl_low, ref pl_high, l_ID);
        }

        /// <summary>
        /// Takes a long to match the extern's 64-bit ref parameter; passing an int variable needs a
        /// separate long variable.
        /// </summary>
        public int ParaSetAverageNumber(ref long pl_average, int l_ID)
        {
            return SDACQMP_ParaSetAverageNumber(ref pl_average, l_ID);
        }

        public int ParaGetAverageNumberLimit(ref long pl_MaxAverage, int l_ID)
        {
            return SDACQMP_ParaGetAverageNumberLimit(ref pl_MaxAverage, l_ID);
        }

        public int ParaSetBurstNumber(ref long pl_burst, int l_ID)
        {
            return SDACQMP_ParaSetBurstNumber(ref pl_burst, l_ID);
        }

        public int ParaGetBurstNumberLimit(ref long pl_MaxBurst, int l_ID)
        {
            return SDACQMP_ParaGetBurstNumberLimit(ref pl_MaxBurst, l_ID);
        }

        public int ParaSetHardwareFlashMode2(int l_active, int l_mode, int l_ID)
        {
            return SDACQMP_ParaSetHardwareFlashMode2(l_active, l_mode, l_ID);
        }

        public int ParaGetHardwareFlashMode(ref long pl_active, int l_ID)
        {
            return SDACQMP_ParaGetHardwareFlashMode(ref pl_active, l_ID);
        }

        public int ParaSetExtTriggTimeout(ref long pl_timeouttime, int l_ID)
        {
            return SDACQMP_ParaSetExtTriggTimeout(ref pl_timeouttime, l_ID);
        }

        /// <summary>
        /// Takes channel_ID rather than a device ID, matching the extern.
        /// </summary>
        public int ParaSetDarkCurrentCorrectionMode(ref int channel_ID, int l_darkcorr)
        {
            return SDACQMP_ParaSetDarkCurrentCorrectionMode(ref channel_ID, l_darkcorr);
        }

        public int ParaSetInputSource(int l_InSource, int l_ID)
        {
            return SDACQMP_ParaSetInputSource(l_InSource, l_ID);
        }

        public int ParaSetInputLatchMode(int l_flags, int l_ID)
        {
            return SDACQMP_ParaSetInputLatchMode(l_flags, l_ID);
        }

        public int ParaSetShutterPolarity(int l_shutterpolarity, int l_ID)
        {
            return SDACQMP_ParaSetShutterPolarity(l_shutterpolarity, l_ID);
        }

        public int ParaSetSpecBuffer(int l_SpecBufferSize, int l_ID)
        {
            return SDACQMP_ParaSetSpecBuffer(l_SpecBufferSize, l_ID);
        }        

        /// <summary>
        /// Forwards both values unchanged, with no device ID, matching the extern.
        /// </summary>
        public int ParaSetShutterControlMode(int l_shutter_ctrl_mode, int l_delaytime)
        {
            return SDACQMP_ParaSetShutterControlMode(l_shutter_ctrl_mode, l_delaytime);
        }

        /// <summary>
        /// Whatever its name says, the argument is passed on to SDACQMP_ParaSetFlashPolarity.
        /// </summary>
        public int ParaSetFlashPolarity(int l_shutterpolarity, int l_ID)
        {
            return SDACQMP_ParaSetFlashPolarity(l_shutterpolarity, l_ID);
        }        

        public int IOSetDigOutput1(int l_level, int l_ID)
        {
            return SDACQMP_IOSetDigOutput1(l_level, l_ID);
        }

        public int IOSetDigOutput2(int l_level, int l_ID)
        {
            return SDACQMP_IOSetDigOutput2(l_level, l_ID);
        }

        public int IOSetDigOutput3(int l_level, int l_ID)
        {
            return SDACQMP_IOSetDigOutput3(l_level, l_ID);
        }

        public int IOSetDigOutputs(int l_outputs, int l_mask, int l_ID)
        {
            return SDACQMP_IOSetDigOutputs(l_outputs, l_mask, l_ID);
        }

        public int IOGetDigInput1(ref int pl_polarity, int l_ID)
        {
            return SDACQMP_IOGetDigInput1(ref pl_polarity, l_ID);
        }

        public int IOGetDigInput2(ref int pl_polarity, int l_ID)
        {
            return SDACQMP_IOGetDigInput2(ref pl_polarity, l_ID);
        }

        public int IOGetDigInput3(ref int pl_polarity, int l_ID)
        {
            return SDACQMP_IOGetDigInput3(ref pl_polarity, l_ID);
        }

        public int IOGetDigInputs(ref int pl_inputs, int l_mask, int l_ID)
        {
            return SDACQMP_IOGetDigInputs(ref pl_inputs, l_mask, l_ID);
        }

        public int ParaSetMUXMode(int l_muxmode, int l_channelnr, int l_ID)
        {
            return SDACQMP_ParaSetMUXMode(l_muxmode, l_channelnr, l_ID);
        }

        public int ParaSetMUXActiveChannel(int l_channelnr, int l_ID)
        {
            return SDACQMP_ParaSetMUXActiveChannel(l_channelnr, l_ID);
        }

        public int SetInterfaceActive(int l_ID)
        {
            return SDACQMP_SetInterfaceActive(l_ID);
        }

        public int SetInterfaceInActive(int l_ID)
        {
            return SDACQMP_SetInterfaceInActive(l_ID);
        }

        /// <summary>
        /// On a managed method the [In, Out] attributes change nothing; the pinning and write-back
        /// come from the extern it forwards to.
        /// </summary>
        public int GetStoredRawData(ref int channel_ID, [In, Out] double[] pd_data)
        {
            return SDACQMP_GetStoredRawData(ref channel_ID, pd_data);
        }

        public int GetStoredRawDataBurst(ref int channel_ID, int l_index, [In, Out] double[] pd_data)
        {
            return SDACQMP_GetStoredRawDataBurst(ref channel_ID, l_index, pd_data);
        }

        public int GetStoredPixelnumber(ref int channel_ID, [In, Out] double[] pd_data)
        {
            return SDACQMP_GetStoredPixelnumber(ref channel_ID, pd_data);
        }

        public int GetStoredDarkcurrentData(ref int channel_ID, [In, Out] double[] pd_data)
        {
            return SDACQMP_GetStoredDarkcurrentData(ref channel_ID, pd_data);
        }

        public int DeleteDarkcurrentData(ref int channel_ID)
        {
            return SDACQMP_DeleteDarkcurrentData(ref channel_ID);
        }

        public int GetStoredDarkModeSettings(ref int channel_ID, ref int pl_darkcorr_done)
        {
            return SDACQMP_GetStoredDarkModeSettings(ref channel_ID, ref pl_darkcorr_done);
        }

        public int GetStoredAverageNumber(ref int channel_ID, ref int pl_average)
        {
            return SDACQMP_GetStoredAverageNumber(ref channel_ID, ref pl_average);
        }

        public int GetStoredBurstNumber(ref int channel_ID, ref int pl_burst)
        {
            return SDACQMP_GetStoredBurstNumber(ref channel_ID, ref pl_burst);
        }

        public int GetStoredIntegrationtime(ref int channel_ID, ref double pd_integrationtime)
        {
            return SDACQMP_GetStoredIntegrationtime(ref channel_ID, ref pd_integrationtime);
        }

        /// <summary>
        /// All four ref outputs pass through, so the caller's TIMEDATE_EXT and counters are written
        /// in place.
        /// </summary>
        public int GetStoredTimeStamp(ref int channel_ID, int lIndex, ref int plCounter, ref TIMEDATE_EXT pTimeDateExt, ref UInt64 pllTimeStampRelative_us)
        {
            return SDACQMP_GetStoredTimeStamp(ref channel_ID, lIndex, ref plCounter, ref pTimeDateExt, ref pllTimeStampRelative_us);
        }

        public int GetStoredIntensity(ref int channel_ID, ref double pd_MinCounts, ref double pd_MaxCounts, ref double pd_MinPercent, ref double pd_MaxPercent)
        {
            return SDACQMP_GetStoredIntensity(ref channel_ID, ref pd_MinCounts, ref pd_MaxCounts, ref pd_MinPercent, ref pd_MaxPercent);
        }

        /// <summary>
        /// The SENSORPARAMS_X goes through as a ref, so any change the native side makes to it
        /// reaches the caller.
        /// </summary>
        public int HWConfig_ChangeSensorParamsEx2(int l_Reserved, ref SENSORPARAMS_X pspdata, int l_channel, int l_ID)
        {
            return SDACQMP_HWConfig_ChangeSensorParamsEx2(l_Reserved, ref pspdata, l_channel, l_ID);
        }

        public int HWConfig_GetSensorParamsEx2(int l_Reserved, ref SENSORPARAMS_X pspdata, int l_channel, int l_ID)
        {
            return SDACQMP_HWConfig_GetSensorParamsEx2(l_Reserved, ref pspdata, l_channel, l_ID);
        }

        public int HWConfig_ChangeMUXParams(int l_MUXType, int l_port, int l_assembly, int l_ID)
        {
            return SDACQMP_HWConfig_ChangeMUXParams(l_MUXType, l_port, l_assembly, l_ID);
        }

        public int HWConfig_GetMUXParams(ref int pl_MUXType, ref int pl_port, ref int pl_assembly, int l_ID)
        {
            return SDACQMP_HWConfig_GetMUXParams(ref pl_MUXType, ref pl_port, ref pl_assembly, l_ID);
        }

        /// <summary>
        /// Named without the LS_ prefix that the other light source wrappers carry, yet it forwards
        /// to SDACQMP_LS_Initialize.
        /// </summary>
        public int Initialize(int l_IF_ID, int l_LS_ID, int l_dummy, ref int pl_result)
        {
            return SDACQMP_LS_Initialize(l_IF_ID, l_LS_ID, l_dummy, ref pl_result);
        }

        public int LS_OpenShutter(int l_IF_ID, int l_LS_ID, int l_timeout)
        {
            return SDACQMP_LS_OpenShutter(l_IF_ID, l_LS_ID, l_timeout);
        }

        public int LS_CloseShutter(int l_IF_ID, int l_LS_ID, int l_timeout)
        {
            return SDACQMP_LS_CloseShutter(l_IF_ID, l_LS_ID, l_timeout);
        }

        public int LS_PowerON(int l_IF_ID, int l_LS_ID, int l_LS, int l_timeout)
        {
            return SDACQMP_LS_PowerON(l_IF_ID, l_LS_ID, l_LS, l_timeout);
        }

        public int LS_PowerOFF(int l_IF_ID, int l_LS_ID, int l_LS, int l_timeout)
        {
            return SDACQMP_LS_PowerOFF(l_IF_ID, l_LS_ID, l_LS, l_timeout);
        }

        public int LS_GetShutterPosition(int l_IF_ID, int l_LS_ID, ref int pl_position)
        {
            return SDACQMP_LS_GetShutterPosition(l_IF_ID, l_LS_ID, ref pl_position);
        }

        public int LS_GetStatus(int l_IF_ID, int l_LS_ID, ref int pl_status)
        {
            return SDACQMP_LS_GetStatus(l_IF_ID, l_LS_ID, ref pl_status);
        }

        public int LS_GetActualTemperature(int l_IF_ID, int l_LS_ID, ref int pl_temperature)
        {
            return SDACQMP_LS_GetActualTemperature(l_IF_ID, l_LS_ID, ref pl_temperature);
        }

        public int LS_SetTemperatureAlarm(int l_IF_ID, int l_LS_ID, int l_Tos, int l_Thyst)
        {
            return SDACQMP_LS_SetTemperatureAlarm(l_IF_ID, l_LS_ID, l_Tos, l_Thyst);
        }

        public int LS_GetRemoteStatus(int l_IF_ID, int l_LS_ID, ref int pl_rem_status)
        {
            return SDACQMP_LS_GetRemoteStatus(l_IF_ID, l_LS_ID, ref pl_rem_status);
        }

        public int LS_SavePowerStatus(int l_IF_ID, int l_LS_ID)
        {
            return SDACQMP_LS_SavePowerStatus(l_IF_ID, l_LS_ID);
        }

        public int LS_ReadFlashRate(int l_IF_ID, int l_LS_ID, ref int pl_flashrate)
        {
            return SDACQMP_LS_ReadFlashRate(l_IF_ID, l_LS_ID, ref pl_flashrate);
        }

        public int LS_SetFlashCounter(int l_IF_ID, int l_LS_ID, int l_counter)
        {
            return SDACQMP_LS_SetFlashCounter(l_IF_ID, l_LS_ID, l_counter);
        }

        /// <summary>
        /// Byte count and buffer go through unchanged; this wrapper does not compare l_bytes with
        /// the array length.
        /// </summary>
        public int I2C_Write_1(int l_device_address, [In, Out] byte[] puc_wbuf, int l_bytes, int l_ID)
        {
            return SDACQMP_I2C_Write_1(l_device_address, puc_wbuf, l_bytes, l_ID);
        }

        public int I2C_Read_1(int l_device_address, [In, Out] byte[] puc_rbuf, int l_bytes, int l_ID)
        {
            return SDACQMP_I2C_Read_1(l_device_address, puc_rbuf, l_bytes, l_ID);
        }

        public int I2C_Write_N(int l_device_address, [In, Out] byte[] puc_wbuf, int l_index, int l_bytes, int l_ID)
        {
            return SDACQMP_I2C_Write_N(l_device_address, puc_wbuf, l_index, l_bytes, l_ID);
        }

        public int I2C_Read_N(int l_device_address, [In, Out] byte[] puc_rbuf, int l_index, int l_bytes, int l_ID)
        {
            return SDACQMP_I2C_Read_N(l_device_address, puc_rbuf, l_index, l_bytes, l_ID);
        }

        public int I2C_Programming(int l_device_address, [In, Out] byte[] puc_wbuf, int l_index, int l_bytes, int l_ID)
        {
            return SDACQMP_I2C_Programming(l_device_address, puc_wbuf, l_index, l_bytes, l_ID);
        }

        /// <summary>
        /// The buffer is forwarded with no size argument, matching the extern.
        /// </summary>
        public int I2C_Read_EEPROM(int l_device_address, [In, Out] byte[] puc_rbuf, int l_ID)
        {
            return SDACQMP_I2C_Read_EEPROM(l_device_address, puc_rbuf, l_ID);
        }

        public int I2C_Write_EEPROM(int l_device_address, [In, Out] byte[] puc_rbuf, int l_ID)
        {
            return SDACQMP_I2C_Write_EEPROM(l_device_address, puc_rbuf, l_ID);
        }

        public int I2C_GetAllTemperatures(int l_reserved, ref TEMPERATURE_RESULTS p_temperature_results, int l_ID)
        {
            return SDACQMP_I2C_GetAllTemperatures(l_reserved, ref p_temperature_results, l_ID);
        }

        /// <summary>
        /// The value named l_address here is passed as the extern's l_index argument.
        /// </summary>
        public int I2C_GetTemperature(int l_reserved, int l_address, ref float pf_temperature, int l_ID)
        {
            return SDACQMP_I2C_GetTemperature(l_reserved, l_address, ref pf_temperature, l_ID);
        }

        public int Linearization(int l_Enable, int l_ID)
        {
            return SDACQMP_Linearization(l_Enable, l_ID);
        }

        public int LinearizationChannel(ref int channel_ID, int l_Enable)
        {
            return SDACQMP_LinearizationChannel(ref channel_ID, l_Enable);
        }

        /// <summary>
        /// The string is forwarded unchanged, and the ANSI conversion happens in the extern's
        /// marshalling.
        /// </summary>
        public int LinearizationChannelEx(ref int channel_ID, int l_Enable, string pszFileName)
        {
            return SDACQMP_LinearizationChannelEx(ref channel_ID, l_Enable, pszFileName);
        }

        /// <summary>
        /// Lock and unlock are separate calls, so a caller pairing them must issue the unlock
        /// itself; this class does not track lock state.
        /// </summary>
        public int ParaLock(int l_Reserved, int l_ID)
        {
            return SDACQMP_ParaLock(l_Reserved, l_ID);
        }

        public int ParaUnlock(int l_Reserved, int l_ID)
        {
            return SDACQMP_ParaUnlock(l_Reserved, l_ID);
        }

    }
}
