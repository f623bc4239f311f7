' What the frame does in the tests: an environment that records each message and answers it from a
' queue, argument lists, and the framework's call of a GDCLib function by name.
Imports System.IO
Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Class TestEnvironment
    Inherits CAppEnvironment

    ''' <summary>Each message shown, as "caption|text".</summary>
    Public ReadOnly Messages As New List(Of String)
    Public ReadOnly Answers As New Queue(Of DialogResult)

    Public Sub New()
        AppPath = Path.GetDirectoryName(New Uri(GetType(GDC.Tools.CValidation).Assembly.CodeBase).LocalPath)
    End Sub

    Public Overrides Function ShowMessage(ByVal a_text As String, ByVal a_caption As String, ByVal a_buttons As MessageBoxButtons, ByVal a_icon As MessageBoxIcon, ByVal a_defaultButton As MessageBoxDefaultButton) As DialogResult
        Messages.Add(a_caption & "|" & a_text)
        If Answers.Count > 0 Then Return Answers.Dequeue()
        Return If(a_buttons = MessageBoxButtons.YesNo, DialogResult.Yes, DialogResult.OK)
    End Function
End Class

Friend Module TestHost

    ''' <summary>Arguments with these values, in order.</summary>
    Public Function Args(ByVal ParamArray a_values() As String) As IFunctionArgument()
        Return Array.ConvertAll(a_values, Function(v) CType(New CFunctionArgument With {.Value = v}, IFunctionArgument))
    End Function

    Public Function Arg(ByVal a_id As String, ByVal a_value As String, Optional ByVal a_item As String = "") As IFunctionArgument
        Return New CFunctionArgument With {.ID = a_id, .Value = a_value, .CommunicationItem = a_item}
    End Function

    ''' <summary>Calls GDCLib's Public Shared function by name, as the framework does.</summary>
    Public Function CallFunction(ByVal a_name As String, ByVal a_args() As IFunctionArgument, ByVal a_env As IAppEnvironment) As Object
        For Each t As Type In GetType(GDC.Tools.CValidation).Assembly.GetTypes()
            Dim m As MethodInfo = t.GetMethod(a_name, BindingFlags.Public Or BindingFlags.Static)
            If m IsNot Nothing Then Return m.Invoke(Nothing, New Object() {a_args, a_env})
        Next
        Throw New MissingMethodException(a_name)
    End Function
End Module

''' <summary>
''' The frame showing a GDCLib method: creates it by class name with the arguments and the
''' environment (with a device made of the given "item TAB value [TAB code]" lines), shows its
''' ExternControl and hands it the data; records every write the device receives.
''' </summary>
Friend Class MethodHost
    Implements IDisposable

    Public ReadOnly Env As New TestEnvironment
    Public ReadOnly Device As CDeviceCommunication
    Public ReadOnly Method As IExternGUIControl
    Public ReadOnly Arguments() As IFunctionArgument
    Public ReadOnly Writes As New List(Of String)
    Private ReadOnly m_Form As New Form

    Public Sub New(ByVal a_class As String, ByVal a_args() As IFunctionArgument, ParamArray a_device() As String)
        Arguments = a_args
        If a_device.Length > 0 Then
            Dim file As String = Path.GetTempFileName()
            IO.File.WriteAllLines(file, a_device)
            Device = New CDeviceCommunication(file)
            AddHandler Device.WriteAsyncEvent, Sub(e) SyncLockAdd(e.Item & "=" & DirectCast(e, IReadItemEventArgs).Value)
            Env.Communication = Device
        End If
        Method = CType(Activator.CreateInstance(GetType(GDC.Tools.CValidation).Assembly.GetType("GDC." & a_class, True), a_args, Env), IExternGUIControl)
        m_Form.Controls.Add(Method.ExternControl)
        m_Form.Show()
        Method.UpdateDataToExternalControl(a_args, Env)
    End Sub

    Private Sub SyncLockAdd(ByVal a_write As String)
        SyncLock Writes
            Writes.Add(a_write)
        End SyncLock
    End Sub

    ''' <summary>Pumps the UI until the condition holds, five seconds at most.</summary>
    Public Function WaitFor(ByVal a_condition As Func(Of Boolean), Optional ByVal a_seconds As Double = 5) As Boolean
        Dim until As Date = Now.AddSeconds(a_seconds)
        While Now < until
            Application.DoEvents()
            If a_condition() Then Return True
            Threading.Thread.Sleep(10)
        End While
        Return a_condition()
    End Function

    ''' <summary>Lets every pending answer arrive.</summary>
    Public Sub Settle()
        WaitFor(Function() False, 0.5)
    End Sub

    Public Function Find(Of T As Control)(ByVal a_name As String) As T
        Return DirectCast(Method.ExternControl.Controls.Find(a_name, True)(0), T)
    End Function

    Public Sub Click(ByVal a_name As String)
        Find(Of Button)(a_name).PerformClick()
        Application.DoEvents()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Device IsNot Nothing Then Device.abortAllAsync()
        m_Form.Dispose()
    End Sub
End Class
