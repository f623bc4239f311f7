Namespace Methods
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CGdcRTCSetting
    Inherits JALDETO.GUI.CJaldetoAuxGUIMethod

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    Friend WithEvents Lbl_RTC As JALDETO.GUI.Controls.CJaldetoLabel
    Friend WithEvents C1DateEdit As C1.Win.C1Input.C1DateEdit
    Friend WithEvents BtnGetPCDateTime As JALDETO.GUI.Controls.CJaldetoButton
    Friend WithEvents BtnApply As JALDETO.GUI.Controls.CJaldetoButton
    Friend WithEvents BtnReadDateFromDevice As JALDETO.GUI.Controls.CJaldetoButton
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.C1DateEdit = New C1.Win.C1Input.C1DateEdit
        Me.BtnGetPCDateTime = New JALDETO.GUI.Controls.CJaldetoButton
        Me.BtnApply = New JALDETO.GUI.Controls.CJaldetoButton
        Me.Lbl_RTC = New JALDETO.GUI.Controls.CJaldetoLabel
        Me.BtnReadDateFromDevice = New JALDETO.GUI.Controls.CJaldetoButton
        Me.Panel1 = New System.Windows.Forms.Panel
        CType(Me.C1DateEdit, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'CJaldetoProgressBar1
        '
        Me.CJaldetoProgressBar1.Location = New System.Drawing.Point(0, 183)
        Me.CJaldetoProgressBar1.Visible = False
        '
        'C1DateEdit
        '
        Me.C1DateEdit.CustomFormat = "yyyy-MM-dd HH:mm"
        Me.C1DateEdit.FormatType = C1.Win.C1Input.FormatTypeEnum.CustomFormat
        Me.C1DateEdit.Location = New System.Drawing.Point(160, 56)
        Me.C1DateEdit.Name = "C1DateEdit"
        Me.C1DateEdit.Size = New System.Drawing.Size(197, 20)
        Me.C1DateEdit.TabIndex = 4
        Me.C1DateEdit.Tag = Nothing
        Me.C1DateEdit.Value = New Date(2013, 4, 30, 0, 0, 0, 0)
        Me.C1DateEdit.VisibleButtons = C1.Win.C1Input.DropDownControlButtonFlags.None
        '
        'BtnGetPCDateTime
        '
        Me.BtnGetPCDateTime.BackColor = System.Drawing.Color.FromArgb(CType(CType(227, Byte), Integer), CType(CType(227, Byte), Integer), CType(CType(227, Byte), Integer))
        Me.BtnGetPCDateTime.Location = New System.Drawing.Point(48, 88)
        Me.BtnGetPCDateTime.Name = "BtnGetPCDateTime"
        Me.BtnGetPCDateTime.ParentBackColorWhite = False
        Me.BtnGetPCDateTime.Size = New System.Drawing.Size(150, 24)
        Me.BtnGetPCDateTime.TabIndex = 6
        Me.BtnGetPCDateTime.Text = "PC - Zeit und Datum"
        Me.BtnGetPCDateTime.TranslatorKey = "CAP_GetPCTime"
        Me.BtnGetPCDateTime.UseVisualStyleBackColor = False
        '
        'BtnApply
        '
        Me.BtnApply.BackColor = System.Drawing.Color.FromArgb(CType(CType(227, Byte), Integer), CType(CType(227, Byte), Integer), CType(CType(227, Byte), Integer))
        Me.BtnApply.Location = New System.Drawing.Point(48, 128)
        Me.BtnApply.Name = "BtnApply"
        Me.BtnApply.ParentBackColorWhite = False
        Me.BtnApply.Size = New System.Drawing.Size(309, 24)
        Me.BtnApply.TabIndex = 7
        Me.BtnApply.Text = "Store to Device"
        Me.BtnApply.TranslatorKey = "CAP_StoreToDevice"
        Me.BtnApply.UseVisualStyleBackColor = False
        '
        'Lbl_RTC
        '
        Me.Lbl_RTC.Caption = "Lbl_RTC"
        Me.Lbl_RTC.Location = New System.Drawing.Point(48, 59)
        Me.Lbl_RTC.Name = "Lbl_RTC"
        Me.Lbl_RTC.Size = New System.Drawing.Size(104, 16)
        Me.Lbl_RTC.TabIndex = 8
        Me.Lbl_RTC.TranslatorKey = "CAP_RTC"
        '
        'BtnReadDateFromDevice
        '
        Me.BtnReadDateFromDevice.BackColor = System.Drawing.Color.FromArgb(CType(CType(227, Byte), Integer), CType(CType(227, Byte), Integer), CType(CType(227, Byte), Integer))
        Me.BtnReadDateFromDevice.Location = New System.Drawing.Point(210, 88)
        Me.BtnReadDateFromDevice.Name = "BtnReadDateFromDevice"
        Me.BtnReadDateFromDevice.ParentBackColorWhite = False
        Me.BtnReadDateFromDevice.Size = New System.Drawing.Size(147, 24)
        Me.BtnReadDateFromDevice.TabIndex = 9
        Me.BtnReadDateFromDevice.Text = "Read Date from Device"
        Me.BtnReadDateFromDevice.TranslatorKey = "CAP_ReadDateFromDevice"
        Me.BtnReadDateFromDevice.UseVisualStyleBackColor = False
        '
        'Panel1
        '
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Location = New System.Drawing.Point(48, 120)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(309, 2)
        Me.Panel1.TabIndex = 10
        '
        'CGdcRTCSetting
        '
        Me.AutoScroll = True
        Me.AutoScrollMinSize = New System.Drawing.Size(366, 183)
        Me.Caption = "Set Date and Time"
        Me.Controls.Add(Me.BtnApply)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.BtnReadDateFromDevice)
        Me.Controls.Add(Me.Lbl_RTC)
        Me.Controls.Add(Me.BtnGetPCDateTime)
        Me.Controls.Add(Me.C1DateEdit)
        Me.Name = "CGdcRTCSetting"
        Me.Size = New System.Drawing.Size(375, 204)
        Me.TranslatorKey = "CAP_SetDateAndTime"
        Me.Controls.SetChildIndex(Me.CJaldetoProgressBar1, 0)
        Me.Controls.SetChildIndex(Me.C1DateEdit, 0)
        Me.Controls.SetChildIndex(Me.BtnGetPCDateTime, 0)
        Me.Controls.SetChildIndex(Me.Lbl_RTC, 0)
        Me.Controls.SetChildIndex(Me.BtnReadDateFromDevice, 0)
        Me.Controls.SetChildIndex(Me.Panel1, 0)
        Me.Controls.SetChildIndex(Me.BtnApply, 0)
        CType(Me.C1DateEdit, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
End Class
End Namespace
