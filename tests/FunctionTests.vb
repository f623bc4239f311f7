Imports System.IO

''' <summary>The GDCLib functions, called by name as the framework calls them.</summary>
Public Class FunctionTests

    Private ReadOnly m_env As New TestEnvironment

    <Fact>
    Public Sub TemperatureConversionConvertsBothWays()
        Assert.Equal("298.15", CallFunction("TemperatureConversion", Args("0", "25", "32", "%.2f"), m_env))
        Assert.Equal("25.00", CallFunction("TemperatureConversion", Args("1", "298.1500244", "32", "%.2f"), m_env))
        Assert.Equal("273.2", CallFunction("TemperatureConversion", Args("0", "32", "33", "%.1f"), m_env))
        Assert.Equal("32.0", CallFunction("TemperatureConversion", Args("1", "273.15", "33", "%.1f"), m_env))
        Assert.Equal("7.0", CallFunction("TemperatureConversion", Args("1", "7", "35", "%.1f"), m_env))
    End Sub

    <Fact>
    Public Sub TemperatureConversionRejectsUnknownUnitAndReportsMissingArguments()
        Assert.Equal("", CallFunction("TemperatureConversion", Args("0", "25", "34", "%.2f"), m_env))
        Assert.Empty(m_env.Messages)
        Assert.Equal("", CallFunction("TemperatureConversion", Args("0", "25", "32"), m_env))
        Assert.StartsWith("Exception occured in Function TemperatureConversion|", m_env.Messages.Single())
    End Sub

    <Fact>
    Public Sub RAW2StringDecodesHexAndEncodesTextSettingTheInvalidFlag()
        Assert.Equal("ABC", CallFunction("RAW2String", Args("1", "410042435"), m_env))
        Dim a() As IFunctionArgument = Args("0", "AZ", "", "", "A..Z")
        a(2).ParameterFlags = TParameterFlags.IS_INVALID
        Assert.Equal("415a", CallFunction("RAW2String", a, m_env))
        Assert.Equal(TParameterFlags.None, a(2).ParameterFlags)
        a(1).Value = "A" & ControlChars.Tab
        Assert.Equal("4109", CallFunction("RAW2String", a, m_env))
        Assert.Equal(TParameterFlags.IS_INVALID, a(2).ParameterFlags)
    End Sub

    <Fact>
    Public Sub RAW2StringReportsCharactersAboveByte()
        Assert.Equal("", CallFunction("RAW2String", Args("0", "€", "", "", "A..Z"), m_env))
        Assert.StartsWith("An Exception occured in Function GDCLib.RAW2String|", m_env.Messages.Single())
    End Sub

    <Fact>
    Public Sub CheckRangeTakesValidTextAndRefusesTooLongOrForeignText()
        Dim a() As IFunctionArgument = Args("414243", "", "5", "A..Z")
        Assert.True(CBool(CallFunction("CheckRange", a, m_env)))
        Assert.Equal("ABC", a(1).Value)
        a(0).Value = "412E43"
        Assert.False(CBool(CallFunction("CheckRange", a, m_env)))
        a(0).Value = "41426364"
        Assert.False(CBool(CallFunction("CheckRange", a, m_env)))
        Assert.Equal(TParameterFlags.IS_INVALID, a(0).ParameterFlags)
        Assert.Equal("ABC", a(1).Value)
        a(0).Value = "414243444546"
        Assert.False(CBool(CallFunction("CheckRange", a, m_env)))
        Assert.Equal("Length error|The text may have at most 5 characters.", m_env.Messages.Single())
    End Sub

    <Fact>
    Public Sub SetRtcDateAndTimeDecodesAndEncodesTheClock()
        Assert.Equal("2013-04-30 10:30", CallFunction("Set_RTC_Date_and_Time", Args("1", "DD07041E0A1E"), m_env))
        Assert.Equal("DD07041E0A1E0000", CallFunction("Set_RTC_Date_and_Time", Args("0", "2013-04-30 10:30"), m_env))
    End Sub

    <Fact>
    Public Sub SetRtcDateAndTimeFillsMissingFieldsAndReportsBadHex()
        Assert.Equal("2013-01-01 00:00", CallFunction("Set_RTC_Date_and_Time", Args("1", "DD"), m_env))
        Assert.Equal("0000000000000000", CallFunction("Set_RTC_Date_and_Time", Args("0", ""), m_env))
        Assert.Equal("", CallFunction("Set_RTC_Date_and_Time", Args("1", "ZZ07"), m_env))
        Assert.StartsWith("Exception occured in Function Set_RTC_Date_and_Time|", m_env.Messages.Single())
    End Sub

    <Fact>
    Public Sub ConvertDateValuesConvertsBothWaysAndFallsBackToToday()
        Assert.Equal("2013-03-05", CallFunction("ConvertDateValues", Args("1", "DD070305"), m_env))
        Assert.Equal("DD070305", CallFunction("ConvertDateValues", Args("0", "2013-3-5"), m_env))
        Assert.Equal(Now.ToString("yyyy-MM-dd"), CallFunction("ConvertDateValues", Args("1", "DD070D05"), m_env))
        Assert.Equal(CallFunction("ConvertDateValues", Args("0", Now.ToString("yyyy-MM-dd")), m_env), CallFunction("ConvertDateValues", Args("0", "2013-02-30"), m_env))
    End Sub

    <Fact>
    Public Sub CheckGdcDateRangeAcceptsModernDatesAndRefusesOldOrImpossibleOnes()
        Dim a() As IFunctionArgument = Args("DD070305")
        a(0).ParameterFlags = TParameterFlags.IS_INVALID
        a(0).ErrorMessage = "old"
        Assert.True(CBool(CallFunction("CheckGDCDateRange", a, m_env)))
        Assert.Equal(TParameterFlags.None, a(0).ParameterFlags)
        Assert.Equal("", a(0).ErrorMessage)
        a(0).Value = "0807" & "0101"
        Assert.False(CBool(CallFunction("CheckGDCDateRange", a, m_env)))
        Assert.Equal(TParameterFlags.IS_INVALID, a(0).ParameterFlags)
        Assert.Equal("Invalid year." & vbCrLf & "The year must lie between 1900 and 9999.", a(0).ErrorMessage)
        a(0).ErrorMessage = "kept"
        a(0).Value = "DD071305"
        Assert.False(CBool(CallFunction("CheckGDCDateRange", a, m_env)))
        Assert.Equal("kept", a(0).ErrorMessage)
    End Sub

    <Fact>
    Public Sub IsCorrectHartRevisionRefusesOlderRevisionsInTheFramesLanguage()
        Dim a() As IFunctionArgument = Args("7")
        a(0).DefaultValue = "5"
        Assert.True(CBool(CallFunction("IsCorrectHARTRevision", a, m_env)))
        a(0).Value = "4"
        m_env.Language = "de"
        Assert.False(CBool(CallFunction("IsCorrectHARTRevision", a, m_env)))
        Assert.Equal("Ungültiger Gerätetyp|Der Gerätetyp passt nicht zu diesem DTM.", m_env.Messages.Single())
    End Sub

    <Fact>
    Public Sub ValidateCNumberComparesOnlyWhenVerifyingOnline()
        Dim a() As IFunctionArgument = Args("C1234", "C9999")
        m_env.CurrentAction = TCurrentAction.VerifyOnline
        Assert.False(CBool(CallFunction("ValidateCNumber", a, m_env)))
        Assert.Equal("Invalid device type|The device type does not fit this DTM.", m_env.Messages.Single())
        m_env.CurrentAction = TCurrentAction.Online
        Assert.True(CBool(CallFunction("ValidateCNumber", a, m_env)))
        Assert.Equal("C1234", a(1).Value)
        m_env.CurrentAction = TCurrentAction.VerifyOnline
        Assert.True(CBool(CallFunction("ValidateCNumber", a, m_env)))
    End Sub

    Private Shared Function ValidationArgs(ByVal ParamArray a_dependencies() As String) As IFunctionArgument()
        Dim list As New List(Of IFunctionArgument) From {Arg("", "SELECTOR_START"), Arg("S1", "2"), Arg("S2", "7"), Arg("", "SELECTOR_END"), Arg("", "PARAMETER_START")}
        For Each d As String In a_dependencies
            list.Add(If(d.Contains(";"), Arg("", d), Arg(d, "0")))
        Next
        list.Add(Arg("", "PARAMETER_END"))
        Return list.ToArray()
    End Function

    <Fact>
    Public Sub GdcParameterValidationShowsOnlyParametersWhoseDependenciesHold()
        Dim a() As IFunctionArgument = ValidationArgs("P1", "S1;1,2", "S2;7", "P2", "S1;3", "P3")
        a(8).TreeItemFlags = TTreeItemFlags.Visible
        Assert.True(CBool(CallFunction("GDCParameterValidation", a, m_env)))
        Assert.Equal(TTreeItemFlags.Visible, a(5).TreeItemFlags)
        Assert.Equal(TTreeItemFlags.None, a(8).TreeItemFlags)
        Assert.Equal(TTreeItemFlags.Visible, a(10).TreeItemFlags)
        Assert.Empty(m_env.Messages)
    End Sub

    <Fact>
    Public Sub GdcParameterValidationReportsUnknownSelectorsAndMalformedEntries()
        Dim a() As IFunctionArgument = ValidationArgs("P1", "S9;1")
        Assert.True(CBool(CallFunction("GDCParameterValidation", a, m_env)))
        Assert.Equal(TTreeItemFlags.Visible, a(5).TreeItemFlags)
        Assert.Equal("DTM master data error|Selector S9 not found.", m_env.Messages.Single())
        m_env.Messages.Clear()
        a(6).Value = "S1-1"
        Assert.False(CBool(CallFunction("GDCParameterValidation", a, m_env)))
        Assert.StartsWith("Exception occured in Function GDCParameterValidation|Error: Test versus single dependency", m_env.Messages.Single())
        m_env.Messages.Clear()
        Dim unterminated() As IFunctionArgument = ValidationArgs("P1")
        unterminated(unterminated.Length - 1).Value = "P2"
        Assert.False(CBool(CallFunction("GDCParameterValidation", unterminated, m_env)))
        Assert.Single(m_env.Messages)
    End Sub

    <Fact>
    Public Sub FunctionAllowedAndFunctionAllowed2ShowTheGivenMessageWhenRefusing()
        Assert.True(CBool(CallFunction("FunctionAllowed", Args("x", "text", "caption"), m_env)))
        Assert.False(CBool(CallFunction("FunctionAllowed", Args("", "text", "caption"), m_env)))
        Assert.True(CBool(CallFunction("FunctionAllowed2", Args("1", "text2", "caption2"), m_env)))
        Assert.False(CBool(CallFunction("FunctionAllowed2", Args("0", "text2", "caption2"), m_env)))
        Assert.Equal({"caption|text", "caption2|text2"}, m_env.Messages)
    End Sub

    <Fact>
    Public Sub SetFlagSetsTheBit()
        Dim a() As IFunctionArgument = Args("5", "3")
        Assert.True(CBool(CallFunction("SetFlag", a, m_env)))
        Assert.Equal(13, a(0).IntValue)
    End Sub

    <Fact>
    Public Sub CheckCtProtectionRefusesALockedDeviceOnlyWhenVerifyingOnline()
        m_env.CurrentAction = TCurrentAction.Online
        Assert.True(CBool(CallFunction("CheckCTProtection", Args("128"), m_env)))
        m_env.CurrentAction = TCurrentAction.VerifyOnline
        Assert.True(CBool(CallFunction("CheckCTProtection", Args("127"), m_env)))
        Assert.False(CBool(CallFunction("CheckCTProtection", Args("129"), m_env)))
        Assert.StartsWith("Custody transfer lock|", m_env.Messages.Single())
    End Sub

    <Fact>
    Public Sub CopyDependentValueAndCopyValueToDependentObjectFollowTheDataModel()
        Dim a() As IFunctionArgument = Args("33", "TemperatureUnitMap", "", "C", "F", "K")
        Assert.True(CBool(CallFunction("CopyDependentValue", a, m_env)))
        Assert.Equal("F", a(2).Value)
        a(2).Value = "new"
        Assert.True(CBool(CallFunction("CopyValueToDependentObject", a, m_env)))
        Assert.Equal({"C", "new", "K"}, Array.ConvertAll(a, Function(x) x.Value).Skip(3))
        a(0).Value = "99"
        Assert.True(CBool(CallFunction("CopyDependentValue", a, m_env)))
        Assert.Equal("new", a(2).Value)
    End Sub

    <Fact>
    Public Sub CopyDependentValueReportsAMissingModelOrTable()
        Assert.False(CBool(CallFunction("CopyDependentValue", Args("33", "NoSuchTable", ""), m_env)))
        Assert.StartsWith("Exception occured in Function CopyDependentValue|", m_env.Messages.Single())
        m_env.Messages.Clear()
        m_env.AppPath = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString(), "lib")
        Assert.False(CBool(CallFunction("CopyValueToDependentObject", Args("33", "TemperatureUnitMap", ""), m_env)))
        Assert.Equal("Error in Function GDCLib.Functions.CopyDependentValue|DataModel.xml not found!", m_env.Messages.Single())
    End Sub

    <Fact>
    Public Sub ResetModifiedFlagClearsOnlyTheModifiedFlag()
        Dim a() As IFunctionArgument = Args("1")
        a(0).ParameterFlags = TParameterFlags.Modified Or TParameterFlags.IS_INVALID
        Assert.Equal("", CallFunction("ResetModifiedFlag", a, m_env))
        Assert.Equal(TParameterFlags.IS_INVALID, a(0).ParameterFlags)
    End Sub

    <Fact>
    Public Sub ByteArrayToHexStringGroupsByFourOnlyWhenShown()
        Assert.Equal("1234 5678 9", CallFunction("ByteArrayToHexString", Args("1", "123456789"), m_env))
        Assert.Equal("1234 5678", CallFunction("ByteArrayToHexString", Args("1", "12345678"), m_env))
        Assert.Equal("", CallFunction("ByteArrayToHexString", Args("0", "123456789"), m_env))
    End Sub

    <Fact>
    Public Sub LeapYearFollowsTheGregorianRule()
        Assert.Equal({True, False, True, False}, Array.ConvertAll({2000, 1900, 2024, 2023}, Function(y) GDC.Tools.CGDCDataModelUtils.leap_year(y)))
    End Sub

End Class
