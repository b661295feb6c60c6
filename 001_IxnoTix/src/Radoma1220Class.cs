/*
 * Wraps the DCamUSB native library to run a line-sensor camera. Static code initializes the
 * library once and enumerates units into a cached device list. Each instance binds to one list
 * index, opens it in OpenComm, applies defaults and then either pushes cached settings to the
 * device or reads them back. Every setter stores its value in a field first and writes to the
 * device only when DcamDeviceIsAlive reports it alive, so settings can be staged before
 * connecting. A scan is split into MultiUnitStart, which arms a capture into a shared buffer, and
 * MultiUnitFinish, which waits, strips header words and builds the data; SimpleScan runs both,
 * while the RTS and DTR lines of a serial port drive a shutter and ND filter.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Ports;

using System.Runtime.InteropServices; // DllImport

using DorteLio;
using TeldeRo;

namespace IxnoTix
{
    /// <summary>
    /// Implements the base class's scan and settings contract for one camera. The device id field
    /// starts as a device index and becomes the handle returned by DcamOpen once OpenComm runs.
    /// </summary>
    public class Radoma1220Class : RadomaClass, RadomaConfigInterface
    {
        #region DLL return code public const declarations

        /// <summary>
        /// Codes returned by DcamGetLastError and turned into text by GetCameraErrorMessage(uint).
        /// The wrappers below treat a 0 return from a Dcam call as failure and then look up one of
        /// these codes.
        /// </summary>
        public const uint dcCode_Success = 0; // Successful

        public const uint dcCode_Unknown = 1; // An unknown error has occurred

        public const uint dcCode_NoInit = 2; // Library is not initialized

        public const uint dcCode_AlreadyInit = 3; // Already in-use

        public const uint dcCode_NoDriver = 4; // No driver was found

        public const uint dcCode_NoMemory = 5; // Memory is insufficien

        public const uint dcCode_NotConnected = 6; // The device is not connected

        public const uint dcCode_InvalidParam = 9; // Invalid parameter.

        public const uint dcCode_AlreadyConnect = 20; // Already in-use.

        public const uint dcCode_DeviceDefect = 100; // The device is not functioning.

        public const uint dcCode_Overrun = 110; // Overrun has occurred.

        public const uint dcCode_Timeout = 111; // Timeout has occurred.

        public const uint dcCode_AlreadyStart = 120; // Already started.

        public const uint dcCode_CoolingOn = 200; // Already cooling control started.
        public const uint dcCode_CoolingOff = 201; // Cooling control stopped.
        public const uint dcCode_FailedCoolingCtrl = 202; // Failed comminucation to cooliing controler.

        #endregion

        #region DLL refernce

        /// <summary>
        /// Must succeed before any other Dcam call. DcamLibrary_Initialize wraps it and treats a 0
        /// return as failure.
        /// </summary>
        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamInitialize();

        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamUninitialize();

        /// <summary>
        /// Takes a device id and returns one of the dcCode_* values. IsError and
        /// GetCameraErrorMessage call it after a 0 return.
        /// </summary>
        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern uint DcamGetLastError(int nDevID);

        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamGetDeviceCount();

        /// <summary>
        /// The DLL exports this function under a C++-decorated name whose suffix differs between
        /// 32-bit and 64-bit builds. GetConnectedDeviceInfo therefore picks one of these two
        /// bindings by Environment.Is64BitProcess.
        /// </summary>
        [DllImport("DCamUSB.dll", EntryPoint = "?DcamGetDeviceCount@@YGHXZ", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamGetDeviceCount32();

        [DllImport("DCamUSB.dll", EntryPoint = "?DcamGetDeviceCount@@YAHXZ", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamGetDeviceCount64();

        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamCloseAllDevice();

        /// <summary>
        /// Takes a zero-based device index and returns a device id for all other calls. A negative
        /// value means the open failed, which is how both GetConnectedDeviceInfo and OpenComm test
        /// it.
        /// </summary>
        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamOpen(int nIndex);

        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamClose(int nDevID);

        public const int DCAM_DEVSTATE_NON = 0;
        public const int DCAM_DEVSTATE_DEVICE = 1;
        public const int DCAM_DEVSTATE_NODEVICE = 2;
        public const int DCAM_DEVSTATE_CONNECT = 3;
        public const int DCAM_DEVSTATE_BOOT = 4;

        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamGetDeviceState(int nDevID, ref int pState);

        /// <summary>
        /// Returns width and height by reference. OpenComm passes imageWidth and
        /// imageHeight straight in, and the capture buffer and spectrum length are both sized from
        /// them.
        /// </summary>
        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamGetImageSize(int nDevID, ref int pWidth, ref int pHeight);

        public const int DCAM_BITPIXEL_8 = 8;
        public const int DCAM_BITPIXEL_10 = 10;
        public const int DCAM_BITPIXEL_12 = 12;
        public const int DCAM_BITPIXEL_14 = 14;
        public const int DCAM_BITPIXEL_16 = 16;

        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamGetBitPerPixel(int nDevID, ref int pBit);

        /// <summary>
        /// SetDefaults sets the count to 1, and ReadSettingsFromHardware reads it back into
        /// FrameCount.
        /// </summary>
        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamSetMeasureDataCount(int nDevID, int nCount);

        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamGetMeasureDataCount(int nDevID, ref int pCount);

        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamGetCaptureBytes(int nDevID, ref int pBytes);

        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamGetTotalCaptureBytes(int nDevID, ref int pBytes);

        /// <summary>
        /// Arms a capture into a managed ushort buffer. MultiUnitStart keeps the buffer in a field
        /// so that MultiUnitFinish can read it after DcamWait reports completion.
        /// </summary>
        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamCaptureEx(int nDevID, ushort[] pImageBuff, int nBuffSize);


        /// <summary>
        /// DcamCaptureReverseX reads the pixel data from CCD both normal data and electoric shutter data one by one and 
        /// provides reversed data (max - data) .
        /// max is offset of Electoric shutter data.
        /// </summary>
        /// <param name="nDevID"></param>
        /// <param name="pImageBuff"></param>
        /// <param name="nBuffSize"></param>
        /// <returns></returns>
        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamCaptureReverseX(int nDevID, float[] pImageBuff, int nBuffSize);

        /// <summary>
        /// Called before each capture is armed, in CloseComm and CloseDevice, and on every unit
        /// during enumeration.
        /// </summary>
        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamStop(int nDevID);

        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamStopEx(int nDevID);

        /// <summary>
        /// DcamWait writes one of these status values into its status argument. MultiUnitFinish
        /// loops while the status is UNCOMPLETED and throws if it ends as anything but COMPLETED.
        /// </summary>
        public const int DCAM_WAITSTATUS_COMPLETED = 0;
        public const int DCAM_WAITSTATUS_UNCOMPLETED = 1;
        public const int DCAM_WAIT_INFINITE = -1;

        /// <summary>
        /// The binding's default timeout is 0. MultiUnitFinish always passes its own timeout_ms,
        /// whose default of -1 equals DCAM_WAIT_INFINITE.
        /// </summary>
        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamWait(int nDevID, ref int pStatus, int nTimeout = 0);

        /// <summary>
        /// SetSensorGain and GetSensorGain wrap this pair and throw on a 0 return.
        /// </summary>
        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamSetGain(int nDevID, int nGain);

        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamGetGain(int nDevID, ref int pGain);

        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamSetOffset(int nDevID, int nOffset);

        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamGetOffset(int nDevID, ref int pOffset);

        public const int DCAM_CCDDRVMODE_SUSPEND = 0;
        public const int DCAM_CCDDRVMODE_STANDBY = 1;

        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamSetDriveMode(int nDevID, int nMode, int nTime);

        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamGetDriveMode(int nDevID, ref int pMode);

        public const int DCAM_BINNING_AREA = 0;
        public const int DCAM_BINNING_FULL = 1;

        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamSetBinning(int nDevID, int nBinning);

        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamGetBinning(int nDevID, ref int pBinning);

        /// <summary>
        /// Several names share one number. INT, INT2, IGA_GS_INT and IGA_INT are all 0, and
        /// EXT_EDGE2, IGA_GS_EXT_EDGE and IGA_EXT_EDGE are all 5. The class's checks against
        /// DCAM_TRIGMODE_INT therefore treat every 0-valued variant as internal triggering.
        /// </summary>
        public const int DCAM_TRIGMODE_INT = 0;
        public const int DCAM_TRIGMODE_EXT_EDGE = 1;
        public const int DCAM_TRIGMODE_EXT_LEVEL = 2;
        public const int DCAM_TRIGMODE_INT2 = 0;
        public const int DCAM_TRIGMODE_EXT_EDGE2 = 5;
        public const int DCAM_TRIGMODE_EXT_LEVEL2 = 6;
        public const int DCAM_TRIGMODE_IGA_GS_INT = 0;
        public const int DCAM_TRIGMODE_IGA_GS_EXT_EDGE = 5;
        public const int DCAM_TRIGMODE_IGA_GS_EXT_GATED = 7;
        public const int DCAM_TRIGMODE_IGA_GS_EXT_ONE_SHOT = 8;
        public const int DCAM_TRIGMODE_IGA_RS_INT = 10;
        public const int DCAM_TRIGMODE_IGA_RS_EXT_EDGE = 15;
        public const int DCAM_TRIGMODE_IGA_RS_EXT_GATED = 17;
        public const int DCAM_TRIGMODE_IGA_RS_EXT_ONE_SHOT = 18;
        public const int DCAM_TRIGMODE_IGA_INT = 0;
        public const int DCAM_TRIGMODE_IGA_EXT_EDGE = 5;
        public const int DCAM_TRIGMODE_IGA_EXT_LEVEL = 6;
        public const int DCAM_TRIGMODE_IGA_EXT_GATED = 7;
        public const int DCAM_TRIGMODE_IGA_EXT_ONE_SHOT = 8;
        public const int DCAM_TRIGMODE_IGA_EXT_EDGE2 = 20;
        public const int DCAM_TRIGMODE_IGA_EXT_LEVEL2 = 21;

        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamSetTriggerMode(int nDevID, int nMode);

        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamGetTriggerMode(int nDevID, ref int pMode);

        /// <summary>
        /// SetDefaults selects DCAM_TRIGPOL_POSITIVE. The chosen polarity is cached in
        /// _TriggerPolarity and stored in the INI section.
        /// </summary>
        public const int DCAM_TRIGPOL_POSITIVE = 0;
        public const int DCAM_TRIGPOL_NEGATIVE = 1;

        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamSetTriggerPolarity(int nDevID, int nPolarity);

        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamGetTriggerPolarity(int nDevID, ref int pPolarity);

        /// <summary>
        /// Takes a count of clocks, not milliseconds. SetExposureTime converts and clamps the value
        /// before calling.
        /// </summary>
        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamSetExposureTime(int nDevID, int nTime);

        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamGetExposureTime(int nDevID, ref int pTime);

        /// <summary>
        /// DCAM_CCD_TYPE13 is the type that SetDefaults writes and that _CCDType starts with.
        /// DCAM_CCD_LISTS equals the count of types 0 to 44.
        /// </summary>
        public const int DCAM_CCD_TYPE0 = 0;
        public const int DCAM_CCD_TYPE1 = 1;
        public const int DCAM_CCD_TYPE2 = 2;
        public const int DCAM_CCD_TYPE3 = 3;
        public const int DCAM_CCD_TYPE4 = 4;
        public const int DCAM_CCD_TYPE5 = 5;
        public const int DCAM_CCD_TYPE6 = 6;
        public const int DCAM_CCD_TYPE7 = 7;
        public const int DCAM_CCD_TYPE8 = 8;
        public const int DCAM_CCD_TYPE9 = 9;
        public const int DCAM_CCD_TYPE10 = 10;
        public const int DCAM_CCD_TYPE11 = 11;
        public const int DCAM_CCD_TYPE12 = 12;
        public const int DCAM_CCD_TYPE13 = 13;
        public const int DCAM_CCD_TYPE14 = 14;
        public const int DCAM_CCD_TYPE15 = 15;
        public const int DCAM_CCD_TYPE16 = 16;
        public const int DCAM_CCD_TYPE17 = 17;
        public const int DCAM_CCD_TYPE18 = 18;
        public const int DCAM_CCD_TYPE19 = 19;
        public const int DCAM_CCD_TYPE20 = 20;
        public const int DCAM_CCD_TYPE21 = 21;
        public const int DCAM_CCD_TYPE22 = 22;
        public const int DCAM_CCD_TYPE23 = 23;
        public const int DCAM_CCD_TYPE24 = 24;
        public const int DCAM_CCD_TYPE25 = 25;
        public const int DCAM_CCD_TYPE26 = 26;
        public const int DCAM_CCD_TYPE27 = 27;
        public const int DCAM_CCD_TYPE28 = 28;
        public const int DCAM_CCD_TYPE29 = 29;
        public const int DCAM_CCD_TYPE30 = 30;
        public const int DCAM_CCD_TYPE31 = 31;
        public const int DCAM_CCD_TYPE32 = 32;
        public const int DCAM_CCD_TYPE33 = 33;
        public const int DCAM_CCD_TYPE34 = 34;
        public const int DCAM_CCD_TYPE35 = 35;
        public const int DCAM_CCD_TYPE36 = 36;
        public const int DCAM_CCD_TYPE37 = 37;
        public const int DCAM_CCD_TYPE38 = 38;
        public const int DCAM_CCD_TYPE39 = 39;
        public const int DCAM_CCD_TYPE40 = 40;
        public const int DCAM_CCD_TYPE41 = 41;
        public const int DCAM_CCD_TYPE42 = 42;
        public const int DCAM_CCD_TYPE43 = 43;
        public const int DCAM_CCD_TYPE44 = 44;
        public const int DCAM_CCD_LISTS = 45;

        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamSetCCDType(int nDevID, int nType);

        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamGetCCDType(int nDevID, ref int pType);

        /// <summary>
        /// Enum form of the electronic shutter state kept in _ElectronicShutterState. Its members
        /// have the same values, 0 and 1, as the int constants below, which are what is sent to the
        /// DLL.
        /// </summary>
        public enum CCDSHUTTEREnum
        {
            DCAM_CCDESHUTTER_OFF,
            DCAM_CCDESHUTTER_ON
        }

        public const int DCAM_CCDESHUTTER_OFF = 0;
        public const int DCAM_CCDESHUTTER_ON = 1;

        /// <summary>
        /// SetDefaults writes DCAM_OPMODE_DARKCURRENT directly through the DLL, without caching it.
        /// </summary>
        public const int DCAM_OPMODE_DARKCURRENT = 0;
        public const int DCAM_OPMODE_SATURATION = 1;

        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamSetOperatingMode(int nDevID, int nMode);

        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamGetOperatingMode(int nDevID, ref int pMode);

        /// <summary>
        /// SetDefaults switches the LED mode on through SetLEDOperatingMode.
        /// </summary>
        public const int DCAM_LEDOPMODE_OFF = 0;
        public const int DCAM_LEDOPMODE_ON = 1;

        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamSetLEDOperatingMode(int nDevID, int nMode);

        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamGetLEDOperatingMode(int nDevID, ref int pMode);

        public const int DCAM_OUTMODE_NOTOUTPUT = 0;
        public const int DCAM_OUTMODE_PLS_DT_PW = 1;
        public const int DCAM_OUTMODE_PLS_ACCUM = 2;
        public const int DCAM_OUTPOL_POSITIVE = 0;
        public const int DCAM_OUTPOL_NEGATIVE = 1;

        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamSetOutPulse(int nDevID, int nMode, int nPolarity, int nDelayTime, int nPulseWidth);

        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamGetOutPulse(int nDevID, ref int pMode, ref int pPolarity, ref int pDelayTime, ref int pPulseWidth);

        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamLoadParameters(int nDevID, int nTimeout);

        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamStoreParameters(int nDevID);

        #region Device Information

        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamGetVersion(int nDevID, byte[] szVersion, int nBuffSize);

        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamGetDriverVersion(int nDevID, byte[] szVersion, int nBuffSize);

        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamGetFirmwareVersion(int nDevID, byte[] szFirmVersion, int nBuffSize);

        public const int DCAM_DEVINF_TYPE = 0;
        public const int DCAM_DEVINF_SERIALNO = 1;
        public const int DCAM_DEVINF_VERSION = 2;

        /// <summary>
        /// nType selects which string is returned (one of the DCAM_DEVINF_* values). GetString
        /// decodes szBuff up to its first zero byte.
        /// </summary>
        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamGetDeviceInformation(int nDevID, int nType, byte[] szBuff, int nBuffSize);

        #endregion

        public const int DCAM_TRANSRATE_USB11 = 0;
        public const int DCAM_TRANSRATE_USB20 = 1;

        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamGetTransferRateType(int nDevID, ref int pType);

        public const int DCAM_TIME_UNIT_TYPE1 = 0;
        public const int DCAM_TIME_UNIT_TYPE2 = 1;
        public const int DCAM_TIME_UNIT_TYPE3 = 2;
        public const int DCAM_TIME_UNIT_TYPE4 = 3;

        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamSetStandardTimeUnit(int nDevID, int nType);

        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamGetStandardTimeUnit(int nDevID, ref int pType);

        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamSetOverClock(int nDevID, int nClock);

        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamGetOverClock(int nDevID, ref int pClock);

        /// <summary>
        /// SetMPPMode maps its bool onto these. The same _MPPMode flag also selects the exposure
        /// maximum in SetExposureTime and SetIntegrationTime; SetLineTime reads the device mode
        /// through GetMPPMode to choose its offset.
        /// </summary>
        public const int DCAM_CCDMPPMODE_OFF = 0;
        public const int DCAM_CCDMPPMODE_ON = 1;
        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamSetMPPMode(int nDevID, int nMode);

        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamGetMPPMode(int nDevID, ref int pMode);

        /// <summary>
        /// DcamSetLineTime does not return any error status in DCamUSB.dll version 20070806 or prior.
        /// </summary>
        /// <param name="nDevID"></param>
        /// <param name="nTime"></param>
        /// <returns></returns>
        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamSetLineTime(int nDevID, int nTime);

        /// <summary>
        /// DcamGetLineTime does not return any error status in DCamUSB.dll version 20070806 or prior.
        /// </summary>
        /// <param name="nDevID"></param>
        /// <param name="pTime"></param>
        /// <returns></returns>
        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamGetLineTime(int nDevID, ref int pTime);

        /// <summary>
        /// TELSALIA-1220D does not support this function but it was implemented since its silicon is supporting same function as TELSALIA-2000 Series.
        /// </summary>
        /// <param name="nDevID"></param>
        /// <param name="nType"></param>
        /// <returns></returns>
        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamSetIntegralCapacity(int nDevID, int nType);

        /// <summary>
        /// TELSALIA-1220D does not support this function but it was implemented since its silicon is supporting same function as TELSALIA-2000 Series.
        /// </summary>
        /// <param name="nDevID"></param>
        /// <param name="pType"></param>
        /// <returns></returns>
        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamGetIntegralCapacity(int nDevID, ref int pType);

        /// <summary>
        /// TELSALIA-1220D does not have a mechanical shutter and only provides electric shutter for exposure purpose.
        /// </summary>
        /// <param name="nDevID"></param>
        /// <param name="nMode"></param>
        /// <returns></returns>
        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamSetElectronicShutter(int nDevID, int nMode);

        /// <summary>
        /// TELSALIA-1220D does not have a mechanical shutter and only provides electric shutter for exposure purpose.
        /// </summary>
        /// <param name="nDevID"></param>
        /// <param name="pMode"></param>
        /// <returns></returns>
        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamGetElectronicShutter(int nDevID, ref int pMode);

        /// <summary>
        /// IsConnected treats only a return of exactly 1 as alive.
        /// </summary>
        [DllImport("DCamUSB.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DcamDeviceIsAlive(int nDevID);

        #endregion

        #region data members and properties

        /// <summary>
        /// Reallocated by MultiUnitStart to imageHeight * imageWidth words for each scan and read
        /// by MultiUnitFinish. It stays null until the first MultiUnitStart.
        /// </summary>
        private ushort[] MultiUnitBuffer;

        /// <summary>
        /// 2048 pixels. The constructor uses LastPixelPlusOne as the wavelength-calibration length.
        /// </summary>
        public const int LastPixel = 2047;
        public const int LastPixelPlusOne = LastPixel + 1;

        public bool FlashDiskInstalled = false;
        public string FlashDiskVolumeName = "TELSALIA-1220";

        /// <summary>
        /// Byte size of the buffers that receive device strings.
        /// </summary>
        private const int BUFSIZE = 100;
        public const int MILLI_TO_MICRO = 1000;

        /// <summary>
        /// Shared by all instances, so the native library is initialized once per process unless
        /// force is passed.
        /// </summary>
        protected static bool _DcamLibraryInitialized = false;
        /// <summary>
        /// With force set, the flag is cleared and DcamInitialize is called again. A 0 return
        /// leaves the flag false, so the next call retries; the failure is only logged to the
        /// console.
        /// </summary>
        public static void DcamLibrary_Initialize(bool force = false)
        {
            if (force || _DcamLibraryInitialized == false)
            {
                _DcamLibraryInitialized = false;
                int retVal = DcamInitialize();
                if (retVal == 0)
                    Console.WriteLine("Unable to initialize DcamLibrary in DcamLibrary_Initialize()");
                else
                    _DcamLibraryInitialized = true;
            }
        }

        /// <summary>
        /// Static cache of the last enumeration, shared by every instance. The DeviceList getter
        /// fills it on first use, and GetConnectedDeviceInfo replaces it on every call.
        /// </summary>
        protected static List<DeviceInfoStruct> _devList = null;
        public static List<DeviceInfoStruct> DeviceList
        {
            get
            {
                if (_devList == null)
                    _devList = GetConnectedDeviceInfo(true);
                return _devList;
            }
        }

        #endregion

        #region Radoma1220Class constructors, destructors, initializers

        /// <summary>
        /// Timestamps written by MultiUnitStart and MultiUnitFinish. dttmScanStart is the reference
        /// for the trigger timeout; the others only feed the debug timing printout.
        /// </summary>
        public DateTime dttmSimpleScanStart = DateTime.Now;
        public DateTime dttmSimpleScanDcamStop = DateTime.Now;
        public DateTime dttmSimpleScanDcamCaptureEx = DateTime.Now;
        public DateTime dttmSimpleScanWait = DateTime.Now;
        public DateTime dttmScanStart = DateTime.Now;
        public DateTime dttmScanEnd = DateTime.Now;

        /// <summary>
        /// Holds the device index from the constructor until OpenComm replaces it with the id
        /// returned by DcamOpen. Every Dcam call uses this field.
        /// </summary>
        protected int _deviceId = 0;

        /// <summary>
        /// Taken from the device list in the constructor and used to build the settings file name.
        /// It stays "0" when the index is outside the list.
        /// </summary>
        public string serialNumber = "0";
        public string cameraArrayType = null;
        public string cameraVersion = null;
        /// <summary>
        /// Filled by DcamGetImageSize in OpenComm. Until then both values are 0.
        /// </summary>
        public int imageWidth = 0;
        public int imageHeight = 0;
        public int bitSize = 0;
        /// <summary>
        /// Read back from DcamGetMeasureDataCount. SetDefaults sets the device count to 1.
        /// </summary>
        public int FrameCount = 1;

        /// <summary>
        /// ESEnabled selects how OpenShutter works. With it, opening drives the camera's electronic
        /// shutter; without it, opening drives the RTS line.
        /// </summary>
        public bool TECEnabled = false;
        public bool ESEnabled = false;

        /// <summary>
        /// Serial port whose RTS line drives the shutter and whose DTR line drives the ND filter.
        /// Its name defaults to the first port found at construction and can be replaced from the
        /// INI or the settings text file.
        /// </summary>
        public SerialPort COMPort = new SerialPort();
        public bool NDEnabled = false;
        public bool NDFilterIn = false;
        public int NDFDelay = 75;

        /// <summary>
        /// Opens each index in turn, stops any capture and reads the serial number, then closes
        /// every opened unit so the devices are free for OpenComm. Indexes whose open fails are
        /// skipped, so list positions can differ from device indexes; deviceNdx keeps the original
        /// index. A failed serial-number read still adds the entry, with openErrcode set from
        /// DcamGetLastError. The result also replaces the static cache.
        /// </summary>
        public static List<DeviceInfoStruct> GetConnectedDeviceInfo(bool echo = true)
        {
            List<DeviceInfoStruct> object_list = new List<DeviceInfoStruct>();
            try
            {
                DcamLibrary_Initialize(false);
                int nDev = 0;
                if (System.Environment.Is64BitProcess)
                    nDev = DcamGetDeviceCount64();
                else
                    nDev = DcamGetDeviceCount32();

                for (int i = 0; i < nDev; i++)
                {
                    DeviceInfoStruct devStruct = new DeviceInfoStruct();
                    devStruct.Is1220 = true;
                    devStruct.deviceNdx = i;
                    int devId = DcamOpen(i);
                    if (devId < 0)
                    {
                        continue;
                    }
                    else
                    {
                        devStruct.deviceID = devId;
                        DcamStop(devStruct.deviceID);

                        byte[] szBuff = new byte[BUFSIZE];
                        // Get serial number.
                        int ret = DcamGetDeviceInformation(devStruct.deviceID, DCAM_DEVINF_SERIALNO, szBuff, szBuff.Length);
                        if (ret == 0) devStruct.openErrcode = (int)DcamGetLastError(devStruct.deviceID);
                        devStruct.serialNum = GetString(szBuff); 

                        object_list.Add(devStruct);

                        if (echo)
                            Console.WriteLine(i + " Device ID: " + devStruct.deviceID + ", Serial #: " + devStruct.serialNum);

                    }
                }
                foreach (DeviceInfoStruct dev in object_list)
                {
                    DcamClose(dev.deviceID);
                }
                if(echo)
                    Console.WriteLine("DEBUG: There is/are " + nDev + " Radoma1220(s) connected to this computer.");
            }
            catch (Exception x)
            {
                throw x;
            }
            _devList = object_list;
            return object_list;
        }

        /// <summary>
        /// Static helper for an id already returned by DcamOpen. Exceptions from either call are
        /// logged, not rethrown.
        /// </summary>
        public static void CloseDevice(int deviceId)
        {
            try
            {
                DcamStop(deviceId);
                DcamClose(deviceId);
            }
            catch (Exception x)
            {
                Console.WriteLine("CloseDevice(" + deviceId + ")  threw " + x.Message);
            }
        }

        /// <summary>
        /// Constructor builds default settings and if filename is not null settings = data in file.
        /// </summary>
        /// <param name="filename"></param>
        public Radoma1220Class(int cameraID = 0, string filename = null)
        {
            // The device is not opened here. It is only looked up in the cached list and
            // optionally given settings from a file; negative ids throw at once.
            if (cameraID < 0)
                throw new Exception("Radoma1220Class(" + cameraID + ") device ID cannot be < 0");

            _name = "Radoma1220Class";
            calibration.calWave.Length = LastPixelPlusOne;

            _deviceId = cameraID;

            // The id is a device index, looked up in DeviceList, whose first use enumerates the
            // hardware. An index not in the list keeps the default name and serial number "0".
            DeviceInfoStruct listed = DeviceList.Find(d => d.deviceNdx == _deviceId);
            if (listed != null)
            {
                devInfo = listed;
                serialNumber = listed.serialNum;
                _name = "TELSALIA-1220[" + _deviceId + "," + serialNumber + "]";
            }

            // portnames is filled by its field initializer before this body runs, so the first
            // port found becomes the default. With no ports, the port keeps SerialPort's default
            // name.
            if (portnames.Length != 0)
                COMPort.PortName = portnames[0];

            if (filename != null)
                LoadSettings(filename);
        }

        /// <summary>
        /// Builds with index 0 and then overrides settings from the given INI section. ReadIni also
        /// writes them to the device if it already reports alive.
        /// </summary>
        public Radoma1220Class(IniFile ini, string section)
            : this(0, null)
        {
            sectionname = section;

            ReadIni(ini);
        }

        /// <summary>
        /// Opens nothing. The name is replaced by the serial number alone, dropping the bracketed
        /// form set by the chained constructor.
        /// </summary>
        public Radoma1220Class(DeviceInfoStruct info)
            : this(info.deviceNdx, null)
        {
            _name = info.serialNum;
        }

        ~Radoma1220Class()
        {
        }

        /// <summary>
        /// For example, serial 12345 gives "GS1220_12345.ini". Before a device is found the serial
        /// is "0", giving "GS1220_0.ini".
        /// </summary>
        public override string CreateSettingsFilename()
        {
            return "GS1220_" + serialNumber + ".ini";
        }

        /// <summary>
        /// Number of amplitudes per scan: the image word count minus 20. MultiUnitFinish skips 10
        /// leading words, so for a 2068 x 1 image this yields 2048 values read from words 10 to
        /// 2057.
        /// </summary>
        public override int GetSpectraSize()
        {
            return imageHeight * imageWidth - (10 + 10);
        }

        /// <summary>
        /// Closes first if the device is already alive, so calling this twice reopens the unit. The
        /// handle from DcamOpen then replaces _deviceId. The serial port is opened only when its
        /// name is among the ports found at construction and the shutter or ND filter is enabled.
        /// Listeners are notified last.
        /// </summary>
        public override void OpenComm()
        {
            if (IsConnected())
                CloseComm();

            int devId = DcamOpen(_deviceId);
            if (0 > devId)
            {
                throw new Exception("Radoma1220Class.DcamOpen(" + _deviceId + ") failed with errocode=" + devId);
            }
            _deviceId = devId;
            // imageWidth and imageHeight must be read here before any scan, since MultiUnitStart
            // sizes its buffer and GetSpectraSize its result from them.
            IsError(DcamGetImageSize(_deviceId, ref imageWidth, ref imageHeight));

            // SetDefaults runs before either branch below and caches what it writes, so the
            // settings loaded before OpenComm are kept aside. A read-back reports the defaults it
            // just wrote, while a write replaces them with the kept values.
            int gain = _SensorGain, offset = _SensorOffset, triggerMode = _TriggerMode, triggerPolarity = _TriggerPolarity;
            bool mpp = _MPPMode;
            SetDefaults();

            if (PortExists(COMPort.PortName) && (ShutterEnabled || NDEnabled))
                OpenCOMPort(COMPort.PortName);

            // if filename and id known, then initialize Radoma1220 with setting data from file.            
            if (_settingsFilename != null)
            {
                _SensorGain = gain; _SensorOffset = offset; _MPPMode = mpp; _TriggerMode = triggerMode; _TriggerPolarity = triggerPolarity;
                WriteSettingsToHardware();
            }
            else
                ReadSettingsFromHardware();

            notifyConfigListeners();
        }

        /// <summary>
        /// Stops any capture before closing the handle, then closes the serial port. _deviceId
        /// keeps the closed handle.
        /// </summary>
        public override void CloseComm()
        {
            DcamStop(_deviceId);
            DcamClose(_deviceId);  
            CloseComPort();
        }

        /// <summary>
        /// Every setter and getter uses this check to decide whether to touch the hardware or only
        /// the cached field.
        /// </summary>
        public override bool IsConnected()
        {
            return (1 == DcamDeviceIsAlive(_deviceId));
        }

        public int GetChannelId()
        {
            return 0;
        }

        public RadomaCalibrationClass GetCalibration()
        {
            return calibration;
        }

        /// <summary>
        /// Runs one capture synchronously when the device is alive. When it is not, the previous
        /// ScanData is returned unchanged, but listeners are still notified if asked. timeout_ms
        /// goes to DcamWait, where -1 is DCAM_WAIT_INFINITE.
        /// </summary>
        public override RadomaDataClass SimpleScan(bool notifyListeners=true, int timeout_ms=-1)
        {
            if (IsConnected())
            {
                MultiUnitStart();
                MultiUnitFinish(timeout_ms);
            }
            // tell anyone who wants to know that a new scan has been made
            if (notifyListeners)
                notifyScanCompleteListeners();
            return ScanData;
        }

        /// <summary>
        /// First half of a scan, which lets a caller arm the capture now and collect it later with
        /// MultiUnitFinish. It refreshes the trigger mode and integration time from the device,
        /// because MultiUnitFinish uses _TriggerMode for its timeout check and
        /// ScanSettings.IntegrationTime for the data's integrationMs. A fresh buffer is allocated
        /// on each call. DcamCaptureEx throws with the last error text when IsError reports a
        /// failure.
        /// </summary>
        public override bool MultiUnitStart()     
        {
            dttmSimpleScanStart = DateTime.Now;

            dttmScanStart = DateTime.Now;
            MultiUnitBuffer = new ushort[imageHeight * imageWidth];

            // to check trigger timeout we need to know how long an exposure will take
            GetTriggerMode();
            GetIntegrationTime();
            
            DcamStop(_deviceId);
            dttmSimpleScanDcamStop = DateTime.Now;

            if (IsError(DcamCaptureEx(_deviceId, MultiUnitBuffer, MultiUnitBuffer.Length * sizeof(ushort))))
            {
                throw new Exception("Radoma1220Class.SimpleScan() DcamCaptureEx() failed withd code: " + lastErr + ", " + GetCameraErrorMessage(lastErr));
            }
            dttmSimpleScanDcamCaptureEx = DateTime.Now;
            
            return true;
        }

        /// <summary>
        /// Must follow MultiUnitStart, because it reads the buffer that call armed. It polls
        /// DcamWait, counting in cntr the calls that returned non-zero, and then builds _RawData
        /// and ScanData from the buffer.
        /// </summary>
        public override RadomaDataClass MultiUnitFinish(int timeout_ms = -1)
        {
            int cntr = 0;
            int waitStatus = DCAM_WAITSTATUS_UNCOMPLETED;
            // A 0 return from DcamWait ends the loop whatever the status. The two checks after the
            // loop then turn a status other than COMPLETED into an exception.
            while (waitStatus == DCAM_WAITSTATUS_UNCOMPLETED)
            {
                int retVal = DcamWait(_deviceId, ref waitStatus, timeout_ms);
                if (retVal == 0)
                { // means the wait is over
                    break;
                }
                else
                { // means the wait is still going, test for trigger timeout
                    // need to check for timeout in a trigger so we don=t wait forever.
                    if (_TriggerMode != DCAM_TRIGMODE_INT)
                    {
                        // Elapsed time is measured from dttmScanStart, set in MultiUnitStart. For
                        // example, with the default TriggerTimeoutMs of 10 and a 20 ms exposure, an
                        // externally triggered wait still unfinished 31 ms after the start throws.
                        // Internal-trigger scans are never timed out here.
                        dttmScanEnd = DateTime.Now;
                        // ScanDuration and Timeout are in milliseconds
                        int ScanDuration = (int)((dttmScanEnd.Ticks - dttmScanStart.Ticks) / TimeSpan.TicksPerMillisecond);
                        if (TriggerTimeoutMs + ScanSettings.IntegrationTime < ScanDuration)
                        {
                            throw new Exception("Timeout on Triggered Scan");
                        }
                    }
                    cntr++;
                }
            } // waitStatus over
            dttmSimpleScanWait = DateTime.Now;

            if (waitStatus == DCAM_WAITSTATUS_UNCOMPLETED) throw new Exception("Radoma1220Class.SimpleScan() did not capture the entire image.");
            if (waitStatus != DCAM_WAITSTATUS_COMPLETED) throw new Exception("Radoma1220Class.SimpleScan() DcamWait() waitStatus=" + waitStatus);

            // Copies words from index 10 onward into the amplitudes. The loop stops at whichever
            // runs out first, the amplitude array or the buffer.
            _RawData = new RadomaDataClass(GetSpectraSize());
            for (int i = 0; i < _RawData.Amplitudes.Length && i + 10 < MultiUnitBuffer.Length; i++)
            {
                _RawData.Amplitudes[i] = MultiUnitBuffer[i + 10]; // 10 cameraID headers
            }

            // Uses the value MultiUnitStart read from the device just before arming the capture.
            _RawData.integrationMs = ScanSettings.IntegrationTime;

            lastErr = DcamGetLastError(_deviceId);

            _RawData.dttmEnd = DateTime.Now;
            int x;
            ScanData = new RadomaDataClass(_RawData);

            dttmScanEnd = DateTime.Now;
            // Each timing figure is milliseconds since dttmSimpleScanStart.
            if (printDebugInfo)
            {
                x = (int)((dttmScanEnd.Ticks - dttmSimpleScanStart.Ticks) / TimeSpan.TicksPerMillisecond);
                Console.WriteLine("Radoma1220.SimpleScan() " + (dttmSimpleScanDcamStop.Ticks - dttmSimpleScanStart.Ticks) / TimeSpan.TicksPerMillisecond + " ms DcamStop");
                Console.WriteLine("Radoma1220.SimpleScan() " + (dttmSimpleScanDcamCaptureEx.Ticks - dttmSimpleScanStart.Ticks) / TimeSpan.TicksPerMillisecond + " ms DcamCaptureEx");
                Console.WriteLine("Radoma1220.SimpleScan() " + (dttmSimpleScanWait.Ticks - dttmSimpleScanStart.Ticks) / TimeSpan.TicksPerMillisecond + " ms DcamWait");
                Console.WriteLine("Radoma1220.SimpleScan() " + x + " ms total, cntr=" + cntr);
                Console.WriteLine("data.it: " + this.ScanData.integrationMs.ToString("0.0") + "ms");

                Console.WriteLine("max: " + ScanData.stats().max.ToString("0.000"));
                Console.WriteLine("mean: " + ScanData.stats().mean.ToString("0.000"));
                Console.WriteLine("min: " + ScanData.stats().min.ToString("0.000"));
                // Prints four evenly spaced samples; with 2048 amplitudes these are at 0, 512,
                // 1024 and 1536.
                for (x = 0; x < ScanData.Amplitudes.Length; x += ScanData.Amplitudes.Length/4)
                    Console.Write(" " + x + ":" + ScanData.Amplitudes[x].ToString("0.0"));
                Console.WriteLine();
            }

            return ScanData;
        }
        
        public int GetDeviceId()
        {
            return _deviceId;
        }

        /// <summary>
        /// Writes a fixed starting state through the setters, so each of those values is also
        /// cached. The measure count of 1 and the dark-current operating mode go straight to the
        /// DLL and are not cached.
        /// </summary>
        public void SetDefaults()
        {
            SetLEDOperatingMode(DCAM_LEDOPMODE_ON); // DCAM_LEDOPMODE_OFF = 0;DCAM_LEDOPMODE_ON = 1;
            SetCCDType(DCAM_CCD_TYPE13); // This is the proper setting for both 1220P & 1220D.
            SetElectronicShutter(false);
            SetSensorGain(1);
            SetSensorOffset(0);
            SetMPPMode(true);
            SetTriggerMode(DCAM_TRIGMODE_INT);
            SetTriggerPolarity(DCAM_TRIGPOL_POSITIVE);
            DcamSetMeasureDataCount(_deviceId, 1);
            DcamSetOperatingMode(_deviceId, DCAM_OPMODE_DARKCURRENT);
        }

        #endregion

        #region CCD feedback

        /// <summary>
        /// Throws when not alive. Reads the device type and version strings and bit
        /// depth, then refreshes each cached setting through its getter, and finally the
        /// integration time in milliseconds.
        /// </summary>
        public override void ReadSettingsFromHardware()
        {
            if (!IsConnected())
                throw new Exception("ReadSettingsFromHardware() not connected");

            byte[] buff = new byte[BUFSIZE];
            
            IsError(DcamGetDeviceInformation(_deviceId, DCAM_DEVINF_TYPE, buff, buff.Length));
            cameraArrayType = GetString(buff);            

            IsError(DcamGetDeviceInformation(_deviceId, DCAM_DEVINF_VERSION, buff, buff.Length));
            cameraVersion = GetString(buff);

            IsError(DcamGetBitPerPixel(_deviceId, ref bitSize));            

            GetCCDType();
            GetSensorGain();
            GetSensorOffset();
            GetMPPMode();
            GetTriggerMode();
            GetTriggerPolarity();            
            GetElectronicShutter();

            DcamGetMeasureDataCount(_deviceId, ref FrameCount);

            ScanSettings.IntegrationTime = GetIntegrationTime();
        }

        /// <summary>
        /// Pushes every cached field back through its setter. The integration time goes last, and
        /// its setter ends with a throwaway scan, which then runs with gain, offset, trigger and
        /// shutter state already applied.
        /// </summary>
        public override void WriteSettingsToHardware()
        {
            if (!IsConnected())
                throw new Exception("ReadSettingsFromHardware() not connected");

            SetSensorGain(_SensorGain);
            SetSensorOffset(_SensorOffset);
            SetMPPMode(_MPPMode);
            SetTriggerMode(_TriggerMode);
            SetTriggerPolarity(_TriggerPolarity);
            OpenShutter(_bShutterIsOpen);
            SetNDFilterIn(NDFilterIn);
            SetIntegrationTime(ScanSettings.IntegrationTime);
        }

        /// <summary>
        /// Returns true only when the call returned dcCode_Success (0) and DcamGetLastError then
        /// reports a non-zero code. Any non-zero return counts as no error, and lastErr is
        /// refreshed only on a 0 return.
        /// </summary>
        protected bool IsError(int returnValue)
        {
            if (returnValue == dcCode_Success)
            {
                lastErr = DcamGetLastError(_deviceId);
                if (lastErr == 0)
                    return false;
            }
            return (returnValue == dcCode_Success);
        }

        /// <summary>
        /// Refreshes lastErr from the device before formatting it.
        /// </summary>
        public string GetCameraErrorMessage()
        {
            lastErr = DcamGetLastError(_deviceId);
            return GetCameraErrorMessage(lastErr);
        }

        #endregion

        #region INI

        /// <summary>
        /// Reads the base settings, then this class's keys from the section named by sectionname,
        /// keeping current values as defaults where one is passed. When the device is alive, the
        /// shutter is opened and all cached settings are written to the hardware, followed by a 100
        /// ms pause.
        /// </summary>
        public override void ReadIni(IniFile ini)
        {
            base.ReadIni(ini);

            FlashDiskInstalled = ini.GetBoolean(sectionname, "FlashDiskInstalled", FlashDiskInstalled);
            FlashDiskVolumeName = ini.GetString(sectionname, "FlashDiskVolumeName", FlashDiskVolumeName);

            // Unlike the other keys, the default here is "COM1" rather than the current name. A
            // section without COMPort therefore moves the port to COM1, reopening it if it is
            // open.
            string newport = ini.GetString(sectionname, "COMPort", "COM1");
            if (COMPort.PortName != newport)
            {
                if (COMPort.IsOpen)
                    OpenCOMPort(newport);
                else
                    COMPort.PortName = newport;
            }

            ShutterEnabled = ini.GetBoolean(sectionname, "ShutterEnabled", ShutterEnabled);
            TECEnabled = ini.GetBoolean(sectionname, "TECEnabled", TECEnabled);
            ESEnabled = ini.GetBoolean(sectionname, "ESEnabled", ESEnabled);
            NDEnabled = ini.GetBoolean(sectionname, "NDEnabled", NDEnabled);
            NDFilterIn = ini.GetBoolean(sectionname, "NDFilterIn", NDFilterIn);

            bAllowLineTimeToChange = ini.GetBoolean(sectionname, "AllowLineTimeToChange", bAllowLineTimeToChange);
            _SensorGain = ini.GetInteger(sectionname, "SensorGain", _SensorGain, int.MinValue, int.MaxValue);
            _SensorOffset = ini.GetInteger(sectionname, "SensorOffset", _SensorOffset, int.MinValue, int.MaxValue);
            _MPPMode = ini.GetBoolean(sectionname, "MPPMode", _MPPMode);
            _TriggerMode = ini.GetInteger(sectionname, "TriggerMode", _TriggerMode, int.MinValue, int.MaxValue);
            _TriggerPolarity = ini.GetInteger(sectionname, "TriggerPolarity", _TriggerPolarity, int.MinValue, int.MaxValue);

            if (IsConnected())
            {
                // Opening the shutter first makes WriteSettingsToHardware re-apply an open
                // shutter, since it passes _bShutterIsOpen to OpenShutter.
                OpenShutter(true);
                WriteSettingsToHardware();
                System.Threading.Thread.Sleep(100);
            }
        }

        /// <summary>
        /// Writes the keys ReadIni reads, plus the serial number and device version string. ReadIni
        /// does not read those two keys back.
        /// </summary>
        public override void WriteIni(IniFile ini)
        {
            base.WriteIni(ini);

            ini.Put(sectionname, "GS1220SerialNumber", serialNumber);
            ini.Put(sectionname, "InternalVersion", cameraVersion);
            ini.Put(sectionname, "FlashDiskInstalled", FlashDiskInstalled.ToString());
            ini.Put(sectionname, "FlashDiskVolumeName", FlashDiskVolumeName);

            ini.Put(sectionname, "SensorOffset", _SensorOffset.ToString());
            ini.Put(sectionname, "SensorGain", _SensorGain.ToString());

            ini.Put(sectionname, "COMPort", COMPort.PortName.ToString());
            ini.Put(sectionname, "ShutterEnabled", ShutterEnabled.ToString());
            ini.Put(sectionname, "TECEnabled", TECEnabled.ToString());
            ini.Put(sectionname, "ESEnabled", ESEnabled.ToString());
            ini.Put(sectionname, "NDEnabled", NDEnabled.ToString());
            ini.Put(sectionname, "NDFilterIn", NDFilterIn.ToString());

            ini.Put(sectionname, "AllowLineTimeToChange", bAllowLineTimeToChange.ToString());
            ini.Put(sectionname, "MPPMode", _MPPMode.ToString());
            ini.Put(sectionname, "TriggerMode", _TriggerMode.ToString());
            ini.Put(sectionname, "TriggerPolarity", _TriggerPolarity.ToString());
        }

        /// <summary>
        /// Reads two optional text files from the working directory whose lines have the form
        /// value;key, so strings[0] is the value and strings[1] the key. Lines that are blank,
        /// start with ';' or contain no ';' are skipped. A line that fails to parse is logged and
        /// skipped without stopping the file.
        /// </summary>
        public void ReadLightTouchSettings()
        {
            string filename = "GS1220_Settings.txt";
            if (File.Exists(filename))
            {
                using (StreamReader fs = new StreamReader(filename))
                {
                    string line;
                    while ((line = fs.ReadLine()) != null)
                    {
                        line = line.Trim();
                        if (line.Length == 0)
                            continue;
                        if (line.StartsWith(";"))
                            continue;
                        if (!line.Contains(";"))
                            continue;

                        try
                        {                            
                            string[] strings = line.Split(';');
                            if (1 < strings.Length)
                            {
                                string key = strings[1];
                                string value = strings[0];
                                // Keys here are matched by substring. For example, "512;GS1220
                                // Defective Pixel 3" sets BadPixelLocation[2] to 512, and pixel
                                // numbers past the array length are ignored.
                                if (key.Contains("GS1220 Defective Pixel"))
                                {
                                    key = key.Replace("GS1220 Defective Pixel", "").Trim();
                                    int ndx = int.Parse(key) - 1;
                                    if (ndx < BadPixelLocation.Length)
                                    {
                                        BadPixelLocation[ndx] = int.Parse(value);
                                    }                                    
                                }
                                else if (key.Contains("GS1220 Wavelength Polynomial Coefficients"))
                                {
                                    // Comma-separated coefficients fill sWPC from index 0, and
                                    // values beyond its length are dropped. UnWrapPolyCoeff runs
                                    // once all values are stored.
                                    string[] wlstrvals = value.Trim().Split(',');
                                    for (int i = 0; i < wlstrvals.Length; i++)
                                    {
                                        if (calibration.calWave.sWPC.Length <= i)
                                            break;
                                        calibration.calWave.sWPC[i] = double.Parse(wlstrvals[i]);
                                    }
                                    calibration.calWave.UnWrapPolyCoeff();
                                }
                                else if (key.Contains("GS1220 Amplitude Calibration File"))
                                {
                                    calibration.AmpCalFilename = value.Trim();
                                    calibration.LoadAmplitudeCalibration(calibration.AmpCalFilename);
                                }
                                else if (key.Contains("GS1220 Shutter ND Filter COM Port"))
                                {
                                    // The file gives only the port number, so "3" becomes "COM3".
                                    // The port is not reopened here.
                                    COMPort.PortName = "COM" + value.Trim();                                    
                                }
                                else if (key.Contains("GS1220 Shutter Installed"))
                                    ShutterEnabled = (value != "0");
                                else if (key.Contains("GS1220 ND Filter Installed"))
                                {
                                    NDEnabled = (value.Trim() == "1");
                                }
                            }
                        }
                        catch (Exception x)
                        {
                            Console.WriteLine("ReadLightTouchSettings(" + filename + ") line=" + line);
                            Console.WriteLine("threw " + x.Message);
                        }
                    }
                }
            }

            // The factory file uses exact key equality. Gain and offset go through their setters,
            // so they reach the device at once when it is alive.
            filename = "GS1220_Factory.txt";
            if (File.Exists(filename))
            {
                using (StreamReader fs = new StreamReader(filename))
                {
                    string line;
                    while ((line = fs.ReadLine()) != null)
                    {
                        line = line.Trim();
                        if (line.Length == 0)
                            continue;
                        if (line.StartsWith(";"))
                            continue;
                        if (!line.Contains(";"))
                            continue;

                        try
                        {
                            string[] strings = line.Split(';');
                            if (1 < strings.Length)
                            {
                                string key = strings[1];
                                string value = strings[0];
                                if (key == "GS1220 Gain")
                                {
                                    SetSensorGain(int.Parse(value));
                                }
                                else if (key == "GS1220 Offset")
                                {
                                    SetSensorOffset(int.Parse(value));
                                }
                            }
                        }
                        catch (Exception x)
                        {
                            Console.WriteLine("ReadLightTouchSettings(" + filename + ") line=" + line);
                            Console.WriteLine("threw " + x.Message);
                        }
                    }
                }
            }
        }

        #endregion

        #region parameter methods

        /// <summary>
        /// Captured once when the instance is created. PortExists and the constructor consult this
        /// snapshot, so ports added later are not seen.
        /// </summary>
        string[] portnames = SerialPort.GetPortNames();

        private bool PortExists(string portname)
        {
            for (int i = 0; i < portnames.Length; i++)
            {
                if (portname == portnames[i]) return true;
            }
            return false;
        }

        // Available range is from 1 to 4, and higher value bring higher gain.
        public int _SensorGain = 1;
        /// <summary>
        /// The field is updated before the device write, so after a failed write the cached gain
        /// still holds the new value. A 0 return from DcamSetGain throws with the last error text.
        /// </summary>
        public void SetSensorGain(int gain)
        {
            _SensorGain = gain;
            if (IsConnected())
            {
                if (DcamSetGain(_deviceId, gain) == 0)
                {
                    throw new Exception("Radoma1220Class.DcamSetGain() error: " + GetCameraErrorMessage());
                }
            }
        }

        /// <summary>
        /// When alive, DcamGetGain writes straight into _SensorGain; otherwise the cached value is
        /// returned.
        /// </summary>
        public int GetSensorGain()
        {
            if (IsConnected())
            {
                if (DcamGetGain(_deviceId, ref _SensorGain) == 0)
                {
                    throw new Exception("Radoma1220Class.DcamGetGain() error: " + GetCameraErrorMessage());
                }
            }
            return _SensorGain;
        }

        public int _SensorOffset = 0;
        /// <summary>
        /// Same pattern as SetSensorGain: cache first, then DcamSetOffset when alive, throwing on a
        /// 0 return.
        /// </summary>
        public void SetSensorOffset(int offset)
        {
            _SensorOffset = offset;
            if (IsConnected())
            {
                if (DcamSetOffset(_deviceId, offset) == 0)
                {
                    throw new Exception("Radoma1220Class.DcamSetOffset() error: " + GetCameraErrorMessage());
                }
            }
        }

        /// <summary>
        /// Reads into _SensorOffset when alive; otherwise returns the cache.
        /// </summary>
        public int GetSensorOffset()
        {          
            if (IsConnected())
            {
                if (DcamGetOffset(_deviceId, ref _SensorOffset) == 0)
                {
                    throw new Exception("Radoma1220Class.DcamGetOffset() error: " + GetCameraErrorMessage());
                }
            }
            return _SensorOffset;
        }

        /// <summary>
        /// Returns the raw DLL result without checking it and without caching the mode.
        /// </summary>
        public int SetLEDOperatingMode(int nMode)
        {
            return DcamSetLEDOperatingMode(_deviceId, nMode);
        }


        public bool _MPPMode = true;
        /// <summary>
        /// A 0 return is tolerated when the last error text contains "normal termination", that is,
        /// when DcamGetLastError reports dcCode_Success. Any other code throws.
        /// </summary>
        public void SetMPPMode(bool mode)
        {
            _MPPMode = mode;
            if (IsConnected())
            {
                int arg = _MPPMode ? DCAM_CCDMPPMODE_ON : DCAM_CCDMPPMODE_OFF;
                int retValue = DcamSetMPPMode(_deviceId, arg);
                if (retValue == 0)
                {
                    string errmsg = GetCameraErrorMessage();
                    if (!errmsg.ToLower().Contains("normal termination"))
                        throw new Exception("Radoma1220Class.DcamSetMPPMode() error: " + errmsg);
                }
            }
        }

        /// <summary>
        /// SetLineTime calls this on every use, so its offset follows the device value rather than
        /// the cache.
        /// </summary>
        public bool GetMPPMode()
        {
            if (IsConnected())
            {
                int mode = 0;
                if (DcamGetMPPMode(_deviceId, ref mode) == 0)
                {
                    throw new Exception("Radoma1220Class.DcamGetMPPMode() error: " + GetCameraErrorMessage());
                }
                // Any non-zero mode counts as on.
                _MPPMode = (mode != 0);
            }
            return _MPPMode;
        }

        public int _TriggerMode = 0;
        /// <summary>
        /// Compares against the device value, which GetTriggerMode also stores in _TriggerMode, and
        /// writes nothing when they match. Failure is judged by IsError, so this throws only on a 0
        /// return with a non-zero last error.
        /// </summary>
        public override void SetTriggerMode(int mode)
        {
            if (mode != GetTriggerMode())
            {
                _TriggerMode = mode;
                if (IsConnected())
                {
                    if (IsError(DcamSetTriggerMode(_deviceId, _TriggerMode)))
                    {
                        throw new Exception("Radoma1220Class.DcamSetTriggerMode() error: " + GetCameraErrorMessage());
                    }
                }
            }
        }

        public override int GetTriggerMode()
        {
            if (IsConnected())
            {
                if (IsError(DcamGetTriggerMode(_deviceId, ref _TriggerMode)))
                {
                    throw new Exception("Radoma1220Class.DcamGetTriggerMode() error: " + GetCameraErrorMessage());
                }
            }
            return _TriggerMode;
        }

        public int _TriggerPolarity = 0;
        /// <summary>
        /// Milliseconds an externally triggered wait may run, measured from MultiUnitStart, before
        /// MultiUnitFinish throws.
        /// </summary>
        public int TriggerTimeoutMs = 10;

        public override void SetTriggerPolarity(int polarity)
        {
            _TriggerPolarity = polarity;
            if (IsConnected())
            {
                if (DcamSetTriggerPolarity(_deviceId, polarity) == 0)
                {
                    throw new Exception("Radoma1220Class.DcamSetTriggerPolarity() error: " + GetCameraErrorMessage());
                }
            }
        }

        public override int GetTriggerPolarity()
        {
            if (IsConnected())
            {
                if (DcamGetTriggerPolarity(_deviceId, ref _TriggerPolarity) == 0)
                {
                    throw new Exception("Radoma1220Class.DcamGetTriggerPolarity() error: " + GetCameraErrorMessage());
                }
            }
            return _TriggerPolarity;
        }

        public int _CCDType = DCAM_CCD_TYPE13;
        public void SetCCDType(int value)
        {
            _CCDType = value;
            if (IsConnected())
            {
                if (DcamSetCCDType(_deviceId, value) == 0)
                {
                    throw new Exception("Radoma1220Class.DcamSetCCDType() error: " + GetCameraErrorMessage());
                }
            }
        }

        public int GetCCDType()
        {
            if (IsConnected())
            {
                if (DcamGetCCDType(_deviceId, ref _CCDType) == 0)
                {
                    throw new Exception("Radoma1220Class.DcamGetCCDType() error: " + GetCameraErrorMessage());
                }
            }
            return _CCDType;
        }            

        /// <summary>
        /// Cached exposure in milliseconds, always stored after conversion through a clock count.
        /// </summary>
        protected float _ExposureTime_ms = 1.0f;

        /// <summary>
        ///   1) if MPPMode = false, The exposure ns range appears to be 49ns-140ms (which is 47999999) in 49ns increments.
        ///      Normal/nonMPPMode exposure time is limited to max count - 10.  About 245 ms - 10 = 235ms where max count = 0xfffffff
        ///      = 16777215, 16777215*49ns = 822 hs = 0.82 seconds.  16777205 - 10 = 16777195 = 235.17 ms
        ///      or
        ///   2) if MPPMode = true, The exposure ns range appears to be 49ns-140ms (which is 47999999) in 49ns increments.
        ///      TMPMode exposure time is limited to max count - 2080.  16777215 - 2080 = 16775135 = 235.14 ms
        ///      
        ///   MinLineTimeClocks = 2097
        ///   MaxLineTimeClocks = 16777215
        ///   LineTimeOffsetClocksNonMPP = 9
        ///   LineTimeOffsetClocksMPP = 2080
        ///   MaxLineTimeClocksMargin = 16773038
        /// </summary>
        /// <param name="ms"></param>
        /// <returns></returns>
        public void SetExposureTime(float ms)
        {
            // Clamps the clock count to the range from EXPOSURETIME_MIN_CLOCKS to the mode maximum
            // and caches the time the clamped count represents. For example, 1 ms gives 6000
            // clocks; 0.001 ms gives 6, raised to 12 (about 0.002 ms). With MPP on, the maximum is
            // 16775135 clocks, about 2796 ms. The maximum depends on the cached _MPPMode, not a
            // fresh read.
            int maxClocks = _MPPMode ? EXPOSURETIME_MAX_CLKS_MPP : EXPOSURETIME_MAX_CLKS_NONMPP;
            int clockTics = msToClockTics(ms);
            clockTics = (clockTics < EXPOSURETIME_MIN_CLOCKS) ? EXPOSURETIME_MIN_CLOCKS : clockTics;            
            // have to allow for mppMode = 2080 = 2* 1040 clocks which is the readout time.

            // correct the IT because we cannot have an exposure longer than the readout (probably could but I am not using MPPMode correctly)
            clockTics = (maxClocks < clockTics) ? maxClocks : clockTics;
            
            if(printDebugInfo)Console.WriteLine("SetExposureTime(" + ms.ToString("0.000") + "ms (" + clockTics + " clks))...");
            _ExposureTime_ms = ClockTicstoMs(clockTics);
            if (IsConnected())
            {
                // As in SetMPPMode, a 0 return throws only when the last error is not
                // dcCode_Success.
                int retVal = DcamSetExposureTime(_deviceId, clockTics);
                if (retVal == 0)
                {
                    string errmsg = GetCameraErrorMessage();
                    if (!errmsg.ToLower().Contains("normal termination"))
                        throw new Exception("Radoma1220Class.DcamSetExposureTime() error: " + errmsg);
                }
            }
        }

        /// <summary>
        /// Reads the count from the device when alive and converts it to milliseconds; otherwise
        /// returns the cache.
        /// </summary>
        public float GetExposureTime()
        {
            if (IsConnected() )
            {
                int clockTics = msToClockTics(_ExposureTime_ms);
                if (DcamGetExposureTime(_deviceId, ref clockTics) == 0)
                {
                    throw new Exception("Radoma1220Class.GetExposureTime() error: " + GetCameraErrorMessage());
                }
                _ExposureTime_ms = ClockTicstoMs(clockTics);
            }
            return _ExposureTime_ms;
        }

        /// <summary>
        /// Cached line time in milliseconds, including the mode offset that SetLineTime adds.
        /// </summary>
        protected float _LineTime_ms = 1.0f;
        /// <summary>
        /// When false, SetIntegrationTime changes only the exposure and leaves the line time alone.
        /// </summary>
        public bool bAllowLineTimeToChange = true;

        /// <summary>
        /// Clamps the count to the range 2097 to 16777215, then adds the MPP or non-MPP offset. For
        /// example, 1 ms is 6000 clocks; with MPP off this becomes 6009, cached as about 1.0015 ms.
        /// 0.1 ms is 600 clocks, raised to 2097; with MPP on, 2080 is added, giving 4177.
        /// </summary>
        public void SetLineTime(float ms)
        {
            int clockTics = msToClockTics(ms);
            // logic copied from DcamSetLineTime().
            clockTics = (clockTics < LINETIME_MIN_CLOCKS) ? LINETIME_MIN_CLOCKS : clockTics;
            clockTics = (LINETIME_MAX_CLOCKS < clockTics) ? LINETIME_MAX_CLOCKS : clockTics;
            if (!GetMPPMode())
                clockTics += LINETIME_OFFSET_NONMPP;
            else
                clockTics += LINETIME_OFFSET_MPP;

            if (printDebugInfo)
                Console.WriteLine("SetLineTime(" + ms.ToString("0.000") + "ms (" + clockTics + " clks))...");
            _LineTime_ms = ClockTicstoMs(clockTics);

            if (IsConnected())
            {
                int retVal = DcamSetLineTime(_deviceId, clockTics);
                if (retVal == 0)
                {
                    throw new Exception("Radoma1220Class.DcamSetLineTime(" + ms + ") error: " + GetCameraErrorMessage());
                }
            }
        }

        /// <summary>
        /// The value read is a clock count and is converted with the same factor as the exposure.
        /// </summary>
        public float GetLineTime()
        {
            if (IsConnected())
            {
                int clockTics = 0;
                if (DcamGetLineTime(_deviceId, ref clockTics) == 0)
                {
                    throw new Exception("Radoma1220Class.DcamGetLineTime() error: " + GetCameraErrorMessage());
                }
                _LineTime_ms = ClockTicstoMs(clockTics);
            }
            return _LineTime_ms;
        }

        /// <summary>
        /// Sets the exposure, and optionally the line time, then reads the value back and runs one
        /// unnotified scan. Exceptions from the setters, the read-back and the scan pass through to
        /// the caller.
        /// </summary>
        public override void SetIntegrationTime(float ms)
        {
            // verify that needed a change exists
            ScanSettings.IntegrationTime = GetExposureTime();
            int currentClocks = msToClockTics(ScanSettings.IntegrationTime);
            int newClocks = msToClockTics(ms);
            // Returns early when the request maps to the same clock count as the current exposure.
            // For example, with 10 ms current and 10.0001 ms requested, both give 60000 clocks, so
            // nothing is written and no scan runs.
            if (currentClocks == newClocks)
                return;
            // check limits and set ms if a correction is needed.
            if (newClocks < EXPOSURETIME_MIN_CLOCKS)
            {
                ms = ClockTicstoMs(EXPOSURETIME_MIN_CLOCKS);                
            }
            else
            {
                int maxClocks = _MPPMode ? EXPOSURETIME_MAX_CLKS_MPP : EXPOSURETIME_MAX_CLKS_NONMPP;
                if (maxClocks < newClocks)
                {
                    ms = ClockTicstoMs(maxClocks);
                }
            }
            
            // retrieve the current value
            if (bAllowLineTimeToChange)
            {
                ScanSettings.IntegrationTime = GetExposureTime();
                // set the Exposure & LingTime in the right order so that Exposure <= LineTime
                if (ScanSettings.IntegrationTime < ms)
                {
                    SetLineTime(ms);
                    SetExposureTime(ms);
                }
                else
                {
                    SetExposureTime(ms);
                    SetLineTime(ms);
                }
            }
            else
            {
                SetExposureTime(ms);
            }

            // let's double check that the integration time was actually set correctly
            // it's kinda important for it to work
            ScanSettings.IntegrationTime = GetExposureTime();
            // The throwaway scan runs with internal triggering so it completes without an external
            // pulse, and an external mode is restored afterwards. The 10 ms pauses bracket each
            // trigger-mode change. SimpleScan(false) replaces ScanData without notifying
            // listeners.
            if (IsConnected())
            {
                System.Threading.Thread.Sleep(10);
                int currentTriggerMode = DCAM_TRIGMODE_INT;
                if (_TriggerMode != DCAM_TRIGMODE_INT )
                {
                    currentTriggerMode = _TriggerMode;
                    SetTriggerMode(DCAM_TRIGMODE_INT);
                    System.Threading.Thread.Sleep(10);
                }
                SimpleScan(false);
                if (currentTriggerMode != DCAM_TRIGMODE_INT)
                {
                    System.Threading.Thread.Sleep(10);
                    SetTriggerMode(currentTriggerMode);
                    System.Threading.Thread.Sleep(10);
                }
            }
        }

        /// <summary>
        /// Also refreshes ScanSettings.IntegrationTime as a side effect, which MultiUnitStart
        /// relies on.
        /// </summary>
        public override float GetIntegrationTime()
        {
            ScanSettings.IntegrationTime = GetExposureTime();
            return ScanSettings.IntegrationTime;
        }

        /// <summary>
        /// TELSALIA-1220D does not have mechical shutter and only provides electric shutter for exposure purpose.
        /// </summary>
        /// <param name="active"></param>
        /// <returns></returns>
        public CCDSHUTTEREnum _ElectronicShutterState = CCDSHUTTEREnum.DCAM_CCDESHUTTER_OFF;        
        /// <summary>
        /// The stored enum and the value sent to the DLL come from the same mapping of active, so
        /// the cached state matches what was last sent.
        /// </summary>
        public void SetElectronicShutter(bool active)
        {
            _ElectronicShutterState = active ? CCDSHUTTEREnum.DCAM_CCDESHUTTER_OFF : CCDSHUTTEREnum.DCAM_CCDESHUTTER_ON;
            if (IsConnected())
            {
                int value = active ? DCAM_CCDESHUTTER_OFF : DCAM_CCDESHUTTER_ON;                
                if (DcamSetElectronicShutter(_deviceId, value) == 0)
                {
                    throw new Exception("Radoma1220Class.DcamSetElectronicShutter() error: " + GetCameraErrorMessage());
                }
            }
        }

        /// <summary>
        /// Returns true when the device reports DCAM_CCDESHUTTER_OFF, which SetElectronicShutter(true)
        /// sends, and false when the device is not alive. The cached enum is updated with the same
        /// mapping that SetElectronicShutter applies to its argument.
        /// </summary>
        public bool GetElectronicShutter()
        {
            bool result = false;
            if (IsConnected())
            {
                int mode = DCAM_CCDESHUTTER_OFF;
                if (DcamGetElectronicShutter(_deviceId, ref mode) == 0)
                {
                    throw new Exception("Radoma1220Class.DcamGetElectronicShutter() error: " + GetCameraErrorMessage());
                }
                result = (mode == DCAM_CCDESHUTTER_OFF);
            }
            _ElectronicShutterState = result ? CCDSHUTTEREnum.DCAM_CCDESHUTTER_OFF : CCDSHUTTEREnum.DCAM_CCDESHUTTER_ON;
            return result;
        }

        #endregion        

        #region component controllers

        /// <summary>
        /// Tracks the last state requested through OpenShutter; it is never read back from
        /// hardware.
        /// </summary>
        protected bool _bShutterIsOpen = false;

        /// <summary>
        /// Truncates toward zero. For example, 1 ms gives 1000 / 0.1666666, about 6000.002, stored
        /// as 6000.
        /// </summary>
        protected int msToClockTics(float ms)
        {
            float clockTics = (ms * MILLI_TO_MICRO) / EXPOSURETIME_CLOCK_TO_TIME_us;
            return (int)clockTics;
        }

        /// <summary>
        /// Converts back without rounding: 6000 clocks give 0.9999996 ms, and 12 clocks about 0.002
        /// ms.
        /// </summary>
        protected float ClockTicstoMs(int clockTics)
        {
            float ms = clockTics * EXPOSURETIME_CLOCK_TO_TIME_us * 0.001f;
            return ms;
        }

        /// <summary>
        /// Microseconds per clock count, so six counts make about one microsecond. Both conversions
        /// above use this factor.
        /// </summary>
        public const float EXPOSURETIME_CLOCK_TO_TIME_us = 0.1666666f;

        public const int EXPOSURETIME_MIN_CLOCKS = 12; // GS_SetExposureTime() => TELSALIA-1220z makes minimum = 12 clocks            
        public const int EXPOSURETIME_MAX_CLOCKS = LINETIME_MAX_CLOCKS_MARGIN; // use only 16773038
        /// <summary>
        /// Maximum exposure counts per mode: 16777206 with MPP off and 16775135 with MPP on. Each
        /// is 16777215 minus the matching line-time offset.
        /// </summary>
        public const int EXPOSURETIME_MAX_CLKS_NONMPP = LINETIME_MAX_CLOCKS - LINETIME_OFFSET_NONMPP;
        public const int EXPOSURETIME_MAX_CLKS_MPP = LINETIME_MAX_CLOCKS - LINETIME_OFFSET_MPP;

        /// <summary>
        /// Line-time count limits, and the offsets SetLineTime adds after clamping; 16777215 is the
        /// largest 24-bit count.
        /// </summary>
        public const int LINETIME_MIN_CLOCKS = 2097;
        public const int LINETIME_MAX_CLOCKS = 16777215;  // =0xffffff
        public const int LINETIME_OFFSET_NONMPP = 9;
        public const int LINETIME_OFFSET_MPP = 2080;
        public const int LINETIME_MAX_CLOCKS_MARGIN = 16773038;

        /// <summary>
        /// Closes any open port first, then returns with it closed when IsShutterEnabled() is
        /// false. Otherwise it opens at 9600 baud, 8 data bits, no parity and one stop bit, with
        /// RTS and DTR both asserted. An open failure is logged and rethrown with the port name.
        /// </summary>
        public void OpenCOMPort(string portname)
        {
            if (COMPort.IsOpen)
                COMPort.Close();            
            if (!IsShutterEnabled())
                return;

            try
            {
                COMPort.PortName = portname;
                COMPort.Parity = Parity.None;
                COMPort.StopBits = StopBits.One;
                COMPort.DataBits = 8;
                COMPort.RtsEnable = true;
                COMPort.DtrEnable = true;
                COMPort.BaudRate = 9600;
                COMPort.Open();
            }
            catch (Exception x)
            {
                Console.WriteLine(x);
                throw new Exception("OpenCOMPort(" + portname + ") error: " + x.Message);
            }
        }

        /// <summary>
        /// Errors on close are only logged, so CloseComm runs to the end.
        /// </summary>
        public void CloseComPort()
        {
            try
            {
                COMPort.Close();
            }
            catch (Exception x)
            {
                Console.WriteLine(x);
            }
        }

        public override bool IsShutterOpen()
        {
            return _bShutterIsOpen;
        }

        /// <summary>
        /// Hardware changes only when ShutterEnabled is set. With ESEnabled, the electronic shutter
        /// follows open and RTS is held asserted; without it, the electronic shutter is set with
        /// true and RTS follows open. The optional delay runs only for an enabled shutter, while
        /// the cached state and listener notification happen in every case.
        /// </summary>
        public override void OpenShutter(bool open, int delay_ms=0)
        {
            if (ShutterEnabled)
            {                
                // Turn light off first if it doesn't have mechanical shutter
                if (ESEnabled)
                {
                    SetElectronicShutter(open);
                    SerialPinUpdate("RTS", true);
                }
                else
                {
                    SetElectronicShutter(true);
                    SerialPinUpdate("RTS", open);
                }

                if (0 < delay_ms)
                    System.Threading.Thread.Sleep(delay_ms);
            }
            _bShutterIsOpen = open;
            notifyConfigListeners();
        }

        /// <summary>
        /// DTR carries the ND filter state. The flag is recorded even when the filter is disabled,
        /// so a later WriteSettingsToHardware re-applies it.
        /// </summary>
        public void SetNDFilterIn(bool active)
        {
            if (NDEnabled)
                SerialPinUpdate("DTR", active);
            NDFilterIn = active;
        }

        /// <summary>
        /// Has no effect unless the port is open. After the line changes, a single "0" character is
        /// written to the port; names other than RTS and DTR change no line but still write it.
        /// </summary>
        protected void SerialPinUpdate(string propertyname, bool assignment)
        {
            if (COMPort.IsOpen)
            {
                if (propertyname.ToUpper() == "RTS")
                    COMPort.RtsEnable = assignment;
                else if (propertyname.ToUpper() == "DTR")
                    COMPort.DtrEnable = assignment;
                COMPort.Write("0");
            }
        }

        #endregion

        #region Conversion

        /// <summary>
        /// Decodes up to the first zero byte, or the whole array if there is none, as UTF-8, then
        /// trims whitespace.
        /// </summary>
        private static string GetString(byte[] bytes)
        {
            int n = 0;
            for (n = 0; n < bytes.Length; n++)
            {
                if (bytes[n] == 0)
                {
                    break;
                }
            }
            return System.Text.Encoding.UTF8.GetString(bytes, 0, n).Trim();
        }

        /// <summary>
        /// Maps a DcamGetLastError code to "[code] text". dcCode_Success yields the "Normal
        /// termination" text that SetMPPMode and SetExposureTime test for.
        /// </summary>
        public static string GetCameraErrorMessage(uint lastErr)
        {
            string retString = "";
            switch (lastErr)
            {
                case dcCode_Success:
                    retString = "[" + lastErr + "] Normal termination";
                    break;

                case dcCode_Unknown:
                    retString = "[" + lastErr + "] An unknown error has occurred";
                    break;

                case dcCode_NoInit:
                    retString = "[" + lastErr + "] Library is not initialized";
                    break;

                case dcCode_AlreadyInit:
                    retString = "[" + lastErr + "] Already in-use";
                    break;

                case dcCode_NoDriver:
                    retString = "[" + lastErr + "] No driver was found";
                    break;

                case dcCode_NoMemory:
                    retString = "[" + lastErr + "]  Memory is insufficient";
                    break;

                case dcCode_NotConnected:
                    retString = "[" + lastErr + "] The device is not connected";
                    break;

                case dcCode_InvalidParam:
                    retString = "[" + lastErr + "] Invalid parameter";
                    break;

                case dcCode_DeviceDefect:
                    retString = "[" + lastErr + "] The device is not functioning";
                    break;

                case dcCode_Overrun:
                    retString = "[" + lastErr + "] Overrun has occurred";
                    break;

                case dcCode_Timeout:
                    retString = "[" + lastErr + "] Timeout has occurred";
                    break;

                case dcCode_AlreadyStart:
                    retString = "[" + lastErr + "] Already started";
                    break;

                case dcCode_CoolingOn:
                    retString = "[" + lastErr + "] Already cooling control started";
                    break;

                case dcCode_CoolingOff:
                    retString = "[" + lastErr + "] Cooling control stopped";
                    break;

                case dcCode_FailedCoolingCtrl:
                    retString = "[" + lastErr + "] Failed comminucation to Cooling controler";
                    break;

                default:
                    retString = "[" + lastErr + "] Failed comminucation to Cooling controler";
                    break;
            }
            return retString;
        }

        #endregion    
    }
}
