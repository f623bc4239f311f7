' Hosts the measured-values view inside a base control that talks to the device, and rebuilds that
' view when selector values change. The constructor reads the selector arguments between
' SELECTOR_START and SELECTOR_END and snapshots their integer values. It then asks
' CGdcMVUtils.ValidMeasuredValues which measured-value arguments apply, and docks a disabled
' CMeasurementValue built from them. Parameter updates in either direction are remapped through
' the stored ArgIndex of each StartArgs before being handed to the view. When communication
' transactions finish, the snapshot is compared with the current selector values; a difference
' rebuilds the list from the last parameters pushed in and swaps in a new view, and the first
' completion enables the view.
Imports JALDETO.GUI
Imports JALDETO.Methods
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Diagnostics
Imports GDC.Tools


Partial Friend Class CGDCMeasuredValues2
    Implements MIDETRA.DTM.PrivateFunctions.IExternGUIControl

    Private m_args() As MIDETRA.DTM.PrivateFunctions.IFunctionArgument
    Private m_env As MIDETRA.DTM.PrivateFunctions.IAppEnvironment
    ''' <summary>
    ''' Holds the selector argument objects themselves; SelectorChanged later compares their current
    ''' IntValue with the snapshot in m_SelectorArray.
    ''' </summary>
    Private m_Selectors As New Collection
    ''' <summary>
    ''' Snapshot of the selector IntValues taken when the view was last built, in the same order as
    ''' m_Selectors, which SelectorChanged relies on when it compares them position by position.
    ''' </summary>
    Private m_SelectorArray() As Integer
    ''' <summary>
    ''' One StartArgs per shown argument, pairing it with its position in the full parameter array;
    ''' m_ValidArgs is kept at the same length so updates can be remapped index by index.
    ''' </summary>
    Private m_InitialArgsList() As CGdcMVUtils.StartArgs
    Private m_ValidArgs() As MIDETRA.DTM.PrivateFunctions.IFunctionArgument
    Private m_JALDETOMeasuredValues As JALDETO.Methods.CMeasurementValue
    ''' <summary>
    ''' Last array passed to UpdateDataToExternalControl; the rebuild after a selector change reads
    ''' from it, so it must have been set before CommTransactionsFinished sees a change.
    ''' </summary>
    Private m_parameters() As MIDETRA.DTM.PrivateFunctions.IFunctionArgument
    ''' <summary>
    ''' Stays False until the first CommTransactionsFinished; while it is False the view is disabled
    ''' and Close asks before cancelling.
    ''' </summary>
    Private m_Initial_Selectors_readout_finished As Boolean = False
    Private m_privateDialogsAllowed As Boolean = False

    Public Sub New(ByVal a_args() As MIDETRA.DTM.PrivateFunctions.IFunctionArgument, ByVal a_env As MIDETRA.DTM.PrivateFunctions.IAppEnvironment)

        MyBase.New(a_args, a_env)

        InitializeComponent()

        m_args = a_args
        m_env = a_env

        ' Sets the flag that Close reads to decide whether it may show its confirmation dialog.
        Me.SetPrivateDialogBehaviour()

        Me.Translator.AddDictionaryFile(CLibTypes.GDC_LIB_DICTIONARY_FILE_NAME)
        Me.Translator.RunTranslation(a_env.Language)
        ' The view does not exist yet at this point, so only the base part is translated here; the
        ' null check in SetLanguage covers this call.
        SetLanguage(a_env.Language)

        ' Without a SELECTOR_START marker no selectors are collected, the snapshot below becomes
        ' an empty array, and SelectorChanged then returns False on every completion.
        If CGdcMVUtils.ListAvailable(m_args, "SELECTOR_START") Then
            For I = CGdcMVUtils.ArgIndex(m_args, "SELECTOR_START") + 1 To CGdcMVUtils.ArgIndex(m_args, "SELECTOR_END") - 1
                m_Selectors.Add(m_args(I))
            Next
        End If

        Dim l_index As Integer = 0
        ReDim m_SelectorArray(m_Selectors.Count - 1)
        Dim l_arg As MIDETRA.DTM.PrivateFunctions.IFunctionArgument
        For Each l_arg In m_Selectors
            m_SelectorArray(l_index) = l_arg.IntValue
            l_index += 1
        Next


        'Resolves the index in parameter array
        m_InitialArgsList = CGdcMVUtils.ValidMeasuredValues(a_args, a_env, Me.Translator)
        ReDim m_ValidArgs(m_InitialArgsList.Length - 1)
        For I As Integer = 0 To m_InitialArgsList.Length - 1
            m_ValidArgs(I) = m_InitialArgsList(I).ValidArg
        Next

        m_JALDETOMeasuredValues = New CMeasurementValue(m_ValidArgs, m_env)
        AddHandler m_JALDETOMeasuredValues.updateDataEvent, AddressOf Me.OnUpdateDataEvent

        Me.Controls.Add(m_JALDETOMeasuredValues)

        m_JALDETOMeasuredValues.Dock = DockStyle.Fill

        ' This is False here, so the view starts disabled until CommTransactionsFinished enables
        ' it after the first batch of transactions.
        m_JALDETOMeasuredValues.Enabled = m_Initial_Selectors_readout_finished

        ReadFromDevice(m_ValidArgs)

    End Sub

    Public Overrides ReadOnly Property ExternControl() As System.Windows.Forms.Control
        Get
            Return Me
        End Get
    End Property

    Public Overrides Sub OperationCompleted(ByVal a_Result As MIDETRA.DTM.PrivateFunctions.AsyncOperationResult)
        MyBase.OperationCompleted(a_Result)
    End Sub

    Public Overrides Sub SetLanguage(ByVal a_strLanguage As String)
        MyBase.SetLanguage(a_strLanguage)
        ' The null check is needed because the constructor calls SetLanguage before the view is
        ' created.
        If m_JALDETOMeasuredValues IsNot Nothing Then m_JALDETOMeasuredValues.SetLanguage(a_strLanguage)
    End Sub


    Public Overrides Sub UpdateDataFromExternalControl(ByVal a_parameters() As MIDETRA.DTM.PrivateFunctions.IFunctionArgument, ByVal a_env As MIDETRA.DTM.PrivateFunctions.IAppEnvironment)
        MyBase.UpdateDataFromExternalControl(a_parameters, a_env)

        ' Both arrays are sized together in the constructor and in the rebuild, so the lengths
        ' match; entry 0 keeps ArgIndex 0 and is refreshed from a_parameters(0).
        If m_ValidArgs.Length = m_InitialArgsList.Length Then
            For I As Integer = 0 To m_ValidArgs.Length - 1
                m_ValidArgs(I) = a_parameters(m_InitialArgsList(I).ArgIndex)
            Next
        End If
        m_JALDETOMeasuredValues.UpdateDataFromExternalControl(m_ValidArgs, m_env)
    End Sub

    Public Overrides Sub UpdateDataToExternalControl(ByVal a_parameters() As MIDETRA.DTM.PrivateFunctions.IFunctionArgument, ByVal a_env As MIDETRA.DTM.PrivateFunctions.IAppEnvironment)
        MyBase.UpdateDataToExternalControl(a_parameters, a_env)
        m_parameters = a_parameters
        If m_ValidArgs.Length = m_InitialArgsList.Length Then
            For I As Integer = 0 To m_ValidArgs.Length - 1
                m_ValidArgs(I) = a_parameters(m_InitialArgsList(I).ArgIndex)
            Next
        End If
        m_JALDETOMeasuredValues.UpdateDataToExternalControl(m_ValidArgs, m_env)
    End Sub

