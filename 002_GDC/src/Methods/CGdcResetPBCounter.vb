Imports MIDETRA.DTM.PrivateFunctions
Imports JALDETO.GUI

Namespace Methods
Public Class CGdcResetPBCounter
    Inherits JALDETO.GUI.CJaldetoAuxGUIMethod

#Region "Variables"
    Private m_StartReset As Boolean = False
#End Region

#Region " Constructors"
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub
    Sub New(ByVal a_args() As IFunctionArgument, ByVal a_env As IAppEnvironment)
        MyBase.New(a_args, a_env)

        InitializeComponent()
        a_args(0).IntValue = 1

        Me.Translator.AddDictionaryFile(CLibTypes.GDC_LIB_DICTIONARY_FILE_NAME)
        Me.Translator.RegisterCtrl(Me.CJaldetoButtonReset)
        Me.Translator.RegisterCtrl(Me.Lbl_CounterReset)

        Translator.RunTranslation(AppEnvironment.Language)
        SetLanguage(a_env.Language)

        SetGUIAccess()
    End Sub
#End Region


    Private Sub SetGUIAccess()
        ' Without a communication channel the whole panel is disabled.
        If AppEnvironment.Communication Is Nothing Then
            Me.Enabled = False
        Else
            Me.Enabled = True
        End If
    End Sub

    Public Overrides Function Close() As Boolean
        ' Closing the panel mid-reset aborts any write of 0 still pending.
        If Not ICommunication Is Nothing Then
            Trace.WriteLine("Close --> Reset PB Counter")
            ICommunication.abortAllAsync()
            ICommunication.closeConnection()
        End If
        Call MyBase.Close()
        Return True
    End Function

    Public Overrides Sub UpdateDataToExternalControl(ByVal a_parameters() As IFunctionArgument, ByVal a_env As IAppEnvironment)
        MyBase.UpdateDataToExternalControl(a_parameters, a_env)
    End Sub

    Private Sub CJaldetoButtonReset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CJaldetoButtonReset.Click
        If ICommunication Is Nothing Then
            AppEnvironment.ShowMessage(Translator.GetEntry("MsgConnectionNotEstablished"), Translator.GetEntry("CaptionNoConnection"), MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            Exit Sub
        End If

        If AppEnvironment.ShowMessage(Translator.GetEntry("MSG_AreYouSure_GDCLib"), Translator.GetEntry("CAP_Tot_Reset"), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Yes Then

            ICommunication.openConnection(TValidateType.vt_not_specified)
            ICommunication.writeAsync(FunctionArguments(0).CommunicationItem, 1)
            ' Set after the write is queued. A completion raised on another thread is marshalled
            ' with Invoke and waits until this click handler returns, so it still sees the flag.
            m_StartReset = True
        End If
    End Sub

    Private Sub CGdcResetPBCounter_UpdateDataToExternalControlFinished() Handles MyBase.UpdateDataToExternalControlFinished
        ' Channel availability can change after an external data update, so access is checked
        ' again.
        SetGUIAccess()
    End Sub

    Private Delegate Sub ErrorAsyncEvent(ByVal a_args As ICommunicationItemEventArgs)
    Protected Overrides Sub ICommunication_ErrorAsyncEvent(ByVal a_args As ICommunicationItemEventArgs)
        ' Marshal to the UI thread before showing the message box.
        If Me.InvokeRequired Then
            Dim d As New ErrorAsyncEvent(AddressOf ICommunication_ErrorAsyncEvent)
            Me.Invoke(d, New Object() {a_args})
        Else
            ' Pending writes are aborted before the connection is closed, so the rest of the
            ' 1-then-0 sequence is dropped after an error.
            If Not ICommunication Is Nothing Then
                ICommunication.abortAllAsync()
                ICommunication.closeConnection()
            End If

            AppEnvironment.ShowMessage("Error reading/writing " + a_args.Item + "" + Chr(13) + Chr(10) + "Response Code: " + a_args.ResponseCode(0).ToString() + "" + Chr(13) + Chr(10) + "Error Message: " + a_args.ResponseCodeText + "" + Chr(13) + Chr(10) + "Error Class: " + a_args.ResponseCodeClass.ToString(), "Communication Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
        End If
    End Sub

    Private Delegate Sub WriteAsyncEvent(ByVal a_args As ICommunicationItemEventArgs)
    Protected Overrides Sub ICommunication_WriteAsyncEvent(ByVal a_args As MIDETRA.DTM.PrivateFunctions.ICommunicationItemEventArgs)
        ' Completion events may arrive off the UI thread; Invoke re-enters this method on the UI
        ' thread so the flag and the connection are only touched there.
        If Me.InvokeRequired Then
            Dim d As New WriteAsyncEvent(AddressOf ICommunication_WriteAsyncEvent)
            Me.Invoke(d, New Object() {a_args})
        Else
            If Not ICommunication Is Nothing Then
                Select Case a_args.Item
                    Case FunctionArguments(0).CommunicationItem
                        Trace.WriteLine(FunctionArguments(0).CommunicationItem & " " & m_StartReset)
                        ' The first write completion (value 1) queues the write of 0 and clears
                        ' the flag. The next completion (value 0) closes the connection, so the
                        ' counter sees 1 then 0.
                        If m_StartReset = True Then
                            ICommunication.writeAsync(FunctionArguments(0).CommunicationItem, 0)
                            m_StartReset = False
                        Else
                            ICommunication.abortAllAsync()
                            ICommunication.closeConnection()
                        End If
                End Select
            End If
        End If
    End Sub
End Class
End Namespace
