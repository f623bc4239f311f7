' Plain stand-in for ComponentOne's chart renderer (C1.Win.C1Chart): keeps the axes, series and
' labels it is given and draws the series as lines.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D

Namespace C1.Win.C1Chart

    Public Enum RotationEnum
        Rotate0
        Rotate90
        Rotate270
    End Enum

    Public Enum SymbolShapeEnum
        None
        Dot
        Box
    End Enum

    Public Enum AttachMethodEnum
        Coordinate
        DataCoordinate
    End Enum

    Public Enum LabelCompassEnum
        North
        East
        South
        West
    End Enum

    Public Class Axis
        Public Property Min() As Double
        Public Property Max() As Double = 1
        Public Property Text() As String = ""
        Public Property Alignment() As StringAlignment
        Public Property Rotation() As RotationEnum
    End Class

    Public Class Area
        Public ReadOnly Property AxisX() As New Axis
        Public ReadOnly Property AxisY() As New Axis
    End Class

    Public Class ChartDataArray
        Private ReadOnly m_Values As New List(Of Double)

        Default Public Property Item(ByVal a_index As Integer) As Double
            Get
                Return m_Values(a_index)
            End Get
            Set(ByVal value As Double)
                m_Values(a_index) = value
            End Set
        End Property

        Public ReadOnly Property Length() As Integer
            Get
                Return m_Values.Count
            End Get
        End Property

        Public Function Add(ByVal a_value As Double) As Integer
            m_Values.Add(a_value)
            Return m_Values.Count - 1
        End Function

        Public Sub Insert(ByVal a_index As Integer, ByVal a_value As Double)
            m_Values.Insert(a_index, a_value)
        End Sub
    End Class

    Public Class SymbolStyle
        Public Property Shape() As SymbolShapeEnum = SymbolShapeEnum.Dot
    End Class

    Public Class LineStyle
        Public Property Color() As Color = Color.Black
    End Class

    Public Class ChartDataSeries
        Public ReadOnly Property X() As New ChartDataArray
        Public ReadOnly Property Y() As New ChartDataArray
        Public ReadOnly Property SymbolStyle() As New SymbolStyle
        Public ReadOnly Property LineStyle() As New LineStyle
    End Class

    Public Class ChartData
        Public ReadOnly Property SeriesList() As New List(Of ChartDataSeries)
    End Class

    Public Class ChartGroup
        Public ReadOnly Property ChartData() As New ChartData
    End Class

    Public Class LabelStyle
        Public Property ForeColor() As Color = Color.Black
    End Class

    Public Class AttachMethodData
        Public Property GroupIndex() As Integer
        Public Property X() As Double
        Public Property Y() As Double
    End Class

    Public Class Label
        Public Property Size() As Size
        Public Property Image() As Image
        Public ReadOnly Property Style() As New LabelStyle
        Public Property AttachMethod() As AttachMethodEnum
        Public ReadOnly Property AttachMethodData() As New AttachMethodData
        Public Property Visible() As Boolean
        Public Property Connected() As Boolean
        Public Property Offset() As Integer
        Public Property Compass() As LabelCompassEnum
        Public Property TooltipText() As String = ""
    End Class

    Public Class LabelsCollection
        Inherits List(Of Label)

        Public Function AddNewLabel() As Label
            Dim l As New Label
            Add(l)
            Return l
        End Function
    End Class

    Public Class ChartLabels
        Public ReadOnly Property LabelsCollection() As New LabelsCollection
    End Class

    Public Class ChartToolTip
        Public Property Enabled() As Boolean
    End Class

    Public Class C1Chart
        Inherits Control
        Implements ISupportInitialize

        Private Const PLOT_MARGIN As Integer = 50

        Public Property PropBag() As String = ""
        Public ReadOnly Property ToolTip() As New ChartToolTip
        Public ReadOnly Property ChartArea() As New Area
        Public ReadOnly Property ChartGroups() As ChartGroup() = {New ChartGroup, New ChartGroup}
        Public ReadOnly Property ChartLabels() As New ChartLabels

        Public Sub New()
            DoubleBuffered = True
            ResizeRedraw = True
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            Invalidate()
        End Sub

        ''' <summary>The point on the control of a data coordinate.</summary>
        Public Function ToPixel(ByVal a_x As Double, ByVal a_y As Double) As PointF
            Dim ax As Axis = ChartArea.AxisX, ay As Axis = ChartArea.AxisY
            Dim w As Single = Math.Max(1, Width - 2 * PLOT_MARGIN), h As Single = Math.Max(1, Height - 2 * PLOT_MARGIN)
            Dim px As Double = PLOT_MARGIN + (a_x - ax.Min) / If(ax.Max = ax.Min, 1, ax.Max - ax.Min) * w
            Dim py As Double = Height - PLOT_MARGIN - (a_y - ay.Min) / If(ay.Max = ay.Min, 1, ay.Max - ay.Min) * h
            Return New PointF(CSng(Math.Max(-10000, Math.Min(10000, px))), CSng(Math.Max(-10000, Math.Min(10000, py))))
        End Function

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim g As Graphics = e.Graphics
            g.Clear(BackColor)
            Dim plot As New Rectangle(PLOT_MARGIN, PLOT_MARGIN, Math.Max(1, Width - 2 * PLOT_MARGIN), Math.Max(1, Height - 2 * PLOT_MARGIN))
            g.DrawRectangle(Pens.Black, plot)
            DrawScale(g, ChartArea.AxisX, True, plot)
            DrawScale(g, ChartArea.AxisY, False, plot)
            g.SetClip(plot)
            g.SmoothingMode = SmoothingMode.AntiAlias
            For Each series As ChartDataSeries In ChartGroups(0).ChartData.SeriesList
                Dim points As New List(Of PointF)
                For i As Integer = 0 To Math.Min(series.X.Length, series.Y.Length) - 1
                    points.Add(ToPixel(series.X(i), series.Y(i)))
                Next
                If points.Count > 1 Then
                    Using pen As New Pen(series.LineStyle.Color, 2)
                        g.DrawLines(pen, points.ToArray())
                    End Using
                End If
            Next
            g.ResetClip()
            For Each label As Label In ChartLabels.LabelsCollection
                If Not label.Visible OrElse label.Image Is Nothing Then Continue For
                Dim p As PointF = ToPixel(label.AttachMethodData.X, label.AttachMethodData.Y)
                Dim x As Single = If(label.Compass = LabelCompassEnum.West, p.X - label.Size.Width, If(label.Compass = LabelCompassEnum.East, p.X, p.X - label.Size.Width / 2.0F))
                g.DrawImage(label.Image, x, p.Y - label.Size.Height / 2.0F, label.Size.Width, label.Size.Height)
            Next
        End Sub

        Private Sub DrawScale(ByVal g As Graphics, ByVal a_axis As Axis, ByVal a_horizontal As Boolean, ByVal a_plot As Rectangle)
            Const TICKS As Integer = 8
            For i As Integer = 0 To TICKS
                Dim v As Double = a_axis.Min + (a_axis.Max - a_axis.Min) * i / TICKS
                Dim text As String = v.ToString("0.##")
                If a_horizontal Then
                    Dim p As PointF = ToPixel(v, ChartArea.AxisY.Min)
                    g.DrawLine(Pens.Black, p.X, a_plot.Bottom, p.X, a_plot.Bottom + 4)
                    g.DrawString(text, Font, Brushes.Black, p.X - 12, a_plot.Bottom + 6)
                Else
                    Dim p As PointF = ToPixel(ChartArea.AxisX.Min, v)
                    g.DrawLine(Pens.Black, a_plot.Left - 4, p.Y, a_plot.Left, p.Y)
                    g.DrawString(text, Font, Brushes.Black, 4, p.Y - 7)
                End If
            Next
            If a_horizontal Then
                g.DrawString(a_axis.Text, Font, Brushes.Black, a_plot.Right - 40, a_plot.Bottom + 22)
            Else
                g.DrawString(a_axis.Text, Font, Brushes.Black, 4, a_plot.Top - 20)
            End If
        End Sub
    End Class

End Namespace
