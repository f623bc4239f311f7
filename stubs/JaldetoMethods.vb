' Stand-in for the DTM framework's method bases (JALDETO.GUI.CJaldetoAuxPrivateGUIComm and
' CJaldetoAuxGUIMethod): a panel the frame shows, with the function arguments, the environment,
' the translator and the device communication, and for the wizard methods the wizard bar.
Imports IKS.DTM.PrivateFunctions

Namespace JALDETO.GUI

    ''' <summary>The function arguments of a method: used like an array of IFunctionArgument.</summary>
    Public Class CFunctionArguments
        Implements IEnumerable

        Private ReadOnly m_Args() As IFunctionArgument

        Public Sub New(ByVal a_Args() As IFunctionArgument)
            m_Args = If(a_Args, New IFunctionArgument() {})
        End Sub

        Default Public ReadOnly Property Item(ByVal a_index As Integer) As IFunctionArgument
            Get
                Return m_Args(a_index)
            End Get
        End Property

        Public ReadOnly Property Length() As Integer
            Get
                Return m_Args.Length
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_Args.GetEnumerator()
        End Function

        Public Shared Widening Operator CType(ByVal a_Args As CFunctionArguments) As IFunctionArgument()
            Return a_Args.m_Args
        End Operator
    End Class

    ''' <summary>The items of the reads and writes still waiting for their answer.</summary>
    Public Class CTransactionCounter
        Public Enum eTransactionType
            READ
            WRITE
        End Enum

        Private ReadOnly m_Pending As New List(Of KeyValuePair(Of String, eTransactionType))

        Public Sub Add(ByVal a_Item As String, ByVal a_Type As eTransactionType)
            SyncLock m_Pending
                m_Pending.Add(New KeyValuePair(Of String, eTransactionType)(a_Item, a_Type))
            End SyncLock
        End Sub

        Public Function Contains(ByVal a_Item As String, ByVal a_Type As eTransactionType) As Boolean
            SyncLock m_Pending
                Return m_Pending.Contains(New KeyValuePair(Of String, eTransactionType)(a_Item, a_Type))
            End SyncLock
        End Function

        ''' <summary>Takes the item's first pending transaction away; True when it was there.</summary>
        Public Function Remove(ByVal a_Item As String, ByVal a_Type As eTransactionType) As Boolean
            SyncLock m_Pending
                Return m_Pending.Remove(New KeyValuePair(Of String, eTransactionType)(a_Item, a_Type))
            End SyncLock
        End Function

        Public ReadOnly Property Count() As Integer
            Get
                SyncLock m_Pending
                    Return m_Pending.Count
                End SyncLock
            End Get
        End Property
    End Class

    Public Class CJaldetoAuxPrivateGUIComm
        Inherits UserControl
        Implements IExternGUIControl

        Protected ReadOnly CaptionLabel As New Label With {.Dock = DockStyle.Top, .Height = 35, .Font = New Font(FontFamily.GenericSansSerif, 11, FontStyle.Bold), .TextAlign = ContentAlignment.MiddleLeft, .Visible = False}
        Private m_FunctionArguments As New CFunctionArguments(Nothing)
        Private m_AppEnvironment As IAppEnvironment
        Private m_Translator As CJaldetoPrivateGUITranslator
        Private m_Communication As IKS.DTM.PrivateFunctions.ICommunication
        Private ReadOnly m_Counter As New CTransactionCounter
        ''' <summary>The UI thread's context: the device's answers are handed on there, in order.</summary>
        Private ReadOnly m_UIContext As Threading.SynchronizationContext = Threading.SynchronizationContext.Current

        Public Event updateDataEvent As UpdateDataEventHandler Implements IExternGUIControl.updateDataEvent
        Public Event OpenDTMFunctionNodeRequestedEvent As OpenDTMFunctionNodeRequestedEventHandler Implements IExternGUIControl.OpenDTMFunctionNodeRequestedEvent
        Public Event ReadWriteRequestedEvent As ReadWriteRequestedEventHandler Implements IExternGUIControl.ReadWriteRequestedEvent
        ''' <summary>Raised on the UI thread when the last counted read or write has its answer.</summary>
        Public Event CommTransactionsFinished()
        Public Event UpdateDataToExternalControlFinished()

        Public Sub New()
            Size = New Size(600, 450)
            Controls.Add(CaptionLabel)
        End Sub

        Public Sub New(ByVal a_args() As IFunctionArgument, ByVal a_env As IAppEnvironment)
            Me.New()
            m_FunctionArguments = New CFunctionArguments(a_args)
            m_AppEnvironment = a_env
            m_Translator = New CJaldetoPrivateGUITranslator(a_env)
            AttachCommunication(a_env.Communication)
        End Sub

        Public ReadOnly Property FunctionArguments() As CFunctionArguments
            Get
                Return m_FunctionArguments
            End Get
        End Property

        Public ReadOnly Property AppEnvironment() As IAppEnvironment
            Get
                Return m_AppEnvironment
            End Get
        End Property

        Public ReadOnly Property Translator() As CJaldetoPrivateGUITranslator
            Get
                Return m_Translator
            End Get
        End Property

        ''' <summary>The environment's communication; Nothing when the frame is offline.</summary>
        Public ReadOnly Property ICommunication() As IKS.DTM.PrivateFunctions.ICommunication
            Get
                Return m_Communication
            End Get
        End Property

        Public Property Caption() As String
            Get
                Return CaptionLabel.Text
            End Get
            Set(ByVal value As String)
                CaptionLabel.Text = value
                CaptionLabel.Visible = value <> ""
            End Set
        End Property

        Public Property TranslatorKey() As String = ""

        Public Property Locked() As Boolean Implements IExternGUIControl.Locked

        Public Overridable ReadOnly Property ExternControl() As Control Implements IExternGUIControl.ExternControl
            Get
                Return Me
            End Get
        End Property

        Private Sub AttachCommunication(ByVal a_Communication As IKS.DTM.PrivateFunctions.ICommunication)
            If a_Communication Is m_Communication Then Exit Sub
            DetachCommunication()
            m_Communication = a_Communication
            If m_Communication Is Nothing Then Exit Sub
            AddHandler m_Communication.ReadAsyncEvent, AddressOf OnReadAsyncEvent
            AddHandler m_Communication.WriteAsyncEvent, AddressOf OnWriteAsyncEvent
            AddHandler m_Communication.ErrorAsyncEvent, AddressOf OnErrorAsyncEvent
        End Sub

        Private Sub OnReadAsyncEvent(ByVal a_args As IReadItemEventArgs)
            HandOn(Sub() ICommunication_ReadAsyncEvent(a_args))
        End Sub

        Private Sub OnWriteAsyncEvent(ByVal a_args As ICommunicationItemEventArgs)
            HandOn(Sub() ICommunication_WriteAsyncEvent(a_args))
        End Sub

        Private Sub OnErrorAsyncEvent(ByVal a_args As ICommunicationItemEventArgs)
            HandOn(Sub() ICommunication_ErrorAsyncEvent(a_args))
        End Sub

        Private Sub HandOn(ByVal a_handler As Action)
            If m_UIContext Is Nothing Then
                a_handler()
            Else
                m_UIContext.Post(Sub(state) a_handler(), Nothing)
            End If
        End Sub

        Private Sub DetachCommunication()
            If m_Communication Is Nothing Then Exit Sub
            RemoveHandler m_Communication.ReadAsyncEvent, AddressOf OnReadAsyncEvent
            RemoveHandler m_Communication.WriteAsyncEvent, AddressOf OnWriteAsyncEvent
            RemoveHandler m_Communication.ErrorAsyncEvent, AddressOf OnErrorAsyncEvent
            m_Communication = Nothing
        End Sub

        Public Sub ReadFromDevice(ByVal a_arg As IFunctionArgument)
            Transact(New IFunctionArgument() {a_arg}, CTransactionCounter.eTransactionType.READ)
        End Sub

        Public Sub ReadFromDevice(ByVal a_args() As IFunctionArgument)
            Transact(a_args, CTransactionCounter.eTransactionType.READ)
        End Sub

        Public Sub WriteToDevice(ByVal a_arg As IFunctionArgument)
            Transact(New IFunctionArgument() {a_arg}, CTransactionCounter.eTransactionType.WRITE)
        End Sub

        Public Sub WriteToDevice(ByVal a_args() As IFunctionArgument)
            Transact(a_args, CTransactionCounter.eTransactionType.WRITE)
        End Sub

        ''' <summary>Reads or writes every argument that has a CommunicationItem, counting each.</summary>
        Private Sub Transact(ByVal a_args() As IFunctionArgument, ByVal a_Type As CTransactionCounter.eTransactionType)
            If m_Communication Is Nothing Then Exit Sub
            For Each arg As IFunctionArgument In a_args
                If arg Is Nothing OrElse String.IsNullOrEmpty(arg.CommunicationItem) Then Continue For
                m_Counter.Add(arg.CommunicationItem, a_Type)
                If a_Type = CTransactionCounter.eTransactionType.READ Then
                    m_Communication.readAsync(arg.CommunicationItem)
                Else
                    m_Communication.writeAsync(arg.CommunicationItem, arg.Value)
                End If
            Next
        End Sub

        ''' <summary>True while a counted transaction of that type waits for the item's answer.</summary>
        Public Function CommItemInCounter(ByVal a_Item As String, ByVal a_Type As CTransactionCounter.eTransactionType) As Boolean
            Return m_Counter.Contains(a_Item, a_Type)
        End Function

        ''' <summary>Puts the read value into every argument with that item and counts the answer.</summary>
        Protected Overridable Sub ICommunication_ReadAsyncEvent(ByVal a_args As IReadItemEventArgs)
            If InvokeRequired Then
                Invoke(New ReadAsyncEventHandler(AddressOf ICommunication_ReadAsyncEvent), a_args)
                Exit Sub
            End If
            If Not m_Counter.Contains(a_args.Item, CTransactionCounter.eTransactionType.READ) Then Exit Sub
            For Each arg As IFunctionArgument In m_FunctionArguments
                If arg.CommunicationItem = a_args.Item Then arg.Value = a_args.Value
            Next
            Answered(a_args.Item, CTransactionCounter.eTransactionType.READ)
        End Sub

        Protected Overridable Sub ICommunication_WriteAsyncEvent(ByVal a_args As ICommunicationItemEventArgs)
            If InvokeRequired Then
                Invoke(New CommunicationItemEventHandler(AddressOf ICommunication_WriteAsyncEvent), a_args)
                Exit Sub
            End If
            Answered(a_args.Item, CTransactionCounter.eTransactionType.WRITE)
        End Sub

        Protected Overridable Sub ICommunication_ErrorAsyncEvent(ByVal a_args As ICommunicationItemEventArgs)
            If InvokeRequired Then
                Invoke(New CommunicationItemEventHandler(AddressOf ICommunication_ErrorAsyncEvent), a_args)
                Exit Sub
            End If
            If Not Answered(a_args.Item, CTransactionCounter.eTransactionType.READ) Then Answered(a_args.Item, CTransactionCounter.eTransactionType.WRITE)
        End Sub

        Private Function Answered(ByVal a_Item As String, ByVal a_Type As CTransactionCounter.eTransactionType) As Boolean
            If Not m_Counter.Remove(a_Item, a_Type) Then Return False
            If m_Counter.Count = 0 Then RaiseEvent CommTransactionsFinished()
            Return True
        End Function

        Public Sub RaiseUpdateDataEvent()
            RaiseEvent updateDataEvent(Me, EventArgs.Empty)
        End Sub

        ''' <summary>The frame hands in its data; the communication may have come or gone.</summary>
        Public Overridable Sub UpdateDataToExternalControl(ByVal a_parameters() As IFunctionArgument, ByVal a_env As IAppEnvironment) Implements IExternGUIControl.UpdateDataToExternalControl
            If a_env IsNot Nothing Then
                m_AppEnvironment = a_env
                AttachCommunication(a_env.Communication)
            End If
            RaiseEvent UpdateDataToExternalControlFinished()
        End Sub

        ''' <summary>The frame takes the method's data: each argument's value goes to its parameter.</summary>
        Public Overridable Sub UpdateDataFromExternalControl(ByVal a_parameters() As IFunctionArgument, ByVal a_env As IAppEnvironment) Implements IExternGUIControl.UpdateDataFromExternalControl
            If a_parameters Is Nothing Then Exit Sub
            For i As Integer = 0 To Math.Min(a_parameters.Length, m_FunctionArguments.Length) - 1
                If a_parameters(i) IsNot m_FunctionArguments(i) Then a_parameters(i).Value = m_FunctionArguments(i).Value
            Next
        End Sub

        Public Overridable Function Close() As Boolean Implements IExternGUIControl.Close
            DetachCommunication()
            Return True
        End Function

        ''' <summary>Translates the caption and every registered control.</summary>
        Public Overridable Sub SetLanguage(ByVal a_strLanguage As String) Implements IExternGUIControl.SetLanguage
            If m_Translator Is Nothing Then Exit Sub
            m_Translator.RunTranslation(a_strLanguage)
            If TranslatorKey <> "" Then Caption = m_Translator.GetEntry(TranslatorKey)
        End Sub

        Public Overridable Sub OperationCompleted(ByVal a_Result As AsyncOperationResult) Implements IExternGUIControl.OperationCompleted
        End Sub
    End Class

    ''' <summary>A method with the wizard bar; its buttons call StateChanged.</summary>
    Public Class CJaldetoAuxGUIMethod
        Inherits CJaldetoAuxPrivateGUIComm

        Protected WithEvents CJaldetoProgressBar1 As New Controls.CJaldetoProgressBar

        Public Sub New()
            MyBase.New()
            Controls.Add(CJaldetoProgressBar1)
        End Sub

        Public Sub New(ByVal a_args() As IFunctionArgument, ByVal a_env As IAppEnvironment)
            MyBase.New(a_args, a_env)
            Controls.Add(CJaldetoProgressBar1)
            Translator.RegisterCtrl(CJaldetoProgressBar1.BackButton)
            Translator.RegisterCtrl(CJaldetoProgressBar1.NextButton)
            Translator.RegisterCtrl(CJaldetoProgressBar1.CancelButton)
        End Sub

        Public Property Steps() As Integer
            Get
                Return CJaldetoProgressBar1.Steps
            End Get
            Set(ByVal value As Integer)
                CJaldetoProgressBar1.Steps = value
            End Set
        End Property

        Public Property State() As Integer
            Get
                Return CJaldetoProgressBar1.State
            End Get
            Set(ByVal value As Integer)
                CJaldetoProgressBar1.State = value
            End Set
        End Property

        Protected Overridable Sub StateChanged(ByVal sender As Controls.CJaldetoButton, ByVal NewState As Integer)
        End Sub

        Private Sub CJaldetoProgressBar1_StateChanged(ByVal sender As Controls.CJaldetoButton, ByVal NewState As Integer) Handles CJaldetoProgressBar1.StateChanged
            StateChanged(sender, NewState)
        End Sub
    End Class

End Namespace
