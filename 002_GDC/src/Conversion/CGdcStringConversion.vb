' Converts strings between their text form and a hex form with two digits per character, and
' checks them against an allowed character set. RAW2String decodes or encodes depending on its
' first argument. CheckRange decodes, checks length and character set, and writes the decoded text
' back. Both use StringValidation for the set test and record the outcome through SetInvalidFlag
' and ResetInvalidFlag, which toggle the IS_INVALID bit on a given argument.
Imports System.Text
Imports System.Windows.Forms
Imports IXRIRIO.CommonTools2
Imports MIDETRA.DTM.PrivateFunctions
Imports JALDETO.GUI

Namespace Conversion
Public Class CGdcStringConversion

    ''' <summary>
    ''' Convert a RAW Definition to a normal String
    ''' </summary>
    Public Shared Function RAW2String(ByVal a_args() As MIDETRA.DTM.PrivateFunctions.IFunctionArgument, ByVal a_env As MIDETRA.DTM.PrivateFunctions.IAppEnvironment) As String
        Try

            ' A nonzero first argument decodes hex pairs and zero encodes text. Exceptions are
            ' shown through the environment and give an empty string.
            If Not a_args(0).IntValue = 0 Then
                'Convert from Cumulocity to DTM
                Dim tmpString As String
                Dim Output As String
                Dim i As Integer

                tmpString = a_args(1).Value
                Output = ""

                ' Pairs of "00" are skipped wherever they appear, and a final odd character is
                ' ignored, so "41004200" gives "AB" and "414" gives "A".
                For i = 0 To tmpString.Length - 2 Step 2
                    If String.Compare(tmpString.Substring(i, 2), "00") <> 0 Then
                        Output = Output + Chr(CInt("&H" + tmpString.Substring(i, 2)))
                    End If
                Next

                Return Output
            Else
                'Convert from DTM to GDC

                Dim a_byte() As Byte = {}
                Dim sb As New System.Text.StringBuilder
                Dim i As Integer

                ' The character-set test only sets or clears the flag on the third argument;
                ' encoding goes ahead either way.
                If StringValidation(a_args(4), a_args(1).Value) Then
                    CGdcStringConversion.ResetInvalidFlag(a_args(2))
                Else
                    CGdcStringConversion.SetInvalidFlag(a_args(2))
                End If

                For i = 0 To a_args(1).Value.Length - 1
                    ReDim Preserve a_byte(i)
                    ' Convert.ToByte throws for a character above code 255, which ends in the
                    ' catch with an empty result.
                    a_byte(i) = Convert.ToByte(CChar(a_args(1).Value.Substring(i, 1)))
                Next

                For i = 0 To a_byte.Length - 1
                    ' Format "x2" pads to two digits, so a tab gives "09".
                    sb.Append(a_byte(i).ToString("x2"))
                Next
                Return sb.ToString()
            End If

        Catch ex As Exception
            Dim Message As String

            Message = "An Exception occured in Function GDCLib.RAW2String" + ControlChars.NewLine + "Source:  " + ex.Source + ControlChars.NewLine + "Message: " + ex.Message

            a_env.ShowMessage(Message, "An Exception occured in Function GDCLib.RAW2String", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            Return String.Empty
        End Try
    End Function
    ''' <summary>
    ''' Check whether or not the string is valid
    ''' </summary>
    Private Shared Function StringValidation(ByVal Default_Values As IFunctionArgument, ByVal ValString As String) As Boolean
        ' Returns True only if every character of ValString matches an entry in the set text,
        ' where an entry is one character or a range such as "a..z". An empty ValString gives
        ' True, and an empty set fails any other string. With the set "0..9_", the value "12_"
        ' passes and "A1" fails at its first character.
        Dim Flag_Compare As Boolean = False
        Dim Flag_Return As Boolean = True

        For cnt_1 = 0 To (ValString.Length - 1)
            For cnt_2 = 0 To (Default_Values.Value.Length - 1)
                ' A range takes four characters from cnt_2 on, hence the bound. Its two ends are
                ' compared by character code, and its characters are then skipped.
                If cnt_2 <= (Default_Values.Value.Length - 4) AndAlso String.Compare(Default_Values.Value.Substring(cnt_2 + 1, 2), "..") = 0 Then
                    For cnt_3 = Convert.ToInt32(CChar(Default_Values.Value.Substring(cnt_2, 1))) To Convert.ToInt32(CChar(Default_Values.Value.Substring((cnt_2 + 3), 1)))
                        If ValString.Substring(cnt_1, 1) = Chr(cnt_3) Then
                            Flag_Compare = True
                            Exit For
                        End If
                    Next
                    ' Adding 3 here and 1 at Next moves past all four characters of the range.
                    cnt_2 = cnt_2 + 3
                Else
                    If ValString.Substring(cnt_1, 1) = Default_Values.Value.Substring(cnt_2, 1) Then
                        Flag_Compare = True
                    End If
                End If
                If Flag_Compare Then Exit For
            Next
            If Not Flag_Compare Then
                Flag_Return = False
                Exit For
            End If
            ' Cleared before the next character so that one match does not carry over to it.
            Flag_Compare = False
        Next

        Return Flag_Return

    End Function

    ''' <summary>
    ''' Decodes the hex in the first argument as RAW2String does. The result must be no longer than
    ''' the third argument's integer value and must pass the set in the fourth. Only on success is
    ''' the decoded text written to the second argument.
    ''' </summary>
    Public Shared Function CheckRange(ByVal a_args() As MIDETRA.DTM.PrivateFunctions.IFunctionArgument, ByVal a_env As MIDETRA.DTM.PrivateFunctions.IAppEnvironment) As Boolean
        ' The translator is created outside the Try, so a failure here reaches the caller.
        Dim Translator As New CJaldetoPrivateGUITranslator(a_env, CLibTypes.GDC_LIB_DICTIONARY_FILE_NAME, True)
        Translator.RunTranslation(a_env.Language)

        Try
            Dim cum_string As String = a_args(0).Value
            Dim dtm_string As String = ""
            Dim i As Integer

            For i = 0 To cum_string.Length - 2 Step 2
                If String.Compare(cum_string.Substring(i, 2), "00") <> 0 Then
                    dtm_string = dtm_string + Chr(CInt("&H" + cum_string.Substring(i, 2)))
                End If
            Next

            If dtm_string.Length <= a_args(2).IntValue Then

                If StringValidation(a_args(3), dtm_string) Then
                    CGdcStringConversion.ResetInvalidFlag(a_args(0))
                    a_args(1).Value = dtm_string
                    Return True
                Else
                    CGdcStringConversion.SetInvalidFlag(a_args(0))
                    Return False
                End If
            Else
                Dim Messagestr As String
                Messagestr = String.Format(Translator.GetEntry("MSG_Max_String_Length"), a_args(2).Value)
                a_env.ShowMessage(Messagestr, Translator.GetEntry("MSG_Längenfehler"), MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                ' The second argument keeps its previous value on both failure paths.
                CGdcStringConversion.SetInvalidFlag(a_args(0))
                Return False
            End If

        Catch ex As Exception
            Dim Message As String

            Message = "An Exception occured in Function GDCLib.CheckRange" + ControlChars.NewLine + "Source:  " + ex.Source + ControlChars.NewLine + "Message: " + ex.Message

            ' After an exception is reported, no Return runs, so the Boolean result is its
            ' default, False, and the flag is left unchanged.
            a_env.ShowMessage(Message, "An Exception occured in Function GDCLib.CheckRange", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
        End Try
    End Function

    ''' <summary>
    ''' Sets IS_INVALID only when it is not already set, keeping the other flag bits.
    ''' </summary>
    Public Shared Function SetInvalidFlag(ByVal a_args As IFunctionArgument) As Boolean
        If ((a_args.ParameterFlags And MIDETRA.DTM.PrivateFunctions.TParameterFlags.IS_INVALID) = 0) Then
            a_args.ParameterFlags = a_args.ParameterFlags Or MIDETRA.DTM.PrivateFunctions.TParameterFlags.IS_INVALID
        End If
    End Function

    ''' <summary>
    ''' Clears only the IS_INVALID bit, leaving the other flags as they are.
    ''' </summary>
    Public Shared Function ResetInvalidFlag(ByVal a_args As IFunctionArgument) As Boolean
        If ((a_args.ParameterFlags And MIDETRA.DTM.PrivateFunctions.TParameterFlags.IS_INVALID) = MIDETRA.DTM.PrivateFunctions.TParameterFlags.IS_INVALID) Then
            a_args.ParameterFlags = a_args.ParameterFlags And Not MIDETRA.DTM.PrivateFunctions.TParameterFlags.IS_INVALID
        End If
    End Function

End Class
End Namespace
