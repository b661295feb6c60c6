' Runs a spectrometer through native sensor-interface calls and analyses its spectra through
' native math calls, all from one form. Connecting reads polynomial coefficients from the device,
' turns them into a per-pixel wavelength table (WLCal) and a whole-nanometre-to-pixel lookup
' (PixelNum), and rejects implausible ranges. A background scan fills background. A normal scan
' reads SpectralScanData and either subtracts that background or leaves background handling to the
' device. If a calibration file loaded by LoadGSpec is present, the scan is scaled by it and
' radiometric and colour values are computed, then plotted. Connect must run first, because
' LastPixel and WLCal come from it and every scan loop depends on them.
Option Strict On
Option Explicit On
Imports System.Runtime.InteropServices

Public Class Form1
    ''' <summary>
    ''' Chart X-axis limits in nanometres, always rounded to multiples of 10. Connect, Browse and
    ''' Load each recompute them from the device range and the calibration file range.
    ''' </summary>
    Public GraphMinnm As Integer
    Public GraphMaxnm As Integer
    Public StartWL As Single ' = WLCal(0)
    Public EndWL As Single ' = WLCal(LastPixel)
    ''' <summary>
    ''' Label for the chart's Y axis and the units line written by WriteGSpec. It is "Counts"
    ''' whenever no amplitude calibration is active.
    ''' </summary>
    Public Units As String
    ' Used for the amplitude calibration file:
    Public AmpCal As StrSpectralFile
    ''' <summary>
    ''' Index of the last active pixel, so every per-pixel loop runs 0 To LastPixel inclusive. It
    ''' stays 0 until a successful connect, so loops before then touch only pixel 0.
    ''' </summary>
    Public LastPixel As Integer

    ''' <summary>
    ''' VB array declarations give the upper bound, so each of these holds 1025 Singles indexed by
    ''' pixel.
    ''' </summary>
    Public amplitudes(1024) As Single
    Public background(1024) As Single

    ' For stray light calibration
    Public Const CHAN As Integer = 0
    ''' <summary>
    ''' Also the length of BadPixelLocation (20 slots).
    ''' </summary>
    Public Const MAXDEFECTIVEPIXELS As Integer = 20
    ''' <summary>
    ''' Sized 1024 × 1024 + 1 Singles, room for a square matrix covering 1024 pixels.
    ''' </summary>
    Public Cmatrix(1048576) As Single
    Public StrayLightCalLoaded As Boolean = False

    ' Calibration data from EEPROM
    Public WLCal(1024) As Single
    ''' <summary>
    ''' Cleared at the start of each connect attempt and set only after the wavelength table passes
    ''' every check.
    ''' </summary>
    Public WLCalLoaded As Boolean = False
    ''' <summary>
    ''' Index is a whole nanometre and the value is the pixel nearest to it, or -1 when no pixel
    ''' rounds to that nanometre.
    ''' </summary>
    Public PixelNum(1200) As Integer ' If .NET is X86, then use larger array so PixelNum(WLCal) matches Excel sheet because it rounds, not truncates

    Public TriStim As StrTriStim
    Public Radiometric As StrRadiometric
    Public CIExyz As Strciexyz
    ''' <summary>
    ''' Twenty entries, all -1, passed as the defective-pixel list to the auto integration time
    ''' call.
    ''' </summary>
    Public BadPixelLocation() As Integer = {-1, -1, -1, -1, -1, -1, -1, -1, -1, -1, -1, -1, -1, -1, -1, -1, -1, _
                                         -1, -1, -1}
    Public GSDACQ As StrGSDACQ
    Public RadiantAnalysis As t_RadiantFluxAnalysis
    Public u_v As Struv
    ''' <summary>
    ''' Shared flag polled by the continuous-scan loop. A second click on the same button clears it
    ''' to stop the loop.
    ''' </summary>
    Public Shared continuousScan As Boolean = False

    ''' <summary>
    ''' The first Form1 ever constructed registers itself here. The Default property hands out this
    ''' reference.
    ''' </summary>
    Private Shared defaultInstance As Form1

    Public Sub New()
        InitializeComponent()
        If defaultInstance Is Nothing Then
            defaultInstance = Me
        End If
    End Sub

    ''' <summary>
    ''' Lazily creates a form when none is registered. Only a form created here gets the FormClosed
    ''' hook, so after it closes the next access builds a fresh form.
    ''' </summary>
    Public Shared Property [Default]() As Form1
        Get
            If defaultInstance Is Nothing Then
                defaultInstance = New Form1()
                AddHandler defaultInstance.FormClosed, AddressOf defaultInstance_FormClosed
            End If
            Return defaultInstance
        End Get
        Set(ByVal value As Form1)
            defaultInstance = value
        End Set
    End Property

    ''' <summary>
    ''' Dropping the reference makes the next Default access create a new form rather than return a
    ''' disposed one.
    ''' </summary>
    Private Shared Sub defaultInstance_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs)
        defaultInstance = Nothing
    End Sub

    'Functions from GSIMath library
    <DllImport("ObraTor.dll", EntryPoint:="CalcTristimulusXYZ1931_2", ExactSpelling:=True, CharSet:=CharSet.Auto, SetLastError:=True, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function CalcTristimulusXYZ1931_2(ByVal wavelengths() As Single, ByVal amplitudes() As Single, ByVal points As Int32, ByRef TriStim As StrTriStim) As Integer
    End Function
    ''' <summary>
    ''' The ObraTor entry points are declared Cdecl, while the Declare statements below use the
    ''' StdCall default; a changed convention must match the DLL.
    ''' </summary>
    <DllImport("ObraTor.dll", EntryPoint:="TristimulusXYZToUCS1976uv", ExactSpelling:=True, CharSet:=CharSet.Auto, SetLastError:=True, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function TristimulusXYZToUCS1976uv(ByRef TriStim As StrTriStim, ByRef uv As Struv) As Integer
    End Function
    <DllImport("ObraTor.dll", EntryPoint:="TristimulusXYZTOCIE1931xyz", ExactSpelling:=True, CharSet:=CharSet.Auto, SetLastError:=True, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function TristimulusXYZTOCIE1931xyz(ByRef trisyz As StrTriStim, ByRef ciexyz As Strciexyz) As Integer
    End Function
    ''' <summary>
    ''' Returns the peak wavelength and writes the peak's array index into index.
    ''' </summary>
    <DllImport("ObraTor.dll", EntryPoint:="GetPeakWavelength2", ExactSpelling:=True, CharSet:=CharSet.Auto, SetLastError:=True, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function GetPeakWavelength2(ByVal wavelengths() As Single, ByVal data() As Single, ByVal length As Integer, ByRef index As Integer) As Single
    End Function
    ''' <summary>
    ''' The three dominant-wavelength entry points share one signature; BScan_Click uses only the
    ''' "2" variant.
    ''' </summary>
    <DllImport("ObraTor.dll", EntryPoint:="DominantWavelength", ExactSpelling:=True, CharSet:=CharSet.Auto, SetLastError:=True, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function DominantWavelength(ByRef stimulus As Strciexyz, ByRef illuminant As Strciexyz, ByRef domWLxycoord As Strciexyz, ByRef dominantWL As Single) As Int32
    End Function
    <DllImport("ObraTor.dll", EntryPoint:="DominantWavelength2", ExactSpelling:=True, CharSet:=CharSet.Auto, SetLastError:=True, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function DominantWavelength2(ByRef stimulus As Strciexyz, ByRef illuminant As Strciexyz, ByRef domWLxycoord As Strciexyz, ByRef dominantWL As Single) As Int32
    End Function
    <DllImport("ObraTor.dll", EntryPoint:="DominantWavelengthExtended", ExactSpelling:=True, CharSet:=CharSet.Auto, SetLastError:=True, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function DominantWavelengthExtended(ByRef stimulus As Strciexyz, ByRef illuminant As Strciexyz, ByRef domWLxycoord As Strciexyz, ByRef dominantWL As Single) As Int32
    End Function
    <DllImport("ObraTor.dll", EntryPoint:="RadiometryCalc2", ExactSpelling:=True, CharSet:=CharSet.Auto, SetLastError:=True, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function RadiometryCalc2(ByVal wavelengths() As Single, ByVal SpectralWatts() As Single, ByVal length As Integer, ByRef Radiometric As StrRadiometric) As Integer
    End Function
    <DllImport("ObraTor.dll", EntryPoint:="LuminanceUnitsConvertAll", ExactSpelling:=True, CharSet:=CharSet.Auto, SetLastError:=True, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function LuminanceUnitsConvertAll(ByVal fIncomingValue As Single, ByVal IncomingUnit As Integer, ByRef Luminance As StrLuminance) As Integer
    End Function
    <DllImport("ObraTor.dll", EntryPoint:="ColorimetricCalc2", ExactSpelling:=True, CharSet:=CharSet.Auto, SetLastError:=True, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function ColorimetricCalc2(ByVal wavelength() As Single, ByVal SpectralWatts() As Single, ByVal length As Integer, ByVal standard_illuminant As Integer, ByVal illuminantData() As Single, ByRef Colorimetric As StrColorimetric) As Integer
    End Function
    ''' <summary>
    ''' Evaluates the device's wavelength polynomial of the given order at a (fractional) pixel.
    ''' BConnect_Click calls it once per pixel to build WLCal.
    ''' </summary>
    <DllImport("ObraTor.dll", EntryPoint:="WavelengthForPixelFromPolyCal", ExactSpelling:=True, CharSet:=CharSet.Auto, SetLastError:=True, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function WavelengthForPixelFromPolyCal(ByRef polynomialCoefficients As StrSENSORCOEFFS_X, ByVal polynomialOrder As Integer, ByVal pixel As Double) As Double
    End Function
    ''' <summary>
    ''' yb is a StrNA whose array is marshalled inline with exactly 1024 elements. The caller must
    ''' allocate NewAmplitudes at that size, and lengthb can be at most 1024.
    ''' </summary>
    <DllImport("ObraTor.dll", EntryPoint:="Interpolate2", ExactSpelling:=True, CharSet:=CharSet.Auto, SetLastError:=True, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function Interpolate2(ByVal wla() As Single, ByVal ya() As Single, ByVal lengtha As Integer, ByVal wlb() As Single, ByRef yb As StrNA, ByVal lengthb As Integer) As Integer
    End Function
    ''' <summary>
    ''' The product comes back through the same fixed 1024-element StrNA buffer.
    ''' </summary>
    <DllImport("ObraTor.dll", EntryPoint:="MatrixMultiplication", ExactSpelling:=True, CharSet:=CharSet.Auto, SetLastError:=True, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function MatrixMultiplication(ByVal Cmatrix() As Single, ByVal rowsA As Integer, ByVal colsA As Integer, ByVal bMatrix() As Single, ByVal rowsB As Integer, ByVal colsB As Integer, ByRef productMatrix As StrNA) As Integer
    End Function
    ''' <summary>
    ''' BScan_Click passes Nothing for both weight tables with zero lengths, so only the basic
    ''' analysis inputs are supplied.
    ''' </summary>
    <DllImport("ObraTor.dll", EntryPoint:="SpectralAnalysis_RadiantFlux", ExactSpelling:=True, CharSet:=CharSet.Auto, SetLastError:=True, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function SpectralAnalysis_RadiantFlux(ByVal wavelength() As Single, ByVal data() As Single, ByVal length As Integer, ByVal dwlwhichBar As Integer, ByRef dwlciexyz As Strciexyz, ByVal illuminantToApplyToCalc As Integer, ByVal r15wavelength() As Single, ByVal r15weights() As Single, ByVal r15length As Integer, ByVal r16wavelength() As Single, ByVal r16weights() As Single, ByVal r16length As Integer, ByRef analysisOut As t_RadiantFluxAnalysis) As Integer
    End Function

    'Functions from GSUSB2SensorInterface
    Public Declare Sub GSDACQInitSettings Lib "GSUSB2SensorInterface.dll" ()
    ''' <summary>
    ''' Declare statements default to StdCall and ANSI strings. Callers treat a return of 1 as
    ''' success for the Integer-returning calls.
    ''' </summary>
    Public Declare Function GSDACQOpenComm Lib "GSUSB2SensorInterface.dll" (ByVal useDefaults As Int32) As Integer
    Public Declare Function GSDACQCloseComm Lib "GSUSB2SensorInterface.dll" () As Integer
    Public Declare Sub GSDACQGetInternalSettings Lib "GSUSB2SensorInterface.dll" (ByVal unit As Int32, ByRef sdacSettings As StrGSDACQ)
    Public Declare Function GSDACQGetHardwareSettings Lib "GSUSB2SensorInterface.dll" (ByVal channelindex As Integer) As Integer
    ''' <summary>
    ''' Returns the integration time actually applied. NUDIT_ValueChanged treats 0 as failure, and
    ''' the scan buttons compare the result against the requested value.
    ''' </summary>
    Public Declare Function GSDACQSetIntegrationTime Lib "GSUSB2SensorInterface.dll" (ByVal newexptime_ms As Single) As Single
    Public Declare Function GSDACQSetWorkMode Lib "GSUSB2SensorInterface.dll" (ByVal mode As Integer) As Integer
    Public Declare Function GSDACQSetAverages Lib "GSUSB2SensorInterface.dll" (ByVal averages As Integer) As Integer
    Public Declare Function GSDACQSpectralScan Lib "GSUSB2SensorInterface.dll" (ByVal shutterposition As Int32, ByVal channelindex As Integer, ByVal shutterOpenDelay_ms As Integer) As Integer
    Public Declare Function GSDACQMultiSpectralScan Lib "GSUSB2SensorInterface.dll" Alias "_GSDACQMultiSpectralScan@16" (ByVal shutterposition As Int32, ByVal channelindex As Integer, ByVal shutterOpenDelay_ms As Integer, ByVal averages As Integer) As Integer
    Public Declare Function GSDACQDarkCurrent Lib "GSUSB2SensorInterface.dll" (ByVal cameraChannel As Int32, ByRef darkCurrent() As Single, ByRef nPts As Int32) As Integer
    Public Declare Function GSDACQBackgroundScan Lib "GSUSB2SensorInterface.dll" (ByVal delaytime_ms As Integer) As Integer
    Public Declare Function GSDACQDarkCurrentCollectionMode Lib "GSUSB2SensorInterface.dll" (ByVal allowDarkCorrection As Integer) As Integer
    Public Declare Function GSDACQAutoIntegrationTime Lib "GSUSB2SensorInterface.dll" (ByRef newintegrationtime As Single, ByVal shutterOpenDelay_ms As Integer) As Integer
    Public Declare Function GSDACQAutoIntegrationTime2 Lib "GSUSB2SensorInterface.dll" (ByVal targetIntTime_ms As Single, ByRef newintegrationtime As Single, ByVal shutterOpenDelay_ms As Integer, ByVal defectivePixelList() As Int32) As Integer
    Public Declare Function GSDACQAutoIntegrationTime3 Lib "GSUSB2SensorInterface.dll" (ByVal targetIntTime_ms As Single, ByVal targetCounts As Integer, ByVal backgroundSubtract As Integer, ByVal shutterOpenDelay_ms As Integer, ByVal startPixel As Integer, ByVal endPixel As Integer, ByVal defectivePixelList() As Int32, ByRef newintegrationtime As Single) As Integer
    Public Declare Function GSDACQAutoIntegrationTime4 Lib "GSUSB2SensorInterface.dll" (ByVal targetIntTime_ms As Single, ByVal targetCounts As Integer, ByVal backgroundSubtract As Integer, ByVal shutterOpenDelay_ms As Integer, ByVal startPixel As Integer, ByVal endPixel As Integer, ByVal defectivePixelList() As Int32, ByRef newintegrationtime As Single) As Integer
    Public Declare Sub GSDACQShutterTogglePositionFlag Lib "GSUSB2SensorInterface.dll" ()
    Public Declare Function GSDACQGetShutterPosition Lib "GSUSB2SensorInterface.dll" () As Integer
    Public Declare Function GSDACQShutter Lib "GSUSB2SensorInterface.dll" (ByVal shutterposition As Integer) As Integer
    Public Declare Function GSDACQFlagLockShutterOpen Lib "GSUSB2SensorInterface.dll" (ByVal shutterLockOpen As Integer) As Integer
    Public Declare Function GSDACQSetExternalTriggerTimeout Lib "GSUSB2SensorInterface.dll" (ByRef value As Integer) As Integer
    Public Declare Function GSDACQSetDigitalLine1 Lib "GSUSB2SensorInterface.dll" (ByVal value As Integer) As Integer
    Public Declare Function GSDACQSetDigitalLine2 Lib "GSUSB2SensorInterface.dll" (ByVal value As Integer) As Integer
    Public Declare Function GSDACQSetDigitalLine3 Lib "GSUSB2SensorInterface.dll" (ByVal value As Integer) As Integer
    Public Declare Function GSDACQSetHardwareFlash2 Lib "GSUSB2SensorInterface.dll" (ByVal scanTrigger As Integer) As Integer
    Public Declare Function GSDACQGetIntegrationTime Lib "GSUSB2SensorInterface.dll" (ByRef currentIntTime_ms As Single, ByRef maxIntTime_ms As Single, ByRef minIntTime_ms As Single) As Integer
    ''' <summary>
    ''' An Integer() defect list is marshalled as a pointer. Passing Nothing sends a null pointer.
    ''' </summary>
    Public Declare Function GSDACQCompleteScan2 Lib "GSUSB2SensorInterface.dll" (ByVal darkCurrentCorrection As Integer, ByVal averages As Integer, ByVal defectivePixelList() As Integer) As Integer
    ''' <summary>
    ''' Besides the status code, writes the min/max counts of the background and the scan into the
    ''' four ByRef Doubles.
    ''' </summary>
    Public Declare Function GSDACQCompleteScan3 Lib "GSUSB2SensorInterface.dll" (ByVal backgroundSubtract As Integer, ByVal averages As Integer, ByVal shutterOpenDelay_ms As Integer, ByVal broadbandFilterWIdth As Integer, ByVal bandlimitedFilterWidth As Integer, ByVal boxCarWidth As Integer, ByVal defectivePixelList() As Int32, ByRef minBkgndCounts As Double, ByRef maxBkgndCounts As Double, ByRef minScanCounts As Double, ByRef maxScanCounts As Double) As Integer
    Public Declare Function GSDACQGetArrayActiveLength Lib "GSUSB2SensorInterface.dll" () As Integer
    Public Declare Function GSDACQGetDigitalOutput1 Lib "GSUSB2SensorInterface.dll" () As Integer
    Public Declare Function GSDACQGetDigitalOutput2 Lib "GSUSB2SensorInterface.dll" () As Integer
    Public Declare Function GSDACQGetDigitalOutput3 Lib "GSUSB2SensorInterface.dll" () As Integer
    Public Declare Sub GSDACQSetTriggerMode Lib "GSUSB2SensorInterface.dll" (ByVal mode As Integer)
    Public Declare Function GSDACQGetErrorCode Lib "GSUSB2SensorInterface.dll" (ByRef lastErrorCode As Integer) As Integer
    Public Declare Sub GSDACQSetActiveUnit Lib "GSUSB2SensorInterface.dll" (ByVal unit As Integer)
    Public Declare Function GSDACQOnLine Lib "GSUSB2SensorInterface.dll" () As Integer
    Public Declare Function GSDACQSetDeviceID Lib "GSUSB2SensorInterface.dll" (ByVal deviceID As Integer) As Integer
    ''' <summary>
    ''' BReadWLCoefficients_Click supplies five Doubles, one per coefficient dC0 to dC4.
    ''' </summary>
    Public Declare Function GSDACQGetWavelengthPolyCoefficients Lib "GSUSB2SensorInterface.dll" (ByVal polyCoeff() As Double) As Integer


    ''' <summary>
    ''' Filled in place by GSDACQGetInternalSettings, so field order, types and SizeConst values
    ''' define the memory layout the native side writes. Reordering or resizing any field shifts
    ''' every field after it. Scan results are read from SpectralScanData, indexed by pixel.
    ''' </summary>
    Public Structure StrGSDACQ
        Public OnLine As Integer
        ''' <summary>
        ''' Fixed-size arrays are laid out inline; SizeConst gives the element count the native
        ''' struct reserves.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=1)> Public Channel_ID() As Integer
        Public l_device As Integer
        Public Averages As Integer
        Public ArrayActiveLength As Integer
        Public IntegrationTime_ms As Double
        Public WorkMode As Integer
        Public Channels As Integer
        Public TimeoutPC_milliseconds As Integer
        Public DigitalInput1 As Integer
        Public DigitalInput2 As Integer
        Public DigitalInput3 As Integer
        Public DigitalOutput1 As Integer
        Public DigitalOutput2 As Integer
        Public DigitalOutput3 As Integer
        ''' <summary>
        ''' Nested structures are embedded inline, not referenced.
        ''' </summary>
        Public HWSettings_Ext As StrHWSETTINGSTYPE_EXT
        Public spdata As StrSENSORPARAMS_X
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> Public IntegrationTimeLimits_ms() As Double
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> Public IntensityLimits_counts() As Integer
        ''' <summary>
        ''' 2048 slots per array, more than the 1025-entry managed per-pixel arrays this form copies
        ''' into.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2048)> Public PixelNumber() As Double
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2048)> Public SpectralScanData() As Double
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2048)> Public DarkCurrentData() As Double
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=1)> Public SpectralScanMoments() As typ_moments
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=1)> Public SpectralStats() As typ_arraystats_basic
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=1)> Public DarkCurrentMoments() As typ_moments
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=1)> Public DarkCurrentStats() As typ_arraystats_basic
        Public ShutterLockedOpen As Integer
    End Structure

    ''' <summary>
    ''' Per-sensor arrays have eight slots; l_SENSOR_number says how many are meaningful.
    ''' </summary>
    Public Structure StrHWSETTINGSTYPE_EXT
        Public l_IF_type As Integer
        Public l_IB_type As Integer
        Public l_FEE_type As Integer
        Public l_MUX_type As Integer
        Public l_SENSOR_number As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Public l_SENSOR_type() As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Public l_SENSOR_length() As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Public l_SENSOR_rows() As Integer
    End Structure
    ''' <summary>
    ''' Holds the wavelength polynomial in scoCoeffs, which BConnect_Click reads after fetching
    ''' internal settings.
    ''' </summary>
    Public Structure StrSENSORPARAMS_X
        Public lSize As Integer
        Public scfConfig As StrSENSORCONFIG_X
        Public lReserved As Integer
        Public scoCoeffs As StrSENSORCOEFFS_X
    End Structure

    Public Structure StrSENSORCONFIG_X
        Public sSensorType As Short
        Public sSensorLength As Short
        Public sSensorBinAreas As Short
        Public sSensorPhysRows As Short
    End Structure

    ''' <summary>
    ''' Coefficients of the wavelength polynomial from constant term dC0 up to dC4. The highest
    ''' nonzero one fixes the order used at connect, and dC0 and dC1 must both be nonzero.
    ''' </summary>
    Public Structure StrSENSORCOEFFS_X
        Public dC0 As Double
        Public dC1 As Double
        Public dC2 As Double
        Public dC3 As Double
        Public dC4 As Double
    End Structure

    ''' <summary>
    ''' Managed-only record built by LoadGSpec and never marshalled. WLStep is 0 for files in the
    ''' comma-separated layout, and Points is the length of both arrays.
    ''' </summary>
    Public Structure StrSpectralFile
        Public Units As String
        Public StartWL As Single
        Public EndWL As Single
        Public Points As Integer
        Public WLStep As Single
        Public IT As Single
        Public Wavelengths() As Single
        Public Amplitudes() As Single
    End Structure

    Public Structure StrColorimetric
        Public TristimulusXYZ1931 As StrTriStim
        Public TristimulusXYZ1964 As StrTriStim
    End Structure

    ''' <summary>
    ''' Output of LuminanceUnitsConvertAll: one incoming luminance expressed in each listed unit.
    ''' </summary>
    Public Structure StrLuminance
        Public Nit As Single
        Public Stlib As Single
        Public Apostlib As Single
        Public Lambert As Single
        Public MilliLambert As Single
        Public FootLambert As Single
        Public Candela_persqrft As Single
        Public Candela_persqrin As Single
    End Structure

    ''' <summary>
    ''' Wraps a single 1024-element inline array so native code can write a fixed buffer through a
    ''' ByRef argument.
    ''' </summary>
    Public Structure StrNA
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=1024)> Public NewAmplitudes() As Single
    End Structure

    Public Structure StrRadiometric
        Public radiance As Single
        Public irradiance As Single
        Public luminousFlux As Single
        Public photonFlux As Single
    End Structure

    ''' <summary>
    ''' Upper-case tristimulus values, kept separate from the lower-case chromaticity coordinates in
    ''' Strciexyz.
    ''' </summary>
    Public Structure StrTriStim
        Public X As Single
        Public Y As Single
        Public Z As Single
    End Structure

    ''' <summary>
    ''' Chromaticity coordinates. BScan_Click fills this from the tristimulus values and also uses
    ''' it to hand the illuminant point to the dominant-wavelength call.
    ''' </summary>
    Public Structure Strciexyz
        Public x As Single
        Public y As Single
        Public z As Single
    End Structure

    Public Structure Struv
        Public u As Single
        Public v As Single
    End Structure

    ''' <summary>
    ''' Sixteen special indices R, the general index Ra, and five warning codes, laid out inline for
    ''' native code.
    ''' </summary>
    Public Structure tCRI
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Public R() As Single
        Public Ra As Single
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=5)> Public warnings() As Integer
    End Structure

    ''' <summary>
    ''' Filled by SpectralAnalysis_RadiantFlux in this exact field order. BScan_Click displays
    ''' radiantFlux, CCT.Kelvin and CRI.Ra from it.
    ''' </summary>
    Public Structure t_RadiantFluxAnalysis
        Public radiantFlux As Single
        Public photons As Single
        Public luminousFlux_lumen As Single
        Public stats As typ_moments
        Public peakWavelength As Single
        Public peakWavelengthCentroid As Single
        Public peakWavelengthPolyFit As Single
        Public peakWavelengthGaussian As Single
        Public peakWavelengthPoly2ndOrder As Single
        Public dominantWL As Single
        Public dominantWLChromaticityXY As Strciexyz
        Public FWHM As Single
        Public TristimulusXYZ1931 As StrTriStim
        Public TristimulusXYZ1964 As StrTriStim
        Public CIE1931_2deg As Strciexyz
        Public CIE1931_10deg As Strciexyz
        Public CIE1960_UCS As Struv
        Public CIE1976_UCS As Struv
        Public CIE1976_Luv_2deg As typ_Luv
        Public CIE1976_Luv_10deg As typ_Luv
        Public CIE1976_Lab_2deg As typ_Lab
        Public CIE1976_Lab_10deg As typ_Lab
        Public CCT As typ_CCTAnalysis
        Public CRI As tCRI
        Public colorPurity As Single
    End Structure

    Public Structure typ_CCTAnalysis
        Public Kelvin As Single
        Public InverseMilliKelvin As Single
        Public MPCD As Single
        Public Duv As Single
        Public Duv_u As Single
        Public Duv_v As Single
    End Structure

    Public Structure typ_Lab
        Public L_star As Single
        Public a_star As Single
        Public b_star As Single
    End Structure

    Public Structure typ_Luv
        Public L_star As Single
        Public u_star As Single
        Public v_star As Single
    End Structure

    Public Structure typ_arraystats_basic
        Public min As Single
        Public max As Single
        Public mean As Single
    End Structure

    Public Structure typ_moments
        Public mean As Single
        Public averagedeviation As Single
        Public standarddeviation As Single
        Public variance As Single
        Public skewness As Single
        Public kurtosis As Single
    End Structure

    ''' <summary>
    ''' The button caption doubles as connection state: "Connect" runs setup, anything else closes
    ''' communications. Setup order is: initialise settings, select unit 0, set the device ID from
    ''' NUDRadOMAID, then open communications. A return of 1 from the open call means success.
    ''' </summary>
    Public Sub BConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If BConnect.Text = "Connect" Then
            Dim errorcode As Integer
            WLCalLoaded = False
            GSDACQInitSettings()
            GSDACQSetActiveUnit(0)
            GSDACQSetDeviceID(CInt(Fix(NUDRadOMAID.Value)))
            errorcode = GSDACQOpenComm(0)

            If errorcode <> 1 Then
                MessageBox.Show("Unable to open communications [" & Convert.ToString(errorcode) & "]")
            Else
                ' Get Internal Settings to load wavelength calibration coeff
                GSDACQGetHardwareSettings(0)
                ' Run after GetHardwareSettings in this order. This copies the device's settings
                ' into GSDACQ, including the polynomial coefficients used below.
                GSDACQGetInternalSettings(0, GSDACQ)
                ' The order is picked from the highest nonzero coefficient. For example dC4 = 0,
                ' dC3 = 0, dC2 = 1e-5 gives order 2, and only dC0 and dC1 set gives order 1.
                Dim order As Integer = 4 ' Polynomial order for wavelength array

                If GSDACQ.spdata.scoCoeffs.dC4 <> 0 Then
                    order = 4
                ElseIf GSDACQ.spdata.scoCoeffs.dC3 <> 0 Then
                    order = 3
                ElseIf GSDACQ.spdata.scoCoeffs.dC2 <> 0 Then
                    order = 2
                Else
                    order = 1
                End If

                ' A zero constant or zero linear term counts as no calibration. Communications are
                ' closed before returning, so the caption correctly stays "Connect".
                If (GSDACQ.spdata.scoCoeffs.dC0 = 0 Or GSDACQ.spdata.scoCoeffs.dC1 = 0) Then
                    GSDACQCloseComm()
                    MessageBox.Show("Error: no wavelength calibration stored in RadOMA EEPROM.")
                    Return
                End If

                ' An active length of 1024 gives LastPixel = 1023.
                LastPixel = GSDACQGetArrayActiveLength() - 1
                StartWL = CSng(WavelengthForPixelFromPolyCal(GSDACQ.spdata.scoCoeffs, order, 0))

                Dim i As Integer

                ' After the loop, EndWL is WLCal(LastPixel), the wavelength of the last pixel.
                For i = 0 To LastPixel
                    WLCal(i) = CSng(WavelengthForPixelFromPolyCal(GSDACQ.spdata.scoCoeffs, order, i))
                    EndWL = WLCal(i)
                Next
                TBStartWL.Text = StartWL.ToString
                TBEndWL.Text = EndWL.ToString

                ' Fill the PixelNum() array with -1
                For i = 0 To PixelNum.GetUpperBound(0) ' 0 To 1200
                    PixelNum(i) = -1 ' Means there is no pixel
                Next
                For i = 0 To LastPixel
                    ' A wavelength outside the table (negative, 1200 or more, or NaN) gets no
                    ' entry, so the calibration check below still runs.
                    If WLCal(i) > 0 AndAlso WLCal(i) < PixelNum.GetUpperBound(0) Then
                        ' Adding 0.5 before Fix rounds to the nearest nanometre: 532.6 becomes
                        ' 533.1, then 533. When pixels lie closer than 1 nm apart, a later pixel
                        ' overwrites an earlier one at the same nanometre, so the highest pixel
                        ' index wins.
                        PixelNum(CInt(Fix(WLCal(i) + 0.5))) = i
                    End If
                Next i

                ' Check for a valid wavelength calibration, return error if not
                If Single.IsInfinity(StartWL) OrElse Single.IsNaN(StartWL) OrElse Single.IsInfinity(EndWL) OrElse Single.IsNaN(EndWL) OrElse (StartWL < 300 Or StartWL > 500 Or EndWL < 750 Or EndWL > 1200) Then
                    GSDACQCloseComm()
                    MessageBox.Show("Error: invalid wavelength calibration stored in RadOMA EEPROM.")
                    Return
                End If

                ' Set Graph limits
                GraphMinnm = CInt(Int(Math.Max(AmpCal.StartWL, StartWL) / 10) * 10)

                ' EndWL = 0 means no file has ever been loaded. The limit is then the device end
                ' floored to 10 plus 10: 1021.7 gives Int(103.17) = 103, so 1030.
                If AmpCal.EndWL = 0 Then
                    GraphMaxnm = CInt(Int(EndWL / 10 + 1) * 10)
                Else
                    ' Otherwise the smaller whole-nanometre end is used. A file ending at 1000
                    ' with a device ending at 1021.7 gives min(1000, 1021) = 1000, so Int(101) =
                    ' 101 and the limit is 1010.
                    GraphMaxnm = CInt(Int(Math.Min(CShort(Fix(AmpCal.EndWL)), CShort(Fix(EndWL))) / 10 + 1) * 10)
                End If

                WLCalLoaded = True

                BConnect.Text = "Disconnect"
            End If

        Else
            ' Disconnecting leaves WLCal, LastPixel and WLCalLoaded as they were.
            BConnect.Text = "Connect"
            GSDACQCloseComm()
        End If

    End Sub


    ''' <summary>
    ''' Arguments passed in order: target 30 ms, target 55000 counts, background subtraction 1, the
    ''' shutter delay, start pixel 20 (the value of MAXDEFECTIVEPIXELS), end pixel 1021, and the
    ''' defective-pixel list.
    ''' </summary>
    Public Sub BAutoIT_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim newintegrationtime As Single = 0
        Dim errorcode As Integer = 0

        errorcode = GSDACQAutoIntegrationTime4(30, 55000, 1, CInt(Fix(NUDShutterDelay.Value)), MAXDEFECTIVEPIXELS _
                                              , 1021, BadPixelLocation, newintegrationtime)

        If errorcode <> 1 Then
            MessageBox.Show("Error performing auto IT [" & errorcode.ToString & "]")
            Return
        End If

        ' Round it and change to maximum if needs be
        newintegrationtime = CSng(newintegrationtime + 0.5)
        ' NumericUpDown throws when Value is set outside Minimum..Maximum, so the result is
        ' clamped to the maximum first.
        If newintegrationtime > CDbl(NUDIT.Maximum) Then
            newintegrationtime = CSng(NUDIT.Maximum)
        End If

        ' Setting Value raises NUDIT's ValueChanged event when the value differs from the current
        ' one.
        NUDIT.Value = CDec(newintegrationtime)

    End Sub


    ''' <summary>
    ''' Integration time is pushed to the device before scanning so the background matches what
    ''' later scans will use.
    ''' </summary>
    Public Sub BBackgroundScan_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim i As Integer
        Dim errorcode As Integer = 0

        ' Set the integration time before performing the scans
        errorcode = CInt(Fix(GSDACQSetIntegrationTime(CSng(NUDIT.Value))))
        ' The device's returned time, truncated, must equal the requested value. For example 20
        ' requested and 20.0 returned passes.
        If errorcode <> NUDIT.Value Then
            MessageBox.Show("Unable to set integration time [" & Convert.ToString(errorcode) & "]")
            Return
        End If

        errorcode = GSDACQSpectralScan(0, 0, CInt(Fix(NUDShutterDelay.Value)))
        If errorcode <> 1 Then
            MessageBox.Show("Error performing spectral scan [" & Convert.ToString(errorcode) & "]")
            Return
        End If

        ' The scan result reaches managed code only by refreshing GSDACQ from the device's
        ' settings.
        GSDACQGetInternalSettings(0, GSDACQ)

        ' Stored per pixel for BScan_Click to subtract when background collection is unchecked.
        For i = 0 To LastPixel
            background(i) = CSng(GSDACQ.SpectralScanData(i))
        Next


    End Sub


    Public Sub BScan_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim i As Integer
        Dim errorcode As Integer = 0

        Dim MinBackgroundCounts As Double = 0.0, MaxBackgroundCounts As Double = 0.0
        Dim MinSpectralScanCounts As Double = 0.0, MaxSpectralScanCounts As Double = 0.0

        ' Arguments: background subtraction 1 or 0 from the checkbox, 1 average, the shutter
        ' delay, all three filter widths 0, and no defective-pixel list.
        errorcode = GSDACQCompleteScan3(If(CBCollectBackground.Checked, 1, 0), 1, CInt(Fix(NUDShutterDelay.Value)), 0, 0, 0, Nothing, MinBackgroundCounts, MaxBackgroundCounts, MinSpectralScanCounts, MaxSpectralScanCounts)

        If errorcode <> 1 Then
            MessageBox.Show("Error performing spectral scan [" & Convert.ToString(errorcode) & "]")
            Return
        End If

        ' Refreshing GSDACQ is what brings SpectralScanData up to date after the scan.
        GSDACQGetInternalSettings(0, GSDACQ)

        For i = 0 To LastPixel
            ' Unchecked: the stored background array is subtracted, which is all zeros after
            ' BClearBackground or before any background scan. Checked: the device call was told to
            ' handle background itself, so the data is taken as returned.
            If Not CBCollectBackground.Checked Then
                amplitudes(i) = CSng(GSDACQ.SpectralScanData(i) - background(i))
            Else
                amplitudes(i) = CSng(GSDACQ.SpectralScanData(i))
            End If

        Next

        ' If there is no spectral calibration, it will save it in the DN (counts)
        If AmpCal.StartWL = 0 Then
            Units = "Counts"
        Else ' Apply the spectral calibration
            Units = AmpCal.Units

            ' Adjust by the integration time
            Dim ITAdjust As Double = AmpCal.IT / CSng(NUDIT.Value)
            ' Counts scale with integration time, so a file taken at 100 ms applied to a 20 ms
            ' scan gives ITAdjust = 5. The file's amplitudes are first interpolated onto the
            ' pixels' wavelengths, whatever its own wavelength grid.
            Dim AmpCalOnPixels As StrNA
            ' Exactly 1024 elements are needed for the inline marshalling of StrNA, so at most
            ' 1024 pixels can be interpolated.
            AmpCalOnPixels.NewAmplitudes = New Single(1023) {}
            Interpolate2(AmpCal.Wavelengths, AmpCal.Amplitudes, AmpCal.Points, WLCal, AmpCalOnPixels, LastPixel + 1)
            ' Each pixel becomes corrected counts × ITAdjust × the calibration factor interpolated
            ' at that pixel's wavelength.
            For i = 0 To LastPixel
                amplitudes(i) *= CSng(ITAdjust * AmpCalOnPixels.NewAmplitudes(i))
            Next
            ' Calculate Radiometry to show
            errorcode = RadiometryCalc2(WLCal, amplitudes, LastPixel + 1, Radiometric)
            If errorcode <> 1 Then
                TBRadiometric.Text = "Error"
                TBLumens.Text = "Error"
            Else
                TBRadiometric.Text = Radiometric.irradiance.ToString
                TBLumens.Text = Radiometric.luminousFlux.ToString
            End If

            ' Calculate Tristimulus XYZ
            CalcTristimulusXYZ1931_2(WLCal, amplitudes, LastPixel + 1, TriStim)

            ' Change to Lumens
            TriStim.X *= 6.83F
            TriStim.Y *= 6.83F
            TriStim.Z *= 6.83F
            TBPhotometric.Text = Convert.ToString(TriStim.Y)
            TBXYZ.Text = TriStim.X & ", " & Convert.ToString(TriStim.Y) & ", " & Convert.ToString(TriStim.Z)

            ' Calc CIE x,y coordinates
            TristimulusXYZTOCIE1931xyz(TriStim, CIExyz)


            ' Calculate the radiant flux analysis
            errorcode = SpectralAnalysis_RadiantFlux(WLCal, amplitudes, LastPixel + 1, 0, CIExyz, 0, Nothing, Nothing, 0, Nothing, Nothing, 0, RadiantAnalysis)
            If errorcode <> 1 Then
                TBRadiantFlux.Text = "Error"
                TBCCT.Text = "Error"
                TBCRI.Text = "Error"
            Else
                TBRadiantFlux.Text = RadiantAnalysis.radiantFlux.ToString
                TBCCT.Text = RadiantAnalysis.CCT.Kelvin.ToString
                TBCRI.Text = RadiantAnalysis.CRI.Ra.ToString
            End If

            ' Calculate UCS 1976 u' v' coordinates
            errorcode = TristimulusXYZToUCS1976uv(TriStim, u_v)
            TBUCSuv.Text = u_v.u.ToString & ", " & u_v.v.ToString


            ' Find brightest component (I think, for display only), and peak wavelength
            Dim BrightestGaugeIndex As Integer = 0
            TBxy.Text = CIExyz.x & ", " & Convert.ToString(CIExyz.y)

            ' The displayed value is the function's return. The index it writes into
            ' BrightestGaugeIndex is not displayed.
            TBPeakWL.Text = GetPeakWavelength2(WLCal, amplitudes, LastPixel + 1, BrightestGaugeIndex).ToString

            ' Find dominant wavelength 
            Dim illum As New Strciexyz
            illum.x = 1 / 3
            illum.y = 1 / 3
            Dim domWLxycoord As New Strciexyz
            Dim dWL As Single = 0.0
            ' A return of 1 shows the wavelength; anything else shows "???".
            errorcode = DominantWavelength2(CIExyz, illum, domWLxycoord, dWL)

            If errorcode = 1 Then ' No error
                TBDominantWL.Text = Convert.ToString(dWL)
            Else
                TBDominantWL.Text = "???"
            End If

        End If

        ' Plot data
        Chart1.ChartAreas(0).AxisX.Minimum = GraphMinnm
        Chart1.ChartAreas(0).AxisX.Maximum = GraphMaxnm
        Chart1.ChartAreas(0).AxisY.Minimum = 0
        Chart1.ChartAreas(0).AxisX.Title = "nanometers"
        Chart1.ChartAreas(0).AxisY.Title = Units


        Chart1.Series(0).Points.Clear()

        For i = 0 To LastPixel
            ' X values are floored to a tenth of a nanometre: 532.67 becomes Int(5326.7)/10 =
            ' 532.6.
            Chart1.Series(0).Points.AddXY(Int(WLCal(i) * 10) / 10, amplitudes(i))
        Next ' Done plotting data
        Try
            Chart1.ChartAreas(0).AxisX.RoundAxisValues()
            Chart1.Update()
        Catch
            ' Most likely a dataset with one datapoint, doesn't like to autofit axis, so delete data and don't plot anything
            Chart1.Series(0).Points.Clear()
            Chart1.Update()
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Layout read: version line, user line, units line, a count N, then N header lines scanned for
    ''' "[INTEGRATION TIME]", then StartWL, a step-or-count line, and EndWL. A step of 10 or less
    ''' means amplitude-only lines on an even grid. A larger value is a point count followed by
    ''' "wavelength,amplitude" lines. Returns 1 on success and 0 on any exception.
    ''' </summary>
    Function LoadGSpec(ByVal filename As String, ByRef SpecData As StrSpectralFile) As Integer
        Dim fileNum As Integer
        Dim RecData As String
        Dim ValueLocation As Integer
        Dim i, point As Integer

        ' Reset before reading, so a file that fails before its wavelength lines leaves StartWL at
        ' 0, the "no calibration" marker.
        SpecData.StartWL = 0
        SpecData.IT = 0

        ' FreeFile returns the next unused legacy file number. The same number must be used for
        ' reading and closing.
        fileNum = FreeFile()

        Try ' Load data
            FileOpen(fileNum, filename, OpenMode.Input)
            LineInput(fileNum) ' Version
            LineInput(fileNum) ' User
            SpecData.Units = LineInput(fileNum)
            point = Convert.ToInt32(LineInput(fileNum))
            For i = 1 To point
                RecData = LineInput(fileNum).ToUpper

                ' IndexOf gives -1 when the tag is absent; adding 1 makes that 0 (False) and any
                ' found position nonzero (True). The line is upper-cased first, so the match
                ' ignores case.
                If Convert.ToBoolean(RecData.IndexOf("[INTEGRATION TIME]") + 1) Then
                    ' Takes the text before the first space: "20 [INTEGRATION TIME]" gives 20.
                    SpecData.IT = Single.Parse(RecData.Substring(0, RecData.IndexOf(" ")))
                End If
            Next i
            SpecData.StartWL = Single.Parse(LineInput(fileNum))
            SpecData.WLStep = Single.Parse(LineInput(fileNum))
            SpecData.EndWL = Single.Parse(LineInput(fileNum))

            ' Step values of 10 or less are treated as a real nanometre step.
            If SpecData.WLStep <= 10 Then ' New file type

                ' For start 380, step 5 and end 780: (400 / 5) + 1 = 81 points. Fix drops any
                ' partial step when the end is not on the grid.
                SpecData.Points = CInt(Fix((SpecData.EndWL - SpecData.StartWL) / SpecData.WLStep + 1))
                ReDim SpecData.Wavelengths(SpecData.Points - 1)
                ReDim SpecData.Amplitudes(SpecData.Points - 1)

                For i = 0 To SpecData.Points - 1
                    SpecData.Amplitudes(i) = Single.Parse(LineInput(fileNum))
                    SpecData.Wavelengths(i) = SpecData.StartWL + SpecData.WLStep * i
                Next


            Else ' Old file type
                ' Here the value read as the step is the point count. WLStep is then zeroed to
                ' mark this layout.
                SpecData.Points = CInt(Fix(SpecData.WLStep))
                SpecData.WLStep = 0
                ReDim SpecData.Wavelengths(SpecData.Points - 1)
                ReDim SpecData.Amplitudes(SpecData.Points - 1)

                For i = 0 To SpecData.Points - 1
                    RecData = LineInput(fileNum)
                    ' For "532.6,0.25" the comma is at 5, so ValueLocation = 6. The wavelength is
                    ' Substring(0, 5) = "532.6" and the amplitude is the text from 6, "0.25".
                    ValueLocation = RecData.IndexOf(",") + 1
                    SpecData.Wavelengths(i) = Single.Parse(RecData.Substring(0, ValueLocation - 1))
                    SpecData.Amplitudes(i) = Single.Parse(RecData.Substring(ValueLocation, RecData.Length - ValueLocation))
                Next


            End If

            ' Close file
            FileClose(fileNum)

            Return 1

        Catch ' Error Loading Data
            Try
                FileClose(fileNum)
            Catch

            Finally
            End Try
            Return 0

        End Try


    End Function

    ''' <summary>
    ''' Writes the layout LoadGSpec reads. Returns False if any write or close throws, True
    ''' otherwise.
    ''' </summary>
    Function WriteGSpec(ByVal FileName As String) As Boolean
        Dim fileNum As Integer = FreeFile()
        Dim i As Integer

        Try
            FileOpen(fileNum, FileName, OpenMode.Output)

            PrintLine(fileNum, "2.0 [Lumenar Optics Spectral File]")
            PrintLine(fileNum, "RadOMA dll DEMO Data File")
            PrintLine(fileNum, Units)
            ' The header count: LoadGSpec scans the next two lines, the timestamp and the
            ' integration time.
            PrintLine(fileNum, "2")
            PrintLine(fileNum, Now & " [Timestamp]")
            ' The " [Integration Time]" tag follows the number so that, after upper-casing,
            ' LoadGSpec finds the tag and takes the text before the first space.
            PrintLine(fileNum, NUDIT.Text & " [Integration Time]")
            PrintLine(fileNum, StartWL)
            ' The point count goes where LoadGSpec reads the step. Any count above 10 sends the
            ' file down the comma-separated branch, which reads each pixel's own wavelength.
            PrintLine(fileNum, LastPixel + 1)
            PrintLine(fileNum, EndWL)

            For i = 0 To LastPixel
                ' Wavelengths are written at full precision, unlike the tenth-of-a-nanometre
                ' values plotted.
                PrintLine(fileNum, WLCal(i) & "," & Convert.ToString(amplitudes(i)))
            Next

            FileClose(fileNum)
        Catch
            Try
                FileClose(fileNum)
            Catch

            End Try

            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Zeroing makes the background subtraction in BScan_Click have no effect until another
    ''' background scan.
    ''' </summary>
    Public Sub BClearBackground_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim i As Integer
        For i = 0 To LastPixel
            background(i) = 0.0F
        Next
    End Sub

    Public Sub BSaveScan_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' A cancelled dialog saves nothing.
        If Not SFD.ShowDialog = Windows.Forms.DialogResult.OK Then
            Exit Sub
        End If

        If Not WriteGSpec(SFD.FileName) Then
            MessageBox.Show("Unable to save scan file """ & SFD.FileName & """.")
        End If

    End Sub


    Public Sub BBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Not OFD.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Exit Sub
        End If

        ' On failure AmpCal keeps whatever fields LoadGSpec managed to set, and the graph limits
        ' stay unchanged.
        If LoadGSpec(OFD.FileName, AmpCal) <> 1 Then
            MessageBox.Show("Unable to load Amplitude Calibration File """ & OFD.FileName & """")

        Else
            ' Load Cal file
            TBAmpCalFilename.Text = OFD.FileName

            ' Set Graph limits
            GraphMinnm = CInt(Int(Math.Max(CShort(Fix(AmpCal.StartWL)), CShort(Fix(StartWL))) / 10) * 10)
            GraphMaxnm = Convert.ToInt32(Int(Math.Min(CShort(Fix(AmpCal.EndWL)), CShort(Fix(EndWL))) / 10 + 1)) * 10
        End If

    End Sub


    Public Sub TBAmpCalFilename_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Clearing the filename zeroes StartWL, so later scans revert to raw counts. The loaded
        ' arrays are left in place.
        If TBAmpCalFilename.Text = "" Then
            AmpCal.StartWL = 0
        End If
    End Sub

    Public Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Runs only when the filename box already holds a path when the form loads.
        If TBAmpCalFilename.Text = "" Then
            Exit Sub
        End If

        If LoadGSpec(TBAmpCalFilename.Text, AmpCal) <> 1 Then
            MessageBox.Show("Unable to load Amplitude Calibration File """ & TBAmpCalFilename.Text & """.")
            Exit Sub
        End If

        ' The device is not connected yet, so limits come from the file alone. A later connect
        ' recomputes them against the device range.
        GraphMinnm = CInt(Int(AmpCal.StartWL / 10) * 10)
        GraphMaxnm = CInt(Int(AmpCal.EndWL / 10 + 1) * 10)

    End Sub

    ''' <summary>
    ''' The same button starts and stops scanning. A second click is handled during
    ''' Application.DoEvents inside the running loop: it clears continuousScan and returns, and the
    ''' outer loop exits at its next check.
    ''' </summary>
    Public Sub BScanContinuous_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim errorcode As Integer = 0
        Dim ScanCount As Integer = 0

        Dim MinBackgroundCounts As Double = 0.0, MaxBackgroundCounts As Double = 0.0
        Dim MinSpectralScanCounts As Double = 0.0, MaxSpectralScanCounts As Double = 0.0

        If Not continuousScan Then
            continuousScan = True
            BScanContinuous.Text = "Quit Scanning"
            ' Set the integration time before performing the scans
            errorcode = CInt(Fix(GSDACQSetIntegrationTime(CSng(NUDIT.Value))))
            If errorcode <> NUDIT.Value Then
                continuousScan = False
                BScanContinuous.Text = "Continuous Scan"
                MessageBox.Show("Unable to set integration time [" & Convert.ToString(errorcode) & "]")
                Exit Sub
            End If
        Else
            continuousScan = False
            BScanContinuous.Text = "Continuous Scan"
        End If

        Do While continuousScan
            ' DoEvents keeps the UI responsive and lets the stop click and checkbox changes take
            ' effect between scans.
            Application.DoEvents()
            ScanCount += 1
            ' Each pass only triggers a scan and counts it. Data is not copied from GSDACQ or
            ' plotted in this loop.
            errorcode = GSDACQCompleteScan3(If(CBCollectBackground.Checked, 1, 0), 1, CInt(Fix(NUDShutterDelay.Value)), 0, 0, 0, Nothing, MinBackgroundCounts, MaxBackgroundCounts, MinSpectralScanCounts, MaxSpectralScanCounts)
            ' Any failed scan stops the loop and restores the caption before reporting the code.
            If errorcode <> 1 Then
                continuousScan = False
                BScanContinuous.Text = "Continuous Scan"
                MessageBox.Show("Error performing spectral scan [" & Convert.ToString(errorcode) & "]")
                Exit Sub
            End If

            TBScanCount.Text = ScanCount.ToString
            ' Update repaints the box immediately, since the loop holds the UI thread between
            ' DoEvents calls.
            TBScanCount.Update()
        Loop

    End Sub

    ''' <summary>
    ''' Sends the new value to the device. A return of 0 is reported as an error. Otherwise the
    ''' applied time, truncated (20.7 becomes 20), is written back; this raises ValueChanged again
    ''' only if it differs from the current value.
    ''' </summary>
    Private Sub NUDIT_ValueChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim currentIT As Single = 0.0
        Dim targetIT As Single = CSng(NUDIT.Value)

        currentIT = GSDACQSetIntegrationTime(targetIT)
        If currentIT = 0.0 Then
            MessageBox.Show("Error attempting to change integration time [" & currentIT.ToString & "]")
        Else
            NUDIT.Value = CInt(Fix(currentIT))
        End If

    End Sub

    ''' <summary>
    ''' Reads five polynomial coefficients from the device. The "e4" format shows each in scientific
    ''' notation with four decimals, for example 3.4567e+002.
    ''' </summary>
    Private Sub BReadWLCoefficients_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim wlCoeffs() As Double = New Double(4) {}
        Dim result As Integer
        result = GSDACQGetWavelengthPolyCoefficients(wlCoeffs)
        If result <> 1 Then
            MessageBox.Show("Error attempting to read wavelength coefficients [" & result.ToString() & "]")
        End If

        TBWLCoeff0.Text = wlCoeffs(0).ToString("e4")
        TBWLCoeff1.Text = wlCoeffs(1).ToString("e4")
        TBWLCoeff2.Text = wlCoeffs(2).ToString("e4")
        TBWLCoeff3.Text = wlCoeffs(3).ToString("e4")
        TBWLCoeff4.Text = wlCoeffs(4).ToString("e4")


    End Sub


End Class
