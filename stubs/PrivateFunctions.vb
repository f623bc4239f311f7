' Stand-in for the DTM framework's private-function interfaces (IKS.DTM.PrivateFunctions, also
' named MIDETRA.DTM.PrivateFunctions by some files): what the frame hands to GDCLib's functions
' and methods. Only the members the project calls.
Namespace IKS.DTM.PrivateFunctions

    <Flags()> Public Enum TParameterFlags
        None = 0
        Modified = 1
        IS_INVALID = 2
    End Enum

    <Flags()> Public Enum TTreeItemFlags
        None = 0
        Visible = 1
    End Enum

    Public Enum TValidateType
        vt_not_specified = 0
        NoValidate = 1
        vt_single = 2
        eStrict = 3
    End Enum

    Public Enum TCurrentAction
        None = 0
        Online = 1
        Offline = 2
        VerifyOnline = 3
    End Enum

    Public Enum AsyncOperationResult
        Succeeded = 0
        Failed = 1
        Aborted = 2
    End Enum

    Public Interface IFunctionArgument
        Property ID() As String
        Property Name() As String
        Property Value() As String
        Property IntValue() As Integer
        Property DoubleValue() As Double
        Property DefaultValue() As String
        Property CommunicationItem() As String
        Property ParameterFlags() As TParameterFlags
        Property TreeItemFlags() As TTreeItemFlags
        Property ErrorMessage() As String
    End Interface

    Public Interface IAppEnvironment
        ReadOnly Property Language() As String
        ReadOnly Property AppPath() As String
        ReadOnly Property CurrentAction() As TCurrentAction
        ReadOnly Property PrivateDialogEnabled() As Boolean
        ReadOnly Property Communication() As ICommunication
        Function ShowMessage(ByVal a_text As String, ByVal a_caption As String, ByVal a_buttons As MessageBoxButtons, ByVal a_icon As MessageBoxIcon, ByVal a_defaultButton As MessageBoxDefaultButton) As DialogResult
    End Interface

    Public Interface ICommunicationItemEventArgs
        ReadOnly Property Item() As String
        ReadOnly Property ResponseCode() As Byte()
        ReadOnly Property ResponseCodeText() As String
        ReadOnly Property ResponseCodeClass() As Integer
    End Interface

    Public Interface IReadItemEventArgs
        Inherits ICommunicationItemEventArgs
        ReadOnly Property Value() As String
        ReadOnly Property IntValue() As Integer
        ReadOnly Property DoubleValue() As Double
    End Interface

    Public Delegate Sub ReadAsyncEventHandler(ByVal a_args As IReadItemEventArgs)
    Public Delegate Sub CommunicationItemEventHandler(ByVal a_args As ICommunicationItemEventArgs)

    Public Interface ICommunication
        Sub openConnection(Optional ByVal a_validate As TValidateType = TValidateType.vt_not_specified)
        Sub closeConnection()
        Sub abortAllAsync()
        Sub readAsync(ByVal a_item As String)
        Sub readAsyncGroup(ByVal a_items() As String)
        Sub writeAsync(ByVal a_item As String, ByVal a_value As String)
        Event ReadAsyncEvent As ReadAsyncEventHandler
        Event WriteAsyncEvent As CommunicationItemEventHandler
        Event ErrorAsyncEvent As CommunicationItemEventHandler
    End Interface

    Public Delegate Sub UpdateDataEventHandler(ByVal sender As Object, ByVal e As EventArgs)
    Public Delegate Sub OpenDTMFunctionNodeRequestedEventHandler(ByVal sender As Object, ByVal e As EventArgs)
    Public Delegate Sub ReadWriteRequestedEventHandler(ByVal sender As Object, ByVal e As EventArgs)

    Public Interface IExternGUIControl
        ReadOnly Property ExternControl() As Control
        Property Locked() As Boolean
        Function Close() As Boolean
        Sub SetLanguage(ByVal a_strLanguage As String)
        Sub UpdateDataFromExternalControl(ByVal a_parameters() As IFunctionArgument, ByVal a_env As IAppEnvironment)
        Sub UpdateDataToExternalControl(ByVal a_parameters() As IFunctionArgument, ByVal a_env As IAppEnvironment)
        Sub OperationCompleted(ByVal a_Result As AsyncOperationResult)
        Event updateDataEvent As UpdateDataEventHandler
        Event OpenDTMFunctionNodeRequestedEvent As OpenDTMFunctionNodeRequestedEventHandler
        Event ReadWriteRequestedEvent As ReadWriteRequestedEventHandler
    End Interface

End Namespace
