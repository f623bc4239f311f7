' Provides a form that writes simulation values through the communication interface, with one
' parameter control and one start button for each value. The main constructor collects the
' selector arguments first. DependentSimValues then parses the simulation blocks, keeping only
' those whose dependency conditions match the selectors, and CreateSimulationValueControls turns
' each kept record into a stacked control. Pressing a start button opens the connection and writes
' once, and stores the pressed control in m_SimValue and the run mode in
' m_simulation_Continuously. The write-completion handler then either writes again for a
' continuous run or re-enables the controls and closes the connection. Communication errors end
' the run through that same completion path.
Namespace Methods
Friend Class CGDCSimulation
    Inherits JALDETO.GUI.CJaldetoAuxGUIMethod

    ''' <summary>
    ''' Parameterless constructor builds only the designer layout; no arguments are parsed, no
    ''' simulation controls exist and m_ComponentsInitialized stays False.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub
    ''' <summary>
    ''' Order matters here: selectors must be collected before DependentSimValues reads m_Selectors,
    ''' and the controls must exist before m_ComponentsInitialized lets SetLanguage touch them.
    ''' </summary>
    Public Sub New(ByVal a_args() As IKS.DTM.PrivateFunctions.IFunctionArgument, ByVal a_env As IKS.DTM.PrivateFunctions.IAppEnvironment)
        MyBase.New(a_args, a_env)

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Both dictionaries are registered before RunTranslation, so their keys are loaded when
        ' texts are translated for the environment language.
        Translator.AddDictionaryFile(CLibTypes.GDC_LIB_DICTIONARY_FILE_NAME)
        Translator.AddDictionaryFile(CLibTypes.DATA_MODEL_DICTIONARY_FILE_NAME)
        Translator.RunTranslation(AppEnvironment.Language)

        m_args = a_args
        ' Selectors are the arguments strictly between the SELECTOR_START and SELECTOR_END
        ' markers, markers excluded; with the markers at 4 and 7, entries 5 and 6 are added.
        If ListAvailable("SELECTOR_START") Then
            For i As Integer = ArgIndex(m_args, "SELECTOR_START") + 1 To ArgIndex(m_args, "SELECTOR_END") - 1
                m_Selectors.Add(m_args(i))
            Next i
        End If

        ' Each kept record becomes one control; with no kept record the panel stays empty.
        m_SimulationValues = DependentSimValues(m_args, a_env)
        InitializeGUI(m_SimulationValues)

        CJaldetoProgressBar1.Visible = False

        ' Set only after the controls exist, so any earlier SetLanguage call skips the control
        ' loop.
        m_ComponentsInitialized = True

        SetLanguage(a_env.Language)
        m_Communication = a_env.Communication
    End Sub

    ''' <summary>
    ''' A non-empty user caption is used as a translator key and written after ParamCtr.SetLanguage,
    ''' so it is the last caption set on that control.
    ''' </summary>
    Public Overrides Sub SetLanguage(ByVal a_strLanguage As String)
        MyBase.SetLanguage(a_strLanguage)
        ' m_SimulationCtrls stays Nothing until CreateSimulationValueControls runs, and this flag
        ' keeps the loop away from it until then.
        If m_ComponentsInitialized Then

            For i As Integer = 0 To m_SimulationCtrls.Length - 1
                m_SimulationCtrls(i).ParamCtr.SetLanguage(Translator)
                If Not String.Compare(m_SimulationCtrls(i).UserDefinedCaption, "") = 0 Then
                    m_SimulationCtrls(i).ParamCtr.Caption = Translator.GetEntry(m_SimulationCtrls(i).UserDefinedCaption)
                End If

            Next

        End If
    End Sub
    Public Overrides Sub UpdateDataFromExternalControl(ByVal a_parameters() As IKS.DTM.PrivateFunctions.IFunctionArgument, ByVal a_env As IKS.DTM.PrivateFunctions.IAppEnvironment)
        MyBase.UpdateDataFromExternalControl(a_parameters, a_env)
    End Sub
    Public Overrides Sub UpdateDataToExternalControl(ByVal a_parameters() As IKS.DTM.PrivateFunctions.IFunctionArgument, ByVal a_env As IKS.DTM.PrivateFunctions.IAppEnvironment)
        MyBase.UpdateDataToExternalControl(a_parameters, a_env)
    End Sub
    ''' <summary>
    ''' Pending asynchronous transfers are aborted and the connection closed before the base Close
    ''' runs; True is returned without checking the base result.
    ''' </summary>
    Public Overrides Function Close() As Boolean
        m_MethodClosed = True
        If Not ICommunication Is Nothing Then
            ICommunication.abortAllAsync()
            ICommunication.closeConnection()
        End If
        MyBase.Close()
        Return True
    End Function

#Region "Variables "
    Private WithEvents m_Communication As IKS.DTM.PrivateFunctions.ICommunication

    ''' <summary>
    ''' Vertical gap, in pixels, added between stacked simulation controls.
    ''' </summary>
    Private Const SV_PARAM_DIST As Integer = 5

    ''' <summary>
    ''' Each simulation-value record takes seven consecutive arguments; each SV_*_OFFSET gives a
    ''' field's position from the record's first entry.
    ''' </summary>
    Private Const SV_STRUCT_SIZE As Integer = 7

    Private Const SV_VALUE_OFFSET As Integer = 0
    Private Const SV_USER_DEFINED_CAPTION_OFFSET As Integer = 1
    Private Const SV_CLASS_OFFSET As Integer = 2
    Private Const SV_EDIT_OFFSET As Integer = 3
    Private Const SV_CONV_FACTOR_OFFSET As Integer = 4
    Private Const SV_SIM_CMD_OFFSET As Integer = 5
    Private Const SV_SIM_MODE_OFFSET As Integer = 6

    Private Const SELECTOR_ID As Integer = 0
    Private Const SELECTOR_VALUE As Integer = 1

    Private m_args() As IKS.DTM.PrivateFunctions.IFunctionArgument

    Private m_ComponentsInitialized As Boolean = False

    Private m_SimulationCtrls() As GDC.GUI.Controls.CSimulationParamControl

    Private m_ApplyButton As JALDETO.GUI.Controls.CJaldetoButton

    ''' <summary>
    ''' True while a continuous run is active, so each write completion sends the value again; a
    ''' second button press or a communication error clears it.
    ''' </summary>
    Private m_simulation_Continuously As Boolean = False
    ''' <summary>
    ''' Control whose simulation is running; the write-completion handler compares each completed
    ''' item with its SimCmd item.
    ''' </summary>
    Private m_SimValue As GDC.GUI.Controls.CSimulationParamControl

    Private m_SimulationValues As Collection
    Private m_MethodClosed As Boolean = False

    ''' <summary>
    ''' Filled by the constructor; DependentSimValues matches dependency conditions against each
    ''' entry's ID and IntValue.
    ''' </summary>
    Private m_Selectors As New Collection
