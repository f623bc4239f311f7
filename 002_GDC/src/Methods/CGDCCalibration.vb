' Runs a step-by-step calibration dialog whose flow comes from control-table rows passed in as
' function arguments. Each row holds a control code, a label key, object items and an optional
' function-argument index. The constructor parses the rows into up to two tables and builds the
' editor, selection combo, progress bar and message label. StateChanged turns each wizard state
' into a row in m_ActiveCtrlTables and passes it to AccomplishCtrl_1, which splits the row's code
' into a high part that selects a read action and a low part that AccomplishCtrl_2 uses to show
' the editor, write the value, switch tables or reset. Reads and writes are asynchronous: the
' three communication event overrides marshal back to the UI thread, continue the flow through
' AccomplishCtrl_2, and poll a status group while the device reports a delayed response.
' OpenCommunication opens the connection lazily, and the handlers close it once both active table
' slots are empty.
Imports IKS.DTM.PrivateFunctions
Imports JALDETO.GUI.Controls

Namespace Methods
    Partial Friend Class CGDCCalibration

#Region " Members "

        ''' <summary>
        ''' Left x offset shared by every control added to ParamPanel at runtime, so the selection,
        ''' editor, progress bar and message line up in one column.
        ''' </summary>
        Private Const CTRL_LEFT As Integer = 32
        ''' <summary>
        ''' Added to the caption width of the selection control so the caption lines up with the
        ''' editor's split position plus the status icon.
        ''' </summary>
        Private Const STATUS_ICON_WIDTH As Integer = 36
        ''' <summary>
        ''' Width kept free to the right of the combo box: combo width = control width - caption
        ''' width - this value.
        ''' </summary>
        Private Const UNIT_WIDTH As Integer = 72           'positon unit
        '------------------------------
        ' gui components
        '------------------------------
        Private m_Editor As JALDETO.GUI.Controls.CParameterControl
        ''' <summary>
        ''' Combo box used to choose a table row; the rows whose code evaluates to zero are left out
        ''' of it.
        ''' </summary>
        Private m_SelectionCtrl As GDC.GUI.Controls.CSelectionControl
        ''' <summary>
        ''' Shown only while a delayed response is being polled; its range is measured in FILETIME
        ''' ticks.
        ''' </summary>
        Private m_ProgressCtrl As System.Windows.Forms.ProgressBar
        ''' <summary>
        ''' Prompt and status line; its text is always set through WriteMessage as a translator key.
        ''' </summary>
        Private m_Message As JALDETO.GUI.Controls.CJaldetoLabel
        ''' <summary>
        ''' Stays False until the end of the runtime constructor, so StateChanged and SetLanguage do
        ''' nothing while the controls are still being built.
        ''' </summary>
        Private m_ComponentsInitialized As Boolean

        ''' <summary>
        ''' Number of rows Init_Ctrl_Screen left out of the combo because their code evaluates to
        ''' zero; StateChanged adds it to the combo index to find the table row. Example: row 0 is
        ''' zero, rows 1 and 2 are listed, so the offset is 1 and combo index 0 selects row 1.
        ''' </summary>
        Private m_SelectorOffset As Integer = 0

        ''' <summary>
        ''' Start of a delayed-response wait, taken when the device answers with code &amp;HD.
        ''' </summary>
        Private m_ActualTime As Date
        ''' <summary>
        ''' Deadline of the delayed-response wait; status polls that arrive after it count as a
        ''' timeout.
        ''' </summary>
        Private m_EndTime As Date
        ''' <summary>
        ''' Length of the whole wait in FILETIME ticks (100 ns), used as the progress bar maximum.
        ''' </summary>
        Private m_DelayTime As Double
        ''' <summary>
        ''' Ticks already elapsed in the wait, recomputed on each status poll.
        ''' </summary>
        Private m_RemainingPeriod As Double
        ''' <summary>
        ''' True while status polling runs; it blocks use of the calibration bytes and keeps the
        ''' connection open.
        ''' </summary>
        Private m_DelayedResponse As Boolean = False

        ''' <summary>
        ''' Set when state 1 starts the method and cleared by ResetMethod or a timeout; completed
        ''' calibration bytes are used only while it is True.
        ''' </summary>
        Private m_method_active As Boolean
        Private m_SelectionActive As Boolean = False
        ''' <summary>
        ''' Set when the progress bar's cancel button raises StateChanged; it stops status polling
        ''' and blocks use of the read group result.
        ''' </summary>
        Private m_Cancel As Boolean

        ''' <summary>
        ''' Lets OpenCommunication open the connection only once until CloseCommunication clears the
        ''' flag.
        ''' </summary>
        Private m_CommunicationConnected As Boolean = False
        Private m_PreviousState As Int32
        ''' <summary>
        ''' Item of the pending single read. A read event whose item matches it is the Obj1 result;
        ''' any other item is treated as part of the polling group.
        ''' </summary>
        Private m_ReadCommand As String = Nothing
        ''' <summary>
        ''' Item of the pending write. Nothing means no write is pending, which the close checks and
        ''' the write handler depend on.
        ''' </summary>
        Private m_WriteCommand As String = Nothing
        ''' <summary>
        ''' Four bytes collected from the read group and combined by BitConverter.ToSingle, in the
        ''' machine's byte order, into the calibration value.
        ''' </summary>
        Private m_KalRückgabeWert(3) As Byte

        '------------------------------
        ' table of control words
        '------------------------------
        Private m_InitialCtrlTables(1)() As CtrlTable
        ''' <summary>
        ''' One slot per table holding the row currently being executed. A slot is set to Nothing
        ''' once its row is done; both slots Nothing means the flow has nothing left to run.
        ''' </summary>
        Private m_ActiveCtrlTables(1) As CtrlTable
        ''' <summary>
        ''' Index 0 is the high part of the current code (masked with &amp;HFFF0) and chooses the
        ''' read action; index 1 is the low nibble and is passed to AccomplishCtrl_2.
        ''' </summary>
        Private m_CurrCtrlWord() As Integer = New Integer() {0, 0}
        ''' <summary>
        ''' Row being executed; the read handlers take its Obj2 and FuncArgIndex from here.
        ''' </summary>
        Private m_CurrCtrlLine As CtrlTable = Nothing
        ''' <summary>
        ''' Table in use: 0 for the first table, 1 after the flow moves on to the second.
        ''' </summary>
        Private m_TableNo As Integer = 0
        ''' <summary>
        ''' Slot found by AccomplishCtrl_1; AccomplishCtrl_2 clears this slot when a row is
        ''' finished.
        ''' </summary>
        Private m_ActiveTable As Integer
        ''' <summary>
        ''' True when AccomplishCtrl_1 jumped straight to the second table. Code 7 then runs the
        ''' next pending slot instead of advancing the table again.
        ''' </summary>
        Private m_QuickSuccession As Boolean = False

#End Region

#Region " Constructor "
        ''' <summary>
        ''' Parameterless constructor used by the designer; it builds no tables and no runtime
        ''' controls.
        ''' </summary>
        Public Sub New()
            MyBase.New()

            'Dieser Aufruf ist für den Windows Form-Designer erforderlich.
            InitializeComponent()

            'Fügen Sie die Initialisierungsanweisungen nach dem InitializeComponent()-Aufruf ein.

        End Sub

        ''' <summary>
        ''' Runtime constructor. It uses function arguments 0 to 4 as translator key, edited
        ''' parameter, edit value, editor type and conversion, and reads every argument value that
        ''' starts with "H" as a table row.
        ''' </summary>
        Public Sub New(ByVal a_args() As IKS.DTM.PrivateFunctions.IFunctionArgument, ByVal a_env As IKS.DTM.PrivateFunctions.IAppEnvironment)
            MyBase.New(a_args, a_env)

            'Dieser Aufruf ist für den Windows Form-Designer erforderlich.
            InitializeComponent()

            'Fügen Sie die Initialisierungsanweisungen nach dem InitializeComponent()-Aufruf ein.

            ' add the DTM data model to the translator
            Me.Translator.AddDictionaryFile(CLibTypes.DATA_MODEL_DICTIONARY_FILE_NAME)
            Me.Translator.AddDictionaryFile(CLibTypes.GDC_LIB_DICTIONARY_FILE_NAME)
            ' Translation runs only after both dictionaries are added, so entries from either file
            ' resolve.
            Me.Translator.RunTranslation(Me.AppEnvironment.Language)

            '------------------------------
            ' read initial control words
            ' from function arguments
            '------------------------------
            Dim CtrlTableRow As Integer = 0
            Dim CtrlTableType As Integer = 0
            For Each argument As IKS.DTM.PrivateFunctions.IFunctionArgument In Me.FunctionArguments
                If String.Compare(argument.Value, "CTRL_TABLE_02") = 0 Then
                    CtrlTableType = 1
                    CtrlTableRow = 0
                    ' A second table lengthens the wizard to 5 steps, which AccomplishCtrl_2
                    ' compares against State when choosing its prompt.
                    CJaldetoProgressBar1.Steps = 5
                End If
                ' Empty values are skipped first because Substring(0, 1) would throw on an empty
                ' string.
                If (Not String.Compare(argument.Value, "") = 0) Then
                    ' Only accept H- CtrlTable entries
                    '--------------------------------
                    If (String.Compare(argument.Value.Substring(0, 1), "H") = 0) Then
                        ' A row has seven semicolon-separated fields: code, label key, Obj1, Obj2,
                        ' Obj68_1, Obj68_2, function-argument index. A row with fewer fields
                        ' throws IndexOutOfRangeException below.
                        Dim parameter() As String = argument.Value.Split(";"c)
                        ' The inner array starts as Nothing, and ReDim Preserve creates or grows
                        ' it by one element for each accepted row, keeping the earlier rows.
                        ReDim Preserve m_InitialCtrlTables(CtrlTableType)(CtrlTableRow)
                        m_InitialCtrlTables(CtrlTableType)(CtrlTableRow) = New CtrlTable
                        m_InitialCtrlTables(CtrlTableType)(CtrlTableRow).Ctrl = parameter(0)
                        m_InitialCtrlTables(CtrlTableType)(CtrlTableRow).Label = parameter(1)
                        m_InitialCtrlTables(CtrlTableType)(CtrlTableRow).Obj1 = parameter(2)
                        m_InitialCtrlTables(CtrlTableType)(CtrlTableRow).Obj2 = parameter(3)
                        m_InitialCtrlTables(CtrlTableType)(CtrlTableRow).Obj68_1 = parameter(4)
                        m_InitialCtrlTables(CtrlTableType)(CtrlTableRow).Obj68_2 = parameter(5)
                        m_InitialCtrlTables(CtrlTableType)(CtrlTableRow).FuncArgIndex = parameter(6)
                        ' Stays -1 until Init_Ctrl_Screen lists the row in the combo.
                        m_InitialCtrlTables(CtrlTableType)(CtrlTableRow).SelectionIndex = -1
                        CtrlTableRow += 1
                    End If
                End If
            Next

            m_SelectionCtrl = New GUI.Controls.CSelectionControl
            m_ProgressCtrl = New ProgressBar
            m_Editor = New JALDETO.GUI.Controls.CParameterControl
            m_Message = New JALDETO.GUI.Controls.CJaldetoLabel

            ' An argument 4 with an empty ID supplies a fixed conversion factor as its double
            ' value. Otherwise conversion goes to a library method that receives arguments 4 and
            ' 2.
            If String.Compare(a_args(4).ID, "") = 0 Then
                m_Editor.Conversion = Me.FunctionArguments(4).DoubleValue
            Else
                Dim arguments(1) As IKS.DTM.PrivateFunctions.IFunctionArgument
                arguments(0) = a_args(4)
                arguments(1) = a_args(2)
                m_Editor.SetConversionMethodInfo("GDCLib.dll", "TemperatureConversion", arguments)
            End If

            m_Editor.AppEnv = Me.AppEnvironment
            m_Editor.FuncArg = Me.FunctionArguments(1)
            m_Editor.Edit = Me.FunctionArguments(2).Value
            ' Any other value of argument 3 leaves the editor type at its default.
            Select Case Me.FunctionArguments(3).Value
                Case "VALUE"
                    m_Editor.ControlType = JALDETO.GUI.Controls.CParameterControl.e_ParamType.PARAM_VALUE
                Case "COMBOBOX"
                    m_Editor.ControlType = JALDETO.GUI.Controls.CParameterControl.e_ParamType.PARAM_COMBOBOX
                Case "STRING"
                    m_Editor.ControlType = JALDETO.GUI.Controls.CParameterControl.e_ParamType.PARAM_STRING
            End Select
            m_Editor.Location = New Drawing.Point(CTRL_LEFT, 75)
            m_Editor.Visible = True
            m_Editor.Visible = False

            ' Registering the editor lets the translator relabel it on each RunTranslation.
            Me.ParamPanel.Controls.Add(m_Editor)
            Me.Translator.RegisterCtrl(m_Editor)

            m_SelectionCtrl.Width = m_Editor.Width
            ' CInt rounds Width/100 before multiplying by the splitter position. Example: width
            ' 400, splitter 40 gives 4*40+36 = 196; width 450 gives CInt(4.5) = 4 (banker's
            ' rounding), so the result is also 196.
            m_SelectionCtrl.Caption.Width = CInt(m_Editor.Width / 100) * m_Editor.Splitter1Pos + STATUS_ICON_WIDTH
            ' Example: 400 - 196 - 72 = 132 pixels for the combo box.
            m_SelectionCtrl.ComboBox.Width = m_SelectionCtrl.Width - m_SelectionCtrl.Caption.Width - UNIT_WIDTH
            m_SelectionCtrl.Location = New Drawing.Point(CTRL_LEFT, 50)
            Dim lselect As New System.Collections.ArrayList
            ' An empty list keeps the combo box without items until Init_Ctrl_Screen fills it.
            m_SelectionCtrl.ComboBox.DataSource = lselect
            m_SelectionCtrl.Visible = False
            Me.ParamPanel.Controls.Add(m_SelectionCtrl)

            ' The progress bar and message take the combined caption and combo width, so they end
            ' where the combo box ends.
            m_ProgressCtrl.Width = m_SelectionCtrl.ComboBox.Width + m_SelectionCtrl.Caption.Width
            m_ProgressCtrl.Location = New Drawing.Point(CTRL_LEFT, 100)
            m_ProgressCtrl.Visible = False
            Me.ParamPanel.Controls.Add(m_ProgressCtrl)

            Me.ParamPanel.Controls.Add(m_Message)
            m_Message.Size = New Drawing.Size(m_SelectionCtrl.ComboBox.Width + m_SelectionCtrl.Caption.Width, 50)
            m_Message.Location = New Drawing.Point(CTRL_LEFT, 150)
            ' The label's first child control is cast to a Label; the cast throws if that child is
            ' of another type.
            CType(m_Message.Controls(0), System.Windows.Forms.Label).BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
            'set textalign to top left!!!
            CType(m_Message.Controls(0), System.Windows.Forms.Label).TextAlign = System.Drawing.ContentAlignment.TopLeft
            CType(m_Message.Controls(0), System.Windows.Forms.Label).Font = New Font("Microsoft Sans Serif", 8.25!, FontStyle.Regular)
            ' Starting prompt; ResetMethod writes the same key when the flow returns to state 0.
            WriteMessage(m_Message, "MSG_NextToStart", FontStyle.Regular, System.Drawing.Color.Black)
            m_Message.Visible = True

            '------------------------------
            ' Initialize Screen
            '------------------------------
            If m_InitialCtrlTables(0).Length <= 1 Then
            End If
            ' TranslatorKey is set before the final RunTranslation so the dialog's own text is
            ' translated in that same pass.
            TranslatorKey = Me.FunctionArguments(0).Value
            Me.Translator.RegisterCtrl(m_Message)
            Me.Translator.RunTranslation(Me.AppEnvironment.Language)
            ' m_ComponentsInitialized is still False here, so the override skips refilling the
            ' combo and only the base SetLanguage runs.
            SetLanguage(a_env.Language)
            m_ComponentsInitialized = True
            ' Called only after the initialized flag is set; it disables the whole dialog when
            ' there is no communication.
            SetGUIAccess()

        End Sub

