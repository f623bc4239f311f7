' What the frame does in the tests: an environment that records each message and answers it from a
' queue, argument lists, and the framework's call of a GDCLib function by name.
Imports System.IO
Imports System.Reflection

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
