''' <summary>
''' Tests that drive Form1 end to end through FormDriver: each test opens its own window, connects
''' with an instrument ID, clicks buttons by name, and then reads the form's controls and public
''' fields. Every test that scans connects first, and after connecting the form must hold 1024
''' rising wavelengths in WLCal. Some tests query the instrument directly through Form1's shared
''' GSDACQ functions to check what the form sent it. Calibration tests write spectral files into the
''' driver's temporary folder and load them through Browse, through LoadGSpec, or by passing a file
''' name to the FormDriver constructor.
''' </summary>
Public Class Form1Tests

    <Fact>
    Public Sub ConnectShowsTheWavelengthRangeAndDisconnectClosesTheInstrument()
        Using driver As New FormDriver()
            Dim form As Form1 = driver.Form
            ' Connect puts 1 in the ID box, clicks BConnect, and requires the button to read
            ' "Disconnect" afterwards.
            driver.Connect(1)
            Assert.True(form.WLCalLoaded)
            Assert.Equal(1023, form.LastPixel)
            Assert.Equal(form.WLCal(0).ToString(), form.TBStartWL.Text)
            Assert.Equal(form.WLCal(1023).ToString(), form.TBEndWL.Text)
            Assert.InRange(form.StartWL, 300, 500)
            Assert.InRange(form.EndWL, 750, 1200)
            ' The wavelength table must rise strictly over all 1024 pixels, from pixel 0 to pixel
            ' 1023.
            For i As Integer = 1 To 1023
                Assert.True(form.WLCal(i) > form.WLCal(i - 1))
            Next
            ' Adding 0.5 and applying Fix rounds the last wavelength half up to whole nm, and
            ' PixelNum must map that back to pixel 1023.
            Assert.Equal(1023, form.PixelNum(CInt(Fix(form.WLCal(1023) + 0.5))))
            ' GraphMaxnm is EndWL raised to the next multiple of 10, and it always lies strictly
            ' above: 1000.3 gives Int(101.03) = 101, so 1010, and exactly 1000 also gives 1010.
            Assert.Equal(CInt(Int(form.EndWL / 10 + 1) * 10), form.GraphMaxnm)

            ' A second click on BConnect disconnects, so the button reverts to "Connect" and
            ' GSDACQOnLine must then report 0.
            driver.Click("BConnect")
            Assert.Equal("Connect", form.BConnect.Text)
            Assert.Equal(0, Form1.GSDACQOnLine())
        End Using
    End Sub

    <Fact>
    Public Sub ChangingTheIntegrationTimeSetsTheInstrumentWithinItsLimits()
        Using driver As New FormDriver()
            driver.Connect()
            Dim current, max, min As Single
            ' Setting the box's Value alone must reach the instrument, so the instrument then
            ' reports 37.
            driver.Form.NUDIT.Value = 37
            Form1.GSDACQGetIntegrationTime(current, max, min)
            Assert.Equal(37.0F, current)

            ' Asking for the box's maximum must leave the instrument at its own maximum, with the
            ' box showing that applied value.
            driver.Form.NUDIT.Value = driver.Form.NUDIT.Maximum
            Form1.GSDACQGetIntegrationTime(current, max, min)
            Assert.Equal(max, current)
            Assert.Equal(CDec(max), driver.Form.NUDIT.Value)   ' the time the instrument applied
        End Using
    End Sub

    <Fact>
    Public Sub AutoITSetsTheTimeThatBringsThePeakToTheTarget()
        Using driver As New FormDriver()
            driver.Connect()
            driver.Click("BAutoIT")
            Dim current, max, min As Single
            Form1.GSDACQGetIntegrationTime(current, max, min)
            Assert.Equal(CDec(current), driver.Form.NUDIT.Value)
            ' The time must have moved away from 20, the time a scan carries before AutoIT (a
            ' saved scan records an IT of 20).
            Assert.NotEqual(20D, driver.Form.NUDIT.Value)

            ' Background collection is switched on before scanning, and the peak is taken over
            ' pixels 20 to 1021. This leaves out the first 20 pixels and the last 2.
            driver.Control(Of CheckBox)("CBCollectBackground").Checked = True
            driver.Click("BScan")
            Dim peak As Single = driver.Form.amplitudes.Skip(20).Take(1002).Max()
            Assert.InRange(peak, 55000 * 0.95, 55000 * 1.05)   ' the time is rounded to whole ms
        End Using
    End Sub

    <Fact>
    Public Sub ScanIsPlottedInCounts()
        Using driver As New FormDriver()
            Dim form As Form1 = driver.Form
            driver.Connect()
            driver.Click("BScan")
            Assert.Equal("Counts", form.Units)
            Dim area = form.Chart1.ChartAreas(0)
            Assert.Equal("Counts", area.AxisY.Title)
            Assert.Equal(CDbl(form.GraphMinnm), area.AxisX.Minimum)
            Assert.Equal(CDbl(form.GraphMaxnm), area.AxisX.Maximum)
            Dim points = form.Chart1.Series(0).Points
            Assert.Equal(1024, points.Count)
            Assert.Equal(form.amplitudes(512), points(512).Y)
            ' X is the wavelength cut to one decimal, so 612.37 becomes 612.3. It is compared at
            ' three decimals because PointF stores Singles.
            Assert.Equal(Int(form.WLCal(512) * 10) / 10, points(512).X, 3)
            ' The scan must show contrast: its maximum must be more than ten times its minimum.
            Assert.True(form.amplitudes.Take(1024).Max() > 10 * form.amplitudes.Take(1024).Min())
        End Using
    End Sub

    <Fact>
    Public Sub ContinuousScanCountsScansUntilTheSecondClick()
        Using driver As New FormDriver()
            driver.Connect()
            ' The first click does not return until the continuous loop ends, so the second click
            ' comes from this timer. It checks every 50 ms and clicks once a scan has been
            ' counted.
            Dim timer As New Timer With {.Interval = 50}
            AddHandler timer.Tick,
                Sub()
                    If driver.Number("TBScanCount") > 0 Then
                        timer.Stop()
                        driver.Click("BScanContinuous")   ' the user's second click, handled inside the loop
                    End If
                End Sub
            timer.Start()
            driver.Click("BScanContinuous")
            timer.Dispose()
            ' Once the loop has stopped, the button label must be back to "Continuous Scan".
            Assert.Equal("Continuous Scan", driver.Form.BScanContinuous.Text)
            Assert.True(driver.Number("TBScanCount") > 0)
        End Using
    End Sub

    <Fact>
    Public Sub BackgroundScanIsSubtractedUntilItIsCleared()
        Using driver As New FormDriver()
            Dim form As Form1 = driver.Form
            driver.Connect()
            driver.Click("BBackgroundScan")
            Dim dark As Single = form.background(0)
            ' The background must be one constant level that is above zero. Subtracting it brings
            ' the scan's minimum to 0, and clearing it brings that minimum back up to the same
            ' level.
            Assert.True(dark > 0)
            Assert.All(form.background.Take(1024), Sub(b) Assert.Equal(dark, b))

            driver.Click("BScan")
            Assert.Equal(0.0F, form.amplitudes.Take(1024).Min())
            driver.Click("BClearBackground")
            Assert.All(form.background.Take(1024), Sub(b) Assert.Equal(0.0F, b))
            driver.Click("BScan")
            Assert.Equal(dark, form.amplitudes.Take(1024).Min())
        End Using
    End Sub

    <Fact>
    Public Sub SavedScanLoadsBackAsACalibrationFileThroughBrowse()
        Using driver As New FormDriver()
            Dim form As Form1 = driver.Form
            driver.Connect()
            driver.Click("BScan")
            Dim filename As String = Path.Combine(driver.Folder, "scan.sp")
            ' The saved file must load back unchanged: 1024 points, an IT of 20, "Counts" as
            ' units, and the same wavelengths and amplitudes.
            driver.ClickThroughFileDialog("BSaveScan", filename)
            Assert.True(File.Exists(filename))

            driver.ClickThroughFileDialog("BBrowse", filename)
            Assert.Equal(filename, form.TBAmpCalFilename.Text)
            Assert.Equal(1024, form.AmpCal.Points)
            Assert.Equal(20.0F, form.AmpCal.IT)
            Assert.Equal("Counts", form.AmpCal.Units)
            Assert.Equal(form.WLCal(100), form.AmpCal.Wavelengths(100), 3)
            Assert.Equal(form.amplitudes.Take(1024), form.AmpCal.Amplitudes)
            ' GraphMinnm is StartWL rounded down to a multiple of 10, so 383.5 gives Fix 383, then
            ' Int(38.3) = 38, so 380.
            Assert.Equal(CInt(Int(Fix(form.StartWL) / 10) * 10), form.GraphMinnm)
            Assert.Equal(CInt(Int(Fix(form.EndWL) / 10 + 1) * 10), form.GraphMaxnm)
        End Using
    End Sub

    <Fact>
    Public Sub EmptyingTheCalibrationBoxSwitchesCalibrationOff()
        Using driver As New FormDriver()
            Dim form As Form1 = driver.Form
            driver.Connect()
            Dim filename = driver.WriteSpectrum("cal.sp", form.WLCal.Take(1024).ToArray(),
                                                Enumerable.Repeat(0.001F, 1024).ToArray(), 20, "uW/nm")
            ' LoadGSpec returns 1 on success. The file is loaded directly here and its name is
            ' typed into the box by hand, not through Browse.
            Assert.Equal(1, form.LoadGSpec(filename, form.AmpCal))
            form.TBAmpCalFilename.Text = filename
            driver.Click("BScan")
            Assert.Equal("uW/nm", form.Units)

            ' Emptying the box alone must switch a scan back to counts, even though AmpCal is
            ' still filled.
            form.TBAmpCalFilename.Text = ""
            driver.Click("BScan")
            Assert.Equal("Counts", form.Units)
            Assert.Equal("Counts", form.Chart1.ChartAreas(0).AxisY.Title)
        End Using
    End Sub

    <Fact>
    Public Sub ReadWLCoefficientsShowsThePolynomialOfTheWavelengthRange()
        Using driver As New FormDriver()
            driver.Connect()
            driver.Click("BReadWLCoefficients")
            Dim c = Enumerable.Range(0, 5).Select(Function(i) driver.Number("TBWLCoeff" & i)).ToArray()
            ' The end wavelength is the quartic c0 + c1·p + … + c4·p⁴ at p = 1023, evaluated in
            ' nested form.
            Dim endWL As Double = c(0) + 1023 * (c(1) + 1023 * (c(2) + 1023 * (c(3) + 1023 * c(4))))
            ' The start must match c0 to one decimal, while the end only has to match to whole nm.
            Assert.Equal(driver.Number("TBStartWL"), c(0), 1)
            Assert.Equal(driver.Number("TBEndWL"), endWL, 0)
        End Using
    End Sub

    <Fact>
    Public Sub LoadWithAFileNamePresetLoadsTheCalibrationAndGraphLimits()
        Dim filename As String
        Using maker As New FormDriver()
            ' The grid runs from 383.5 to 783.5 in steps of 5. The expected limits follow from it:
            ' 383.5 gives 380, and 783.5 gives Int(78.3 + 1) × 10 = 790.
            filename = maker.WriteSpectrum("preset.sp", Enumerable.Range(0, 81).Select(Function(i) 383.5F + 5 * i).ToArray(),
                                           Enumerable.Repeat(2.0F, 81).ToArray(), 10, "W/nm")
            ' The file name reaches the box before Show, so the form must load the file at startup
            ' without any connection.
            Using driver As New FormDriver(filename)
                Assert.Equal(81, driver.Form.AmpCal.Points)
                Assert.Equal(10.0F, driver.Form.AmpCal.IT)
                Assert.Equal(380, driver.Form.GraphMinnm)
                Assert.Equal(790, driver.Form.GraphMaxnm)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub LoadGSpecRefusesAMissingOrGarbledFile()
        Using driver As New FormDriver()
            Dim spec As New Form1.StrSpectralFile
            Assert.Equal(0, driver.Form.LoadGSpec(Path.Combine(driver.Folder, "none.sp"), spec))
            Dim garbled = Path.Combine(driver.Folder, "garbled.sp")
            ' A non-number ("one") in the fourth field must fail and leave StartWL at 0. A "0" in
            ' that field, followed by data rows, must fail too.
            File.WriteAllLines(garbled, {"2.0", "user", "W/nm", "one", "400", "20", "419"})
            Assert.Equal(0, driver.Form.LoadGSpec(garbled, spec))
            Assert.Equal(0.0F, spec.StartWL)   ' no calibration
            File.WriteAllLines(garbled, {"2.0", "user", "W/nm", "0", "400", "20", "419", "400 5", "401 6"})
            Assert.Equal(0, driver.Form.LoadGSpec(garbled, spec))

            Dim stepped = Path.Combine(driver.Folder, "step.sp")
            ' Three amplitude-only rows after the fields 400, 5 and 410 must give the wavelengths
            ' 400, 405 and 410. The integration time 30 is read from before its bracketed text.
            File.WriteAllLines(stepped, {"2.0", "user", "W/nm", "1", "30 [integration time]", "400", "5", "410", "1", "2", "3"})
            Assert.Equal(1, driver.Form.LoadGSpec(stepped, spec))
            Assert.Equal({400.0F, 405, 410}, spec.Wavelengths)
            Assert.Equal(30.0F, spec.IT)
        End Using
    End Sub
End Class
