' Exposes a trend viewer for the device's valid measured values as a standalone external GUI
' control. The constructor prepares the translator and derives the valid arguments, but the viewer
' is created only on the first read of ExternControl. That property must therefore be read before
' Close or either update method, which use the viewer without a null check. Updates reload each
' valid argument from the full parameter array by its stored index, and the viewer's update
' notification is re-raised from this class.
Imports IKS.DTM.PrivateFunctions
Imports JALDETO.GUI
Imports JALDETO.TrendViewer
Imports GDC.Tools


Namespace Methods
	Friend Class CGDCTrendValues
		Implements IKS.DTM.PrivateFunctions.IExternGUIControl

		Private m_JALDETOTrendValues As CTrendViewer
		Private m_env As IAppEnvironment
		Private m_InitialArgsList() As CGdcMVUtils.StartArgs
		Private m_ValidArgs() As IFunctionArgument
		Private m_Translator As CJaldetoPrivateGUITranslator

		' Event IExternGUIControl 
		Public Event updateDataEvent As UpdateDataEventHandler Implements IKS.DTM.PrivateFunctions.IExternGUIControl.updateDataEvent
		Public Event OpenDTMFunctionNodeRequestedEvent As OpenDTMFunctionNodeRequestedEventHandler Implements IKS.DTM.PrivateFunctions.IExternGUIControl.OpenDTMFunctionNodeRequestedEvent
		Public Event ReadWriteRequestedEvent As ReadWriteRequestedEventHandler Implements IKS.DTM.PrivateFunctions.IExternGUIControl.ReadWriteRequestedEvent

		Public Sub New(ByVal a_args() As IFunctionArgument, ByVal a_env As IAppEnvironment)
			m_env = a_env
			' The translator is created before ValidMeasuredValues, which receives it.
			m_Translator = New CJaldetoPrivateGUITranslator(m_env, CLibTypes.GDC_LIB_DICTIONARY_FILE_NAME, False)
			m_Translator.RunTranslation(m_env.Language)
			' The viewer does not exist yet, so this call has no effect on it.
			SetLanguage(m_env.Language)
			m_InitialArgsList = CGdcMVUtils.ValidMeasuredValues(a_args, a_env, m_Translator)
			ReDim m_ValidArgs(m_InitialArgsList.Length - 1)
			For i As Integer = 0 To m_InitialArgsList.Length - 1
				m_ValidArgs(i) = m_InitialArgsList(i).ValidArg
			Next
		End Sub
		''' <summary>
		''' Closing succeeds only when the viewer agrees to close; otherwise an error message is
		''' shown and False is returned.
		''' </summary>
		Public Function Close() As Boolean Implements IKS.DTM.PrivateFunctions.IExternGUIControl.Close

			If m_JALDETOTrendValues.Close = False Then
				m_env.ShowMessage(m_Translator.GetEntry("MSG_CannotCloseMVControl"), m_Translator.GetEntry("CAP_CannotCloseControl"), MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
				System.Diagnostics.Trace.WriteLine("Trend Values close 'True'")
				Return False
			End If
			System.Diagnostics.Trace.WriteLine("Trend Values close 'False'")
			Return True

		End Function

		Public ReadOnly Property ExternControl() As System.Windows.Forms.Control Implements IKS.DTM.PrivateFunctions.IExternGUIControl.ExternControl
			Get
				' Created once and reused on later reads, with its update event forwarded through
				' OnUpdateDataEvent.
				If m_JALDETOTrendValues Is Nothing Then
					m_JALDETOTrendValues = New CTrendViewer(m_ValidArgs, m_env)

					AddHandler m_JALDETOTrendValues.updateDataEvent, AddressOf OnUpdateDataEvent
				End If
				Return m_JALDETOTrendValues
			End Get
		End Property

		Public Property Locked() As Boolean Implements IKS.DTM.PrivateFunctions.IExternGUIControl.Locked
			Get

			End Get
			Set(ByVal Value As Boolean)

			End Set
		End Property

		Public Sub SetLanguage(ByVal a_strLanguage As String) Implements IKS.DTM.PrivateFunctions.IExternGUIControl.SetLanguage

			If m_JALDETOTrendValues Is Nothing = False Then
				m_JALDETOTrendValues.SetLanguage(a_strLanguage)
			End If

		End Sub

		Public Sub UpdateDataFromExternalControl(ByVal a_parameters() As IFunctionArgument, ByVal a_env As IAppEnvironment) Implements IKS.DTM.PrivateFunctions.IExternGUIControl.UpdateDataFromExternalControl
			' Each valid argument is reloaded from a_parameters at its original index before the
			' whole set is handed to the viewer.
			If m_ValidArgs.Length = m_InitialArgsList.Length Then
				For i As Integer = 0 To m_ValidArgs.Length - 1
					m_ValidArgs(i) = a_parameters(m_InitialArgsList(i).ArgIndex)
				Next
			End If
			m_JALDETOTrendValues.UpdateDataFromExternalControl(m_ValidArgs, m_env)
		End Sub

		Public Sub UpdateDataToExternalControl(ByVal a_parameters() As IFunctionArgument, ByVal a_env As IAppEnvironment) Implements IKS.DTM.PrivateFunctions.IExternGUIControl.UpdateDataToExternalControl
			If m_ValidArgs.Length = m_InitialArgsList.Length Then
				For i As Integer = 0 To m_ValidArgs.Length - 1
					m_ValidArgs(i) = a_parameters(m_InitialArgsList(i).ArgIndex)
				Next
			End If
			m_JALDETOTrendValues.UpdateDataToExternalControl(m_ValidArgs, m_env)
		End Sub

		''' <summary>
		''' Passes the notification on with this control instead of the viewer as sender.
		''' </summary>
		Public Sub OnUpdateDataEvent(ByVal sender As Object, ByVal a_args As EventArgs)
			RaiseEvent updateDataEvent(Me, New EventArgs())
		End Sub

		Public Sub OperationCompleted(ByVal a_Result As IKS.DTM.PrivateFunctions.AsyncOperationResult) Implements IKS.DTM.PrivateFunctions.IExternGUIControl.OperationCompleted
		End Sub
	End Class
End Namespace
