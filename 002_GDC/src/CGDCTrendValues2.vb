' Hosts a trend viewer for the device's valid measured values inside a base GUI control and keeps
' it in step with selector arguments. The constructor collects the selector arguments between the
' SELECTOR_START and SELECTOR_END markers and snapshots their integer values. It then builds the
' viewer, disabled, from the valid measured-value arguments and starts a device read. Each
' finished communication round compares the selectors with the snapshot and, on a change, rebuilds
' the viewer from the parameters last stored by UpdateDataToExternalControl; the first finished
' round enables the viewer.
Imports IKS.DTM.PrivateFunctions
Imports JALDETO.GUI
Imports JALDETO.TrendViewer
Imports GDC.Tools


Public Class CGDCTrendValues2
	Implements IExternGUIControl


	' Event IExternGUIControl 
	Public Shadows Event OpenDTMFunctionNodeRequestedEvent As OpenDTMFunctionNodeRequestedEventHandler Implements IKS.DTM.PrivateFunctions.IExternGUIControl.OpenDTMFunctionNodeRequestedEvent
	Public Shadows Event ReadWriteRequestedEvent As ReadWriteRequestedEventHandler Implements IKS.DTM.PrivateFunctions.IExternGUIControl.ReadWriteRequestedEvent
	Public Shadows Event updateDataEvent As UpdateDataEventHandler Implements IKS.DTM.PrivateFunctions.IExternGUIControl.updateDataEvent


#Region "Fields"

	Private m_args() As IFunctionArgument
	Private m_env As IAppEnvironment
	''' <summary>
	''' Selector argument objects taken from the constructor arguments; their current IntValue is
	''' compared with m_SelectorArray after each communication round.
	''' </summary>
	Private m_Selectors As Collection = New Collection
	''' <summary>
	''' Snapshot of the selector values from when the viewer was last built, in the same order as
	''' m_Selectors.
	''' </summary>
	Private m_SelectorArray() As Integer
	''' <summary>
	''' Each entry pairs a valid measured-value argument with its index in the full parameter array,
	''' which is used to remap updates.
	''' </summary>
	Private m_InitialArgsList() As CGdcMVUtils.StartArgs
	Private m_ValidArgs() As IFunctionArgument
	Private m_JALDETOTrendValues As CTrendViewer
	Private m_parameters() As IFunctionArgument
	''' <summary>
	''' While False the viewer is disabled and Close may ask for confirmation; set once by the first
	''' CommTransactionsFinished.
	''' </summary>
	Private m_Initial_Selectors_readout_finished As Boolean = False
	Private m_privateDialogsAllowed As Boolean = False

#End Region

