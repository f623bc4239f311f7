Imports GDC.GUI.Controls
Imports JALDETO.GUI.Controls

''' <summary>Simulation, calibration and device detection, driven as the user drives them.</summary>
Public Class WizardTests

    Private Shared Function Bar(ByVal a_host As MethodHost) As CJaldetoProgressBar
        Return a_host.Method.ExternControl.Controls.OfType(Of CJaldetoProgressBar)().Single()
    End Function

    ''' <summary>One selector and the 7-entry blocks, each behind its dependency entry.</summary>
    Private Shared Function SimulationArgs(ByVal ParamArray a_blocks()() As String) As List(Of IFunctionArgument)
        Dim list As New List(Of IFunctionArgument) From {Arg("", "SELECTOR_START"), Arg("SEL_MODE", "1", "MODE"), Arg("", "SELECTOR_END"), Arg("", "SIMULATION_START")}
        For Each b As String() In a_blocks
            list.AddRange({Arg("", "DEPENDENCY_START"), Arg("", b(0)), Arg("", "DEPENDENCY_END"), Arg("", "SIM_VALUE_START")})
            list.AddRange({Arg(b(1), b(2)), Arg("", ""), Arg("", "VALUE"), Arg("", b(3)), Arg(b(4), b(5)), Arg("CMD", "", b(6)), Arg("", b(7))})
        Next
        list.Add(Arg("", "SIMULATION_END"))
        Return list
    End Function

    Private Shared ReadOnly FlowBlock() As String = {"SEL_MODE;1", "101", "10", "%.2f", "", "3.6", "SIM_FLOW", "False"}
    Private Shared ReadOnly TemperatureBlock() As String = {"SEL_MODE;1,2", "102", "300", "%.1f", "203", "32", "SIM_TEMP", "True"}
    Private Shared ReadOnly PressureBlock() As String = {"SEL_MODE;2", "103", "1", "%.3f", "", "1", "SIM_PRESS", "False"}
    Private Shared ReadOnly SimulationDevice() As String = {"SIM_FLOW" & vbTab & "0", "SIM_TEMP" & vbTab & "0", "SIM_PRESS" & vbTab & "0", "MODE" & vbTab & "2"}

    Private Shared Function Blocks(ByVal a_host As MethodHost) As CSimulationParamControl()
        Return a_host.Find(Of Panel)("ParamPanel").Controls.OfType(Of CSimulationParamControl)().ToArray()
    End Function

    <Fact>
    Public Sub SimulationShowsTheBlocksWhoseDependenciesHoldAndWritesTheEntryOnce()
        Using host As New MethodHost("Methods.CGDCSimulation", SimulationArgs(FlowBlock, TemperatureBlock, PressureBlock).ToArray(), SimulationDevice)
            Dim shown() As CSimulationParamControl = Blocks(host)
            Assert.Equal({"36.00", "26.8"}, shown.Select(Function(b) b.ParamCtr.Controls.OfType(Of TextBox)().Single().Text))
            shown(0).SimulationButton.PerformClick()
            Assert.False(shown(1).Enabled)
            Assert.Equal("Stop", shown(0).SimulationButton.Text)
            Assert.True(host.WaitFor(Function() shown(1).Enabled))
            Assert.Equal({"SIM_FLOW=10"}, host.Writes)
            Assert.Equal("Simulation|The simulation will change the outputs. Continue?", host.Env.Messages.Single())
            Assert.Equal("Start", shown(0).SimulationButton.Text)
            Assert.False(host.Device.IsOpen)
        End Using
    End Sub

    <Fact>
    Public Sub ContinuousSimulationWritesAgainUntilStop()
        Using host As New MethodHost("Methods.CGDCSimulation", SimulationArgs(FlowBlock, TemperatureBlock).ToArray(), SimulationDevice)
            Dim shown() As CSimulationParamControl = Blocks(host)
            shown(1).SimulationButton.PerformClick()
            Assert.True(host.WaitFor(Function() host.Writes.Count >= 3))
            Assert.False(shown(0).Enabled)
            Assert.True(shown(1).Enabled)
            Assert.Equal("SIM_TEMP=300.0", host.Writes(0))
            shown(1).SimulationButton.PerformClick()
            Assert.True(host.WaitFor(Function() shown(0).Enabled AndAlso Not host.Device.IsOpen))
            Dim count As Integer = host.Writes.Count
            host.Settle()
            Assert.Equal(count, host.Writes.Count)
        End Using
    End Sub

    <Fact>
    Public Sub SimulationRefusesAnInvalidEntryReportsBadDependenciesAndEndsOnAWriteError()
        Dim args As List(Of IFunctionArgument) = SimulationArgs(FlowBlock, TemperatureBlock)
        args(5).Value = "SEL_GONE;1"
        args(16).Value = "SEL_MODE"
        Using host As New MethodHost("Methods.CGDCSimulation", args.ToArray(), SimulationDevice)
            Assert.Equal("DTM master data error|Selector SEL_GONE not found.", host.Env.Messages(0))
            Assert.StartsWith("An Exception occured in Function gdc.Methods.CGDCSimulation.DependentSimValues|Error: Test dependency", host.Env.Messages(1))
            Dim shown() As CSimulationParamControl = Blocks(host)
            Assert.Equal(2, shown.Length)
            DirectCast(shown(0).ParamCtr.Controls.OfType(Of TextBox)().Single(), TextBox).Text = "abc"
            shown(0).SimulationButton.PerformClick()
            host.Settle()
            Assert.Equal("Simulation|The simulation value is invalid.", host.Env.Messages.Last())
            Assert.Empty(host.Writes)
        End Using
        Using host As New MethodHost("Methods.CGDCSimulation", SimulationArgs(FlowBlock, TemperatureBlock).ToArray(), SimulationDevice.Skip(2).ToArray())
            Dim shown() As CSimulationParamControl = Blocks(host)
            shown(1).SimulationButton.PerformClick()
            Assert.True(host.WaitFor(Function() shown(0).Enabled))
            Assert.StartsWith("Communication Error|Error reading/writing SIM_TEMP", host.Env.Messages.Last())
            Assert.Equal("Start", shown(1).SimulationButton.Text)
            Assert.False(host.Device.IsOpen)
        End Using
    End Sub

    <Fact>
    Public Sub Simulation2EnablesAfterTheFirstReadRebuildsForTheSelectorAndWrites()
        Dim args As List(Of IFunctionArgument) = SimulationArgs(FlowBlock, TemperatureBlock, PressureBlock, {"SEL_MODE;2", "104;X", "1", "%.1f", "", "1", "SIM_BAD", "False"})
        args.AddRange({Arg("", "SJ_PARAM_START"), Arg("MODE_R", "1", "MODE"), Arg("", "SJ_PARAM_END")})
        Using host As New MethodHost("CGDCSimulation2", args.ToArray(), SimulationDevice)
            Assert.False(Blocks(host)(0).SimulationButton.Enabled)
            Assert.True(host.WaitFor(Function() Blocks(host).Length = 2 AndAlso Blocks(host)(1).SimulationButton.Enabled))
            Dim pressure As CSimulationParamControl = Blocks(host)(1)
            Assert.Equal(host.Arguments.ToList().IndexOf(host.Arguments.Single(Function(a) a.ID = "103")), pressure.ArgsId)
            DirectCast(pressure.ParamCtr.Controls.OfType(Of TextBox)().Single(), TextBox).Text = "2.5"
            pressure.SimulationButton.PerformClick()
            Assert.True(host.WaitFor(Function() host.Writes.Count = 1 AndAlso pressure.Enabled AndAlso Not host.Device.IsOpen))
            Assert.Equal("SIM_PRESS=2.5", host.Writes.Single())
        End Using
    End Sub

    ''' <summary>Caption key, editor argument, format, class, factor, then the control-table rows.</summary>
    Private Shared Function CalibrationArgs(ByVal ParamArray a_rows() As String) As IFunctionArgument()
        Dim list As New List(Of IFunctionArgument) From {Arg("", "CAP_Cal"), Arg("ZERO", "0.5", "ZERO_WRITE"), Arg("", "%.3f"), Arg("", "VALUE"), Arg("", "1")}
        For Each row As String In a_rows
            list.Add(Arg("", row))
        Next
        list.Add(Arg("SPAN_SHOWN", "0"))
        Return list.ToArray()
    End Function

    Private Shared ReadOnly CalibrationDevice() As String = {"ZERO_READ" & vbTab & "0.75", "ZERO_WRITE" & vbTab & "0.5", "SPAN_READ" & vbTab & "12.25", "SPAN_COPY" & vbTab & "0", "BUSY_READ" & vbTab & "1" & vbTab & "32",
                                                          "SLOW_READ" & vbTab & "0" & vbTab & "13", "LONG_READ" & vbTab & "2200" & vbTab & "13", "_STATE_BYTE" & vbTab & "64", "1116_12_0" & vbTab & "0", "1116_12_1" & vbTab & "0", "1116_12_2" & vbTab & "192", "1116_12_3" & vbTab & "63", "1117_12" & vbTab & "0"}

    ''' <summary>Next, the row's entry in the selection list, Next; returns when the step's answer is in.</summary>
    Private Shared Sub RunRow(ByVal a_host As MethodHost, ByVal a_entry As Integer)
        Bar(a_host).NextButton.PerformClick()
        a_host.Method.ExternControl.Controls.Find("ParamPanel", True)(0).Controls.OfType(Of CSelectionControl)().Single().ComboBox.SelectedIndex = a_entry
        Bar(a_host).NextButton.PerformClick()
        a_host.Settle()
    End Sub

    Private Shared Function Editor(ByVal a_host As MethodHost) As CParameterControl
        Return a_host.Find(Of Panel)("ParamPanel").Controls.OfType(Of CParameterControl)().Single()
    End Function

    Private Shared Function MessageLine(ByVal a_host As MethodHost) As String
        Return a_host.Find(Of Panel)("ParamPanel").Controls.OfType(Of CJaldetoLabel)().Single().Text
    End Function

    <Fact>
    Public Sub CalibrationReadsTheChosenObjectIntoTheEditorAndWritesTheEditedValue()
        Using host As New MethodHost("Methods.CGDCCalibration", CalibrationArgs("H00;LBL_Choose;;;;;", "H11;LBL_Zero;ZERO_READ;;;;", "H31;LBL_Span;SPAN_READ;SPAN_COPY;;;8"), CalibrationDevice)
            RunRow(host, 0)
            Assert.Equal("0.75", Editor(host).Value)
            Assert.True(Editor(host).Visible)
            Assert.Equal("Press Next to adopt the value.", MessageLine(host))
            Editor(host).Value = "0.8"
            Bar(host).NextButton.PerformClick()
            Assert.True(host.WaitFor(Function() host.Writes.Count = 1 AndAlso Not host.Device.IsOpen))
            Assert.Equal("ZERO_WRITE=0.8", host.Writes(0))
            Assert.Equal("0.8", host.Arguments(1).Value)
        End Using
    End Sub

    <Fact>
    Public Sub CalibrationCopiesObject1ToObject2AndRefusesAnInvalidValue()
        Using host As New MethodHost("Methods.CGDCCalibration", CalibrationArgs("H00;LBL_Choose;;;;;", "H11;LBL_Zero;ZERO_READ;;;;", "H31;LBL_Span;SPAN_READ;SPAN_COPY;;;8"), CalibrationDevice)
            RunRow(host, 1)
            Assert.Equal({"SPAN_COPY=12.25"}, host.Writes)
            Assert.Equal("12.25", host.Arguments(8).Value)
            Assert.True(Editor(host).Visible)
            Editor(host).Controls.OfType(Of TextBox)().Single().Text = "x"
            Bar(host).NextButton.PerformClick()
            Assert.Equal("The value is invalid.", MessageLine(host))
            Assert.False(Bar(host).NextButton.Enabled)
            Assert.Single(host.Writes)
        End Using
    End Sub

    <Fact>
    Public Sub CalibrationFollowUpStepsStoreAndExitOrResetOrMoveToTheSecondTable()
        Using host As New MethodHost("Methods.CGDCCalibration", CalibrationArgs("H00;LBL_Choose;;;;;", "H12;LBL_Store;ZERO_READ;;;;", "H13;LBL_Exit;SPAN_READ;;;;"), CalibrationDevice)
            RunRow(host, 0)
            Assert.True(host.WaitFor(Function() host.Writes.Count = 1))
            Assert.Equal("ZERO_WRITE=0.75", host.Writes(0))
            Assert.Equal(Bar(host).Steps, Bar(host).State)
            Bar(host).NextButton.PerformClick()
            RunRow(host, 1)
            Assert.Equal(0, Bar(host).State)
            Assert.Equal("Press Next to start.", MessageLine(host))
        End Using
        Using host As New MethodHost("Methods.CGDCCalibration", CalibrationArgs("H00;LBL_Choose;;;;;", "H17;LBL_Dialog;ZERO_READ;;;;", "H11;LBL_Other;SPAN_READ;;;;", "CTRL_TABLE_02", "H00;LBL_Second;;;;;", "H11;LBL_A;SPAN_READ;;;;", "H11;LBL_B;ZERO_READ;;;;"), CalibrationDevice)
            Assert.Equal(5, Bar(host).Steps)
            RunRow(host, 0)
            Assert.Equal(3, Bar(host).State)
            Assert.Equal("Select an entry and press Next.", MessageLine(host))
            Assert.Equal("LBL_Second", host.Find(Of Panel)("ParamPanel").Controls.OfType(Of CSelectionControl)().Single().Caption.Text)
        End Using
    End Sub

    <Fact>
    Public Sub CalibrationPollsADelayedAnswerAndShowsBusyAndTimeout()
        Using host As New MethodHost("Methods.CGDCCalibration", CalibrationArgs("H00;LBL_Choose;;;;;", "H11;LBL_Slow;SLOW_READ;;;;", "H11;LBL_Busy;BUSY_READ;;;;", "H11;LBL_Long;LONG_READ;;;;"), CalibrationDevice)
            RunRow(host, 0)
            Assert.True(host.WaitFor(Function() Editor(host).Visible))
            Assert.Equal("1.5", Editor(host).Value)
            Bar(host).CancelButton.PerformClick()
            RunRow(host, 1)
            Assert.Equal("The device is busy.", MessageLine(host))
            Assert.False(Bar(host).NextButton.Enabled)
            Bar(host).CancelButton.PerformClick()
            RunRow(host, 2)
            Assert.True(host.WaitFor(Function() Editor(host).Visible))
        End Using
        Dim stuck() As String = CalibrationDevice.Select(Function(line) If(line.StartsWith("_STATE_BYTE"), "_STATE_BYTE" & vbTab & "0", line)).ToArray()
        Using host As New MethodHost("Methods.CGDCCalibration", CalibrationArgs("H00;LBL_Choose;;;;;", "H11;LBL_Slow;SLOW_READ;;;;", "H11;LBL_Other;ZERO_READ;;;;"), stuck)
            RunRow(host, 0)
            Assert.True(host.WaitFor(Function() MessageLine(host) = "Timeout: the calibration failed.", 6))
            host.Settle()
            Assert.Equal("Timeout: the calibration failed.", MessageLine(host))
            Assert.False(Editor(host).Visible)
        End Using
    End Sub

    ''' <summary>Detection type, C number, entry and two preset blocks: a sensor and an output feature.</summary>
    Private Shared Function DetectionArgs(ByVal a_type As String) As IFunctionArgument()
        Return {Arg("", a_type), Arg("", ""), Arg("C_NO", "C000000000"), New CFunctionArgument With {.ID = "DETECT", .Name = "C number"},
                Arg("FEAT_A", ""), Arg("", "2;1;1"), Arg("", "1"), Arg("", "1;AB"), Arg("", "2"), Arg("", "1;CD"),
                Arg("FEAT_B", ""), Arg("", "1;2"), Arg("", "7"), Arg("", "2;X"), Arg("", "3;0123456789")}
    End Function

    Private Shared Function Detect(ByVal a_host As MethodHost, ByVal a_number As String) As String
        Bar(a_host).NextButton.PerformClick()
        a_host.Find(Of CParameterControl)("Conv_Number").Controls.OfType(Of TextBox)().Single().Text = a_number
        Bar(a_host).NextButton.PerformClick()
        Return If(a_host.Find(Of Label)("Lbl_Message").Visible, a_host.Find(Of Label)("Lbl_Message").Text, a_host.Find(Of Label)("Lbl_Instruction").Text)
    End Function

    <Fact>
    Public Sub DeviceDetectionTakesThePresetValuesThatTheNumberSelects()
        Using host As New MethodHost("Methods.CDeviceDetection", DetectionArgs("C"))
            Dim updates As Integer = 0
            AddHandler host.Method.updateDataEvent, Sub(s, e) updates += 1
            Assert.Equal("The C number has been taken. Press Next to finish.", Detect(host, "C1234CX5zz"))
            Assert.Equal({"2", "7"}, {host.Arguments(4).Value, host.Arguments(10).Value})
            Assert.Equal(1, updates)
        End Using
    End Sub

    <Fact>
    Public Sub DeviceDetectionGoesBackWhenTheNumberIsTooShortOrFitsNoOption()
        Using host As New MethodHost("Methods.CDeviceDetection", DetectionArgs("C"))
            Assert.Equal("C number is too short or fits no option.", Detect(host, "C12"))
            Assert.Equal(1, Bar(host).State)
            Assert.Equal("C number is too short or fits no option.", Detect(host, "C1234EX5zz"))
            Assert.Equal("", host.Arguments(4).Value)
            Assert.Empty(host.Env.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub AVNumberSetsTheFeaturesOfTheCNumber()
        Using host As New MethodHost("Methods.CDeviceDetection", DetectionArgs("CG"))
            Detect(host, "CG00004" & "00" & "5" & "0000" & "QRS" & "00000000000")
            Assert.Equal("C0000G1QRS", host.Arguments(2).Value)
        End Using
    End Sub

End Class
