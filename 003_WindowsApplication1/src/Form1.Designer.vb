<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.Container = Nothing

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim ChartArea1 As System.Windows.Forms.DataVisualization.Charting.ChartArea = New System.Windows.Forms.DataVisualization.Charting.ChartArea()
        Dim Series1 As System.Windows.Forms.DataVisualization.Charting.Series = New System.Windows.Forms.DataVisualization.Charting.Series()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.BConnect = New System.Windows.Forms.Button()
        Me.TBStartWL = New System.Windows.Forms.TextBox()
        Me.TBEndWL = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.NUDRadOMAID = New System.Windows.Forms.NumericUpDown()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.BScan = New System.Windows.Forms.Button()
        Me.NUDIT = New System.Windows.Forms.NumericUpDown()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.BAutoIT = New System.Windows.Forms.Button()
        Me.TBAmpCalFilename = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.BBrowse = New System.Windows.Forms.Button()
        Me.Chart1 = New System.Windows.Forms.DataVisualization.Charting.Chart()
        Me.TBRadiometric = New System.Windows.Forms.TextBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.TBPhotometric = New System.Windows.Forms.TextBox()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.TBPeakWL = New System.Windows.Forms.TextBox()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.TBDominantWL = New System.Windows.Forms.TextBox()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.TBxy = New System.Windows.Forms.TextBox()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.TBXYZ = New System.Windows.Forms.TextBox()
        Me.NUDShutterDelay = New System.Windows.Forms.NumericUpDown()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.OFD = New System.Windows.Forms.OpenFileDialog()
        Me.SFD = New System.Windows.Forms.SaveFileDialog()
        Me.BBackgroundScan = New System.Windows.Forms.Button()
        Me.BClearBackground = New System.Windows.Forms.Button()
        Me.BSaveScan = New System.Windows.Forms.Button()
        Me.BScanContinuous = New System.Windows.Forms.Button()
        Me.TBScanCount = New System.Windows.Forms.TextBox()
        Me.TBLumens = New System.Windows.Forms.TextBox()
        Me.lblLumens = New System.Windows.Forms.Label()
        Me.lblu_v = New System.Windows.Forms.Label()
        Me.TBUCSuv = New System.Windows.Forms.TextBox()
        Me.lblRadianFlux = New System.Windows.Forms.Label()
        Me.TBRadiantFlux = New System.Windows.Forms.TextBox()
        Me.lblCCT = New System.Windows.Forms.Label()
        Me.TBCCT = New System.Windows.Forms.TextBox()
        Me.label6 = New System.Windows.Forms.Label()
        Me.TBCRI = New System.Windows.Forms.TextBox()
        Me.grpScan = New System.Windows.Forms.GroupBox()
        Me.lblScanCount = New System.Windows.Forms.Label()
        Me.grpSettings = New System.Windows.Forms.GroupBox()
        Me.CBCollectBackground = New System.Windows.Forms.CheckBox()
        Me.grpScanAnalysis = New System.Windows.Forms.GroupBox()
        Me.BReadWLCoefficients = New System.Windows.Forms.Button()
        Me.TBWLCoeff0 = New System.Windows.Forms.TextBox()
        Me.TBWLCoeff1 = New System.Windows.Forms.TextBox()
        Me.TBWLCoeff2 = New System.Windows.Forms.TextBox()
        Me.TBWLCoeff3 = New System.Windows.Forms.TextBox()
        Me.TBWLCoeff4 = New System.Windows.Forms.TextBox()
        CType(Me.NUDRadOMAID, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NUDIT, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Chart1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NUDShutterDelay, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpScan.SuspendLayout()
        Me.grpSettings.SuspendLayout()
        Me.grpScanAnalysis.SuspendLayout()
        Me.SuspendLayout()
        '
        'BConnect
        '
        Me.BConnect.Location = New System.Drawing.Point(106, 11)
        Me.BConnect.Name = "BConnect"
        Me.BConnect.Size = New System.Drawing.Size(75, 23)
        Me.BConnect.TabIndex = 0
        Me.BConnect.Text = "Connect"
        Me.BConnect.UseVisualStyleBackColor = True
        AddHandler Me.BConnect.Click, AddressOf Me.BConnect_Click
        '
        'TBStartWL
        '
        Me.TBStartWL.Location = New System.Drawing.Point(196, 12)
        Me.TBStartWL.Name = "TBStartWL"
        Me.TBStartWL.ReadOnly = True
        Me.TBStartWL.Size = New System.Drawing.Size(100, 20)
        Me.TBStartWL.TabIndex = 1
        '
        'TBEndWL
        '
        Me.TBEndWL.Location = New System.Drawing.Point(302, 12)
        Me.TBEndWL.Name = "TBEndWL"
        Me.TBEndWL.ReadOnly = True
        Me.TBEndWL.Size = New System.Drawing.Size(100, 20)
        Me.TBEndWL.TabIndex = 2
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(201, 36)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(90, 13)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Start Wavelength"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(312, 36)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(87, 13)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "End Wavelength"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(308, 36)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(87, 13)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "End Wavelength"
        '
        'NUDRadOMAID
        '
        Me.NUDRadOMAID.Location = New System.Drawing.Point(40, 12)
        Me.NUDRadOMAID.Maximum = New Decimal(New Integer() {15, 0, 0, 0})
        Me.NUDRadOMAID.Name = "NUDRadOMAID"
        Me.NUDRadOMAID.Size = New System.Drawing.Size(47, 20)
        Me.NUDRadOMAID.TabIndex = 5
        Me.NUDRadOMAID.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(32, 38)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(65, 13)
        Me.Label4.TabIndex = 6
        Me.Label4.Text = "RadOMA ID"
        '
        'BScan
        '
        Me.BScan.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BScan.Location = New System.Drawing.Point(10, 69)
        Me.BScan.Name = "BScan"
        Me.BScan.Size = New System.Drawing.Size(106, 42)
        Me.BScan.TabIndex = 9
        Me.BScan.Text = "Scan"
        Me.BScan.UseVisualStyleBackColor = True
        AddHandler Me.BScan.Click, AddressOf Me.BScan_Click
        '
        'NUDIT
        '
        Me.NUDIT.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.NUDIT.Location = New System.Drawing.Point(92, 27)
        Me.NUDIT.Maximum = New Decimal(New Integer() {100000, 0, 0, 0})
        Me.NUDIT.Minimum = New Decimal(New Integer() {3, 0, 0, 0})
        Me.NUDIT.Name = "NUDIT"
        Me.NUDIT.Size = New System.Drawing.Size(65, 22)
        Me.NUDIT.TabIndex = 10
        Me.NUDIT.Value = New Decimal(New Integer() {20, 0, 0, 0})
        AddHandler Me.NUDIT.ValueChanged, AddressOf Me.NUDIT_ValueChanged
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(163, 23)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(65, 30)
        Me.Label5.TabIndex = 11
        Me.Label5.Text = "Integration" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Time (ms)"
        '
        'BAutoIT
        '
        Me.BAutoIT.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BAutoIT.Location = New System.Drawing.Point(9, 27)
        Me.BAutoIT.Name = "BAutoIT"
        Me.BAutoIT.Size = New System.Drawing.Size(74, 25)
        Me.BAutoIT.TabIndex = 12
        Me.BAutoIT.Text = "Auto IT"
        Me.BAutoIT.UseVisualStyleBackColor = True
        AddHandler Me.BAutoIT.Click, AddressOf Me.BAutoIT_Click
        '
        'TBAmpCalFilename
        '
        Me.TBAmpCalFilename.Location = New System.Drawing.Point(116, 73)
        Me.TBAmpCalFilename.Name = "TBAmpCalFilename"
        Me.TBAmpCalFilename.Size = New System.Drawing.Size(571, 20)
        Me.TBAmpCalFilename.TabIndex = 17
        AddHandler Me.TBAmpCalFilename.TextChanged, AddressOf Me.TBAmpCalFilename_TextChanged
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(20, 76)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(90, 13)
        Me.Label8.TabIndex = 18
        Me.Label8.Text = "Amplitude Cal File"
        '
        'BBrowse
        '
        Me.BBrowse.Location = New System.Drawing.Point(703, 73)
        Me.BBrowse.Name = "BBrowse"
        Me.BBrowse.Size = New System.Drawing.Size(75, 23)
        Me.BBrowse.TabIndex = 19
        Me.BBrowse.Text = "Browse..."
        Me.BBrowse.UseVisualStyleBackColor = True
        AddHandler Me.BBrowse.Click, AddressOf Me.BBrowse_Click
        '
        'Chart1
        '
        Me.Chart1.BorderlineColor = System.Drawing.Color.RoyalBlue
        Me.Chart1.BorderlineDashStyle = System.Windows.Forms.DataVisualization.Charting.ChartDashStyle.Solid
        Me.Chart1.BorderlineWidth = 4
        ChartArea1.Name = "ChartArea1"
        Me.Chart1.ChartAreas.Add(ChartArea1)
        Me.Chart1.Location = New System.Drawing.Point(12, 408)
        Me.Chart1.Name = "Chart1"
        Series1.ChartArea = "ChartArea1"
        Series1.ChartType = System.Windows.Forms.DataVisualization.Charting.SeriesChartType.Line
        Series1.Name = "Series1"
        Me.Chart1.Series.Add(Series1)
        Me.Chart1.Size = New System.Drawing.Size(778, 269)
        Me.Chart1.TabIndex = 25
        Me.Chart1.Text = "Chart1"
        '
        'TBRadiometric
        '
        Me.TBRadiometric.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TBRadiometric.Location = New System.Drawing.Point(242, 43)
        Me.TBRadiometric.Name = "TBRadiometric"
        Me.TBRadiometric.ReadOnly = True
        Me.TBRadiometric.Size = New System.Drawing.Size(205, 22)
        Me.TBRadiometric.TabIndex = 26
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label11.Location = New System.Drawing.Point(28, 47)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(205, 16)
        Me.Label11.TabIndex = 27
        Me.Label11.Text = "Radiometric (µW/cm², µW/cm²/sr)"
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label12.Location = New System.Drawing.Point(70, 119)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(163, 16)
        Me.Label12.TabIndex = 29
        Me.Label12.Text = "Photometric (lm/m², cd/m²)"
        '
        'TBPhotometric
        '
        Me.TBPhotometric.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TBPhotometric.Location = New System.Drawing.Point(242, 115)
        Me.TBPhotometric.Name = "TBPhotometric"
        Me.TBPhotometric.ReadOnly = True
        Me.TBPhotometric.Size = New System.Drawing.Size(205, 22)
        Me.TBPhotometric.TabIndex = 28
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label16.Location = New System.Drawing.Point(89, 167)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(144, 16)
        Me.Label16.TabIndex = 34
        Me.Label16.Text = "Peak Wavelength (nm)"
        '
        'TBPeakWL
        '
        Me.TBPeakWL.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TBPeakWL.Location = New System.Drawing.Point(242, 163)
        Me.TBPeakWL.Name = "TBPeakWL"
        Me.TBPeakWL.ReadOnly = True
        Me.TBPeakWL.Size = New System.Drawing.Size(205, 22)
        Me.TBPeakWL.TabIndex = 33
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label17.Location = New System.Drawing.Point(14, 191)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(219, 16)
        Me.Label17.TabIndex = 36
        Me.Label17.Text = "Dominant Wavelength (Illum E) (nm)"
        '
        'TBDominantWL
        '
        Me.TBDominantWL.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TBDominantWL.Location = New System.Drawing.Point(242, 187)
        Me.TBDominantWL.Name = "TBDominantWL"
        Me.TBDominantWL.ReadOnly = True
        Me.TBDominantWL.Size = New System.Drawing.Size(205, 22)
        Me.TBDominantWL.TabIndex = 35
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label18.Location = New System.Drawing.Point(78, 239)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(155, 16)
        Me.Label18.TabIndex = 40
        Me.Label18.Text = "CIE 1931 Chromaticity x,y"
        '
        'TBxy
        '
        Me.TBxy.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TBxy.Location = New System.Drawing.Point(242, 235)
        Me.TBxy.Name = "TBxy"
        Me.TBxy.ReadOnly = True
        Me.TBxy.Size = New System.Drawing.Size(205, 22)
        Me.TBxy.TabIndex = 39
        '
        'Label19
        '
        Me.Label19.AutoSize = True
        Me.Label19.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label19.Location = New System.Drawing.Point(58, 215)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(175, 16)
        Me.Label19.TabIndex = 38
        Me.Label19.Text = "CIE 1931 2° Tristimulus X,Y,Z"
        '
        'TBXYZ
        '
        Me.TBXYZ.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TBXYZ.Location = New System.Drawing.Point(242, 211)
        Me.TBXYZ.Name = "TBXYZ"
        Me.TBXYZ.ReadOnly = True
        Me.TBXYZ.Size = New System.Drawing.Size(205, 22)
        Me.TBXYZ.TabIndex = 37
        '
        'NUDShutterDelay
        '
        Me.NUDShutterDelay.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.NUDShutterDelay.Location = New System.Drawing.Point(130, 59)
        Me.NUDShutterDelay.Maximum = New Decimal(New Integer() {99, 0, 0, 0})
        Me.NUDShutterDelay.Name = "NUDShutterDelay"
        Me.NUDShutterDelay.Size = New System.Drawing.Size(65, 22)
        Me.NUDShutterDelay.TabIndex = 42
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label15.Location = New System.Drawing.Point(9, 61)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(117, 16)
        Me.Label15.TabIndex = 41
        Me.Label15.Text = "Shutter Delay (ms)"
        '
        'OFD
        '
        Me.OFD.DefaultExt = "std"
        Me.OFD.Filter = "Cal Files|*.cal|All Files|*.*"
        '
        'SFD
        '
        Me.SFD.DefaultExt = "cal"
        Me.SFD.FileName = "SpectralScan.csv"
        Me.SFD.Filter = "CSV Files|*.csv|All Files|*.*"
        '
        'BBackgroundScan
        '
        Me.BBackgroundScan.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BBackgroundScan.Location = New System.Drawing.Point(10, 24)
        Me.BBackgroundScan.Name = "BBackgroundScan"
        Me.BBackgroundScan.Size = New System.Drawing.Size(106, 42)
        Me.BBackgroundScan.TabIndex = 43
        Me.BBackgroundScan.Text = "Background Scan"
        Me.BBackgroundScan.UseVisualStyleBackColor = True
        AddHandler Me.BBackgroundScan.Click, AddressOf Me.BBackgroundScan_Click
        '
        'BClearBackground
        '
        Me.BClearBackground.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BClearBackground.Location = New System.Drawing.Point(141, 24)
        Me.BClearBackground.Name = "BClearBackground"
        Me.BClearBackground.Size = New System.Drawing.Size(106, 42)
        Me.BClearBackground.TabIndex = 44
        Me.BClearBackground.Text = "Clear Background"
        Me.BClearBackground.UseVisualStyleBackColor = True
        AddHandler Me.BClearBackground.Click, AddressOf Me.BClearBackground_Click
        '
        'BSaveScan
        '
        Me.BSaveScan.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BSaveScan.Location = New System.Drawing.Point(141, 69)
        Me.BSaveScan.Name = "BSaveScan"
        Me.BSaveScan.Size = New System.Drawing.Size(106, 42)
        Me.BSaveScan.TabIndex = 45
        Me.BSaveScan.Text = "Save Spectral Scan"
        Me.BSaveScan.UseVisualStyleBackColor = True
        AddHandler Me.BSaveScan.Click, AddressOf Me.BSaveScan_Click
        '
        'BScanContinuous
        '
        Me.BScanContinuous.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BScanContinuous.Location = New System.Drawing.Point(10, 114)
        Me.BScanContinuous.Name = "BScanContinuous"
        Me.BScanContinuous.Size = New System.Drawing.Size(106, 42)
        Me.BScanContinuous.TabIndex = 46
        Me.BScanContinuous.Text = "Continuous Scan"
        Me.BScanContinuous.UseVisualStyleBackColor = True
        AddHandler Me.BScanContinuous.Click, AddressOf Me.BScanContinuous_Click
        '
        'TBScanCount
        '
        Me.TBScanCount.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TBScanCount.Location = New System.Drawing.Point(141, 134)
        Me.TBScanCount.Name = "TBScanCount"
        Me.TBScanCount.Size = New System.Drawing.Size(55, 22)
        Me.TBScanCount.TabIndex = 47
        Me.TBScanCount.Text = "0"
        '
        'TBLumens
        '
        Me.TBLumens.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TBLumens.Location = New System.Drawing.Point(242, 139)
        Me.TBLumens.Name = "TBLumens"
        Me.TBLumens.Size = New System.Drawing.Size(205, 22)
        Me.TBLumens.TabIndex = 48
        '
        'lblLumens
        '
        Me.lblLumens.AutoSize = True
        Me.lblLumens.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLumens.Location = New System.Drawing.Point(87, 143)
        Me.lblLumens.Name = "lblLumens"
        Me.lblLumens.Size = New System.Drawing.Size(146, 16)
        Me.lblLumens.TabIndex = 49
        Me.lblLumens.Text = "Luminous Flux (lumens)"
        '
        'lblu_v
        '
        Me.lblu_v.AutoSize = True
        Me.lblu_v.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblu_v.Location = New System.Drawing.Point(137, 263)
        Me.lblu_v.Name = "lblu_v"
        Me.lblu_v.Size = New System.Drawing.Size(96, 16)
        Me.lblu_v.TabIndex = 50
        Me.lblu_v.Text = "UCS 1976 u', v'"
        '
        'TBUCSuv
        '
        Me.TBUCSuv.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TBUCSuv.Location = New System.Drawing.Point(242, 259)
        Me.TBUCSuv.Name = "TBUCSuv"
        Me.TBUCSuv.Size = New System.Drawing.Size(205, 22)
        Me.TBUCSuv.TabIndex = 51
        '
        'lblRadianFlux
        '
        Me.lblRadianFlux.AutoSize = True
        Me.lblRadianFlux.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblRadianFlux.Location = New System.Drawing.Point(120, 23)
        Me.lblRadianFlux.Name = "lblRadianFlux"
        Me.lblRadianFlux.Size = New System.Drawing.Size(113, 16)
        Me.lblRadianFlux.TabIndex = 52
        Me.lblRadianFlux.Text = "Radiant Flux (µW)"
        '
        'TBRadiantFlux
        '
        Me.TBRadiantFlux.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TBRadiantFlux.Location = New System.Drawing.Point(242, 19)
        Me.TBRadiantFlux.Name = "TBRadiantFlux"
        Me.TBRadiantFlux.Size = New System.Drawing.Size(205, 22)
        Me.TBRadiantFlux.TabIndex = 53
        '
        'lblCCT
        '
        Me.lblCCT.AutoSize = True
        Me.lblCCT.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCCT.Location = New System.Drawing.Point(179, 71)
        Me.lblCCT.Name = "lblCCT"
        Me.lblCCT.Size = New System.Drawing.Size(54, 16)
        Me.lblCCT.TabIndex = 54
        Me.lblCCT.Text = "CCT (K)"
        '
        'TBCCT
        '
        Me.TBCCT.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TBCCT.Location = New System.Drawing.Point(242, 67)
        Me.TBCCT.Name = "TBCCT"
        Me.TBCCT.Size = New System.Drawing.Size(205, 22)
        Me.TBCCT.TabIndex = 55
        '
        'label6
        '
        Me.label6.AutoSize = True
        Me.label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.label6.Location = New System.Drawing.Point(174, 95)
        Me.label6.Name = "label6"
        Me.label6.Size = New System.Drawing.Size(59, 16)
        Me.label6.TabIndex = 56
        Me.label6.Text = "CRI (Ra)"
        '
        'TBCRI
        '
        Me.TBCRI.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TBCRI.Location = New System.Drawing.Point(242, 91)
        Me.TBCRI.Name = "TBCRI"
        Me.TBCRI.Size = New System.Drawing.Size(205, 22)
        Me.TBCRI.TabIndex = 57
        '
        'grpScan
        '
        Me.grpScan.Controls.Add(Me.BClearBackground)
        Me.grpScan.Controls.Add(Me.lblScanCount)
        Me.grpScan.Controls.Add(Me.BScan)
        Me.grpScan.Controls.Add(Me.BBackgroundScan)
        Me.grpScan.Controls.Add(Me.BSaveScan)
        Me.grpScan.Controls.Add(Me.BScanContinuous)
        Me.grpScan.Controls.Add(Me.TBScanCount)
        Me.grpScan.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.grpScan.Location = New System.Drawing.Point(14, 107)
        Me.grpScan.Name = "grpScan"
        Me.grpScan.Size = New System.Drawing.Size(268, 162)
        Me.grpScan.TabIndex = 58
        Me.grpScan.TabStop = False
        Me.grpScan.Text = "Scan Options"
        '
        'lblScanCount
        '
        Me.lblScanCount.AutoSize = True
        Me.lblScanCount.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblScanCount.Location = New System.Drawing.Point(141, 114)
        Me.lblScanCount.Name = "lblScanCount"
        Me.lblScanCount.Size = New System.Drawing.Size(76, 16)
        Me.lblScanCount.TabIndex = 48
        Me.lblScanCount.Text = "Scan Count"
        '
        'grpSettings
        '
        Me.grpSettings.Controls.Add(Me.CBCollectBackground)
        Me.grpSettings.Controls.Add(Me.BAutoIT)
        Me.grpSettings.Controls.Add(Me.NUDIT)
        Me.grpSettings.Controls.Add(Me.Label5)
        Me.grpSettings.Controls.Add(Me.Label15)
        Me.grpSettings.Controls.Add(Me.NUDShutterDelay)
        Me.grpSettings.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.grpSettings.Location = New System.Drawing.Point(14, 277)
        Me.grpSettings.Name = "grpSettings"
        Me.grpSettings.Size = New System.Drawing.Size(268, 115)
        Me.grpSettings.TabIndex = 59
        Me.grpSettings.TabStop = False
        Me.grpSettings.Text = "Settings"
        '
        'CBCollectBackground
        '
        Me.CBCollectBackground.AutoSize = True
        Me.CBCollectBackground.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CBCollectBackground.Location = New System.Drawing.Point(12, 87)
        Me.CBCollectBackground.Name = "CBCollectBackground"
        Me.CBCollectBackground.Size = New System.Drawing.Size(216, 20)
        Me.CBCollectBackground.TabIndex = 44
        Me.CBCollectBackground.Text = "Collect Background Every Scan"
        Me.CBCollectBackground.UseVisualStyleBackColor = True
        '
        'grpScanAnalysis
        '
        Me.grpScanAnalysis.Controls.Add(Me.TBCRI)
        Me.grpScanAnalysis.Controls.Add(Me.TBRadiometric)
        Me.grpScanAnalysis.Controls.Add(Me.Label11)
        Me.grpScanAnalysis.Controls.Add(Me.TBPhotometric)
        Me.grpScanAnalysis.Controls.Add(Me.label6)
        Me.grpScanAnalysis.Controls.Add(Me.Label12)
        Me.grpScanAnalysis.Controls.Add(Me.TBCCT)
        Me.grpScanAnalysis.Controls.Add(Me.TBPeakWL)
        Me.grpScanAnalysis.Controls.Add(Me.lblCCT)
        Me.grpScanAnalysis.Controls.Add(Me.Label16)
        Me.grpScanAnalysis.Controls.Add(Me.TBRadiantFlux)
        Me.grpScanAnalysis.Controls.Add(Me.TBDominantWL)
        Me.grpScanAnalysis.Controls.Add(Me.lblRadianFlux)
        Me.grpScanAnalysis.Controls.Add(Me.Label17)
        Me.grpScanAnalysis.Controls.Add(Me.TBUCSuv)
        Me.grpScanAnalysis.Controls.Add(Me.TBXYZ)
        Me.grpScanAnalysis.Controls.Add(Me.lblu_v)
        Me.grpScanAnalysis.Controls.Add(Me.Label19)
        Me.grpScanAnalysis.Controls.Add(Me.lblLumens)
        Me.grpScanAnalysis.Controls.Add(Me.TBxy)
        Me.grpScanAnalysis.Controls.Add(Me.TBLumens)
        Me.grpScanAnalysis.Controls.Add(Me.Label18)
        Me.grpScanAnalysis.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.grpScanAnalysis.Location = New System.Drawing.Point(314, 107)
        Me.grpScanAnalysis.Name = "grpScanAnalysis"
        Me.grpScanAnalysis.Size = New System.Drawing.Size(476, 285)
        Me.grpScanAnalysis.TabIndex = 60
        Me.grpScanAnalysis.TabStop = False
        Me.grpScanAnalysis.Text = "Scan Analysis"
        '
        'BReadWLCoefficients
        '
        Me.BReadWLCoefficients.Location = New System.Drawing.Point(413, 11)
        Me.BReadWLCoefficients.Name = "BReadWLCoefficients"
        Me.BReadWLCoefficients.Size = New System.Drawing.Size(173, 22)
        Me.BReadWLCoefficients.TabIndex = 61
        Me.BReadWLCoefficients.Text = "Read Wavelength Coefficients"
        Me.BReadWLCoefficients.UseVisualStyleBackColor = True
        AddHandler Me.BReadWLCoefficients.Click, AddressOf Me.BReadWLCoefficients_Click
        '
        'TBWLCoeff0
        '
        Me.TBWLCoeff0.Location = New System.Drawing.Point(413, 39)
        Me.TBWLCoeff0.Name = "TBWLCoeff0"
        Me.TBWLCoeff0.Size = New System.Drawing.Size(76, 20)
        Me.TBWLCoeff0.TabIndex = 62
        '
        'TBWLCoeff1
        '
        Me.TBWLCoeff1.Location = New System.Drawing.Point(494, 39)
        Me.TBWLCoeff1.Name = "TBWLCoeff1"
        Me.TBWLCoeff1.Size = New System.Drawing.Size(76, 20)
        Me.TBWLCoeff1.TabIndex = 63
        '
        'TBWLCoeff2
        '
        Me.TBWLCoeff2.Location = New System.Drawing.Point(575, 39)
        Me.TBWLCoeff2.Name = "TBWLCoeff2"
        Me.TBWLCoeff2.Size = New System.Drawing.Size(76, 20)
        Me.TBWLCoeff2.TabIndex = 64
        '
        'TBWLCoeff3
        '
        Me.TBWLCoeff3.Location = New System.Drawing.Point(656, 39)
        Me.TBWLCoeff3.Name = "TBWLCoeff3"
        Me.TBWLCoeff3.Size = New System.Drawing.Size(76, 20)
        Me.TBWLCoeff3.TabIndex = 65
        '
        'TBWLCoeff4
        '
        Me.TBWLCoeff4.Location = New System.Drawing.Point(737, 39)
        Me.TBWLCoeff4.Name = "TBWLCoeff4"
        Me.TBWLCoeff4.Size = New System.Drawing.Size(76, 20)
        Me.TBWLCoeff4.TabIndex = 66
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(825, 701)
        Me.Controls.Add(Me.TBWLCoeff4)
        Me.Controls.Add(Me.TBWLCoeff3)
        Me.Controls.Add(Me.TBWLCoeff2)
        Me.Controls.Add(Me.TBWLCoeff1)
        Me.Controls.Add(Me.TBWLCoeff0)
        Me.Controls.Add(Me.BReadWLCoefficients)
        Me.Controls.Add(Me.grpScanAnalysis)
        Me.Controls.Add(Me.grpSettings)
        Me.Controls.Add(Me.grpScan)
        Me.Controls.Add(Me.Chart1)
        Me.Controls.Add(Me.BBrowse)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.TBAmpCalFilename)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.NUDRadOMAID)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TBEndWL)
        Me.Controls.Add(Me.TBStartWL)
        Me.Controls.Add(Me.BConnect)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Form1"
        Me.Text = "Lumenar Optics RadOMA Interface Example"
        AddHandler Me.Load, AddressOf Me.Form1_Load
        CType(Me.NUDRadOMAID, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NUDIT, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Chart1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NUDShutterDelay, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpScan.ResumeLayout(False)
        Me.grpScan.PerformLayout()
        Me.grpSettings.ResumeLayout(False)
        Me.grpSettings.PerformLayout()
        Me.grpScanAnalysis.ResumeLayout(False)
        Me.grpScanAnalysis.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend BConnect As System.Windows.Forms.Button
    Friend TBStartWL As System.Windows.Forms.TextBox
    Friend TBEndWL As System.Windows.Forms.TextBox
    Friend Label1 As System.Windows.Forms.Label
    Friend Label2 As System.Windows.Forms.Label
    Friend Label3 As System.Windows.Forms.Label
    Friend NUDRadOMAID As System.Windows.Forms.NumericUpDown
    Friend Label4 As System.Windows.Forms.Label
    Friend BScan As System.Windows.Forms.Button
    Friend NUDIT As System.Windows.Forms.NumericUpDown
    Friend Label5 As System.Windows.Forms.Label
    Friend BAutoIT As System.Windows.Forms.Button
    Friend TBAmpCalFilename As System.Windows.Forms.TextBox
    Friend Label8 As System.Windows.Forms.Label
    Friend BBrowse As System.Windows.Forms.Button
    Friend Chart1 As System.Windows.Forms.DataVisualization.Charting.Chart
    Friend TBRadiometric As System.Windows.Forms.TextBox
    Friend Label11 As System.Windows.Forms.Label
    Friend Label12 As System.Windows.Forms.Label
    Friend TBPhotometric As System.Windows.Forms.TextBox
    Friend Label16 As System.Windows.Forms.Label
    Friend TBPeakWL As System.Windows.Forms.TextBox
    Friend Label17 As System.Windows.Forms.Label
    Friend TBDominantWL As System.Windows.Forms.TextBox
    Friend Label18 As System.Windows.Forms.Label
    Friend TBxy As System.Windows.Forms.TextBox
    Friend Label19 As System.Windows.Forms.Label
    Friend TBXYZ As System.Windows.Forms.TextBox
    Friend NUDShutterDelay As System.Windows.Forms.NumericUpDown
    Friend Label15 As System.Windows.Forms.Label
    Friend OFD As System.Windows.Forms.OpenFileDialog
    Friend SFD As System.Windows.Forms.SaveFileDialog
    Friend BBackgroundScan As System.Windows.Forms.Button
    Friend BClearBackground As System.Windows.Forms.Button
    Friend BSaveScan As System.Windows.Forms.Button
    Friend BScanContinuous As System.Windows.Forms.Button
    Friend TBScanCount As System.Windows.Forms.TextBox
    Private TBLumens As System.Windows.Forms.TextBox
    Private lblLumens As System.Windows.Forms.Label
    Private lblu_v As System.Windows.Forms.Label
    Private TBUCSuv As System.Windows.Forms.TextBox
    Private lblRadianFlux As System.Windows.Forms.Label
    Private TBRadiantFlux As System.Windows.Forms.TextBox
    Private lblCCT As System.Windows.Forms.Label
    Private TBCCT As System.Windows.Forms.TextBox
    Private label6 As System.Windows.Forms.Label
    Private TBCRI As System.Windows.Forms.TextBox
    Private grpScan As System.Windows.Forms.GroupBox
    Private lblScanCount As System.Windows.Forms.Label
    Private grpSettings As System.Windows.Forms.GroupBox
    Private grpScanAnalysis As System.Windows.Forms.GroupBox
    Private CBCollectBackground As System.Windows.Forms.CheckBox
    Private BReadWLCoefficients As Button
    Private TBWLCoeff0 As TextBox
    Private TBWLCoeff1 As TextBox
    Private TBWLCoeff2 As TextBox
    Private TBWLCoeff3 As TextBox
    Private TBWLCoeff4 As TextBox
End Class
