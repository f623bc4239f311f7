' Builds a dialog of simulation-value controls from a flat list of function arguments that marker
' values divide into sections: SELECTOR_START/END, SJ_PARAM_START/END, SIMULATION_START/END,
' DEPENDENCY_START/END and SIM_VALUE_START. It lets the user write a chosen value to the device as
' a simulation command. The constructor snapshots the selector values, builds controls for the
' value blocks whose dependencies match those selectors, and requests a device read of the
' SJ_PARAM arguments. When communication transactions finish, the handler repeats a continuous
' simulation or restores the controls. It also rebuilds the controls when a selector value differs
' from the snapshot, and on the first finish it enables the start buttons. The connection is
' opened on the first button press and closed when a single-shot simulation ends or the window
' closes.
Imports JALDETO.GUI.Controls.CParameterControl
Imports JALDETO.GUI
Friend Class CGDCSimulation2

    Inherits JALDETO.GUI.CJaldetoAuxGUIMethod
    ''' <summary>
    ''' Vertical gap in pixels between stacked simulation controls.
    ''' </summary>
    Private Const SV_PARAM_DIST As Integer = 5
    Private Const SELECTOR_ID As Integer = 0
    Private Const SELECTOR_VALUE As Integer = 1

    'Optional Parameter start ID
    Private Const SV_VALUE_OFFSET As Integer = 0
    ''' <summary>
    ''' These are offsets from the first argument of a value block (ArgsID).
    ''' </summary>
    Private Const SV_USER_DEFINED_CAPTION_OFFSET As Integer = 1
    Private Const SV_SIM_CMD_OFFSET As Integer = 5
    Private Const SV_SIM_MODE_OFFSET As Integer = 6
    ''' <summary>
    ''' Value block layout relative to ArgsID: +0 value argument bound to the control, +1 caption
    ''' key, +2 control class, +3 edit format, +4 conversion, +5 simulation command argument, +6
    ''' continuous flag.
    ''' </summary>
    Private Const SV_CLASS_OFFSET As Integer = 2
    Private Const SV_EDIT_OFFSET As Integer = 3
    Private Const SV_CONV_FACTOR_OFFSET As Integer = 4

    ''' <summary>
    ''' Per-value description built by NewSimValue and stored in m_SimulationValues;
    ''' CreateSimulationValueControls reads ArgsID, UserDefinedCaption, SimCmd and continuously back
    ''' from it. A default instance has SimCmd Nothing, which marks a rejected value.
    ''' </summary>
    Private Structure ParamType
        Friend Property UserDefinedCaption() As String
            Get
                Return myUserDefinedCaption
            End Get
            Set(ByVal Value As String)
                myUserDefinedCaption = Value
            End Set
        End Property
        Friend Property continuously() As Boolean
            Get
                Return myContinuously
            End Get
            Set(ByVal Value As Boolean)
                myContinuously = Value
            End Set
        End Property
        Friend Property ParamID() As Integer
            Get
                Return myParamID
            End Get
            Set(ByVal Value As Integer)
                myParamID = Value
            End Set
        End Property
        Friend Property ArgsID() As Integer
            Get
                Return myArgsID
            End Get
            Set(ByVal Value As Integer)
                myArgsID = Value
            End Set
        End Property
        Friend Property SimCmd() As IKS.DTM.PrivateFunctions.IFunctionArgument
            Get
                Return mySimCmd
            End Get
            Set(ByVal Value As IKS.DTM.PrivateFunctions.IFunctionArgument)
                mySimCmd = Value
            End Set
        End Property

        Private myUserDefinedCaption As String
        Private myParamID As Integer
        Private myArgsID As Integer
        Private myParamClass As String
        Private myEdit As String
        Private myConvFactor As String
        Private mySimCmd As IKS.DTM.PrivateFunctions.IFunctionArgument
        Private myContinuously As Boolean
    End Structure

    ''' <summary>
    ''' Kept so the transactions-finished handler can rebuild the controls and retranslate them.
    ''' </summary>
    Private m_env As IKS.DTM.PrivateFunctions.IAppEnvironment

    Private m_SJ_Param_Args_Col As New Collection
    Private m_SJ_Param_Args() As IKS.DTM.PrivateFunctions.IFunctionArgument

    Private m_Selector_Args() As IKS.DTM.PrivateFunctions.IFunctionArgument
    ''' <summary>
    ''' Selector arguments in marker order; SelectorChanged later compares the current IntValue of
    ''' these same objects against m_SelectorArray.
    ''' </summary>
    Private m_Selectors As New Collection
    ''' <summary>
    ''' Snapshot of selector IntValues, taken at construction and after each rebuild; index i
    ''' matches the i-th item of m_Selectors.
    ''' </summary>
    Private m_SelectorArray() As Integer


    ''' <summary>
    ''' 1-based Collection of ParamType, one per control; m_SimulationCtrls(j) corresponds to item
    ''' j+1.
    ''' </summary>
    Private m_SimulationValues As Collection
    Private m_SimulationCtrls() As GUI.Controls.CSimulationParamControl

    ''' <summary>
    ''' True while a continuous simulation runs; each finished transaction then rewrites the command
    ''' until a button press clears it.
    ''' </summary>
    Private m_simulation_Continuously As Boolean = False
    ''' <summary>
    ''' Control whose simulation was last started; its SimCmd is rewritten and its button restored
    ''' by the transactions-finished handler.
    ''' </summary>
    Private m_SimValue As GUI.Controls.CSimulationParamControl
    Private m_ComponentsInitialized As Boolean = False

    ''' <summary>
    ''' Last argument set received through UpdateDataToExternalControl; when selectors change,
    ''' controls are rebuilt from it rather than from FunctionArguments.
    ''' </summary>
    Private m_parameters() As IKS.DTM.PrivateFunctions.IFunctionArgument

    ''' <summary>
    ''' Set when the button handler opens the connection, so it is opened only once and the finish
    ''' handler closes it only when it was opened here.
    ''' </summary>
    Private m_ComStarted As Boolean = False
    ''' <summary>
    ''' Set by the first transactions-finished event; until then start buttons stay disabled and
    ''' Close asks for confirmation.
    ''' </summary>
    Private m_Initial_Selectors_readout_finished As Boolean = False
    Private m_privateDialogsAllowed As Boolean = False


    Public Sub New(ByVal a_args() As IKS.DTM.PrivateFunctions.IFunctionArgument, ByVal a_env As IKS.DTM.PrivateFunctions.IAppEnvironment)
        MyBase.New(a_args, a_env)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        m_env = a_env
        ' Must run before Close can be used, since Close reads the flag it sets.
        SetPrivateDialogBehaviour()
        Me.Translator.AddDictionaryFile(CLibTypes.GDC_LIB_DICTIONARY_FILE_NAME)
        Me.Translator.AddDictionaryFile(CLibTypes.DATA_MODEL_DICTIONARY_FILE_NAME)
        Me.Translator.RunTranslation(Me.AppEnvironment.Language)

        Dim j, index As Integer
        ' Only arguments strictly between the two markers count as selectors; markers are matched
        ' by Value, not by ID.
        If ListAvailable("SELECTOR_START") Then
            For index = ArgIndex(Me.FunctionArguments, "SELECTOR_START") + 1 To ArgIndex(Me.FunctionArguments, "SELECTOR_END") - 1
                m_Selectors.Add(Me.FunctionArguments(index))

            Next
        End If

        j = 0
        ' With no selectors, Count is 0 and ReDim to -1 gives empty arrays, so this loop and
        ' SelectorChanged do nothing.
        ReDim m_SelectorArray(m_Selectors.Count - 1)
        ReDim m_Selector_Args(m_Selectors.Count - 1)
        Dim Par_Selector_Args As IKS.DTM.PrivateFunctions.IFunctionArgument
        For Each Par_Selector_Args In m_Selectors
            m_SelectorArray(j) = Par_Selector_Args.IntValue
            m_Selector_Args(j) = Par_Selector_Args
            j = j + 1
        Next

        ' Built after the selector snapshot, because DependentSimValues tests dependencies against
        ' m_Selectors.
        m_SimulationValues = DependentSimValues(Me.FunctionArguments, a_env)
        InitializeGUI(m_SimulationValues)
        CJaldetoProgressBar1.Visible = False

        ' Set only after InitializeGUI so that SetLanguage skips its control loop while
        ' m_SimulationCtrls is still Nothing.
        m_ComponentsInitialized = True

        SetLanguage(a_env.Language)
        If ListAvailable("SJ_PARAM_START") Then
            For index = ArgIndex(Me.FunctionArguments, "SJ_PARAM_START") + 1 To ArgIndex(Me.FunctionArguments, "SJ_PARAM_END") - 1
                m_SJ_Param_Args_Col.Add(Me.FunctionArguments(index))

            Next
        End If
        ReDim m_SJ_Param_Args(m_SJ_Param_Args_Col.Count - 1)
        j = 0
        Dim Par_SJ_Param_Args As IKS.DTM.PrivateFunctions.IFunctionArgument
        For Each Par_SJ_Param_Args In m_SJ_Param_Args_Col
            m_SJ_Param_Args(j) = Par_SJ_Param_Args
            j = j + 1
        Next
        ' The first CommTransactionsFinished after this request is handled as the initial selector
        ' readout.
        If Not (m_SJ_Param_Args Is Nothing) Then
            ReadFromDevice(m_SJ_Param_Args)
        End If

       
    End Sub

    Public Overrides Function Close() As Boolean
        Dim mydr As DialogResult
        ' While the first readout is pending the user must confirm; answering No returns False and
        ' keeps the window open.
        If m_privateDialogsAllowed And Not (m_Initial_Selectors_readout_finished) Then
            mydr = AppEnvironment.ShowMessage(Translator.GetEntry("MSG_Initializing_Cancel"), Translator.GetEntry("MSG_Initializing"), MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            If mydr = DialogResult.Yes Then
                If Not (ICommunication Is Nothing) Then
                    ICommunication.closeConnection()
                End If
                Return MyBase.Close()
            End If
            Return False
        End If
        ' The connection is closed here even if the button handler never opened it.
        If Not (ICommunication Is Nothing) Then
            ICommunication.closeConnection()
        End If
        Return MyBase.Close()
    End Function
    Public Overrides Sub SetLanguage(ByVal a_strLanguage As String)
        MyBase.SetLanguage(a_strLanguage)
        ' The user-defined caption is assigned after the control's own SetLanguage, so it is the
        ' last caption set; an empty caption leaves the control's translated default.
        If m_ComponentsInitialized Then
            Dim i As Integer
            For i = 0 To m_SimulationCtrls.Length - 1
                m_SimulationCtrls(i).ParamCtr.SetLanguage(Translator)
                If String.Compare(m_SimulationCtrls(i).UserDefinedCaption, "") <> 0 Then
                    m_SimulationCtrls(i).ParamCtr.Caption = Translator.GetEntry(m_SimulationCtrls(i).UserDefinedCaption)
                End If
            Next
        End If
    End Sub
    Public Overrides Sub UpdateDataToExternalControl(ByVal a_parameters() As IKS.DTM.PrivateFunctions.IFunctionArgument, ByVal a_env As IKS.DTM.PrivateFunctions.IAppEnvironment)
        MyBase.UpdateDataToExternalControl(a_parameters, a_env)
        ' Stored after the base handling for later rebuilds in the transactions-finished handler.
        m_parameters = a_parameters
    End Sub
    Public Overrides Sub UpdateDataFromExternalControl(ByVal a_parameters() As IKS.DTM.PrivateFunctions.IFunctionArgument, ByVal a_env As IKS.DTM.PrivateFunctions.IAppEnvironment)
        MyBase.UpdateDataFromExternalControl(a_parameters, a_env)
    End Sub

    '#Region "Read and Write Methods for Simulation Values controls"
    Private Sub InitializeGUI(ByVal SV_Parameter As Collection)
        CreateSimulationValueControls(SV_Parameter)
    End Sub

    ''' <summary>
    ''' Stacks one control per ParamType down ParamPanel; each control binds to the value argument
    ''' at ArgsID and takes its caption, class, edit and conversion from the block offsets.
    ''' </summary>
    Protected Sub CreateSimulationValueControls(ByVal SV_Parameter As Collection)
        Dim loc As Point
        loc.X = 8
        loc.Y = 40
        ReDim m_SimulationCtrls(SV_Parameter.Count - 1)
        Dim i As Integer
        Dim j As Integer
        For i = 1 To SV_Parameter.Count
            j = i - 1
            m_SimulationCtrls(j) = New GUI.Controls.CSimulationParamControl
            ' The 1-based position is appended so names stay distinct within the panel, e.g. the
            ' second control gets suffix "2".
            m_SimulationCtrls(j).Name = m_SimulationCtrls(j).Name + i.ToString
            m_SimulationCtrls(j).ArgsId = CType(SV_Parameter(i), ParamType).ArgsID
            m_SimulationCtrls(j).Location = loc
            If String.Compare(CType(SV_Parameter(i), ParamType).UserDefinedCaption, "") <> 0 Then
                m_SimulationCtrls(j).UserDefinedCaption = CType(SV_Parameter(i), ParamType).UserDefinedCaption
                m_SimulationCtrls(j).ParamCtr.Caption = Translator.GetEntry(m_SimulationCtrls(j).UserDefinedCaption)
            End If
            ' An empty ID marks the conversion argument as a plain factor held in DoubleValue.
            ' Otherwise conversion goes through TemperatureConversion with the conversion and edit
            ' arguments.
            If String.Compare(FunctionArguments(CType(SV_Parameter(i), ParamType).ArgsID + SV_CONV_FACTOR_OFFSET).ID, "") = 0 Then
                m_SimulationCtrls(j).ParamCtr.Conversion = FunctionArguments(CType(SV_Parameter(i), ParamType).ArgsID + SV_CONV_FACTOR_OFFSET).DoubleValue
            Else
                Dim SV_convert(1) As IKS.DTM.PrivateFunctions.IFunctionArgument
                SV_convert(0) = FunctionArguments(CType(SV_Parameter(i), ParamType).ArgsID + SV_CONV_FACTOR_OFFSET)
                SV_convert(1) = FunctionArguments(CType(SV_Parameter(i), ParamType).ArgsID + SV_EDIT_OFFSET)
                m_SimulationCtrls(j).ParamCtr.SetConversionMethodInfo("GDCLib.dll", "TemperatureConversion", SV_convert)
            End If
            m_SimulationCtrls(j).ParamCtr.AppEnv = Me.AppEnvironment
            m_SimulationCtrls(j).ParamCtr.FuncArg = FunctionArguments(CType(SV_Parameter(i), ParamType).ArgsID)
            m_SimulationCtrls(j).ParamCtr.Edit = FunctionArguments(CType(SV_Parameter(i), ParamType).ArgsID + SV_EDIT_OFFSET).Value
            ' A class value other than the three listed leaves the control's default ControlType.
            Select Case FunctionArguments(CType(SV_Parameter(i), ParamType).ArgsID + SV_CLASS_OFFSET).Value
                Case "VALUE"
                    m_SimulationCtrls(j).ParamCtr.ControlType = JALDETO.GUI.Controls.CParameterControl.e_ParamType.PARAM_VALUE
                Case "COMBOBOX"
                    m_SimulationCtrls(j).ParamCtr.ControlType = JALDETO.GUI.Controls.CParameterControl.e_ParamType.PARAM_COMBOBOX
                Case "STRING"
                    m_SimulationCtrls(j).ParamCtr.ControlType = JALDETO.GUI.Controls.CParameterControl.e_ParamType.PARAM_STRING
            End Select
            m_SimulationCtrls(j).SimCmd = CType(SV_Parameter(i), ParamType).SimCmd
            m_SimulationCtrls(j).Continuously = CType(SV_Parameter(i), ParamType).continuously
            m_SimulationCtrls(j).Visible = True
            ' Buttons start disabled until the first selector readout; controls rebuilt after that
            ' start enabled.
            m_SimulationCtrls(j).SimulationButton.Enabled = m_Initial_Selectors_readout_finished
            m_SimulationCtrls(j).SimulationButton.TranslatorKey = "CAP_BtnStart"
            Translator.RegisterCtrl(m_SimulationCtrls(j).SimulationButton)
            AddHandler m_SimulationCtrls(j).KeyPressed, AddressOf m_SimulationCtrl_Button_KeyPressed
            AddHandler m_SimulationCtrls(j).DataChangedByUser, AddressOf m_SimulationCtrl_ParamCtr_DataChangedByUser
            ParamPanel.Controls.Add(m_SimulationCtrls(j))
            ' Controls stack down from Y 40 with a 5 pixel gap. With 60-pixel controls the tops
            ' are 40, 105 and 170.
            loc.Y += m_SimulationCtrls(j).Height + SV_PARAM_DIST
        Next
    End Sub

    ''' <summary>
    ''' Returns the position of the first argument whose Value equals the marker; with no match the
    ''' function ends without Return and yields 0.
    ''' </summary>
    Private Shared Function ArgIndex(ByVal a_args() As IKS.DTM.PrivateFunctions.IFunctionArgument, ByVal index As String) As Integer
        Dim iIndex As Integer
        For iIndex = 0 To a_args.Length - 1
            If a_args(iIndex).Value = index Then
                Return iIndex
            End If
        Next

    End Function

    ''' <summary>
    ''' Searches Me.FunctionArguments whatever array the caller works on; returns False when no
    ''' Value matches.
    ''' </summary>
    Protected Function ListAvailable(ByVal ListName As String) As Boolean
        Dim i As Integer
        For i = 0 To Me.FunctionArguments.Length - 1
            If Me.FunctionArguments(i).Value = ListName Then
                Return True
            End If
        Next
    End Function

    ''' <summary>
    ''' index is the first argument of a value block. The ID is split on ';' and accepted when it
    ''' has one part, or three parts with "_PARAMETER" in the middle; "17" and "17;_PARAMETER;x"
    ''' both give ParamID 17, while "17;x" is rejected. CInt throws on a non-numeric first part.
    ''' </summary>
    Private Shared Function NewSimValue(ByVal index As Integer, ByVal m_Args() As IKS.DTM.PrivateFunctions.IFunctionArgument) As ParamType
        'Returns one simulation value
        Dim IDInfo() As String
        Dim Temp_SV As ParamType = Nothing
        Dim determ_SV As Integer = 0
        'Splits up the value's ID into its parts
        IDInfo = m_Args(SV_VALUE_OFFSET + index).ID.Split(";"c)
        If IDInfo.Length = 3 AndAlso String.Compare(IDInfo(1), "_PARAMETER") = 0 Then
            determ_SV = 1
        End If
        If determ_SV = 1 Or IDInfo.Length = 1 Then
            Temp_SV.ParamID = CInt(IDInfo(0))
            Temp_SV.ArgsID = index
            Temp_SV.UserDefinedCaption = m_Args(SV_USER_DEFINED_CAPTION_OFFSET + index).Value
            Temp_SV.SimCmd = m_Args(SV_SIM_CMD_OFFSET + index)
            Temp_SV.continuously = CBool(m_Args(SV_SIM_MODE_OFFSET + index).Value)
            Return Temp_SV
        Else
            ' ParamType is a structure, so Nothing returns its default value (ArgsID 0, empty
            ' caption, SimCmd Nothing), which the caller leaves out.
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Walks groups of DEPENDENCY_START, entries "selectorID;v1,v2", DEPENDENCY_END,
    ''' SIM_VALUE_START and a value block, until SIMULATION_END. A group's value is kept only when
    ''' every known selector's IntValue appears in its list. Without SIMULATION_START a single value
    ''' block after SIM_VALUE_START is read; if that marker is missing ArgIndex gives 0 and the
    ''' block starts at index 1.
    ''' </summary>
    Protected Function DependentSimValues(ByVal a_args() As IKS.DTM.PrivateFunctions.IFunctionArgument, ByVal a_env As IKS.DTM.PrivateFunctions.IAppEnvironment) As Collection
        Dim depSimCol As New Collection
        Dim f_index As Integer
        Dim Curr_Selector As IKS.DTM.PrivateFunctions.IFunctionArgument
        Dim IDInfo() As String
        Dim DependInfo() As String
        Dim Dependency_Valid As Boolean
        Dim selectorFound As Boolean
        Dim i As Integer
        Dim valueFound As Boolean
        'isSimulation2 Block
        If ListAvailable("SIMULATION_START") Then
            f_index = ArgIndex(a_args, "SIMULATION_START") + 1
            ' The SIMULATION_END position is recomputed each pass, and the loop ends only when
            ' f_index lands exactly on it.
            While f_index <> ArgIndex(a_args, "SIMULATION_END")
                Dependency_Valid = True
                ' Steps past the DEPENDENCY_START marker that f_index rests on at the start of
                ' each pass.
                f_index += 1
                Try
                    While a_args(f_index).Value <> "DEPENDENCY_END"
                        IDInfo = a_args(f_index).Value.Split(";"c)
                        ' E.g. "MODE;2,3" gives selector ID "MODE" and accepted values 2 and 3, so
                        ' a selector with IntValue 3 satisfies it; entries are ANDed, so one
                        ' unmatched entry invalidates the group.
                        DependInfo = IDInfo(1).Split(","c)
                        selectorFound = False
                        For Each Curr_Selector In m_Selectors
                            If Curr_Selector.ID = IDInfo(0) Then

                                valueFound = False
                                For i = 0 To DependInfo.Length - 1
                                    If Curr_Selector.IntValue = CInt(DependInfo(i)) Then
                                        valueFound = True
                                        Exit For
                                    End If
                                Next
                                Dependency_Valid = Dependency_Valid And valueFound
                                f_index += 1
                                selectorFound = True
                                Exit For
                            End If
                        Next
                        ' An unknown selector ID only reports an error and does not make the group
                        ' invalid.
                        If Not selectorFound Then
                            f_index += 1
                            AppEnvironment.ShowMessage(String.Format(Translator.GetEntry("MSG_SelectorNotFound"), IDInfo(0)), Translator.GetEntry("CAP_DTMMasterDataBaseError"), MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                        End If

                    End While
                Catch Exc As Exception
                    ' An entry without ';' or with a non-numeric value throws; the group keeps the
                    ' validity gathered so far and scanning resumes from the failing entry.
                    Dim Msg As String = "Error: Test dependency" & ControlChars.CrLf & "Source:  " & _
                                        Exc.Source & ControlChars.CrLf & "Message: " & Exc.Message
                    a_env.ShowMessage(Msg, "An Exception occured in Function gdc.Methods.CGDCSimulation.DependentSimValues", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                End Try

                If Dependency_Valid Then
                    While (Not String.Compare(a_args(f_index).Value, "SIM_VALUE_START") = 0) And (Not String.Compare(a_args(f_index).Value, "SIMULATION_END") = 0)
                        f_index += 1
                    End While
                    ' Moves from the SIM_VALUE_START marker to the block's first argument, which
                    ' becomes the value's ArgsID.
                    f_index += 1
                    Dim SimValue As ParamType = NewSimValue(f_index, a_args)
                    ' Rejected IDs come back as the default structure with SimCmd Nothing and are
                    ' dropped.
                    If Not (SimValue.SimCmd Is Nothing) Then depSimCol.Add(SimValue)
                End If

                ' Leaves f_index on the next DEPENDENCY_START or on SIMULATION_END, which ends the
                ' outer loop.
                While Not (String.Compare(a_args(f_index).Value, "DEPENDENCY_START") = 0) And Not (String.Compare(a_args(f_index).Value, "SIMULATION_END") = 0)
                    f_index += 1
                End While

            End While

        Else ' Simulation Block
            f_index = ArgIndex(a_args, "SIM_VALUE_START") + 1
            Dim SimValue As ParamType = NewSimValue(f_index, a_args)
            If Not (SimValue.SimCmd Is Nothing) Then depSimCol.Add(SimValue)
        End If
        Return depSimCol
    End Function

    ''' <summary>
    ''' Copies the collection into an array and compares each current IntValue with the snapshot at
    ''' the same index, returning True on the first difference; Prev_Selectors must be at least as
    ''' long as the collection.
    ''' </summary>
    Private Function SelectorChanged(ByRef Prev_Selectors() As Integer, ByRef Curr_Selectors As Collection) As Boolean
        Dim i As Integer
        Dim new_selector_args(Curr_Selectors.Count - 1) As IKS.DTM.PrivateFunctions.IFunctionArgument
        Dim Temp_Selector_Args As IKS.DTM.PrivateFunctions.IFunctionArgument

        i = 0
        For Each Temp_Selector_Args In Curr_Selectors
            new_selector_args(i) = Temp_Selector_Args
            i += 1
        Next
        For i = 0 To Curr_Selectors.Count - 1
            If new_selector_args(i).IntValue <> Prev_Selectors(i) Then Return True
        Next
        Return False
    End Function
    Private Sub SetPrivateDialogBehaviour()
        If AppEnvironment.PrivateDialogEnabled Then
            m_privateDialogsAllowed = True
        Else
            m_privateDialogsAllowed = False
        End If
    End Sub

    Public Sub m_SimulationCtrl_ParamCtr_DataChangedByUser(ByVal sender As GUI.Controls.CSimulationParamControl)
        If String.Compare(Me.FunctionArguments(sender.ArgsId).Value, sender.ParamCtr.Value) <> 0 Then
        End If
    End Sub

    ''' <summary>
    ''' Either starts a simulation or, while a continuous one runs, only clears the flag so that the
    ''' next finished transaction stops it.
    ''' </summary>
    Public Sub m_SimulationCtrl_Button_KeyPressed(ByVal sender As GUI.Controls.CSimulationParamControl)

        If Not (ICommunication Is Nothing) Then
            If Not (m_ComStarted) Then
                ' m_ComStarted keeps later presses from reopening the connection.
                ICommunication.openConnection()
                m_ComStarted = True
            End If
            If Not (m_simulation_Continuously) Then
                If sender.ParamCtr.DataState <> JALDETO.GUI.Controls.CParameterControl.e_DataState.INVALID Then
                    If AppEnvironment.ShowMessage(Translator.GetEntry("MSG_Sim_will_impact_output"), Translator.GetEntry("CAP_Simulation_GDCLib"), MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.OK Then
                        sender.SimulationButton.TranslatorKey = "CAP_BtnStop"
                        sender.ParamCtr.Enabled = False
                        ' Retranslates so the button shows the caption for its new Stop key.
                        SetLanguage(AppEnvironment.Language)
                        Dim MySimCtrl As GUI.Controls.CSimulationParamControl
                        For Each MySimCtrl In m_SimulationCtrls
                            ' Every other control is disabled; the sender stays enabled only for a
                            ' continuous simulation, so its button can stop it.
                            If ((MySimCtrl Is sender) = False) Or (sender.Continuously = False) Then MySimCtrl.Enabled = False
                        Next
                        m_simulation_Continuously = sender.Continuously
                        m_SimValue = sender
                        ' The entered value is copied into the command argument before writing; a
                        ' continuous simulation rewrites this same argument on each cycle.
                        m_SimValue.SimCmd.Value = sender.ParamCtr.Value
                        WriteToDevice(m_SimValue.SimCmd)
                    End If
                Else
                    AppEnvironment.ShowMessage(Translator.GetEntry("MSG_Simulation_Value_Invalid"), Translator.GetEntry("CAP_Simulation_GDCLib"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
                End If
            Else
                ' The stop takes effect in CGDCSimulation2_CommTransactionsFinished, which then
                ' restores the controls.
                m_simulation_Continuously = False
            End If
        Else
            AppEnvironment.ShowMessage(Translator.GetEntry("MsgConnectionNotEstablished"), Translator.GetEntry("CaptionNoConnection"), MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
        End If
    End Sub
    ''' <summary>
    ''' Runs after each batch of device transactions: continues or ends the simulation, rebuilds the
    ''' controls on a selector change, and completes the first readout.
    ''' </summary>
    Private Sub CGDCSimulation2_CommTransactionsFinished() Handles MyBase.CommTransactionsFinished
        If Not (m_SimValue Is Nothing) Then
            If m_simulation_Continuously Then
                ' Each finished write triggers the next, giving a repeating write loop until the
                ' flag is cleared.
                WriteToDevice(m_SimValue.SimCmd)
            Else
                If (m_ComStarted = True) And Not (ICommunication Is Nothing) Then
                    ICommunication.closeConnection()
                    m_ComStarted = False
                End If
                m_SimValue.SimulationButton.TranslatorKey = "CAP_BtnStart"
                m_SimValue.ParamCtr.Enabled = True
                SetLanguage(AppEnvironment.Language)
                Dim my_SimCtrl As GUI.Controls.CSimulationParamControl
                For Each my_SimCtrl In m_SimulationCtrls
                    my_SimCtrl.Enabled = True
                Next
            End If
        End If

        ' Controls are disposed and recreated from m_parameters, then the snapshot is retaken so
        ' the same change is not detected again.
        If SelectorChanged(m_SelectorArray, m_Selectors) Then

            Dim Old_SimCtrl As GUI.Controls.CSimulationParamControl
            For Each Old_SimCtrl In m_SimulationCtrls
                Old_SimCtrl.Dispose()
            Next
            ParamPanel.Controls.Clear()

            m_SimulationValues = DependentSimValues(m_parameters, m_env)
            InitializeGUI(m_SimulationValues)
            SetLanguage(m_env.Language)
            Dim i As Integer
            Dim Temp_Selector_Args As IKS.DTM.PrivateFunctions.IFunctionArgument

            i = 0
            ReDim m_SelectorArray(m_Selectors.Count - 1)
            For Each Temp_Selector_Args In m_Selectors
                m_SelectorArray(i) = Temp_Selector_Args.IntValue
                i += 1
            Next

        End If

        If Not (m_Initial_Selectors_readout_finished) Then
            'Must enable simulation button after first selctor readout
            Dim k As Integer
            ' Indexes m_SimulationCtrls by the value count; both come from the same collection, so
            ' their lengths match.
            For k = 0 To m_SimulationValues.Count - 1
                m_SimulationCtrls(k).SimulationButton.Enabled = True
            Next

            m_Initial_Selectors_readout_finished = True
            ' Raised once, after the first readout finishes.
            RaiseUpdateDataEvent()
        End If
    End Sub
End Class
