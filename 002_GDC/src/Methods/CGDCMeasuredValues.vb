' Wraps the measured-values view for hosts that use the interface directly, without a
' communication-aware base control. The constructor builds its own translator and the StartArgs
' list from CGdcMVUtils.ValidMeasuredValues. The CMeasurementValue view is only created on the
' first read of ExternControl. Close and both update methods call into that view, so ExternControl
' must be read before any of them. Updates remap each shown argument from the incoming array
' through its stored ArgIndex, and selectors are evaluated only once, at construction.
Imports JALDETO.GUI
Imports JALDETO.Methods
Imports System.Windows.Forms
Imports System.Diagnostics
Imports GDC.Tools

Namespace Methods
    Friend Class CGDCMeasuredValues
        Implements MIDETRA.DTM.PrivateFunctions.IExternGUIControl

        Private m_JALDETOMeasuredValues As JALDETO.Methods.CMeasurementValue
        Private m_env As MIDETRA.DTM.PrivateFunctions.IAppEnvironment
        Private m_InitialArgsList() As CGdcMVUtils.StartArgs
        Private m_ValidArgs() As MIDETRA.DTM.PrivateFunctions.IFunctionArgument
        Private m_Translator As JALDETO.GUI.CJaldetoPrivateGUITranslator

        Public Sub New(ByVal a_args() As MIDETRA.DTM.PrivateFunctions.IFunctionArgument, ByVal a_env As MIDETRA.DTM.PrivateFunctions.IAppEnvironment)

            m_env = a_env
            ' The translator is loaded with the library dictionary; Close and ValidMeasuredValues
            ' take their message texts from it.
            m_Translator = New JALDETO.GUI.CJaldetoPrivateGUITranslator(a_env, CLibTypes.GDC_LIB_DICTIONARY_FILE_NAME, False)
            m_Translator.RunTranslation(a_env.Language)
            ' The view is still Nothing here, so this call has no effect.
            SetLanguage(a_env.Language)
            m_InitialArgsList = CGdcMVUtils.ValidMeasuredValues(a_args, a_env, m_Translator)

            ReDim m_ValidArgs(m_InitialArgsList.Length - 1)
            For I As Integer = 0 To m_InitialArgsList.Length - 1
                m_ValidArgs(I) = m_InitialArgsList(I).ValidArg
            Next

        End Sub


        ''' <summary>
        ''' Returns False after showing an error when the view refuses to close, otherwise True;
        ''' unlike CGDCMeasuredValues2, no connection is closed here.
        ''' </summary>
        Public Function Close() As Boolean Implements MIDETRA.DTM.PrivateFunctions.IExternGUIControl.Close
            If Not m_JALDETOMeasuredValues.Close() Then
                m_env.ShowMessage(m_Translator.GetEntry("MSG_CannotCloseMVControl"), m_Translator.GetEntry("CAP_CannotCloseControl"), MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                Debug.WriteLine("Measured Values close 'True'")
                Trace.WriteLine("Measured Values close 'True'")
                Return False
            End If

            Debug.WriteLine("Measured Values close 'False'")
            Trace.WriteLine("Measured Values close 'False'")
            Return True
        End Function

        Public ReadOnly Property ExternControl() As System.Windows.Forms.Control Implements MIDETRA.DTM.PrivateFunctions.IExternGUIControl.ExternControl
            Get
                ' The view is created once, on first access, and reused afterwards; the handler
                ' forwards the view's updates through OnUpdateDataEvent.
                If m_JALDETOMeasuredValues Is Nothing Then
                    m_JALDETOMeasuredValues = New CMeasurementValue(m_ValidArgs, m_env)
                    AddHandler m_JALDETOMeasuredValues.updateDataEvent, AddressOf Me.OnUpdateDataEvent
                End If
                Return m_JALDETOMeasuredValues
            End Get
        End Property

        Public Property Locked() As Boolean Implements MIDETRA.DTM.PrivateFunctions.IExternGUIControl.Locked
            Get

            End Get
            Set(ByVal Value As Boolean)

            End Set
        End Property

        Public Sub SetLanguage(ByVal a_strLanguage As String) Implements MIDETRA.DTM.PrivateFunctions.IExternGUIControl.SetLanguage
            If m_JALDETOMeasuredValues IsNot Nothing Then m_JALDETOMeasuredValues.SetLanguage(a_strLanguage)
        End Sub

        Public Event updateDataEvent As MIDETRA.DTM.PrivateFunctions.UpdateDataEventHandler Implements MIDETRA.DTM.PrivateFunctions.IExternGUIControl.updateDataEvent

#Region "Selector Handling"

        Public Event OpenDTMFunctionNodeRequestedEvent As MIDETRA.DTM.PrivateFunctions.OpenDTMFunctionNodeRequestedEventHandler Implements MIDETRA.DTM.PrivateFunctions.IExternGUIControl.OpenDTMFunctionNodeRequestedEvent

        Public Event ReadWriteRequestedEvent As MIDETRA.DTM.PrivateFunctions.ReadWriteRequestedEventHandler Implements MIDETRA.DTM.PrivateFunctions.IExternGUIControl.ReadWriteRequestedEvent

        Public Sub UpdateDataFromExternalControl(ByVal a_parameters() As MIDETRA.DTM.PrivateFunctions.IFunctionArgument, ByVal a_env As MIDETRA.DTM.PrivateFunctions.IAppEnvironment) Implements MIDETRA.DTM.PrivateFunctions.IExternGUIControl.UpdateDataFromExternalControl
            ' Both arrays come from the same ReDim in the constructor, so the lengths match. Each
            ' shown argument is replaced by the entry of a_parameters at its recorded ArgIndex,
            ' and entry 0 is taken from index 0.
            If m_ValidArgs.Length = m_InitialArgsList.Length Then
                For I As Integer = 0 To m_ValidArgs.Length - 1
                    m_ValidArgs(I) = a_parameters(m_InitialArgsList(I).ArgIndex)
                Next
            End If
            m_JALDETOMeasuredValues.UpdateDataFromExternalControl(m_ValidArgs, m_env)
        End Sub

        Public Sub UpdateDataToExternalControl(ByVal a_parameters() As MIDETRA.DTM.PrivateFunctions.IFunctionArgument, ByVal a_env As MIDETRA.DTM.PrivateFunctions.IAppEnvironment) Implements MIDETRA.DTM.PrivateFunctions.IExternGUIControl.UpdateDataToExternalControl
            ' Same remapping as UpdateDataFromExternalControl; the incoming array is not kept,
            ' since this class never rebuilds on a selector change.
            If m_ValidArgs.Length = m_InitialArgsList.Length Then
                For I As Integer = 0 To m_ValidArgs.Length - 1
                    m_ValidArgs(I) = a_parameters(m_InitialArgsList(I).ArgIndex)
                Next
            End If
            m_JALDETOMeasuredValues.UpdateDataToExternalControl(m_ValidArgs, m_env)

        End Sub

        ''' <summary>
        ''' Re-raises the view's update with this wrapper as sender.
        ''' </summary>
        Public Sub OnUpdateDataEvent(ByVal sender As Object, ByVal a_args As System.EventArgs)
            RaiseEvent updateDataEvent(Me, New System.EventArgs)
        End Sub
#End Region

        Public Sub OperationCompleted(ByVal a_Result As MIDETRA.DTM.PrivateFunctions.AsyncOperationResult) Implements MIDETRA.DTM.PrivateFunctions.IExternGUIControl.OperationCompleted
        End Sub

    End Class
End Namespace
