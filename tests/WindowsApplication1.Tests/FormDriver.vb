' The tests share the simulated instrument and open windows, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives Form1 as a user does: through its controls, on the instrument's stand-in.
''' </summary>
Public NotInheritable Class FormDriver
    Implements IDisposable

    Public ReadOnly Form As New Form1()
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "Form1Tests_" & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' Opens the window, with an amplitude calibration file name already in its box when one is given.
    ''' </summary>
    Public Sub New(Optional ByVal calibrationFile As String = Nothing)
        Directory.CreateDirectory(Folder)
        If calibrationFile IsNot Nothing Then Form.TBAmpCalFilename.Text = calibrationFile
        Form.Show()
        Application.DoEvents()
    End Sub

    Public Function Control(Of T As Control)(ByVal name As String) As T
        Return DirectCast(Form.Controls.Find(name, True).Single(), T)
    End Function

    Public Sub Click(ByVal name As String)
        Control(Of Button)(name).PerformClick()
        Application.DoEvents()
    End Sub

    Public Sub Connect(Optional ByVal id As Integer = 1)
        Form.NUDRadOMAID.Value = id
        Click("BConnect")
        Assert.Equal("Disconnect", Form.BConnect.Text)
    End Sub

    Public Function Text(ByVal name As String) As String
        Return Control(Of TextBox)(name).Text
    End Function

    Public Function Number(ByVal name As String) As Double
        Return Double.Parse(Text(name))
    End Function

    ''' <summary>
    ''' Clicks a button that opens a file dialog and answers the dialog with the file name, as a user
    ''' types it and presses Open or Save (in the layout of Mono's file dialog).
    ''' </summary>
    Public Sub ClickThroughFileDialog(ByVal button As String, ByVal filename As String)
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                For Each dialog As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot Form).ToList()
                    timer.Stop()
                    Dim all = AllControls(dialog)
                    all.OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = filename
                    all.OfType(Of Button)().First(Function(b) b.Text = "Open" OrElse b.Text = "Save").PerformClick()
                Next
            End Sub
        timer.Start()
        Click(button)
        timer.Dispose()
    End Sub

    Private Shared Function AllControls(ByVal parent As Control) As List(Of Control)
        Dim all As New List(Of Control)
        For Each child As Control In parent.Controls
            all.Add(child)
            all.AddRange(AllControls(child))
        Next
        Return all
    End Function

    ''' <summary>
    ''' Writes a spectral file in the layout of Form1.WriteGSpec: start, point count and end, then
    ''' "wavelength,amplitude" lines.
    ''' </summary>
    Public Function WriteSpectrum(ByVal name As String, ByVal wavelengths() As Single, ByVal amplitudes() As Single,
                                  ByVal integrationTime As Single, ByVal units As String) As String
        Dim filename As String = Path.Combine(Folder, name)
        Dim lines As New List(Of String) From {"2.0 [Test Spectral File]", "test", units, "1",
            integrationTime.ToString() & " [Integration Time]", wavelengths(0).ToString(),
            wavelengths.Length.ToString(), wavelengths(wavelengths.Length - 1).ToString()}
        For i As Integer = 0 To wavelengths.Length - 1
            lines.Add(wavelengths(i).ToString() & "," & amplitudes(i).ToString())
        Next
        File.WriteAllLines(filename, lines)
        Return filename
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Form.BConnect.Text = "Disconnect" Then Click("BConnect")
        Form.Close()
        Form.Dispose()
        Try
            Directory.Delete(Folder, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
