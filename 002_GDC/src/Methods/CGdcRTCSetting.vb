' Lets the user view, edit and transfer a device's real-time clock value, which is carried as a
' hex string in function argument 0. The raw value is shown in the C1DateEdit editor through
' RTC_RAW_To_DateTime and turned back into raw form by RTC_DateTime_To_RAW when applied. Reads and
' writes go through ICommunication: each button opens the connection, and the matching async event
' handler closes it once argument 0's item completes. UpdateDataToExternalControl switches the
' controls on or off depending on whether a communication object exists, and starts one automatic
' read the first time one is present.
Namespace Methods
Public Class CGdcRTCSetting

    Inherits JALDETO.GUI.CJaldetoAuxGUIMethod

    ''' <summary>
    ''' Raw hex string most recently built from the editor text by BtnApply_Click.
    ''' </summary>
    Private RAW_TimeAndDate As String
    ''' <summary>
    ''' Set once a read has been started automatically or has completed, so that
    ''' UpdateDataToExternalControl does not start another read.
    ''' </summary>
    Private RTC_Read As Boolean = False

    ''' <summary>
    ''' These delegates let the async handlers re-invoke themselves on the form's UI thread.
    ''' </summary>
    Private Delegate Sub ErrorAsyncEvent(ByVal a_args As MIDETRA.DTM.PrivateFunctions.ICommunicationItemEventArgs)
    Private Delegate Sub ReadAsyncEvent(ByVal a_args As MIDETRA.DTM.PrivateFunctions.IReadItemEventArgs)
    Private Delegate Sub WriteAsyncEvent(ByVal a_args As MIDETRA.DTM.PrivateFunctions.ICommunicationItemEventArgs)

    Public Sub New()
        MyBase.New()

        'Dieser Aufruf ist für den Windows Form-Designer erforderlich.
        InitializeComponent()

        'Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
    End Sub
    Public Sub New(ByVal a_args() As MIDETRA.DTM.PrivateFunctions.IFunctionArgument, ByVal a_env As MIDETRA.DTM.PrivateFunctions.IAppEnvironment)
        MyBase.New(a_args, a_env)

        'Dieser Aufruf ist für den Windows Form-Designer erforderlich.
        InitializeComponent()

        'Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Me.C1DateEdit.Value = RTC_RAW_To_DateTime(a_args(0).Value)

        Me.Translator.AddDictionaryFile(CLibTypes.GDC_LIB_DICTIONARY_FILE_NAME)

        'registration of translator control
        Me.Translator.RegisterCtrl(Me.BtnGetPCDateTime)
        Me.Translator.RegisterCtrl(Me.BtnReadDateFromDevice)
        Me.Translator.RegisterCtrl(Me.BtnApply)
        Me.Translator.RegisterCtrl(Me.Lbl_RTC)
        Me.Translator.RunTranslation(Me.AppEnvironment.Language)
        ' Without a communication object the controls stay disabled, because none of them can
        ' reach the device.
        If Me.ICommunication Is Nothing Then
            Me.BtnGetPCDateTime.Enabled = False
            Me.BtnReadDateFromDevice.Enabled = False
            Me.BtnApply.Enabled = False
            Me.C1DateEdit.Enabled = False
        End If


        MyBase.SetLanguage(a_env.Language)

    End Sub

    ''' <summary>
    ''' Decodes a hex string into "yyyy-MM-dd HH:mm" text, reading fixed positions. The first four
    ''' characters are the year in low byte, high byte order, and the next four pairs are month,
    ''' day, hour and minute. A field missing because the input is too short takes the fixed default
    ''' from its Else branch. Example: "0A0003090E1E" gives year &amp;H000A = 10 as "0010", then
    ''' month 03, day 09, hour &amp;H0E = 14 and minute &amp;H1E = 30, so the result is "0010-03-09
    ''' 14:30".
    ''' </summary>
    Private Function RTC_RAW_To_DateTime(ByVal RAW_RTC As String) As String
        Dim tmpValue As String

        If Len(RAW_RTC) > 3 Then
            ' The two year bytes are swapped back into high, low order before the hex parse.
            tmpValue = CInt("&H" + RAW_RTC.Substring(2, 2) + RAW_RTC.Substring(0, 2)).ToString("####0000") + "-"
        Else
            tmpValue = "2013-"
        End If
        If Len(RAW_RTC) > 5 Then
            tmpValue &= CInt("&H" + RAW_RTC.Substring(4, 2)).ToString("##00") + "-"
        Else tmpValue &= "01-"
        End If
        If Len(RAW_RTC) > 7 Then
            tmpValue &= CInt("&H" + RAW_RTC.Substring(6, 2)).ToString("##00") + " "
        Else tmpValue &= "01 "
        End If
        If Len(RAW_RTC) > 9 Then
            tmpValue &= CInt("&H" + RAW_RTC.Substring(8, 2)).ToString("##00") + ":"
        Else tmpValue &= "00:"
        End If
        If Len(RAW_RTC) > 11 Then
            tmpValue &= CInt("&H" + RAW_RTC.Substring(10, 2)).ToString("##00")
        Else tmpValue &= "00"
        End If

        Return tmpValue
    End Function

    ''' <summary>
    ''' Inverse of RTC_RAW_To_DateTime: fixed character positions of "yyyy-MM-dd HH:mm" text are
    ''' converted to hex and concatenated. Example: "0010-03-09 14:30" gives year "0A00", month
    ''' "03", day "09", hour "0E" and minute "1E". That is "0A0003090E1E", which is padded to
    ''' "0A0003090E1E0000". A field is added only when its position is within the text and numeric;
    ''' an empty input yields sixteen zeros.
    ''' </summary>
    Private Function RTC_DateTime_To_RAW(ByVal Date_Time As String) As String
        Dim tmpValue As String

        RTC_DateTime_To_RAW = ""
        'Year
        If Len(Date_Time) > 3 Then
            If IsNumeric(Date_Time.Substring(0, 4)) Then
                tmpValue = Hex(Date_Time.Substring(0, 4))
                Do While tmpValue.Length < 4
                    tmpValue = tmpValue.Insert(0, "0")
                Loop
                ' Puts the low byte in front of the whole value, and the cut to four characters
                ' then leaves the low byte followed by the high byte. Example: "000A" becomes
                ' "0A000A", then "0A00".
                tmpValue = tmpValue.Insert(0, tmpValue.Substring(2, 2))
                tmpValue = tmpValue.Substring(0, 4)
                RTC_DateTime_To_RAW = tmpValue
            End If
        End If
        'Month
        If Len(Date_Time) > 6 Then
            If IsNumeric(Date_Time.Substring(5, 2)) Then
                tmpValue = Hex(Date_Time.Substring(5, 2))
                Do While tmpValue.Length < 2
                    tmpValue = tmpValue.Insert(0, "0")
                Loop
                RTC_DateTime_To_RAW += tmpValue
            End If
        End If
        'Day
        If Len(Date_Time) > 9 Then
            If IsNumeric(Date_Time.Substring(8, 2)) Then
                tmpValue = Hex(Date_Time.Substring(8, 2))
                Do While tmpValue.Length < 2
                    tmpValue = tmpValue.Insert(0, "0")
                Loop
                RTC_DateTime_To_RAW += tmpValue
            End If
        End If
        'Hour
        If Len(Date_Time) > 12 Then
            If IsNumeric(Date_Time.Substring(11, 2)) Then
                tmpValue = Hex(Date_Time.Substring(11, 2))
                Do While tmpValue.Length < 2
                    tmpValue = tmpValue.Insert(0, "0")
                Loop
                RTC_DateTime_To_RAW += tmpValue
            End If
        End If
        'Min
        If Len(Date_Time) > 15 Then
            If IsNumeric(Date_Time.Substring(14, 2)) Then
                tmpValue = Hex(Date_Time.Substring(14, 2))
                Do While tmpValue.Length < 2
                    tmpValue = tmpValue.Insert(0, "0")
                Loop
                RTC_DateTime_To_RAW += tmpValue
            End If
        End If

        'Fill remaining positions with zeros
        Do While (RTC_DateTime_To_RAW = Nothing OrElse RTC_DateTime_To_RAW.Length < 16)
            RTC_DateTime_To_RAW += "0"
        Loop
        Return RTC_DateTime_To_RAW
    End Function

    Private Sub BtnGetPCDateTime_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnGetPCDateTime.Click
        Me.C1DateEdit.Value = Date.Now
    End Sub

    Private Sub BtnApply_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnApply.Click

        ' Relies on the editor's text having the year, month, day, hour and minute at the fixed
        ' positions read by RTC_DateTime_To_RAW.
        RAW_TimeAndDate = RTC_DateTime_To_RAW(Me.C1DateEdit.Text)
        'Set new value of argument
        Me.FunctionArguments(0).Value = RAW_TimeAndDate
        ' The argument is updated and the update event raised before any connection check, so the
        ' new value is kept even when nothing is written to the device.
        Me.RaiseUpdateDataEvent()

        'comm
        If Me.ICommunication Is Nothing Then
            Me.AppEnvironment.ShowMessage(Me.Translator.GetEntry("MsgConnectionNotEstablished"), Me.Translator.GetEntry("CaptionNoConnection"), MessageBoxButtons.OK, MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1)
        Else
            Dim Ausgabe As DialogResult
            Ausgabe = Me.AppEnvironment.ShowMessage(Me.Translator.GetEntry("MSG_AreYouSure_GDCLib"), Me.Translator.GetEntry("CAP_SetDateAndTime"), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
            If DialogResult.Yes = Ausgabe Then
                ' The connection opened here is closed by ICommunication_WriteAsyncEvent, or by
                ' the error handler if the write fails.
                Me.ICommunication.openConnection(MIDETRA.DTM.PrivateFunctions.TValidateType.NoValidate)

                Me.WriteToDevice(FunctionArguments(0))
            End If
        End If

    End Sub

    Private Sub BtnReadDateFromDevice_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnReadDateFromDevice.Click

        If Me.ICommunication Is Nothing Then
            Me.AppEnvironment.ShowMessage(Me.Translator.GetEntry("MsgConnectionNotEstablished"), Me.Translator.GetEntry("CaptionNoConnection"), MessageBoxButtons.OK, MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1)
        Else
            Me.ICommunication.openConnection(MIDETRA.DTM.PrivateFunctions.TValidateType.NoValidate)
            ' The connection is closed in ICommunication_ReadAsyncEvent once argument 0's item has
            ' been read.
            Me.ReadFromDevice(FunctionArguments(0))
        End If
    End Sub

    ''' <summary>
    ''' read data from device
    ''' </summary>
    ''' <param name="a_args"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub ICommunication_ReadAsyncEvent(ByVal a_args As MIDETRA.DTM.PrivateFunctions.IReadItemEventArgs)
        If Me.InvokeRequired Then
            ' Re-enters this handler on the UI thread, because the event can arrive on another
            ' thread and the editor must be updated on its own thread.
            Me.Invoke(New ReadAsyncEvent(AddressOf ICommunication_ReadAsyncEvent), a_args)
        Else

            'check whether item in coll
            If Not Me.CommItemInCounter(a_args.Item, JALDETO.GUI.CTransactionCounter.eTransactionType.READ) Then
                Exit Sub
            End If


            'The second use condition: "The read or write with private protocol for a property is executed for each control which use it, 
            'and an asynch event is raised for each control when the read or write is completed." 
            MyBase.ICommunication_ReadAsyncEvent(a_args)
            If Not Me.ICommunication Is Nothing Then
                If a_args.Item = Me.FunctionArguments(0).CommunicationItem Then
                    RTC_Read = True
                    Me.C1DateEdit.Value = RTC_RAW_To_DateTime(FunctionArguments.Item(0).Value)
                    ' Closing here is what ends the connection opened by the read button or by the
                    ' automatic first read.
                    Me.ICommunication.closeConnection()
                    Me.RaiseUpdateDataEvent()
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Set Data to Communication Lib 
    ''' </summary>
    ''' <param name="a_args"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub ICommunication_WriteAsyncEvent(ByVal a_args As MIDETRA.DTM.PrivateFunctions.ICommunicationItemEventArgs)
        If Me.InvokeRequired Then
            Me.Invoke(New WriteAsyncEvent(AddressOf ICommunication_WriteAsyncEvent), a_args)
        Else

            'check whether item in coll
            If Not Me.CommItemInCounter(a_args.Item, JALDETO.GUI.CTransactionCounter.eTransactionType.WRITE) Then
                Exit Sub
            End If


            MyBase.ICommunication_WriteAsyncEvent(a_args)

            If Not Me.ICommunication Is Nothing Then
                If a_args.Item = Me.FunctionArguments(0).CommunicationItem Then
                    Me.ICommunication.closeConnection()
                End If
            End If
        End If

    End Sub


    ''' <summary>
    ''' if read or write with error then show error message
    ''' </summary>
    ''' <param name="a_args"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub ICommunication_ErrorAsyncEvent(ByVal a_args As MIDETRA.DTM.PrivateFunctions.ICommunicationItemEventArgs)
        If Me.InvokeRequired Then
            Me.Invoke(New ErrorAsyncEvent(AddressOf ICommunication_ErrorAsyncEvent), a_args)
        Else

            'check whether item in coll
            If Not Me.CommItemInCounter(a_args.Item, JALDETO.GUI.CTransactionCounter.eTransactionType.READ) And _
                Not Me.CommItemInCounter(a_args.Item, JALDETO.GUI.CTransactionCounter.eTransactionType.WRITE) Then
                Exit Sub
            End If


            'execute the base error event
            MyBase.ICommunication_ErrorAsyncEvent(a_args)

            'close the connection
            Me.ICommunication.closeConnection()

            'show English error message
            Me.AppEnvironment.ShowMessage("Error reading/writing " + a_args.Item + vbNewLine + "Response Code: " + a_args.ResponseCode(0).ToString + vbNewLine + "Error Message: " + a_args.ResponseCodeText + vbNewLine + "Error Class: " + a_args.ResponseCodeClass.ToString, "Communication Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)

        End If

    End Sub

    ''' <summary>
    ''' Runs when external data is pushed into this control, and re-evaluates whether the controls
    ''' can be used, since the communication object may have appeared or gone since construction.
    ''' </summary>
    Public Overrides Sub UpdateDataToExternalControl(ByVal a_parameters() As MIDETRA.DTM.PrivateFunctions.IFunctionArgument, ByVal a_env As MIDETRA.DTM.PrivateFunctions.IAppEnvironment)
        MyBase.UpdateDataToExternalControl(a_parameters, a_env)
        If Me.ICommunication Is Nothing Then
            Me.BtnGetPCDateTime.Enabled = False
            Me.BtnReadDateFromDevice.Enabled = False
            Me.BtnApply.Enabled = False
            Me.C1DateEdit.Enabled = False
        Else
            Me.BtnGetPCDateTime.Enabled = True
            Me.BtnReadDateFromDevice.Enabled = True
            Me.BtnApply.Enabled = True
            Me.C1DateEdit.Enabled = True

            ' Starts a read only the first time a communication object is seen; RTC_Read is set
            ' right away, so later calls do not start another read before the result arrives.
            If Not RTC_Read Then
                Me.ICommunication.openConnection(MIDETRA.DTM.PrivateFunctions.TValidateType.NoValidate)
                Me.ReadFromDevice(FunctionArguments(0))
                RTC_Read = True
            End If
        End If

    End Sub

End Class
End Namespace
