Imports System.Runtime.InteropServices
Imports IKS.DTM.FDT.Runtime

'A design-time control: View the form in Design mode and implement
' Stock and Custom properties, methods, and events.

<ComClass(CDtmGUIControl.ClassId, CDtmGUIControl.InterfaceId, CDtmGUIControl.EventsId)> _
Partial Public Class CDtmGUIControl
    Inherits DtmMainLib.GUI.CJaldetoActiveXInterface

#Region "COM registration"
    ''' <summary>
    ''' These GUIDs are the control's COM identity; changing any of them stops hosts and registry
    ''' entries that hold the old values from finding this control.
    ''' </summary>
    Public Const ClassId As String = "36BFE500-5A76-4B65-B75A-900C913C7C5F"
    Public Const InterfaceId As String = "D46DC337-25A5-4AD8-97F1-01C0C30CC5A6"
    Public Const EventsId As String = "A20F5AEA-97EE-493F-A521-E21AF74B51E0"
    Public Const ProgIdId As String = "ha45d903_1_00.CDtmGUIControl"
#End Region

    Public Sub New()
        MyBase.New()

        InitializeComponent()
    End Sub

    Public ReadOnly Property AssemblyName() As String
        Get
            'This the FQDN of the control. If it's not specified here then 
            'the control will not be instantiated correctly in the host application.
            AssemblyName = System.Reflection.Assembly.GetExecutingAssembly.ToString
        End Get
    End Property

#Region "COM registration"
    ''' <summary>
    ''' Runs when the assembly is registered for COM and enters the type in the FDT catalogue under
    ''' the HART protocol.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub RegisterFunction(ByVal t As Type)
        'Register DTM in FDT's Repository
        CRTRegisterServices.Register(t, CRTRegisterServices.RTCommProtocolId.crtProtocolHART)
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub UnregisterFunction(ByVal t As Type)
        'Unregister DTM from FDT's Repository
        CRTRegisterServices.Unregister(t)
    End Sub
#End Region

End Class
