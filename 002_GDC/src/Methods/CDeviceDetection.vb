' Runs a wizard step in which the user enters a device identification string, then derives other
' function arguments from it. The constructor reads argument 0 to choose the format of argument 3:
' a 28-character V number when argument 0 starts with "CG", otherwise a 10-character C number. It
' also binds the entry control to argument 3. StateChanged moves through three progress-bar
' states: idle, input shown, and evaluation. In evaluation, EvaluatePresetValues matches preset
' rules stored in arguments 4 onward against the entered string and writes the chosen values back.
' While the user edits a V number, the change handler copies selected characters of it into the C
' number held in argument 2.
Imports JALDETO.GUI
Imports JALDETO.GUI.Controls
Imports System.Windows.Forms
Imports MIDETRA.DTM.PrivateFunctions

Namespace Methods
Class CDeviceDetection
    Inherits CJaldetoAuxGUIMethod

    ''' <summary>
    ''' Selects which of the two formats argument 3 carries; it fixes the required input length and
    ''' decides whether user edits are mapped into argument 2.
    ''' </summary>
    Private Enum DetectionType
        C_Number
        V_Number
    End Enum

    ''' <summary>
    ''' Index of the argument holding the C number; the C_NO_FEATURE constants are zero-based
    ''' character positions inside that string, written by Conv_Number_DataChangedByUser.
    ''' </summary>
    Private Const C_NO As Integer = 2
    Private Const C_NO_FEATURE_1 As Integer = 5
    Private Const C_NO_FEATURE_2 As Integer = 6
    Private Const C_NO_FEATURE_3 As Integer = 7
    Private Const C_NO_FEATURE_4 As Integer = 8
    Private Const C_NO_FEATURE_5 As Integer = 9

    ''' <summary>
    ''' V_NO equals DETECT_STR_INDEX; the V_NO_FEATURE constants are zero-based character positions
    ''' read from the V number.
    ''' </summary>
    Private Const V_NO As Integer = 3
    Private Const V_NO_FEATURE_2 As Integer = 6
    Private Const V_NO_FEATURE_3 As Integer = 7
    Private Const V_NO_FEATURE_5 As Integer = 9
    Private Const V_NO_FEATURE_10 As Integer = 14
    Private Const V_NO_FEATURE_11 As Integer = 15
    Private Const V_NO_FEATURE_12 As Integer = 16

    ''' <summary>
    ''' Argument index of the detection string the user edits; its Name also fills the placeholder
    ''' in both label texts.
    ''' </summary>
    Private Const DETECT_STR_INDEX As Integer = 3
    ''' <summary>
    ''' Required lengths for the entry control: 28 characters for a V number, 10 for a C number.
    ''' </summary>
    Private Const V_NO_LENGTH As Integer = 28
    Private Const C_NO_LENGTH As Integer = 10
    ''' <summary>
    ''' Positions inside one preset condition string of the form "position;allowedChars" after
    ''' splitting on semicolons.
    ''' </summary>
    Private Const FEATURE As Integer = 0
    Private Const FEATURE_VALUE As Integer = 1
    ''' <summary>
    ''' Added to a 1-based condition position minus one, so condition position 1 tests character
    ''' index 5 of the detection string.
    ''' </summary>
    Private Const FEATURE_OFFSET As Integer = 5
    ''' <summary>
    ''' Dictionary key of the current instruction; StateChanged swaps it and SetLanguage translates
    ''' it into Lbl_Instruction.
    ''' </summary>
    Private m_Instruction As String = "MSG_StartDetection"
    ''' <summary>
    ''' Detection string as passed in at construction, before any user edit.
    ''' </summary>
    Private m_PrimalDetectValue As String

    ''' <summary>
    ''' Guards SetLanguage and StateChanged so they leave the labels alone until the constructor has
    ''' finished setting them up.
    ''' </summary>
    Private m_ComponentsInitialized As Boolean = False
    Private m_PreviousState As Integer = 0
    Private m_Cancel As Boolean = False

    ''' <summary>
    ''' Builds only the designer controls; without arguments the guard flag stays False, so
    ''' SetLanguage and StateChanged do nothing.
    ''' </summary>
    Public Sub New()
        Me.InitializeComponent()
    End Sub


    Public Sub New(ByVal a_args As IFunctionArgument(), ByVal a_env As IAppEnvironment)
        MyBase.New(a_args, a_env)

        InitializeComponent()

        ' Argument 0 decides the format: a value whose first two characters are "CG" means a V
        ' number, anything else a C number.
        m_PrimalDetectValue = a_args(DETECT_STR_INDEX).Value
        If String.Compare(Mid(a_args(0).Value, 1, 2), "CG") = 0 Then
            m_Detection = DetectionType.V_Number
        Else
            m_Detection = DetectionType.C_Number
        End If

        ' Binding the control to argument 3 lets it read and write that argument directly; its
        ' length follows from the format chosen above.
        Conv_Number.AppEnv = Me.AppEnvironment
        Conv_Number.FuncArg = Me.FunctionArguments.Item(DETECT_STR_INDEX)

        Select Case m_Detection
            Case DetectionType.C_Number
                Conv_Number.StringLength = C_NO_LENGTH
            Case DetectionType.V_Number
                Conv_Number.StringLength = V_NO_LENGTH
        End Select

        ' Initially only the instruction shows; state 1 reveals the entry control and a failed
        ' check in state 2 reveals the error message.
        Lbl_Instruction.Visible = True
        Conv_Number.Visible = False
        Lbl_Message.Visible = False

        ' Preset rule blocks occupy arguments 4 through the last one, and EvaluatePresetValues
        ' walks this range.
        m_StartIndex = 4
        m_StopIndex = a_args.GetUpperBound(0)
        Me.Translator.AddDictionaryFile(CLibTypes.GDC_LIB_DICTIONARY_FILE_NAME)
        Me.Translator.RegisterCtrl(Conv_Number)
        Me.Translator.RunTranslation(Me.AppEnvironment.Language)
        ' The flag must be set before SetLanguage, or the call would skip filling the labels.
        Me.m_ComponentsInitialized = True
        Me.SetLanguage(a_env.Language)
    End Sub

    ''' <summary>
    ''' True while evaluation in state 2 runs; cleared by cancel and by state 0.
    ''' </summary>
    Private m_method_active As Boolean = False
    Private m_NumberValid As Boolean = True

    ''' <summary>
    ''' Both label texts are dictionary entries formatted with the Name of argument 3 as placeholder
    ''' {0}.
    ''' </summary>
    Public Overrides Sub SetLanguage(ByVal a_strLanguage As String)
        MyBase.SetLanguage(a_strLanguage)
        If Me.m_ComponentsInitialized Then
            Me.Lbl_Instruction.Text = String.Format(Me.Translator.GetEntry(m_Instruction), _
                                                    Me.FunctionArguments.Item(DETECT_STR_INDEX).Name)
            Me.Lbl_Message.Text = String.Format(Me.Translator.GetEntry("MSG_DT_ErrorMessage"), _
                                                Me.FunctionArguments.Item(DETECT_STR_INDEX).Name)
        End If
    End Sub

    Protected Overrides Sub StateChanged(ByVal sender As CJaldetoButton, ByVal NewState As Int32)
        ' Check if Designer initialized
        If Not Me.m_ComponentsInitialized Then Exit Sub

        ' Cancel pressed: -> Quit GUI method
        If sender Is CJaldetoProgressBar1.CancelButton Then
            ' Cancel resets to the start instruction and hides the error, then processing
            ' continues with whatever state the progress bar reports.
            m_Cancel = True
            m_method_active = False
            Me.Lbl_Message.Visible = False
            m_Instruction = "MSG_StartDetection"
            Me.SetLanguage(Me.AppEnvironment.Language)
        End If

        Trace.WriteLine("Enter State " + Str(NewState))

        ' State 0 is idle, state 1 shows the entry control and state 2 checks the entered string;
        ' any other state is only recorded.
        Select Case NewState

        Case 0
            m_method_active = False
            m_Instruction = "MSG_StartDetection"
            Me.SetLanguage(Me.AppEnvironment.Language)
            Me.Lbl_Message.Visible = False
            Me.Conv_Number.Visible = False
        Case 1
            m_Instruction = "MSG_InsertNumber"
            Me.SetLanguage(Me.AppEnvironment.Language)
            Me.Conv_Number.Visible = True
        Case 2
            ' While evaluation runs, going back is blocked but cancel stays available.
            m_method_active = True
            m_Cancel = False
            Me.CJaldetoProgressBar1.BackButton.Enabled = False
            Me.CJaldetoProgressBar1.CancelButton.Enabled = True
            Dim length_ok, preset_ok As Integer
            ' Presets are evaluated only when the string is at least as long as the control
            ' requires; a shorter string fails without touching the rule arguments.
            If Me.FunctionArguments.Item(DETECT_STR_INDEX).Value.Length >= Me.Conv_Number.StringLength Then
                If EvaluatePresetValues(Me.FunctionArguments.Item(DETECT_STR_INDEX).Value, m_StartIndex, m_StopIndex) = True Then
                    preset_ok = 0
                Else
                    preset_ok = 1
                End If
                length_ok = 0
            Else
                preset_ok = 1
                length_ok = 1
            End If

            ' preset_ok is 0 on success and 1 on failure; Or with the negated Boolean gives a
            ' nonzero, True value if either check failed. On failure the bar falls back to state 1
            ' so the user can correct the input.
            If (preset_ok Or (Not m_NumberValid)) Then
                Me.CJaldetoProgressBar1.State = 1
                Me.CJaldetoProgressBar1.CancelButton.Enabled = True
                Me.Lbl_Message.Visible = True
            Else
                ' On success the user is warned, the instruction switches to the quit message, and
                ' RaiseUpdateDataEvent passes the rewritten arguments on; cancel is then disabled.
                Me.AppEnvironment.ShowMessage(Translator.GetEntry("MSG_WarningDeviceDetection"), _
                                                   Translator.GetEntry("CAP_DeviceDetection"), _
                                                   MessageBoxButtons.OK, _
                                                   MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                m_Instruction = "MSG_QuitCalibration_GDCLib"
                Me.SetLanguage(Me.AppEnvironment.Language)
                Me.Conv_Number.Visible = False
                Me.Lbl_Message.Visible = False
                Me.RaiseUpdateDataEvent()
                Me.CJaldetoProgressBar1.CancelButton.Enabled = False
            End If

        End Select

        m_PreviousState = NewState
    End Sub

    ''' <summary>
    ''' Format chosen in the constructor from argument 0.
    ''' </summary>
    Dim m_Detection As DetectionType
    ''' <summary>
    ''' Bounds of the preset rule range, set in the constructor and passed to EvaluatePresetValues.
    ''' </summary>
    Dim m_StartIndex As Integer
    Dim m_StopIndex As Integer
    Public Overrides Sub UpdateDataFromExternalControl(ByVal a_parameters() As IFunctionArgument, _
                                                     ByVal a_env As IAppEnvironment)
        MyBase.UpdateDataFromExternalControl(a_parameters, a_env)
    End Sub

    ''' <summary>
    ''' After the base class writes data out, the labels are re-rendered in the environment's
    ''' language.
    ''' </summary>
    Public Overrides Sub UpdateDataToExternalControl(ByVal a_parameters() As IFunctionArgument, _
                                                     ByVal a_env As IAppEnvironment)
        MyBase.UpdateDataToExternalControl(a_parameters, a_env)
        Me.SetLanguage(a_env.Language)
    End Sub

    ''' <summary>
    ''' For each rule block, writes the value of the first option whose conditions all match
    ''' DetectStr into the block's first argument. A block is a target argument, a header
    ''' "n;c1;...;cn", then for each of the n options a value argument followed by ci condition
    ''' arguments. Returns False if a block has no matching option or cannot be parsed.
    ''' </summary>
    Private Function EvaluatePresetValues(ByVal DetectStr As String, ByVal StartIndex As Integer, ByVal StopIndex As Integer) As Boolean
        Dim FeatureConditions As ArrayList
        FeatureConditions = New ArrayList
        Dim ConditionalParts() As String
        ' With no arguments at all the function returns its default value, False.
        If Not Me.FunctionArguments Is Nothing Then
            Dim FeatureValue, i, j, k, l, m, CharIndex, StartFeatureIndex, NextFeatureIndex As Integer
            Dim ConditionOk As Boolean
            Dim FeatureParts() As String
            Dim Condition As String
            Dim VExpected As Boolean

            Try
                i = StartIndex
                Do While (i < StopIndex)
                    StartFeatureIndex = i
                    i += 1
                    ' The header gives the option count followed by the condition count of each
                    ' option.
                    FeatureParts = Me.FunctionArguments.Item(i).Value.Split(";")
                    i += 1
                    ' Block length is 2 plus the sum of all header numbers, since n counts value
                    ' arguments and each ci counts condition arguments. Example: header "2;1;0"
                    ' gives 2+2+1+0 = 5 arguments: target, header, value1, one condition, value2.
                    NextFeatureIndex = StartFeatureIndex + 2

                    For j = 0 To FeatureParts.Length - 1
                        NextFeatureIndex += CInt(FeatureParts(j))
                    Next

                    ConditionOk = False
                    ' Options are tried in order and the first whose conditions all hold wins, so
                    ' an option with zero conditions matches anything and acts as a default.
                    For k = 0 To CInt(FeatureParts(0)) - 1
                        FeatureValue = Me.FunctionArguments.Item(i).IntValue
                        i += 1
                        FeatureConditions.Clear()
                        For l = 0 To CInt(FeatureParts(k + 1)) - 1
                            FeatureConditions.Add(Me.FunctionArguments.Item(i).Value)
                            i += 1
                        Next
                        ConditionOk = True
                        For m = 0 To FeatureConditions.Count - 1
                            Condition = CStr(FeatureConditions.Item(m))
                            ConditionalParts = Condition.Split(";")
                            VExpected = False
                            ' A condition "3;AB" holds when character index 3-1+5 = 7 of DetectStr
                            ' is A or B; a position past the end of DetectStr throws and ends in
                            ' the catch below.
                            For CharIndex = 0 To ConditionalParts(1).Length - 1
                                If New String(DetectStr.ToCharArray, (CInt(ConditionalParts(FEATURE)) - 1 + FEATURE_OFFSET), 1) = New String(ConditionalParts(FEATURE_VALUE).ToCharArray, CharIndex, 1) Then
                                    VExpected = True
                                    Exit For
                                End If
                            Next
                            ConditionOk = ConditionOk And VExpected
                        Next
                        If ConditionOk Then Exit For

                    Next
                    ' wenn alle Bedingungen erfüllt, dann gültige Option ermittelt und nächsten Feature-Wert eintragen
                    If (Not ConditionOk) Then
                        ' With n = 0 or no matching option the evaluation fails and later blocks
                        ' are not written; blocks already processed keep their new values.
                        EvaluatePresetValues = False
                        Exit Function
                    End If
                    ' The chosen option's integer value replaces the target argument's text, then
                    ' i jumps to the start of the next block.
                    Me.FunctionArguments.Item(StartFeatureIndex).Value = CStr(FeatureValue)
                    i = NextFeatureIndex
                Loop
                EvaluatePresetValues = True
            Catch ex As Exception

                ' Any parse or index error, such as a non-numeric header part or a too-short
                ' argument list, shows a generic error and counts as failure.
                Me.AppEnvironment.ShowMessage("Error in hardware preset structure", _
                                                   "Detection Error", _
                                                   MessageBoxButtons.OK, _
                                                   MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)


                EvaluatePresetValues = False
            End Try
        End If
    End Function


    ''' <summary>
    ''' Copies each edit into argument 3 and hides any earlier error; C numbers need no further
    ''' work.
    ''' </summary>
    Private Sub Conv_Number_DataChangedByUser(ByVal Sender As JALDETO.GUI.Controls.CParameterControl) Handles Conv_Number.DataChangedByUser
        Me.FunctionArguments.Item(DETECT_STR_INDEX).Value = Sender.Value
        Me.Lbl_Message.Visible = False
        Select Case m_Detection
            Case DetectionType.C_Number
            Case DetectionType.V_Number
                Trace.WriteLine("v number was changed by user")
                m_NumberValid = True
                ' Only a complete 28-character V number is mapped; each Remove followed by Insert
                ' at the same index replaces one character of the C number in argument 2, which
                ' must be at least 10 characters long.
                If Me.FunctionArguments.Item(DETECT_STR_INDEX).Value.Length() = V_NO_LENGTH Then
                    ' Character index 6 of the V number sets index 5 of the C number; any
                    ' character not listed leaves it unchanged.
                    Select Case Me.FunctionArguments.Item(DETECT_STR_INDEX).Value.Chars(V_NO_FEATURE_2)
                        Case "1"
                            Me.FunctionArguments.Item(C_NO).Value = Me.FunctionArguments.Item(C_NO).Value.Remove(C_NO_FEATURE_1, 1)
                            Me.FunctionArguments.Item(C_NO).Value = Me.FunctionArguments.Item(C_NO).Value.Insert(C_NO_FEATURE_1, "8")
                        Case "4"
                            Me.FunctionArguments.Item(C_NO).Value = Me.FunctionArguments.Item(C_NO).Value.Remove(C_NO_FEATURE_1, 1)
                            Me.FunctionArguments.Item(C_NO).Value = Me.FunctionArguments.Item(C_NO).Value.Insert(C_NO_FEATURE_1, "G")
                        Case "A"
                            Me.FunctionArguments.Item(C_NO).Value = Me.FunctionArguments.Item(C_NO).Value.Remove(C_NO_FEATURE_1, 1)
                            Me.FunctionArguments.Item(C_NO).Value = Me.FunctionArguments.Item(C_NO).Value.Insert(C_NO_FEATURE_1, "1")
                    End Select

                    ' Character index 9 of the V number sets index 6 of the C number; several
                    ' source characters give the same result, and unmatched ones leave it
                    ' unchanged.
                    Select Case Me.FunctionArguments.Item(DETECT_STR_INDEX).Value.Chars(V_NO_FEATURE_5)

                        Case "5", "6", "7", "8", "H", "K", "L", "M"
                            Me.FunctionArguments.Item(C_NO).Value = Me.FunctionArguments.Item(C_NO).Value.Remove(C_NO_FEATURE_2, 1)
                            Me.FunctionArguments.Item(C_NO).Value = Me.FunctionArguments.Item(C_NO).Value.Insert(C_NO_FEATURE_2, "1")
                        Case "A"
                            Me.FunctionArguments.Item(C_NO).Value = Me.FunctionArguments.Item(C_NO).Value.Remove(C_NO_FEATURE_2, 1)
                            Me.FunctionArguments.Item(C_NO).Value = Me.FunctionArguments.Item(C_NO).Value.Insert(C_NO_FEATURE_2, "A")
                        Case "B"
                            Me.FunctionArguments.Item(C_NO).Value = Me.FunctionArguments.Item(C_NO).Value.Remove(C_NO_FEATURE_2, 1)
                            Me.FunctionArguments.Item(C_NO).Value = Me.FunctionArguments.Item(C_NO).Value.Insert(C_NO_FEATURE_2, "B")
                        Case "C"
                            Me.FunctionArguments.Item(C_NO).Value = Me.FunctionArguments.Item(C_NO).Value.Remove(C_NO_FEATURE_2, 1)
                            Me.FunctionArguments.Item(C_NO).Value = Me.FunctionArguments.Item(C_NO).Value.Insert(C_NO_FEATURE_2, "C")
                        Case "D"
                            Me.FunctionArguments.Item(C_NO).Value = Me.FunctionArguments.Item(C_NO).Value.Remove(C_NO_FEATURE_2, 1)
                            Me.FunctionArguments.Item(C_NO).Value = Me.FunctionArguments.Item(C_NO).Value.Insert(C_NO_FEATURE_2, "D")
                        Case "V"
                            Me.FunctionArguments.Item(C_NO).Value = Me.FunctionArguments.Item(C_NO).Value.Remove(C_NO_FEATURE_2, 1)
                            Me.FunctionArguments.Item(C_NO).Value = Me.FunctionArguments.Item(C_NO).Value.Insert(C_NO_FEATURE_2, "P")
                        Case "W"
                            Me.FunctionArguments.Item(C_NO).Value = Me.FunctionArguments.Item(C_NO).Value.Remove(C_NO_FEATURE_2, 1)
                            Me.FunctionArguments.Item(C_NO).Value = Me.FunctionArguments.Item(C_NO).Value.Insert(C_NO_FEATURE_2, "R")
                        Case "X"
                            Me.FunctionArguments.Item(C_NO).Value = Me.FunctionArguments.Item(C_NO).Value.Remove(C_NO_FEATURE_2, 1)
                            Me.FunctionArguments.Item(C_NO).Value = Me.FunctionArguments.Item(C_NO).Value.Insert(C_NO_FEATURE_2, "S")
                    End Select

                    ' Characters at V indices 14, 15 and 16 are copied as they are into C indices
                    ' 7, 8 and 9.
                    Me.FunctionArguments.Item(C_NO).Value = Me.FunctionArguments.Item(C_NO).Value.Remove(C_NO_FEATURE_3, 1)
                    Me.FunctionArguments.Item(C_NO).Value = Me.FunctionArguments.Item(C_NO).Value.Insert(C_NO_FEATURE_3, Me.FunctionArguments.Item(DETECT_STR_INDEX).Value.Chars(V_NO_FEATURE_10))

                    Me.FunctionArguments.Item(C_NO).Value = Me.FunctionArguments.Item(C_NO).Value.Remove(C_NO_FEATURE_4, 1)
                    Me.FunctionArguments.Item(C_NO).Value = Me.FunctionArguments.Item(C_NO).Value.Insert(C_NO_FEATURE_4, Me.FunctionArguments.Item(DETECT_STR_INDEX).Value.Chars(V_NO_FEATURE_11))

                    Me.FunctionArguments.Item(C_NO).Value = Me.FunctionArguments.Item(C_NO).Value.Remove(C_NO_FEATURE_5, 1)
                    Me.FunctionArguments.Item(C_NO).Value = Me.FunctionArguments.Item(C_NO).Value.Insert(C_NO_FEATURE_5, Me.FunctionArguments.Item(DETECT_STR_INDEX).Value.Chars(V_NO_FEATURE_12))

                End If
        End Select
    End Sub
End Class
End Namespace
