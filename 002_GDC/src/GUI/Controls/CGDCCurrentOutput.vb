' Draws a chart of output current against process value for a linear current output, using a C1
' chart with two sampled transfer curves and horizontal reference lines for the 0 %, 100 % and
' error currents. Every public property setter stores its field and calls UpdateCtrl. UpdateCtrl
' clears the chart's series, samples the curves through GetSeriesLists and GetCurrentValue, and
' sets the X axis span. It then adds the reference lines and markers, and adds the curves last.
' The marker labels are created once and only repositioned on later updates, while all series are
' rebuilt on each update.
Namespace GUI.Controls
Public Class CGDCCurrentOutput

    ''' <summary>
    ''' Width and height in pixels of the triangle marker bitmaps and of the labels that show them.
    ''' </summary>
    Private Const MARKER_SIZE As Integer = 9
    ''' <summary>
    ''' Selects how the curve treats each side of zero. Positive and Negative pin the other side to
    ''' the zero-flow current. Both keeps the linear line on both sides. AbsoluteValue plots the
    ''' current of |x|, so the curve is mirrored about zero.
    ''' </summary>
    Public Enum ePolarity
        Positive
        Negative
        Both
        AbsoluteValue
    End Enum

    Private m_Polarity As ePolarity = ePolarity.Both
    ''' <summary>
    ''' RangeMin and RangeMax are percentages of the span from Value0Percent to Value100Percent, not
    ''' process values. With the defaults, -120 % maps to -5 + 10 / 100 * -120 = -17, and 120 % maps
    ''' to 7.
    ''' </summary>
    Private m_RangeMin As Double = -120
    Private m_RangeMax As Double = 120
    ''' <summary>
    ''' Process values that map linearly to Current0Percent and Current100Percent. With these
    ''' defaults the slope is 16 / 10 = 1.6 mA per unit, and a value of 0 gives 12 mA.
    ''' </summary>
    Private m_Value0Percent As Double = -5
    Private m_Value100Percent As Double = 5
    ''' <summary>
    ''' Half-widths, in percent of span, of the band around zero where the curves hold the
    ''' zero-value current. LFCHyst narrows the inner band and widens the outer one.
    ''' </summary>
    Private m_LFC As Double = 2
    Private m_LFCHyst As Double = 1
    Private m_Current0Percent As Double = 4
    Private m_Current100Percent As Double = 20
    ''' <summary>
    ''' Final clamp limits for every plotted curve point and for Get0FlowCurrentValue.
    ''' </summary>
    Private m_CurrentMin As Double = 3.8
    Private m_CurrentMax As Double = 20.5
    Private m_XAxisUnit As String = "Flow"
    ''' <summary>
    ''' Level of the red reference line. It affects only that line and its marker, not the curves.
    ''' </summary>
    Private m_ErrorCurrent As Double = 3.5


    ''' <summary>
    ''' Copied onto the marker labels as tooltips on each update.
    ''' </summary>
    Private m_ToolTipTextErrorCurrent As String = "Error Current"
    Private m_ToolTipTextCurrent0Percent As String = "Current 0%"
    Private m_ToolTipTextCurrent100Percent As String = " Current 100%"

    ''' <summary>
    ''' Created lazily on the first update and then kept, so repeated updates move the same labels
    ''' instead of adding new ones to the chart's label collection.
    ''' </summary>
    Private m_ErrorCurrentLabel As C1.Win.C1Chart.Label = Nothing
    Private m_0PercentCurrentLabel As C1.Win.C1Chart.Label = Nothing
    Private m_100PercentCurrentLabel As C1.Win.C1Chart.Label = Nothing

    Public Sub New()

        ' Dieser Aufruf ist für den Windows Form-Designer erforderlich.
        InitializeComponent()

        ' Initialisierungen nach dem Aufruf InitializeComponent() hinzufügen.
        MyInitialize()
    End Sub

    Private Sub MyInitialize()
        InitializeChart()
        UpdateCtrl()
    End Sub

    ''' <summary>
    ''' Fixes the Y axis to 0 to 24 mA, which contains the default 3.5 mA error line and the 3.8 to
    ''' 20.5 mA clamp range. Each UpdateCtrl sets the X axis range afterwards.
    ''' </summary>
    Private Sub InitializeChart()
        Me.C1Chart1.ChartArea.AxisY.Min = 0
        Me.C1Chart1.ChartArea.AxisY.Max = 24
        Me.C1Chart1.ChartArea.AxisX.Alignment = Drawing.StringAlignment.Far
        Me.C1Chart1.ChartArea.AxisY.Text = "[mA]"
        Me.C1Chart1.ChartArea.AxisY.Alignment = Drawing.StringAlignment.Far
        Me.C1Chart1.ChartArea.AxisY.Rotation = C1.Win.C1Chart.RotationEnum.Rotate0
    End Sub

    ''' <summary>
    ''' Rebuilds the whole chart from the current property values. Every property setter calls it,
    ''' so setting several properties redraws once per property.
    ''' </summary>
    Public Sub UpdateCtrl()
        Me.C1Chart1.ChartArea.AxisX.Text = "[" & Me.XAxisUnit & "]"
        Dim l_Value As Double
        l_Value = Math.Max(Math.Abs(Me.Value0Percent), Math.Abs(Me.Value100Percent))

        ' Clearing removes the curves and reference lines of the previous update. The marker
        ' labels live in ChartLabels and survive.
        Me.C1Chart1.ChartGroups(0).ChartData.SeriesList.Clear()

        Dim SeriesList() As C1.Win.C1Chart.ChartDataSeries

        SeriesList = GetSeriesLists()

        Dim Ydist As Double
        Dim XMinScale As Double
        Dim XMaxScale As Double


        ' The axis spans RangeMin - 10 % to RangeMax + 10 %. With defaults that is -5 + 0.1 * -130
        ' = -18 to -5 + 0.1 * 130 = 8. AbsoluteValue mirrors the maximum to give a symmetric -8 to
        ' 8.
        Ydist = (Me.Value100Percent - Me.Value0Percent)
        XMinScale = Me.Value0Percent + Ydist / 100 * (Me.RangeMin - 10)
        XMaxScale = Me.Value0Percent + Ydist / 100 * (Me.RangeMax + 10)
        If Polarity = ePolarity.AbsoluteValue Then
            Me.C1Chart1.ChartArea.AxisX.Max = XMaxScale
            Me.C1Chart1.ChartArea.AxisX.Min = XMaxScale * -1
        Else
            Me.C1Chart1.ChartArea.AxisX.Max = XMaxScale
            Me.C1Chart1.ChartArea.AxisX.Min = XMinScale
        End If

        ' These read AxisX.Min and AxisX.Max, so the horizontal lines and markers span the axis
        ' just assigned.
        SetCurrentRangeSeries()
        SetErrorCurrentSeries()

        ' The curves are added after the three reference lines, so they come last in the series
        ' list.
        Me.C1Chart1.ChartGroups(0).ChartData.SeriesList.Add(SeriesList(0))
        Me.C1Chart1.ChartGroups(0).ChartData.SeriesList.Add(SeriesList(1))
    End Sub

    ''' <summary>
    ''' Returns the current shown at zero flow, normally GetCurrentValue(0). If the whole range lies
    ''' at or above zero, the current at the range start is used instead. If the range ends at or
    ''' below zero, the current at the range end is used, and this wins because it is checked later.
    ''' The result is clamped to CurrentMin..CurrentMax. With defaults the range -17..7 contains
    ''' zero, so 12 mA is returned.
    ''' </summary>
    Private Function Get0FlowCurrentValue() As Double
        Dim Ret As Double
        Dim RangeMinValue As Double
        Dim RangeMaxValue As Double

        Ret = GetCurrentValue(0)
        RangeMinValue = Me.Value0Percent + (Me.Value100Percent - Me.Value0Percent) / 100 * Me.RangeMin
        RangeMaxValue = Me.Value0Percent + (Me.Value100Percent - Me.Value0Percent) / 100 * Me.RangeMax

        If Polarity = ePolarity.AbsoluteValue Then
            If 0 <= RangeMinValue Then
                Ret = GetCurrentValue(Math.Abs(RangeMinValue))
            End If
        Else
            If 0 <= RangeMinValue Then
                Ret = GetCurrentValue(RangeMinValue)
            End If
        End If
        If 0 >= RangeMaxValue Then
            Ret = GetCurrentValue(RangeMaxValue)
        End If

        If Ret >= CurrentMax Then
            Ret = CurrentMax
        ElseIf Ret <= CurrentMin Then
            Ret = CurrentMin
        End If
        Return Ret
    End Function

    ''' <summary>
    ''' Builds two blue curves of 320 samples each that differ only in the width of the flat band
    ''' around zero. S(0) uses the band narrowed by LFCHyst and S(1) the widened one, so together
    ''' they show the hysteresis. Each point starts as the linear current and is then overwritten in
    ''' turn by the band, the range limits, the polarity rule and the clamp, with later steps
    ''' winning.
    ''' </summary>
    Private Function GetSeriesLists() As C1.Win.C1Chart.ChartDataSeries()
        Dim SeriesList(1) As C1.Win.C1Chart.ChartDataSeries
        SeriesList(0) = New C1.Win.C1Chart.ChartDataSeries
        SeriesList(1) = New C1.Win.C1Chart.ChartDataSeries
        Dim S As C1.Win.C1Chart.ChartDataSeries() = SeriesList
        S(0).SymbolStyle.Shape = C1.Win.C1Chart.SymbolShapeEnum.None
        S(0).LineStyle.Color = System.Drawing.Color.Blue
        S(1).SymbolStyle.Shape = C1.Win.C1Chart.SymbolShapeEnum.None
        S(1).LineStyle.Color = System.Drawing.Color.Blue

        Const Points As Integer = 320
        Dim DeltaX As Double
        Dim Xcur As Double
        Dim Ydist As Double
        Dim XMinScale As Double
        Dim XMaxScale As Double
        Dim LfcWidthHalf As Double
        Dim LfcHystWidthHalf As Double
        Dim RangeMinValue As Double
        Dim RangeMaxValue As Double

        Ydist = (Me.Value100Percent - Me.Value0Percent)
        XMinScale = Me.Value0Percent + Ydist / 100 * (Me.RangeMin - 10)
        ' Sampling runs from RangeMin - 10 % to RangeMax + 19 %. With defaults that is -18 to 8.9,
        ' so DeltaX = 26.9 / 320 = 0.0840625 and the last sample lies near 8.82.
        XMaxScale = Me.Value0Percent + Ydist / 100 * (Me.RangeMax + 19)
        DeltaX = (XMaxScale - XMinScale) / Points
        Xcur = XMinScale
        ' Half-widths converted from percent to process units. With defaults they are 0.1 * 2 =
        ' 0.2 and 0.1 * 1 = 0.1.
        LfcWidthHalf = (Me.Value100Percent - Me.Value0Percent) / 100 * LFC
        LfcHystWidthHalf = (Me.Value100Percent - Me.Value0Percent) / 100 * LFCHyst

        RangeMinValue = Me.Value0Percent + (Me.Value100Percent - Me.Value0Percent) / 100 * Me.RangeMin
        RangeMaxValue = Me.Value0Percent + (Me.Value100Percent - Me.Value0Percent) / 100 * Me.RangeMax
        ' Both series get identical X values. Only AbsoluteValue maps |x|, which gives a V shape
        ' mirrored at zero.
        If Polarity = ePolarity.AbsoluteValue Then
            For i As Integer = 0 To (Points - 1)
                S(0).X.Add(Xcur)
                S(0).Y.Add(GetCurrentValue(Math.Abs(Xcur)))
                S(1).X.Add(Xcur)
                S(1).Y.Add(GetCurrentValue(Math.Abs(Xcur)))
                Xcur += DeltaX
            Next
        Else
            For i As Integer = 0 To (Points - 1)
                S(0).X.Add(Xcur)
                S(0).Y.Add(GetCurrentValue(Xcur))
                S(1).X.Add(Xcur)
                S(1).Y.Add(GetCurrentValue(Xcur))
                Xcur += DeltaX
            Next
        End If

        For i As Integer = 0 To (Points - 1)
            ' Inner band for S(0) is -0.2 + 0.1 to 0.2 - 0.1, i.e. -0.1..0.1 with defaults, and
            ' points in it are set to the 12 mA zero-value current. If LFCHyst exceeds LFC the
            ' lower bound lies above the upper and no point qualifies.
            If S(0).X(i) >= (0 - LfcWidthHalf) + LfcHystWidthHalf And S(0).X(i) <= (0 + LfcWidthHalf) - LfcHystWidthHalf Then
                S(0).Y(i) = GetCurrentValue(0)
            End If
            ' Outer band for S(1) is -0.3..0.3 with defaults.
            If S(1).X(i) >= (0 - LfcWidthHalf) - LfcHystWidthHalf And S(1).X(i) <= (0 + LfcWidthHalf) + LfcHystWidthHalf Then
                S(1).Y(i) = GetCurrentValue(0)
            End If

            'limit to range
            If Polarity = ePolarity.AbsoluteValue Then
                ' Outside the range the curves stay flat at the range-end current. X of S(0) is
                ' tested for both series because their X values match. With defaults, below -17
                ' the value is 1.6 * -17 + 12 = -15.2, which the clamp raises to 3.8. Above 7 it
                ' is 23.2, which is cut to 20.5.
                If S(0).X(i) <= RangeMinValue Then
                    S(0).Y(i) = GetCurrentValue(Math.Abs(RangeMinValue))
                    S(1).Y(i) = GetCurrentValue(Math.Abs(RangeMinValue))
                End If
            Else
                If S(0).X(i) <= RangeMinValue Then
                    S(0).Y(i) = GetCurrentValue(RangeMinValue)
                    S(1).Y(i) = GetCurrentValue(RangeMinValue)
                End If
            End If
            If S(0).X(i) >= RangeMaxValue Then
                S(0).Y(i) = GetCurrentValue(RangeMaxValue)
                S(1).Y(i) = GetCurrentValue(RangeMaxValue)
            End If

            ' Positive pins every point at or left of zero to the zero-flow current, and Negative
            ' every point at or right of zero. This overrides the band and range steps on that
            ' side. Both and AbsoluteValue keep the values from above.
            Select Case Polarity
                Case ePolarity.Positive
                    If S(0).X(i) <= 0 Then
                        S(0).Y(i) = Get0FlowCurrentValue()
                        S(1).Y(i) = Get0FlowCurrentValue()
                    End If
                Case ePolarity.Negative
                    If S(0).X(i) >= 0 Then
                        S(0).Y(i) = Get0FlowCurrentValue()
                        S(1).Y(i) = Get0FlowCurrentValue()
                    End If
                Case ePolarity.Both

                Case ePolarity.AbsoluteValue

            End Select


            ' This clamp is the last step, so no curve point leaves CurrentMin..CurrentMax
            ' whatever the earlier steps produced.
            If S(0).Y(i) >= CurrentMax Then
                S(0).Y(i) = CurrentMax
            ElseIf S(0).Y(i) <= CurrentMin Then
                S(0).Y(i) = CurrentMin
            End If

            If S(1).Y(i) >= CurrentMax Then
                S(1).Y(i) = CurrentMax
            ElseIf S(1).Y(i) <= CurrentMin Then
                S(1).Y(i) = CurrentMin
            End If
        Next

        Return SeriesList
    End Function

    ''' <summary>
    ''' Adds dark grey horizontal lines at Current0Percent and Current100Percent across the X axis
    ''' set by UpdateCtrl. An east-pointing triangle marks the left end of each line.
    ''' </summary>
    Private Sub SetCurrentRangeSeries()
        Dim series As New C1.Win.C1Chart.ChartDataSeries
        Dim series2 As New C1.Win.C1Chart.ChartDataSeries

        ' Both labels are created together, so testing one is enough to know whether both exist.
        If m_0PercentCurrentLabel Is Nothing Then
            m_0PercentCurrentLabel = Me.C1Chart1.ChartLabels.LabelsCollection.AddNewLabel
            m_100PercentCurrentLabel = Me.C1Chart1.ChartLabels.LabelsCollection.AddNewLabel
            With m_0PercentCurrentLabel
                .Size = New System.Drawing.Size(MARKER_SIZE, MARKER_SIZE)
                .Image = GetTriangleEast(Drawing.Color.DarkGray, MARKER_SIZE)
                .Style.ForeColor = Drawing.Color.Transparent
                ' DataCoordinate with group 0 makes AttachMethodData.X and Y axis values rather
                ' than pixels. The West compass places the marker to the left of that point.
                .AttachMethod = C1.Win.C1Chart.AttachMethodEnum.DataCoordinate

                .Visible = True
                .AttachMethodData.GroupIndex = 0

                .Connected = False
                .Offset = 0
                .Compass = C1.Win.C1Chart.LabelCompassEnum.West

            End With
            With m_100PercentCurrentLabel
                .Size = New System.Drawing.Size(MARKER_SIZE, MARKER_SIZE)
                .Image = GetTriangleEast(Drawing.Color.DarkGray, MARKER_SIZE)
                .Style.ForeColor = Drawing.Color.Transparent
                .AttachMethod = C1.Win.C1Chart.AttachMethodEnum.DataCoordinate

                .Visible = True
                .AttachMethodData.GroupIndex = 0

                .Connected = False
                .Offset = 0
                .Compass = C1.Win.C1Chart.LabelCompassEnum.West

            End With
        End If


        series.LineStyle.Color = System.Drawing.Color.DarkGray
        series.SymbolStyle.Shape = C1.Win.C1Chart.SymbolShapeEnum.None
        series2.LineStyle.Color = System.Drawing.Color.DarkGray
        series2.SymbolStyle.Shape = C1.Win.C1Chart.SymbolShapeEnum.None

        series.X.Add(Me.C1Chart1.ChartArea.AxisX.Min)
        series.Y.Add(Me.Current0Percent)

        series.X.Add(Me.C1Chart1.ChartArea.AxisX.Max)
        series.Y.Add(Me.Current0Percent)

        series2.X.Add(Me.C1Chart1.ChartArea.AxisX.Min)
        series2.Y.Add(Me.Current100Percent)

        series2.X.Add(Me.C1Chart1.ChartArea.AxisX.Max)
        series2.Y.Add(Me.Current100Percent)

        Me.C1Chart1.ChartGroups(0).ChartData.SeriesList.Add(series)
        Me.C1Chart1.ChartGroups(0).ChartData.SeriesList.Add(series2)

        ' Position and tooltip are refreshed on every call because the axis minimum and the
        ' current levels may have changed since the labels were created.
        With m_0PercentCurrentLabel
            .AttachMethodData.X = Me.C1Chart1.ChartArea.AxisX.Min
            .AttachMethodData.Y = Me.Current0Percent
            .TooltipText = m_ToolTipTextCurrent0Percent
        End With
        With m_100PercentCurrentLabel
            .AttachMethodData.X = Me.C1Chart1.ChartArea.AxisX.Min
            .AttachMethodData.Y = Me.Current100Percent
            .TooltipText = m_ToolTipTextCurrent100Percent
        End With

    End Sub

    ''' <summary>
    ''' Adds the red horizontal ErrorCurrent line across the X axis. A west-pointing red triangle is
    ''' attached at the axis maximum with compass East, so it sits to the right of the line's end.
    ''' </summary>
    Private Sub SetErrorCurrentSeries()
        Dim series As New C1.Win.C1Chart.ChartDataSeries
        Dim series2 As New C1.Win.C1Chart.ChartDataSeries

        If m_ErrorCurrentLabel Is Nothing Then
            m_ErrorCurrentLabel = Me.C1Chart1.ChartLabels.LabelsCollection.AddNewLabel
            With m_ErrorCurrentLabel
                .Size = New System.Drawing.Size(MARKER_SIZE, MARKER_SIZE)
                .Image = GetTriangleWest(Drawing.Color.Red, MARKER_SIZE)
                .Style.ForeColor = Drawing.Color.Transparent
                .AttachMethod = C1.Win.C1Chart.AttachMethodEnum.DataCoordinate

                .Visible = True
                .AttachMethodData.GroupIndex = 0

                .Connected = False
                .Offset = 0
                .Compass = C1.Win.C1Chart.LabelCompassEnum.East

            End With
        End If

        series.LineStyle.Color = System.Drawing.Color.Red
        series.SymbolStyle.Shape = C1.Win.C1Chart.SymbolShapeEnum.None

        series.X.Add(Me.C1Chart1.ChartArea.AxisX.Min)
        series.Y.Add(Me.ErrorCurrent)

        series.X.Add(Me.C1Chart1.ChartArea.AxisX.Max)
        series.Y.Add(Me.ErrorCurrent)

        Me.C1Chart1.ChartGroups(0).ChartData.SeriesList.Add(series)

        With m_ErrorCurrentLabel
            .AttachMethodData.X = Me.C1Chart1.ChartArea.AxisX.Max
            .AttachMethodData.Y = Me.ErrorCurrent
            .TooltipText = m_ToolTipTextErrorCurrent
        End With
    End Sub


    ''' <summary>
    ''' Inserts one point so X stays in ascending order, keeping X and Y at the same index, and
    ''' returns that index. An empty series, or an X not below the last value, appends at the end.
    ''' An X below the first value goes to index 0. Otherwise the loop finds i with X(i) &lt;= a_X
    ''' &lt; X(i + 1) and inserts at i + 1; for example, 2.5 into 1, 2, 3 lands at index 2. The
    ''' existing X values must already be sorted.
    ''' </summary>
    Private Function AddValueToSeries(ByVal a_SeriesList As C1.Win.C1Chart.ChartDataSeries, ByVal a_X As Double, ByVal a_Y As Double) As Integer
        Dim Index As Integer
        If a_SeriesList.X.Length = 0 Then
            Index = a_SeriesList.X.Add(a_X)
            a_SeriesList.Y.Add(a_Y)
            Return Index
        ElseIf (a_SeriesList.X.Length > 0) AndAlso (a_X >= CDbl(a_SeriesList.X(a_SeriesList.X.Length - 1))) Then
            Index = a_SeriesList.X.Add(a_X)
            a_SeriesList.Y.Add(a_Y)
            Return Index
        ElseIf a_X < CDbl(a_SeriesList.X(0)) Then
            a_SeriesList.X.Insert(0, a_X)
            a_SeriesList.Y.Insert(0, a_Y)
            Return 0
        Else
            For i As Integer = 0 To a_SeriesList.X.Length - 1
                If (a_X >= a_SeriesList.X(i)) And (a_X < a_SeriesList.X(i + 1)) Then
                    a_SeriesList.X.Insert(i + 1, a_X)
                    a_SeriesList.Y.Insert(i + 1, a_Y)
                    Return (i + 1)
                End If
            Next
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Maps a process value linearly to a current through (Value0Percent, Current0Percent) and
    ''' (Value100Percent, Current100Percent), with d chosen so the 100 % point is hit exactly. With
    ''' defaults K = 1.6 and d = -8 + 20 = 12, so -5 gives 4 mA and 5 gives 20 mA. No clamping
    ''' happens here. Equal Value0Percent and Value100Percent make the divisor zero, giving an
    ''' infinite or NaN slope.
    ''' </summary>
    Private Function GetCurrentValue(ByVal a_FlowValue As Double) As Double
        Dim K As Double
        Dim d As Double
        Dim CurrentValue As Double

        K = (Me.Current100Percent - Me.Current0Percent) / (m_Value100Percent - m_Value0Percent)
        d = -1 * K * Me.Value100Percent + Me.Current100Percent
        CurrentValue = K * a_FlowValue + d
        Return CurrentValue
    End Function

    ''' <summary>
    ''' Inverse of GetCurrentValue using the same K and d. With defaults, 12 mA gives (12 - 12) /
    ''' 1.6 = 0. Equal Current0Percent and Current100Percent make K zero and the result non-finite.
    ''' </summary>
    Private Function GetFlowValue(ByVal a_CurrentValue As Double) As Double
        Dim K As Double
        Dim d As Double
        Dim FlowValue As Double

        K = (Me.Current100Percent - Me.Current0Percent) / (m_Value100Percent - m_Value0Percent)
        d = -1 * K * Me.Value100Percent + Me.Current100Percent
        FlowValue = (a_CurrentValue - d) / K
        Return FlowValue
    End Function


    ''' <summary>
    ''' Fills a triangle in a new square bitmap with its apex on the right edge. CInt rounds 9 / 2 =
    ''' 4.5 to the even 4, so for MARKER_SIZE the apex is at (8, 4). The brush and Graphics are
    ''' disposed here, and the bitmap goes to the caller's label.
    ''' </summary>
    Private Function GetTriangleEast(ByVal a_color As System.Drawing.Color, ByVal a_size As Integer) As Drawing.Image
        Dim bm As New Drawing.Bitmap(a_size, a_size)
        Dim gr As Drawing.Graphics = Drawing.Graphics.FromImage(bm)
        Dim sb As New Drawing.SolidBrush(a_color)
        gr.FillPolygon(sb, New Drawing.Point() {New Drawing.Point(0, 0), _
                                 New Drawing.Point(a_size - 1, CInt(a_size / 2)), _
                                 New Drawing.Point(0, a_size - 1)})
        sb.Dispose()
        gr.Dispose()
        Return bm
    End Function

    ''' <summary>
    ''' Mirror of GetTriangleEast with the base on the right edge; for size 9 the apex is at (0, 4).
    ''' </summary>
    Private Function GetTriangleWest(ByVal a_color As System.Drawing.Color, ByVal a_size As Integer) As Drawing.Image
        Dim bm As New Drawing.Bitmap(a_size, a_size)
        Dim gr As Drawing.Graphics = Drawing.Graphics.FromImage(bm)
        Dim sb As New Drawing.SolidBrush(a_color)
        gr.FillPolygon(sb, New Drawing.Point() {New Drawing.Point(a_size - 1, 0), _
                                 New Drawing.Point(0, CInt(a_size / 2)), _
                                 New Drawing.Point(a_size - 1, a_size - 1)})
        sb.Dispose()
        gr.Dispose()
        Return bm
    End Function

