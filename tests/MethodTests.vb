Imports JALDETO.GUI

''' <summary>The clock, counter reset and HART unit methods and the language switch, shown and driven as the frame does.</summary>
Public Class MethodTests

    Private Shared Function ClockArgs() As IFunctionArgument()
        Return {Arg("RTC", "DD07041E0A1E", "RTC_RAW")}
    End Function

    <Fact>
    Public Sub RtcSettingReadsTheClockAndStoresTheEnteredDate()
        Using host As New MethodHost("Methods.CGdcRTCSetting", ClockArgs(), "RTC_RAW" & vbTab & "E8070C100E05")
            Dim clock As TextBox = host.Find(Of TextBox)("C1DateEdit")
            Assert.True(host.WaitFor(Function() clock.Text = "2024-12-16 14:05"))
            Assert.False(host.Device.IsOpen)
            For Each typed As String In {"2025-01-02 03:04", "2025-1x-31 23:59"}
                clock.Focus()
                clock.Text = typed
                host.Find(Of Button)("BtnApply").Focus()
                host.Click("BtnApply")
            Next
            ' The mistyped date is put back to the last valid one when the entry is left.
            Assert.True(host.WaitFor(Function() host.Writes.Count = 2))
            Assert.Equal({"RTC_RAW=E907010203040000", "RTC_RAW=E907010203040000"}, host.Writes)
            Assert.Equal("E907010203040000", host.Arguments(0).Value)
            Assert.Equal("Set date and time|Are you sure?", host.Env.Messages.Distinct().Single())
            host.Click("BtnGetPCDateTime")
            Assert.StartsWith(Now.ToString("yyyy-MM-dd"), clock.Text)
        End Using
    End Sub

    <Fact>
    Public Sub RtcSettingWritesNothingWhenTheUserAnswersNo()
        Using host As New MethodHost("Methods.CGdcRTCSetting", ClockArgs(), "RTC_RAW" & vbTab & "E8070C100E05")
            host.Settle()
            host.Env.Answers.Enqueue(DialogResult.No)
            host.Click("BtnApply")
            host.Settle()
            Assert.Empty(host.Writes)
        End Using
    End Sub

    <Fact>
    Public Sub RtcSettingIsDisabledWithoutConnection()
        Using host As New MethodHost("Methods.CGdcRTCSetting", ClockArgs())
            Assert.False(host.Find(Of Button)("BtnApply").Enabled)
            Assert.False(host.Find(Of Button)("BtnReadDateFromDevice").Enabled)
            Assert.Equal("2013-04-30 10:30", host.Find(Of TextBox)("C1DateEdit").Text)
        End Using
    End Sub

    <Fact>
    Public Sub RtcSettingReportsADeviceErrorAndClosesTheConnection()
        Using host As New MethodHost("Methods.CGdcRTCSetting", ClockArgs(), "OTHER" & vbTab & "1")
            Assert.True(host.WaitFor(Function() host.Env.Messages.Count = 1))
            Assert.StartsWith("Communication Error|Error reading/writing RTC_RAW" & vbCrLf & "Response Code: 2", host.Env.Messages(0))
            Assert.False(host.Device.IsOpen)
        End Using
    End Sub

    <Fact>
    Public Sub ResetCounterWritesOneThenZeroAndClosesTheConnection()
        Using host As New MethodHost("Methods.CGdcResetPBCounter", {Arg("TOT", "0", "TOT_RESET")}, "TOT_RESET" & vbTab & "5")
            Assert.Equal(1, host.Arguments(0).IntValue)
            host.Click("CJaldetoButtonReset")
            Assert.True(host.WaitFor(Function() host.Writes.Count = 2 AndAlso Not host.Device.IsOpen))
            Assert.Equal({"TOT_RESET=1", "TOT_RESET=0"}, host.Writes)
            Assert.Equal("Reset totalizer|Are you sure?", host.Env.Messages.Single())
        End Using
    End Sub

    <Fact>
    Public Sub ResetCounterDoesNothingOnNoAndIsDisabledOffline()
        Using host As New MethodHost("Methods.CGdcResetPBCounter", {Arg("TOT", "0", "TOT_RESET")}, "TOT_RESET" & vbTab & "5")
            host.Env.Answers.Enqueue(DialogResult.No)
            host.Click("CJaldetoButtonReset")
            host.Settle()
            Assert.Empty(host.Writes)
        End Using
        Using host As New MethodHost("Methods.CGdcResetPBCounter", {Arg("TOT", "0", "TOT_RESET")})
            Assert.False(host.Method.ExternControl.Enabled)
        End Using
    End Sub

    Private Shared Function UnitArgs(ByVal a_choice As String) As IFunctionArgument()
        Return {Arg("SEL", a_choice), Arg("", "DISPLAY_UNITS_START"), Arg("D_FLOW", "", "DISP_FLOW"), Arg("D_TEMP", "", "DISP_TEMP"), Arg("", "DISPLAY_UNITS_END"),
                Arg("", "HART_DEFAULT_UNITS_START"), Arg("DEF_FLOW", "", "FLOW_37"), Arg("DEF_TEMP", "", "TEMP_37"), Arg("", "HART_DEFAULT_UNITS_END"),
                Arg("", "HART_UNITS_START"), Arg("H_FLOW", "", "FLOW_32"), Arg("", "DISP_FLOW"), Arg("H_TEMP", "", "TEMP_32"), Arg("", "DISP_TEMP"), Arg("", "HART_UNITS_END")}
    End Function

    Private Shared ReadOnly UnitDevice() As String = {"DISP_FLOW" & vbTab & "17", "DISP_TEMP" & vbTab & "32", "FLOW_37" & vbTab & "19", "TEMP_37" & vbTab & "33", "FLOW_32" & vbTab & "0", "TEMP_32" & vbTab & "0"}

    ''' <summary>Next reads the chosen units, Next writes them as HART units; returns the writes.</summary>
    Private Shared Function AdaptUnits(ByVal a_choice As String) As List(Of String)
        Using host As New MethodHost("Methods.CHartUnits", UnitArgs(a_choice), UnitDevice)
            Dim nextButton As Button = DirectCast(host.Method.ExternControl, CJaldetoAuxGUIMethod).Controls.OfType(Of Controls.CJaldetoProgressBar)().Single().NextButton
            nextButton.PerformClick()
            Assert.True(host.WaitFor(Function() nextButton.Enabled))
            nextButton.PerformClick()
            Assert.True(host.WaitFor(Function() host.Writes.Count = 2 AndAlso nextButton.Enabled))
            Assert.Equal(a_choice, host.Arguments(0).Value)
            Return host.Writes
        End Using
    End Function

    <Fact>
    Public Sub HartUnitsTakeTheDisplayUnits()
        Assert.Equal({"FLOW_32=17", "TEMP_32=32"}, AdaptUnits("0"))
    End Sub

    <Fact>
    Public Sub HartUnitsTakeTheDefaultsMatchedBy37For32()
        Assert.Equal({"FLOW_32=19", "TEMP_32=33"}, AdaptUnits("1"))
    End Sub

    <Fact>
    Public Sub SetLanguageTranslatesCaptionsAndMessages()
        Using host As New MethodHost("Methods.CGdcRTCSetting", ClockArgs(), "RTC_RAW" & vbTab & "E8070C100E05")
            host.Settle()
            Dim method As CJaldetoAuxGUIMethod = DirectCast(host.Method.ExternControl, CJaldetoAuxGUIMethod)
            host.Env.Language = "de"
            host.Method.SetLanguage("de")
            Assert.Equal("Datum und Uhrzeit setzen", method.Caption)
            Assert.Equal("PC-Zeit", host.Find(Of Button)("BtnGetPCDateTime").Text)
            host.Env.Answers.Enqueue(DialogResult.No)
            host.Click("BtnApply")
            Assert.Equal("Datum und Uhrzeit setzen|Sind Sie sicher?", host.Env.Messages.Single())
            host.Method.SetLanguage("en")
            Assert.Equal("Set date and time", method.Caption)
            Assert.Equal("PC time", host.Find(Of Button)("BtnGetPCDateTime").Text)
        End Using
    End Sub

End Class
