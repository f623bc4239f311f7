Imports System.IO
Imports System.Reflection
Imports IKS.DTM.FDT.Runtime
Imports ha45d903_1_00

Public Class DtmTests

    <Fact>
    Public Sub RegisterAndUnregisterEnterAndRemoveTheHartDtm()
        CDtmGUIControl.RegisterFunction(GetType(CDtmGUIControl))
        Assert.Contains(New KeyValuePair(Of String, CRTRegisterServices.RTCommProtocolId)(GetType(CDtmGUIControl).FullName, CRTRegisterServices.RTCommProtocolId.crtProtocolHART), CRTRegisterServices.Catalogue())
        CDtmGUIControl.UnregisterFunction(GetType(CDtmGUIControl))
        Assert.DoesNotContain(GetType(CDtmGUIControl).FullName, Array.ConvertAll(CRTRegisterServices.Catalogue(), Function(e) e.Key))
    End Sub

    ''' <summary>Runs the About box and returns the text it showed, closing it from a timer.</summary>
    Private Shared Function AboutText(ByVal a_dtm As CDtmMain) As String
        Dim shown As String = Nothing
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   For Each f As Form In Application.OpenForms
                                       Dim field As FieldInfo = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                                       If field Is Nothing Then Continue For
                                       shown = f.Text & "|" & CStr(field.GetValue(f))
                                       timer.Stop()
                                       f.Close()
                                       Exit For
                                   Next
                               End Sub
        timer.Start()
        a_dtm.AboutDialog()
        Return shown
    End Function

    <Fact>
    Public Sub MainHandsItsFolderOnAndAboutShowsTheVersionOnceARuntimeContextIsSet()
        Dim dtm As New CDtmMain
        Assert.Equal(Path.GetDirectoryName(New Uri(GetType(CDtmMain).Assembly.CodeBase).LocalPath), dtm.InstallationPath)
        Assert.Equal("About IKS DTM|IKS DTM Version: ", AboutText(dtm))
        dtm.RTContext = New Object
        Assert.Equal("About IKS DTM|IKS DTM Version: " & GetType(CDtmMain).Assembly.GetName().Version.ToString(), AboutText(dtm))
    End Sub

    <Fact>
    Public Sub GuiControlIsShownAndGivesItsAssemblyName()
        Using form As New Form, gui As New CDtmGUIControl
            form.Controls.Add(gui)
            form.Show()
            Application.DoEvents()
            Assert.True(gui.Visible)
            Assert.Equal(GetType(CDtmGUIControl).Assembly.FullName, gui.AssemblyName)
        End Using
    End Sub

End Class
