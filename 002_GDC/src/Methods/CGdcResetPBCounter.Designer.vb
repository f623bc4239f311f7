Namespace Methods
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CGdcResetPBCounter
    Inherits JALDETO.GUI.CJaldetoAuxGUIMethod

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents Lbl_CounterReset As JALDETO.GUI.Controls.CJaldetoLabel

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Lbl_CounterReset = New JALDETO.GUI.Controls.CJaldetoLabel
        Me.CJaldetoButtonReset = New JALDETO.GUI.Controls.CJaldetoButton
        Me.SuspendLayout()
        '
        'CJaldetoProgressBar1
        '
        Me.CJaldetoProgressBar1.Location = New System.Drawing.Point(0, 88)
        Me.CJaldetoProgressBar1.Name = "CJaldetoProgressBar1"
        Me.CJaldetoProgressBar1.Visible = False
        '
        'Lbl_CounterReset
        '
        Me.Lbl_CounterReset.Caption = "Lbl_CounterReset"
        Me.Lbl_CounterReset.Location = New System.Drawing.Point(46, 61)
        Me.Lbl_CounterReset.Name = "Lbl_CounterReset"
        Me.Lbl_CounterReset.Size = New System.Drawing.Size(120, 16)
        Me.Lbl_CounterReset.TabIndex = 4
        Me.Lbl_CounterReset.TranslatorKey = "CAP_Tot_Reset"
        '
        'CJaldetoButtonReset
        '
        Me.CJaldetoButtonReset.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.CJaldetoButtonReset.Location = New System.Drawing.Point(190, 56)
        Me.CJaldetoButtonReset.Name = "CJaldetoButtonReset"
        Me.CJaldetoButtonReset.ParentBackColorWhite = False
        Me.CJaldetoButtonReset.Size = New System.Drawing.Size(112, 24)
        Me.CJaldetoButtonReset.TabIndex = 5
        Me.CJaldetoButtonReset.Text = "reset totalizer"
        Me.CJaldetoButtonReset.TranslatorKey = "CAP_Tot_Reset_execute"
        '
        'CGdcResetPBCounter
        '
        Me.Caption = "Reset Totalizer"
        Me.Controls.Add(Me.CJaldetoButtonReset)
        Me.Controls.Add(Me.Lbl_CounterReset)
        Me.Name = "CGdcResetPBCounter"
        Me.Size = New System.Drawing.Size(600, 160)
        Me.TranslatorKey = "CAP_Tot_Reset"
        Me.Controls.SetChildIndex(Me.Lbl_CounterReset, 0)
        Me.Controls.SetChildIndex(Me.CJaldetoButtonReset, 0)
        Me.Controls.SetChildIndex(Me.CJaldetoProgressBar1, 0)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents CJaldetoButtonReset As JALDETO.GUI.Controls.CJaldetoButton

End Class
End Namespace
