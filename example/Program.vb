' The host's part: does what the FDT frame and the DTM framework do with the DTM and GDCLib, and
' no more. Modes:
'   dtm                                  register the DTM, create CDtmMain, show CDtmGUIControl
'   function NAME ARGFILE                call a GDCLib function by name
'   method CLASS ARGFILE [DEVICEFILE]    show a GDCLib method talking to the device
'   control CLASS [NAME=VALUE ...]       show a GDCLib control with those property settings
' Options before the mode: --lang en|de, --action Online|Offline|VerifyOnline|None.
Imports System.IO
Imports System.Reflection
Imports IKS.DTM.PrivateFunctions
Imports IKS.DTM.FDT.Runtime
Imports HostStandIns

Public Module Program

    Private ReadOnly LibFolder As String = Path.GetDirectoryName(GetType(Program).Assembly.Location)

    <STAThread()>
    Public Function Main(ByVal a_args() As String) As Integer
        Dim env As New CAppEnvironment With {.AppPath = LibFolder}
        Dim args As New List(Of String)(a_args)
        While args.Count >= 2 AndAlso args(0).StartsWith("--")
            If args(0) = "--lang" Then env.Language = args(1)
            If args(0) = "--action" Then env.CurrentAction = CType([Enum].Parse(GetType(TCurrentAction), args(1), True), TCurrentAction)
            args.RemoveRange(0, 2)
        End While
        If args.Count = 0 Then
            Console.WriteLine("usage: Example [--lang en|de] [--action ACTION] dtm | function NAME ARGFILE | method CLASS ARGFILE [DEVICEFILE] | control CLASS [NAME=VALUE ...]")
            Return 2
        End If
        Select Case args(0)
            Case "dtm"
                RunDtm()
            Case "function"
                RunFunction(args(1), CFunctionArgument.ReadFile(args(2)), env)
            Case "method"
                If args.Count > 3 Then env.Communication = New CDeviceCommunication(args(3))
                RunMethod(args(1), CFunctionArgument.ReadFile(args(2)), env)
            Case "control"
                RunControl(args(1), args.GetRange(2, args.Count - 2))
            Case Else
                Console.WriteLine("unknown mode " & args(0))
                Return 2
        End Select
        Return 0
    End Function

    Private Sub PrintCatalogue()
        Console.WriteLine("FDT catalogue:")
        For Each entry In CRTRegisterServices.Catalogue()
            Console.WriteLine("  " & entry.Key & " " & entry.Value.ToString())
        Next
    End Sub

    ''' <summary>Installer registration, the frame's DTM object and its GUI control.</summary>
    Private Sub RunDtm()
        ha45d903_1_00.CDtmGUIControl.RegisterFunction(GetType(ha45d903_1_00.CDtmGUIControl))
        PrintCatalogue()
        Dim dtm As New ha45d903_1_00.CDtmMain
        Console.WriteLine("install folder: " & dtm.InstallationPath)
        Console.WriteLine("About without runtime context:")
        dtm.AboutDialog()
        dtm.RTContext = New Object
        Console.WriteLine("About with runtime context:")
        dtm.AboutDialog()
        Dim gui As New ha45d903_1_00.CDtmGUIControl
        Console.WriteLine("GUI control assembly: " & gui.AssemblyName)
        ShowInWindow(gui, "CDtmGUIControl", Nothing)
        ha45d903_1_00.CDtmGUIControl.UnregisterFunction(GetType(ha45d903_1_00.CDtmGUIControl))
        PrintCatalogue()
    End Sub

    Private Function GdcLib() As Assembly
        Return Assembly.LoadFrom(Path.Combine(LibFolder, "GDCLib.dll"))
    End Function

    Private Sub PrintArguments(ByVal a_args() As IFunctionArgument)
        For i As Integer = 0 To a_args.Length - 1
            Dim a As IFunctionArgument = a_args(i)
            Console.WriteLine(String.Format("  [{0}] ID={1} Value={2} Flags={3} Tree={4}{5}", i, a.ID, a.Value, a.ParameterFlags, a.TreeItemFlags, If(a.ErrorMessage <> "", " Error=" & a.ErrorMessage, "")))
        Next
    End Sub

    ''' <summary>Finds the Public Shared function by name, as the framework does, and calls it.</summary>
    Private Sub RunFunction(ByVal a_name As String, ByVal a_args() As IFunctionArgument, ByVal a_env As IAppEnvironment)
        For Each t As Type In GdcLib().GetTypes()
            Dim m As MethodInfo = t.GetMethod(a_name, BindingFlags.Public Or BindingFlags.Static)
            If m Is Nothing Then Continue For
            ' A helper such as leap_year takes plain values: the arguments' values in order.
            Dim ps() As ParameterInfo = m.GetParameters()
            Try
                Dim values() As Object = If(ps.Length = 2 AndAlso ps(0).ParameterType Is GetType(IFunctionArgument()), New Object() {a_args, a_env}, Array.ConvertAll(ps, Function(p) Convert.ChangeType(a_args(p.Position).Value, p.ParameterType, Globalization.CultureInfo.InvariantCulture)))
                Console.WriteLine(t.FullName & "." & a_name & " returned: " & Convert.ToString(m.Invoke(Nothing, values)))
            Catch ex As Exception
                Console.WriteLine(t.FullName & "." & a_name & " threw: " & If(ex.InnerException, ex).Message)
            End Try
            PrintArguments(a_args)
            Exit Sub
        Next
        Console.WriteLine("no function " & a_name)
    End Sub

    ''' <summary>Creates the method with the arguments and environment and shows it.</summary>
    Private Sub RunMethod(ByVal a_class As String, ByVal a_args() As IFunctionArgument, ByVal a_env As CAppEnvironment)
        Dim method As IExternGUIControl = CType(Activator.CreateInstance(GdcLib().GetType("GDC." & a_class, True), a_args, a_env), IExternGUIControl)
        AddHandler method.updateDataEvent, Sub(sender, e)
                                               method.UpdateDataFromExternalControl(a_args, a_env)
                                               Console.WriteLine("update from " & a_class & ":")
                                               PrintArguments(a_args)
                                           End Sub
        ShowInWindow(method.ExternControl, a_class, method, a_args, a_env)
    End Sub

    ''' <summary>Creates a control that takes no arguments and sets its properties by name.</summary>
    Private Sub RunControl(ByVal a_class As String, ByVal a_settings As List(Of String))
        Dim ctrl As Control = CType(Activator.CreateInstance(GdcLib().GetType("GDC." & a_class, True)), Control)
        For Each setting As String In a_settings
            Dim parts() As String = setting.Split("="c)
            Dim p As PropertyInfo = ctrl.GetType().GetProperty(parts(0))
            Dim value As Object = If(p.PropertyType.IsEnum, [Enum].Parse(p.PropertyType, parts(1), True), Convert.ChangeType(parts(1), p.PropertyType, Globalization.CultureInfo.InvariantCulture))
            p.SetValue(ctrl, value, Nothing)
        Next
        ShowInWindow(ctrl, a_class, Nothing)
    End Sub

    Private Sub ShowInWindow(ByVal a_ctrl As Control, ByVal a_title As String, ByVal a_method As IExternGUIControl, Optional ByVal a_args() As IFunctionArgument = Nothing, Optional ByVal a_env As CAppEnvironment = Nothing)
        Dim form As New Form With {.Text = a_title, .Size = New Size(Math.Max(a_ctrl.Width + 20, 500), a_ctrl.Height + 80)}
        a_ctrl.Dock = DockStyle.Fill
        form.Controls.Add(a_ctrl)
        If a_method IsNot Nothing Then
            Dim language As New ComboBox With {.Dock = DockStyle.Top, .DropDownStyle = ComboBoxStyle.DropDownList}
            language.Items.AddRange(New Object() {"en", "de"})
            language.SelectedItem = a_env.Language
            AddHandler language.SelectedIndexChanged, Sub()
                                                          a_env.Language = CStr(language.SelectedItem)
                                                          Console.WriteLine("language: " & a_env.Language)
                                                          a_method.SetLanguage(a_env.Language)
                                                      End Sub
            form.Controls.Add(language)
            AddHandler form.Shown, Sub() a_method.UpdateDataToExternalControl(a_args, a_env)
            AddHandler form.FormClosing, Sub(sender, e)
                                             e.Cancel = Not a_method.Close()
                                             Console.WriteLine("close " & If(e.Cancel, "refused", "accepted"))
                                         End Sub
        End If
        Application.Run(form)
    End Sub

End Module