#Region "Selector Handling"
    Public Event OpenDTMFunctionNodeRequestedEvent As MIDETRA.DTM.PrivateFunctions.OpenDTMFunctionNodeRequestedEventHandler _
                Implements MIDETRA.DTM.PrivateFunctions.IExternGUIControl.OpenDTMFunctionNodeRequestedEvent

    Public Event ReadWriteRequestedEvent As MIDETRA.DTM.PrivateFunctions.ReadWriteRequestedEventHandler

    Public Overrides Function Close() As Boolean
        ' The confirmation appears only while the initial selector readout is still running and
        ' the environment allows private dialogs; answering No keeps the control open.
        If m_privateDialogsAllowed And Not m_Initial_Selectors_readout_finished Then
            Dim l_DialogRes As DialogResult
            l_DialogRes = AppEnvironment.ShowMessage(Translator.GetEntry("MSG_Initializing_Cancel"), Translator.GetEntry("MSG_Initializing"), MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            If l_DialogRes = Windows.Forms.DialogResult.Yes Then
                'Has to close all linked instances as well
                'Could be do with external event
                If Not Me.ICommunication Is Nothing Then
                    Me.ICommunication.closeConnection()
                End If

                ' If the view refuses to close, the connection has already been closed, yet the
                ' control reports False and stays open.
                If Not (m_JALDETOMeasuredValues.Close()) Then
                    m_env.ShowMessage(Translator.GetEntry("MSG_CannotCloseMVControl"), Translator.GetEntry("CAP_CannotCloseControl"), MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                    System.Diagnostics.Debug.WriteLine("Measured Values close 'False'")
                    Trace.WriteLine("Measured Values close 'False'")
                    Return False
                End If
                Return MyBase.Close()
            Else
                Return False
            End If
        Else
            ' In this branch the view's own Close is not consulted; only the connection is closed
            ' before the base close.
            If Not Me.ICommunication Is Nothing Then
                Me.ICommunication.closeConnection()
            End If

            Return MyBase.Close()
        End If
    End Function


    ''' <summary>
    ''' Copies the collection into an array, then compares each current IntValue with the snapshot
    ''' at the same position and returns True at the first difference. For example, a snapshot {2,
    ''' 5} against current values {2, 7} returns True at index 1. Prev_Selectors must have at least
    ''' as many entries as Curr_Selectors.
    ''' </summary>
    Private Function SelectorChanged(ByRef Prev_Selectors() As Integer, ByRef Curr_Selectors As Collection) As Boolean
        Dim l_Args() As MIDETRA.DTM.PrivateFunctions.IFunctionArgument
        ReDim l_Args(Curr_Selectors.Count - 1)

        Dim I As Integer
        I = 0
        Dim l_arg As MIDETRA.DTM.PrivateFunctions.IFunctionArgument
        For Each l_arg In Curr_Selectors
            l_Args(I) = l_arg
            I += 1
        Next

        For I = 0 To Curr_Selectors.Count - 1
            If l_Args(I).IntValue <> Prev_Selectors(I) Then
                Return True
            End If
        Next
        Return False
    End Function

    Private Sub SetPrivateDialogBehaviour()
        If Me.AppEnvironment.PrivateDialogEnabled Then
            m_privateDialogsAllowed = True
        Else
            m_privateDialogsAllowed = False
        End If
    End Sub

    Public Event updateDataEvent As MIDETRA.DTM.PrivateFunctions.UpdateDataEventHandler Implements MIDETRA.DTM.PrivateFunctions.IExternGUIControl.updateDataEvent

    ''' <summary>
    ''' Re-raises the view's update event with this control as sender, so listeners see the hosting
    ''' control rather than the inner view.
    ''' </summary>
    Public Sub OnUpdateDataEvent(ByVal sender As Object, ByVal a_args As System.EventArgs)
        RaiseEvent updateDataEvent(Me, New System.EventArgs)

    End Sub

#End Region

    ''' <summary>
    ''' Runs after each batch of communication transactions. A selector change rebuilds the shown
    ''' arguments from m_parameters, replaces the view and re-takes the snapshot.
    ''' </summary>
    Private Sub CGDCMeasuredValues2_CommTransactionsFinished() Handles Me.CommTransactionsFinished
        If SelectorChanged(m_SelectorArray, m_Selectors) Then
            m_InitialArgsList = CGdcMVUtils.ValidMeasuredValues(m_parameters, m_env, Me.Translator)
            ReDim m_ValidArgs(m_InitialArgsList.Length - 1)
            For I As Integer = 0 To m_InitialArgsList.Length - 1
                m_ValidArgs(I) = m_InitialArgsList(I).ValidArg
            Next
            ' The old view is taken out and released before the new one is docked, so only one
            ' view fills the panel.
            Me.Controls.Remove(m_JALDETOMeasuredValues)
            m_JALDETOMeasuredValues.Dispose()
            m_JALDETOMeasuredValues = New CMeasurementValue(m_ValidArgs, m_env)
            AddHandler m_JALDETOMeasuredValues.updateDataEvent, AddressOf Me.OnUpdateDataEvent

            Me.Controls.Add(m_JALDETOMeasuredValues)
            m_JALDETOMeasuredValues.Dock = DockStyle.Fill
            ' The snapshot is refreshed after the rebuild; if it kept the old values, every later
            ' completion would find a difference and rebuild again.
            Dim l_index As Integer = 0
            ReDim m_SelectorArray(m_Selectors.Count - 1)
            Dim l_arg As MIDETRA.DTM.PrivateFunctions.IFunctionArgument
            For Each l_arg In m_Selectors
                m_SelectorArray(l_index) = l_arg.IntValue
                l_index += 1
            Next
        End If

        ' Only the first completion enables the view and ends the cancel prompt in Close.
        If Not m_Initial_Selectors_readout_finished Then
            m_JALDETOMeasuredValues.Enabled = True
            m_Initial_Selectors_readout_finished = True
        End If
    End Sub

End Class
