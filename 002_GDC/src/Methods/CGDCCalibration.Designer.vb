Namespace Methods
    Partial Friend Class CGDCCalibration
        Inherits JALDETO.GUI.CJaldetoAuxGUIMethod

#Region " Windows-Formulardesigner-generierter Code "

        'Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
        'Das Bearbeiten dieser Prozedur erfolgt mit dem Windows-Formulardesigner.  
        'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
        Private components As System.ComponentModel.IContainer

        Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
                CloseCommunication()
            End If
            MyBase.Dispose(disposing)
        End Sub

        Friend WithEvents ParamPanel As System.Windows.Forms.Panel

        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
            Me.ParamPanel = New System.Windows.Forms.Panel()
            Me.SuspendLayout()
            '
            'CJaldetoProgressBar1
            '
            Me.CJaldetoProgressBar1.Location = New System.Drawing.Point(0, 264)
            '
            'ParamPanel
            '
            Me.ParamPanel.AutoScroll = True
            Me.ParamPanel.Dock = System.Windows.Forms.DockStyle.Fill
            Me.ParamPanel.Location = New System.Drawing.Point(0, 35)
            Me.ParamPanel.Name = "ParamPanel"
            Me.ParamPanel.Size = New System.Drawing.Size(600, 229)
            Me.ParamPanel.TabIndex = 5
            '
            'CGDCCalibration
            '
            Me.AutoScroll = True
            Me.AutoScrollMinSize = New System.Drawing.Size(600, 263)
            Me.Controls.Add(Me.ParamPanel)
            Me.Name = "CGDCCalibration"
            Me.Size = New System.Drawing.Size(600, 314)
            Me.Controls.SetChildIndex(Me.CJaldetoProgressBar1, 0)
            Me.Controls.SetChildIndex(Me.ParamPanel, 0)
            Me.ResumeLayout(False)

        End Sub

#End Region

    End Class

End Namespace
