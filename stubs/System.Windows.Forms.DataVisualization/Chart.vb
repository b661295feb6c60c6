' Stand-in, not the framework's chart: Mono's System.Windows.Forms.DataVisualization throws
' NotImplementedException from Chart.BeginInit, so Form1 of 003_WindowsApplication1 builds on
' this assembly instead. It holds only the members that Form1 uses and paints the points of
' each series as a line inside the axis range, and nothing more.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Drawing
Imports System.Linq
Imports System.Windows.Forms

Namespace System.Windows.Forms.DataVisualization.Charting

    Public Enum SeriesChartType
        Line
    End Enum

    Public Enum ChartDashStyle
        Solid
    End Enum

    ''' <summary>
    ''' Minimum and Maximum are NaN until set; an unset end follows the data.
    ''' </summary>
    Public Class Axis
        Public Property Minimum As Double = Double.NaN
        Public Property Maximum As Double = Double.NaN
        Public Property Title As String = ""

        ''' <summary>
        ''' Widens the range that is set to whole numbers.
        ''' </summary>
        Public Sub RoundAxisValues()
            Minimum = Math.Floor(Minimum)
            Maximum = Math.Ceiling(Maximum)
        End Sub
    End Class

    Public Class ChartArea
        Public Property Name As String = ""
        Public ReadOnly Property AxisX As New Axis()
        Public ReadOnly Property AxisY As New Axis()
    End Class

    Public Class DataPointCollection
        Inherits Collection(Of PointF)

        Public Sub AddXY(ByVal xValue As Double, ByVal yValue As Double)
            Add(New PointF(CSng(xValue), CSng(yValue)))
        End Sub
    End Class

    Public Class Series
        Public Property Name As String = ""
        Public Property ChartArea As String = ""
        Public Property ChartType As SeriesChartType
        Public ReadOnly Property Points As New DataPointCollection()
    End Class

    Public Class Chart
        Inherits Control
        Implements ISupportInitialize

        Public Property BorderlineColor As Color
        Public Property BorderlineDashStyle As ChartDashStyle
        Public Property BorderlineWidth As Integer
        Public ReadOnly Property ChartAreas As New Collection(Of ChartArea)()
        Public ReadOnly Property Series As New Collection(Of Series)()

        Public Sub New()
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
            BackColor = Color.White
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        ''' <summary>
        ''' Repaints with the points as they are now.
        ''' </summary>
        Public Shadows Sub Update()
            Invalidate()
            MyBase.Update()
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            For Each s As Series In Series
                Dim area As ChartArea = ChartAreas.FirstOrDefault(Function(a) a.Name = s.ChartArea)
                If area Is Nothing OrElse s.Points.Count < 2 Then Continue For
                Dim xs = s.Points.Select(Function(p) CDbl(p.X)).ToList()
                Dim ys = s.Points.Select(Function(p) CDbl(p.Y)).ToList()
                Dim x0 As Double = If(Double.IsNaN(area.AxisX.Minimum), xs.Min(), area.AxisX.Minimum)
                Dim x1 As Double = If(Double.IsNaN(area.AxisX.Maximum), xs.Max(), area.AxisX.Maximum)
                Dim y0 As Double = If(Double.IsNaN(area.AxisY.Minimum), ys.Min(), area.AxisY.Minimum)
                Dim y1 As Double = If(Double.IsNaN(area.AxisY.Maximum), ys.Max(), area.AxisY.Maximum)
                If x1 <= x0 OrElse y1 <= y0 Then Continue For
                Dim line = s.Points.Select(Function(p) New PointF(CSng((p.X - x0) / (x1 - x0) * (Width - 1)),
                                                                  CSng((1 - (p.Y - y0) / (y1 - y0)) * (Height - 1)))).ToArray()
                e.Graphics.DrawLines(Pens.RoyalBlue, line)
            Next
        End Sub
    End Class

End Namespace