#End Region
    ''' <summary>
    ''' One parsed simulation-value record. Being a Structure, each read from a Collection yields a
    ''' copy, so changing a field of that copy leaves the stored record unchanged.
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

        ''' <summary>
        ''' Index of the record's first entry; CreateSimulationValueControls adds the SV_*_OFFSET
        ''' constants to it.
        ''' </summary>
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

#Region "Initialization"
    Private Sub InitializeGUI(ByVal SV_Parameter As Collection)

        CreateSimulationValueControls(SV_Parameter)

    End Sub
    ''' <summary>
    ''' Scans FunctionArguments for an entry whose Value equals ListName; without a match the loop
    ''' ends and the Boolean default, False, is returned.
    ''' </summary>
    Protected Function ListAvailable(ByVal ListName As String) As Boolean
        For i As Integer = 0 To Me.FunctionArguments.Length - 1
            If Me.FunctionArguments(i).Value = ListName Then
                Return True
            End If
        Next

    End Function

    ''' <summary>
    ''' Fixed-layout parser that treats the arguments as back-to-back seven-entry records, with no
    ''' selector or dependency checks. The record count uses integer division, so 16 arguments give
    ''' 2 records and the last 2 entries are not read.
    ''' </summary>
    <Obsolete("Evaluation of Simulation Values with dependencies should be used ...")> _
    Protected Function SimValues(ByVal a_args() As IKS.DTM.PrivateFunctions.IFunctionArgument, _
                                 ByVal a_env As IKS.DTM.PrivateFunctions.IAppEnvironment) As Collection

        Dim SV_Parameter As New Collection
        Dim SimVal As ParamType

        For i As Integer = 0 To a_args.Length() \ SV_STRUCT_SIZE - 1
            SimVal = New ParamType
            ' ParamID comes from the first entry's ID, while ArgsID is found by searching all
            ' arguments for that ID.
            SimVal.ParamID = Me.FunctionArguments(SV_VALUE_OFFSET + i * SV_STRUCT_SIZE).ID
            SimVal.ArgsID = Parameter_ID(a_args, a_env, SimVal.ParamID)
            SimVal.UserDefinedCaption = Me.FunctionArguments(SV_USER_DEFINED_CAPTION_OFFSET + i * SV_STRUCT_SIZE).Value
            SimVal.SimCmd = Me.FunctionArguments(SV_SIM_CMD_OFFSET + i * SV_STRUCT_SIZE)
            SimVal.continuously = Me.FunctionArguments(SV_SIM_MODE_OFFSET + i * SV_STRUCT_SIZE).Value
            SV_Parameter.Add(SimVal)
        Next
        Return SV_Parameter

    End Function
    ''' <summary>
    ''' Parses the region between SIMULATION_START and SIMULATION_END. Each block is a dependency
    ''' list (DEPENDENCY_START to DEPENDENCY_END) followed by a SIM_VALUE_START record, and the
    ''' record is kept only when every condition in its list holds.
    ''' </summary>
    Protected Function DependentSimValues(ByVal a_args() As IKS.DTM.PrivateFunctions.IFunctionArgument, _
                                          ByVal a_env As IKS.DTM.PrivateFunctions.IAppEnvironment) As Collection

        Dim SV_Parameter As New Collection
        Dim d_Index As Integer

        If ListAvailable("SIMULATION_START") Then

            d_Index = ArgIndex(a_args, "SIMULATION_START") + 1

            ' ArgIndex is re-evaluated on every pass; the loop ends once the scan at the bottom
            ' leaves d_Index on SIMULATION_END.
            While d_Index <> ArgIndex(a_args, "SIMULATION_END")

                Dim SelectorArr() As String
                Dim ValueArr() As String
                ' Starts True and is ANDed with each condition, so an empty dependency list keeps
                ' the record.
                Dim _Add As Boolean = True

                ' Steps over the DEPENDENCY_START marker.
                d_Index += 1

                'check, if Dependency is true or false:

                Try
                    'test Dependency:
                    While a_args(d_Index).Value <> "DEPENDENCY_END"

                        ' A condition reads "selectorId;v1,v2,...". It holds when that selector's
                        ' IntValue equals any listed value; "MODE;1,3" holds with MODE at 3, and
                        ' with MODE at 2 it fails and the record is dropped.
                        SelectorArr = a_args(d_Index).Value.Split(";"c)
                        ValueArr = SelectorArr(1).Split(","c)

                        Dim SelectorFound As Boolean = False

                        ' Only the first selector with a matching ID is checked, and d_Index
                        ' advances here so the next pass reads the following condition.
                        For Each arg As IKS.DTM.PrivateFunctions.IFunctionArgument In m_Selectors
                            If arg.ID = SelectorArr(0) Then

                                Dim t_dependency As Boolean = False
                                For j As Integer = 0 To ValueArr.Length - 1

                                    If arg.IntValue = CInt(ValueArr(j)) Then
                                        t_dependency = True
                                        Exit For
                                    End If
                                Next j

                                _Add = _Add And t_dependency

                                d_Index = d_Index + 1
                                SelectorFound = True
                                Exit For
                            End If

                        Next

                        ' An unknown selector is reported and skipped without changing _Add, so
                        ' the remaining conditions alone decide.
                        If SelectorFound = False Then
                            'Selector not found ....
                            d_Index += 1

                            AppEnvironment.ShowMessage( _
                                                String.Format(Translator.GetEntry("MSG_SelectorNotFound"), _
                                                                SelectorArr(0)), _
                                                Translator.GetEntry("CAP_DTMMasterDataBaseError"), _
                                                MessageBoxButtons.OK, _
                                                MessageBoxIcon.Error, _
                                                MessageBoxDefaultButton.Button1)

                        End If

                    End While
                Catch ex As Exception
                    ' A condition without ";" or with a non-numeric value ends up here. d_Index
                    ' stays on the failing entry, and _Add keeps what the earlier conditions gave
                    ' it.
                    Dim DBD_Error As String = "Error: Test dependency" + Chr(13) + Chr(10) + _
                                               "Source:  " + ex.Source + Chr(13) + Chr(10) + _
                                               "Message: " + ex.Message
                    a_env.ShowMessage(DBD_Error, _
                        "An Exception occured in " & _
                        "Function gdc.Methods.CGDCSimulation.DependentSimValues", _
                        MessageBoxButtons.OK, _
                        MessageBoxIcon.Error, _
                        MessageBoxDefaultButton.Button1)
                End Try

                ' For a kept record, scan forward to its SIM_VALUE_START marker; the increment
                ' after the scan puts d_Index on the record's first entry, which NewSimValue
                ' reads.
                If _Add = True Then

                    While (Not (a_args(d_Index).Value = "SIM_VALUE_START")) And _
                        (Not (a_args(d_Index).Value = "SIMULATION_END"))
                        d_Index += 1
                    End While

                    d_Index += 1
                    Dim SimVal As ParamType = NewSimValue(d_Index, a_args)
                    ' A record whose ID fails NewSimValue's format check comes back without a
                    ' SimCmd and is not added.
                    If Not SimVal.SimCmd Is Nothing Then SV_Parameter.Add(SimVal)
                End If


                ' The two labels below form a loop that advances d_Index to the next
                ' DEPENDENCY_START or to SIMULATION_END. It skips the rest of a kept record, or
                ' all of a dropped block including its record.
                GoTo _putCheck

_searchDependency:

                d_Index += 1
_putCheck:

                If (a_args(d_Index).Value = "DEPENDENCY_START") Or (a_args(d_Index).Value = "SIMULATION_END") Then
                Else
                    GoTo _searchDependency
                End If
            End While

        Else

            ' Without SIMULATION_START there are no dependencies, and only the single record after
            ' SIM_VALUE_START is read.
            d_Index = ArgIndex(a_args, "SIM_VALUE_START") + 1
            Dim SimVal As ParamType = NewSimValue(d_Index, a_args)
            If Not SimVal.SimCmd Is Nothing Then SV_Parameter.Add(SimVal)
        End If
        Return SV_Parameter

    End Function
    ''' <summary>
    ''' The first entry's ID must be a single part, or three ";"-separated parts with "_PARAMETER"
    ''' in the middle. For example, "1234;_PARAMETER;X" gives ParamID 1234.
    ''' </summary>
    Private Shared Function NewSimValue(ByVal index As Integer, ByVal m_Args As IKS.DTM.PrivateFunctions.IFunctionArgument()) As ParamType

        Dim SimVal As New ParamType

        Dim IDArr() As String

        IDArr = m_Args(SV_VALUE_OFFSET + index).ID.Split(";"c)

        If ((IDArr.Length = 3 AndAlso String.Compare(IDArr(1), "_PARAMETER") = 0) Or _
        (IDArr.Length = 1)) Then
            SimVal.ParamID = IDArr(0)
            ' ArgsID is the index of the record's first entry. The SV_*_OFFSET constants are
            ' counted from it.
            SimVal.ArgsID = index
            SimVal.UserDefinedCaption = m_Args(SV_USER_DEFINED_CAPTION_OFFSET + index).Value
            SimVal.SimCmd = m_Args(SV_SIM_CMD_OFFSET + index)
            SimVal.continuously = m_Args(SV_SIM_MODE_OFFSET + index).Value

            Return SimVal
        Else

            ' ParamType is a Structure, so this yields a default value with ArgsID 0, no
            ' caption and no SimCmd, not a null reference. The caller leaves it out.
            Return Nothing

        End If

    End Function


    ''' <summary>
    ''' Stacks one control per record down ParamPanel, starting at (8, 40). Each next top is the
    ''' previous top plus its height plus SV_PARAM_DIST, so 30-pixel controls sit at 40, 75 and 110.
    ''' </summary>
    Protected Sub CreateSimulationValueControls(ByVal SV_Parameter As Collection)

        Dim P_Location As Point = New Point(8, 40)

        Dim ctrlIndex As Integer

        Dim tmp_args() As IKS.DTM.PrivateFunctions.IFunctionArgument

        ' Collection indices start at 1 and the array at 0, hence ctrlIndex = i - 1. With no
        ' records, ReDim creates an empty array and the loop does not run.
        ReDim m_SimulationCtrls(SV_Parameter.Count - 1)
        For i As Integer = 1 To SV_Parameter.Count()
            ctrlIndex = i - 1
            m_SimulationCtrls(ctrlIndex) = New GDC.GUI.Controls.CSimulationParamControl()
            ' The 1-based suffix keeps the names of the created controls distinct.
            m_SimulationCtrls(ctrlIndex).Name = m_SimulationCtrls(ctrlIndex).Name + i.ToString
            m_SimulationCtrls(ctrlIndex).ArgsId = DirectCast(SV_Parameter(i), ParamType).ArgsID
            m_SimulationCtrls(ctrlIndex).Location = P_Location
            ' An empty caption leaves the control's own caption in place; a non-empty one is kept
            ' so SetLanguage can translate it again.
            If Not String.Compare(DirectCast(SV_Parameter(i), ParamType).UserDefinedCaption, "") = 0 Then
                m_SimulationCtrls(ctrlIndex).UserDefinedCaption = DirectCast(SV_Parameter(i), ParamType).UserDefinedCaption
                m_SimulationCtrls(ctrlIndex).ParamCtr.Caption = Translator.GetEntry(m_SimulationCtrls(ctrlIndex).UserDefinedCaption)
            End If
            ' A conversion entry with an empty ID supplies a fixed factor through DoubleValue. Any
            ' other ID selects a named conversion method, which receives the conversion entry and
            ' the edit entry in that order.
            If String.Compare(Me.FunctionArguments(DirectCast(SV_Parameter(i), ParamType).ArgsID + SV_CONV_FACTOR_OFFSET).ID, "") = 0 Then
                m_SimulationCtrls(ctrlIndex).ParamCtr.Conversion = Me.FunctionArguments(DirectCast(SV_Parameter(i), ParamType).ArgsID + SV_CONV_FACTOR_OFFSET).DoubleValue
            Else
                tmp_args = New IKS.DTM.PrivateFunctions.IFunctionArgument(1) {}
                tmp_args(0) = Me.FunctionArguments(DirectCast(SV_Parameter(i), ParamType).ArgsID + SV_CONV_FACTOR_OFFSET)
                tmp_args(1) = Me.FunctionArguments(DirectCast(SV_Parameter(i), ParamType).ArgsID + SV_EDIT_OFFSET)
                m_SimulationCtrls(ctrlIndex).ParamCtr.SetConversionMethodInfo("GDCLib.dll", "TemperatureConversion", tmp_args)
            End If


            m_SimulationCtrls(ctrlIndex).ParamCtr.AppEnv = AppEnvironment
            m_SimulationCtrls(ctrlIndex).ParamCtr.FuncArg = Me.FunctionArguments(DirectCast(SV_Parameter(i), ParamType).ArgsID)

            m_SimulationCtrls(ctrlIndex).ParamCtr.Edit = Me.FunctionArguments(DirectCast(SV_Parameter(i), ParamType).ArgsID + SV_EDIT_OFFSET).Value

            ' The class entry picks the editor kind; any other text leaves ControlType as the new
            ' control set it.
            Select Case Me.FunctionArguments(DirectCast(SV_Parameter(i), ParamType).ArgsID + SV_CLASS_OFFSET).Value
                Case "VALUE"
                    m_SimulationCtrls(ctrlIndex).ParamCtr.ControlType = JALDETO.GUI.Controls.CParameterControl.e_ParamType.PARAM_VALUE
                Case "COMBOBOX"
                    m_SimulationCtrls(ctrlIndex).ParamCtr.ControlType = JALDETO.GUI.Controls.CParameterControl.e_ParamType.PARAM_COMBOBOX
                Case "STRING"
                    m_SimulationCtrls(ctrlIndex).ParamCtr.ControlType = JALDETO.GUI.Controls.CParameterControl.e_ParamType.PARAM_STRING
            End Select

            m_SimulationCtrls(ctrlIndex).SimCmd = DirectCast(SV_Parameter(i), ParamType).SimCmd
            m_SimulationCtrls(ctrlIndex).Continuously = DirectCast(SV_Parameter(i), ParamType).continuously
            m_SimulationCtrls(ctrlIndex).Visible = True

            ' The start key is set before registration. The button handler and the completion
            ' handler later switch between the start and stop keys and call SetLanguage to refresh
            ' the label.
            m_SimulationCtrls(ctrlIndex).SimulationButton.TranslatorKey = "CAP_BtnStart"
            Translator.RegisterCtrl(m_SimulationCtrls(ctrlIndex).SimulationButton)

            AddHandler m_SimulationCtrls(ctrlIndex).KeyPressed, AddressOf m_SimulationCtrl_Button_KeyPressed
            AddHandler m_SimulationCtrls(ctrlIndex).DataChangedByUser, AddressOf m_SimulationCtrl_ParamCtr_DataChangedByUser
            ParamPanel.Controls.Add(m_SimulationCtrls(ctrlIndex))

            P_Location.Y = P_Location.Y + m_SimulationCtrls(ctrlIndex).Height + SV_PARAM_DIST

        Next i

    End Sub
    ''' <summary>
    ''' Returns the index of the first argument whose Value equals the marker text; without a match
    ''' it falls through and returns 0, the Integer default.
    ''' </summary>
    Private Shared Function ArgIndex(ByVal a_args() As IKS.DTM.PrivateFunctions.IFunctionArgument, ByVal index As String) As Integer

        For i As Integer = 0 To a_args.Length - 1
            If a_args(i).Value = index Then
                Return i
            End If

        Next

    End Function
    ''' <summary>
    ''' Returns the first argument whose ID, or the part before its first ";", converts to ParamID,
    ''' skipping empty IDs. For example, ID "17;_PARAMETER;A" matches ParamID 17.
    ''' </summary>
    Private Shared Function Parameter_ID(ByVal a_args() As IKS.DTM.PrivateFunctions.IFunctionArgument, ByVal a_env As IKS.DTM.PrivateFunctions.IAppEnvironment, ByVal ParamID As Integer) As Integer

        Dim IDArr() As String

        Try
            For i As Integer = LBound(a_args) To UBound(a_args)

                If Not a_args(i).ID = "" Then
                    ' IndexOf > 0 requires text before the ";", so an ID that starts with ";" goes
                    ' to the whole-ID branch.
                    If a_args(i).ID.IndexOf(";") > 0 Then
                        IDArr = a_args(i).ID.Split(";"c)
                        If CInt(IDArr(0)) = ParamID Then
                            Return i
                        End If
                    Else
                        If CInt(a_args(i).ID) = ParamID Then
                            Return i
                        End If
                    End If
                End If

            Next i
        Catch ex As Exception
            ' Any conversion failure ends the whole search; after the message the function falls
            ' through and returns 0.
            Dim DBD_Error As String = "An Exception occured in Function GDCLibDictionary.GDCCSimulation" + Chr(13) + Chr(10) + _
                                       "Source:  " + ex.Source + Chr(13) + Chr(10) + _
                                       "Message: " + ex.Message
            a_env.ShowMessage(DBD_Error, _
                "An Exception occured in Function GDCLibDictionary.GDCCSimulation", _
                MessageBoxButtons.OK, _
                MessageBoxIcon.Error, _
                MessageBoxDefaultButton.Button1)
        End Try

    End Function
    ''' <summary>
    ''' Returns the first culture, in GetCultures order, whose three-letter ISO language name equals
    ''' the code; an unmatched code gives InvariantCulture.
    ''' </summary>
    Public Function GetCultureFromThreeLetterIso(ByVal a_ThreeLetterIsoCode As String) As Globalization.CultureInfo
        Dim cultures() As Globalization.CultureInfo = _
                            Globalization.CultureInfo.GetCultures( _
                            Globalization.CultureTypes.AllCultures)

        For Each ci As Globalization.CultureInfo In cultures

            If ci.ThreeLetterISOLanguageName = a_ThreeLetterIsoCode Then
                Return ci
            End If

        Next
        Return System.Globalization.CultureInfo.InvariantCulture
    End Function
#End Region
#Region "Communication Events "
    Private Delegate Sub ErrorAsyncEvent( _
                ByVal a_args As IKS.DTM.PrivateFunctions.ICommunicationItemEventArgs)
    ''' <summary>
    ''' Invoke re-enters this method on the UI thread and waits, so the Else branch runs on the UI
    ''' thread.
    ''' </summary>
    Protected Overrides Sub ICommunication_ErrorAsyncEvent(ByVal a_args As IKS.DTM.PrivateFunctions.ICommunicationItemEventArgs)

        If Me.InvokeRequired Then
            Invoke(New ErrorAsyncEvent(AddressOf ICommunication_ErrorAsyncEvent), New Object() {a_args})
        Else
            ' Pending transfers are aborted and the connection is closed before the error is
            ' shown. A failed simulation write then ends the run as its last completion does,
            ' which restores the controls.
            If Not ICommunication Is Nothing Then
                ICommunication.abortAllAsync()
                ICommunication.closeConnection()
            End If
            ' With the flag cleared first, the completion call takes the restore path instead of
            ' writing again.
            m_simulation_Continuously = False
            ICommunication_WriteAsyncEvent(a_args)

            ' The message lists the item, the first response code, its text and its class.
            AppEnvironment.ShowMessage( _
            "Error reading/writing " & a_args.Item & Chr(13) + Chr(10) & _
                "Response Code: " & a_args.ResponseCode(0).ToString() + Chr(13) + Chr(10) & _
                "Error Message: " + a_args.ResponseCodeText + Chr(13) + Chr(10) & _
                "Error Class: " + a_args.ResponseCodeClass.ToString(), _
            "Communication Error", _
            MessageBoxButtons.OK, _
            MessageBoxIcon.Error, _
            MessageBoxDefaultButton.Button1)
        End If

    End Sub
    Private Delegate Sub ReadAsyncEvent( _
                ByVal a_args As IKS.DTM.PrivateFunctions.IReadItemEventArgs)
    ''' <summary>
    ''' On the UI thread the body does nothing, so a read completion has no effect here.
    ''' </summary>
    Protected Overrides Sub ICommunication_ReadAsyncEvent(ByVal a_args As IKS.DTM.PrivateFunctions.IReadItemEventArgs)

        If Me.InvokeRequired Then
            Invoke(New ReadAsyncEvent(AddressOf ICommunication_ReadAsyncEvent), New Object() {a_args})
        End If


    End Sub
    Private Delegate Sub WriteAsyncEvent( _
                ByVal a_args As IKS.DTM.PrivateFunctions.ICommunicationItemEventArgs)
    ''' <summary>
    ''' Completion of a write of the running command's item either sends the current value again,
    ''' for a continuous run, or ends the run.
    ''' </summary>
    Protected Overrides Sub ICommunication_WriteAsyncEvent(ByVal a_args As IKS.DTM.PrivateFunctions.ICommunicationItemEventArgs)
        If Me.InvokeRequired Then
            Invoke(New WriteAsyncEvent(AddressOf ICommunication_WriteAsyncEvent), New Object() {a_args})
        Else
            If Not ICommunication Is Nothing Then
                ' An exception here is discarded by the empty Catch, and the steps after the
                ' failing line do not run.
                Try
                    Select Case a_args.Item
                        Case m_SimValue.SimCmd.CommunicationItem
                            If m_simulation_Continuously Then
                                ' Each completion issues the next write, so the run continues
                                ' until the flag is cleared; the following completion then takes
                                ' the branch below.
                                ICommunication.writeAsync(m_SimValue.SimCmd.CommunicationItem, m_SimValue.ParamCtr.Value)
                            Else
                                ' Restores the start label and re-enables the edited value and
                                ' every control, then closes the connection the button handler
                                ' opened.
                                m_SimValue.SimulationButton.TranslatorKey = "CAP_BtnStart"
                                m_SimValue.ParamCtr.Enabled = True
                                SetLanguage(AppEnvironment.Language)
                                For Each ctrl As GUI.Controls.CSimulationParamControl In m_SimulationCtrls
                                    ctrl.Enabled = True
                                Next
                                ICommunication.abortAllAsync()
                                ICommunication.closeConnection()
                            End If
                    End Select
                Catch ex As Exception

                End Try

            End If
        End If
    End Sub
