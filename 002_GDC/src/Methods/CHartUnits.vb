' Implements a two-step method that copies unit values into HART unit parameters. The user picks
' either the display units or the default units as the source; the first Next reads that group
' from the device, and the second Next writes the HART unit group back. The constructor splits the
' function argument list into three marker-delimited groups and builds a map from each HART unit
' argument to the display-unit item it mirrors. StateChanged drives the progress-bar states, the
' async read handler fills the HART arguments from read results through that map, and
' CommTransactionsFinished re-enables Next when each batch of transfers ends.
Imports JALDETO.GUI.Controls
Imports JALDETO.Files
Imports MIDETRA.DTM.PrivateFunctions
Imports System.ComponentModel

Namespace Methods
Partial Friend Class CHartUnits
    Inherits JALDETO.GUI.CJaldetoAuxGUIMethod

    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Public Sub New(ByVal a_args() As MIDETRA.DTM.PrivateFunctions.IFunctionArgument, ByVal a_env As MIDETRA.DTM.PrivateFunctions.IAppEnvironment)
        MyBase.New(a_args, a_env)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Argument 0 holds the selection. In StateChanged and the read handler, value 0 means the
        ' display group is the source and value 1 means the default group.
        CParam_HartUnits.AppEnv = Me.AppEnvironment
        CParam_HartUnits.FuncArg = Me.FunctionArguments(0)
        CParam_HartUnits.ControlType = CParameterControl.e_ParamType.Ctrl_Selection ' Combo_Box -> animateable ComboBox
        CParam_HartUnits.Edit = "HARTUnits"

        CParam_HartUnits.Visible = True
        Translator.RegisterCtrl(CParam_HartUnits)

        ' Get all CommItems
        Dim i_count As Integer = 0
        Dim argument As MIDETRA.DTM.PrivateFunctions.IFunctionArgument
        ' i_count is incremented before the compare, so it ends as the index just past the marker.
        ' For example, with arguments [sel, DISPLAY_UNITS_START, A, B, DISPLAY_UNITS_END] the loop
        ' exits with i_count = 2.
        For Each argument In Me.FunctionArguments
            i_count = i_count + 1
            If String.Compare(argument.Value, "DISPLAY_UNITS_START") = 0 Then
                Exit For
            End If
        Next argument
        Dim i_upperBound As Integer = 0
        ' The test runs after the copy, so at least one argument is always taken. Continuing the
        ' example, A and B are stored, and the loop stops when index 4 holds the end marker.
        Do
            ReDim Preserve TransGroupDisplay(i_upperBound)
            TransGroupDisplay(i_upperBound) = Me.FunctionArguments(i_count)
            i_count = i_count + 1
            i_upperBound = i_upperBound + 1
        Loop While String.Compare(Me.FunctionArguments(i_count).Value, "DISPLAY_UNITS_END") <> 0


        'Store all 'HART_DEFAULT_UNITS_START' CommItems
        i_count = 0
        ' Uses the same scan-then-copy pattern as the display group, here bounded by the
        ' default-units markers.
        For Each argument In Me.FunctionArguments
            i_count = i_count + 1
            If String.Compare(argument.Value, "HART_DEFAULT_UNITS_START") = 0 Then
                Exit For
            End If
        Next argument
        i_upperBound = 0
        Do
            ReDim Preserve TransGroupDefault(i_upperBound)
            TransGroupDefault(i_upperBound) = Me.FunctionArguments(i_count)
            i_count = i_count + 1
            i_upperBound = i_upperBound + 1
        Loop While String.Compare(Me.FunctionArguments(i_count).Value, "HART_DEFAULT_UNITS_END") <> 0


        'Store all 'HART_UNITS_START' CommItems
        i_count = 0
        For Each argument In Me.FunctionArguments
            i_count = i_count + 1
            If String.Compare(argument.Value, "HART_UNITS_START") = 0 Then
                Exit For
            End If
        Next argument
        i_upperBound = 0
        ' The HART section holds pairs: the HART unit argument itself, then an argument whose
        ' Value names the display-unit item it mirrors. The step of two keeps each pair together,
        ' so the end marker is only checked at pair boundaries.
        Do
            ReDim Preserve TransGroupHART(i_upperBound)
            TransGroupHART(i_upperBound) = Me.FunctionArguments(i_count)
            ReDim Preserve GDC2HART(i_upperBound)
            GDC2HART(i_upperBound) = New C_GDC2HART
            GDC2HART(i_upperBound).HARTUnit = Me.FunctionArguments(i_count)
            GDC2HART(i_upperBound).CommItemDispUnit = Me.FunctionArguments(i_count + 1).Value
            i_count = i_count + 2
            i_upperBound = i_upperBound + 1
        Loop While String.Compare(Me.FunctionArguments(i_count).Value, "HART_UNITS_END") <> 0

        'Register and run the translation
        Translator.AddDictionaryFile(CLibTypes.GDC_LIB_DICTIONARY_FILE_NAME)
        Translator.RegisterCtrl(CDisplayHART)
        Translator.RegisterCtrl(CLoadDefaults)
        Translator.RegisterCtrl(CPressNextToCopy)

        Translator.RunTranslation(Me.AppEnvironment.Language)

        ' This is set only after the groups are built and translation has run, because
        ' StateChanged ignores every call until then.
        m_ComponentsInitialized = True

        SetLanguage(a_env.Language)
        ' The whole control is disabled while no communication is available, and it is checked
        ' again after each external data update.
        SetGUIAccess()
    End Sub

    Private TransGroupDisplay() As MIDETRA.DTM.PrivateFunctions.IFunctionArgument
    Private TransGroupDefault() As MIDETRA.DTM.PrivateFunctions.IFunctionArgument
    Private TransGroupHART() As MIDETRA.DTM.PrivateFunctions.IFunctionArgument

    ''' <summary>
    ''' Each entry links a HART unit argument to the name of the display-unit item whose read value
    ''' it takes.
    ''' </summary>
    Private GDC2HART() As C_GDC2HART
    Private Class C_GDC2HART
        Friend HARTUnit As MIDETRA.DTM.PrivateFunctions.IFunctionArgument
        Friend CommItemDispUnit As String
    End Class

    Private m_PreviousState As Integer = 0
    Private m_method_active As Boolean = False
    Private m_Cancel As Boolean = False
    Private m_ComponentsInitialized As Boolean = False
    Protected Overrides Sub StateChanged(ByVal Sender As CJaldetoButton, ByVal NewState As Integer)
        'Stop double call (first call is where - so ignore all calls to this event until method is initialized)
        If Not m_ComponentsInitialized Then Exit Sub
        ' Pressing cancel aborts all pending asynchronous transfers and closes the connection
        ' before the new state is handled below.
        If Sender Is CJaldetoProgressBar1.CancelButton Then
            m_Cancel = True
            m_method_active = False
            If Not Me.ICommunication Is Nothing Then
                System.Diagnostics.Trace.WriteLine("Abort all async - close connection |cancel")
                Me.ICommunication.abortAllAsync()
                Me.ICommunication.closeConnection()
            End If
        End If

        System.Diagnostics.Trace.WriteLine("Enter State " & Str(NewState))
        Select Case NewState
            ' State 0 restores the selection page, shows its controls again and resets the prompt.
            Case 0 'Cancelled
                m_method_active = False
                ' can update data to device
                CParam_HartUnits.Enabled = True
                CDisplayHART.Visible = True
                CLoadDefaults.Visible = True
                CParam_HartUnits.Visible = True
                CPressNextToCopy.TranslatorKey = "MSG_PressNextToStartCopy"
                SetLanguage(Me.AppEnvironment.Language)
            Case 1
                m_method_active = True
                m_Cancel = False
                ' Without a connection the error is shown and the state is set back to 0. Exit Sub
                ' leaves m_PreviousState unchanged.
                If Me.ICommunication Is Nothing Then
                    Me.AppEnvironment.ShowMessage(Me.Translator.GetEntry("MsgConnectionNotEstablished"), Me.Translator.GetEntry("CaptionNoConnection"), MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                    Me.State = 0
                    Exit Sub
                End If
                CJaldetoProgressBar1.BackButton.Enabled = False
                CJaldetoProgressBar1.NextButton.Enabled = False
                CDisplayHART.Visible = False
                CLoadDefaults.Visible = False
                CParam_HartUnits.Visible = False
                CPressNextToCopy.TranslatorKey = "MSG_WaitForTransaction"
                SetLanguage(Me.AppEnvironment.Language)

                ' Only the chosen source group is read. Any other selection value starts no read,
                ' so no transfers are queued.
                Select Case CInt(CParam_HartUnits.Value)
                    Case 0 'Display
                        Me.ReadFromDevice(TransGroupDisplay)
                    Case 1 'Default
                        Me.ReadFromDevice(TransGroupDefault)
                End Select
            Case 2
                If Me.ICommunication Is Nothing Then
                    Me.AppEnvironment.ShowMessage(Me.Translator.GetEntry("MsgConnectionNotEstablished"), Me.Translator.GetEntry("CaptionNoConnection"), MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                    Me.State = 0
                    Exit Sub
                End If
                CJaldetoProgressBar1.BackButton.Enabled = False
                CJaldetoProgressBar1.NextButton.Enabled = False
                ' The data update event is raised before the write. The HART group written here
                ' holds the values the read handler copied in during state 1.
                Me.RaiseUpdateDataEvent()
                CPressNextToCopy.TranslatorKey = "MSG_WaitForSaving"
                SetLanguage(Me.AppEnvironment.Language)
                Me.WriteToDevice(TransGroupHART)
        End Select
        m_PreviousState = NewState
    End Sub

    Public Overloads Overrides Sub UpdateDataToExternalControl(ByVal a_parameters() As MIDETRA.DTM.PrivateFunctions.IFunctionArgument, ByVal a_env As MIDETRA.DTM.PrivateFunctions.IAppEnvironment)
        MyBase.UpdateDataToExternalControl(a_parameters, a_env)
        SetLanguage(a_env.Language)
    End Sub
    Public Overloads Overrides Sub UpdateDataFromExternalControl(ByVal a_parameters() As MIDETRA.DTM.PrivateFunctions.IFunctionArgument, ByVal a_env As MIDETRA.DTM.PrivateFunctions.IAppEnvironment)
        ' The selection is stored in argument 0 before the base class handles the update, so the
        ' base class sees the current choice.
        Me.FunctionArguments(0).IntValue = CInt(CParam_HartUnits.Value)
        MyBase.UpdateDataFromExternalControl(a_parameters, a_env)
    End Sub

    Private Sub SetGUIAccess()
        If Me.AppEnvironment.Communication Is Nothing Then
            Me.Enabled = False
        Else
            Me.Enabled = True
        End If
    End Sub

    Private Sub CHartUnits_UpdateDataToExternalControlFinished() Handles MyBase.UpdateDataToExternalControlFinished
        SetGUIAccess()
    End Sub

    Private Delegate Sub ErrorAsyncEvent(ByVal a_args As ICommunicationItemEventArgs)
    Protected Overrides Sub ICommunication_ErrorAsyncEvent(ByVal a_args As MIDETRA.DTM.PrivateFunctions.ICommunicationItemEventArgs)
        ' Device events can arrive off the UI thread, so Invoke re-enters this method on the UI
        ' thread before any controls are touched.
        If Me.InvokeRequired Then
            Dim d As New ErrorAsyncEvent(AddressOf Me.ICommunication_ErrorAsyncEvent)
            Me.Invoke(d, New Object() {a_args})
        Else
            Try
                If Not Me.ICommunication Is Nothing Then
                    Me.ICommunication.abortAllAsync()
                    Me.ICommunication.closeConnection()
                End If
                ' A message is shown only when a response code is present. The base handler runs
                ' in Finally even if the message or the abort throws, and such exceptions are
                ' swallowed.
                If a_args.ResponseCode.Length > 0 Then
                    Me.AppEnvironment.ShowMessage("Error reading/writing " & a_args.Item & vbCrLf & "Response Code: " & a_args.ResponseCode(0).ToString & vbCrLf & "Error Message: " & a_args.ResponseCodeText & vbCrLf & "Error Class: " & a_args.ResponseCodeClass.ToString, "Communication Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                End If
            Catch ex As Exception
            Finally
                MyBase.ICommunication_ErrorAsyncEvent(a_args)
            End Try
        End If
    End Sub

    Private Delegate Sub ReadAsyncEvent(ByVal a_args As IReadItemEventArgs)
    Protected Overrides Sub ICommunication_ReadAsyncEvent(ByVal a_args As IReadItemEventArgs)
        If Me.InvokeRequired Then
            Dim d As New ReadAsyncEvent(AddressOf Me.ICommunication_ReadAsyncEvent)
            Me.Invoke(d, New Object() {a_args})
        Else
            Try
                If Not Me.ICommunication Is Nothing Then
                    Select Case CParam_HartUnits.IntValue
                        Case 0
                            ' With selection 0, every map entry whose display item matches the
                            ' read item takes the value. There is no Exit For, so several HART
                            ' units may share one display item.
                            For Each unitMap As C_GDC2HART In GDC2HART
                                If a_args.Item = unitMap.CommItemDispUnit Then
                                    unitMap.HARTUnit.Value = a_args.Value
                                End If
                            Next
                        Case 1 'Load defaults
                            For Each unitMap As C_GDC2HART In GDC2HART
                                ' With selection 1, the default item is found by replacing "_32"
                                ' with "_37" in the HART unit's item name. For example, a HART
                                ' item P_32_U matches the read item P_37_U. Only the first match
                                ' is updated.
                                If a_args.Item = Replace(unitMap.HARTUnit.CommunicationItem, "_32", "_37") Then
                                    unitMap.HARTUnit.Value = a_args.Value
                                    Exit For
                                End If
                            Next
                    End Select
                End If

            Catch ex As Exception
            Finally
                ' The base read handler always runs, even when the mapping above throws.
                MyBase.ICommunication_ReadAsyncEvent(a_args)
            End Try
        End If
    End Sub

    Private Delegate Sub WriteAsyncEvent(ByVal a_args As ICommunicationItemEventArgs)
    Protected Overrides Sub ICommunication_WriteAsyncEvent(ByVal a_args As MIDETRA.DTM.PrivateFunctions.ICommunicationItemEventArgs)
        If Me.InvokeRequired Then
            Dim d As New WriteAsyncEvent(AddressOf Me.ICommunication_WriteAsyncEvent)
            Me.Invoke(d, New Object() {a_args})
        Else
            ' Writes need no local handling; this only moves the event to the UI thread for the
            ' base class.
            MyBase.ICommunication_WriteAsyncEvent(a_args)
        End If
    End Sub

    Private Sub CHartUnits_CommTransactionsFinished() Handles MyBase.CommTransactionsFinished
        ' When the state 1 reads finish, the HART arguments are filled, so Next is enabled to
        ' start the copy. When the state 2 writes finish, Next is enabled to finish the
        ' adaptation.
        Select Case CJaldetoProgressBar1.State
            Case 1
                CJaldetoProgressBar1.NextButton.Enabled = True
                CPressNextToCopy.TranslatorKey = "MSG_AdoptHartUnits"
                SetLanguage(Me.AppEnvironment.Language)
                System.Diagnostics.Trace.WriteLine(Translator.GetEntry("MSG_AdoptHartUnits"))
            Case 2
                CJaldetoProgressBar1.NextButton.Enabled = True
                CPressNextToCopy.TranslatorKey = "MSG_FinishAdaptation"
                SetLanguage(Me.AppEnvironment.Language)
                System.Diagnostics.Trace.WriteLine(Translator.GetEntry("MSG_FinishAdaptation"))
        End Select
    End Sub

End Class
End Namespace
