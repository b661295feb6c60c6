''' <summary>
''' A scan with an amplitude calibration file loaded, analysed through ObraTor.dll.
''' </summary>
Public Class CalibratedScanTests

    ''' <summary>
    ''' Connects, loads a calibration file that weighs each pixel by weight(wavelength) and scans.
    ''' </summary>
    Private Shared Sub CalibratedScan(ByVal driver As FormDriver, ByVal weight As Func(Of Single, Single))
        ' Connecting first fills WLCal. The calibration is then written on the first 1024 of those
        ' wavelengths with amplitudes weight(wl), an IT of 20 and units "uW/nm", and is browsed in
        ' before the scan that uses it.
        driver.Connect()
        Dim wavelengths = driver.Form.WLCal.Take(1024).ToArray()
        Dim cal = driver.WriteSpectrum("cal.sp", wavelengths, wavelengths.Select(weight).ToArray(), 20, "uW/nm")
        driver.ClickThroughFileDialog("BBrowse", cal)
        driver.Click("BScan")
    End Sub

    Private Shared Function Pair(ByVal driver As FormDriver, ByVal name As String) As Double()
        ' This turns a comma-separated box into numbers, so "0.31,0.33" gives {0.31, 0.33}.
        Return driver.Text(name).Split(","c).Select(Function(v) Double.Parse(v)).ToArray()
    End Function

    <Fact>
    Public Sub CalibratedScanShowsFiguresThatFollowFromTheSpectrum()
        Using driver As New FormDriver()
            Dim form As Form1 = driver.Form
            CalibratedScan(driver, Function(w) 0.001F)
            Assert.Equal("uW/nm", form.Units)

            Dim wl = form.WLCal.Take(1024).ToArray()
            Dim s = form.amplitudes.Take(1024).ToArray()
            Dim integral As Double = 0
            For i As Integer = 1 To 1023
                ' This is the trapezoid rule: each pair of neighbouring pixels adds their mean
                ' amplitude times the wavelength step, so amplitudes 2 and 4 across 1 nm add 3.
                integral += (s(i - 1) + s(i)) / 2.0 * (wl(i) - wl(i - 1))
            Next
            ' Both figures are compared as ratios to the integral, rounded to four decimals, so
            ' the tolerance scales with the size of the value.
            Assert.Equal(1, driver.Number("TBRadiometric") / integral, 4)
            Assert.Equal(1, driver.Number("TBRadiantFlux") / integral, 4)
            ' The text must equal the wavelength at the first highest pixel, because IndexOf
            ' returns the first match.
            Assert.Equal(wl(Array.IndexOf(s, s.Max())).ToString(), driver.Text("TBPeakWL"))

            Dim tri = Pair(driver, "TBXYZ")
            Dim xy = Pair(driver, "TBxy")
            Dim sum As Double = tri.Sum()
            ' The chromaticity pair must equal X and Y divided by X + Y + Z, and the remaining
            ' part, 1 − x − y, must lie between 0 and 1.
            Assert.Equal(tri(0) / sum, xy(0), 5)
            Assert.Equal(tri(1) / sum, xy(1), 5)
            Assert.InRange(1 - xy(0) - xy(1), 0.0, 1.0)
            Assert.Equal(1, driver.Number("TBPhotometric") / driver.Number("TBLumens"), 4)

            Dim uv = Pair(driver, "TBUCSuv")
            ' d is the shared denominator, so u = 4x/d and v = 9y/d.
            Dim d As Double = -2 * xy(0) + 12 * xy(1) + 3
            Assert.Equal(4 * xy(0) / d, uv(0), 4)
            Assert.Equal(9 * xy(1) / d, uv(1), 4)

            Dim n As Double = (xy(0) - 0.332) / (0.1858 - xy(1))
            ' The CCT is recomputed as a cubic in n, which is built from x and y, and compared
            ' after rounding both values to whole numbers.
            Assert.Equal(449 * n ^ 3 + 3525 * n ^ 2 + 6823.3 * n + 5520.33, driver.Number("TBCCT"), 0)
            Assert.Equal("0", driver.Text("TBCRI"))
            Assert.InRange(driver.Number("TBDominantWL"), 380, 780)
        End Using
    End Sub

    <Fact>
    Public Sub ACalibrationOnACoarserGridIsAppliedByWavelength()
        Using driver As New FormDriver()
            Dim form As Form1 = driver.Form
            driver.Connect()
            driver.Click("BScan")
            Dim counts = form.amplitudes.Take(1024).ToArray()
            ' The grid has 81 points from 380 to 780 in steps of 5. Each calibration value is
            ' wl/1000, which is linear in wavelength, so applying it by wavelength must give
            ' counts × WLCal(i)/1000 at each pixel, within 0.01%. The counts used for comparison
            ' come from the uncalibrated scan taken just before.
            Dim grid = Enumerable.Range(0, 81).Select(Function(i) 380.0F + 5 * i).ToArray()
            Dim cal = driver.WriteSpectrum("coarse.sp", grid, grid.Select(Function(wl) wl / 1000).ToArray(), 20, "uW/nm")
            driver.ClickThroughFileDialog("BBrowse", cal)
            driver.Click("BScan")
            For i As Integer = 0 To 1023
                Assert.InRange(form.amplitudes(i) / (counts(i) * form.WLCal(i) / 1000), 0.9999, 1.0001)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub NarrowBandHasItsDominantWavelengthAtItsPeak()
        Using driver As New FormDriver()
            ' The weight is a narrow Gaussian centred at 520 nm; at 522 nm it has already fallen
            ' to e⁻¹.
            CalibratedScan(driver, Function(wl) CSng(Math.Exp(-((wl - 520) / 2) ^ 2)))
            Dim peak As Double = driver.Number("TBPeakWL")
            Assert.InRange(peak, 519, 521)
            Assert.InRange(driver.Number("TBDominantWL"), peak - 1.5, peak + 1.5)
        End Using
    End Sub

    <Fact>
    Public Sub BlueAndRedTogetherHaveNoDominantWavelength()
        Using driver As New FormDriver()
            ' The weight is 1 below 440 nm, 0.2 above 640 nm and 0 in between. For this mix of two
            ' separated bands the box must show "???".
            CalibratedScan(driver, Function(wl) If(wl < 440, 1.0F, If(wl > 640, 0.2F, 0.0F)))
            Assert.Equal("???", driver.Text("TBDominantWL"))
        End Using
    End Sub
End Class