#Region "Public Methods"

	Public Sub New(ByVal a_args As IFunctionArgument(), ByVal a_env As IAppEnvironment)
		MyBase.New(a_args, a_env)

		InitializeComponent()
		m_args = a_args
		m_env = a_env
		SetPrivateDialogBehaviour()

		' Translation is loaded here, ahead of ValidMeasuredValues, which is handed the same
		' Translator.
		Translator.AddDictionaryFile(CLibTypes.GDC_LIB_DICTIONARY_FILE_NAME)
		Translator.RunTranslation(a_env.Language)
		SetLanguage(a_env.Language)

		' read and validate private arguments
		Dim i As Integer
		Dim j As Integer

		' build selector list
		If CGdcMVUtils.ListAvailable(m_args, "SELECTOR_START") Then
			' Only arguments strictly between the two markers are selectors, e.g. markers at
			' indexes 3 and 6 add arguments 4 and 5.
			For j = CGdcMVUtils.ArgIndex(m_args, "SELECTOR_START") + 1 To CGdcMVUtils.ArgIndex(m_args, "SELECTOR_END") - 1
				m_Selectors.Add(m_args(j))
			Next j
		End If

		' Fill selectorarray 
		i = 0
		Dim item As IFunctionArgument
		' With no selector list this yields an empty array, so SelectorChanged later has nothing
		' to compare and returns False.
		ReDim m_SelectorArray(m_Selectors.Count - 1)
		For Each item In m_Selectors
			m_SelectorArray(i) = item.IntValue
			i += 1
		Next item

		' Check for all measured value arguments which contain valid mvs on the device
		m_InitialArgsList = CGdcMVUtils.ValidMeasuredValues(a_args, a_env, Translator)
		ReDim m_ValidArgs(m_InitialArgsList.Length - 1)
		For j = 0 To m_InitialArgsList.Length - 1
			m_ValidArgs(j) = m_InitialArgsList(j).ValidArg
		Next


		m_JALDETOTrendValues = New CTrendViewer(m_ValidArgs, m_env)

		AddHandler m_JALDETOTrendValues.updateDataEvent, AddressOf OnUpdateDataEvent

		Me.Controls.Add(m_JALDETOTrendValues)
		m_JALDETOTrendValues.Dock = DockStyle.Fill
		' Always False at this point, so the viewer stays disabled until the initial readout is
		' marked finished.
		m_JALDETOTrendValues.Enabled = m_Initial_Selectors_readout_finished

		ReadFromDevice(m_ValidArgs)

	End Sub

	Public Overrides ReadOnly Property ExternControl() As System.Windows.Forms.Control
		Get
			Return Me
		End Get
	End Property


	Public Overrides Sub OperationCompleted(ByVal a_Result As AsyncOperationResult)
		MyBase.OperationCompleted(a_Result)
	End Sub

	Public Overrides Sub SetLanguage(ByVal a_strLanguage As String)
		MyBase.SetLanguage(a_strLanguage)

		' The guard is needed because the constructor calls SetLanguage before the viewer is
		' created.
		If m_JALDETOTrendValues Is Nothing = False Then
			m_JALDETOTrendValues.SetLanguage(a_strLanguage)
		End If
	End Sub

	Public Overrides Sub UpdateDataFromExternalControl(ByVal a_parameters() As IFunctionArgument, ByVal a_env As IAppEnvironment)
		MyBase.UpdateDataFromExternalControl(a_parameters, a_env)

		' Each valid argument is replaced by the parameter at its original index, e.g. ArgIndex
		' values {2, 5} give {a_parameters(2), a_parameters(5)}.
		If m_ValidArgs.Length = m_InitialArgsList.Length Then
			For i As Integer = 0 To m_ValidArgs.Length - 1
				m_ValidArgs(i) = a_parameters(m_InitialArgsList(i).ArgIndex) ' Muss pource updated werden
			Next
		End If
		m_JALDETOTrendValues.UpdateDataFromExternalControl(m_ValidArgs, m_env)

	End Sub

	Public Overrides Sub UpdateDataToExternalControl(ByVal a_parameters() As IFunctionArgument, ByVal a_env As IAppEnvironment)
		MyBase.UpdateDataToExternalControl(a_parameters, a_env)
		' Kept for CGDCTrendValues2_CommTransactionsFinished, which revalidates the measured
		' values from it when a selector changes.
		m_parameters = a_parameters

		If m_ValidArgs.Length = m_InitialArgsList.Length Then
			For i As Integer = 0 To m_ValidArgs.Length - 1
				m_ValidArgs(i) = a_parameters(m_InitialArgsList(i).ArgIndex)
			Next
		End If
		m_JALDETOTrendValues.UpdateDataToExternalControl(m_ValidArgs, m_env)


	End Sub

	Public Overrides Function Close() As Boolean

		' Confirmation is asked only while private dialogs are enabled and the initial readout is
		' unfinished; answering No keeps the control open.
		If m_privateDialogsAllowed And Me.m_Initial_Selectors_readout_finished = False Then

			Dim ConnectionCanceled As DialogResult
			ConnectionCanceled = AppEnvironment.ShowMessage( _
			  Translator.GetEntry("MSG_Initializing_Cancel"), _
			  Translator.GetEntry("MSG_Initializing"), _
			  MessageBoxButtons.YesNo, _
			  MessageBoxIcon.Warning, _
			  MessageBoxDefaultButton.Button1)


			If ConnectionCanceled = DialogResult.Yes Then
				If Not Me.ICommunication Is Nothing Then
					Me.ICommunication.closeConnection()
				End If
				' The connection is already closed here, yet a viewer that refuses to close still
				' aborts the close with an error message.
				If m_JALDETOTrendValues.Close = False Then
					m_env.ShowMessage(Translator.GetEntry("MSG_CannotCloseMVControl"), Translator.GetEntry("CAP_CannotCloseControl"), MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
					System.Diagnostics.Trace.WriteLine("Measured Values close 'False'")
					Return False
				End If
				Return MyBase.Close

			Else
				Return False
			End If

		Else
			' On this path the viewer's own Close is not consulted.
			If Not Me.ICommunication Is Nothing Then
				Me.ICommunication.closeConnection()
			End If
			Return MyBase.Close


		End If


	End Function


#End Region

	''' <summary>
	''' Returns True at the first position whose current IntValue differs from the snapshot, e.g.
	''' snapshot {1, 2} and current values {1, 3} give True at position 1; the snapshot must have at
	''' least as many entries as the collection.
	''' </summary>
	Private Function SelectorChanged(ByRef Prev_Selectors() As Integer, ByRef Curr_Selectors As Collection) As Boolean
		Dim i As Integer
		Dim CurArgs(Curr_Selectors.Count - 1) As IFunctionArgument

		' Fill CurArgs 
		i = 0
		Dim item As IFunctionArgument
		For Each item In Curr_Selectors
			CurArgs(i) = item
			i += 1
		Next item

		For i = 0 To Curr_Selectors.Count - 1
			If CurArgs(i).IntValue <> Prev_Selectors(i) Then
				Return True
			End If
		Next i
		Return False

	End Function

	Private Sub SetPrivateDialogBehaviour()
		If Me.AppEnvironment.PrivateDialogEnabled = True Then
			Me.m_privateDialogsAllowed = True
		Else
			Me.m_privateDialogsAllowed = False
		End If
	End Sub

	''' <summary>
	''' Re-raises the viewer's update notification with this control as sender and new empty event
	''' arguments.
	''' </summary>
	Public Sub OnUpdateDataEvent(ByVal sender As Object, ByVal a_args As EventArgs)
		RaiseEvent updateDataEvent(Me, New EventArgs())
	End Sub

	Private Sub CGDCTrendValues2_CommTransactionsFinished() Handles MyBase.CommTransactionsFinished
		Dim i As Integer
		Dim j As Integer
		Dim item As IFunctionArgument

		' The old viewer is removed and disposed before a new one is built; refreshing the
		' snapshot afterwards keeps the same change from triggering another rebuild.
		If SelectorChanged(m_SelectorArray, m_Selectors) Then
			m_InitialArgsList = CGdcMVUtils.ValidMeasuredValues(m_parameters, m_env, Translator)
			ReDim m_ValidArgs(m_InitialArgsList.Length - 1)
			For j = 0 To m_InitialArgsList.Length - 1
				m_ValidArgs(j) = m_InitialArgsList(j).ValidArg
			Next

			Me.Controls.Remove(m_JALDETOTrendValues)
			m_JALDETOTrendValues.Dispose()
			m_JALDETOTrendValues = New CTrendViewer(m_ValidArgs, m_env)
			AddHandler m_JALDETOTrendValues.updateDataEvent, AddressOf OnUpdateDataEvent
			Me.Controls.Add(m_JALDETOTrendValues)
			m_JALDETOTrendValues.Dock = DockStyle.Fill

			' Fill selectorarray 
			i = 0
			ReDim m_SelectorArray(m_Selectors.Count - 1)

			For Each item In m_Selectors
				m_SelectorArray(i) = item.IntValue
				i += 1
			Next item
		End If

		' Runs once, on the first finished round, whether or not the selectors changed.
		If Not m_Initial_Selectors_readout_finished Then
			m_JALDETOTrendValues.Enabled = True
			m_Initial_Selectors_readout_finished = True
		End If
	End Sub

End Class