#Region " Set/Get "
    ''' <summary>
    ''' Each setter in this region stores the value and immediately redraws through UpdateCtrl, with
    ''' no batching. Intermediate combinations, such as equal Value0Percent and Value100Percent
    ''' while both are being changed, are drawn too.
    ''' </summary>
    Public Property Polarity() As ePolarity
        Get
            Return Me.m_Polarity
        End Get
        Set(ByVal Value As ePolarity)
            Me.m_Polarity = Value
            UpdateCtrl()
        End Set
    End Property

    Public Property RangeMin() As Double
        Get
            Return Me.m_RangeMin
        End Get
        Set(ByVal Value As Double)
            Me.m_RangeMin = Value
            UpdateCtrl()
        End Set
    End Property

    Public Property RangeMax() As Double
        Get
            Return Me.m_RangeMax
        End Get
        Set(ByVal Value As Double)
            Me.m_RangeMax = Value
            UpdateCtrl()
        End Set
    End Property


    ''' <summary>
    ''' Changing either end moves the linear mapping. Because RangeMin and RangeMax are percentages
    ''' of this span, it also moves the range limits, the band and the axis.
    ''' </summary>
    Public Property Value0Percent() As Double
        Get
            Return Me.m_Value0Percent
        End Get
        Set(ByVal Value As Double)
            Me.m_Value0Percent = Value
            UpdateCtrl()
        End Set
    End Property

    Public Property Value100Percent() As Double
        Get
            Return Me.m_Value100Percent
        End Get
        Set(ByVal Value As Double)
            Me.m_Value100Percent = Value
            UpdateCtrl()
        End Set
    End Property

    Public Property LFC() As Double
        Get
            Return Me.m_LFC
        End Get
        Set(ByVal Value As Double)
            Me.m_LFC = Value
            UpdateCtrl()
        End Set
    End Property

    Public Property LFCHyst() As Double
        Get
            Return Me.m_LFCHyst
        End Get
        Set(ByVal Value As Double)
            Me.m_LFCHyst = Value
            UpdateCtrl()
        End Set
    End Property

    Public Property Current0Percent() As Double
        Get
            Return Me.m_Current0Percent
        End Get
        Set(ByVal Value As Double)
            Me.m_Current0Percent = Value
            UpdateCtrl()
        End Set
    End Property

    Public Property Current100Percent() As Double
        Get
            Return Me.m_Current100Percent
        End Get
        Set(ByVal Value As Double)
            Me.m_Current100Percent = Value
            UpdateCtrl()
        End Set
    End Property

    ''' <summary>
    ''' The clamps test CurrentMax first. If CurrentMin is set above CurrentMax, every value ends up
    ''' at either CurrentMax or CurrentMin.
    ''' </summary>
    Public Property CurrentMin() As Double
        Get
            Return m_CurrentMin
        End Get
        Set(ByVal Value As Double)
            Me.m_CurrentMin = Value
            UpdateCtrl()
        End Set
    End Property

    Public Property CurrentMax() As Double
        Get
            Return m_CurrentMax
        End Get
        Set(ByVal Value As Double)
            Me.m_CurrentMax = Value
            UpdateCtrl()
        End Set
    End Property

    Public Property XAxisUnit() As String
        Get
            Return Me.m_XAxisUnit
        End Get
        Set(ByVal Value As String)
            Me.m_XAxisUnit = Value
            UpdateCtrl()
        End Set
    End Property

    Public Property ErrorCurrent() As Double
        Get
            Return Me.m_ErrorCurrent
        End Get
        Set(ByVal Value As Double)
            Me.m_ErrorCurrent = Value
            UpdateCtrl()
        End Set
    End Property

    ''' <summary>
    ''' Tooltip setters also redraw because the texts reach the labels only inside
    ''' SetCurrentRangeSeries and SetErrorCurrentSeries.
    ''' </summary>
    Public Property ToolTipTextErrorCurrent() As String
        Get
            Return Me.m_ToolTipTextErrorCurrent
        End Get
        Set(ByVal Value As String)
            Me.m_ToolTipTextErrorCurrent = Value
            UpdateCtrl()
        End Set
    End Property

    Public Property ToolTipTextCurrent0Percent() As String
        Get
            Return Me.m_ToolTipTextCurrent0Percent
        End Get
        Set(ByVal Value As String)
            Me.m_ToolTipTextCurrent0Percent = Value
            UpdateCtrl()
        End Set
    End Property

    Public Property ToolTipTextCurrent100Percent() As String
        Get
            Return Me.m_ToolTipTextCurrent100Percent
        End Get
        Set(ByVal Value As String)
            Me.m_ToolTipTextCurrent100Percent = Value
            UpdateCtrl()
        End Set
    End Property
#End Region
End Class
End Namespace
