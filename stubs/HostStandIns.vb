' Stand-ins for what the FDT frame hands to the DTM: the function arguments, the application
' environment and the device behind ICommunication. The example host and the tests use them.
Imports System.IO
Imports System.Threading
Imports IKS.DTM.PrivateFunctions

Namespace HostStandIns

    ''' <summary>One function argument. IntValue and DoubleValue read and write the text in Value.</summary>
    Public Class CFunctionArgument
        Implements IFunctionArgument

        Private m_Value As String = ""

        Public Property ID() As String = "" Implements IFunctionArgument.ID
        Public Property Name() As String = "" Implements IFunctionArgument.Name
        Public Property DefaultValue() As String = "" Implements IFunctionArgument.DefaultValue
        Public Property CommunicationItem() As String = "" Implements IFunctionArgument.CommunicationItem
        Public Property ParameterFlags() As TParameterFlags Implements IFunctionArgument.ParameterFlags
        Public Property TreeItemFlags() As TTreeItemFlags Implements IFunctionArgument.TreeItemFlags
        Public Property ErrorMessage() As String = "" Implements IFunctionArgument.ErrorMessage

        Public Property Value() As String Implements IFunctionArgument.Value
            Get
                Return m_Value
            End Get
            Set(ByVal a_value As String)
                m_Value = If(a_value, "")
            End Set
        End Property

        Public Property DoubleValue() As Double Implements IFunctionArgument.DoubleValue
            Get
                Dim d As Double
                Double.TryParse(m_Value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d)
                Return d
            End Get
            Set(ByVal a_value As Double)
                m_Value = a_value.ToString("R", Globalization.CultureInfo.InvariantCulture)
            End Set
        End Property

        Public Property IntValue() As Integer Implements IFunctionArgument.IntValue
            Get
                Return CInt(Math.Round(Math.Max(Integer.MinValue, Math.Min(Integer.MaxValue, DoubleValue))))
            End Get
            Set(ByVal a_value As Integer)
                m_Value = a_value.ToString(Globalization.CultureInfo.InvariantCulture)
            End Set
        End Property

        ''' <summary>
        ''' Reads an argument file: one argument a line, tab-separated ID, Value, CommunicationItem,
        ''' Name, DefaultValue, ParameterFlags (names or number); trailing columns may be left out.
        ''' </summary>
        Public Shared Function ReadFile(ByVal a_path As String) As IFunctionArgument()
            Dim args As New List(Of IFunctionArgument)
            For Each line As String In File.ReadAllLines(a_path)
                If line = "" Then Continue For
                Dim cols() As String = line.Split(ControlChars.Tab)
                Dim arg As New CFunctionArgument
                arg.ID = cols(0)
                If cols.Length > 1 Then arg.Value = cols(1)
                If cols.Length > 2 Then arg.CommunicationItem = cols(2)
                If cols.Length > 3 Then arg.Name = cols(3)
                If cols.Length > 4 Then arg.DefaultValue = cols(4)
                If cols.Length > 5 Then arg.ParameterFlags = CType([Enum].Parse(GetType(TParameterFlags), cols(5)), TParameterFlags)
                args.Add(arg)
            Next
            Return args.ToArray()
        End Function
    End Class

    ''' <summary>
    ''' The frame's environment. ShowMessage writes caption, text and buttons to standard output;
    ''' with standard input redirected it takes the answer from the next line (a button's name,
    ''' none left: the default button), otherwise it shows a real message box.
    ''' </summary>
    Public Class CAppEnvironment
        Implements IAppEnvironment

        Public Property Language() As String = "en" Implements IAppEnvironment.Language
        Public Property AppPath() As String = "" Implements IAppEnvironment.AppPath
        Public Property CurrentAction() As TCurrentAction = TCurrentAction.Online Implements IAppEnvironment.CurrentAction
        Public Property PrivateDialogEnabled() As Boolean = True Implements IAppEnvironment.PrivateDialogEnabled
        Public Property Communication() As ICommunication Implements IAppEnvironment.Communication

        Public Overridable Function ShowMessage(ByVal a_text As String, ByVal a_caption As String, ByVal a_buttons As MessageBoxButtons, ByVal a_icon As MessageBoxIcon, ByVal a_defaultButton As MessageBoxDefaultButton) As DialogResult Implements IAppEnvironment.ShowMessage
            Dim choices() As DialogResult = ButtonsOf(a_buttons)
            Console.WriteLine("[message] " & a_caption & " | " & a_text.Replace(vbCrLf, " / ").Replace(vbLf, " / ") & " | " & String.Join("/", Array.ConvertAll(choices, Function(c) c.ToString())))
            Dim answer As DialogResult
            If Console.IsInputRedirected Then
                Dim line As String = Console.In.ReadLine()
                answer = choices(Math.Min(CInt(a_defaultButton) \ &H100, choices.Length - 1))
                If line IsNot Nothing Then [Enum].TryParse(line.Trim(), True, answer)
            Else
                answer = MessageBox.Show(a_text, a_caption, a_buttons, a_icon, a_defaultButton)
            End If
            Console.WriteLine("[answer] " & answer.ToString())
            Return answer
        End Function

        Private Shared Function ButtonsOf(ByVal a_buttons As MessageBoxButtons) As DialogResult()
            Select Case a_buttons
                Case MessageBoxButtons.OKCancel : Return {DialogResult.OK, DialogResult.Cancel}
                Case MessageBoxButtons.YesNo : Return {DialogResult.Yes, DialogResult.No}
                Case MessageBoxButtons.YesNoCancel : Return {DialogResult.Yes, DialogResult.No, DialogResult.Cancel}
                Case MessageBoxButtons.RetryCancel : Return {DialogResult.Retry, DialogResult.Cancel}
                Case MessageBoxButtons.AbortRetryIgnore : Return {DialogResult.Abort, DialogResult.Retry, DialogResult.Ignore}
                Case Else : Return {DialogResult.OK}
            End Select
        End Function
    End Class

    Friend Class CItemEventArgs
        Implements IReadItemEventArgs

        Private ReadOnly m_Item As String
        Private ReadOnly m_Value As New CFunctionArgument
        Private ReadOnly m_Code As Byte
        Private ReadOnly m_Text As String

        Friend Sub New(ByVal a_item As String, ByVal a_value As String, ByVal a_code As Byte, ByVal a_text As String)
            m_Item = a_item
            m_Value.Value = a_value
            m_Code = a_code
            m_Text = a_text
        End Sub

        Public ReadOnly Property Item() As String Implements ICommunicationItemEventArgs.Item
            Get
                Return m_Item
            End Get
        End Property
        Public ReadOnly Property ResponseCode() As Byte() Implements ICommunicationItemEventArgs.ResponseCode
            Get
                Return New Byte() {m_Code}
            End Get
        End Property
        Public ReadOnly Property ResponseCodeText() As String Implements ICommunicationItemEventArgs.ResponseCodeText
            Get
                Return m_Text
            End Get
        End Property
        Public ReadOnly Property ResponseCodeClass() As Integer Implements ICommunicationItemEventArgs.ResponseCodeClass
            Get
                Return If(m_Code = 0, 0, 1)
            End Get
        End Property
        Public ReadOnly Property Value() As String Implements IReadItemEventArgs.Value
            Get
                Return m_Value.Value
            End Get
        End Property
        Public ReadOnly Property IntValue() As Integer Implements IReadItemEventArgs.IntValue
            Get
                Return m_Value.IntValue
            End Get
        End Property
        Public ReadOnly Property DoubleValue() As Double Implements IReadItemEventArgs.DoubleValue
            Get
                Return m_Value.DoubleValue
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The device: a table of item, value and optional response code, read from a text file (one
    ''' item a line, tab-separated). Every request is answered on a worker thread after the call has
    ''' returned, in the order asked; a write stores the value; an unknown item answers with the
    ''' error event and response code 2; abortAllAsync drops what is still pending.
    ''' </summary>
    Public Class CDeviceCommunication
        Implements ICommunication

        Public Const UNKNOWN_ITEM_CODE As Byte = 2
        Private Const ANSWER_TIME As Integer = 20

        Private ReadOnly m_Values As New Dictionary(Of String, String)
        Private ReadOnly m_Codes As New Dictionary(Of String, Byte)
        Private ReadOnly m_Pending As New Queue(Of KeyValuePair(Of String, String))
        Private ReadOnly m_Lock As New Object
        Private m_Worker As Thread

        Public Event ReadAsyncEvent As ReadAsyncEventHandler Implements ICommunication.ReadAsyncEvent
        Public Event WriteAsyncEvent As CommunicationItemEventHandler Implements ICommunication.WriteAsyncEvent
        Public Event ErrorAsyncEvent As CommunicationItemEventHandler Implements ICommunication.ErrorAsyncEvent

        Public Sub New(ByVal a_deviceFile As String)
            For Each line As String In File.ReadAllLines(a_deviceFile)
                If line.Trim() = "" Then Continue For
                Dim cols() As String = line.Split(ControlChars.Tab)
                m_Values(cols(0)) = If(cols.Length > 1, cols(1), "")
                If cols.Length > 2 AndAlso cols(2) <> "" Then m_Codes(cols(0)) = CByte(cols(2))
            Next
        End Sub

        ''' <summary>True between openConnection and closeConnection.</summary>
        Public Property IsOpen() As Boolean

        Public Sub openConnection(Optional ByVal a_validate As TValidateType = TValidateType.vt_not_specified) Implements ICommunication.openConnection
            Console.WriteLine("[device] open connection")
            IsOpen = True
        End Sub

        Public Sub closeConnection() Implements ICommunication.closeConnection
            Console.WriteLine("[device] close connection")
            IsOpen = False
        End Sub

        Public Sub abortAllAsync() Implements ICommunication.abortAllAsync
            SyncLock m_Lock
                Console.WriteLine("[device] abort " & m_Pending.Count & " pending")
                m_Pending.Clear()
            End SyncLock
        End Sub

        Public Sub readAsync(ByVal a_item As String) Implements ICommunication.readAsync
            Enqueue(a_item, Nothing)
        End Sub

        Public Sub readAsyncGroup(ByVal a_items() As String) Implements ICommunication.readAsyncGroup
            For Each item As String In a_items
                Enqueue(item, Nothing)
            Next
        End Sub

        Public Sub writeAsync(ByVal a_item As String, ByVal a_value As String) Implements ICommunication.writeAsync
            Enqueue(a_item, If(a_value, ""))
        End Sub

        Private Sub Enqueue(ByVal a_item As String, ByVal a_value As String)
            SyncLock m_Lock
                Console.WriteLine("[device] " & If(a_value Is Nothing, "read " & a_item, "write " & a_item & " = " & a_value))
                m_Pending.Enqueue(New KeyValuePair(Of String, String)(a_item, a_value))
                If m_Worker Is Nothing Then
                    m_Worker = New Thread(AddressOf Work)
                    m_Worker.IsBackground = True
                    m_Worker.Start()
                End If
                Monitor.Pulse(m_Lock)
            End SyncLock
        End Sub

        Private Sub Work()
            Do
                Dim request As KeyValuePair(Of String, String)
                Dim known As Boolean, value As String = "", code As Byte = 0
                SyncLock m_Lock
                    While m_Pending.Count = 0
                        Monitor.Wait(m_Lock)
                    End While
                    request = m_Pending.Dequeue()
                    known = m_Values.ContainsKey(request.Key)
                    If known Then
                        If request.Value IsNot Nothing Then m_Values(request.Key) = request.Value
                        value = m_Values(request.Key)
                        If m_Codes.ContainsKey(request.Key) Then code = m_Codes(request.Key)
                    End If
                End SyncLock
                ' A device takes a moment for each answer.
                Thread.Sleep(ANSWER_TIME)
                If Not known Then
                    Console.WriteLine("[device] error " & request.Key & ": unknown item")
                    RaiseEvent ErrorAsyncEvent(New CItemEventArgs(request.Key, "", UNKNOWN_ITEM_CODE, "unknown item"))
                ElseIf request.Value Is Nothing Then
                    Console.WriteLine("[device] answer " & request.Key & " = " & value & If(code = 0, "", " (code " & code & ")"))
                    RaiseEvent ReadAsyncEvent(New CItemEventArgs(request.Key, value, code, If(code = 0, "success", "code " & code)))
                Else
                    Console.WriteLine("[device] written " & request.Key & If(code = 0, "", " (code " & code & ")"))
                    RaiseEvent WriteAsyncEvent(New CItemEventArgs(request.Key, value, code, If(code = 0, "success", "code " & code)))
                End If
            Loop
        End Sub
    End Class

End Namespace
