' Converts a temperature between kelvin and another unit and formats it with the format text in
' the fourth argument. A first argument of 0 converts the value in the second argument to kelvin,
' and any other value converts from kelvin. The unit code in the third argument selects Celsius
' (32) or Fahrenheit (33), passes 35 through unchanged, and gives an empty string for any other
' code.
Imports System.Windows.Forms
Imports IXRIRIO.CommonTools2
Imports MIDETRA.DTM.PrivateFunctions

Namespace Conversion
Public Class CGdcUnitconversion
    Public Shared Function TemperatureConversion(ByVal a_args() As IFunctionArgument, ByVal a_env As IAppEnvironment) As String
        Try
            Select Case a_args(0).IntValue
                Case 0
                    Select Case a_args(2).IntValue
                        Case 32
                            'celcius to kelvin
                            Return CAnsiCFormatter.formatString(a_args(3).Value, a_args(1).DoubleValue + 273.1500244)
                        Case 33
                            'fahrenheit to kelvin
                            Return CAnsiCFormatter.formatString(a_args(3).Value, (a_args(1).DoubleValue + 459.6700134) / 1.799999952)
                        Case 35
                            Return CAnsiCFormatter.formatString(a_args(3).Value, (a_args(1).DoubleValue))
                        Case Else
                            Return String.Empty
                    End Select
                Case Else
                    Select Case a_args(2).IntValue
                        Case 32
                            'kelvin to celcius
                            Return CAnsiCFormatter.formatString(a_args(3).Value, a_args(1).DoubleValue - 273.1500244)
                        Case 33
                            'kelvin to fahrenheit
                            Return CAnsiCFormatter.formatString(a_args(3).Value, (a_args(1).DoubleValue * 1.799999952) - 459.6700134)
                        Case 35
                            Return CAnsiCFormatter.formatString(a_args(3).Value, (a_args(1).DoubleValue))
                        Case Else
                            Return String.Empty
                    End Select
            End Select
        Catch ex As Exception
            Dim Source As String
            Dim Message As String

            Source = System.Reflection.MethodBase.GetCurrentMethod.Name

            Message = ("An Exception occured in Function " & Source & ControlChars.NewLine & "Source:  " & ex.Source & ControlChars.NewLine & "Message: " & ex.Message)

            ' Errors, including those from the formatter, are reported through the environment and
            ' give an empty string.
            a_env.ShowMessage(Message, "Exception occured in Function " + Source, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            Return String.Empty
        End Try
    End Function
End Class
End Namespace
