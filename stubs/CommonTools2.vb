' Stand-in for IXRIRIO.CommonTools2: a C printf-style formatter.
Imports System.Globalization
Imports System.Text

Namespace IXRIRIO.CommonTools2

    Public Class CAnsiCFormatter

        ''' <summary>
        ''' Formats the values as C's printf does: %[flags][width][.precision][length]conversion
        ''' with the flags - + space 0 #, the conversions d i u x X o f F e E g G s c, and %%.
        ''' </summary>
        Public Shared Function formatString(ByVal a_format As String, ByVal ParamArray a_values() As Object) As String
            Dim sb As New StringBuilder
            Dim valueIndex As Integer = 0
            Dim i As Integer = 0
            While i < a_format.Length
                Dim ch As Char = a_format(i)
                If ch <> "%"c OrElse i = a_format.Length - 1 Then
                    sb.Append(ch)
                    i += 1
                    Continue While
                End If
                i += 1
                If a_format(i) = "%"c Then
                    sb.Append("%"c)
                    i += 1
                    Continue While
                End If
                Dim flags As String = ""
                While i < a_format.Length AndAlso "-+ 0#".IndexOf(a_format(i)) >= 0
                    flags &= a_format(i)
                    i += 1
                End While
                Dim width As Integer = ReadNumber(a_format, i)
                Dim precision As Integer = -1
                If i < a_format.Length AndAlso a_format(i) = "."c Then
                    i += 1
                    precision = Math.Max(0, ReadNumber(a_format, i))
                End If
                While i < a_format.Length AndAlso "hlLqjzt".IndexOf(a_format(i)) >= 0
                    i += 1
                End While
                If i >= a_format.Length Then Exit While
                Dim conversion As Char = a_format(i)
                i += 1
                Dim value As Object = If(valueIndex < a_values.Length, a_values(valueIndex), Nothing)
                valueIndex += 1
                sb.Append(Pad(Convert(conversion, flags, precision, value), flags, width, "diuxXofFeEgG".IndexOf(conversion) >= 0))
            End While
            Return sb.ToString()
        End Function

        Private Shared Function ReadNumber(ByVal a_format As String, ByRef i As Integer) As Integer
            Dim start As Integer = i
            While i < a_format.Length AndAlso Char.IsDigit(a_format(i))
                i += 1
            End While
            Return If(i = start, 0, Integer.Parse(a_format.Substring(start, i - start), CultureInfo.InvariantCulture))
        End Function

        Private Shared Function ToDouble(ByVal a_value As Object) As Double
            If a_value Is Nothing Then Return 0
            If TypeOf a_value Is String Then Return Double.Parse(CStr(a_value), NumberStyles.Float, CultureInfo.InvariantCulture)
            Return System.Convert.ToDouble(a_value, CultureInfo.InvariantCulture)
        End Function

        Private Shared Function Convert(ByVal a_conversion As Char, ByVal a_flags As String, ByVal a_precision As Integer, ByVal a_value As Object) As String
            Dim inv As CultureInfo = CultureInfo.InvariantCulture
            Select Case a_conversion
                Case "s"c
                    Dim s As String = If(a_value Is Nothing, "", System.Convert.ToString(a_value, inv))
                    Return If(a_precision >= 0 AndAlso a_precision < s.Length, s.Substring(0, a_precision), s)
                Case "c"c
                    If TypeOf a_value Is String Then Return CStr(a_value).Substring(0, 1)
                    Return ChrW(CInt(ToDouble(a_value))).ToString()
                Case "d"c, "i"c, "u"c
                    Dim n As Long = CLng(Math.Truncate(ToDouble(a_value)))
                    Dim digits As String = Math.Abs(n).ToString(inv)
                    If a_precision >= 0 Then digits = digits.PadLeft(a_precision, "0"c)
                    Return Sign(n < 0, a_flags) & digits
                Case "x"c, "X"c, "o"c
                    Dim n As Long = CLng(Math.Truncate(ToDouble(a_value)))
                    Dim digits As String = If(a_conversion = "o"c, System.Convert.ToString(n, 8), n.ToString(If(a_conversion = "x"c, "x", "X"), inv))
                    If a_precision >= 0 Then digits = digits.PadLeft(a_precision, "0"c)
                    If a_flags.Contains("#") AndAlso n <> 0 Then digits = If(a_conversion = "o"c, "0", "0" & a_conversion) & digits
                    Return digits
                Case "f"c, "F"c
                    Dim d As Double = ToDouble(a_value)
                    Return Sign(d < 0, a_flags) & Math.Abs(d).ToString("F" & If(a_precision < 0, 6, a_precision), inv)
                Case "e"c, "E"c
                    Dim d As Double = ToDouble(a_value)
                    Return Sign(d < 0, a_flags) & Exponential(Math.Abs(d), If(a_precision < 0, 6, a_precision), a_conversion)
                Case "g"c, "G"c
                    Dim d As Double = ToDouble(a_value)
                    Return Sign(d < 0, a_flags) & General(Math.Abs(d), a_precision, a_flags.Contains("#"), a_conversion)
                Case Else
                    Return "%" & a_conversion
            End Select
        End Function

        Private Shared Function Sign(ByVal a_negative As Boolean, ByVal a_flags As String) As String
            If a_negative Then Return "-"
            If a_flags.Contains("+") Then Return "+"
            If a_flags.Contains(" ") Then Return " "
            Return ""
        End Function

        Private Shared Function Exponential(ByVal a_value As Double, ByVal a_precision As Integer, ByVal a_conversion As Char) As String
            Dim s As String = a_value.ToString(If(a_conversion = "e"c, "e", "E") & a_precision, CultureInfo.InvariantCulture)
            ' .NET writes three exponent digits; C writes at least two.
            Dim pos As Integer = s.Length - 3
            If s(pos) = "0"c Then s = s.Remove(pos, 1)
            Return s
        End Function

        Private Shared Function General(ByVal a_value As Double, ByVal a_precision As Integer, ByVal a_keepZeros As Boolean, ByVal a_conversion As Char) As String
            Dim p As Integer = If(a_precision < 0, 6, Math.Max(1, a_precision))
            Dim x As Integer = If(a_value = 0, 0, CInt(Math.Floor(Math.Log10(a_value))))
            ' Rounding may carry into the next power of ten.
            If a_value <> 0 AndAlso Math.Abs(Double.Parse(a_value.ToString("E" & (p - 1), CultureInfo.InvariantCulture), CultureInfo.InvariantCulture)) >= Math.Pow(10, x + 1) Then x += 1
            Dim s As String
            If p > x AndAlso x >= -4 Then
                s = a_value.ToString("F" & (p - 1 - x), CultureInfo.InvariantCulture)
                If Not a_keepZeros AndAlso s.Contains(".") Then s = s.TrimEnd("0"c).TrimEnd("."c)
            Else
                s = Exponential(a_value, p - 1, If(a_conversion = "g"c, "e"c, "E"c))
                If Not a_keepZeros Then
                    Dim ePos As Integer = s.IndexOfAny({"e"c, "E"c})
                    Dim mantissa As String = s.Substring(0, ePos)
                    If mantissa.Contains(".") Then mantissa = mantissa.TrimEnd("0"c).TrimEnd("."c)
                    s = mantissa & s.Substring(ePos)
                End If
            End If
            Return s
        End Function

        Private Shared Function Pad(ByVal a_text As String, ByVal a_flags As String, ByVal a_width As Integer, ByVal a_numeric As Boolean) As String
            If a_text.Length >= a_width Then Return a_text
            If a_flags.Contains("-") Then Return a_text.PadRight(a_width)
            If a_flags.Contains("0") AndAlso a_numeric Then
                Dim signLength As Integer = If(a_text.Length > 0 AndAlso "+- ".IndexOf(a_text(0)) >= 0, 1, 0)
                Return a_text.Substring(0, signLength) & a_text.Substring(signLength).PadLeft(a_width - signLength, "0"c)
            End If
            Return a_text.PadLeft(a_width)
        End Function
    End Class

End Namespace
