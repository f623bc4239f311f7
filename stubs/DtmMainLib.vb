' Stand-in for the DTM framework's main library (DtmMainLib): the base of a HART DTM's main
' object and the ActiveX base of its GUI control, as far as the DTM part uses them.
Namespace DtmMainLib.DtmMain

    Public MustInherit Class CDtmMainPrototypeHART

        Private ReadOnly m_InstallationPath As String
        Protected Sub New(ByVal a_installationPath As String, ByVal a_flag As Boolean)
            m_InstallationPath = a_installationPath
        End Sub

        ''' <summary>The DTM's install folder, handed in by the derived DTM.</summary>
        Public ReadOnly Property InstallationPath() As String
            Get
                Return m_InstallationPath
            End Get
        End Property

        ''' <summary>The runtime context the frame sets once the DTM is initialised.</summary>
        Public Property RTContext() As Object

        Public Overridable Sub AboutDialog()
            MessageBox.Show(Me.GetType().FullName, "About")
        End Sub
    End Class

End Namespace

Namespace DtmMainLib.GUI

    Public Class CJaldetoActiveXInterface
        Inherits UserControl
    End Class

End Namespace
