Imports C1.Win.C1Chart
Imports JALDETO.Methods
Imports JALDETO.TrendViewer

''' <summary>Measured values, trend values and the current output chart.</summary>
Public Class ViewTests

    ''' <summary>a(0), one selector, and three groups of 8: for mode 1, for mode 2, for an unknown selector.</summary>
    Private Shared Function GroupArgs() As IFunctionArgument()
        Dim list As New List(Of IFunctionArgument) From {Arg("MV", "values"), Arg("", "SELECTOR_START"), Arg("SEL_MODE", "1", "MODE"), Arg("", "SELECTOR_END"), Arg("", "MV_START")}
        For Each group As String() In {({"SEL_MODE;1,3", "FLOW"}), ({"SEL_MODE;2", "TEMP"}), ({"SEL_GONE;1", "PRESS"})}
            list.AddRange({Arg("", "DEPENDENCY_START"), Arg("", group(0)), Arg("", "DEPENDENCY_END"), Arg("", "MEAS_VALUE_START")})
            list.Add(Arg(group(1), "0", group(1) & "_VAL"))
            list.Add(Arg(group(1) & "_MODE", "0", If(group(1) = "FLOW", "MODE", "")))
            For i As Integer = 3 To 8
                list.Add(Arg(group(1) & i, ""))
            Next
        Next
        list.Add(Arg("", "MV_END"))
        Return list.ToArray()
    End Function

    Private Shared ReadOnly ModeTwoDevice() As String = {"MODE" & vbTab & "2", "FLOW_VAL" & vbTab & "12.5", "TEMP_VAL" & vbTab & "21.7", "PRESS_VAL" & vbTab & "1.01"}

    Private Shared Function Shown(ByVal a_view As CMeasurementValue) As String
        Return String.Join(" ", Array.ConvertAll(a_view.Arguments, Function(a) a.ID).Where(Function(id) Not Char.IsDigit(id.Last())))
    End Function

    Private Shared Function ViewIn(ByVal a_host As MethodHost) As CMeasurementValue
        Return a_host.Method.ExternControl.Controls.OfType(Of CMeasurementValue)().Last()
    End Function

    <Fact>
    Public Sub MeasuredValuesShowTheGroupsWhoseDependenciesHoldAndKeepUnknownOnes()
        Using host As New MethodHost("Methods.CGDCMeasuredValues", GroupArgs(), ModeTwoDevice)
            Dim view As CMeasurementValue = DirectCast(host.Method.ExternControl, CMeasurementValue)
            Assert.Equal("MV FLOW FLOW_MODE PRESS PRESS_MODE", Shown(view))
            Assert.Equal({"DTM master data error|Selector SEL_GONE not found."}, host.Env.Messages)
            ' The view shows the device's value of FLOW's item.
            Assert.True(host.WaitFor(Function() view.Controls.OfType(Of ListView)().Single().Items(1).SubItems(1).Text = "12.5"))
        End Using
    End Sub

    <Fact>
    Public Sub MeasuredValues2RebuildForTheSelectorTheDeviceAnswers()
        Using host As New MethodHost("CGDCMeasuredValues2", GroupArgs(), ModeTwoDevice)
            Assert.True(host.WaitFor(Function() Shown(ViewIn(host)) = "MV TEMP TEMP_MODE PRESS PRESS_MODE"))
            Assert.True(ViewIn(host).Enabled)
            Assert.Equal("1.01", host.Arguments.Single(Function(a) a.ID = "PRESS").Value)
            Assert.Single(host.Method.ExternControl.Controls.OfType(Of CMeasurementValue)())
        End Using
    End Sub

    <Fact>
    Public Sub MeasuredValues2AsksBeforeClosingDuringTheFirstReadAndNoKeepsItOpen()
        Using host As New MethodHost("CGDCMeasuredValues2", GroupArgs(), ModeTwoDevice)
            host.Device.openConnection()
            host.Env.Answers.Enqueue(DialogResult.No)
            Assert.False(host.Method.Close())
            Assert.Equal("Initializing|The values are still being read. Cancel?", host.Env.Messages.Last())
            Assert.True(host.Device.IsOpen)
        End Using
    End Sub

    <Fact>
    Public Sub TrendValuesKeepEveryUpdate()
        Using host As New MethodHost("Methods.CGDCTrendValues", GroupArgs(), ModeTwoDevice)
            Dim trend As CTrendViewer = DirectCast(host.Method.ExternControl, CTrendViewer)
            ' A column of the device's values for each of two rounds, then one for the frame's update.
            Assert.True(host.WaitFor(Function() trend.History.Where(Function(values) values(1) = "12.5").Count() = 2))
            host.Arguments(9).Value = "7.5"
            host.Method.UpdateDataToExternalControl(host.Arguments, host.Env)
            Dim flow() As String = trend.History.Select(Function(values) values(1)).ToArray()
            Assert.Equal("0", flow(0))
            Assert.Equal({"12.5", "12.5", "7.5"}, flow.SkipWhile(Function(v) v = "0"))
            Assert.Equal("MV FLOW FLOW_MODE PRESS PRESS_MODE", Shown(trend))
        End Using
    End Sub

    <Fact>
    Public Sub TrendValues2RebuildForTheSelectorAndYesClosesTheConnectionDuringTheFirstRead()
        Using host As New MethodHost("CGDCTrendValues2", GroupArgs(), ModeTwoDevice)
            Assert.True(host.WaitFor(Function() Shown(ViewIn(host)) = "MV TEMP TEMP_MODE PRESS PRESS_MODE"))
            Assert.IsType(Of CTrendViewer)(ViewIn(host))
        End Using
        Using host As New MethodHost("CGDCTrendValues2", GroupArgs(), ModeTwoDevice)
            host.Device.openConnection()
            Assert.True(host.Method.Close())
            Assert.Equal("Initializing|The values are still being read. Cancel?", host.Env.Messages.Last())
            Assert.False(host.Device.IsOpen)
        End Using
    End Sub

    ''' <summary>The two current curves of the chart, sampled at the point nearest to flow x.</summary>
    Private Shared Function CurrentAt(ByVal a_output As GDC.GUI.Controls.CGDCCurrentOutput, ByVal a_x As Double, Optional ByVal a_curve As Integer = 0) As Double
        Dim series As ChartDataSeries = DirectCast(a_output.Controls(0), C1Chart).ChartGroups(0).ChartData.SeriesList(3 + a_curve)
        Dim best As Integer = 0
        For i As Integer = 0 To series.X.Length - 1
            If Math.Abs(series.X(i) - a_x) < Math.Abs(series.X(best) - a_x) Then best = i
        Next
        Return Math.Round(series.Y(best), 1)
    End Function

    <Fact>
    Public Sub CurrentOutputDrawsTheCurrentForEachPolarity()
        Using output As New GDC.GUI.Controls.CGDCCurrentOutput
            Assert.Equal(5, DirectCast(output.Controls(0), C1Chart).ChartGroups(0).ChartData.SeriesList.Count)
            Assert.Equal({8.8, 15.2}, {CurrentAt(output, -2), CurrentAt(output, 2)})
            output.Polarity = GDC.GUI.Controls.CGDCCurrentOutput.ePolarity.Positive
            Assert.Equal({12.0, 15.2}, {CurrentAt(output, -2), CurrentAt(output, 2)})
            output.Polarity = GDC.GUI.Controls.CGDCCurrentOutput.ePolarity.Negative
            Assert.Equal({8.8, 12.0}, {CurrentAt(output, -2), CurrentAt(output, 2)})
            output.Polarity = GDC.GUI.Controls.CGDCCurrentOutput.ePolarity.AbsoluteValue
            Assert.Equal({15.2, 15.2}, {CurrentAt(output, -2), CurrentAt(output, 2)})
        End Using
    End Sub

    <Fact>
    Public Sub CurrentOutputHoldsTheLowFlowCutoffAndTheRangeEndsAndClamps()
        Using output As New GDC.GUI.Controls.CGDCCurrentOutput
            Assert.Equal({12.0, 12.0}, {CurrentAt(output, 0.05), CurrentAt(output, 0.2, 1)})
            Assert.InRange(CurrentAt(output, 0.2), 12.2, 12.5)
            Assert.Equal({3.8, 20.5}, {CurrentAt(output, -17), CurrentAt(output, 7)})
            output.RangeMin = 0
            output.RangeMax = 90
            Assert.Equal({4.0, 18.4}, {CurrentAt(output, -5.5), CurrentAt(output, 5)})
            ' The 4 mA, 20 mA and error-current lines and their markers span the new axis, -6 to 5.
            Dim chart As C1Chart = DirectCast(output.Controls(0), C1Chart)
            Assert.Equal({-6.0, 5.0}, {Math.Round(chart.ChartArea.AxisX.Min, 6), Math.Round(chart.ChartArea.AxisX.Max, 6)})
            Dim ends() As Double = {chart.ChartArea.AxisX.Min, chart.ChartArea.AxisX.Max}
            Assert.All(chart.ChartGroups(0).ChartData.SeriesList.Take(3), Sub(line) Assert.Equal(ends, {line.X(0), line.X(1)}))
            Assert.Equal({ends(0), ends(0), ends(1)}, chart.ChartLabels.LabelsCollection.Select(Function(l) l.AttachMethodData.X))
            output.CurrentMax = 17
            Assert.Equal(17.0, CurrentAt(output, 5))
        End Using
    End Sub

End Class
