' Builds the main HART DTM object that COM hosts create through the fixed class, interface and
' event IDs. The constructor hands the directory holding this assembly to the base prototype, and
' the About dialog override shows the assembly's four-part version.
Imports IKS.DTM.FDT

<ComClass("FCE79DD2-6946-4C6D-B8E4-550A3F2E16CE", "E116336E-21DF-46EB-8E17-E89A0627F3CC", "66D9AF14-9C51-4F00-9A3D-D0E4E808E89E")> _
Public Class CDtmMain
    Inherits DtmMainLib.DtmMain.CDtmMainPrototypeHART

#Region "COM registration"
    Public Const ClassId As String = "FCE79DD2-6946-4C6D-B8E4-550A3F2E16CE"
    Public Const InterfaceId As String = "E116336E-21DF-46EB-8E17-E89A0627F3CC"
    Public Const EventsId As String = "66D9AF14-9C51-4F00-9A3D-D0E4E808E89E"
    Public Const ProgIdId As String = "ha45d903_1_00.CDtmMain"
#End Region

    Sub New()
        ' The path is computed in a shared function because it must exist before the base
        ' constructor runs.
        MyBase.New(GetInstallationPath(), False)
    End Sub

    ''' <summary>
    ''' Gets the installation path
    ''' </summary>
    ''' <returns>Installation path</returns>
    Private Shared Function GetInstallationPath() As String
        Dim uri As New Uri(System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Assembly.CodeBase)
        Return System.IO.Path.GetDirectoryName(uri.LocalPath)
    End Function

    ''' <summary>
    ''' Shows an AboutBox with version information
    ''' </summary>
    Overrides Sub AboutDialog()
        Dim versionText As String = "IKS DTM Version: "
        ' Without a runtime context no version is appended, so the box shows only the label.
        If Me.RTContext IsNot Nothing Then
            Dim vers As Version = System.Reflection.Assembly.GetAssembly(Me.GetType()).GetName().Version
            If vers IsNot Nothing Then
                versionText &= String.Format("{0}.{1}.{2}.{3}", vers.Major, vers.Minor, vers.Build, vers.Revision)
            Else
                versionText &= "not yet accessible"
            End If
        End If
        MessageBox.Show(versionText, "About IKS DTM")
    End Sub

End Class