#End Region

        ''' <summary>
        ''' One parsed table row. All fields are kept as the raw strings from the argument, plus the
        ''' combo position assigned at runtime.
        ''' </summary>
        Private Class CtrlTable
            Private m_Ctrl As String
            Private m_Label As String
            Private m_Obj1 As String
            Private m_Obj2 As String
            Private m_Obj68_1 As String
            Private m_Obj68_2 As String
            Private m_FuncArgIndex As String
            ''' <summary>
            ''' Position of the row in the combo box; -1 for rows that were never listed.
            ''' </summary>
            Private m_SelectionIndex As Int32

            Friend Property Ctrl() As String
                Get
                    Return m_Ctrl
                End Get
                Set(ByVal Value As String)
                    m_Ctrl = Value
                End Set
            End Property

            Friend Property Label() As String
                Get
                    Return m_Label
                End Get
                Set(ByVal Value As String)
                    m_Label = Value
                End Set
            End Property

            Friend Property Obj1() As String
                Get
                    Return m_Obj1
                End Get
                Set(ByVal Value As String)
                    m_Obj1 = Value
                End Set
            End Property

            Friend Property Obj2() As String
                Get
                    Return m_Obj2
                End Get
                Set(ByVal Value As String)
                    m_Obj2 = Value
                End Set
            End Property

            Friend Property FuncArgIndex() As String
                Get
                    Return m_FuncArgIndex
                End Get
                Set(ByVal Value As String)
                    m_FuncArgIndex = Value
                End Set
            End Property

            Friend Property Obj68_1() As String
                Get
                    Return m_Obj68_1
                End Get
                Set(ByVal Value As String)
                    m_Obj68_1 = Value
                End Set
            End Property

            Friend Property Obj68_2() As String
                Get
                    Return m_Obj68_2
                End Get
                Set(ByVal Value As String)
                    m_Obj68_2 = Value
                End Set
            End Property

            Friend Property SelectionIndex() As Int32
                Get
                    Return m_SelectionIndex
                End Get
                Set(ByVal Value As Int32)
                    m_SelectionIndex = Value
                End Set
            End Property

        End Class

#Region "Overrides"

        ''' <summary>
        ''' Maps wizard states to flow steps: 0 resets, 1 starts table 0, 2 and 4 run the chosen
        ''' row, and 3 and 5 either switch to table 1 or commit the editor value. A press of the
        ''' cancel button closes the link and sets m_Cancel before the new state is handled.
        ''' </summary>
        Protected Overrides Sub StateChanged(ByVal sender As CJaldetoButton, ByVal NewState As Int32)
            If Not m_ComponentsInitialized Then
                Exit Sub
            End If

            If (sender Is CJaldetoProgressBar1.CancelButton) Then
                m_Cancel = True
                CloseCommunication()
            End If

            Select Case NewState
                Case 0
                    ResetMethod()

                ' Starts the method for the current table. If Init_Ctrl_Screen shows no selection
                ' because at most one row is listed, row 0 runs at once; otherwise the flow waits
                ' for the user to choose a row and press Next.
                Case 1
                    m_method_active = True
                    m_Cancel = False

                    CJaldetoProgressBar1.BackButton.enabled = False

                    ' table selection for dependend start dialogs
                    Init_Ctrl_Screen(m_InitialCtrlTables(m_TableNo))

                    If Not m_SelectionActive Then
                        m_ActiveCtrlTables(m_TableNo) = m_InitialCtrlTables(m_TableNo)(0)
                        If Not AccomplishCtrl_1(m_ActiveCtrlTables) Then
                            Exit Sub
                        End If
                    End If

                ' Runs the row chosen in the combo box. Example: with offset 1, combo index 0 runs
                ' row 1.
                Case 2
                    CJaldetoProgressBar1.BackButton.enabled = False
                    CJaldetoProgressBar1.NextButton.enabled = False
                    m_SelectionCtrl.Enabled = False
                    m_ActiveCtrlTables(m_TableNo) = m_InitialCtrlTables(m_TableNo)(m_SelectionCtrl.ComboBox.SelectedIndex + m_SelectorOffset)
                    If Not AccomplishCtrl_1(m_ActiveCtrlTables) Then
                        Exit Sub
                    End If

                ' If a second table exists, it switches to it: with several rows it shows their
                ' selection, and with a single row it advances the progress one extra state and
                ' runs row 0. Without a second table it commits the editor value.
                Case 3
                    ' check for direct continuation to other start dialog
                    CJaldetoProgressBar1.BackButton.enabled = False
                    CJaldetoProgressBar1.NextButton.enabled = True
                    If Not m_InitialCtrlTables(m_TableNo + 1) Is Nothing Then

                        m_TableNo += 1
                        If m_InitialCtrlTables(m_TableNo).Length > 1 Then
                            ' table selection for dependend start dialogs
                            Init_Ctrl_Screen(m_InitialCtrlTables(m_TableNo))
                        Else
                            CJaldetoProgressBar1.State += 1
                            m_ActiveCtrlTables(m_TableNo) = m_InitialCtrlTables(m_TableNo)(0)
                            If Not AccomplishCtrl_1(m_ActiveCtrlTables) Then
                                Exit Sub
                            End If
                        End If

                    Else
                        Dim data_state As JALDETO.GUI.Controls.CParameterControl.e_DataState
                        data_state = m_Editor.DataState
                        ' Any data state other than INVALID is committed: the value goes into
                        ' argument 1, the update event is raised, and an asynchronous write is
                        ' started for the argument's communication item.
                        If (data_state <> JALDETO.GUI.Controls.CParameterControl.e_DataState.INVALID) Then
                            m_Editor.Enabled = False
                            WriteMessage(m_Message, "MSG_QuitMethod", FontStyle.Regular, System.Drawing.Color.Black)
                            Me.FunctionArguments(1).Value = m_Editor.Value
                            Me.RaiseUpdateDataEvent()
                            m_WriteCommand = Me.FunctionArguments(1).CommunicationItem

                            ' --- open the communication ---
                            If CommunicationAvailable() Then
                                OpenCommunication()
                                Me.ICommunication.writeAsync(m_WriteCommand, Me.FunctionArguments(1).Value)
                            End If
                            ' Cancel is disabled once a commit has started, so the write cannot be
                            ' aborted through StateChanged.
                            CJaldetoProgressBar1.CancelButton.enabled = False
                        Else
                            ' An invalid value keeps Next disabled, so the wizard cannot move past
                            ' this state until the state changes again.
                            WriteMessage(m_Message, "MSG_InvalidValue", FontStyle.Bold, System.Drawing.Color.Red)
                            CJaldetoProgressBar1.NextButton.enabled = False
                        End If
                        m_Message.SetLanguage(Me.Translator)
                    End If

                ' Same as state 2, but for the table chosen after state 3 switched tables.
                Case 4
                    CJaldetoProgressBar1.BackButton.enabled = False
                    CJaldetoProgressBar1.NextButton.enabled = False
                    m_SelectionCtrl.Enabled = False
                    m_ActiveCtrlTables(m_TableNo) = m_InitialCtrlTables(m_TableNo)(m_SelectionCtrl.ComboBox.SelectedIndex + m_SelectorOffset)
                    If Not AccomplishCtrl_1(m_ActiveCtrlTables) Then
                        Exit Sub
                    End If

                ' Final commit step; it validates and writes the editor value the same way as the
                ' last branch of state 3.
                Case 5
                    CJaldetoProgressBar1.BackButton.enabled = False
                    CJaldetoProgressBar1.NextButton.enabled = True
                    Dim data_state As JALDETO.GUI.Controls.CParameterControl.e_DataState
                    data_state = m_Editor.DataState
                    If (data_state <> JALDETO.GUI.Controls.CParameterControl.e_DataState.INVALID) Then
                        m_Editor.Enabled = False
                        WriteMessage(m_Message, "MSG_QuitMethod", FontStyle.Regular, System.Drawing.Color.Black)
                        Me.FunctionArguments(1).Value = m_Editor.Value
                        Me.RaiseUpdateDataEvent()
                        m_WriteCommand = Me.FunctionArguments(1).CommunicationItem

                        ' --- open the communication ---
                        If CommunicationAvailable() Then
                            OpenCommunication()
                            Me.ICommunication.writeAsync(m_WriteCommand, Me.FunctionArguments(1).Value)
                        End If
                        CJaldetoProgressBar1.CancelButton.enabled = False
                    Else
                        WriteMessage(m_Message, "MSG_InvalidValue", FontStyle.Bold, System.Drawing.Color.Red)
                        CJaldetoProgressBar1.NextButton.enabled = False
                    End If
                    m_Message.SetLanguage(Me.Translator)
            End Select

            m_PreviousState = NewState

        End Sub

        ''' <summary>
        ''' Hands the current editor text back to parameter 1 when the host pulls data from this
        ''' control.
        ''' </summary>
        Public Overrides Sub UpdateDataFromExternalControl(ByVal a_parameters() As IKS.DTM.PrivateFunctions.IFunctionArgument, _
                                                           ByVal a_env As IKS.DTM.PrivateFunctions.IAppEnvironment)
            a_parameters(1).Value = m_Editor.Value
        End Sub

        ''' <summary>
        ''' Re-translates the caption from row 0's label and refills the combo box with the
        ''' translated labels of rows 1 to the end, then restores the previous selection. Any
        ''' exception is shown to the user, and the base SetLanguage runs in every case.
        ''' </summary>
        Public Overrides Sub SetLanguage(ByVal a_strLanguage As String)
            Try
                If m_ComponentsInitialized Then
                    m_SelectionCtrl.Caption.Text = Me.Translator.GetEntry(m_InitialCtrlTables(m_TableNo)(0).Label)
                    Dim larrList As New System.Collections.ArrayList
                    Dim lindex As Integer = m_SelectionCtrl.ComboBox.SelectedIndex
                    For lrowindex As Int32 = 1 To UBound(m_InitialCtrlTables(m_TableNo))
                        larrList.Add(Me.Translator.GetEntry(m_InitialCtrlTables(m_TableNo)(lrowindex).Label))
                    Next
                    m_SelectionCtrl.ComboBox.DataSource = larrList
                    m_SelectionCtrl.ComboBox.SelectedIndex = lindex
                End If
            Catch ex As Exception
                CMethods.ShowException(ex, Me.AppEnvironment)
            Finally
                MyBase.SetLanguage(a_strLanguage)
            End Try
        End Sub
#End Region

#Region "private"

        ''' <summary>
        ''' Returns False after showing an error and resetting the method when there is no
        ''' communication interface. Callers stop their step on False.
        ''' </summary>
        Private Function CommunicationAvailable() As Boolean
            If Me.ICommunication Is Nothing Then
                Me.AppEnvironment.ShowMessage(Me.Translator.GetEntry("MsgConnectionNotEstablished"), Me.Translator.GetEntry("CaptionNoConnection"), Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error, Windows.Forms.MessageBoxDefaultButton.Button1)
                ResetMethod()
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Sets font style and colour, then stores the key and translates it, so the shown text is
        ''' always the translator entry for the key.
        ''' </summary>
        Private Sub WriteMessage(ByVal Message As JALDETO.GUI.Controls.CJaldetoLabel, ByVal MessageText As String, ByVal FontStyle As FontStyle, ByVal Color As System.Drawing.Color)
            Message.Font = New Font(Message.Font, FontStyle)
            Message.ForeColor = Color
            Message.TranslatorKey = MessageText
            Message.SetLanguage(Me.Translator)
        End Sub

        ''' <summary>
        ''' Returns the dialog to state 0: it hides the selection, editor and progress bar, clears
        ''' the offset, table number and quick-succession flag, and closes the link.
        ''' </summary>
        Private Sub ResetMethod()
            m_method_active = False
            CJaldetoProgressBar1.State = 0
            m_SelectionCtrl.Visible = False
            m_SelectionCtrl.Enabled = True
            m_SelectionActive = False
            Dim lselect As New System.Collections.ArrayList
            m_SelectionCtrl.ComboBox.DataSource = lselect
            m_SelectorOffset = 0
            m_Editor.Visible = False
            m_Editor.Enabled = True
            m_ProgressCtrl.Visible = False
            m_TableNo = 0

            'Reset all entries in active ctrl-table to Nothing in case the method aborts before
            'the end of the ctrl-table
            For index As Integer = LBound(m_ActiveCtrlTables) To UBound(m_ActiveCtrlTables)
                m_ActiveCtrlTables(index) = Nothing
            Next

            m_QuickSuccession = False
            WriteMessage(m_Message, "MSG_NextToStart", FontStyle.Regular, System.Drawing.Color.Black)
            CloseCommunication()
        End Sub

        ''' <summary>
        ''' Opens with strict validation at most once until CloseCommunication resets the flag, so
        ''' repeated reads and writes share one connection.
        ''' </summary>
        Private Sub OpenCommunication()
            If Not m_CommunicationConnected Then
                Me.ICommunication.openConnection(IKS.DTM.PrivateFunctions.TValidateType.eStrict)
                m_CommunicationConnected = True
            End If
        End Sub

        ''' <summary>
        ''' Aborts pending asynchronous reads and writes before closing. It does nothing without an
        ''' interface, so ResetMethod can call it in every case.
        ''' </summary>
        Private Sub CloseCommunication()
            If Not Me.ICommunication Is Nothing Then
                Me.ICommunication.abortAllAsync()
                Me.ICommunication.closeConnection()
                m_CommunicationConnected = False
            End If
        End Sub

        ''' <summary>
        ''' Lists the rows of a table whose code is not zero and records each row's combo position.
        ''' The code is digit1*16 + digit2 from characters 1 and 2 of Ctrl, which must be decimal
        ''' digits because CType throws otherwise. Example: "H17…" gives 1*16+7 = 23 and is listed;
        ''' "H00…" gives 0, is skipped and raises the offset by 1.
        ''' </summary>
        Private Sub Init_Ctrl_Screen(ByVal CtlTblCmd As CtrlTable())
            Dim iCtrl As Int32
            Dim sCtrl As String
            Dim larrList As New Collections.ArrayList

            m_Editor.Visible = False
            ' Row 0's label is used as the caption even when row 0 is left out of the list.
            m_SelectionCtrl.Caption.Text = Me.Translator.GetEntry(CtlTblCmd(0).Label)

            m_SelectorOffset = 0
            For iRow As Integer = 0 To UBound(CtlTblCmd)
                sCtrl = CtlTblCmd(iRow).Ctrl
                iCtrl = CType(sCtrl.Substring(1, 1), Integer) * 16 + CType(sCtrl.Substring(2, 1), Integer)
                If Not iCtrl = 0 Then
                    larrList.Add(Me.Translator.GetEntry(CtlTblCmd(iRow).Label))
                    CtlTblCmd(iRow).SelectionIndex = larrList.Count - 1
                Else
                    m_SelectorOffset += 1
                End If
            Next
            m_SelectionCtrl.ComboBox.DataSource = larrList
            m_SelectionCtrl.ComboBox.SelectedIndex = 0
            ' The selection appears only with two or more listed rows; m_SelectionActive tells
            ' state 1 whether to wait for the user.
            If larrList.Count > 1 Then
                WriteMessage(m_Message, "MSG_SelectAndStartCalibration", FontStyle.Regular, System.Drawing.Color.Black)
                m_SelectionCtrl.Enabled = True
                m_SelectionCtrl.Visible = True
                m_SelectionActive = True
            Else
                m_SelectionActive = False
            End If


        End Sub

        ''' <summary>
        ''' Finds the first non-empty slot, makes its row the current row and splits the code into
        ''' m_CurrCtrlWord. It returns False when no slot is pending (Exit Function leaves the
        ''' default value) or when communication is missing; otherwise it returns True. Example:
        ''' "H17…" gives 23, so the high part is &amp;H10 (read Obj1) and the low part is 7.
        ''' </summary>
        Private Function AccomplishCtrl_1(ByRef ActiveCtrlTables() As CtrlTable) As Boolean
            Dim PendingCtrls As Boolean = False
            Dim TableEntry As Int32

            '------------------------------
            '         Check for Pending Ctrl
            '------------------------------
            For TableNo As Int32 = 0 To (ActiveCtrlTables.Length - 1)
                If Not ActiveCtrlTables(TableNo) Is Nothing Then
                    PendingCtrls = True
                    m_ActiveTable = TableNo
                    m_CurrCtrlLine = ActiveCtrlTables(m_ActiveTable)
                    m_CurrCtrlWord(0) = (CType(m_CurrCtrlLine.Ctrl.Substring(1, 1), Integer) * 16 + _
                                         CType(m_CurrCtrlLine.Ctrl.Substring(2, 1), Integer)) And &HFFF0
                    m_CurrCtrlWord(1) = (CType(m_CurrCtrlLine.Ctrl.Substring(1, 1), Integer) * 16 + _
                                         CType(m_CurrCtrlLine.Ctrl.Substring(2, 1), Integer)) And &HF
                    Exit For
                End If
            Next

            If PendingCtrls = False Then
                Exit Function                       '<--- abort, ctrl table empty
            Else
                Trace.WriteLine(m_CurrCtrlWord(0))
                Select Case m_CurrCtrlWord(0)
                    ' Skips the read when the flow is still on table 0, a second table exists,
                    ' table 0 has a single row and slot 0 is pending. A low part other than 0, 1
                    ' or 8 then jumps straight to table 1, advances the progress by 2 and sets
                    ' quick succession. Every other case starts an asynchronous read of Obj1, and
                    ' the read handler continues the flow.
                    Case &H10, &H30    'Ctrl &Hxx1x / &Hxx3x read the objectentry 1 exec ctrl_2
                        If m_TableNo = 0 And Not m_InitialCtrlTables(1) Is Nothing _
                           And m_InitialCtrlTables(0).Length <= 1 And Not ActiveCtrlTables(0) Is Nothing Then
                            ' Same low nibble as m_CurrCtrlWord(1), taken from slot 0.
                            TableEntry = (CType(ActiveCtrlTables(0).Ctrl.Substring(1, 1), Integer) * 16 + _
                                                     CType(ActiveCtrlTables(0).Ctrl.Substring(2, 1), Integer)) And &HF

                            'if the calibration is not table driven, go direct to the next calibration
                            If Not (TableEntry = 0 Or TableEntry = 1 Or TableEntry = 8) Then
                                m_TableNo += 1
                                CJaldetoProgressBar1.State += 2
                                Init_Ctrl_Screen(m_InitialCtrlTables(m_TableNo))
                                m_QuickSuccession = True
                            Else
                                m_QuickSuccession = False
                            End If

                        Else
                            WriteMessage(m_Message, "MSG_WaitFunctionExecution", FontStyle.Regular, System.Drawing.Color.Black)
                            m_ReadCommand = m_CurrCtrlLine.Obj1
                            If Not CommunicationAvailable() Then
                                Return False
                            End If

                            OpenCommunication()
                            Me.ICommunication.readAsync(m_ReadCommand)
                        End If


                    ' These high parts only show a message box; the row stays in its slot and the
                    ' function returns True.
                    Case &H20    'Ctrl=2XXX read obj1, display editor continuously
                        Me.AppEnvironment.ShowMessage("read object 1 and load editor continuously", "Not implemented!", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)

                    Case &H40    'Ctrl Hxx4x read an write display editor continuously
                        Me.AppEnvironment.ShowMessage("read object 1 and copy to object 2 continuously", "Not implemented!", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)

                    Case &H50    'Ctrl Hxx5x actual edit-object to object direkt
                        Me.AppEnvironment.ShowMessage("actual edit object to object 1", "Not implemented!", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)

                    Case &H60    'Ctrl Hxx6x write editor continuously direct to object 1
                        Me.AppEnvironment.ShowMessage("actual edit object to object 1 continuously", "Not implemented!", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)

                    Case &H110    'Ctrl H11xx send broadcast cold start request
                        Me.AppEnvironment.ShowMessage("send broadcast cold start request", "Not implemented!", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)

                    Case &H130    'Ctrl H13xx send broadcast warm start request
                        Me.AppEnvironment.ShowMessage("send broadcast warm start request", "Not implemented!", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)

                    Case &H150    'Ctrl H15xx send broadcast stop measurement
                        Me.AppEnvironment.ShowMessage("send broadcast stop measurement", "Not implemented!", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)

                    Case &H160    'Ctrl H16xx send broadcast start measurement
                        Me.AppEnvironment.ShowMessage("send broadcast start measurement", "Not implemented!", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)

                    Case &H170    'Ctrl H17xx send broadcast reset errors
                        Me.AppEnvironment.ShowMessage("send broadcast reset errors", "Not implemented!", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)

                    ' Any other high part, such as 0 from a code whose first digit is 0, goes
                    ' straight to the low-part action without a read. Example: "H02…" gives 2, so
                    ' the value is stored and the method exits.
                    Case Else
                        AccomplishCtrl_2(m_CurrCtrlWord(1))

                End Select

            End If
            Return True
        End Function

        ''' <summary>
        ''' Runs the action for a code's low part and then re-enables Next. It returns False only
        ''' when a needed write finds no communication; that path skips the Next and close steps.
        ''' </summary>
        Private Function AccomplishCtrl_2(ByVal Ctrl As Int32) As Boolean
            Select Case Ctrl
                ' On table 0 it shows the editor without clearing the slot. On table 1 it commits
                ' the editor value like code 2 but keeps both slots.
                Case &H0 'Ctrl_2  = x0_x continue with normal flow
                    Trace.WriteLine("continue normal flow")
                    If m_TableNo = 0 Then
                        m_Editor.Visible = True
                        m_Editor.Enabled = True

                        ' With Steps 5, State 4 is the last step before completion, so the prompt
                        ' asks the user to adopt the value instead of pressing Next.
                        If CJaldetoProgressBar1.State = CJaldetoProgressBar1.Steps - 1 Then
                            WriteMessage(m_Message, "MSG_AdoptValue", FontStyle.Regular, System.Drawing.Color.Black)
                        Else
                            WriteMessage(m_Message, "MSG_NextToContinue", FontStyle.Regular, System.Drawing.Color.Black)
                        End If

                    Else
                        Me.FunctionArguments(1).Value = m_Editor.Value
                        Me.RaiseUpdateDataEvent()
                        m_WriteCommand = Me.FunctionArguments(1).CommunicationItem

                        If Not CommunicationAvailable() Then
                            Return False
                        End If

                        OpenCommunication()
                        Me.ICommunication.writeAsync(m_WriteCommand, Me.FunctionArguments(1).Value)

                        ' Setting State to Steps marks the flow finished; the write handler then
                        ' does not call this method again when the write completes.
                        CJaldetoProgressBar1.State = CJaldetoProgressBar1.Steps
                        m_Editor.Enabled = False
                        WriteMessage(m_Message, "MSG_QuitMethod", FontStyle.Regular, System.Drawing.Color.Black)
                        CJaldetoProgressBar1.BackButton.enabled = False
                        CJaldetoProgressBar1.CancelButton.enabled = False
                    End If

                ' Shows the editor and clears the current slot, so the row counts as done while
                ' the user edits.
                Case &H1 'Ctrl_2  = x1_x start-up parameter editor
                    Trace.WriteLine("start editor")
                    m_Editor.Visible = True
                    m_Editor.Enabled = True

                    m_ActiveCtrlTables(m_ActiveTable) = Nothing

                    If CJaldetoProgressBar1.State = CJaldetoProgressBar1.Steps - 1 Then
                        WriteMessage(m_Message, "MSG_AdoptValue", FontStyle.Regular, System.Drawing.Color.Black)
                    Else
                        WriteMessage(m_Message, "MSG_NextToContinue", FontStyle.Regular, System.Drawing.Color.Black)
                    End If

                ' Commits the editor value to argument 1, writes it to its communication item,
                ' finishes the progress and clears both slots.
                Case &H2 'Ctrl_2  = x2x store the editor data to object 1 and exit
                    Trace.WriteLine("store data and exit")
                    Me.FunctionArguments(1).Value = m_Editor.Value
                    Me.RaiseUpdateDataEvent()
                    m_WriteCommand = Me.FunctionArguments(1).CommunicationItem

                    If Not CommunicationAvailable() Then
                        Return False
                    End If

                    OpenCommunication()
                    Me.ICommunication.writeAsync(m_WriteCommand, Me.FunctionArguments(1).Value)

                    CJaldetoProgressBar1.State = CJaldetoProgressBar1.Steps
                    m_Editor.Enabled = False
                    WriteMessage(m_Message, "MSG_QuitMethod", FontStyle.Regular, System.Drawing.Color.Black)
                    CJaldetoProgressBar1.BackButton.enabled = False
                    CJaldetoProgressBar1.CancelButton.enabled = False

                    'Reset Ctrl-stuff
                    For index As Integer = 0 To (m_ActiveCtrlTables.Length - 1)
                        m_ActiveCtrlTables(index) = Nothing
                    Next

                Case &H3 'Ctrl_2  = x3x exit
                    ResetMethod()

                ' These low parts only show a message box and change no flow state.
                Case &H4 'Ctrl_2  = x4x wait for key then store Editor data to object 1 and exit
                    Me.AppEnvironment.ShowMessage("wait for key then store data and exit", "Not implemented!", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)

                Case &H5 'Ctrl_2  = x5x wait for key then exit
                    Me.AppEnvironment.ShowMessage("wait for key then exit", "Not implemented!", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)

                Case &H6 'Ctrl_2  = x6x start dialog 1
                    Me.AppEnvironment.ShowMessage("start dialog 1", "Not implemented!", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)

                ' Clears the current slot. Without quick succession it advances the progress,
                ' moves to the next table and lists its rows. With quick succession the table
                ' switch has already happened, so AccomplishCtrl_1 runs whichever slot is still
                ' pending.
                Case &H7 'Ctrl_2  = x7x start dialog 2
                    Trace.WriteLine("start dialog 2")
                    m_ActiveCtrlTables(m_ActiveTable) = Nothing
                    If Not m_QuickSuccession Then
                        CJaldetoProgressBar1.State += 1
                        CJaldetoProgressBar1.BackButton.enabled = False

                        m_TableNo += 1
                        Init_Ctrl_Screen(m_InitialCtrlTables(m_TableNo))

                    Else
                        AccomplishCtrl_1(m_ActiveCtrlTables)
                    End If

                Case &H8 'Ctrl_2  = x8x start editor, store editor data to object after leaving editor
                    Me.AppEnvironment.ShowMessage("start editor and store data direct after leaving editor", "Not implemented!", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)

                Case &HA 'Ctrl_2  = xAx store data and leave menu
                    Me.AppEnvironment.ShowMessage("store data and leave menu", "Not implemented!", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)

                Case &HB 'Ctrl_2  = xBx leave menu without storing data
                    Me.AppEnvironment.ShowMessage("leave menu without storing data", "Not implemented!", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)

            End Select

            ' Reached by every case except the failed-write returns.
            CJaldetoProgressBar1.NextButton.enabled = True

            ' The link is closed here only when no row is pending in either table and no write
            ' waits for its completion event.
            If (m_ActiveCtrlTables(0) Is Nothing = True) And _
               (m_ActiveCtrlTables(1) Is Nothing = True) And _
                (m_WriteCommand = Nothing) Then
                CloseCommunication()
            End If

            Return True
        End Function

        ''' <summary>
        ''' Enables the dialog only while the environment has a communication object.
        ''' </summary>
        Private Sub SetGUIAccess()
            If AppEnvironment.Communication Is Nothing = True Then
                Me.Enabled = False
            Else
                Me.Enabled = True
            End If
        End Sub

        ''' <summary>
        ''' Re-checks access after each data update from the host, because the communication object
        ''' can change in between.
        ''' </summary>
        Private Sub CGDCCalibration_UpdateDataToExternalControlFinished() Handles MyBase.UpdateDataToExternalControlFinished
            SetGUIAccess()
        End Sub

        ''' <summary>
        ''' Delegates matching the three event handlers, so each handler can re-invoke itself on the
        ''' UI thread.
        ''' </summary>
        Private Delegate Sub ErrorAsyncEvent(ByVal a_args As IKS.DTM.PrivateFunctions.ICommunicationItemEventArgs)
        Private Delegate Sub ReadAsyncEvent(ByVal a_args As IKS.DTM.PrivateFunctions.IReadItemEventArgs)
        Private Delegate Sub WriteAsyncEvent(ByVal a_args As IKS.DTM.PrivateFunctions.ICommunicationItemEventArgs)


        'Calibration Write Events
        Protected Overrides Sub ICommunication_ErrorAsyncEvent(ByVal a_args As IKS.DTM.PrivateFunctions.ICommunicationItemEventArgs)
            ' force synchronization with the windows thread
            If Me.InvokeRequired Then
                ' Control.Invoke runs the handler again on the UI thread and blocks the caller
                ' until it returns; the nested call takes the Else branch.
                Dim d As New ErrorAsyncEvent(AddressOf ICommunication_ErrorAsyncEvent)
                Me.Invoke(d, New Object() {a_args})
            Else
                ' Closes the link before the message box, so pending reads and writes are aborted
                ' while the error is shown.
                CloseCommunication()
                Me.AppEnvironment.ShowMessage("Error reading/writing " & a_args.Item & vbCrLf & _
                                              "Response Code: " & a_args.ResponseCode(0).ToString & vbCrLf & _
                                              "Error Message: " & a_args.ResponseCodeText & vbCrLf & _
                                              "Error Class: " & a_args.ResponseCodeClass.ToString, _
                                              "Communication Error", Windows.Forms.MessageBoxButtons.OK, _
                                              Windows.Forms.MessageBoxIcon.Error, Windows.Forms.MessageBoxDefaultButton.Button1)
            End If

        End Sub

        ''' <summary>
        ''' Handles two kinds of reads: the single Obj1 read, whose item equals m_ReadCommand, and
        ''' the polling group started after a delayed-response answer.
        ''' </summary>
        Protected Overrides Sub ICommunication_ReadAsyncEvent(ByVal a_args As IKS.DTM.PrivateFunctions.IReadItemEventArgs)

            ' The first item is the status byte, the next four fill m_KalRückgabeWert in index
            ' order, and the last item is read but not used.
            Dim ReadGroup() As String = {"_STATE_BYTE", "1116_12_0", "1116_12_1", "1116_12_2", "1116_12_3", "1117_12"}

            ' These trace lines run before the thread check, so an event raised off the UI thread
            ' is traced twice.
            Trace.WriteLine(m_ReadCommand & " - Read Event")
            Trace.WriteLine(a_args.ResponseCodeText)
            ' force synchronization with the windows thread
            If Me.InvokeRequired Then
                Dim d As New ReadAsyncEvent(AddressOf ICommunication_ReadAsyncEvent)
                Me.Invoke(d, New Object() {a_args})
            Else
                If a_args.Item = m_ReadCommand Then
                    '------------------------------
                    '       Obj1-Reading
                    '------------------------------
                    Select Case a_args.ResponseCode(0)
                        ' Success. High part &H10 puts the value into the editor and continues at
                        ' once. High part &H30 writes the value to Obj2 and stores it in the
                        ' numbered argument; the write handler continues the flow when that write
                        ' completes.
                        Case &H0
                            Select Case m_CurrCtrlWord(0)
                                Case &H10
                                    m_Editor.Value = a_args.DoubleValue.ToString
                                    AccomplishCtrl_2(m_CurrCtrlWord(1))

                                Case &H20

                                Case &H30
                                    m_WriteCommand = m_CurrCtrlLine.Obj2
                                    Me.ICommunication.writeAsync(m_WriteCommand, a_args.DoubleValue.ToString)

                                    If IsNumeric(m_CurrCtrlLine.FuncArgIndex) Then
                                        Me.FunctionArguments(CType(m_CurrCtrlLine.FuncArgIndex, Int32)).Value = a_args.DoubleValue.ToString
                                    End If

                                Case &H40
                                Case &H50
                                Case &H60

                            End Select

                            ' Clearing the item means a later event for it no longer counts as the
                            ' Obj1 result.
                            m_ReadCommand = Nothing

                        Case &H5 'DRSLT_NO_INT_DATA

                        Case &H6 'DRSLT_NO_EXT_DATA

                        Case &H1 'DRSLT_STAT_NS_INT <= used for NOT-Multi-Drop basic ??? (or STAT_NS_EXT ???

                        ' The device will answer later, so it waits IntValue*100 + 3000 ms.
                        ' Example: IntValue 20 gives 5000 ms = 50,000,000 ticks as the progress
                        ' maximum. IntValue 3000 gives 3,030,000,000 ticks, which exceeds Int32,
                        ' so the maximum is capped at Integer.MaxValue.
                        Case &HD '13 - DRSLT_STAT_DNR_INT

                            m_DelayedResponse = True

                            m_ActualTime = Date.Now
                            m_EndTime = m_ActualTime.AddMilliseconds(a_args.IntValue * 100 + 3000)
                            m_DelayTime = m_EndTime.ToFileTime - m_ActualTime.ToFileTime

                            m_ProgressCtrl.Visible = True
                            m_ProgressCtrl.Maximum = If(m_DelayTime < Integer.MaxValue, _
                                                        CInt(m_DelayTime), _
                                                        Integer.MaxValue)
                            m_ProgressCtrl.Value = 0
                            OpenCommunication()
                            ' Starts the first poll; each status event that arrives before the
                            ' deadline starts the next poll.
                            Me.ICommunication.readAsyncGroup(ReadGroup)

                        ' Busy only shows a red message and blocks Next; no retry is started.
                        Case &H20 ' device busy
                            'Screen entry for device busy
                            WriteMessage(m_Message, "MSG_Busy", FontStyle.Bold, System.Drawing.Color.Red)
                            CJaldetoProgressBar1.NextButton.enabled = False

                        Case Else

                    End Select

                Else
                    '------------------------------
                    '   ReadGroup reading
                    '------------------------------
                    Select Case a_args.Item
                        ' Before the deadline and without cancel, it updates the progress and
                        ' polls again until bit &H40 of the status is set. After the deadline it
                        ' shows a timeout and deactivates the method.
                        Case "_STATE_BYTE"

                            If Date.Now < m_EndTime Then
                                If Not m_Cancel Then

                                    ' Elapsed ticks = total - remaining. Example: total 50,000,000
                                    ' with 20,000,000 left gives 30,000,000.
                                    m_RemainingPeriod = m_DelayTime - (m_EndTime.ToFileTime - Date.Now.ToFileTime)

                                    'Comparison of m_RemainingPeriod with ProgressBar.Maximum in order to check for the case that the remaining time period becomes lesser 
                                    'a small time period than the watch if (m_RemainingPeriod >>> ProgressBar.Maximum), but after some operations 
                                    'the remaining time period is less than the maximum time period
                                    m_ProgressCtrl.Value = If(m_RemainingPeriod < Integer.MaxValue AndAlso _
                                                              CInt(m_RemainingPeriod) <= m_ProgressCtrl.Maximum, _
                                                              CInt(m_RemainingPeriod), _
                                                              Integer.MaxValue)

                                    ' Example: a status of &H41 has bit &H40 set, so polling stops
                                    ' and clearing m_DelayedResponse lets the following byte items
                                    ' be used.
                                    If Not (a_args.IntValue And &H40) = &H40 Then
                                        Me.ICommunication.readAsyncGroup(ReadGroup)
                                    Else
                                        m_ProgressCtrl.Visible = False
                                        m_ProgressCtrl.Value = m_ProgressCtrl.Maximum
                                        m_DelayedResponse = False
                                    End If
                                End If
                            Else
                                If m_method_active Then
                                    WriteMessage(m_Message, "MSG_Timeout_CalibrationFailed", FontStyle.Bold, System.Drawing.Color.Red)
                                    m_DelayedResponse = False
                                    ' The calibration bytes still to come are not taken; the
                                    ' method is active again once started anew.
                                    m_method_active = False
                                End If

                            End If

                        ' Bytes are stored as they arrive; only the event for the last byte checks
                        ' whether the set is complete.
                        Case "1116_12_0"
                            m_KalRückgabeWert(0) = CType(a_args.IntValue, Byte)

                        Case "1116_12_1"
                            m_KalRückgabeWert(1) = CType(a_args.IntValue, Byte)

                        Case "1116_12_2"
                            m_KalRückgabeWert(2) = CType(a_args.IntValue, Byte)

                        Case "1116_12_3"
                            m_KalRückgabeWert(3) = CType(a_args.IntValue, Byte)

                            '------------------------------
                            '  ReadGroup complete
                            '------------------------------
                            If (Not m_Cancel And m_method_active) And Not m_DelayedResponse Then

                                Select Case m_CurrCtrlWord(0)
                                    Case &H10

                                        ' Reinterprets the four bytes as a Single and shows it in
                                        ' the editor.
                                        m_Editor.Value = CStr(BitConverter.ToSingle(m_KalRückgabeWert, 0))

                                    Case &H30
                                        ' The write goes to Obj2 of the row currently selected in
                                        ' the combo box (index plus offset), then the value is
                                        ' also stored in the numbered argument.
                                        m_WriteCommand = m_InitialCtrlTables(m_TableNo)(m_SelectionCtrl.ComboBox.SelectedIndex + m_SelectorOffset).Obj2
                                        Me.ICommunication.writeAsync(m_WriteCommand, CStr(BitConverter.ToSingle(m_KalRückgabeWert, 0)))

                                        If IsNumeric(m_CurrCtrlLine.FuncArgIndex) Then
                                            Me.FunctionArguments(CType(m_CurrCtrlLine.FuncArgIndex, Int32)).Value = CStr(BitConverter.ToSingle(m_KalRückgabeWert, 0))
                                        End If
                                End Select


                                ' Continues with the current row's low part, after the read value
                                ' has been placed in the editor or written out.
                                AccomplishCtrl_2(m_CurrCtrlWord(1))

                            End If

                        Case "1117_12"

                            '------------------------------
                            ' method aborted
                            '------------------------------

                    End Select
                End If

                '------------------------------
                ' done, close the communication
                '------------------------------

                If (m_ActiveCtrlTables(0) Is Nothing = True) And _
                   (m_ActiveCtrlTables(1) Is Nothing = True) And _
                    (m_DelayedResponse = False And m_WriteCommand = Nothing) Then
                    ' Checked after every read event on the UI thread; the link stays open while a
                    ' row, a delayed response or a write is pending.
                    CloseCommunication()
                End If

            End If

        End Sub

        ''' <summary>
        ''' A successful write of the current item clears m_WriteCommand and continues the current
        ''' row's low part, unless State is at Steps (finished) or 0 (reset). This is how a
        ''' read-and-copy row moves on after its Obj2 write.
        ''' </summary>
        Protected Overrides Sub ICommunication_WriteAsyncEvent(ByVal a_args As IKS.DTM.PrivateFunctions.ICommunicationItemEventArgs)

            Trace.WriteLine(m_WriteCommand & " - Write Event")
            Trace.WriteLine(a_args.ResponseCodeText)
            ' force synchronization with the windows thread
            If Me.InvokeRequired Then
                Dim d As New WriteAsyncEvent(AddressOf ICommunication_WriteAsyncEvent)
                Me.Invoke(d, New Object() {a_args})
            Else
                ' Events for other items skip the result handling and only reach the close check
                ' below.
                If a_args.Item = m_WriteCommand Then
                    Select Case a_args.ResponseCode(0)
                        Case 0
                            m_WriteCommand = Nothing
                            ' Not applies to the comparison before And. Example: with Steps 5,
                            ' State 2 continues the flow, while State 5 or State 0 does not.
                            If Not CJaldetoProgressBar1.State = CJaldetoProgressBar1.Steps And CJaldetoProgressBar1.State > 0 Then
                                AccomplishCtrl_2(m_CurrCtrlWord(1))

                            End If

                        Case 1

                        Case 5 'DRSLT_NO_INT_DATA

                        Case 6 'DRSLT_NO_EXT_DATA

                        ' A delayed write answer is only traced; unlike a read, it starts no
                        ' status polling.
                        Case 13 '13 - DRSLT_STAT_DNR_INT
                            Trace.WriteLine("Delayed response")
                        Case 32 ' device busy
                            'Screen entry for device busy
                            WriteMessage(m_Message, "MSG_Busy", FontStyle.Bold, System.Drawing.Color.Red)
                        Case Else
                    End Select
                End If

                ' This close check looks only at the table slots, not at m_WriteCommand.
                If (m_ActiveCtrlTables(0) Is Nothing = True) And _
                   (m_ActiveCtrlTables(1) Is Nothing = True) Then
                    CloseCommunication()
                End If
            End If


        End Sub

#End Region

    End Class

End Namespace