#End Region

    Public Sub m_SimulationCtrl_ParamCtr_DataChangedByUser(ByVal sender As GUI.Controls.CSimulationParamControl)

        If Not Me.FunctionArguments(sender.ArgsId).Value = sender.ParamCtr.Value Then

        End If
    End Sub
    ''' <summary>
    ''' With no run active, a press validates the value, asks for confirmation and starts a write;
    ''' during a continuous run it only clears the flag.
    ''' </summary>
    Public Sub m_SimulationCtrl_Button_KeyPressed(ByVal sender As GUI.Controls.CSimulationParamControl)


        ' With no communication object nothing can be written, so the user is told and no state
        ' changes.
        If ICommunication Is Nothing Then
            AppEnvironment.ShowMessage(Translator.GetEntry("MsgConnectionNotEstablished"), _
                   Translator.GetEntry("CaptionNoConnection"), _
                   MessageBoxButtons.OK, _
                   MessageBoxIcon.Error, _
                   MessageBoxDefaultButton.Button1)
            Exit Sub
        End If

        If Not m_simulation_Continuously Then
            ' A value in the INVALID state is not sent; a warning is shown instead.
            If (Not sender.ParamCtr.DataState = JALDETO.GUI.Controls.CParameterControl.e_DataState.INVALID) Then

                Dim temp As DialogResult = AppEnvironment.ShowMessage( _
                    Translator.GetEntry("MSG_Sim_will_impact_output"), _
                    Translator.GetEntry("CAP_Simulation_GDCLib"), _
                    MessageBoxButtons.OKCancel, _
                    MessageBoxIcon.Question, _
                    MessageBoxDefaultButton.Button1)

                If temp = Windows.Forms.DialogResult.OK Then

                    sender.SimulationButton.TranslatorKey = "CAP_BtnStop"
                    sender.ParamCtr.Enabled = False
                    SetLanguage(AppEnvironment.Language)

                    ' For a continuous run every other control is disabled but the sender stays
                    ' enabled, so its button can stop the run. For a single write every control,
                    ' sender included, is disabled until the completion re-enables them.
                    For Each actCtrl As GUI.Controls.CSimulationParamControl In m_SimulationCtrls
                        If Not (actCtrl Is sender) Or (Not sender.Continuously) Then
                            actCtrl.Enabled = False
                        End If
                    Next
                    ' Both fields are set before writeAsync, because the completion handler reads
                    ' them when the write finishes.
                    m_simulation_Continuously = sender.Continuously
                    m_SimValue = sender
                    ICommunication.openConnection(IKS.DTM.PrivateFunctions.TValidateType.vt_single)
                    ICommunication.writeAsync(sender.SimCmd.CommunicationItem, sender.ParamCtr.Value)

                End If
            Else
                AppEnvironment.ShowMessage(Translator.GetEntry("MSG_Simulation_Value_Invalid"), _
                                            Translator.GetEntry("CAP_Simulation_GDCLib"), _
                                            MessageBoxButtons.OK, _
                                            MessageBoxIcon.Warning, _
                                            MessageBoxDefaultButton.Button1)
            End If
        Else

            ' The stop takes effect at the next write completion, which finds the flag cleared and
            ' restores the controls.
            m_simulation_Continuously = False


        End If

    End Sub

End Class
End Namespace
