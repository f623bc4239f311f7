Namespace GUI.Controls
''' <summary>
''' One simulation value: its parameter control with a start/stop button beneath. The button
''' raises KeyPressed and a change of the entry by the user raises DataChangedByUser, each with
''' this control as sender.
''' </summary>
Public Class CSimulationParamControl
    Inherits System.Windows.Forms.UserControl

    Public WithEvents ParamCtr As JALDETO.GUI.Controls.CParameterControl
    Public WithEvents SimulationButton As JALDETO.GUI.Controls.CJaldetoButton

    Public ArgsId As Integer
    Public UserDefinedCaption As String = ""
    Public SimCmd As IKS.DTM.PrivateFunctions.IFunctionArgument
    Public Continuously As Boolean

    Public Event KeyPressed(ByVal sender As CSimulationParamControl)
    Public Event DataChangedByUser(ByVal sender As CSimulationParamControl)

    Public Sub New()
        MyBase.New()

        Me.ParamCtr = New JALDETO.GUI.Controls.CParameterControl
        Me.ParamCtr.Location = New System.Drawing.Point(0, 0)
        Me.ParamCtr.Size = New System.Drawing.Size(480, 24)
        Me.SimulationButton = New JALDETO.GUI.Controls.CJaldetoButton
        Me.SimulationButton.Location = New System.Drawing.Point(0, 30)
        Me.SimulationButton.Size = New System.Drawing.Size(112, 24)
        Me.SimulationButton.Text = "Start"
        Me.Controls.Add(Me.ParamCtr)
        Me.Controls.Add(Me.SimulationButton)
        Me.Name = "CSimulationParamControl"
        Me.Size = New System.Drawing.Size(600, 60)
    End Sub

    Private Sub SimulationButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SimulationButton.Click
        RaiseEvent KeyPressed(Me)
    End Sub

    Private Sub ParamCtr_DataChangedByUser(ByVal sender As JALDETO.GUI.Controls.CParameterControl) Handles ParamCtr.DataChangedByUser
        RaiseEvent DataChangedByUser(Me)
    End Sub

End Class
End Namespace
