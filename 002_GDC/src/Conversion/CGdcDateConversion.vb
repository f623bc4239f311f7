' Converts dates between a hex form used in the devices and readable text, and validates such hex
' dates. The hex form stores the year as two bytes with the low byte first, then one byte each for
' month, day and, in the RTC function, hour and minute, each written as two hex digits.
' Set_RTC_Date_and_Time and ConvertDateValues choose the direction from the integer value of their
' first argument and read the text from the second. ConvertDateValues reaches the hex form through
' ISO8601_Date. CheckGDCDateRange decodes the same layout and marks its argument valid or invalid.
Imports System.Windows.Forms
Imports MIDETRA.DTM.PrivateFunctions

Namespace Conversion
Public Class CGdcDateConversion

    ''' <summary>
    ''' When the first argument is nonzero, the second is read as hex and becomes "yyyy-MM-dd HH:mm"
    ''' text. Otherwise, text in that layout becomes sixteen hex digits. Any exception is reported
    ''' through the environment and gives an empty string.
    ''' </summary>
    Public Shared Function Set_RTC_Date_and_Time(ByVal a_args() As IFunctionArgument, ByVal a_env As IAppEnvironment) As String


        Dim daily As String
        Dim Output As String
        Dim year As String
        Dim month As String
        Dim day As String
        Dim hour As String
        Dim minute As String

        Try
            If a_args(0).IntValue <> 0 Then
                'ISO 8601
                If Len(a_args(1).Value) > 3 Then
                    ' Reading characters 2-3 before 0-1 undoes the low-byte-first order: "DD07" is
                    ' read as &H07DD, which is 2013, and the format pads it to at least four
                    ' digits. A value of three characters or fewer takes the default year below.
                    daily = CInt("&H" & a_args(1).Value.Substring(2, 2) & a_args(1).Value.Substring(0, 2)).ToString("####0000") & "-"
                Else
                    daily = "2013-"
                End If

                ' Each later field needs its full two characters. A shorter value falls back to 01
                ' for month and day and to 00 for hour and minute, so "DD070C" gives "2013-12-01
                ' 00:00".
                If Len(a_args(1).Value) > 5 Then
                    daily = daily & CInt("&H" & a_args(1).Value.Substring(4, 2)).ToString("##00") & "-"
                Else
                    daily = daily & "01-"
                End If

                If Len(a_args(1).Value) > 7 Then
                    daily = daily & CInt("&H" & a_args(1).Value.Substring(6, 2)).ToString("##00") & " "
                Else
                    daily = daily & "01 "
                End If

                If Len(a_args(1).Value) > 9 Then
                    daily = daily & CInt("&H" & a_args(1).Value.Substring(8, 2)).ToString("##00") & ":"
                Else
                    daily = daily & "00:"
                End If

                If Len(a_args(1).Value) > 11 Then
                    daily = daily & CInt("&H" & a_args(1).Value.Substring(10, 2)).ToString("##00")
                Else
                    daily = daily & "00"
                End If

                If IsDate(daily) = True Then
                End If

                Output = daily
            Else
                'GDC-Format
                year = ""

                ' The text form is read at fixed positions: year 0-3, month 5-6, day 8-9, hour
                ' 11-12 and minute 14-15, as in "2013-12-05 10:30". Hex converts the numeric text,
                ' so "2013" gives "7DD", which is padded to "07DD".
                If Len(a_args(1).Value) > 3 AndAlso IsNumeric(a_args(1).Value.Substring(0, 4)) Then
                    year = Hex(a_args(1).Value.Substring(0, 4))
                    Do Until year.Length >= 4
                        year = year.Insert(0, "0")
                    Loop
                    ' Copying the low byte to the front and keeping four characters swaps the
                    ' bytes: "07DD" becomes "DD07DD" and then "DD07".
                    year = year.Insert(0, year.Substring(2, 2))
                    year = year.Substring(0, 4)
                End If

                ' From here on, year collects the whole result. A field that is missing or not
                ' numeric adds nothing, so any field after it moves left into its place.
                If Len(a_args(1).Value) > 6 AndAlso IsNumeric(a_args(1).Value.Substring(5, 2)) Then
                    month = Hex(a_args(1).Value.Substring(5, 2))
                    Do Until month.Length >= 2
                        month = month.Insert(0, "0")
                    Loop
                    year = year & month
                End If

                If Len(a_args(1).Value) > 9 AndAlso IsNumeric(a_args(1).Value.Substring(8, 2)) Then
                    day = Hex(a_args(1).Value.Substring(8, 2))
                    Do Until day.Length >= 2
                        day = day.Insert(0, "0")
                    Loop
                    year = year & day
                End If

                If Len(a_args(1).Value) > 12 AndAlso IsNumeric(a_args(1).Value.Substring(11, 2)) Then
                    hour = Hex(a_args(1).Value.Substring(11, 2))
                    Do Until hour.Length >= 2
                        hour = hour.Insert(0, "0")
                    Loop
                    year = year & hour
                End If

                If Len(a_args(1).Value) > 15 AndAlso IsNumeric(a_args(1).Value.Substring(14, 2)) Then
                    minute = Hex(a_args(1).Value.Substring(14, 2))
                    Do Until minute.Length >= 2
                        minute = minute.Insert(0, "0")
                    Loop
                    year = year & minute
                End If

                ' Pads with zeros to sixteen digits, so "2013-12-05 10:30" gives
                ' "DD070C050A1E0000" and an empty input gives sixteen zeros.
                Do While year = Nothing OrElse year.Length < 16
                    year = year & "0"
                Loop

                Output = year

            End If

        Catch ex As Exception
            Dim Source As String
            Dim Message As String

            Source = System.Reflection.MethodBase.GetCurrentMethod.Name

            Message = ("An Exception occured in Function " & Source & ControlChars.NewLine & "Source:  " & ex.Source & ControlChars.NewLine & "Message: " & ex.Message)

            a_env.ShowMessage(Message, "Exception occured in Function " + Source, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            Output = String.Empty
        End Try
        Return Output

    End Function

    ''' <summary>
    ''' Encodes a date as eight hex digits, with the year low byte first and then month and day, so
    ''' 2013-12-05 gives "DD070C05". Errors are shown in a message box and yield an empty string.
    ''' </summary>
    Private Shared Function ISO8601_Date(ByVal d As Date) As String

        Dim Year_ As String = ""
        Dim Month_ As String = ""
        Dim Day_ As String = ""
        Dim Ergebnis_ As String = ""

        Try

            Year_ = d.Year.ToString("X")
            Do Until Year_.Length > 3
                Year_ = Year_.Insert(0, "0")
            Loop

            If Year_.Length <= 3 Then
                Year_ = Year_.Insert(0, "0")
            End If
            ' Remove(0, 2) keeps the low byte and Remove(2, 2) keeps the high byte, so "07DD"
            ' becomes "DD07".
            Year_ = Year_.Remove(0, 2) + Year_.Remove(2, 2)

            Day_ = d.Day.ToString("X")
            If Day_.Length <= 1 Then
                Day_ = Day_.Insert(0, "0")
            End If

            Month_ = d.Month.ToString("X")
            If Month_.Length <= 1 Then
                Month_ = Month_.Insert(0, "0")
            End If

            Ergebnis_ = Year_ + Month_ + Day_

        Catch ex As Exception
            MessageBox.Show(ex.Message, "Date Conversion", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            Ergebnis_ = String.Empty
        End Try

        Return Ergebnis_

    End Function

    ''' <summary>
    ''' Convert a String in YYYY-MM-DD to ISO8601 used in the devices
    ''' </summary>
    Public Shared Function ConvertDateValues(ByVal a_args() As MIDETRA.DTM.PrivateFunctions.IFunctionArgument, ByVal a_env As MIDETRA.DTM.PrivateFunctions.IAppEnvironment) As String
        Dim Date_ As String
        Dim Date_dummy As Date
        Dim hDateValue, mDateValue, yDateValue As Integer
        Dim Year_ As String
        Dim Month_ As String
        Dim Day_ As String

        ' An integer value of exactly 1 decodes hex to "yyyy-MM-dd", and any other value encodes
        ' that text to hex. Neither direction reports errors: bad input falls back to today's date
        ' in the requested form.
        If a_args(0).IntValue = 1 Then
            'Convert ISO8601 to yyyy-MM-dd
            Try
                'Convert Year
                Dim yHexString As String = CInt("&H" & a_args(1).Value.Substring(2, 2) & a_args(1).Value.Substring(0, 2))
                ' yHexString holds the decimal year as text, so "DD07" gives "2013", and it is
                ' turned back into an integer below.
                Do Until yHexString.Length >= 4
                    yHexString = yHexString.Insert(0, "0")
                Loop
                yDateValue = yHexString

                'Convert Month
                mDateValue = CInt("&H" & a_args(1).Value.Substring(4, 2))

                'Convert Day
                hDateValue = CInt("&H" & a_args(1).Value.Substring(6, 2))

                ' New Date rejects an impossible month or day, such as month &H0D in "DD070D01". A
                ' value too short for the substrings also throws, and either way the catch returns
                ' today's date.
                Date_dummy = New Date(yDateValue, mDateValue, hDateValue)

                Date_ = Date_dummy.ToString("yyyy-MM-dd")

            Catch ex As Exception
                Date_ = Now.ToString("yyyy-MM-dd")
            End Try
        Else
            'Convert yyyy-MM-dd to ISO8601
            Try
                ' Splitting "2013-12-05" gives three parts. Fewer parts or a non-numeric part
                ' throws, and the catch then encodes today's date instead.
                Dim parts() As String = a_args(1).Value.Split("-"c)

                Dim tmpString As String

                ' Each part goes through CInt and is padded, so "2013-1-5" is rebuilt as
                ' "2013-01-05" before the invariant parse.
                tmpString = CInt(parts(0)).ToString
                Do Until tmpString.Length > 3
                    tmpString = tmpString.Insert(0, "0")
                Loop
                Year_ = tmpString

                tmpString = CInt(parts(1)).ToString
                Do Until tmpString.Length >= 2
                    tmpString = tmpString.Insert(0, "0")
                Loop
                Month_ = tmpString

                tmpString = CInt(parts(2)).ToString
                Do Until tmpString.Length >= 2
                    tmpString = tmpString.Insert(0, "0")
                Loop
                Day_ = tmpString


                Date_dummy = Date.Parse(Year_ + "-" + Month_ + "-" + Day_, System.Globalization.DateTimeFormatInfo.InvariantInfo)

                Date_ = ISO8601_Date(Date_dummy)

            Catch ex As Exception
                Date_ = ISO8601_Date(Now())
            End Try
        End If
        Return Date_
    End Function
    ''' <summary>
    ''' Check if the given year is between 1900 and 9999.
    ''' </summary>
    Public Shared Function CheckGDCDateRange(ByVal a_args() As MIDETRA.DTM.PrivateFunctions.IFunctionArgument, ByVal a_env As MIDETRA.DTM.PrivateFunctions.IAppEnvironment) As Boolean
        ' Decodes the hex date in the first argument with the same layout as ConvertDateValues and
        ' records the outcome on that argument. The translator loads the library dictionary in the
        ' environment's language for the messages.
        Try

            Dim Translator As New JALDETO.GUI.CJaldetoPrivateGUITranslator(a_env, CLibTypes.GDC_LIB_DICTIONARY_FILE_NAME, True)
            Translator.RunTranslation(a_env.Language)

            Dim Year_ As Integer
            Dim Month_ As Integer
            Dim Day_ As Integer
            Dim Myear As String

            Myear = CInt("&H" & a_args(0).Value.Substring(2, 2) & a_args(0).Value.Substring(0, 2))
            Do Until Myear.Length >= 4
                Myear = Myear.Insert(0, "0")
            Loop
            Year_ = Myear

            Month_ = CInt("&H" & a_args(0).Value.Substring(4, 2))
            Day_ = CInt("&H" & a_args(0).Value.Substring(6, 2))

            ' A month or day that cannot form a date throws here. The catch then sets the flag but
            ' leaves ErrorMessage as it was.
            Dim tmpDate As Date = New Date(Year_, Month_, Day_)

            ' A decoded year such as &H076B (1899) fails here, and its error message joins both
            ' translated entries on separate lines.
            If tmpDate.Year < 1900 Or tmpDate.Year > 9999 Then
                a_args(0).ParameterFlags = a_args(0).ParameterFlags Or MIDETRA.DTM.PrivateFunctions.TParameterFlags.IS_INVALID
                a_args(0).ErrorMessage = Translator.GetEntry("MSG_InvalidYear") + ControlChars.NewLine + Translator.GetEntry("MSG_RangeYear")
                Return False
            End If

            'No exception thrown then the date is correct
            a_args(0).ParameterFlags = a_args(0).ParameterFlags And Not MIDETRA.DTM.PrivateFunctions.TParameterFlags.IS_INVALID
            a_args(0).ErrorMessage = String.Empty
            Return True

        Catch ex As Exception
            a_args(0).ParameterFlags = a_args(0).ParameterFlags Or MIDETRA.DTM.PrivateFunctions.TParameterFlags.IS_INVALID
            Return False
        End Try
    End Function
End Class
End Namespace
